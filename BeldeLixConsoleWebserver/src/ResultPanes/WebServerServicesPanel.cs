/*
 * Lists the web server's services in a grid and lets the user start, stop or restart them through
 * remote admin requests. launch connects to the server named in the module XML, sends a
 * "getservices" request and adds one row per returned service node, keeping that node in the row's
 * Tag. The selection handler reads the raw status from that Tag to decide which toolbar buttons
 * are enabled. The toolbar handler turns a click into one or more launchCmd calls, each opening
 * its own connection, and then refreshes the list, while load resets the grid and buttons before
 * the base class load runs.
 */
#region using directives

using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using log4net;
using Microsoft.Win32;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;

#endregion

namespace BeldeLix.Console.Webserver.ResultPanes
{
	/// <summary>
	/// The panel fields it uses (_txtHelper, _cfgConfig, _xmlWebServer, _webCtrl, _webScopePane,
	/// panel1, panel2, label3, icoSol) are not declared here, so they come from WebServerPanelBase.
	/// </summary>
	public class WebServerServicesPanel : WebServerPanelBase
	{
		/// <summary>
		/// Not added to toolBar1 and hidden in the constructor, so toolbar indices 0 to 4 in
		/// ToolBar1ButtonClick are start, stop, restart, separator and refresh.
		/// </summary>
		private System.Windows.Forms.ToolBarButton btStartArgs;
		private System.Windows.Forms.ToolBarButton btStart;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.ToolBarButton btRefresh;
		private System.Windows.Forms.ToolBarButton toolBarButton1;
		private System.Windows.Forms.ToolBarButton btRestart;
		private System.Windows.Forms.ToolBarButton btStop;
		private System.Windows.Forms.ToolBar toolBar1;
		private System.Windows.Forms.ColumnHeader column4;
		private System.Windows.Forms.ColumnHeader column3;
		private System.Windows.Forms.ColumnHeader column2;
		private System.Windows.Forms.ColumnHeader column1;


		private System.Windows.Forms.ListView listView1;

		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);


