/*
 * Builds the XML descriptions a console module uses for a Java server and the Adonix solutions it
 * publishes, and picks which result panel to show. loadServer extends the base load by storing the
 * server version as a <version> child of the server document. The result-pane loaders read that
 * <version> child later, so the server must be loaded before the publications pane can choose
 * between its panel variants. getXmlValueFromComponent merges live component values into a
 * parameter dictionary in place. The two createNewNodeSolution methods connect over SadFsq,
 * download solution.xml (and FOLDERS.xml for the second), check the solution, and return a new
 * <solution> document, or null after telling the user what failed.
 */
using System;
using System.Xml;
using System.Windows.Forms;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.JavaServer.ResultPanes;

namespace BeldeLix.Console.JavaServer 
{	
	/// <summary>
	/// Description résumée de JavaServerCtrl.
	/// </summary>
	public class JavaServerCtrl : ModuleCtrl
	{
		/// <summary>
		/// Module whose toolbar and menu arrays are read and written back by
		/// updateModuleMenuAndToolBar and passed to every result panel this class creates.
		/// </summary>
		private ModuleJavaServer _moduleJavaServer;
		/// <summary>
		/// Scope pane that loads the server for the result-pane methods and owns the console whose
		/// wait alert the solution methods open and close.
		/// </summary>
		private JavaServerScopePane _moduleJavaServerScopePane;
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Constructeur
		/// </summary>
		/// <param name="pmoduleJavaServer"></param>
		/// <param name="pmoduleJavaServerScopePane"></param>
		/// <param name="pcfgConfig"></param>
		public JavaServerCtrl(ModuleJavaServer pmoduleJavaServer, JavaServerScopePane pmoduleJavaServerScopePane, Config pcfgConfig) : base(pmoduleJavaServer, pmoduleJavaServerScopePane, pcfgConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pmoduleJavaServer=\"" + pmoduleJavaServer + "\",pmoduleJavaServerScopePane=\"" + pmoduleJavaServerScopePane + "\",pcfgConfig=\"" + pcfgConfig + "\"]");

			// The base constructor runs first; these assignments then set the fields later methods
			// rely on (_console, _cfgConfig, _traceHelper, _textHelper), so they must stay in the
			// constructor.
			_moduleJavaServer = pmoduleJavaServer;
			_moduleJavaServerScopePane = pmoduleJavaServerScopePane;
			_console = pmoduleJavaServerScopePane.Console;
			_cfgConfig = pcfgConfig;
			_traceHelper = _cfgConfig.MODULETRACE;
			_textHelper = RessourceHelper.getText(_cfgConfig);

		}
		//---------------------------------------------------------------------
		/// <summary>
		/// Mise à jour du module Menu et ToolBar
		/// </summary>
		/// <param name="pScreenType"></param>
		public void updateModuleMenuAndToolBar(JavaServerScreenType pScreenType)
		{	
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pScreenType=\"" + pScreenType + "\"]");

			// Every toolbar button is un-pushed and every menu entry unchecked first, so after the
			// switch at most one screen is marked, or none for an unlisted type.
			IToolBarButton[] toolBarButton = _moduleJavaServer.ModuleToolBar;
			foreach(IToolBarButton btTB in toolBarButton)
			{
				btTB.Pushed = false;
			}
			
			IMenuEntry[] oMenuEntry = _moduleJavaServer.ModuleMenu;
			foreach(IMenuEntry entryM in oMenuEntry)
			{
				entryM.Checked = false;
			}
			
			//Selecte
			switch(pScreenType)
			{	

				// Index 3, 4 or 5 is used both for the toolbar button and for the child of the
				// first menu entry, so both arrays must hold at least six items in the same order
				// or this throws IndexOutOfRangeException.
				case JavaServerScreenType.JAVASERVER:
					toolBarButton[3].Pushed = true;
					oMenuEntry[0].Childs[3].Checked = true;
					break;
				case JavaServerScreenType.SERVICES:
					toolBarButton[4].Pushed = true;
					oMenuEntry[0].Childs[4].Checked = true;
					break;
				case JavaServerScreenType.PUBLICATIONS:
					toolBarButton[5].Pushed = true;
					oMenuEntry[0].Childs[5].Checked = true;
					break;
				default:
					break;
			}
			
