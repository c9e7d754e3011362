/*
 * Shows the solutions listed in a publication file kept on a server, shows the BI solution linked
 * to the selected one, and runs publish and unpublish jobs through BusObjConfigurator inside a
 * progress dialog. load() clears both lists and checks that the module component is ACTIVE.
 * launch() connects with SadFsq, reads the publication file and turns each
 * /boworld/data/solutions/solution node into a listView1 row whose Tag holds an XmlNode. Selecting
 * a row calls afficheSelectedSol, which reads that Tag to fill listView2. ButtonAdd_Click chains
 * FrmLstSol, verifSolution, an optional FrmLstSolBi pick and createNewNodeSolutionBi.
 * ButtonDel_Click relies on the row Tag and on the lock text in column 3, and both reload the
 * server and refresh once the dialog closes.
 */
namespace BeldeLix.Console.BusObj.ResultPanes
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Reflection;
	using System.Xml;
	using System.IO;
	
	using log4net;
	
	using BeldeLix.Console.BusObj;
	using BeldeLix.Console.BusObj.Forms;
	using BeldeLix.Console.BusObj.Configurators;
	using BeldeLix.Console.Modules;
	using BeldeLix.Console.Resources;
	using BeldeLix.Console.Comm;
	using BeldeLix.Console.Comm.Client;
	using BeldeLix.Console.AdxComponents;
	using BeldeLix.Console.Resources.Configuration;
	using BeldeLix.Console.Resources.Help;
	using BeldeLix.Console.ModulesCommons;
	using BeldeLix.Console.ModulesCommons.Forms;
	using BeldeLix.Console.CommonControls;
	
	/// <summary>
	/// Description résumée de BusObjPublicationsPanel.
	/// </summary>
	public class BusObjPublicationsPanel : BusObjPanelBase
	{
		/// <summary>
		/// One logger for the class, named after the declaring type. Each method writes an Info
		/// entry with its own name, and the constructor also writes a Debug dump of its arguments.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType) ;
		
		/// <summary>
		/// columnHeader1 to columnHeader8 are the eight headers of listView2, the BI detail grid.
		/// Their texts are set in the constructor: id, label, server, port, path, database name,
		/// database type and database link.
		/// </summary>
		private System.Windows.Forms.ColumnHeader columnHeader8;
		private System.Windows.Forms.ColumnHeader columnHeader7;
		private System.Windows.Forms.ColumnHeader columnHeader6;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		/// <summary>
		/// The only tab in tabControl1, holding listView2. It stays disabled until a row of
		/// listView1 is selected.
		/// </summary>
		private System.Windows.Forms.TabPage tabSolBi;
		/// <summary>
		/// column1 to column4 are the headers of listView1: solution id, label, BI solution and
		/// locked flag. ButtonDel_Click reads the text of the fourth subitem to decide whether
		/// unpublishing is allowed.
		/// </summary>
		private System.Windows.Forms.ColumnHeader column4;
		private System.Windows.Forms.ColumnHeader column3;
		private System.Windows.Forms.ColumnHeader column2;
		private System.Windows.Forms.ColumnHeader column1;
		private System.Windows.Forms.Panel panel4;
		/// <summary>
		/// Detail grid showing one row for the BI solution attached to the row selected in
		/// listView1.
		/// </summary>
		private System.Windows.Forms.ListView listView2;
		private System.Windows.Forms.Panel panel3;
		/// <summary>
		/// One row per solution in the publication file. Tag holds either a rebuilt solution
		/// element or the raw node from the file, and afficheSelectedSol and ButtonDel_Click both
		/// read it.
		/// </summary>
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.Splitter splitter1;
		/// <summary>
		/// Variable nécessaire au concepteur.
		/// </summary>
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Shared by listView1, listView2 and tabControl1, so an index means the same picture in
		/// all three. The constructor fills indexes 0 to 13, and launch and afficheSelectedSol
		/// append product icons after them.
		/// </summary>
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.TabControl tabControl1;
		
		/// <summary>
		/// InitializeComponent must run before the text and icon assignments below, because they
		/// touch the controls it creates. label3 and icoSol are not declared in this class, so they
		/// come from BusObjPanelBase, as do _txtHelper and _cfgConfig.
		/// </summary>
		public BusObjPublicationsPanel(ModuleBusObj pmodBusObj, XmlDocument pxmlBusObj, Config pConfig) : base(pmodBusObj, pxmlBusObj, pConfig)
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			if(log.IsDebugEnabled)
			{
				log.Debug("[" + 
						  "pmodBusObj=\"" + pmodBusObj + "\"," + 
						  "pxmlBusObj=\"" + pxmlBusObj + "\"," + 
						  "pConfig=\"" + pConfig + "\"" + 
						  "]");
			}
			
			//
			// Requis pour la prise en charge du Concepteur Windows Forms
			//
			InitializeComponent();
			
			// Every visible caption is looked up by key through _txtHelper, so these headers
			// follow the configured language.
			label3.Text = _txtHelper.getText("tbcPublications");
			
			icoSol.Image = ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "bo32link.ico" , _cfgConfig)).ToBitmap() ;
			
			column1.Text = _txtHelper.getText("hdrIdSolution") ;
			column2.Text = _txtHelper.getText("hdrLabelSolution") ;
			column3.Text = _txtHelper.getText("hdrSolBi") ;
			column4.Text = _txtHelper.getText("hdrLocked") ;
			
			columnHeader1.Text = _txtHelper.getText("hdrIdSolution") ;
			columnHeader2.Text = _txtHelper.getText("hdrLabelSolution") ;
			columnHeader3.Text = _txtHelper.getText("hdrServer") ;
			columnHeader4.Text = _txtHelper.getText("hdrPort") ;
			columnHeader5.Text = _txtHelper.getText("hdrPath") ;
			columnHeader6.Text = _txtHelper.getText("hdrDbName") ;
			columnHeader7.Text = _txtHelper.getText("hdrDbType") ;
			columnHeader8.Text = _txtHelper.getText("hdrDbLink") ;
			
			tabSolBi.Text = _txtHelper.getText("tbcSolBi") ;
			
			// The order of these Add calls fixes the indexes. appliverrou16.ico is index 0, which
			// is the icon locked rows get because their iIcon stays 0. bi16.ico, the fourteenth,
			// is index 13.
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "appliverrou16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "fld16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "hfld16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "main16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "runtime16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "test16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "lstfld16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "2servers16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "odbc16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "pub16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "report16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "doc16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "verrou16.ico" , _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON , "bi16.ico" , _cfgConfig));
			
			// 13 is the index of bi16.ico, the last of the fourteen icons added above.
			tabSolBi.ImageIndex = 13 ;
			
			// The detail tab and its list stay unusable until ListView1SelectedIndexChanged finds
			// a selection.
			tabSolBi.Enabled = false ;
			listView2.Enabled = false ;
		}
		
		/// <summary>
		/// Builds only the controls. It sets no captions or icons and does not pass a module,
		/// document or Config to the base class.
		/// </summary>
		public BusObjPublicationsPanel()
		{
			InitializeComponent();
		}
		
		#region constructActionMenu()
		/// <summary>
		/// Fills _actionMenu. The entries are stored in this order: add, delete, separator,
		/// refresh, help. Add and delete attach their handlers through Clicked, while help and
		/// refresh pass theirs to the constructor.
		/// </summary>
		protected override void constructActionMenu()
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			// The menu entry text comes from the tooltip key tipAddPublish rather than from a
			// button key.
			CMenuEntry mnuAdd = new CMenuEntry(
			                                   _txtHelper.getText("tipAddPublish") ,
			                                   (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig)
			                                  
			                                  );
			mnuAdd.Clicked += new System.EventHandler(ButtonAdd_Click);
			
			CMenuEntry mnuDel = new CMenuEntry(
			                                   _txtHelper.getText("tipDelPublish") ,
			                                   (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig)
			                                  
			                                  );
			mnuDel.Clicked += new System.EventHandler(ButtonDel_Click);
			
			CMenuEntry mnuPublish = new CMenuEntry(
			                                   _txtHelper.getText("tipApplyPublish") ,
			                                   (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "bo16link.ico", _cfgConfig)
			                                  
			                                  );
			mnuPublish.Clicked += new System.EventHandler(ButtonPublish_Click);
			
			CMenuEntry mnuSeparator1 = new CMenuEntry();
			mnuSeparator1.Separator = true  ;
			
			// Help and refresh use the CMenuEntry overload that takes the handler directly instead
			// of subscribing to Clicked afterwards.
			CMenuEntry mnuHelp = new CMenuEntry( _txtHelper.getText("btnHelp"), 
			                                    (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig),
			                                    new System.EventHandler(HelpBusObj)
			                                   );
			
			
			CMenuEntry mnuRefresh = new CMenuEntry( _txtHelper.getText("btnRefresh"),
			                                       (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
			                                       new System.EventHandler(this.refresh_ButtonClick)
			                                      );
			
			
			// The array is rebuilt on every call, replacing whatever _actionMenu held before.
			_actionMenu = new CMenuEntry[]{      mnuAdd,
			                               mnuDel,
			                               mnuSeparator1,
			                               mnuRefresh,
			                               mnuHelp};
			
			
		}
		#endregion
		
		#region contructActionToolBar
		/// <summary>
		/// Builds the toolbar buttons in the same order as the menu. Add and delete get both a
		/// caption and a tooltip, while refresh and help get a tooltip only.
		/// </summary>
		protected override void contructActionToolBar()
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			CToolBarButton tbbAdd  = new CToolBarButton(
			                                            (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig)
			                                           );
			tbbAdd.Clicked += new System.EventHandler(ButtonAdd_Click);
			tbbAdd.ToolTipText = _txtHelper.getText("tipAddPublish");
			tbbAdd.Text = _txtHelper.getText("btnAddPublish");
			
			CToolBarButton tbbDel  = new CToolBarButton(
			                                            (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig)
			                                           );
			tbbDel.Clicked += new System.EventHandler(ButtonDel_Click);
			tbbDel.ToolTipText = _txtHelper.getText("tipDelPublish");
			tbbDel.Text = _txtHelper.getText("btnUnpublish");
			
			CToolBarButton tbbPublish  = new CToolBarButton(
			                                            (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "bo16link.ico", _cfgConfig)
			                                           );
			tbbPublish.Clicked += new System.EventHandler(ButtonPublish_Click);
			tbbPublish.ToolTipText = _txtHelper.getText("tipApplyPublish");
			tbbPublish.Text = _txtHelper.getText("btnPublish");
			
			CToolBarButton tbbSeparator = new CToolBarButton();
			tbbSeparator.Separator = true  ;
			
			CToolBarButton tbbRefresh = new CToolBarButton( 
			                                               (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico" , _cfgConfig),
			                                               new System.EventHandler(this.refresh_ButtonClick)
			                                              );
			tbbRefresh.ToolTipText = _txtHelper.getText("tipRefreshScreen") ;
			
			CToolBarButton tbbHelp = new CToolBarButton( 
			                                            (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico" , _cfgConfig),
			                                            new System.EventHandler(HelpBusObj)
			                                           );
			tbbHelp.ToolTipText = _txtHelper.getText("tipHelp") ;
			
			_actionToolBar = new CToolBarButton[]{  tbbAdd,
			                                      tbbDel,
			                                      tbbSeparator,
			                                      tbbRefresh,
			                                      tbbHelp};
		}
		#endregion
		
		#region ScreenType
		/// <summary>
		/// Identifies this pane as the publications screen. A log entry is written on every read.
		/// </summary>
		protected override  BusObjScreenType ScreenType
		{
			get
			{
				
				if(log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name) ;
				}
				
				return BusObjScreenType.PUBLICATIONS;
			}
			
		}
		#endregion
		
		#region launch()
		/// <summary>
		/// Reads the publication file from the server named in _xmlBusObjServer and appends one
		/// listView1 row per solution. It appends without clearing, so load() is what empties
		/// listView1 before a new pass.
		/// </summary>
		public  override void launch()
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			// The server name comes from the servername child of the root of _xmlBusObjServer. If
			// chargeServeur returns false, the empty branch makes launch end with no message.
			Serveur server = ServeurProvider.getServeur(_xmlBusObjServer.DocumentElement.SelectSingleNode("./servername").InnerText , _cfgConfig);
			if(_busobjCtrl.chargeServeur(server , _cfgConfig) ==  false)
			{
			} else
			{
				string strCR;
				// One SadFsq connection serves both the existence check and the file read. It is
				// closed near the end of the method.
				SadFsq fsq = new SadFsq(server , _cfgConfig) ;
				
				//Vérif connection si besoin
				strCR = fsq.connect() ;
				// A failed connect sets the status text and shows the reply string. The wait alert
				// has not been opened yet on this path.
				if(strCR != AdxServeur.CST_RESPONSE_OK)
				{
					_busobjScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show( _txtHelper.getText("errConnectEchec") + "\r\n" + strCR,
					                _txtHelper.getText("errConnectEchec"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
				} else
				{
					
					// The wait alert opened here is closed either on an error path below or after
					// fsq.close().
					_busobjScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait , _txtHelper.getText("msgLoadDocPubs"));
					
					//Récupération des informations de publication
					string strPubFile = _xmlBusObjServer.DocumentElement.SelectSingleNode("./module/component.busobj.path").InnerText;
					
					if(fsq.PlateForm == ConfigCST.CST_UNIX)
					{
						strPubFile = strPubFile + ConfigCST.CST_UNIX_SEP + BusObjCST.CST_PUBLISH_FILENAME;
					}else
					{
						strPubFile = strPubFile + ConfigCST.CST_WIN32_SEP + BusObjCST.CST_PUBLISH_FILENAME;
					}
					
					//Si le fichier est présent on le récupére
					if(fsq.isFileExist(strPubFile)== AdxServeur.CST_RESPONSE_OK)
					{
						byte[] fileContent = null;
						strCR = fsq.getFile(strPubFile ,out fileContent) ;
						if(strCR != AdxServeur.CST_RESPONSE_OK)
						{
							_busobjScopePane.Console.StatusText = _txtHelper.getText("errGetDocPubs");
							_busobjScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show( _txtHelper.getText("errGetDocPubs") + "\r\n" + strCR,
							                _txtHelper.getText("titGetDocPubs"),
							                System.Windows.Forms.MessageBoxButtons.OK,
							                MessageBoxIcon.Error);
							
						} else
						{
							// Any exception while parsing or building rows lands in the catch
							// below. It stops the loop, but rows already added stay in listView1.
							try
							{
								
								XmlDocument xmlPublish = new XmlDocument();
								// With no resolver, the XML parser does not fetch external
								// entities or DTDs while reading the downloaded file.
								xmlPublish.XmlResolver = null;
								// StreamReader picks the text encoding from a byte order mark and
								// falls back to UTF-8 when there is none.
								System.IO.StreamReader sr = new System.IO.StreamReader(new System.IO.MemoryStream(fileContent));
								xmlPublish.LoadXml(sr.ReadToEnd()) ;
								sr.Close();
								
								XmlNodeList solnode = xmlPublish.SelectNodes("/boworld/data/solutions/solution") ;
								if(solnode.Count > 0)
								{
									
									// The local solution list is the reference used to decide
									// whether a published solution can be edited from this
									// console.
									CAdxSolutionList  solList = ModuleCtrl.getSolutionListDelegate();
									
									foreach(XmlNode node in solnode)
									{
										
										// If a solution node has no id attribute, a
										// NullReferenceException goes to the outer catch and the
										// remaining nodes are skipped.
										string strSolName = node.Attributes["id"].InnerText;
										string strLabel = "";
										string strSolBi = "";
										string strLocked = _txtHelper.getText("motNo");
										int  iIcon = 0;
										ListViewItem item  = null;
										
										// Only the first solutionbi child is used. A node without
										// one makes the comparison below throw into the outer
										// catch.
										XmlNode nodebi = node.SelectSingleNode("./solutionbis/solutionbi");
										
										// The BI column is filled only when the BI solution
										// differs from the solution itself by id, host or path.
										// For example, solution S1 whose BI is S1 on the same host
										// and path shows an empty BI cell.
										if(node.Attributes["id"].InnerText != nodebi.Attributes["id"].InnerText  ||
										   node.Attributes["host"].InnerText != nodebi.SelectSingleNode("./host").InnerText ||
										   node.Attributes["path"].InnerText != nodebi.SelectSingleNode("./path").InnerText)
										{
											strSolBi = nodebi.Attributes["id"].InnerText;
										}
										
										//On recupére les infos du serveur pour vérifier si la solution est déclarées sur le même
										//que le seveur courant server
										string strRefHostName = null ;
										string strHostName = "" ;
										try
										{
											strRefHostName =  Serveur.getFullHostName(node.Attributes["host"].InnerText, _cfgConfig);
										}catch(Exception){}
										
										// The wait alert is reissued for each solution node.
										_busobjScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait , _txtHelper.getText("msgRecupPub"));
										//Si oui on récupére les infos de la solution
										if(solList.Contains(strSolName))
										{
											strHostName = Serveur.getFullHostName(((IAdxSolution) solList[strSolName]).Server , _cfgConfig) ;
										}
										
										// A row is editable only when the solution is known
										// locally and its server resolves to the same full name as
										// the host in the file. An unknown solution compares ""
										// with the file host, and an unresolvable host compares
										// against null, so both cases lead to the locked branch.
										if (strHostName == strRefHostName)
										{
											IAdxSolution sol = (IAdxSolution) solList[strSolName];
											strLabel =  sol.Label ;
											// ImageList.Add returns the new index, so each
											// editable row points at its own freshly appended
											// product icon.
											iIcon = imageList1.Images.Add(ModuleCtrl.getProductIcon(sol.Type,true , _cfgConfig).ToBitmap() , Color.Transparent) ;
											item = new ListViewItem(new string[]{
											                                    	                      	strSolName  ,
											                                    	                      	strLabel ,
											                                    	                        strSolBi,
											                                    	                        strLocked} ,
											                        iIcon 
											                       );
											
											//Truc bizzard car les publications dépose sur des macines externalisées ne sont pas enregistrées dans le MAP_DISK
											//de DESKTOP. Aussi on s'efforce de fabriquer un Xml complet pour l'unpulish. En effet, cette info est nécessaire.
											try
											{
												
												// The template starts with empty id, host, path and
												// nb attributes, an empty proxypass and an empty
												// solutionbis. The lines below fill them from local
												// data rather than from the file.
												XmlDocument xmlSol = new XmlDocument();
												xmlSol.LoadXml("<solution id='' host='' path='' nb=''><proxypass></proxypass><solutionbis/></solution>");
												
												// host takes the resolved full name and path takes
												// the local ConfigPath, so the rebuilt element
												// reflects this console's view of the solution.
												xmlSol.DocumentElement.Attributes["id"].InnerText = strSolName;
												xmlSol.DocumentElement.Attributes["host"].InnerText = strHostName;
												xmlSol.DocumentElement.Attributes["path"].InnerText = sol.ConfigPath;
												
												// nb is copied only when the attribute exists and is
												// not blank after trimming. Otherwise it stays empty
												// as in the template.
												if(node.Attributes["nb"] != null  && node.Attributes["nb"].InnerText.Trim() != "")
												{
													xmlSol.DocumentElement.Attributes["nb"].InnerText = node.Attributes["nb"].InnerText.Trim() ;
												}
												// proxypass is always set to the same fixed path,
												// whatever the file contained.
												xmlSol.DocumentElement.SelectSingleNode("./proxypass").InnerText = "/businessobjects/";
												
												// Any failure in the BI check below falls back to
												// copying the BI node from the file unchanged and
												// painting the row red on white.
												try
												{
													//Vérif de la cohérence des solbi
													strSolBi = node.SelectSingleNode("./solutionbis/solutionbi").Attributes["id"].InnerText ;
													string strRefSolBiHost = node.SelectSingleNode("./solutionbis/solutionbi/host").InnerText ;
													
													// The BI description is regenerated only when the BI
													// solution is known locally and both its local
													// server and the host in the file resolve to the
													// same full name. createNewNodeSolutionBi then
													// connects to that BI server.
													if(solList.Contains(strSolBi)
													   &&
													   (Serveur.getFullHostName(((IAdxSolution) solList[strSolBi]).Server , _cfgConfig) 
													    == 
													    Serveur.getFullHostName(strRefSolBiHost , _cfgConfig)))
													{
														//Vérif en bon et du forme
														XmlNode nodesolbi =  createNewNodeSolutionBi((IAdxSolution) solList[strSolBi]) ;
														if(nodesolbi != null)
														{
															// The regenerated node keeps the dblink recorded in
															// the publication file, replacing the name
															// createNewNodeSolutionBi derived.
															nodesolbi.SelectSingleNode("./database/dblink").InnerText = node.SelectSingleNode("./solutionbis/solutionbi/database/dblink").InnerText  ;
															xmlSol.DocumentElement.SelectSingleNode("./solutionbis").AppendChild(xmlSol.ImportNode(nodesolbi , true));
														} else 
														{
															// A null from createNewNodeSolutionBi means that
															// helper already reported an error. The row is
															// flagged red and keeps the BI node from the file.
															item.BackColor = Color.Red ;
															item.ForeColor = Color.White ;
															xmlSol.DocumentElement.SelectSingleNode("./solutionbis").AppendChild(xmlSol.ImportNode(node.SelectSingleNode("./solutionbis/solutionbi") , true));
														}
													} else
													{
														// If the BI solution is unknown locally or on
														// another host, the BI node from the file is copied
														// as is and the row keeps normal colours.
														xmlSol.DocumentElement.SelectSingleNode("./solutionbis").AppendChild(xmlSol.ImportNode(node.SelectSingleNode("./solutionbis/solutionbi") , true));
													}
												} catch(Exception )
												{
													xmlSol.DocumentElement.SelectSingleNode("./solutionbis").AppendChild(xmlSol.ImportNode(node.SelectSingleNode("./solutionbis/solutionbi") , true));
													item.BackColor = Color.Red ;
													item.ForeColor = Color.White ;
												}
												
												string sxml = xmlSol.OuterXml ;
												// The Tag becomes the rebuilt root element, which
												// ButtonDel_Click later reads for the id and the
												// solutionbi node.
												item.Tag = xmlSol.DocumentElement;
											}catch(Exception)
											{
												// If building the element failed, the row is flagged
												// and its Tag falls back to the node from the
												// publication file.
												item.BackColor = Color.Red ;
												item.ForeColor = Color.White ;
												item.Tag = node ;
											}
										} else
										{
											// Locked rows keep an empty label and icon index 0,
											// are greyed out, and carry the node from the file as
											// their Tag.
											strLocked = _txtHelper.getText("motYes");
											item = new ListViewItem( new string[]{
											                                     	                    	strSolName ,
											                                     	                    	strLabel ,
											                                     	                      strSolBi,
											                                     	                      strLocked} 
											                        , iIcon 
											                       );
											item.ForeColor = SystemColors.GrayText  ;
											item.Tag = node ;
											
										}
										
										listView1.Items.Add(item) ;
									}
								}
								
							}catch(Exception exp)
							{
								_busobjScopePane.Console.FastDialog.closeAlert();
								_busobjScopePane.Console.StatusText = _txtHelper.getText("errLoadDocPubs");
								MessageBox.Show( _txtHelper.getText("errLoadDocPubs") + "\r\n" +  exp.Message,
								                _txtHelper.getText("titGetDocPubs"),
								                System.Windows.Forms.MessageBoxButtons.OK,
								                MessageBoxIcon.Error);
							}
						}
					}
					// Reached whether or not the file existed, and also after a read or parse
					// error. A failed connect never gets here.
					fsq.close();
					_busobjScopePane.Console.FastDialog.closeAlert();
				}
			}
		}
		#endregion
		
		#region load()
		/// <summary>
		/// Resets the pane before a new launch: both lists are emptied, the detail tab is disabled
		/// and _bHasModif is cleared. It returns false, after a message, when the BUSOBJ component
		/// built from the module node is not ACTIVE.
		/// </summary>
		public override bool load()
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			listView1.Items.Clear() ;
			listView2.Items.Clear() ;
			tabSolBi.Enabled = false ;
			listView2.Enabled = false ;
			_bHasModif = false ;
			
			
			XmlDocument xmlBusObjModule = new XmlDocument();
			// The module node is copied into its own document so that fromXml receives a
			// standalone document whose root is module.
			xmlBusObjModule.LoadXml(_xmlBusObjServer.DocumentElement.SelectSingleNode("./module").OuterXml);
			BeldeLix.Console.AdxComponents.IAdxComponent cmpBusObj = CAdxComponentFactory.getAdxComponentFromType("BUSOBJ" , true , _cfgConfig).fromXml(xmlBusObjModule) ;
			
			if(cmpBusObj.Status != CAdxComponentStatus.ACTIVE)
			{
				MessageBox.Show(_txtHelper.getText("msgBusObjServerNeedConfig"),
				                _txtHelper.getText("msgLoadBusObjPubs"),
				                System.Windows.Forms.MessageBoxButtons.OK,
				                MessageBoxIcon.Error);
				return false;
			}
			
			return true;
		}
		#endregion
		
		#region verifSolution()
		/// <summary>
		/// Checks that a solution can be published and gathers the eight values the publish
		/// configurator needs. pstrOptionsX3Cli is set only on the success path, so every false
		/// return leaves it null.
		/// </summary>
		public bool verifSolution(IAdxSolution pAdxSol , out string[] pstrOptionsX3Cli)
		{
			pstrOptionsX3Cli = null;
			string[] strOptionsCli ;
			try
			{
				//Verification du serveur porte par la Solution
				Serveur srvSol = ServeurProvider.getServeur(pAdxSol.Server , _cfgConfig) ;
				_busobjScopePane.Console.FastDialog.closeAlert();
				// A false from chargeServeur ends the check silently here. Any message is left to
				// chargeServeur.
				if(_busobjCtrl.chargeServeur(srvSol , _cfgConfig) ==  false)
				{
					_busobjScopePane.Console.FastDialog.closeAlert();
					return false ;
				}
				
				_busobjScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait , _txtHelper.getText("msgUpdateSolution") + "(" + pAdxSol.Name + ")");
				
				//On verifie la solution à publier
				SadFsq fsqHost  = new SadFsq(srvSol.getHostName() , srvSol.getPort() , srvSol.getUser() , srvSol.getPwd() , _cfgConfig);
				
				//Connect
				string strCR = fsqHost.connect() ;
				if(strCR != AdxServeur.CST_RESPONSE_OK)
				{
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errCantConnect") ,
					                _txtHelper.getText("errCantConnect"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return false ;
				}
				
				string strPathSep = "\\" ;
				if(fsqHost.PlateForm == ConfigCST.CST_UNIX)
				{
					strPathSep = "/"  ;
				}
				
				byte[] fileContent = null;
				// solution.xml is read from the solution's ConfigPath using the separator of the
				// remote platform.
				strCR = fsqHost.getFile(pAdxSol.ConfigPath + strPathSep + "solution.xml" , out fileContent) ;
				
				if(strCR != AdxServeur.CST_RESPONSE_OK)
				{
					fsqHost.close();
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errCanGetSolution") + "\r\n" + strCR,
					                _txtHelper.getText("titPubSol"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return false ;
				}
				
				StreamReader sr = new StreamReader(new System.IO.MemoryStream(fileContent)) ;
				string strXml = sr.ReadToEnd() ;
				sr.Close() ;
				
				XmlDocument xmlSol = new XmlDocument();
				xmlSol.XmlResolver = null;
				xmlSol.LoadXml(strXml) ;
				// The file is parsed twice. sol is a private copy used for the checks below, and
				// pAdxSol, the caller's object, is also refreshed from the same document, so the
				// caller's solution now carries the file's values.
				CAdxSolution sol = new CAdxSolution(_cfgConfig);
				sol.fromXml(xmlSol) ;
				
				//inforamtions reellles de la solution fourni par le fichier solution
				pAdxSol.fromXml(xmlSol) ;
				
				//On vérifie que dans la solution Xml il n'y a pas encore de module busobj (normalement dans
				//que dans le map_DISK, en tout cas pas dans la solution
				if( xmlSol.SelectSingleNode("/solution/module[@family='BUSOBJ']") != null)
				{
					fsqHost.close();
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errSolDejaBoPub") ,
					                _txtHelper.getText("titPubSol"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return false ;
					
				}
				
				// The application component must be ACTIVE. A solution that is not yet configured
				// cannot be published.
				if(sol.ComponentApplication.Status != CAdxComponentStatus.ACTIVE)
				{
					fsqHost.close();
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errSolMustConfigure")  ,
					                _txtHelper.getText("titPubSol"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return false ;
				}
				
				
				//Recup info de FOLDERS.XML
				fileContent = null;
				// FOLDERS.xml is read over the same connection. The connection is closed right
				// after this read, before its result is checked, so every later path leaves it
				// closed.
				strCR = fsqHost.getFile(pAdxSol.ConfigPath + strPathSep + "FOLDERS.xml" , out fileContent) ;
				fsqHost.close();
				
				if(strCR != AdxServeur.CST_RESPONSE_OK)
				{
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errGetFolders") , 
					                _txtHelper.getText("titPubSol"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return false ;
				}
				
				sr = new StreamReader(new System.IO.MemoryStream(fileContent)) ;
				strXml = sr.ReadToEnd() ;
				sr.Close() ;
				
				XmlDocument xmlFolders = new XmlDocument();
				xmlFolders.XmlResolver = null;
				xmlFolders.LoadXml(strXml) ;
				
				//Chargement des données admin x3, user et  langues, servr infos etc...
				string strServer = "";
				string strPort = "";
				string strDossier = "";
				string strLangue = "";
				string strUser = "";
				string strPwd = "";
				
				// strServer is the host of the solution server. The port is then replaced by the
				// adxd port of the main runtime, and setPort changes fsqHost itself before it is
				// handed to X3AccountForm.
				strServer = fsqHost.getHostName();
				strPort = sol.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport");
				fsqHost.setPort(strPort);
				
				strUser = fsqHost.getUser() ;
				strPwd  = fsqHost.getPwd() ;
				
				// The folder name is the last segment of flddirmain after backslashes become
				// slashes. For example, C:\apps\folders\DEMO becomes C:/apps/folders/DEMO and then
				// DEMO.
				strDossier = sol.ComponentApplication.dictionnaryGet("application.folders.flddirmain").Replace("\\" , "/");
				strDossier =  strDossier.Substring(strDossier.LastIndexOf("/")+1).Trim() ;
				// If FOLDERS.xml has no LANGS entry for that folder id, InnerText is read on null
				// and the catch reports errUnknow.
				strLangue = xmlFolders.SelectSingleNode("/INFOFOLDERS/ACTUAL/FOLDER[@ID='" + strDossier + "']/LANGS").InnerText;
				// Only the first language is kept, so "FRA;ENG" becomes "FRA". A ";" at position 0
				// fails the > 0 test and leaves the string whole.
				if(strLangue.IndexOf(";") >0)
				{
					strLangue = strLangue.Substring(0,strLangue.IndexOf(";"));
				}
				
				_busobjScopePane.Console.FastDialog.closeAlert();
				//Demande user x3 client
				X3AccountForm frmX3Account = new X3AccountForm(fsqHost , 
				                                                strDossier , strLangue , _cfgConfig);
				// Cancelling the account dialog returns false with no message. The alert was
				// already closed just before the dialog opened.
				if(frmX3Account.ShowDialog() != DialogResult.OK)
				{
					return false;
				}
				
				string strUserX3 = frmX3Account.UserX3 ;
				string strPwdX3 = frmX3Account.PassX3 ;
				
				// The positions are fixed by this initializer: folder, account user, account
				// password, language, server, port, system user, system password. The array
				// reaches BusObjConfigurator unnamed, so the order must stay as it is.
				pstrOptionsX3Cli =   new string[]{strDossier , 
					strUserX3 , 
					strPwdX3 ,
					strLangue , 
					strServer , 
					strPort , 
					strUser , 
					strPwd
				};
				
			} catch(Exception exp)
			{
				_busobjScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show(_txtHelper.getText("errUnknow") + "\r\n" + exp.Message,
				                _txtHelper.getText("titPubSol"),
				                System.Windows.Forms.MessageBoxButtons.OK,
				                MessageBoxIcon.Error);
				return false ;
			}
			
			_busobjScopePane.Console.FastDialog.closeAlert();
			return true ;
			
		}
		#endregion
		
		#region createNewNodeSolutionBi()
		/// <summary>
		/// Connects to the BI solution's server, reads its solution.xml and returns a standalone
		/// solutionbi element describing its host, path, database, database link and main runtime.
		/// Every failure shows a message and returns null, which launch and ButtonAdd_Click both
		/// test for.
		/// </summary>
		public  XmlNode createNewNodeSolutionBi(IAdxSolution padxSolBi)
		{
			XmlNode retNode = null;
			try
			{
				//Recuperation de la structure de la solution BI
				Serveur srvSolBi = ServeurProvider.getServeur(padxSolBi.Server , _cfgConfig)  ;
				// The alert is closed before chargeServeur, which may show its own dialogs.
				_busobjScopePane.Console.FastDialog.closeAlert();
				if(_busobjCtrl.chargeServeur(srvSolBi , _cfgConfig) ==  false)
				{
					_busobjScopePane.Console.FastDialog.closeAlert();
					return null ;
				}
				
				// The wait alert names the BI solution being read.
				_busobjScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait , _txtHelper.getText("msgUpdateSolution") + "(" + padxSolBi.Name + ")");
				SadFsq fsqHostBi  = new SadFsq(srvSolBi.getHostName() , srvSolBi.getPort() , srvSolBi.getUser() , srvSolBi.getPwd() , _cfgConfig) ;
				
				//Connect
				string strCR = fsqHostBi.connect() ;
				if(strCR != AdxServeur.CST_RESPONSE_OK)
				{
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errCantConnect") ,
					                _txtHelper.getText("errCantConnect"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return null ;
				}
				
				
				string strPathSepBi = "\\" ;
				if(fsqHostBi.PlateForm == ConfigCST.CST_UNIX)
				{
					strPathSepBi = "/"  ;
				}
				
				byte[] fileContentBi  = null;
				strCR = fsqHostBi.getFile(padxSolBi.ConfigPath + strPathSepBi + "solution.xml" , out fileContentBi) ;
				// The connection is closed immediately after this single read, whatever the
				// outcome.
				fsqHostBi.close();
				if(strCR != AdxServeur.CST_RESPONSE_OK)
				{
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errCanGetSolution") + "\r\n" + strCR,
					                _txtHelper.getText("titPubSol"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return null ;
				}
				
				StreamReader sr = new StreamReader(new System.IO.MemoryStream(fileContentBi))  ;
				string strBiXml = sr.ReadToEnd() ;
				sr.Close();
				XmlDocument xmlBi = new XmlDocument();
				xmlBi.XmlResolver = null;
				xmlBi.LoadXml(strBiXml) ;
				CAdxSolution soltmp = new CAdxSolution(_cfgConfig);
				soltmp.fromXml(xmlBi);
				
				// The BI solution's application component must be ACTIVE before its description is
				// built.
				if(soltmp.ComponentApplication.Status != CAdxComponentStatus.ACTIVE)
				{
					_busobjScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errSolMustConfigure") ,
					                _txtHelper.getText("titPubSol"),
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
					return null ;
				}
				
				
				// The element is built by plain string concatenation. Values are appended
				// unescaped, so an apostrophe or < in a value makes LoadXml throw, and the catch
				// turns that into a message and a null result.
				System.Text.StringBuilder sb = new System.Text.StringBuilder(0);
				
				sb.Append("<solutionbi id='").Append(padxSolBi.Name).Append("'>") ;
				sb.Append("<host>").Append(padxSolBi.Server).Append("</host>") ;
				sb.Append("<path>").Append(padxSolBi.ConfigPath).Append("</path>") ;
				
				sb.Append("<database id='").Append(soltmp.ComponentDatabase.Name).Append("' ");
				
				// The test is a case-sensitive match on "ORACLE". That branch writes sys and
				// SYSTEM accounts, the orasid as name and the oraport as port. Every other type
				// takes the second branch with an instance element, an empty port and sa as both
				// super and admin user.
				if(soltmp.ComponentDatabase.Type == "ORACLE")
				{
					sb.Append("superuser='sys' superpwd='").Append(soltmp.ComponentDatabase.dictionnaryGet("database.software.orainternalpwd")).Append("'>") ;
					sb.Append("<name>").Append(soltmp.ComponentDatabase.dictionnaryGet("database.adonix.orasid")).Append("</name>") ;
					sb.Append("<type>").Append(soltmp.ComponentDatabase.Type).Append("</type>") ;
					sb.Append("<host>").Append(soltmp.ComponentDatabase.ServerName).Append("</host>") ;
					sb.Append("<port>").Append(soltmp.ComponentDatabase.dictionnaryGet("database.software.oraport")).Append("</port>") ;
					sb.Append("<os>").Append(soltmp.ComponentDatabase.dictionnaryGet("component.database.platform")).Append("</os>") ;
					sb.Append("<adminuser>").Append("SYSTEM").Append("</adminuser>") ;
					sb.Append("<adminpwd>").Append(soltmp.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")).Append("</adminpwd>") ;
				} else
				{
					sb.Append("superuser='sa' superpwd='").Append(soltmp.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")).Append("'>") ;
					sb.Append("<instance>").Append(soltmp.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance")).Append("</instance>") ;
					sb.Append("<name>").Append(soltmp.ComponentDatabase.dictionnaryGet("database.adonix.sqlbase")).Append("</name>") ;
					sb.Append("<type>").Append(soltmp.ComponentDatabase.Type).Append("</type>") ;
					sb.Append("<host>").Append(soltmp.ComponentDatabase.ServerName).Append("</host>") ;
					sb.Append("<port>").Append("").Append("</port>") ;
					sb.Append("<os>").Append(soltmp.ComponentDatabase.dictionnaryGet("component.database.platform")).Append("</os>") ;
					sb.Append("<adminuser>").Append("sa").Append("</adminuser>") ;
					sb.Append("<adminpwd>").Append(soltmp.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")).Append("</adminpwd>") ;
				}
				
				// The database link name is the BI solution name, an underscore and the
				// upper-cased short host name. For example, BI1 on a server whose short name is
				// srv01 gives BI1_SRV01.
				sb.Append("<dblink>").Append(padxSolBi.Name).Append("_").Append(Serveur.getShortHostName(padxSolBi.Server , _cfgConfig).ToUpper()).Append("</dblink>") ;
				sb.Append("</database>");
				
				// The runtime block records the main runtime's host, adxd port, path and platform.
				sb.Append("<runtime id='").Append(soltmp.ComponentRuntimeMain.Name).Append("' >") ;
				sb.Append("<host>").Append(soltmp.ComponentRuntimeMain.ServerName).Append("</host>") ;
				sb.Append("<port>").Append(soltmp.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport")).Append("</port>") ;
				sb.Append("<path>").Append(soltmp.ComponentRuntimeMain.Path).Append("</path>") ;
				sb.Append("<os>").Append(soltmp.ComponentRuntimeMain.dictionnaryGet("component.runtime.platform")).Append("</os>") ;
				sb.Append("</runtime>") ;
				
				sb.Append("</solutionbi>") ;
				
				XmlDocument xmlSolBi = new XmlDocument();
				// puis renseignement du doc xml
				xmlSolBi.LoadXml(sb.ToString());
				
				// The returned node belongs to xmlSolBi. launch imports it with ImportNode before
				// appending it to another document.
				retNode = xmlSolBi.DocumentElement;
			}catch(Exception exp)
			{
				_busobjScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show(_txtHelper.getText("errUnknow") + "\r\n" + exp.Message ,
				                _txtHelper.getText("titPubSol"),
				                System.Windows.Forms.MessageBoxButtons.OK,
				                MessageBoxIcon.Error);
				return null;
			}
			
			_busobjScopePane.Console.FastDialog.closeAlert();
			return retNode ;
		}
		#endregion
		
		#region afficheSelectedSol()
		/// <summary>
		/// Fills listView2 with one row built from the solutionbi child of the row's Tag. Only the
		/// host resolution is guarded, so a missing host, path, port, database name, type or dblink
		/// element throws out of this method.
		/// </summary>
		public void afficheSelectedSol(ListViewItem pItemSelected)
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			listView2.Items.Clear();
			tabSolBi.Enabled = true ;
			listView2.Enabled = true ;
			
			XmlNode node = (XmlNode) pItemSelected.Tag ;
			XmlNode nodebi =  node.SelectSingleNode("./solutionbis/solutionbi") ;
			
			string strSolBi = nodebi.Attributes["id"].InnerText;
			string strSolBiHost = nodebi.SelectSingleNode("./host").InnerText;
			string strSolBiPath = nodebi.SelectSingleNode("./path").InnerText;
			
			//Affichage de la solution BI
			CAdxSolutionList  solList = ModuleCtrl.getSolutionListDelegate();
			
			string strRefHostName = null  ;
			string strHostName = "" ;
			string strLabel = "";
			string strLocked = _txtHelper.getText("motNo");
			// These values are read straight from the stored BI node, so the grid shows what the
			// Tag holds, not what the BI server currently reports.
			string strPortSolBi = nodebi.SelectSingleNode("./runtime/port").InnerText;
			string strSolBiDbName = nodebi.SelectSingleNode("./database/name").InnerText;
			string strSolBiDbType = nodebi.SelectSingleNode("./database/type").InnerText;
			string strSolBiDbLink = nodebi.SelectSingleNode("./database/dblink").InnerText;
			
			int  iIcon = 0;
			ListViewItem item  = null;
			
			try
			{
				// strRefHostName stays null if the BI host cannot be resolved.
				strRefHostName =  Serveur.getFullHostName(strSolBiHost , _cfgConfig);
			}catch(Exception){}
			
			//Si oui on récupére les infos de la solution
			if(solList.Contains(strSolBi))
			{
				// Unlike launch, the local Server value is used as is, without getFullHostName.
				// The BI row counts as unlocked only when that raw value equals the resolved host
				// name.
				strHostName = ((IAdxSolution) solList[strSolBi]).Server ;
			}
			
			if (strHostName == strRefHostName)
			{
				IAdxSolution sol = (IAdxSolution) solList[strSolBi];
				strLabel =  sol.Label ;
				iIcon = imageList1.Images.Add(ModuleCtrl.getProductIcon(sol.Type,true , _cfgConfig).ToBitmap() , Color.Transparent) ;
				// The third value is the resolved host, which is null when resolution failed. The
				// row icon is the product icon appended just above.
				item = new ListViewItem(new string[]{
				                                    	                      	strSolBi  ,
				                                    	                      	strLabel ,
				                                    	                        strRefHostName,
				                                    	                        strPortSolBi,
				                                    	                        strSolBiPath,
				                                    	                        strSolBiDbName,
				                                    	                        strSolBiDbType,
				                                    	                        strSolBiDbLink,
				                                    	                        strLocked} ,
				                        iIcon 
				                       );
				
				try
				{
					item.Tag = nodebi ;
				}catch(Exception)
				{
					item.BackColor = Color.Red ;
					item.ForeColor = Color.White ;
					item.Tag = nodebi ;
				}
			} else
			{
				// A BI solution that is unknown locally, or whose server text differs, is shown
				// greyed with icon index 0 and the motYes lock text.
				strLocked = _txtHelper.getText("motYes");
				item = new ListViewItem( new string[]{
				                                     	                        strSolBi   ,
				                                     	                        strLabel ,
				                                     	                        strRefHostName,
				                                     	                        strPortSolBi,
				                                     	                        strSolBiPath,
				                                     	                        strSolBiDbName,
				                                     	                        strSolBiDbType,
				                                     	                        strSolBiDbLink,
				                                     	                        strLocked} 
				                        , iIcon 
				                       );
				item.ForeColor = SystemColors.GrayText  ;
				
				
			}
			
			// Both branches end with the same Tag, the solutionbi node of the selected row.
			item.Tag = nodebi ;
			listView2.Items.Add(item) ;
			
		}
		#endregion
		
		#region ListView1SelectedIndexChanged()
		/// <summary>
		/// Clears and disables the detail grid on every selection change, then fills it again only
		/// if a row is selected. Deselecting therefore leaves the tab empty and disabled.
		/// </summary>
		private  void ListView1SelectedIndexChanged(object sender, System.EventArgs e)
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			listView2.Items.Clear() ;
			tabSolBi.Enabled = false ;
			listView2.Enabled = false ;
			if(listView1.SelectedItems != null
			   && listView1.SelectedItems.Count > 0)
			{
				
				afficheSelectedSol(listView1.SelectedItems[0]) ;
				
			}
			
		}
		#endregion
		
		#region ButtonAdd_Click()
		/// <summary>
		/// Publishes one solution. The user picks it, it is checked for duplicates and by
		/// verifSolution, an optional BI solution is chosen, and its description is built before
		/// the publish configurator runs in a progress dialog.
		/// </summary>
		protected virtual void ButtonAdd_Click(object sender, System.EventArgs e)
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			FrmLstSol frmSolList = new FrmLstSol(ModuleCtrl.getSolutionListDelegate() , _cfgConfig) ;
			if(frmSolList.ShowDialog() == System.Windows.Forms.DialogResult.OK)
			{
				
				IAdxSolution selectedSol = frmSolList.SelectedSol ;
				
				//on recherche le cas ou la solution y est deja, Si oui pas de publication
				ListViewItem alreadyPublished = null;
				// Duplicates are detected by comparing the chosen name with column 0 of each row.
				// On a match a warning is shown, and the short-circuit && below skips
				// verifSolution.
				foreach(ListViewItem item in listView1.Items)
				{
					if(item.SubItems[0].Text == selectedSol.Name)
					{
						alreadyPublished = item;
						MessageBox.Show( _txtHelper.getText("msgAlreadyPublishedSol") , 
						                _txtHelper.getText("titPublication") , 
						                System.Windows.Forms.MessageBoxButtons.OK,
						                MessageBoxIcon.Warning);
						
						break;
					}
				}
				
				string[] strOptionsX3Cli = null ;
				if(alreadyPublished == null && verifSolution(selectedSol , out strOptionsX3Cli))
				{
					
					// The BI solution defaults to the selected solution itself. No keeps that
					// default, Yes opens a second picker, and cancelling that picker sets it to
					// null so nothing is published.
					IAdxSolution solBi = selectedSol ;
					DialogResult result = MessageBox.Show( _txtHelper.getText("msgAskUseSolBi") , 
					                                      _txtHelper.getText("titPublication") , 
					                                      System.Windows.Forms.MessageBoxButtons.YesNoCancel,
					                                      MessageBoxIcon.Question);
					if(result != DialogResult.Cancel)
					{
						
						if(result == DialogResult.Yes)
						{
							FrmLstSolBi frmSolList2 = new FrmLstSolBi(ModuleCtrl.getSolutionListDelegate() , _cfgConfig) ;
							if(frmSolList2.ShowDialog() == System.Windows.Forms.DialogResult.OK)
							{
								solBi = frmSolList2.SelectedSol ;
							}else
							{
								solBi = null ;
							}
						}
						
						if(solBi != null)
						{
							// The BI solution's server is contacted here. A null result has
							// already been reported, so the method just stops.
							XmlNode nodeSolBi = createNewNodeSolutionBi(solBi) ;
							//constructio du bousol et lancement confuigurator
							if(nodeSolBi != null)
							{
								// Each run gets a fresh copy of the module node, so the
								// configurator cannot alter _xmlBusObjServer through this
								// document.
								XmlDocument xmlServer = new XmlDocument() ;
								xmlServer.LoadXml(_xmlBusObjServer.DocumentElement.SelectSingleNode("./module").OuterXml);
								
								// The publish mode is the only one that receives the eight option
								// values from verifSolution.
								BusObjConfigurator confBo = 
									new BusObjConfigurator(
									                       xmlServer , 
									                       "publish" , 
									                       selectedSol ,  
									                       nodeSolBi ,
									                       strOptionsX3Cli , 
									                       _busobjCtrl ,
									                       _cfgConfig);
								
								AdxFrmProgress wizConf = new AdxFrmProgress(confBo , _cfgConfig);
								wizConf.StrTitre = _txtHelper.getText("msgPublishBusObj") ;
								wizConf.ShowDialog() ;
								
								// The wizard trace is copied into _traceHelper only when it is not
								// the global trace object.
								if(_traceHelper != Config.GLOBALTRACE)
								{
									_traceHelper.info("------------------------------------------------------------------\r\n" + wizConf.StrTrace);
								}
								
								// The scope pane reloads the server first, then the pane refreshes
								// to show the new state.
								_busobjScopePane.loadBusObjServer(_xmlBusObjServer);
								refresh_ButtonClick(null ,null) ;
							}
						}
						
					}
					
				}
			}
		}
		#endregion
		
		#region ButtonDel_Click()
		/// <summary>
		/// Unpublishes the selected solution. This is allowed only for rows whose lock column shows
		/// the motNo text, and the check compares the localized text itself.
		/// </summary>
		protected virtual void ButtonDel_Click(object sender, System.EventArgs e)
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			//Recup du title
			if(listView1.SelectedItems != null
			   && listView1.SelectedItems.Count >0)
			{
				//Verif du verou
				if(listView1.SelectedItems[0].SubItems[3].Text == _txtHelper.getText("motNo"))
				{
					
					//Recup des infos lornetro
					CAdxSolutionList  solList = ModuleCtrl.getSolutionListDelegate();
					// For an unlocked row, launch required the solution to be in the local list,
					// so the indexer lookup by id finds it. The Tag may be either the rebuilt
					// element or the node from the file.
					XmlNode nodeSol = (XmlNode) listView1.SelectedItems[0].Tag ;
					XmlNode nodeSolBi = nodeSol.SelectSingleNode("./solutionbis/solutionbi") ;
					IAdxSolution selectedSol = (IAdxSolution) solList[nodeSol.Attributes["id"].InnerText];
					
					
					if(MessageBox.Show(_txtHelper.getText("msgAskDecrocheBusObj") , _txtHelper.getText("titUnpubSol")  , System.Windows.Forms.MessageBoxButtons.YesNo , MessageBoxIcon.Question) == DialogResult.Yes)
					{
						
						XmlDocument xmlServer = new XmlDocument() ;
						xmlServer.LoadXml(_xmlBusObjServer.DocumentElement.SelectSingleNode("./module").OuterXml);
						// The unpublish mode uses the overload without an options array. The BI
						// node comes from the row Tag as stored by launch.
						BusObjConfigurator confBo = 
							new BusObjConfigurator(
							                       xmlServer , 
							                       "unpublish" , 
							                       selectedSol , 
							                       nodeSolBi , 
							                       _busobjCtrl ,
							                       _cfgConfig);
						
						AdxFrmProgress wizConf = new AdxFrmProgress(confBo , _cfgConfig);
						wizConf.StrTitre = _txtHelper.getText("titUnpubSol") ;
						wizConf.ShowDialog() ;
						
						if(_traceHelper != Config.GLOBALTRACE)
						{
							_traceHelper.info("------------------------------------------------------------------\r\n" + wizConf.StrTrace);
						}
						
						_busobjScopePane.loadBusObjServer(_xmlBusObjServer);
						refresh_ButtonClick(null ,null) ;
						
					}
					
				} else
				{
					MessageBox.Show(_txtHelper.getText("msgLockedSol") , 
					                _txtHelper.getText("titUnpubSol") , 
					                System.Windows.Forms.MessageBoxButtons.OK,
					                MessageBoxIcon.Warning);
				}
				
			}
		}
		#endregion
		
		#region ButtonPublish_Click()
		protected virtual void ButtonPublish_Click(object sender, System.EventArgs e)
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			XmlDocument xmlConfig = new XmlDocument();
			
		}
		#endregion
		
		#region HelpBusObj()
		/// <summary>
		/// Loads the compiled help resource and opens the topic for this screen. If the resource is
		/// not found, nothing is shown, and a throwaway Button is passed as the parent control.
		/// </summary>
		public void HelpBusObj(object sender, EventArgs e)
		{
			
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name) ;
			}
			
			
			BeldeLix.Console.Resources.Help.HelpObject hlpHelp = (BeldeLix.Console.Resources.Help.HelpObject) RessourceHelper.getResource(ResourceTypes.HELP , "ADX_Help_Install.chm" , _cfgConfig);
			if(hlpHelp != null)
			{
				// show a page from compiled help
				hlpHelp.ShowHelpTopic(new System.Windows.Forms.Button() ,  "CONSOLE/SRVBUSOBJ.htm");
			}
			
			return ;
		}
		#endregion
		

		#region InitializeComponent()
		/// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.listView1 = new System.Windows.Forms.ListView();
			this.column1 = new System.Windows.Forms.ColumnHeader();
			this.column2 = new System.Windows.Forms.ColumnHeader();
			this.column3 = new System.Windows.Forms.ColumnHeader();
			this.column4 = new System.Windows.Forms.ColumnHeader();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.splitter1 = new System.Windows.Forms.Splitter();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tabSolBi = new System.Windows.Forms.TabPage();
			this.panel3 = new System.Windows.Forms.Panel();
			this.listView2 = new System.Windows.Forms.ListView();
			this.panel4 = new System.Windows.Forms.Panel();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader8 = new System.Windows.Forms.ColumnHeader();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.tabControl1.SuspendLayout();
			this.tabSolBi.SuspendLayout();
			this.panel3.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.tabControl1);
			this.panel2.Controls.Add(this.splitter1);
			this.panel2.Controls.Add(this.listView1);
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
			                                                                        	this.column1,
			                                                                        	this.column2,
			                                                                        	this.column3,
			                                                                        	this.column4});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Top;
			this.listView1.FullRowSelect = true;
			this.listView1.GridLines = true;
			this.listView1.HideSelection = false;
			this.listView1.Location = new System.Drawing.Point(3, 3);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(574, 193);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 0;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.ListView1SelectedIndexChanged);
			// 
			// column1
			// 
			this.column1.Width = 158;
			// 
			// column2
			// 
			this.column2.Width = 187;
			// 
			// column3
			// 
			this.column3.Width = 168;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// splitter1
			// 
			this.splitter1.Dock = System.Windows.Forms.DockStyle.Top;
			this.splitter1.Location = new System.Drawing.Point(3, 196);
			this.splitter1.Name = "splitter1";
			this.splitter1.Size = new System.Drawing.Size(574, 3);
			this.splitter1.TabIndex = 1;
			this.splitter1.TabStop = false;
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add(this.tabSolBi);
			this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tabControl1.ImageList = this.imageList1;
			this.tabControl1.Location = new System.Drawing.Point(3, 199);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(574, 230);
			this.tabControl1.TabIndex = 2;
			// 
			// tabSolBi
			// 
			this.tabSolBi.Controls.Add(this.panel3);
			this.tabSolBi.Location = new System.Drawing.Point(4, 23);
			this.tabSolBi.Name = "tabSolBi";
			this.tabSolBi.Size = new System.Drawing.Size(566, 203);
			this.tabSolBi.TabIndex = 0;
			this.tabSolBi.Text = "tabPage1";
			// 
			// panel3
			// 
			this.panel3.Controls.Add(this.listView2);
			this.panel3.Controls.Add(this.panel4);
			this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel3.Location = new System.Drawing.Point(0, 0);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(566, 203);
			this.panel3.TabIndex = 0;
			// 
			// listView2
			// 
			this.listView2.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
			                                                                        	this.columnHeader1,
			                                                                        	this.columnHeader2,
			                                                                        	this.columnHeader3,
			                                                                        	this.columnHeader4,
			                                                                        	this.columnHeader5,
			                                                                        	this.columnHeader6,
			                                                                        	this.columnHeader7,
			                                                                        	this.columnHeader8});
			this.listView2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView2.FullRowSelect = true;
			this.listView2.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView2.HideSelection = false;
			this.listView2.GridLines = true;
			this.listView2.Location = new System.Drawing.Point(0, 0);
			this.listView2.MultiSelect = false;
			this.listView2.Name = "listView2";
			this.listView2.Size = new System.Drawing.Size(566, 203);
			this.listView2.SmallImageList = this.imageList1;
			this.listView2.TabIndex = 1;
			this.listView2.View = System.Windows.Forms.View.Details;
			// 
			// panel4
			// 
			this.panel4.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel4.Location = new System.Drawing.Point(0, 203);
			this.panel4.Name = "panel4";
			this.panel4.Size = new System.Drawing.Size(566, 0);
			this.panel4.TabIndex = 0;
			// 
			// columnHeader1
			// 
			this.columnHeader1.Width = 104;
			// 
			// columnHeader2
			// 
			this.columnHeader2.Width = 131;
			// 
			// columnHeader3
			// 
			this.columnHeader3.Width = 99;
			// 
			// columnHeader4
			// 
			this.columnHeader4.Width = 73;
			// 
			// columnHeader5
			// 
			this.columnHeader5.Width = 69;
			// 
			// columnHeader6
			// 
			this.columnHeader6.Width = 97;
			// 
			// BusObjPublicationsPanel
			// 
			this.Name = "BusObjPublicationsPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.tabControl1.ResumeLayout(false);
			this.tabSolBi.ResumeLayout(false);
			this.panel3.ResumeLayout(false);
			this.ResumeLayout(false);
			
		}
		#endregion
	}
}