		/// <summary>
		/// InitializeComponent must run before any control is touched, since every control field is
		/// null until it creates them.
		/// </summary>
		public WebServerServicesPanel(ModuleWebServer pmodWebServer, XmlDocument pxmlWebServer, Config pConfig) : base(pmodWebServer, pxmlWebServer, pConfig)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("[pmodWebServer=\"" + pmodWebServer + "\",pxmlWebServer=\"" + pxmlWebServer + "\",pConfig=\"" + pConfig + "\"]");
			}
			//
			// Requis pour la prise en charge du Concepteur Windows Forms
			//
			InitializeComponent();

			label3.Text = _txtHelper.getText("tbcAdminSvc");
			icoSol.Image = ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services32.ico", _cfgConfig)).ToBitmap();

			column1.Text = _txtHelper.getText("hdrServices");
			column2.Text = _txtHelper.getText("hdrId");
			column3.Text = _txtHelper.getText("hdrState");
			column4.Text = _txtHelper.getText("hdrDescription");
			// Images are added in the order the ImageIndex values below rely on: 0 and 1 start, 2
			// stop, 3 restart, 4 refresh. Reordering these calls shifts every button's icon.
			imageList1.Images.Add((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", _cfgConfig));
			imageList1.Images.Add((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", _cfgConfig));
			imageList1.Images.Add((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "stop16.ico", _cfgConfig));
			imageList1.Images.Add((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "restart16.ico", _cfgConfig));
			imageList1.Images.Add((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig));

			btStart.ImageIndex = 0;
			btStartArgs.ImageIndex = 1;
			btStop.ImageIndex = 2;
			btRestart.ImageIndex = 3;
			btRefresh.ImageIndex = 4;

			// Throws NullReferenceException if the module XML has no component.web.version node,
			// so construction requires that node.
			string strWebServerVersion = _xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.version").InnerText;

			btStartArgs.Visible = false;
			// Help
			btStart.ToolTipText = _txtHelper.getText("tipSvcStart");
			btStartArgs.ToolTipText = _txtHelper.getText("tipSvcStartArgs");
			btStop.ToolTipText = _txtHelper.getText("tipSvcStop");
			btRestart.ToolTipText = _txtHelper.getText("tipSvcRestart");
			btRefresh.ToolTipText = _txtHelper.getText("tipSvcActu");

		}

		/// <summary>
		/// Does not call InitializeComponent, so every control field stays null on an instance
		/// built this way.
		/// </summary>
		public WebServerServicesPanel()
		{
		}

		#region Code généré par le Concepteur Composants
		/// <summary> 
		/// Méthode requise pour la prise en charge du concepteur - ne pas modifier
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.btStart = new System.Windows.Forms.ToolBarButton();
			this.btStartArgs = new System.Windows.Forms.ToolBarButton();
			this.btStop = new System.Windows.Forms.ToolBarButton();
			this.btRestart = new System.Windows.Forms.ToolBarButton();
			this.toolBarButton1 = new System.Windows.Forms.ToolBarButton();
			this.btRefresh = new System.Windows.Forms.ToolBarButton();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.listView1 = new System.Windows.Forms.ListView();
			this.column1 = new System.Windows.Forms.ColumnHeader();
			this.column2 = new System.Windows.Forms.ColumnHeader();
			this.column3 = new System.Windows.Forms.ColumnHeader();
			this.column4 = new System.Windows.Forms.ColumnHeader();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.listView1);
			this.panel2.Controls.Add(this.toolBar1);
			// 
			// toolBar1
			// 
			this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
			this.toolBar1.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {
																						this.btStart,
																						this.btStop,
																						this.btRestart,
																						this.toolBarButton1,
																						this.btRefresh});
			this.toolBar1.ButtonSize = new System.Drawing.Size(24, 24);
			this.toolBar1.DropDownArrows = true;
			this.toolBar1.ImageList = this.imageList1;
			this.toolBar1.Location = new System.Drawing.Point(3, 3);
			this.toolBar1.Name = "toolBar1";
			this.toolBar1.ShowToolTips = true;
			this.toolBar1.Size = new System.Drawing.Size(574, 28);
			this.toolBar1.TabIndex = 0;
			this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.ToolBar1ButtonClick);
			// 
			// toolBarButton1
			// 
			this.toolBarButton1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																						this.column1,
																						this.column2,
																						this.column3,
																						this.column4});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.GridLines = true;
			this.listView1.MultiSelect = true;
			this.listView1.Location = new System.Drawing.Point(3, 31);
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(574, 398);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 1;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.ListView1SelectedIndexChanged);
			// 
			// column1
			// 
			this.column1.Width = 171;
			// 
			// column2
			// 
			this.column2.Width = 57;
			// 
			// column3
			// 
			this.column3.Width = 101;
			// 
			// column4
			// 
			this.column4.Width = 434;
			// 
			// WebServerServicesPanel
			// 
			this.Name = "WebServerServicesPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panel2.PerformLayout();
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Adds no actions; it only logs.
		/// </summary>
		protected override void constructActionMenu()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
		}

		protected override WebServerScreenType ScreenType
		{
			get
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				return WebServerScreenType.SERVICES;
			}
		}

		/// <summary>
		/// Nothing is selected after clearing, so only refresh stays enabled; the result comes from
		/// base.load.
		/// </summary>
		public override bool load()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			listView1.Items.Clear();
			btStart.Enabled = false;
			btStop.Enabled = false;
			btRestart.Enabled = false;
			btRefresh.Enabled = true;
			return base.load();
		}

		/// <summary>
		/// If chargeServeur returns false, nothing is shown and the grid is left as it was. Rows
		/// are appended, not replaced, so the grid is emptied only by load.
		/// </summary>
		public override void launch()
		{

			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			Serveur oServeur = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);
			if (_webCtrl.chargeServeur(oServeur, _cfgConfig))
			{
				string strRetour;
				SadFsq ofsq = new SadFsq(oServeur, _cfgConfig);
				strRetour = ofsq.connect();
				// A connection failure sets the status bar text and shows a message box; no
				// request is sent.
				if (strRetour != SadFsq.CST_RESPONSE_OK)
				{
					_webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRetour, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				else
				{
					_webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadWebServices"));
					XmlDocument xmlReturn = null;
					// Any reply other than "OK" goes to the error branch, and xmlReturn is not
					// read there.
					strRetour = _webCtrl.AdxAdminRequest(_xmlWebServer, ofsq, _webCtrl.getXmlRequest(_xmlWebServer, "getservices"), out xmlReturn);
					if (strRetour == "OK")
					{
						// An empty service list adds no rows.
						XmlNodeList xNodeServices = xmlReturn.SelectNodes("/x3webadmin/reply/data/services/service");
						if (xNodeServices.Count > 0)
						{
							foreach (XmlNode xNodeService in xNodeServices)
							{
								string strSvcDisplay = "";
								// Each service needs an id attribute, a state element with a
								// status attribute, and a state/info element. If one is missing,
								// NullReferenceException escapes from launch before the alert and
								// connection are closed.
								string strSvcName = xNodeService.Attributes["id"].InnerText;
								string strSvcStatus = xNodeService.SelectSingleNode("./state").Attributes["status"].InnerText;
								string strSvcStatusDesc = xNodeService.SelectSingleNode("./state/info").InnerText;
								string strSvcDesc = "";
								// The lowercased language code from configuration is used as an
								// element name under label and info below.
								string currentLang = _cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower();
				
								//Statut
								if (strSvcStatus == "run")
								{
									strSvcStatus = _txtHelper.getText("lblStateStart");
								}
								else if (strSvcStatus == "notmanaged")
								{
									strSvcStatus = strSvcStatusDesc;
								}
								else
								{
									strSvcStatus = _txtHelper.getText("lblStateStop");
								}

								//Display
								if (xNodeService.SelectSingleNode("./label/" + currentLang) != null)
								{
									strSvcDisplay = xNodeService.SelectSingleNode("./label/" + currentLang).InnerText;
								}
								else if (xNodeService.SelectSingleNode("./label/eng") != null)
								{
									strSvcDisplay = xNodeService.SelectSingleNode("./label/eng").InnerText;
								}
								else if (xNodeService.SelectSingleNode("./label/fra") != null)
								{
									strSvcDisplay = xNodeService.SelectSingleNode("./label/fra").InnerText;
								}
								else
								{
									strSvcDisplay = strSvcName;
								}

								//Description
								if (xNodeService.SelectSingleNode("./info/" + currentLang) != null)
								{
									strSvcDesc = xNodeService.SelectSingleNode("./info/" + currentLang).InnerText;
								}
								else if (xNodeService.SelectSingleNode("./info/eng") != null)
								{
									strSvcDesc = xNodeService.SelectSingleNode("./info/eng").InnerText;
								}
								else if (xNodeService.SelectSingleNode("./info/fra") != null)
								{
									strSvcDesc = xNodeService.SelectSingleNode("./info/fra").InnerText;
								}
								else
								{
									strSvcDesc = "";
								}
				
								// Order matches column1 to column4. ToolBar1ButtonClick reads
								// SubItems[1] as the service id, so moving the id column breaks
								// every command.
								string[] arrItemLib = new string[4];
								arrItemLib[0] = strSvcDisplay;
								arrItemLib[1] = strSvcName;
								arrItemLib[2] = strSvcStatus;
								arrItemLib[3] = strSvcDesc;
					
								ListViewItem itemSvc = new ListViewItem(arrItemLib);
								// Keeps the raw node so the handlers read the untranslated status
								// code rather than the localized text in column 3.
								itemSvc.Tag = xNodeService;
								listView1.Items.Add(itemSvc);
							}

						}
					}
					else
					{
						_webScopePane.Console.FastDialog.closeAlert();
						System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errLoadWebServices") + "\r\n" + strRetour, _txtHelper.getText("errCommandLaunch"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
					}
					// Runs after both success and failure of the request, so the progress alert
					// and the connection are closed on either path.
					_webScopePane.Console.FastDialog.closeAlert();
					ofsq.close();
					ofsq.close();
				}
			}
			
		}

		/// <summary>
		/// With one selection, buttons follow that service's raw status. With several, all are
		/// enabled because ToolBar1ButtonClick filters each item. With none, only refresh is
		/// enabled.
		/// </summary>
		private void ListView1SelectedIndexChanged(object sender, EventArgs e)
		{
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count == 1)
			{
				ListViewItem itemSvc = listView1.SelectedItems[0];
				XmlNode xNodeService = (XmlNode) itemSvc.Tag;
				string strSvcStatus = xNodeService.SelectSingleNode("./state").Attributes["status"].InnerText;
				//Desactive tout par defaut
				btStart.Enabled = false;
				btStop.Enabled = false;
				btRestart.Enabled = false;
				btRefresh.Enabled = true;
				switch (strSvcStatus)
				{

					// "run" allows stop and restart, "notmanaged" and "unknow" allow nothing, and
					// any other status, such as a stopped one, allows only start.
					case "run":
						btStart.Enabled = false;
						btStop.Enabled = true;
						btRestart.Enabled = true;
						break;
					case "notmanaged":
						btStart.Enabled = false;
						btStop.Enabled = false;
						btRestart.Enabled = false;
						break;
					case "unknow":
						btStart.Enabled = false;
						btStop.Enabled = false;
						btRestart.Enabled = false;
						break;
					default:
						btStart.Enabled = true;
						btStop.Enabled = false;
						btRestart.Enabled = false;
						break;

				}
			}
			else if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 1)
			{
				btStart.Enabled = true;
				btStop.Enabled = true;
				btRestart.Enabled = true;
				btRefresh.Enabled = true;
			}
			else
			{
				btStart.Enabled = false;
				btStop.Enabled = false;
				btRestart.Enabled = false;
				btRefresh.Enabled = true;
			}
		}
		/// <summary>
		/// Loads the help resource and shows its topic, passing a new Button as the parent control.
		/// Does nothing if the resource comes back null.
		/// </summary>
		public void HelpWeb(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			HelpObject _helpObject = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			if (_helpObject != null)
			{
				_helpObject.ShowHelpTopic(new Button(), "CONSOLE/SRVWEB.htm");
			}
		}

		/// <summary>
		/// Dispatches on the clicked button's index in toolBar1.Buttons, not on the button
		/// reference, so reordering the AddRange in InitializeComponent changes which command runs.
		/// </summary>
		private void ToolBar1ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count == 1)
			{
				//Récupération du service selectionne
				string strIdSvc = listView1.SelectedItems[0].SubItems[1].Text;

				int iIndex = toolBar1.Buttons.IndexOf(e.Button);
				switch (iIndex)
				{
					case 0: //start
						startSvc(strIdSvc);
						break;
					case 1: //stop
						stopSvc(strIdSvc);
						break;
					// Restart starts the service again only if the stop call returned true.
					case 2: //restart
						if (stopSvc(strIdSvc))
						{
							startSvc(strIdSvc);
						}
						break;
					case 3:
						//separator
						break;
					case 4:
						//refresh
						break;
				}
				//Refresh liste des service
				refresh_ButtonClick(null, null);
			}
			else if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 1)
			{
				//Récupération du service selectionné
				foreach (ListViewItem itemSvc in listView1.SelectedItems)
				{
					string strIdSvc = itemSvc.SubItems[1].Text;
					XmlNode xNodeService = (XmlNode) itemSvc.Tag;
					string strSvcStatus = xNodeService.SelectSingleNode("./state").Attributes["status"].InnerText;
					int iIndex = toolBar1.Buttons.IndexOf(e.Button);
					switch (iIndex)
					{
						case 0: //start
							if (strSvcStatus != "run" && strSvcStatus != "notmanaged" && strSvcStatus != "unknow")
							{
								startSvc(strIdSvc);
							}
							break;
						case 1: //stop
							if (strSvcStatus == "run")
							{
								stopSvc(strIdSvc);
							}
							break;
						case 2: //restart
							
							if (strSvcStatus == "run")
							{
								if (stopSvc(strIdSvc))
								{
									startSvc(strIdSvc);
								}
							}
							else if (strSvcStatus != "run" && strSvcStatus != "notmanaged" && strSvcStatus != "unknow")
							{
								startSvc(strIdSvc);
							}
							break;
						case 3:
							//separator
							break;
						case 4:
							//refresh
							break;
					}
				}
				//Refresh liste des service
				refresh_ButtonClick(null, null);
			}
			else if (e.Button == btRefresh)
			{
				refresh_ButtonClick(null, null);
			}

		}

		/// <summary>
		/// Returns false when the server cannot be loaded, the connection fails, or the reply is
		/// not "OK", and true otherwise.
		/// </summary>
		public bool launchCmd(string pstrCommand, string pstrIdSvc, string pstrArgs)
		{
			bool blnResult = true;
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			Serveur oServeur = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);
			if (_webCtrl.chargeServeur(oServeur, _cfgConfig))
			{
				string strRetour;
				SadFsq ofsq = new SadFsq(oServeur, _cfgConfig);
				strRetour = ofsq.connect();
				if (strRetour != SadFsq.CST_RESPONSE_OK)
				{
					blnResult = false;
					_webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRetour, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				else
				{
					// Any command other than "start" shows the stop message.
					if (pstrCommand == "start")
					{
						_webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchStart"));
					}
					else
					{
						_webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchStop"));
					}
					XmlDocument xmlDocRequest = new XmlDocument();
					// For example, stopSvc("svc1") sends a request with id="stop" whose service
					// element has id="svc1". Null command or id values become empty attributes.
					xmlDocRequest.LoadXml("<x3webadmin><request><data><services><service/></services></data></request></x3webadmin>");
					((XmlElement)xmlDocRequest.SelectSingleNode("/x3webadmin/request")).SetAttribute("id", pstrCommand ?? "");
					((XmlElement)xmlDocRequest.SelectSingleNode("/x3webadmin/request/data/services/service")).SetAttribute("id", pstrIdSvc ?? "");
					XmlDocument xmlReturn = null;
					strRetour = _webCtrl.AdxAdminRequest(_xmlWebServer, ofsq, xmlDocRequest, out xmlReturn);

					if (strRetour != "OK")
					{
						blnResult = false;
						_webScopePane.Console.FastDialog.closeAlert();
						System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCommandLaunch") + "\r\n" + strRetour, _txtHelper.getText("errCommandLaunch"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
					}
					// Runs after both outcomes, closing the alert and the connection whether or
					// not the reply was "OK".
					_webScopePane.Console.FastDialog.closeAlert();
					ofsq.close();
				}
			}
			else
			{
				blnResult = false;
			}
			return blnResult;

		}

		public bool startSvc(string pstrIdSvc)
		{
			return launchCmd("start", pstrIdSvc, null);
		}

		public bool stopSvc(string pstrIdSvc)
		{
			return launchCmd("stop", pstrIdSvc, null);
		}

		/// <summary>
		/// Returns true without sending anything when the dialog is not confirmed with OK;
		/// otherwise the result comes from launchCmd.
		/// </summary>
		public bool startSvcArgs(string pstrIdSvc)
		{
			bool blnResult = true;
			string strLabel = _txtHelper.getText("lblWebArgs");
			string strInfo = _txtHelper.getText("msgWebArgs");

			XmlDocument xmlDocArgs = new XmlDocument();
			xmlDocArgs.LoadXml("<param id=\"webargs\"><label></label><info></info><value_current></value_current><value_init></value_init></param>");
			// Label and info text are stored under an element named by the lowercased language
			// code, the same code launch uses to pick service labels.
			XmlNode xeLabel = xmlDocArgs.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
			xeLabel.InnerText = strLabel;
			xmlDocArgs.SelectSingleNode("/param/label").AppendChild(xeLabel);
			XmlNode xeInfo = xmlDocArgs.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
			xeInfo.InnerText = strInfo;
			xmlDocArgs.SelectSingleNode("/param/info").AppendChild(xeInfo);
			XmlDocument xmlDatatypeDoc = new XmlDocument();
			xmlDatatypeDoc.LoadXml("<datatype id=\"string\"><type>A</type><format>K:250X</format></datatype>");

			Frm_Saisie fSaisie = new Frm_Saisie(xmlDocArgs.DocumentElement, xmlDatatypeDoc.DocumentElement, "webargs", _cfgConfig);
			if (fSaisie.ShowDialog() == System.Windows.Forms.DialogResult.OK)
			{
				return launchCmd("start", pstrIdSvc, fSaisie.StrValue);
			}
			return blnResult;

			
		}

		

	}
}
