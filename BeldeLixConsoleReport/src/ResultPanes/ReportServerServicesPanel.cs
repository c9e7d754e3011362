/*
 * Lists the services of a report server and lets the user start, stop, restart or start with
 * arguments the selected one. The constructor fills texts, icons and tooltips, load() clears the
 * list and resets the buttons, and launch() finds the server named in the module XML, connects,
 * sends a "getservices" request and turns each returned service node into a list row whose Tag
 * keeps that node. Selecting a row reads the node's status to enable buttons, and a toolbar click
 * maps the button's position to a command sent by launchCmd, then calls refresh_ButtonClick. Each
 * server call repeats the same steps: server lookup, controller load, connect, request, close.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Security;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using log4net;

namespace BeldeLix.Console.Report.ResultPanes
{
	/// <summary>
	/// Description résumée de ReportServerServices.
	/// </summary>
	public class ReportServerServicesPanel : ReportPanelBase
	{
		#region Attributs
		/// <summary>
		/// System logger
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        //Liste des colonnes
        private ColumnHeader column1;
        private ColumnHeader column2;
        private ColumnHeader column3;
        private ColumnHeader column4;
        /// <summary>
        /// Image indexes follow the order of the Add calls in the constructor: 0 start, 1 start
        /// with arguments, 2 stop, 3 restart, 4 refresh.
        /// </summary>
        private ImageList imageList1;
        private System.ComponentModel.IContainer components;
        //Barre des boutons
        private System.Windows.Forms.ToolBarButton btStartArgs;
        private System.Windows.Forms.ToolBarButton btRefresh;
        private System.Windows.Forms.ToolBarButton btStart;
        private System.Windows.Forms.ToolBarButton btStop;
        private System.Windows.Forms.ToolBarButton btRestart;
        /// <summary>
        /// Separator at toolbar position 4; ToolBar1ButtonClick switches on positions, so the
        /// refresh button sits at position 5.
        /// </summary>
        private System.Windows.Forms.ToolBarButton toolBarButton1;
        //Barre des boutons
        private System.Windows.Forms.ToolBar toolBar1;
		/// <summary>
		/// Liste des services
		/// </summary>
		private System.Windows.Forms.ListView listView1;
        #endregion
        #region Constructeur
		/// <summary>
		/// Constructeur sans paramètre pour le designer
		/// </summary>
		public ReportServerServicesPanel()
		{
		}
		/// <summary>
		/// Constructeur du panel des services du report server
		/// </summary>
		/// <param name="pmodReportServer"></param>
		/// <param name="pxmlReportServer"></param>
		/// <param name="pConfig"></param>
		public ReportServerServicesPanel(ModuleReportServer pmodReportServer,
		                            XmlDocument pxmlReportServer,
		                            Config pConfig):base(pmodReportServer,pxmlReportServer,pConfig)
		{
			
			// The IsInfoEnabled guard means the reflection call for the method name only runs when
			// info logging is on.
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if(log.IsDebugEnabled)
			{
				log.Debug("[pmodReportServer=\""+pmodReportServer+
				          "\",pxmlReportServer=\""+pxmlReportServer+
				          "\",pConfig=\""+pConfig+"\"]");
			}
			// Must run before the lines below, which set texts and images on the controls it
			// creates.
			InitializeComponent();
			//
			// Configuration des composants de la console
			// Initialisation des textes
			//
			this.label3.Text = this._txtHelper.getText("tbcAdminSvc");
			//
			// Icone de la console
			//
			this.icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"services32.ico",this._cfgConfig)).ToBitmap();
			//
			// Configuration des composants du panel des écrans
			// Initialisation des textes
			//
			this.column1.Text = this._txtHelper.getText("hdrServices");
			this.column2.Text = this._txtHelper.getText("hdrId");
			this.column3.Text = this._txtHelper.getText("hdrState");
			this.column4.Text = this._txtHelper.getText("hdrDescription");
			// Adding in this order gives indexes 0 to 4, which the ImageIndex values below rely
			// on; inserting an icon earlier would shift every button image.
			this.imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"start16.ico",this._cfgConfig)));
			this.imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"startargs16.ico",this._cfgConfig)));
			this.imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"stop16.ico",this._cfgConfig)));
			this.imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"restart16.ico",this._cfgConfig)));
			this.imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"refresh16.ico",this._cfgConfig)));
			//
			// Boutons de la barre d'outils
			//
			this.btStart.ImageIndex = 0;
			this.btStartArgs.ImageIndex = 1;
			this.btStop.ImageIndex = 2;
			this.btRestart.ImageIndex = 3;
			this.btRefresh.ImageIndex = 4;
			//
			// V14 ne gère pas les arguments pour le démaragage d'un service
			string pstrVersion = this._xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.version").InnerText;
			// A version string that starts with "V14", for example "V14.2", hides the
			// start-with-arguments button. The version node is read without a null check, so the
			// module XML must contain it.
			if(pstrVersion.StartsWith("V14"))
			{
				this.btStartArgs.Visible = false;
			}
			//
			// Tips
			//
			this.btStart.ToolTipText = this._txtHelper.getText("tipSvcStart");
			this.btStartArgs.ToolTipText = this._txtHelper.getText("tipSvcStartArgs");
			this.btStop.ToolTipText = this._txtHelper.getText("tipSvcStop");
			this.btRestart.ToolTipText = this._txtHelper.getText("tipSvcRestart");
			this.btRefresh.ToolTipText = this._txtHelper.getText("tipSvcActu");
		}
		#endregion
		#region Code généré par le Concepteur
		/// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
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
			this.toolBar1.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {						this.btStart,						this.btStartArgs,						this.btStop,						this.btRestart,						this.toolBarButton1,						this.btRefresh});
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
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {						this.column1,						this.column2,						this.column3,						this.column4});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.GridLines = true;
			this.listView1.MultiSelect = false;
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
			// ReportServerServices
			// 
			this.Name = "ReportServerServicesPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panel2.PerformLayout();
			this.ResumeLayout(false);

        }
		#endregion
		#region Propriétés
		/// <summary>
		/// Menu Action
		/// </summary>
		protected override void constructActionMenu()
		{
			// Adds no menu entries; it only logs the call.
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
		}
		/// <summary>
		/// Type de l'écran gérant le panel
		/// </summary>
		/// <returns></returns>
		protected override ReportScreenType ScreenType
		{
			get
			{
				if(log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				// Tells the base panel that this panel is the services screen.
				return ReportScreenType.SERVICES;
			}
		}
		#endregion	
		#region Chargement des informations : ouverture du panel à la sélection
		/// <summary>
		/// Chargement des informations dans le panel
		/// </summary>
		/// <returns></returns>
		public override bool load()
		{
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			//
			// RAZ
			//
			this.listView1.Items.Clear();
			// With the list emptied nothing can be selected, so every action button is disabled
			// and only refresh stays usable until a row is picked.
			this.btStart.Enabled = false;
			this.btStartArgs.Enabled = false;
			this.btStop.Enabled = false;
			this.btRestart.Enabled = false;
			this.btRefresh.Enabled = true;
			//
			return base.load();
		}
		/// <summary>
		/// appel du report server à la sélection du panel
		/// </summary>
		public override void launch()
		{
			if(log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			//
			//  Création du serveur
			//  Recherche local 
			//  Sinon ajout
			// 
			Serveur pserverReportServer = ServeurProvider.getServeur(
				this._xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText,
				this._cfgConfig);
			//
			// Charge le contrôleur de report si besoin
			// le contrôleur est chargé dans la gestion des préférences et en général pas sur les "start/restart/stop"
			//
			if(this._reportCtrl.chargeServeur(pserverReportServer, this._cfgConfig))
			{
				//
				// Appel du serveur
				//
				string pstrResponse;
				// The connection object is built from the looked-up server and the config;
				// connect() must succeed before any request is sent.
				SadFsq padxOraSrv = new SadFsq(pserverReportServer,this._cfgConfig);
				//
				// Accès au serveur
				//
				pstrResponse = padxOraSrv.connect();
				// Any reply other than CST_RESPONSE_OK stops here after setting the status text
				// and showing an error box, so the list stays empty.
				if(pstrResponse != AdxServeur.CST_RESPONSE_OK)
				{
					this._reportScopePane.Console.StatusText = this._txtHelper.getText("errConnectEchec");
					MessageBox.Show(this._txtHelper.getText("errConnectEchec")
					                +"\r\n"+pstrResponse
					               ,this._txtHelper.getText("errConnectEchec")
					               ,MessageBoxButtons.OK
					               ,MessageBoxIcon.Error);
					return;
				}
				//
				// Message de chargement en cours
				//
				this._reportScopePane.Console.FastDialog.alert(Modules.IConsoleAlertIcon.Info,this._txtHelper.getText("msgLoadReportServices"));
				//
				// Accès à la fonction status des services par la Racine du report server
				//
				XmlDocument pxmlRacine;
				// Sends the "getservices" request built by the controller; the parsed reply comes
				// back in pxmlRacine.
				pstrResponse = this._reportCtrl.AdxAdminRequest(this._xmlReportServer,
				                                                padxOraSrv,
				                                                this._reportCtrl.getXmlRequest(this._xmlReportServer,"getservices"),
				                                                out pxmlRacine);
				// Only the literal "OK" counts as success; any other text is shown to the user in
				// the error box.
				if(pstrResponse == "OK")
				{
					//
					// Récupération des infos
					//
					XmlNodeList xnlServices = pxmlRacine.SelectNodes("/x3webadmin/reply/data/services/service");
					// Each /x3webadmin/reply/data/services/service node becomes one row; an empty
					// reply leaves the list empty.
					if(xnlServices.Count >0)
					{
						foreach(XmlNode xnServices in xnlServices)
						{
							string pstrLabel = "";
							// The id attribute, the state element with its status attribute and
							// the state/info element are read without null checks, so each service
							// node must have them.
							string pstrID = xnServices.Attributes["id"].InnerText;
							string pstrState = xnServices.SelectSingleNode("./state").Attributes["status"].InnerText;
							string pstrStateInfo = xnServices.SelectSingleNode("./state/info").InnerText;
							string pstrInfo = "";
							// The language code from the config is lowercased to name the child
							// element, for example "FRA" becomes "fra", matching ./label/fra.
							string pstrLang = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower();
							//
							// Etat en français
							//
							if(pstrState == "run")
							{
								// Only the status "run" shows the started label; every other
								// status, including "notmanaged", shows the stopped label.
								pstrState = this._txtHelper.getText("lblStateStart");
							}
							else
							{
								pstrState = this._txtHelper.getText("lblStateStop");
							}
							//
							// Libellé dans la langue demandée
							//
							if(xnServices.SelectSingleNode("./label/"+pstrLang) != null)
							{
								// Label lookup order is the configured language, then eng, then
								// fra. For example, with language "deu" and only eng and fra
								// labels, the eng text is used.
								pstrLabel = xnServices.SelectSingleNode("./label/"+pstrLang).InnerText;
							}
							else if(xnServices.SelectSingleNode("./label/eng") != null)
							{
								pstrLabel = xnServices.SelectSingleNode("./label/eng").InnerText;
							}
							else if(xnServices.SelectSingleNode("./label/fra") != null)
							{
								pstrLabel = xnServices.SelectSingleNode("./label/fra").InnerText;
							}
							else
							{
								pstrLabel = xnServices.SelectSingleNode("./label/"+pstrLang).InnerText;
							}
							//
							// Description du service dans la langue demandée
							//
							if(xnServices.SelectSingleNode("./info/"+pstrLang) != null)
							{
								// Same lookup order as the label: configured language, then eng,
								// then fra.
								pstrInfo = xnServices.SelectSingleNode("./info/"+pstrLang).InnerText;
							}
							else if(xnServices.SelectSingleNode("./info/eng") != null)
							{
								pstrInfo = xnServices.SelectSingleNode("./info/eng").InnerText;
							}
							else if(xnServices.SelectSingleNode("./info/fra") != null)
							{
								pstrInfo = xnServices.SelectSingleNode("./info/fra").InnerText;
							}
							else
							{
								pstrInfo = xnServices.SelectSingleNode("./info/"+pstrLang).InnerText;
							}
							//
							// Ajout dans la liste
							//
							ListViewItem lviService = new ListViewItem(new string[]{pstrLabel,pstrID,pstrState,pstrInfo});
							// The Tag keeps the service XML node so the selection handler can read
							// its raw status without a new server request.
							lviService.Tag = xnServices;
							this.listView1.Items.Add(lviService);
						}
					}
				}
				else
				{
					// The alert is closed here before the message box so the box is not hidden
					// behind it.
					this._reportScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(this._txtHelper.getText("errLoadReportServices")
					                +"\r\n"+pstrResponse
					               ,this._txtHelper.getText("errCommandLaunch")
					               ,MessageBoxButtons.OK
					               ,MessageBoxIcon.Error);
				}
				this._reportScopePane.Console.FastDialog.closeAlert();
				//
				// Fermeture
				//
				padxOraSrv.close();
				padxOraSrv.close();
			}
		}
		#endregion
		#region Actions effectuées à la sélection d'un service
        /// <summary>
        /// Sélection d'un item dans la liste
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void ListView1SelectedIndexChanged(object sender, EventArgs e)
		{
			//
			// Contrôle de l'état des boutons selon la sélection
			//
			if(this.listView1.SelectedItems != null
			   && this.listView1.SelectedItems.Count>0)
			{
				// MultiSelect is false, so the first selected item is the only one.
				ListViewItem lviService  = this.listView1.SelectedItems[0];
				XmlNode xnService = ((XmlNode)lviService.Tag);
				// Uses the raw status from the XML node, not the translated text in the state
				// column.
				string pstrState = xnService.SelectSingleNode("./state").Attributes["status"].InnerText;
				//
				// Boutons
				this.btStart.Enabled = false;
				this.btStartArgs.Enabled = false;
				this.btStop.Enabled = false;
				this.btRestart.Enabled = false;
				this.btRefresh.Enabled = true;
				//
				switch(pstrState)
				{
					// A running service can be stopped or restarted but not started.
					case "run":
						this.btStart.Enabled = false;
						this.btStop.Enabled = true;
						this.btRestart.Enabled = true;
						break;
					// "notmanaged" and "unknow" keep every action button disabled.
					case "notmanaged":
						this.btStart.Enabled = false;
						this.btStop.Enabled = false;
						this.btRestart.Enabled = false;
						break;
					case "unknow":
						this.btStart.Enabled = false;
						this.btStop.Enabled = false;
						this.btRestart.Enabled = false;
						break;
					// Any other status, for example a stopped one, enables start and start with
					// arguments only.
					default:
						this.btStart.Enabled = true;
						this.btStartArgs.Enabled = true;
						this.btStop.Enabled = false;
						this.btRestart.Enabled = false;
						break;
				}
			}
			else
			{
				//
				// Boutons
				this.btStart.Enabled = false;
				// With no selection every button is disabled, refresh included.
				this.btStartArgs.Enabled = false;
				this.btStop.Enabled = false;
				this.btRestart.Enabled = false;
				this.btRefresh.Enabled = false;
			}
		}
        /// <summary>
        /// Clic dans la barre des boutons
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void ToolBar1ButtonClick(object sender, ToolBarButtonClickEventArgs e)
		{
			// With a row selected, every click ends in a reload. With no selection, only the
			// button at position 5 (refresh) does anything.
			if(this.listView1.SelectedItems != null && this.listView1.SelectedItems.Count>0)
			{
				// The service id comes from the second column, which launch filled from the node's
				// id attribute.
				string pstrIdSvc = this.listView1.SelectedItems[0].SubItems[1].Text;
				// Positions follow the AddRange order in InitializeComponent: 0 start, 1 start
				// with arguments, 2 stop, 3 restart, 4 separator, 5 refresh.
				switch(this.toolBar1.Buttons.IndexOf(e.Button))
				{
					case 0:
						this.startSvc(pstrIdSvc);
						break;
					case 1:
						this.startSvcArgs(pstrIdSvc);
						break;
					case 2:
						this.stopSvc(pstrIdSvc);
						break;
					case 3:
						// Restart is a stop followed by a start, and the start is only sent if
						// launchCmd reported success for the stop.
						if(this.stopSvc(pstrIdSvc))
							this.startSvc(pstrIdSvc);
						break;
					case 4: //Séparateur
						break;
					case 5:
						break;
				}
				//
				// Rechargement des infos
				//
				this.refresh_ButtonClick(null,null);
			}
			else
			{
				// Cas du bouton de rafraichissement
				if(this.toolBar1.Buttons.IndexOf(e.Button)==5)
					this.refresh_ButtonClick(null,null);
			}
		}
		#endregion
		#region Appel du serveur
		/// <summary>
		/// Lance la commande start stop pour un service donné
		/// </summary>
		public bool launchCmd(string pstrCommand, string pstrIdSvc, string pstrArgs)
		{
			//
			// Logger
			//
			if(ReportServerServicesPanel.log.IsInfoEnabled)
			{
				ReportServerServicesPanel.log.Info(MethodBase.GetCurrentMethod().Name);
			}
			// Stays true unless the controller cannot load the server, the connection fails, or
			// the reply is not "OK"; callers use it to chain restart.
			bool pblnActionSuccess =true;
			//
			//  Création du serveur
			//  Recherche local 
			//  Sinon ajout
			// 
			Serveur pserverReportServer = ServeurProvider.getServeur(
				this._xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText,
				this._cfgConfig);
			//
			// Charge le contrôleur de report si besoin
			// le contrôleur est chargé dans la gestion des préférences et en général pas sur les "start/restart/stop"
			//
			if(this._reportCtrl.chargeServeur(pserverReportServer, this._cfgConfig))
			{
				//
				// Appel du serveur
				//
				string pstrResponse;
				// Same connection steps as in launch, but a failure here sets the result to false
				// instead of returning early.
				SadFsq padxOraSrv = new SadFsq(pserverReportServer,this._cfgConfig);
				//
				// Accès au serveur
				//
				pstrResponse = padxOraSrv.connect();
				if(pstrResponse != AdxServeur.CST_RESPONSE_OK)
				{
					this._reportScopePane.Console.StatusText = this._txtHelper.getText("errConnectEchec");
					pblnActionSuccess =false;
					MessageBox.Show(this._txtHelper.getText("errConnectEchec")
					                +"\r\n"+pstrResponse
					               ,this._txtHelper.getText("errConnectEchec")
					               ,MessageBoxButtons.OK
					               ,MessageBoxIcon.Error);
				}
				else
				{
					//
					// Action en cours
					//
					if(pstrCommand == "start")
						this._reportScopePane.Console.FastDialog.alert(Modules.IConsoleAlertIcon.Info,this._txtHelper.getText("msgCommandLaunchStart"));
					else
						this._reportScopePane.Console.FastDialog.alert(Modules.IConsoleAlertIcon.Info,this._txtHelper.getText("msgCommandLaunchStop"));
					//
					// Appel au serveur pour lancer la commande sur le service
					//
					XmlDocument pxmlOrder = new XmlDocument();
					// Command, id and arguments are escaped with SecurityElement.Escape so quotes
					// or ampersands cannot break the XML. For example, id a"b becomes a&quot;b.
					// Null arguments, as passed by startSvc and stopSvc, give an empty params
					// attribute.
					pxmlOrder.LoadXml("<x3webadmin><request id=\""+SecurityElement.Escape(pstrCommand)+"\"><data><services><service id=\""+SecurityElement.Escape(pstrIdSvc)+"\" params=\""+SecurityElement.Escape(pstrArgs)+"\"/></services></data></request></x3webadmin>");
					XmlDocument pxmlRacine;
					pstrResponse = this._reportCtrl.AdxAdminRequest(this._xmlReportServer,
					                                                padxOraSrv,
					                                                pxmlOrder,out pxmlRacine);
					// A reply other than "OK" marks the action as failed and shows the server
					// text.
					if(pstrResponse != "OK")
					{
						pblnActionSuccess =false;
						this._reportScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(this._txtHelper.getText("errCommandLaunch")
						                +"\r\n"+pstrResponse
						               ,this._txtHelper.getText("errCommandLaunch")
						               ,MessageBoxButtons.OK
						               ,MessageBoxIcon.Error);
					}
					// Closes the progress alert on both the success and failure paths.
					this._reportScopePane.Console.FastDialog.closeAlert();
					//
					// Fermeture
					//
					padxOraSrv.close();
				}
			}
			else
				pblnActionSuccess =false;
			return pblnActionSuccess;
		}
		/// <summary>
		/// Démarrage d'un service
		/// </summary>
		/// <param name="pstrIdSvc"></param>
		/// <returns></returns>
		public bool startSvc(string pstrIdSvc)
		{
			// Sends "start" with no arguments.
			return this.launchCmd("start",pstrIdSvc,null);
		}
		/// <summary>
		/// Arrêt d'un service
		/// </summary>
		/// <param name="pstrIdSvc"></param>
		/// <returns></returns>
		public bool stopSvc(string pstrIdSvc)
		{
			// Sends "stop" with no arguments; restart relies on its return value before starting.
			return this.launchCmd("stop",pstrIdSvc,null);
		}
		/// <summary>
		/// Démarrage d'un service avec argument
		/// </summary>
		/// <param name="pstrIdSvc"></param>
		/// <returns></returns>
		public bool startSvcArgs(string pstrIdSvc)
		{
			// Starts as true, so cancelling the dialog reports success and the caller still
			// reloads the list.
			bool pblnActionSuccess = true;
			//
			// Demande des arguments de démarrage du service
			//
			string pstrLabel = this._txtHelper.getText("lblReportArgs");
			string pstrDescription =  this._txtHelper.getText("msgReportArgs");
			//
			// Configuration du composant saisie
			XmlDocument pxmlFrmSaisie_ParamParam = new XmlDocument();
			// Builds the parameter description the input form expects, with empty label, info and
			// value elements to be filled below.
			pxmlFrmSaisie_ParamParam.LoadXml("<param id=\"reportargs\">"
			                                 +"<label></label>"
			                                 +"<info></info>"
			                                 +"<value_current></value_current>"
			                                 +"<value_init></value_init>"
			                                 +"</param>");
			// The label and info children are named after the lowercased configured language, the
			// same naming used for service labels in launch.
			XmlNode pxmlEltLabel = pxmlFrmSaisie_ParamParam.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
			pxmlEltLabel.InnerText = pstrLabel;
			pxmlFrmSaisie_ParamParam.SelectSingleNode("/param/label").AppendChild(pxmlEltLabel);
			XmlNode pxmlEltDescription = pxmlFrmSaisie_ParamParam.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
			pxmlEltDescription.InnerText = pstrDescription;
			pxmlFrmSaisie_ParamParam.SelectSingleNode("/param/info").AppendChild(pxmlEltDescription);
			//
			// Configuration du controle du champ
			//
			XmlDocument pxmlFrmSaisie_ParamType = new XmlDocument();
			// Datatype description handed to the input form with the parameter; it controls how
			// the typed value is checked.
			pxmlFrmSaisie_ParamType.LoadXml("<datatype id=\"string\"><type>A</type><format>K:250X</format></datatype>");
			Frm_Saisie pform = new Frm_Saisie(pxmlFrmSaisie_ParamParam.DocumentElement,
			                                  pxmlFrmSaisie_ParamType.DocumentElement,
			                                  "reportargs",
			                                  this._cfgConfig);
			//
			// Saisie des arguments
			//
			if(pform.ShowDialog() == DialogResult.OK)
				pblnActionSuccess = this.launchCmd("start",pstrIdSvc,pform.StrValue);
			
			// True if the dialog was cancelled; otherwise the result of the start command with the
			// typed arguments.
			return pblnActionSuccess;
		}
		#endregion
	}
}