			// The modified arrays are assigned back through the module properties rather than
			// relying only on the in-place changes.
			_moduleJavaServer.ModuleToolBar = toolBarButton;
			_moduleJavaServer.ModuleMenu = oMenuEntry;
			
		} //Fin updateModuleMenuAndToolBar
		//------------------------------  Fin MAJ IHM --------------------------
		#region Chargement JavaServer
		/**
		 * Chargement du serveur selon le type de serveur voulu
		 */ 
		/// <summary>
		/// Chargement JavaServer
		/// </summary>
		public bool loadJavaServer(XmlDocument pxmlJavaServer)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlJavaServer=\"" + pxmlJavaServer + "\"]");

			// Thin logged wrapper; all the work is in the loadServer override below.
			return loadServer(pxmlJavaServer);
		}
		//------------------------------------------------------------------------
		/// <summary>
		/// Chargement des composants
		/// </summary>
		/// <param name="pxmlServer"></param>
		/// <returns></returns>
		public override bool loadServer(XmlDocument pxmlServer)
		{				
			// chargement du serveur pirncipal
			if (base.loadServer(pxmlServer))
			{
				// Runs only after the base load succeeds; the wait alert covers the version
				// lookup, which may query the web server.
				_console.FastDialog.alert(IConsoleAlertIcon.Wait, _textHelper.getText("msgLoadJavaServerVersion"));
				// chargement infos ADXD,...   
				XmlDocument xmlProperties = new XmlDocument();
				// The first <module> child of the root is copied into its own document to build
				// the CAdxComponent used for the version query; a missing <module> throws
				// NullReferenceException here.
				xmlProperties.LoadXml(pxmlServer.DocumentElement.SelectSingleNode("./module").OuterXml);
				CAdxComponent cAdxComponent = new CAdxComponent(xmlProperties, _cfgConfig);
								
				string sVersion = "";
				// A <version> already stored in the document is reused, so a reload does not query
				// the server again.
				if (pxmlServer.DocumentElement.SelectSingleNode("./version") != null)
				{
					sVersion = pxmlServer.DocumentElement.SelectSingleNode("./version").InnerText;
				}
				else
				{
					// When the version cannot be obtained, the alert is closed before the modal
					// message box and false is returned, so the caller shows no panel.
					if (!getWebServerVersion(cAdxComponent, out sVersion, true, _cfgConfig))
					{
						_console.FastDialog.closeAlert();
						MessageBox.Show(_textHelper.getText("errCanGetJavaServerVersion"),_textHelper.getText("msgLoadJavaServerVersion"), MessageBoxButtons.OK,MessageBoxIcon.Stop);
						return false;
					}

					if (pxmlServer.DocumentElement.SelectSingleNode("./version") != null)
					{
						pxmlServer.DocumentElement.RemoveChild(pxmlServer.DocumentElement.SelectSingleNode("./version"));
					}
					// The version is appended as a <version> child of the root;
					// loadPublicationsResultPane reads it from there.
					XmlNode xmlChildNode = pxmlServer.CreateElement("version");
					xmlChildNode.InnerText = sVersion;
					pxmlServer.DocumentElement.AppendChild(xmlChildNode);
				}
			}
			else 
			{
				return false;
			}
			return true;
		}

		//------------------------------------------------------------------------
		#endregion

		// ***********************************************************************************************
		// *  PANELS METHODS
		// ***********************************************************************************************
		#region Loading Results Panels
		/// <summary>
		/// Chargement JavaServer
		/// </summary>
		public void loadJavaServerResultPane(XmlDocument pxmlJavaServer)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlJavaServer=\"" + pxmlJavaServer + "\"]");

			// The new panel is installed only if the current module panel unloads and the scope
			// pane loads the server; if either returns false, the current panel stays on screen.
			if (_console.unloadModulePanel())
				if  (_moduleJavaServerScopePane.loadJavaServer(pxmlJavaServer))
					_console.setModulePanel(new JavaServerPanel(_moduleJavaServer, pxmlJavaServer, _cfgConfig));

		}

		/// <summary>
		/// Chargement des services du JavaServer
		/// </summary>
		public void loadServicesResultPane(XmlDocument pxmlJavaServer)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlJavaServer=\"" + pxmlJavaServer + "\"]");

			// A document that already has a <module> child is taken as loaded, so the scope-pane
			// load is skipped by the short-circuit ||.
			if  (_console.unloadModulePanel())
				if ((pxmlJavaServer.DocumentElement.SelectSingleNode("./module") != null) || (_moduleJavaServerScopePane.loadJavaServer(pxmlJavaServer)))
					_console.setModulePanel(new JavaServerServicesPanel(_moduleJavaServer, pxmlJavaServer, _cfgConfig));
		}

		/// <summary>
		/// Chargement des publications du JavaServer
		/// </summary>
		public void loadPublicationsResultPane(XmlDocument pxmlJavaServer)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlJavaServer=\"" + pxmlJavaServer + "\"]");

			if  (_console.unloadModulePanel())
			{
				if ((pxmlJavaServer.DocumentElement.SelectSingleNode("./module") != null) || (_moduleJavaServerScopePane.loadJavaServer(pxmlJavaServer)))
				{
					//cas selon la version
					string strVersion = null;
					
					//gestion du paneau eclaté
					strVersion = pxmlJavaServer.DocumentElement.SelectSingleNode("./version").InnerText;
					// Any version not starting with "JAV." gets the publications panel.
					if (!strVersion.StartsWith("JAV."))
					{	
						_console.setModulePanel(new JavaServerPublicationsPanel(_moduleJavaServer, pxmlJavaServer, _cfgConfig));
					}
					else
					{	
						// The four-character "JAV." prefix is removed and the rest parsed as an
						// integer: "JAV.109" gives 109, below 110, so the publications panel;
						// "JAV.110" gives 110, so the folders panel. A non-numeric rest makes
						// Int32.Parse throw FormatException.
						strVersion = strVersion.Substring(4);
						if (Int32.Parse(strVersion) < 110)
						{
							_console.setModulePanel(new JavaServerPublicationsPanel(_moduleJavaServer, pxmlJavaServer, _cfgConfig));
						}
						else
						{
							_console.setModulePanel(new JavaServerFoldersPanel(_moduleJavaServer, pxmlJavaServer, _cfgConfig));
						}
					}
				}
			}
		}
		#endregion 

		#region Manage Folders			 
		/// <summary>
		/// Lecture du fichier dictionnaire et fusion avec valeur
		/// </summary>
		public virtual XmlDocument getXmlValueFromComponent (XmlDocument pxmlDictionnary, XmlNode pxmlComponentValues)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlDictionnary=\"" + pxmlDictionnary + "\",pxmlComponentValues=\"" + pxmlComponentValues + "\"]");

			// pxmlDictionnary is changed in place and the same instance is returned; on any
			// failure an ApplicationException wrapping the cause is thrown instead.
			XmlDocument xmlReportXDictionary = null;
			try
			{
				// Each param is expected to carry an "id" attribute naming the matching child of
				// pxmlComponentValues; a missing id throws and is wrapped by the catch below.
				XmlNodeList xmlConfigParamNodeList = pxmlDictionnary.SelectNodes("/x3webadmin/reply/data/params/param");
				// These four names are removed first and then rebuilt, so each param ends with
				// exactly one of each, whatever it held before.
				string[] rgDataNodesUnwanted = new string[] {"value_current","value_init","changed","updated"};
				string sParamName = "";
				
				// on parcours tous les params (i.e.: chaque éléments "param") on ajoute les noeuds
				foreach (XmlNode xmlConfigParamNode in xmlConfigParamNodeList) 
				{
					sParamName = xmlConfigParamNode.Attributes["id"].Value;
					if (log.IsDebugEnabled) 
						log.Debug(string.Format ("Checking unwanted value \"{0}\" in report dictionary !",xmlConfigParamNode.Name));
					foreach(string sDataNodeUnwanted in rgDataNodesUnwanted)
					{
						// Each existing child with one of these names is logged as an error and
						// removed before the fresh values are appended.
						XmlNode xmlTmp = xmlConfigParamNode.SelectSingleNode ("./"+sDataNodeUnwanted);
						if (xmlTmp!=null)
						{
							if (log.IsErrorEnabled) 
								log.Error(string.Format ("Deleting unwanted value \"{0}\" in dictionary ",xmlTmp.Name));
							_traceHelper.error(string.Format(_textHelper.getText("Noeud {0} non valide dans le fichier dictionnaire"),xmlTmp.Name));
							xmlConfigParamNode.RemoveChild(xmlTmp);
						}
					}
					if (log.IsInfoEnabled) 
						log.Debug(string.Format ("Adding current value \"{0}\" in dictionary",xmlConfigParamNode.Name));
					// The same list drives the rebuild, so one element per name is appended in
					// list order.
					foreach(string sNodeName in rgDataNodesUnwanted)
					{
						XmlNode xmlChild = pxmlDictionnary.CreateElement(sNodeName);
						string sValueCurrent = "";
						try 
						{
							// A component with no child named after the param makes
							// SelectSingleNode return null and .InnerText throw; the empty catch
							// keeps the value as "".
							sValueCurrent = pxmlComponentValues.SelectSingleNode("./"+sParamName).InnerText;
						}
						catch (Exception){}
						// sValueInit is always equal to sValueCurrent here, which drives the
						// comparisons in the switch below.
						string sValueInit = sValueCurrent;
						string sValueDefault = "";
						// The fallback value comes from <default>, or from <valueinit> when there
						// is no <default>; it stays "" if neither exists.
						if (xmlConfigParamNode.SelectSingleNode("./default")!=null)
						{
							sValueDefault = xmlConfigParamNode.SelectSingleNode("./default").InnerText;
						}
						else if (xmlConfigParamNode.SelectSingleNode("./valueinit")!=null)
						{
							sValueDefault = xmlConfigParamNode.SelectSingleNode("./valueinit").InnerText;
						}
						switch(sNodeName)
						{
							case "value_current" : 
								// An empty current value is replaced by the fallback when one
								// exists: id "port" with no component value and
								// <default>8080</default> gives value_current "8080"; a component
								// value "9000" is kept as is.
								if ((sValueInit == "" || sValueInit == null) && sValueCurrent == sValueInit && sValueDefault != "")
								{
									xmlChild.InnerText = sValueDefault;
								}
								else
								{
									xmlChild.InnerText = sValueInit;
								}
								break;

							case "value_init" : 
								xmlChild.InnerText = sValueCurrent;
								break;
								
							// "True" marks a param whose value came from its fallback, matching
							// the value_current substitution above; in the 8080 example changed is
							// True.
							case "changed" : 																					
								if ((sValueInit == "") &&
									( sValueCurrent == sValueInit) &&
									( sValueDefault != ""))
								{
									xmlChild.InnerText = bool.TrueString;
								}
								else
								{
									xmlChild.InnerText = bool.FalseString;
								}
								break;

							case "updated" :
								// Because sValueInit was copied from sValueCurrent, this compares
								// equal values, so updated is always "False".
								if ( sValueCurrent == sValueInit )
									xmlChild.InnerText = bool.FalseString;
								else 
									xmlChild.InnerText = bool.TrueString;
								break;

							default :
								break;
						}
						xmlConfigParamNode.AppendChild(xmlChild);
					}
				}
				
				xmlReportXDictionary = pxmlDictionnary;
			}
			catch (Exception ex)
			{
				_traceHelper.error(_textHelper.getText("errLoadJavaServerDict"));			
				if (log.IsErrorEnabled) log.Error("Error loading JavaServer dictionary !",ex);
				throw new ApplicationException(_textHelper.getText("errLoadDict")+"\r\n"+ex.Message,ex);		
			}
			return xmlReportXDictionary;
		} // Fin getXmlValueFromComponent
		#endregion

		#region loadAndManage High Level Instances
		/// <summary>
		/// Création d'un noeud Solution
		/// </summary>
		/// <param name="pxmlServer"></param>
		/// <param name="pAdxSol"></param>
		/// <returns></returns>
		public XmlDocument createNewNodeSolution(XmlDocument pxmlServer, IAdxSolution pAdxSol)
		{
			// Holds the SadFsq only while it is connected, so the catch block can close it; it is
			// set back to null before the normal close.
			SadFsq connectedFsq = null;
			XmlDocument xmlSolutionNode = null;
			try
			{
				Serveur serveur = ServeurProvider.getServeur(pAdxSol.Server, _cfgConfig);
				// The wait alert is closed before chargeServeur runs, and again if chargeServeur
				// fails, before null is returned.
				_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
				if (!chargeServeur(serveur, _cfgConfig))
				{
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					return null;
				}

				_moduleJavaServerScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait,_textHelper.getText("msgUpdateSolution")+"("+pAdxSol.Name+")");	

				// FSQ connection
				SadFsq sadfsq = new SadFsq(serveur.getHostName(), serveur.getPort(), serveur.getUser(), serveur.getPwd(),_cfgConfig);				
				// Any reply other than CST_RESPONSE_OK aborts with a message; no connection is
				// stored yet, so nothing is closed.
				string sReply = sadfsq.connect();
				if (sReply != AdxServeur.CST_RESPONSE_OK)
				{
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errCantConnect"),_textHelper.getText("errCantConnect"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}
				
				connectedFsq = sadfsq;

				// The path separator follows the platform SadFsq reports: "/" for Unix, "\\"
				// otherwise, so the file read is ConfigPath/solution.xml or
				// ConfigPath\solution.xml.
				string sSeparator = "\\";
				if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
				{
					sSeparator = "/";
				}


				// download solution.xml
				byte[] filebuffer = null;
				// Every early return from here on closes the connection and the alert before
				// showing its message.
				sReply = sadfsq.getFile(pAdxSol.ConfigPath+sSeparator+"solution.xml",out filebuffer);
				if (sReply!=AdxServeur.CST_RESPONSE_OK)
				{
					sadfsq.close();
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errCanGetSolution")+"\r\n"+sReply,_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}
			
				// create XmlDocument
				System.IO.MemoryStream mstr = new System.IO.MemoryStream(filebuffer);
				// The downloaded bytes are decoded with StreamReader's default UTF-8 handling
				// (honouring a byte-order mark) before LoadXml parses them.
				System.IO.StreamReader strrdr = new System.IO.StreamReader(mstr);
				string strResult = strrdr.ReadToEnd();				
				strrdr.Close();			
				XmlDocument xmlResult = new XmlDocument();						
				xmlResult.LoadXml(strResult);

				// check solution status and web http alias 
				CAdxSolution clsADxSol = new CAdxSolution(_cfgConfig);
				clsADxSol.fromXml(xmlResult);
				// A solution whose application component is not ACTIVE, or that has an empty
				// application.http.alias entry, is refused with a message and null.
				if (clsADxSol.ComponentApplication.Status != CAdxComponentStatus.ACTIVE)
				{
					sadfsq.close();
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errSolMustConfigure"),_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}
				if (clsADxSol.ComponentApplication.dictionnaryGet("application.http.alias") == "")
				{
					sadfsq.close();
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errWebHttpAppli"),_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}


				// Cleared before close so an exception later in the method does not make the catch
				// close the connection a second time.
				connectedFsq = null;
				sadfsq.close();

				// pAdxSol is refreshed from the downloaded solution.xml, so the caller's object is
				// changed even though a new document is returned.
				pAdxSol.fromXml(xmlResult);
				xmlSolutionNode = pAdxSol.toXmlDef();

				// create solution xml node and add a "http" node
				XmlDocument xmltmp = new XmlDocument();
				// An <http> element with all attributes empty is appended so the statements below
				// can set each attribute by name; the XPath "/solution/http" expects toXmlDef to
				// return a root named solution.
				xmltmp.LoadXml("<http filepath=\"\" hostname=\"\" hostnamepublic=\"\"  httpalias=\"\" networkpath=\"\" portnum=\"\" portpublicof=\"\"/>");
				xmlSolutionNode.DocumentElement.AppendChild(xmlSolutionNode.ImportNode(xmltmp.DocumentElement,true));

				// add id attribute
				XmlAttribute attrib1 = xmlSolutionNode.CreateAttribute("id");
				attrib1.InnerText = pAdxSol.Name;
				xmlSolutionNode.DocumentElement.Attributes.Append(attrib1);



				// complete <http filepath hostname httpalias networkpath portnum portpublicof> node
				XmlNode xmlModuleAPPNode = xmlResult.SelectSingleNode("/solution/module[@family='APPLICATION']");
				// The platform is compared case-insensitively: path "/opt/app" on "unix" gives
				// filepath "/opt/app/X3_PUB"; any other platform appends "\\X3_PUB".
				if (string.Compare(xmlModuleAPPNode.SelectSingleNode("./component.application.platform").InnerText,"UNIX",true) == 0)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["filepath"].InnerText =xmlModuleAPPNode.SelectSingleNode("./component.application.path").InnerText+"/X3_PUB";
				}
				else
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["filepath"].InnerText =xmlModuleAPPNode.SelectSingleNode("./component.application.path").InnerText+"\\X3_PUB";
				}
				xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["hostname"].InnerText =xmlModuleAPPNode.SelectSingleNode("./component.application.servername").InnerText;
				// hostnamepublic, networkpath and portpublicof are filled only when
				// application.http.uncx3pubpath exists; otherwise they stay "".
				if (xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath") != null)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["hostnamepublic"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.hostnamepublic").InnerText;
				}
				// The alias, servername, path and port children are read without a null check; a
				// missing one throws and the catch reports errUnknow and returns null.
				xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["httpalias"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.alias").InnerText;
				if (xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath") != null)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["networkpath"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath").InnerText;
				}
				xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["portnum"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.port").InnerText;
				if (xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath") != null)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["portpublicof"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.portpublic").InnerText;
				}
			}
			catch (Exception ex)
			{
				// Any exception closes a still-open connection and the alert, shows the message
				// and returns null instead of rethrowing.
				if (connectedFsq != null) connectedFsq.close();
				_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show(_textHelper.getText("errUnknow")+"\r\n"+ex.Message,_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
				return null;
			}
			// Success path: the alert is closed and the new document returned.
			_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
			return xmlSolutionNode;
		}
		//---------------------------------------------------------------------

		/// <summary>
		/// Création d'un noeud Solution avec ses dossiers et ses connexions
		/// </summary>
		/// <param name="pxmlServer"></param>
		/// <param name="pAdxSol"></param>
		/// <returns></returns>
		public XmlDocument createNewNodeSolution2(XmlDocument pxmlServer, IAdxSolution pAdxSol)
		{
			// Same download and checks as createNewNodeSolution, but builds the <solution>
			// document itself and adds folder and connection lists from the server files.
			XmlDocument xmlSolutionNode = null;
			try
			{
				Serveur serveur = ServeurProvider.getServeur(pAdxSol.Server, _cfgConfig);
				_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
				if (!chargeServeur(serveur, _cfgConfig))
				{
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					return null;
				}

				_moduleJavaServerScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait,_textHelper.getText("msgUpdateSolution")+"("+pAdxSol.Name+")");	

				// FSQ connection
				SadFsq sadfsq = new SadFsq(serveur.getHostName(), serveur.getPort(), serveur.getUser(), serveur.getPwd(),_cfgConfig);				
				string sReply = sadfsq.connect();
				if (sReply != AdxServeur.CST_RESPONSE_OK)
				{
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errCantConnect"),_textHelper.getText("errCantConnect"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}
				
				string sSeparator = "\\";
				if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
				{
					sSeparator = "/";
				}


				// download solution.xml
				byte[] filebuffer = null;
				sReply = sadfsq.getFile(pAdxSol.ConfigPath+sSeparator+"solution.xml",out filebuffer);
				if (sReply!=AdxServeur.CST_RESPONSE_OK)
				{
					sadfsq.close();
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errCanGetSolution")+"\r\n"+sReply,_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}
			
				// create XmlDocument
				System.IO.MemoryStream mstr = new System.IO.MemoryStream(filebuffer);
				System.IO.StreamReader strrdr = new System.IO.StreamReader(mstr);
				string strResult = strrdr.ReadToEnd();				
				strrdr.Close();			
				XmlDocument xmlResult = new XmlDocument();						
				xmlResult.LoadXml(strResult);

				// check solution status and web http alias 
				CAdxSolution clsADxSol = new CAdxSolution(_cfgConfig);
				clsADxSol.fromXml(xmlResult);
				if (clsADxSol.ComponentApplication.Status != CAdxComponentStatus.ACTIVE)
				{
					sadfsq.close();
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errSolMustConfigure"),_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}
				if (clsADxSol.ComponentApplication.dictionnaryGet("application.http.alias") == "")
				{
					sadfsq.close();
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errWebHttpAppli"),_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}

				// download FOLDERS.XML
				byte[] filebufferf = null;
				sReply = sadfsq.getFile(pAdxSol.ConfigPath+sSeparator+"FOLDERS.xml", out filebufferf);
				// The connection is closed right after the FOLDERS.xml request, before its reply
				// is checked, since nothing more is downloaded; the rest works on the two parsed
				// documents.
				sadfsq.close();
				if (sReply!=AdxServeur.CST_RESPONSE_OK)
				{
					_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_textHelper.getText("errGetFolders"),_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
					return null;
				}

				// create xml folders
				System.IO.MemoryStream mstrf = new System.IO.MemoryStream(filebufferf);
				System.IO.StreamReader strrdrf = new System.IO.StreamReader(mstrf);
				string strResultf = strrdrf.ReadToEnd();				
				strrdrf.Close();			
				XmlDocument xmlResultf = new XmlDocument();						
				xmlResultf.LoadXml(strResultf);

				xmlSolutionNode = new XmlDocument();		
				// The skeleton supplies the id and product attributes and the dossiers, connexions
				// and http containers that later steps fill by XPath.
				xmlSolutionNode.LoadXml("<solution id=\"\" product=\"\"><dossiers/><connexions/><http filepath=\"\" hostname=\"\" hostnamepublic=\"\"  httpalias=\"\" networkpath=\"\" portnum=\"\" portpublicof=\"\" /></solution>");

				// complete "id" attribute
				xmlSolutionNode.DocumentElement.Attributes["id"].InnerText = pAdxSol.Name;

				// complete "product" attribute
				if (pAdxSol.Type != "GEO" && pAdxSol.Type != "INN" && pAdxSol.Type != "ABE")
				{
					xmlSolutionNode.DocumentElement.Attributes["product"].InnerText = "ADX";
				}
				else
				{
					xmlSolutionNode.DocumentElement.Attributes["product"].InnerText = pAdxSol.Type;
				}

				// complete versolsup
				if (xmlResultf.DocumentElement.Attributes["versolsup"] != null)
				{				
					XmlAttribute a2 = xmlSolutionNode.CreateAttribute("versolsup");
					a2.InnerText = xmlResultf.DocumentElement.Attributes["versolsup"].InnerText;
					xmlSolutionNode.DocumentElement.Attributes.Append(a2);
				}

				// complete folders list
				XmlNodeList xmlnlFolders = xmlResultf.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER");
				string sFolderIds = "";
				// Each /INFOFOLDERS/ACTUAL/FOLDER becomes a <dossier> with its ID and coche="no";
				// a folder with an <ORIGINE> child also gets archiveof set to that text.
				foreach (XmlNode xmlnFolder in xmlnlFolders)
				{
					sFolderIds = sFolderIds+" "+xmlnFolder.Attributes["ID"].InnerText;
					XmlNode xmltmp = xmlSolutionNode.CreateElement("dossier");
					XmlAttribute xmlTmpA1 = xmlSolutionNode.CreateAttribute("id");
					xmlTmpA1.InnerText = xmlnFolder.Attributes["ID"].InnerText;
					xmltmp.Attributes.Append(xmlTmpA1);
					XmlAttribute xmlTmpA2 = xmlSolutionNode.CreateAttribute("coche");
					xmlTmpA2.InnerText = "no";
					xmltmp.Attributes.Append(xmlTmpA2);
					XmlNode xmlNode = xmlnFolder.SelectSingleNode("./ORIGINE");
					if (xmlNode != null)
					{
						string sORIGINE = xmlnFolder.SelectSingleNode("./ORIGINE").InnerText;
						XmlAttribute xmlTmpA3 = xmlSolutionNode.CreateAttribute("archiveof");
						xmlTmpA3.InnerText = sORIGINE;
						xmltmp.Attributes.Append(xmlTmpA3);
					}
					// LANGS text is put in through InnerXml, so it is parsed as markup inside
					// <langs>; text that is not well-formed XML throws and ends in the catch
					// below.
					xmltmp.InnerXml = "<langs>"+xmlnFolder.SelectSingleNode("./LANGS").InnerText+"</langs>";
					xmlSolutionNode.SelectSingleNode("/solution/dossiers").AppendChild(xmltmp);
				}


				//recup des infos jdbc version application
				XmlNodeList xmlnlApplisrv = xmlResult.SelectNodes("/solution/module[@family='RUNTIME']");
				// Only RUNTIME modules whose installstatus equals "active", ignoring case, produce
				// a <connexion>; others are skipped.
				foreach (XmlNode xmlnAppli in xmlnlApplisrv)
				{
					if(string.Compare(xmlnAppli.SelectSingleNode("./component.runtime.installstatus").InnerText,"active",true)==0)
					{
						//creation du noeud jdbc
						XmlNode xmlTmp = xmlSolutionNode.CreateElement("connexion");
						//creation des noeuds fils
						XmlNode xmlTmpConnSrvNode = xmlSolutionNode.CreateElement("host");
						XmlNode xmlTmpConnPortNode = xmlSolutionNode.CreateElement("port");
						//creation des attributs
						XmlAttribute attrib1 = xmlSolutionNode.CreateAttribute("id");
						XmlAttribute attrib2 = xmlSolutionNode.CreateAttribute("pass");
						XmlAttribute attrib3 = xmlSolutionNode.CreateAttribute("user");
						XmlAttribute attribHost = xmlSolutionNode.CreateAttribute("id");
						XmlAttribute attribPort = xmlSolutionNode.CreateAttribute("id");
						//recup des infos "host" & "port"
						attribPort.InnerText = xmlnAppli.SelectSingleNode("./runtime.adxd.adxport").InnerText;
						attribHost.InnerText= Serveur.getFullHostName(xmlnAppli.SelectSingleNode("./component.runtime.servername").InnerText, _cfgConfig);
						//remplissage des infos							
						attrib1.InnerText = pAdxSol.Name+"_"+attribHost.InnerText+"_"+attribPort.InnerText;
						//creation des noeuds fils
						xmlTmpConnSrvNode.Attributes.Append(attribHost);
						xmlTmpConnPortNode.Attributes.Append(attribPort);
						//creation des attributs
						xmlTmp.AppendChild(xmlTmpConnSrvNode);
						xmlTmp.AppendChild(xmlTmpConnPortNode);
						xmlTmp.Attributes.Append(attrib1);
						// pass and user are appended with empty values.
						xmlTmp.Attributes.Append(attrib2);
						xmlTmp.Attributes.Append(attrib3);
						// A module whose type attribute is exactly "MAIN" is marked
						// applisrv="yes"; a module without a type attribute throws
						// NullReferenceException, caught below.
						if (xmlnAppli.Attributes["type"].InnerText== "MAIN")
						{
							XmlAttribute xmlAApplisrv = xmlSolutionNode.CreateAttribute("applisrv");
							xmlAApplisrv.InnerText = "yes";
							xmlTmp.Attributes.Append(xmlAApplisrv);
						}
						//insertion
						xmlSolutionNode.SelectSingleNode("/solution/connexions").AppendChild(xmlTmp);
				
					}
				}

				// create and add an "http" node
				XmlNode xmlModuleAPPNode = xmlResult.SelectSingleNode("/solution/module[@family='APPLICATION']");
				if (string.Compare(xmlModuleAPPNode.SelectSingleNode("./component.application.platform").InnerText,"UNIX",true) == 0)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["filepath"].InnerText =xmlModuleAPPNode.SelectSingleNode("./component.application.path").InnerText+"/X3_PUB";
				}
				else
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["filepath"].InnerText =xmlModuleAPPNode.SelectSingleNode("./component.application.path").InnerText+"\\X3_PUB";
				}
				xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["hostname"].InnerText =xmlModuleAPPNode.SelectSingleNode("./component.application.servername").InnerText;
				if (xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath") != null)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["hostnamepublic"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.hostnamepublic").InnerText;
				}
				xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["httpalias"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.alias").InnerText;
				if (xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath") != null)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["networkpath"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath").InnerText;
				}
				xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["portnum"].InnerText =xmlModuleAPPNode.SelectSingleNode("./application.http.port").InnerText;
				if (xmlModuleAPPNode.SelectSingleNode("./application.http.uncx3pubpath") != null)
				{
					xmlSolutionNode.SelectSingleNode("/solution/http").Attributes["portpublicof"].InnerText = xmlModuleAPPNode.SelectSingleNode("./application.http.portpublic").InnerText;
				}


			}
			catch (Exception ex)
			{
				// Any failure closes the alert, shows errUnknow with the exception text and
				// returns null.
				_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show(_textHelper.getText("errUnknow")+"\r\n"+ex.Message,_textHelper.getText("titPubSol"), MessageBoxButtons.OK,MessageBoxIcon.Hand);
				return null;
			}
			_moduleJavaServerScopePane.Console.FastDialog.closeAlert();
			return xmlSolutionNode;
		}

		#endregion

	} //fin claSss
}
