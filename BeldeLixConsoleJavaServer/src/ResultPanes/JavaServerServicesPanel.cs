/*
 * Lists the services of a Java server and lets the user start, stop or restart them from a
 * toolbar. The constructor fills icons, column headers and tooltips from resources. load() empties
 * the list and resets the buttons; launch() connects to the server named in the module XML, sends
 * a "getservices" request through the controller, and adds one row per returned service node.
 * Selecting a row enables buttons from that node's raw status. Toolbar clicks route to
 * startSvc/stopSvc, which go through launchCmd; each server call opens and closes its own SadFsq
 * connection.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using log4net;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Resources.Help;

namespace BeldeLix.Console.JavaServer.ResultPanes
{
	/// <summary>
	/// Panel de gestion des services du serveur java.
	/// </summary>
	internal class JavaServerServicesPanel : BeldeLix.Console.JavaServer.ResultPanes.JavaServerPanelBase
	{
        ///<summary>
        ///Log
        ///</summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// btStartArgs is created in InitializeComponent but is not added to toolBar1's buttons,
		/// and the constructor also keeps it invisible.
		/// </summary>
		private System.Windows.Forms.ToolBarButton btStartArgs;
		private System.Windows.Forms.ToolBarButton btStart;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.ToolBarButton btRefresh;
		/// <summary>
		/// Separator at index 3 of toolBar1's buttons; ToolBar1ButtonClick dispatches on that
		/// index, so the command indexes are 0, 1, 2 and 4.
		/// </summary>
		private System.Windows.Forms.ToolBarButton toolBarButton1;
		private System.Windows.Forms.ToolBarButton btRestart;
		private System.Windows.Forms.ToolBarButton btStop;
		private System.Windows.Forms.ToolBar toolBar1;
		private System.Windows.Forms.ColumnHeader column4;
		private System.Windows.Forms.ColumnHeader column3;
		private System.Windows.Forms.ColumnHeader column2;
		private System.Windows.Forms.ColumnHeader column1;
		private System.Windows.Forms.ListView listView1;

		#region Constructeurs
		/// <summary>
		/// Constructeur du panel
		/// </summary>
		public JavaServerServicesPanel( ModuleJavaServer pmodJavaServer, XmlDocument pxmlJavaServer, BeldeLix.Console.Resources.Configuration.Config pConfig ) : base(pmodJavaServer, pxmlJavaServer, pConfig)
		{
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled)
                log.Debug("[pmodJavaServer=\"" + pmodJavaServer + "\",pxmlJavaServer=\"" + pxmlJavaServer + "\",pConfig=\"" + pConfig + "\"]");

			// This class's own InitializeComponent creates the toolbar, image list and list view;
			// it must run before the lines below, which set text and images on those fields.
			InitializeComponent();

            //texte du panel
            this.label3.Text = this._txtHelper.getText("tbcAdminSvc");

            //image du panel
            this.icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services32.ico", _cfgConfig)).ToBitmap();

            //colonnes
            this.column1.Text = this._txtHelper.getText("hdrServices");
            this.column2.Text = this._txtHelper.getText("hdrId");
            this.column3.Text = this._txtHelper.getText("hdrState");
            this.column4.Text = this._txtHelper.getText("hdrDescription");
			
            //boutons
			imageList1.Images.Add ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", _cfgConfig));
			// The order of Images.Add fixes the image indexes: start16 is added twice, giving
			// indexes 0 and 1; stop is 2, restart is 3 and refresh is 4.
			imageList1.Images.Add ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", _cfgConfig));
			imageList1.Images.Add ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "stop16.ico", _cfgConfig));
			imageList1.Images.Add ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "restart16.ico", _cfgConfig));
			imageList1.Images.Add ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig));

			// These ImageIndex values only stay correct while they follow the order of the
			// Images.Add calls above.
			btStart.ImageIndex = 0;
            btStartArgs.ImageIndex = 1;
			btStop.ImageIndex = 2;
			btRestart.ImageIndex = 3;
			btRefresh.ImageIndex = 4;

            // The module XML must contain ./module/component.serverjava.version; if that node is
            // missing, SelectSingleNode returns null and reading InnerText throws a
            // NullReferenceException.
            string strJavaServerVersion = this._xmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.version").InnerText;
            
            // The start-with-arguments button stays hidden, so startSvcArgs is not reached from
            // this toolbar.
            this.btStartArgs.Visible = false;
			
			// Tooltip texts are looked up by key through the text helper, so they follow the
			// configured resource language.
			this.btStart.ToolTipText = this._txtHelper.getText("tipSvcStart");
			this.btStartArgs.ToolTipText = this._txtHelper.getText("tipSvcStartArgs");
			this.btStop.ToolTipText = this._txtHelper.getText("tipSvcStop");
			this.btRestart.ToolTipText = this._txtHelper.getText("tipSvcRestart");
			this.btRefresh.ToolTipText = this._txtHelper.getText("tipSvcActu");			
		}
		/// <summary>
		/// Constructeur par défaut du panel, utilisé par le designer.
		/// </summary>
		public JavaServerServicesPanel()
		{
		}
		#endregion
		#region Code généré par le Concepteur de composants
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
            // JavaServerServicesPanel
            // 
            this.Name = "JavaServerServicesPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.ResumeLayout(false);

		}
		#endregion

        #region IModulePanel Members
        /// <summary>
        /// methode appelee pour creer les listes d'actions
        /// </summary>
        protected override void constructActionMenu()
        {  
            // Only logs the call; this panel adds no entries to the action menu.
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);
        }

		/// <summary>
		/// Gére le type de panel
		/// </summary>
        protected override JavaServerScreenType ScreenType
		{
			get 
			{ 
                if (log.IsInfoEnabled)
                    log.Info(MethodBase.GetCurrentMethod().Name);

                // The base constructor calls updateModuleMenuAndToolBar(this.ScreenType), and
                // because the property is virtual, this override is already used there, so the
                // menu is set up for SERVICES before this constructor's body runs.
                return JavaServerScreenType.SERVICES; 
			}
		}

		/// <summary>
		/// methode appelee par le pan volet
		/// </summary>
		/// <returns></returns>
		public override bool load()
		{
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);
			
			// Nothing is selected after Clear, so start, stop and restart are disabled while
			// refresh stays usable; base.load then refreshes the version label.
			this.listView1.Items.Clear();
			this.btStart.Enabled = false;
			this.btStop.Enabled = false;
			this.btRestart.Enabled = false;
			this.btRefresh.Enabled = true;

			return base.load ();
		}

		/// <summary>
		/// Charge la liste des services du serveur java.
		/// </summary>
		public override void launch()
		{
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);

            //variable
            Serveur serveur = ServeurProvider.getServeur(this._xmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.servername").InnerText, this._cfgConfig);

            // If the controller cannot load the server, the method does nothing, and the list
            // stays as load() left it.
            if (_javaserverCtrl.chargeServeur(serveur, _cfgConfig))
            {
                //connexion au serveur
                string strResponse;
                // A new SadFsq connection is made for each call; connect() returns a response
                // string, and anything other than CST_RESPONSE_OK counts as a failure.
                SadFsq sadFsq = new SadFsq(serveur, this._cfgConfig);
                strResponse = sadFsq.connect();
                if (strResponse != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
                {
                    // The method returns before any wait alert is opened, so there is no alert to
                    // close on this path.
                    this._javaserverScopePane.Console.StatusText = this._txtHelper.getText("errConnectEchec");

                    //Message d'erreur.
                    MessageBox.Show(this._txtHelper.getText("errConnectEchec") + "\r\n" + strResponse, this._txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);

                    //plus rien à faire
                    return;
                }

                // The wait alert opened here is closed after the request on both the success path
                // and the failure path.
                this._javaserverScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._txtHelper.getText("msgLoadJavaServerServices"));

                XmlDocument xmldocReply = null;
                // The controller builds the "getservices" request from the module XML and returns
                // the parsed reply through the out parameter; only the literal "OK" is treated as
                // success.
                strResponse = _javaserverCtrl.AdxAdminRequest(this._xmlJavaServer, sadFsq, _javaserverCtrl.getXmlRequest(_xmlJavaServer, "getservices"), out xmldocReply);

                //controle du retour de la requete
                if (strResponse == "OK")
                {
                    // If the reply contains no service nodes, the list stays empty and no message
                    // is shown.
                    XmlNodeList lstNodeListService = xmldocReply.SelectNodes("/x3webadmin/reply/data/services/service");
                    if (lstNodeListService.Count > 0)
                    {
                        foreach (XmlNode nodeService in lstNodeListService)
                        {
                            //variables
                            string id,state,label,info;
                            label = "";
                            // Each service must carry an id attribute, and the state node below
                            // must have a status attribute and an info child; if any of these is
                            // missing, reading InnerText throws a NullReferenceException.
                            id = nodeService.Attributes["id"].InnerText;

                            state = nodeService.SelectSingleNode("./state").Attributes["status"].InnerText;
                            string strServiceInfo = nodeService.SelectSingleNode("./state/info").InnerText;

                            // label and info stay empty when the service has no such element.
                            // Otherwise the first match wins, in this order: the child named after
                            // the configured language, then eng, then fra, then the element's
                            // whole InnerText. For example, with language "ita" and only eng and
                            // fra labels, the eng text is used.
                            info = "";

                            // The language code is lowercased so that it matches lowercase child
                            // element names such as eng and fra.
                            string strLang = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower();

                            // "run" shows the localized started text, "notmanaged" shows the
                            // server's own state/info text, and every other status is shown with
                            // the stopped text.
                            if (state == "run")
                                state = this._txtHelper.getText("lblStateStart");
                            else if (state == "notmanaged")
                                state = strServiceInfo;
                            else
                                state = this._txtHelper.getText("lblStateStop");

                            //libelle
                            if (nodeService.SelectSingleNode("./label/" + strLang) != null)
                                label = nodeService.SelectSingleNode("./label/" + strLang).InnerText;
                            else if (nodeService.SelectSingleNode("./label/eng") != null)
                                label = nodeService.SelectSingleNode("./label/eng").InnerText;
                            else if (nodeService.SelectSingleNode("./label/fra") != null)
                                label = nodeService.SelectSingleNode("./label/fra").InnerText;
                            else if (nodeService.SelectSingleNode("./label/" + strLang) != null)
                                label = nodeService.SelectSingleNode("./label/" + strLang).InnerText;
                            else if (nodeService.SelectSingleNode("./label") != null)
                                label = nodeService.SelectSingleNode("./label").InnerText;

                            //info
                            if (nodeService.SelectSingleNode("./info/" + strLang) != null)
                                info = nodeService.SelectSingleNode("./info/" + strLang).InnerText;
                            else if (nodeService.SelectSingleNode("./info/eng") != null)
                                info = nodeService.SelectSingleNode("./info/eng").InnerText;
                            else if (nodeService.SelectSingleNode("./info/fra") != null)
                                info = nodeService.SelectSingleNode("./info/fra").InnerText;
                            else if (nodeService.SelectSingleNode("./info/" + strLang) != null)
                                info = nodeService.SelectSingleNode("./info/" + strLang).InnerText;
                            else if (nodeService.SelectSingleNode("./info") != null)
                                info = nodeService.SelectSingleNode("./info").InnerText;

                            // The values must follow the column order column1 to column4 (label,
                            // id, state, info); ToolBar1ButtonClick reads the id back from
                            // SubItems[1].
                            ListViewItem li = new ListViewItem(new string[] { label, id, state, info });
                            // The raw XmlNode is kept on the row so that the selection handler can
                            // read the untranslated status instead of the localized text shown in
                            // the list.
                            li.Tag = nodeService;
                            this.listView1.Items.Add(li);
                        }
                    }
                }
                else
                {
                    // The wait alert is closed before the error box so that it does not stay open
                    // behind it; the closeAlert after the if/else also runs on this path.
                    this._javaserverScopePane.Console.FastDialog.closeAlert();

                    //Message d'erreur.
                    MessageBox.Show(this._txtHelper.getText("errLoadJavaServerServices") + "\r\n" + strResponse, this._txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                
                // The alert is closed before disconnecting, on both the success and the failure
                // outcome of the request.
                this._javaserverScopePane.Console.FastDialog.closeAlert();

                //deconnexion
                sadFsq.close();

                //deconnexion du serveur
                sadFsq.close();
            }
        }
		#endregion

		#region MAJ des controles
		/// <summary>
		/// gestion de l'affichage des boutons
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void ListView1SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// With no selection, for example after deselecting a row, all four buttons are
			// disabled, including refresh.
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
			{
				//MAJ affichage ecran
				ListViewItem lviService = listView1.SelectedItems[0];
				XmlNode nodService = (XmlNode)lviService.Tag;

				//etat 
				string strServiceStatut;
				// The status is read from the XML node stored in Tag, not from the displayed text,
				// so "run" is compared even when the UI shows a translated word.
				strServiceStatut = nodService.SelectSingleNode("./state").Attributes["status"].InnerText;

				//initialise l'affichage des boutons
				this.btStart.Enabled = false;
				this.btStop.Enabled = false;
				this.btRestart.Enabled = false;
				// Every selection first resets the buttons to only refresh enabled, and the switch
				// below then enables the buttons that fit the status.
				this.btRefresh.Enabled = true;

                // "run" enables stop and restart; "notmanaged" and "unknow" leave start, stop and
                // restart disabled; any other value, such as a stopped status, enables only start.
                switch (strServiceStatut)
                {
                    case "run":
                        //affichage demarrage
                        this.btStart.Enabled = false;
                        this.btStop.Enabled = true;
                        this.btRestart.Enabled = true;
                        break;
						//affichage etat non managé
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
                    default:
                        //affichage arreté
                        this.btStart.Enabled = true;
                        this.btStop.Enabled = false;
                        this.btRestart.Enabled = false;
                        break;
                }
            }
			else
			{
				this.btStart.Enabled = false;
				this.btStop.Enabled = false;
				this.btRestart.Enabled = false;
				this.btRefresh.Enabled = false;
			}
        }
        #endregion

        #region Help
        /// <summary>
        /// Methode permettant d'ouvrir le fichier d'aide du module.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void HelpJavaServer(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);

            // If the help resource cannot be obtained, nothing happens.
            HelpObject hlp = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
            if (hlp != null)
            {
                // A new Button is passed as the owning control, so the help window is not tied to
                // this panel.
                hlp.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/SRVJAVA.htm");
            }
        }
        #endregion

        #region gestion des commandes
        /// <summary>
		/// gestion des evenements de la toolbar
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void ToolBar1ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			//rafraichissement sans selection
			if (e.Button == this.btRefresh)
			{
				// Refresh is handled before the selection check, so it works even when no row is
				// selected.
				this.refresh_ButtonClick(null,null);
				return;
			}

			//recupere les infos sur le service
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
			{
				// SubItems[1] is the id column filled in launch().
				string strServiceID = listView1.SelectedItems[0].SubItems[1].Text;
				// Index mapping follows toolBar1's button order: 0 start, 1 stop, 2 restart, 3
				// separator, 4 refresh. After any command, the refresh call below runs, whether
				// the command succeeded or failed.
				switch(this.toolBar1.Buttons.IndexOf(e.Button))
				{
					//demarrage du service
					case 0:
						startSvc(strServiceID);
						break;
					//arret du service
					case 1:
						stopSvc(strServiceID);
						break;
                    //redemarrage du service
                    case 2:
                        // A restart is a stop followed by a start, and the start is only sent if
                        // the stop returned true.
                        if (stopSvc(strServiceID))
                            startSvc(strServiceID);
						break;
					//rafraichissement
					case 4:
						this.refresh_ButtonClick(null,null);
						break;		
				}
			
				//rafraichissement de la liste
				this.refresh_ButtonClick(null,null);
			}
		}

		/// <summary>
		/// lancement de l'acions sur le serveur
		/// </summary>
		/// <param name="pstrCommand"></param>
		/// <param name="pstrIdSvc"></param>
		/// <param name="pstrArgs"></param>
		/// <returns></returns>
		public bool launchCmd(string pstrCommand, string pstrIdSvc, string pstrArgs)
		{
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);

            //variables
            bool bRetVal = true;

            // The server is resolved the same way as in launch(), from the servername node of the
            // module XML.
            Serveur serveur = ServeurProvider.getServeur(this._xmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.servername").InnerText, this._cfgConfig);
			if (_javaserverCtrl.chargeServeur(serveur, _cfgConfig))
			{
                //connexion au serveur
                string strResponse;
				SadFsq sadFsq = new SadFsq(serveur, this._cfgConfig);
                strResponse = sadFsq.connect();
				if (strResponse != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
				{
                    // A failed connection makes the method return false after showing the error;
                    // no wait alert is opened on this path.
                    bRetVal = false;
					this._javaserverScopePane.Console.StatusText = this._txtHelper.getText("errConnectEchec");

					//Message d'erreur.
					MessageBox.Show(this._txtHelper.getText("errConnectEchec") + "\r\n" + strResponse, this._txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				else
				{
					// Only "start" shows the start message; any other command shows the stop
					// message, so a restart shows the stop message and then the start message.
					if (pstrCommand == "start")
						this._javaserverScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._txtHelper.getText("msgCommandLaunchStart"));
					else
						this._javaserverScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._txtHelper.getText("msgCommandLaunchStop"));
					//construction de la requete
					XmlDocument xmldocRequest = new XmlDocument();
					// SecurityElement.Escape turns quotes, ampersands and angle brackets in the
					// command and the id into entities, so LoadXml receives well-formed markup.
					xmldocRequest.LoadXml("<x3webadmin><request id=\"" + System.Security.SecurityElement.Escape(pstrCommand) + "\"><data><services><service id=\"" + System.Security.SecurityElement.Escape(pstrIdSvc) + "\"/></services></data></request></x3webadmin>");

					//envoi et retour de la requete
					XmlDocument xmldocReply = null;
                    strResponse = _javaserverCtrl.AdxAdminRequest(this._xmlJavaServer, sadFsq, xmldocRequest, out xmldocReply);

					//controle du retour de la requete
					if (strResponse != "OK")
					{
                        // When the reply is not "OK", the method returns false; the alert is
                        // closed before the error box, and closed again after the if block.
                        bRetVal = false;
						this._javaserverScopePane.Console.FastDialog.closeAlert();
						
						//Message d'erreur.
                        MessageBox.Show(this._txtHelper.getText("errCommandLaunch") + "\r\n" + strResponse, this._txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				
					this._javaserverScopePane.Console.FastDialog.closeAlert();
	                
					//deconnexion
					sadFsq.close();
				}
			}
            else
            {
                bRetVal = false;
            }

            // The result is true only when the server was loaded, the connection returned
            // CST_RESPONSE_OK, and the request returned "OK".
            return bRetVal;
		}    

		/// <summary>
		/// demarrage du service
		/// </summary>
		/// <param name="pstrIdSvc"></param>
		public bool startSvc(string pstrIdSvc)
		{
            // A thin wrapper around launchCmd; a false result means the server could not be
            // loaded, the connection failed, or the request did not return "OK".
            return launchCmd("start", pstrIdSvc, null);
		}

		/// <summary>
		/// arret du service
		/// </summary>
		/// <param name="pstrIdSvc"></param>
		public bool stopSvc(string pstrIdSvc)
		{
            // launchCmd's result is passed through unchanged; restart relies on it to decide
            // whether to send the start.
            return launchCmd("stop", pstrIdSvc, null);
		}

		/// <summary>
		/// demarrage du service avec argument
		/// </summary>
		/// <param name="pstrIdSvc"></param>
        public bool startSvcArgs(string pstrIdSvc)
        {
            //variables
            bool bRetVal = true;

            string strLbl = this._txtHelper.getText("lblJavaServerArgs");
            string strHint = this._txtHelper.getText("msgJavaServerArgs");

            //xml avec les parametres pour la fenetre de saisie
            XmlDocument xmldoc = new XmlDocument();
            // Skeleton of the parameter description shown by the input form; the label and info
            // children are filled in below.
            xmldoc.LoadXml("<param id=\"webargs\"><label></label><info></info><value_current></value_current><value_init></value_init></param>");
            //label
            XmlNode node = xmldoc.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
            // The label is added as a child element named after the lowercased configured
            // language, the same per-language layout that launch() reads from service labels.
            node.InnerText = strLbl;
            xmldoc.SelectSingleNode("/param/label").AppendChild(node);
            //info
            node = xmldoc.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
            node.InnerText = strHint;
            xmldoc.SelectSingleNode("/param/info").AppendChild(node);

            //xml avec propriety pour la fenetre de saisie
            XmlDocument xmldocProperty = new XmlDocument();
            // Datatype description handed to the input form alongside the parameter node.
            xmldocProperty.LoadXml("<datatype id=\"string\"><type>A</type><format>K:250X</format></datatype>");

            // The form receives the parameter node, the datatype node and the id "webargs"; the
            // value entered is read back through StrValue.
            Frm_Saisie saisie = new Frm_Saisie((XmlNode)xmldoc.DocumentElement, (XmlNode)xmldocProperty.DocumentElement, "webargs", _cfgConfig);

            // Only OK sends a command; if the dialog is cancelled, no command is sent and the
            // method still returns true.
            if (saisie.ShowDialog() == DialogResult.OK)
            {
                // The text entered is passed as pstrArgs with the "start" command, for the service
                // id given by the caller.
                bRetVal = launchCmd("start", pstrIdSvc, saisie.StrValue);
            }

            return bRetVal;
        }
        #endregion   		
    }

}
