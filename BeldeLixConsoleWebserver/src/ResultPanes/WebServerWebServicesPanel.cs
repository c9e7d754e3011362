/*
 * Shows and edits the web service pools of one web server as a tree of solution, folder, server
 * connection and pool entry, each tree node's Tag holding its XML. launch fetches each
 * administration reply or reuses the copy cached in _xmlWebServer, maps parameter ids with
 * chargeDicoDefs, and then builds the tree. Selecting an entry loads its parameters into the grid
 * through selectNode, and grid edits are written back into that XML. Add and delete only change
 * the tree until ButtonPublish_Click compares the entries with the cached definitions and sends
 * one request; the toolbar acts on a single pool at once.
 */
using log4net;
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Webserver.Configurators;

namespace BeldeLix.Console.Webserver.ResultPanes
{
    /// <summary>
    /// Summary description for WebServerWebServicesPanel.
    /// </summary>
    public class WebServerWebServicesPanel : WebServerPanelBase
    {
        // Log4NET obkect
        private static readonly ILog    log               = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Parameter definitions of the pools (the /x3webadmin/reply/data/params/param list), set
        /// by launch. selectNode, ButtonAdd_Click and ButtonPublish_Click read it, so they depend
        /// on launch having run first.
        /// </summary>
        XmlDocument                     _xmlPoolRepository;

        #region parametres
        /// <summary>
        /// Element names of pool parameters, filled by chargeDicoDefs from each param's
        /// consolemapping value. They stay empty until launch loads the repository, and the XPath
        /// queries in launch, ButtonAdd_Click, ButtonPublish_Click and getCliForEntrie are built
        /// from them.
        /// </summary>
        string              _wssIdServerParam   = "";
        string              _wssIdPortParam     = "";
        string              _wssIdFolderParam   = "";
        string              _wssIdSolutionParam = "";
        string              _wssIdLangParam     = "";
        string              _wssIdAliasParam    = "";
        string              _wssIdLibParam      = "";
        string              _wssIdMaxSizeParam  = "";
        string              _wssIdInitSizeParam = "";
        string              _wssIdUserParam     = "";
        string              _wssIdPasswdParam   = "";
        #endregion parametres

        #region Controles graphiques
		private System.Windows.Forms.ToolBarButton tbLock;
		private System.Windows.Forms.ToolBarButton tbRestart;
		private System.Windows.Forms.ToolBarButton tbStop;
		private System.Windows.Forms.ToolBarButton tbStart;
		/// <summary>
		/// Its buttons are added in the order start, stop, restart, lock, so ToolBar1ButtonClick
		/// takes that button position (0 to 3) as the command to run.
		/// </summary>
		private System.Windows.Forms.ToolBar toolBar1;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.TreeView treeView1;
        private System.Windows.Forms.Splitter splitter1;
        /// <summary>
        /// Holds the parameter grid. It stays collapsed to height 0 and hidden until selectNode
        /// shows it for a pool entry.
        /// </summary>
        private System.Windows.Forms.Panel panel3;
        private ObdelixComposant obdelixComposant1;
        #endregion Controles graphiques

        /// <summary>
        /// Constructeur de l'écran des services web du serveur web
        /// </summary>
        public WebServerWebServicesPanel(ModuleWebServer pmodWebServer
            , XmlDocument                 pxmlWebServer
            , Config pConfig): base(pmodWebServer, pxmlWebServer, pConfig)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pmodWebServer=\"" + pmodWebServer
                                            + "\",pxmlWebServer=\"" + pxmlWebServer
                                            + "\",pConfig=\"" + pConfig
                                            + "\"]");

			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

            // Titre de la fenêtre
            this.label3.Text = _txtHelper.getText("tbcWebServices");
            // Image web services
            this.icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "weblink32.ico", _cfgConfig)).ToBitmap();

            // The grid and its splitter stay hidden until an entry is selected, because there is
            // nothing to edit before that.
            panel3.Height = 0;
            panel3.Visible = false;
            panel3.Enabled = false;
            // The delegate lets the grid ask _webCtrl for the data type of each parameter. The
            // ValueChanged handler is what copies grid edits into the selected entry's XML.
            obdelixComposant1.init(new ObdelixComposant.GetDatatypeDelegate(_webCtrl.GetDatatypeForParam), _cfgConfig);
            obdelixComposant1.ValueChanged += new PropertyChangedEventHandler(ObdelixComposant_ValueChanged);
            splitter1.Enabled = false;
            splitter1.Visible = false;

            // Image indexes follow the order of these Add calls, starting at 0 because the
            // designer adds no images: 0 add, 1 delete, 2 start, 3 stop, 4 update, 5 warning, 6
            // lock. Pool states are stored and read back as these indexes, so reordering the calls
            // changes what every state check means.
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices_add.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices_del.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices_start.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices_stop.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices_update.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices_warning.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices_lock.ico", _cfgConfig));

            // Ajout des image menus dans l'imagelist
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "stop16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "restart16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pause16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "main16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "test16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "weblink16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "webservices.ico", _cfgConfig));

            // Counting on from 7, the second group gives 7 start16, 8 stop16, 9 restart16, 10
            // pause16, 11 refresh16, 12 the icon for solutions unknown locally, 13 folder, 14
            // folder with archiveof, 15 application server connection, 16 connection on the
            // solution port, 17 other connection, 18 technical child, 19 webservices. Product
            // icons added in launch get 20 and up.
            tbStart.ImageIndex = 7;
            tbStop.ImageIndex = 8;
            tbRestart.ImageIndex = 9;
            tbLock.ImageIndex = 10;

            // Tooltips de la toolbar
            tbStart.ToolTipText = _txtHelper.getText("msgStartWSSPool");
            tbStop.ToolTipText = _txtHelper.getText("msgStopWSSPool");
            tbRestart.ToolTipText = _txtHelper.getText("msgRestartWSSPool");
            tbLock.ToolTipText = _txtHelper.getText("msgSuspendWSSPool");

        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
			this.components = new System.ComponentModel.Container();
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.tbStart = new System.Windows.Forms.ToolBarButton();
			this.tbStop = new System.Windows.Forms.ToolBarButton();
			this.tbRestart = new System.Windows.Forms.ToolBarButton();
			this.tbLock = new System.Windows.Forms.ToolBarButton();
			this.treeView1 = new System.Windows.Forms.TreeView();
			this.splitter1 = new System.Windows.Forms.Splitter();
			this.panel3 = new System.Windows.Forms.Panel();
			this.obdelixComposant1 = new BeldeLix.Console.CommonControls.ObdelixComposant();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.treeView1);
			this.panel2.Controls.Add(this.splitter1);
			this.panel2.Controls.Add(this.panel3);
			this.panel2.Controls.Add(this.toolBar1);
			// 
			// toolBar1
			// 
			this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
			this.toolBar1.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {
																						 this.tbStart,
																						 this.tbStop,
																						 this.tbRestart,
																						 this.tbLock});
			this.toolBar1.ButtonSize = new System.Drawing.Size(24, 24);
			this.toolBar1.ImageList = this.imageList1;
			this.toolBar1.Location = new System.Drawing.Point(3, 3);
			this.toolBar1.Name = "toolBar1";
			this.toolBar1.ShowToolTips = true;
			this.toolBar1.Size = new System.Drawing.Size(574, 28);
			this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.ToolBar1ButtonClick);
			this.toolBar1.TabIndex = 0;
			this.toolBar1.Wrappable = false;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// treeView1
			// 
			this.treeView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.treeView1.FullRowSelect = true;
			this.treeView1.HideSelection = false;
			this.treeView1.ImageIndex = 0;
			this.treeView1.ImageList = this.imageList1;
			this.treeView1.Location = new System.Drawing.Point(3, 31);
			this.treeView1.Name = "treeView1";
			this.treeView1.SelectedImageIndex = 0;
			this.treeView1.Size = new System.Drawing.Size(574, 212);
			this.treeView1.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.TreeNode_AfterSelect);
			this.treeView1.TabIndex = 1;
			// 
			// splitter1
			// 
			this.splitter1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.splitter1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.splitter1.Location = new System.Drawing.Point(3, 243);
			this.splitter1.Name = "splitter1";
			this.splitter1.Size = new System.Drawing.Size(574, 3);
			this.splitter1.TabIndex = 2;
			this.splitter1.TabStop = false;
			// 
			// panel3
			// 
			this.panel3.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel3.Location = new System.Drawing.Point(3, 246);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(574, 183);
			this.panel3.TabIndex = 3;
			this.panel3.Controls.Add(this.obdelixComposant1);
			// 
			// obdelixComposant1
			// 
			this.obdelixComposant1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.obdelixComposant1.Name = "obdelixComposant1";
			this.obdelixComposant1.TabIndex = 0;
			// 
			// WebServerWebServicesPanel
			// 
			this.Name = "WebServerWebServicesPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panel2.PerformLayout();
			this.ResumeLayout(false);

		}
        #endregion

        /// <summary>
        /// Tells the base panel which web server screen this pane is; the value is always
        /// WEBSERVICES.
        /// </summary>
        protected override WebServerScreenType ScreenType
        {
            get
            {
                if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
                return WebServerScreenType.WEBSERVICES;
            }
        }

        /// <summary>
        /// Builds _actionMenu in the order new, delete, publish, separator, refresh, help. Add and
        /// delete only change the tree; publish is the entry that sends the changes to the server.
        /// </summary>
        protected override void constructActionMenu()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            CMenuEntry menuItemNew = new CMenuEntry(
                  _txtHelper.getText("btnAddPublish"),
                  (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "webservices_add.ico"
                                                , _cfgConfig)
                  );
            menuItemNew.Clicked += new EventHandler(this.ButtonAdd_Click);

            CMenuEntry menuItemCut = new CMenuEntry(
                _txtHelper.getText("btnDelPublish"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "webservices_del.ico"
                                                , _cfgConfig)
                );
            menuItemCut.Clicked += new EventHandler(this.ButtonDel_Click);

            CMenuEntry menuItemPublish = new CMenuEntry(
                _txtHelper.getText("btnPublish"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "pub16.ico"
                                                , _cfgConfig)
                );
            menuItemPublish.Clicked += new EventHandler(this.ButtonPublish_Click);

            // A blank entry flagged as a separator splits the edit actions from refresh and help.
            CMenuEntry separator = new CMenuEntry();
            separator.Separator = true;

            CMenuEntry menuItemHelp = new CMenuEntry(
                _txtHelper.getText("btnHelp"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "help16.ico"
                                                , _cfgConfig)
                ,new EventHandler(this.HelpWeb));

            CMenuEntry menuItemRefresh = new CMenuEntry(
                _txtHelper.getText("btnRefresh"),
                  (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "refresh16.ico"
                                                , _cfgConfig)
                ,new EventHandler(this.refresh_ButtonClick));

            // The order of this array is the order in which the entries are displayed.
            _actionMenu = new CMenuEntry[] {
                                                menuItemNew,
                                                menuItemCut,
                                                menuItemPublish,
                                                separator ,
                                                menuItemRefresh,
                                                menuItemHelp
                                           };
        }

        /// <summary>
        /// Builds _actionToolBar with the same six actions and handlers as the menu, plus tooltips.
        /// Refresh and help get a tooltip but no Text.
        /// </summary>
        protected override void contructActionToolBar()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            CToolBarButton menuItemNew = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "webservices_add.ico"
                                                , _cfgConfig)
                );
            menuItemNew.Clicked += new EventHandler(this.ButtonAdd_Click);
            menuItemNew.ToolTipText = _txtHelper.getText("msgAddNewWSSPool");
            menuItemNew.Text = _txtHelper.getText("btnAddPublish");

            CToolBarButton menuItemCut = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "webservices_del.ico"
                                                , _cfgConfig)
                );
            menuItemCut.Clicked += new EventHandler(this.ButtonDel_Click);
            menuItemCut.ToolTipText = _txtHelper.getText("msgDelWSSPool");
            menuItemCut.Text = _txtHelper.getText("btnDelPublish");

            CToolBarButton menuItemPublish = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "pub16.ico"
                                                , _cfgConfig)
                );
            menuItemPublish.Clicked += new EventHandler(this.ButtonPublish_Click);
            menuItemPublish.ToolTipText = _txtHelper.getText("msgSetPoolWSSPool");
            menuItemPublish.Text = _txtHelper.getText("btnPublish");

            // Separator button between the publish actions and refresh/help, matching the menu
            // layout.
            CToolBarButton separator = new CToolBarButton();
            separator.Separator = true;

            CToolBarButton menuItemRefresh = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "refresh16.ico"
                                                , _cfgConfig)
                );

            menuItemRefresh.Clicked += new System.EventHandler(this.refresh_ButtonClick);
            menuItemRefresh.ToolTipText = _txtHelper.getText("tipRefreshScreen");

            CToolBarButton menuItemHelp = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON
                                                , "help16.ico"
                                                , _cfgConfig)
                ,new System.EventHandler(this.HelpWeb));
            menuItemHelp.ToolTipText = _txtHelper.getText("tipHelp");

            _actionToolBar = new CToolBarButton[] {
                                                        menuItemNew,
                                                        menuItemCut,
                                                        menuItemPublish,
                                                        separator,
                                                        menuItemRefresh,
                                                        menuItemHelp
                                                    };
        }

        /// <summary>
        /// Resets the pane to its empty state and checks that the web component is configured
        /// before letting the base panel load. Returns false, after a message, when the component
        /// status is not ACTIVE.
        /// </summary>
        public override bool load()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // Hides the grid and splitter again, so a reload never shows the parameters of a node
            // that no longer exists.
            panel3.Height = 0;
            panel3.Visible = false;
            panel3.Enabled = false;
            splitter1.Enabled = false;
            splitter1.Visible = false;

            // BeginUpdate/EndUpdate around Clear avoid repainting once per removed node.
            treeView1.BeginUpdate();
            treeView1.Nodes.Clear();
            treeView1.EndUpdate();

            // Every pool command stays disabled until an entry is selected and
            // TreeNode_AfterSelect enables the buttons that fit its state.
            tbStart.Enabled = false;
            tbStop.Enabled = false;
            tbRestart.Enabled = false;
            tbLock.Enabled = false;

            // Construction du composant et pré vérif mini
            XmlDocument lxmlSvc = new XmlDocument();
            // Copies only the module element of the web server document into a separate document,
            // which the factory's fromXml reads to build the WEB component.
            lxmlSvc.LoadXml(_xmlWebServer.DocumentElement.SelectSingleNode("./module").OuterXml);
            IAdxComponent lcomp = CAdxComponentFactory.getAdxComponentFromType("WEB", true, _cfgConfig).fromXml(lxmlSvc);

            // Vérification de l'état du composant
            if (lcomp.Status != CAdxComponentStatus.ACTIVE)
            {
                // base.load is still called before the failure return, so the base panel keeps its
                // own state up to date even when this screen refuses to load.
                base.load();
                MessageBox.Show(_txtHelper.getText("msgWebNeedConfig"),_txtHelper.getText("msgLoadWebService"),MessageBoxButtons.OK,MessageBoxIcon.Hand );
                return false;
            }

            // On an active component the result is the base panel's own load result.
            return base.load();
        }

        /// <summary>
        /// Connects to the admin service of the web server and chains four queries: repository,
        /// parameter definitions, pool definitions and pool states. Each runs only if the one
        /// before returned "OK". The first three are cached in _xmlWebServer under getx3world,
        /// poolgetrepository and poolgetdef. The tree is then built from the replies.
        /// </summary>
        public override void launch()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // The server name comes from module/component.web.servername of the web server
            // document.
            Serveur lsvr = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);
            // When chargeServeur fails the method returns with no message and the tree stays as
            // load left it, empty.
            if (_webCtrl.chargeServeur(lsvr, _cfgConfig))
            {
                string resp;

                // On accède au serveur Sadmin de la connexion web
                SadFsq server = new SadFsq(lsvr, _cfgConfig);
                // On success connect returns AdxServeur.CST_RESPONSE_OK; any other value is shown
                // to the user as the error text.
                resp = server.connect();

                // The status text and the message box both report the failure, and nothing is
                // loaded.
                if (resp != AdxServeur.CST_RESPONSE_OK)
                {
                    _webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                    MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + resp, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return;
                }

                // The alert stays open during the queries and is closed once at the end of the
                // method.
                _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgRecupPub"));

                // Récupération des informations du dictionnaire de données
                XmlDocument xmlX3WorldRepository = null;
                XmlDocument xmlSolutions = null;
                XmlDocument xmlX3WorldState = null;
                // A cached getx3world element means an earlier launch already fetched the
                // repository; it is imported into a new document and resp is set to "OK" so the
                // chain carries on.
                if (_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") != null)
                {
                    xmlX3WorldRepository = new XmlDocument();
                    xmlX3WorldRepository.AppendChild(xmlX3WorldRepository.ImportNode(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world/x3webadmin"), true));
                    resp = "OK";
                }
                else
                {
                    // Otherwise the request is built from the getx3world template and sent, and
                    // resp takes the server's answer.
                    resp = _webCtrl.AdxAdminRequest(_xmlWebServer, server, _webCtrl.getXmlRequest(_xmlWebServer, "getx3world"), out xmlX3WorldRepository);
                }

                // Récupération des informations des services web sur le serveur web
                if (resp == "OK")
                {
                    // On stocke les informations de solution recuperées
                    if (_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") == null)
                    {
                        // Only a freshly fetched reply is cached; after this, the next launch or
                        // refresh reuses it without contacting the server.
                        XmlNode lookup = _xmlWebServer.CreateElement("getx3world");
                        lookup.AppendChild(_xmlWebServer.ImportNode(xmlX3WorldRepository.DocumentElement, true));
                        _xmlWebServer.DocumentElement.AppendChild(lookup);
                    }

                    // This alert text replaces the previous one on the same dialog.
                    _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info,_txtHelper.getText("msgLoadRepositoryWSSPool"));

                    // Récupération des informations des services web sur le serveur web
                    if (_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetrepository") != null)
                    {
                        // Cached parameter definitions are reused in the same way as the
                        // repository.
                        _xmlPoolRepository = new XmlDocument();
                        _xmlPoolRepository.AppendChild(_xmlPoolRepository.ImportNode(_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetrepository/x3webadmin"), true));
                        resp = "OK";
                    }
                    else
                    {
                        // Fills the _xmlPoolRepository field directly through the out parameter.
                        resp = _webCtrl.AdxAdminRequest(_xmlWebServer, server, _webCtrl.getXmlRequest(_xmlWebServer, "poolgetrepository"), out _xmlPoolRepository);
                    }
                }

                // On stocke les informations de dépot services web recuperées
                if (resp == "OK")
                {
                    // On stocke les informations de solution recuperées
                    if (_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetrepository") == null)
                    {
                        // Caches the parameter definitions under poolgetrepository.
                        XmlNode lookup = _xmlWebServer.CreateElement("poolgetrepository");
                        lookup.AppendChild(_xmlWebServer.ImportNode(_xmlPoolRepository.DocumentElement, true));
                        _xmlWebServer.DocumentElement.AppendChild(lookup);
                    }

                    // Must run before the tree is built, because the pool entry queries and the
                    // folder, alias and size lookups below use the parameter names it fills in.
                    chargeDicoDefs(_xmlPoolRepository);

                    _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info,_txtHelper.getText("msgLoadDefWSSPool"));

                    // Récupération des informations des services web sur le serveur web
                    if (_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef") != null)
                    {
                        // Cached pool definitions are reused; ButtonPublish_Click removes this
                        // cache so that the next refresh fetches them again.
                        xmlSolutions = new XmlDocument();
                        xmlSolutions.AppendChild(xmlSolutions.ImportNode(_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef/x3webadmin"), true));
                        resp = "OK";
                    }
                    else
                    {
                        // Pool definitions are the entries matched later against each solution,
                        // folder and connection.
                        resp = _webCtrl.AdxAdminRequest(_xmlWebServer, server, _webCtrl.getXmlRequest(_xmlWebServer, "poolgetdef"), out xmlSolutions);
                    }
                }

                // On stocke les informations des services web recuperees
                if (resp == "OK")
                {
                    // On stocke les informations de solution recuperées
                    if (_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef") == null)
                    {
                        // Caches the pool definitions under poolgetdef, which ButtonPublish_Click
                        // also uses as the reference when looking for changes.
                        XmlNode lookup = _xmlWebServer.CreateElement("poolgetdef");
                        lookup.AppendChild(_xmlWebServer.ImportNode(xmlSolutions.DocumentElement, true));
                        _xmlWebServer.DocumentElement.AppendChild(lookup);
                    }

                    // Unlike the other replies, pool states are never cached: they are requested
                    // on every launch so the icons show the current state.
                    _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info,_txtHelper.getText("msgLoadStateWSSPool"));

                    // Récupération des informations des webservices sur le serveur web
                    resp = _webCtrl.AdxAdminRequest(_xmlWebServer, server, _webCtrl.getXmlRequest(_xmlWebServer, "poolgetstate"), out xmlX3WorldState);
                }

                // Si on a tout récupéré sans erreur on charge la liste des web services
                if (resp == "OK")
                {

                    // Recuperation de la liste des produit connu au niveau client
                    CAdxSolutionList lcolSol = ModuleCtrl.getSolutionListDelegate();

                    // On recupere tous les noeuds de solutions
                    XmlNodeList nodeList = xmlX3WorldRepository.SelectNodes("/x3webadmin/reply/data/solutions/solution");

                    // Each solution in the repository becomes a top-level tree node, with its
                    // folders, connections and pools below it.
                    if (nodeList.Count > 0)
                    {
                        // Variables de travail pour l'affichage de l'arbre des solutions
                        foreach (XmlNode solutionNode in nodeList)
                        {
                            // The solution id is read as the id attribute of the solution element.
                            string lstrSolId = solutionNode.Attributes["id"].InnerText;
                            string lstrSolServer = null, lstrSolPort = null;

                            // Recupération du serveur de base et du port de base
                            try
                            {
                                // Host and port of the connexion flagged applisrv='yes'. If that
                                // connexion or its children are missing, the exception is
                                // swallowed and both stay null, so the solution is then treated as
                                // unknown.
                                lstrSolServer = Serveur.getFullHostName(solutionNode.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText, _cfgConfig);
                                lstrSolPort = solutionNode.SelectSingleNode("./connexions/connexion[@applisrv='yes']/port").Attributes["id"].InnerText;
                            }
                            catch (Exception) { }

                            // Defaults for a solution not known locally: empty label and image 0,
                            // both replaced in the known branch.
                            string solutionAlias = "", folderLabel = "";
                            int imgIndex = 0;

                            TreeNode solutionTreeNode = null;

                            _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgRecupPub"));

                            //Si la solution est connue dans la config local des dossiers on recupere le label et l'icone
                            if (lcolSol.Contains(lstrSolId) && ((IAdxSolution)lcolSol[lstrSolId]).Server == lstrSolServer)
                                solutionAlias = ((IAdxSolution)lcolSol[lstrSolId]).Server;
                            // Si la solution est connue dans la config local des dossiers en mode autre serveur on recupere le label et l'icone
                            if (solutionAlias == lstrSolServer)
                            {
                                // Known solution: the local list holds its id with a Server equal
                                // to the resolved host. Its label and product icon are used; the
                                // icon is added to the image list at index 20 or higher, and the
                                // solution is recorded in the web server document.
                                IAdxSolution sol = (IAdxSolution)lcolSol[solutionNode.Attributes["id"].InnerText];
                                folderLabel = sol.Label;
                                imgIndex = imageList1.Images.Add(ModuleCtrl.getProductIcon(sol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
                                solutionTreeNode = new TreeNode(folderLabel + " [ID:" + lstrSolId + "]", imgIndex, imgIndex);

                                // Creation de l'entrée dans le document de travail du webserveur
                                _webCtrl.createNewNodeSolution(_xmlWebServer, sol);
                            }
                            // Cas ou la solution n'est pas reconnue sur cette machine
                            else
                            {
                                // Unknown solution: shown by id only, with image 12 and gray text.
                                // Child nodes copy this color, and image 12 is the marker that
                                // later stops add, delete and pool commands under it.
                                solutionTreeNode = new TreeNode("[ID:" + lstrSolId + "]", 12, 12);
                                solutionTreeNode.ForeColor = SystemColors.GrayText;
                            }

                            _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgRecupPub"));

                            // Mise en forme du noeud de dossier
                            solutionTreeNode.Tag = solutionNode;

                            // On récupère les dossiers de la solution
                            XmlNodeList folderNodeList = solutionNode.SelectNodes("./dossiers/dossier");

                            // Si on a des dossiers on les charges
                            if (folderNodeList.Count > 0)
                            {
                                // Node Buffering
                                ArrayList folderTreeNodeArrayList = new ArrayList();

                                // On parcourt les noeuds dossiers
                                foreach (XmlNode folderNode in folderNodeList)
                                {
                                    // The folder alias is the id attribute of the dossier element;
                                    // it is compared with each pool's folder value below.
                                    string lstrFolderAlias = folderNode.Attributes["id"].InnerText;
                                    TreeNode folderTreeNode = null;

                                    // Recupération des informations
                                    folderNode.InnerXml = folderNode.InnerXml;

                                    // Création du noeud
                                    if (folderNode.Attributes["archiveof"] != null)
                                    {
                                        // Ajout de l'alias de dossier
                                        folderTreeNode = new TreeNode(lstrFolderAlias + " (" + folderNode.Attributes["archiveof"].InnerText + ")", 14, 14);
                                        }
                                    else
                                    {
                                        // Sinon on met juste l'alias de dossier
                                        folderTreeNode = new TreeNode(lstrFolderAlias, 13, 13);
                                    }
                                    // The tree node keeps a reference to its dossier element;
                                    // ButtonAdd_Click and ButtonPublish_Click read its id
                                    // attribute.
                                    folderTreeNode.Tag = folderNode;
                                    folderTreeNode.ForeColor = solutionTreeNode.ForeColor;

                                    // On récupère les noeuds de connexions serveurs
                                    XmlNodeList connexionNodeList = solutionNode.SelectNodes("./connexions/connexion");

                                    // Node Buffering
                                    ArrayList serverTreeNodeArrayList = new ArrayList();

                                    // On construit la liste des serveurs à associé au dossier
                                    foreach (XmlNode connexionNode in connexionNodeList)
                                    {
                                        // Every connexion of the solution is repeated under every
                                        // folder, so one server can appear in several folders,
                                        // each with its own pools.
                                        string lstrServAlias = connexionNode.Attributes["id"].InnerText;
                                        string lstrServHost = Serveur.getFullHostName(connexionNode.SelectSingleNode("./host").Attributes["id"].InnerText, _cfgConfig);
                                        string lstrServPort = connexionNode.SelectSingleNode("./port").Attributes["id"].InnerText;

                                        // On construit le noeud serveur
                                        TreeNode serverTreeNode = new TreeNode(lstrServAlias + " - " + lstrServHost + " (" + lstrServPort + ")");
                                        serverTreeNode.ForeColor = solutionTreeNode.ForeColor;
                                        serverTreeNode.Tag = connexionNode;

                                        // Si serveur de base
                                        if (connexionNode.Attributes["applisrv"] != null)
                                        {
                                                // Icon choice: a connexion with an applisrv
                                                // attribute gets 15, one whose port equals the
                                                // application server port gets 16, and any other
                                                // gets 17. For example, with port 1234 on the
                                                // application server, another connexion on port 1234
                                                // shows 16 and one on 1235 shows 17.
                                                serverTreeNode.ImageIndex = 15;
                                                serverTreeNode.SelectedImageIndex = 15;
                                            }
                                        else if (lstrServPort == lstrSolPort)
                                        {
                                                serverTreeNode.ImageIndex = 16;
                                                serverTreeNode.SelectedImageIndex = 16;
                                        }
                                        else
                                        {
                                                serverTreeNode.ImageIndex = 17;
                                                serverTreeNode.SelectedImageIndex = 17;
                                            }

                                        // On récupère les services web pour la solution / dossier / serveur
                                        string strXmlQuery = "/x3webadmin/reply/data/admreply/entries";
                                        // Restricts the pool definitions to those whose solution,
                                        // port and server children match this connexion. With
                                        // mapped names S, P and H this gives
                                        // entries[S='SOL1'][P='1234'][H='H1'].
                                        strXmlQuery += "[" + _wssIdSolutionParam + "='" + lstrSolId + "']";
                                        strXmlQuery += "[" + _wssIdPortParam + "='" + lstrServPort + "']";
                                        strXmlQuery += "[" + _wssIdServerParam + "='" + lstrServHost + "']";
                                        XmlNodeList webPoolNodeList = xmlSolutions.SelectNodes(strXmlQuery);

                                        // Connections without pools still get a node, so a pool
                                        // can be added under them.
                                        if (webPoolNodeList.Count > 0)
                                        {
                                            ArrayList poolTreeNodeArrayList = new ArrayList();

                                            foreach (XmlNode webPoolNode in webPoolNodeList)
                                            {
                                                // On compare le dossier au dossier du noeud
                                                string lstrPoolFolder = webPoolNode.SelectSingleNode("./" + _wssIdFolderParam).InnerText;

                                                // A pool belongs to this folder when its folder
                                                // value equals the alias or ends with "@" plus the
                                                // alias. For example "H1@F1" matches folder F1 and
                                                // is rewritten to "F1", so the tree shows plain
                                                // folders; ButtonPublish_Click adds the prefix back
                                                // for connections other than the application server.
                                                if (lstrFolderAlias == lstrPoolFolder || lstrPoolFolder.EndsWith("@" + lstrFolderAlias))
                                                {
                                                    if (lstrPoolFolder.IndexOf("@" + lstrFolderAlias) != -1)
                                                    {
                                                        webPoolNode.SelectSingleNode("./" + _wssIdFolderParam).InnerText = lstrFolderAlias;
                                                    }

                                                    // The entry id is the key for the state lookup, the
                                                    // publish comparison and the pool commands.
                                                    string lstrPoolId = webPoolNode.Attributes["id"].InnerText;
                                                    string lstrPoolAlias = webPoolNode.SelectSingleNode("./" + _wssIdAliasParam).InnerText;
                                                    string lstrPoolLib = webPoolNode.SelectSingleNode("./" + _wssIdLibParam).InnerText;
                                                    string lstrPoolMaxProc = webPoolNode.SelectSingleNode("./" + _wssIdMaxSizeParam).InnerText;
                                                    string lstrPoolValue = "";

                                                    // The label is "lib - [ID:alias]", or just
                                                    // "[ID:alias]" when the lib value is empty.
                                                    if (lstrPoolLib != "")
                                                    {
                                                        lstrPoolValue = lstrPoolLib + " - [ID:" + lstrPoolAlias + "]";
                                                    }
                                                     else
                                                    {
                                                        lstrPoolValue = "[ID:" + lstrPoolAlias + "]";
                                                    }

                                                    // On place les attributs techniques sous forme de noeuds
                                                    TreeNode webTechNode = new TreeNode("..." + " " + "(" + lstrPoolMaxProc + ")", 18, 18);
                                                    // The child node shows the max size value in
                                                    // parentheses, and its Tag points at that max size
                                                    // element.
                                                    webTechNode.ForeColor = solutionTreeNode.ForeColor;
                                                    webTechNode.Tag = webPoolNode.SelectSingleNode("./" + _wssIdMaxSizeParam);

                                                    // Recuperation de l'état d'installation
                                                    string lstrWebPoolState = xmlX3WorldState.SelectSingleNode("//x3webadmin/reply/data/admreply/entries[@id='" + lstrPoolId + "']").Attributes["state"].InnerText;

                                                    // Creation du noeud à afficher - selon l'etat
                                                    int lintImageIndex = 19;

                                                    // Suppresion en cours ou erreur ou arrété
                                                    if (lstrWebPoolState == "7" || lstrWebPoolState == "2" || lstrWebPoolState == "1" || lstrWebPoolState == "24" || lstrWebPoolState == "23")
                                                    {
                                                        lintImageIndex = 3;
                                                    }
                                                    // démarré ou service actif
                                                    else if (lstrWebPoolState == "11" || lstrWebPoolState == "3" || lstrWebPoolState == "4")
                                                    {
                                                        lintImageIndex = 2;
                                                    }
                                                    // Installation activation
                                                    else if (lstrWebPoolState == "22" || lstrWebPoolState == "6" || lstrWebPoolState == "21" || lstrWebPoolState == "5")
                                                    {
                                                        lintImageIndex = 6;
                                                    }
                                                    // Inconnu
                                                    else
                                                    {
                                                        lintImageIndex = 5;
                                                    }
                                                    // The state codes above give index 3, 2, 6 or
                                                    // otherwise 5; the initial 19 is always replaced.
                                                    // updateToolbarFromEntrieNode and
                                                    // ToolBar1ButtonClick read the pool state back from
                                                    // this image index.
                                                    TreeNode webPoolNod = new TreeNode(lstrPoolValue, lintImageIndex, lintImageIndex);
                                                    webPoolNod.ForeColor = solutionTreeNode.ForeColor;

                                                    // The pool XML is imported under the solution
                                                    // element of the repository copy, so the Tag and
                                                    // every grid edit refer to that copy and not to
                                                    // xmlSolutions. ButtonAdd_Click adds new entries in
                                                    // the same place.
                                                    XmlNode psvcsNode = solutionNode.OwnerDocument.ImportNode(webPoolNode, true);
                                                    solutionNode.AppendChild(psvcsNode);

                                                    webPoolNod.Tag = psvcsNode;
                                                    webPoolNod.Nodes.Add(webTechNode);

                                                    // Mise à jour de l'état d'affichage des noeuds
                                                    if (solutionTreeNode.ImageIndex != 12)
                                                    {
                                                        // Only branches of known solutions open
                                                        // automatically; unknown ones (image 12) stay
                                                        // collapsed.
                                                        webPoolNod.Expand();
                                                        serverTreeNode.Expand();
                                                        folderTreeNode.Expand();
                                                        solutionTreeNode.Expand();
                                                    }
                                                    // Nodes are collected in lists and added with
                                                    // AddRange, which adds them all in one call instead
                                                    // of one node at a time.
                                                    poolTreeNodeArrayList.Add(webPoolNod);
                                                }
                                            }
                                            // Only pools that passed the folder match are placed
                                            // under this connection.
                                            serverTreeNode.Nodes.AddRange((TreeNode[])poolTreeNodeArrayList.ToArray(typeof(TreeNode)));
                                        }
                                        // The connection node is kept even when no pool matched.
                                        serverTreeNodeArrayList.Add(serverTreeNode);
                                    }
                                    // Connections go under the folder, and the folder is queued
                                    // for its solution.
                                    folderTreeNode.Nodes.AddRange((TreeNode[])serverTreeNodeArrayList.ToArray(typeof(TreeNode)));
                                    folderTreeNodeArrayList.Add(folderTreeNode);

                                }
                                // Folders are added to the solution only when it has dossier
                                // elements; otherwise the solution node has no children.
                                solutionTreeNode.Nodes.AddRange((TreeNode[])folderTreeNodeArrayList.ToArray(typeof(TreeNode)));
                            }
                            // Each solution is added on its own, inside an update block.
                            treeView1.BeginUpdate();
                            treeView1.Nodes.Add(solutionTreeNode);
                            treeView1.EndUpdate();
                        }
                    }
                }
                else
                {
                    // Any failed stage ends here with the last server answer and no tree; the
                    // alert is closed before the message box opens.
                    _webScopePane.Console.FastDialog.closeAlert();
                    // Affichage de l'erreur
                    MessageBox.Show(_txtHelper.getText("msgErrPoolFillWSSPool") + "\r\n" + resp, _txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                // Closes the progress alert and the admin connection on both success and failure
                // of the query chain.
                _webScopePane.Console.FastDialog.closeAlert();
                server.close();
            }
        }

        /// <summary>
        /// Checks and sends all pool changes. A first pass sorts entries into an update list, when
        /// they are new or have a changed parameter, or a delete list, when marked with image 1,
        /// and checks required values. A second pass builds a poolsetdef request from the updated
        /// entries, with a nested pooldeldef request for deletions. Some server versions also get a
        /// client login check. The configurator then sends the request and the screen is refreshed.
        /// </summary>
        protected virtual void ButtonPublish_Click(object sender, System.EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // Validation de la saisie
            bool gvalidation = true;

            // Pour chaque instruction il faut attendre une validation d'ecriture des clients termine
            ArrayList lstrreqDelPool = new ArrayList();
            // lstrreqUpdPool and lstrreqDelPool hold the XML entries; lstrreqClientPool receives
            // the client objects created by getCliForEntrie.
            ArrayList lstrreqUpdPool = new ArrayList();
            ArrayList lstrreqClientPool = new ArrayList();
            TreeNode focusNode = null;

            // Snapshot of the cached pool definitions as the server last returned them, used as
            // the reference for finding changed entries.
            XmlDocument poolBackup = new XmlDocument();
            poolBackup.AppendChild(poolBackup.ImportNode(_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef/x3webadmin"), true));

            // Parcours de l'ensemble des noeuds pour selectionner ceux à enregister
            foreach (TreeNode solutionNode in treeView1.Nodes)
            {
                // The loops walk the tree levels: solution, folder, connection, then pool entry.
                foreach (TreeNode folderNode in solutionNode.Nodes)
                {
                    string ldbServer = "";
                    // The folder id is taken from the dossier element held in the folder node's
                    // Tag.
                    XmlNode lfolderNode = (XmlNode)folderNode.Tag;
                    string lstrFolder = lfolderNode.Attributes["id"].InnerText;

                    // On recupere le serveur de base
                    foreach (TreeNode poolNode in folderNode.Nodes)
                    {
                        // The application server host is the host of the connexion with an
                        // applisrv attribute. If the folder has none, ldbServer stays empty.
                        XmlNode lpoolNode = (XmlNode)poolNode.Tag;
                        if (lpoolNode.Attributes["applisrv"] != null) ldbServer = lpoolNode.SelectSingleNode("./host").Attributes["id"].InnerText;
                    }

                    foreach (TreeNode poolNode in folderNode.Nodes)
                    {
                        XmlNode lpoolNode = (XmlNode)poolNode.Tag;
                        // Entries on the application server connection keep a plain folder name;
                        // entries on other connections get a prefixed one below.
                        bool gdbServer = (lpoolNode.Attributes["applisrv"] != null) ? true : false;
                        string lstrServHost = lpoolNode.SelectSingleNode("./host").Attributes["id"].InnerText;
                        string lstrServPort = lpoolNode.SelectSingleNode("./port").Attributes["id"].InnerText;

                        foreach (TreeNode entryNode in poolNode.Nodes)
                        {
                            // Each entry node's Tag is its entries element, either imported by
                            // launch or created by ButtonAdd_Click.
                            XmlNode lentryNode = (XmlNode)entryNode.Tag;

                            // On exclu les noeuds techniques du controle
                            if (entryNode.ImageIndex != 1)
                            {
                                // Si on a pas de modif on continue à scruter les noeux
                                bool lappliquestate = false;

                                // On compare d'abord la métadonnée d'exploitation du webserver et celle de présentation sur la station
                                string strLookXmlAccept = lentryNode.Attributes["id"].InnerText;
                                // An entry from ButtonAdd_Click has a random id that the snapshot
                                // does not contain, so lookXmlAccept is null and the entry counts
                                // as changed.
                                XmlNode lookXmlAccept = poolBackup.SelectSingleNode("//entries[@id='" + strLookXmlAccept + "']");

                                // Cas ou il n'y a pas d'entrées correspondante dans le webserveur
                                if (lookXmlAccept == null)
                                {
                                    lappliquestate = true;
                                }

                                // On compare alors tous les entrées dans le webserveur
                                XmlNodeList poolParamsList = _xmlPoolRepository.SelectNodes("/x3webadmin/reply/data/params/param");
                                // Every parameter defined in the repository is checked against the
                                // entry.
                                foreach (XmlNode poolParamNode in poolParamsList)
                                {
                                    string _strWssParam = poolParamNode.Attributes["id"].InnerText;

                                    // Si le paramètre n'est pas optionnel on controle la saisie sinon on ne fait rien et on sort du controle du paramètre
                                    bool _gWssParamOptiona = true;
                                    // A parameter with no optional child is treated as optional.
                                    // One with optional set to false and an empty value makes the
                                    // whole publish fail, and break ends only the parameter loop
                                    // of this entry.
                                    if (poolParamNode.SelectSingleNode("./optional") != null)
                                    {
                                        _gWssParamOptiona = System.Convert.ToBoolean(poolParamNode.SelectSingleNode("./optional").InnerText);

                                        if (_gWssParamOptiona == false && lentryNode.SelectSingleNode("./" + _strWssParam).InnerText == "")
                                        {
                                            gvalidation = false;
                                            // If several entries fail, the last one found is the
                                            // one focused later.
                                            focusNode = entryNode;
                                            break;
                                        }
                                    }

                                    // Si on compare deux noeuds ou celui du webserveur existe
                                    if (lookXmlAccept != null)
                                    {
                                        // When the server copy lacks the parameter, a non-empty
                                        // local value counts as a change; otherwise any difference
                                        // in text counts.
                                        if (lookXmlAccept.SelectSingleNode("./" + _strWssParam) == null)
                                        {
                                            if (lentryNode.SelectSingleNode("./" + _strWssParam) != null)
                                            {
                                                if (lentryNode.SelectSingleNode("./" + _strWssParam).InnerText != "")
                                                {
                                                    lappliquestate = true;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (lookXmlAccept.SelectSingleNode("./" + _strWssParam).InnerText != lentryNode.SelectSingleNode("./" + _strWssParam).InnerText)
                                            {
                                                lappliquestate = true;
                                            }
                                        }
                                    }
                                }

                                // Si la connexion n'est pas celle du serveur d'application on préfixe le dossier par le serveur de base
                                if (!gdbServer)
                                {
                                    // Rewrites the folder in the entry itself as application
                                    // server plus "@" plus folder, e.g. H1 and F1 give "H1@F1".
                                    // launch strips this prefix again when it reloads.
                                    lentryNode.SelectSingleNode("./" + _wssIdFolderParam).InnerText = ldbServer + "@" + lstrFolder;
                                }

                                // Entries that are neither new nor changed are not sent.
                                if (lappliquestate)
                                {
                                    lstrreqUpdPool.Add(lentryNode);
                                }
                            }
                            else
                            {
                                // Every entry marked with the delete icon goes to the delete list,
                                // whatever its origin.
                                lstrreqDelPool.Add(lentryNode);
                            }
                        }
                    }
                }
            }

            // Si la saisie est correcte on applique la demande de mise à jour au serveur web
            if (gvalidation)
            {
                // Preparation de la requete de création/modification/suppression
                XmlDocument detailRequest = new XmlDocument();
                // Skeleton of the update request; matching entries are appended under its data
                // element.
                detailRequest.LoadXml("<x3webadmin><request id=\"poolsetdef\"><data/></request></x3webadmin>");

                // Parcourt des noeud de travail
                foreach (TreeNode solutionNode in treeView1.Nodes)
                {
                    foreach (TreeNode folderNode in solutionNode.Nodes)
                    {
                        // The second pass finds the application server host again in the same way
                        // as the first pass.
                        string ldbServer = "";
                        XmlNode lfolderNode = (XmlNode)folderNode.Tag;
                        string lstrFolder = lfolderNode.Attributes["id"].InnerText;

                        // On recupere le serveur de base
                        foreach (TreeNode poolNode in folderNode.Nodes)
                        {
                            XmlNode lpoolNode = (XmlNode)poolNode.Tag;
                            if (lpoolNode.Attributes["applisrv"] != null) ldbServer = lpoolNode.SelectSingleNode("./host").Attributes["id"].InnerText;
                        }

                        // Ensuite on recupere le reste
                        foreach (TreeNode poolNode in folderNode.Nodes)
                        {
                            XmlNode lpoolNode = (XmlNode)poolNode.Tag;
                            bool gdbServer = (lpoolNode.Attributes["applisrv"] != null) ? true : false;
                            string lstrServHost = lpoolNode.SelectSingleNode("./host").Attributes["id"].InnerText;
                            string lstrServPort = lpoolNode.SelectSingleNode("./port").Attributes["id"].InnerText;

                            foreach (TreeNode entryNode in poolNode.Nodes)
                            {
                                XmlNode lentryNode = (XmlNode)entryNode.Tag;

                                // On exclu les noeuds techniques du controle
                                if (entryNode.ImageIndex != 1)
                                {
                                    // Si la connexion n'est pas celle du serveur d'application on préfixe le dossier par le serveur de base
                                    XmlNode lfichierNode = detailRequest.ImportNode(lentryNode, true);
                                    // The prefix is set again on the imported copy, which is the
                                    // node that goes into the request.
                                    if (!gdbServer)
                                    {
                                        lfichierNode.SelectSingleNode("./" + _wssIdFolderParam).InnerText = ldbServer + "@" + lstrFolder;
                                    }

                                    // On vérifie l'état de l'entrée (s'il s'agit d'une création ou d'une mettre à jour)
                                    string lstrIdEntry = lentryNode.Attributes["id"].InnerText;
                                    // Only entries found in the update list are appended, matched
                                    // by id; the others are dropped from the request.
                                    foreach (XmlNode updpool in lstrreqUpdPool)
                                    {
                                        if (updpool.Attributes["id"].InnerText == lstrIdEntry)
                                        {
                                            // On ajoute le noeud à la requete globale
                                            detailRequest.SelectSingleNode("/x3webadmin/request/data").AppendChild(lfichierNode);
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // Si il y a des entrees à supprimer
                if (lstrreqDelPool.Count > 0)
                {
                    // Deletions are listed by id only, as entries elements inside a pooldeldef
                    // request.
                    StringBuilder buf = new StringBuilder("<x3webadmin><request id=\"pooldeldef\"><data>");
                    foreach (XmlNode entum in lstrreqDelPool)
                    {
                        buf.Append("<entries id=\"").Append(entum.Attributes["id"].InnerText).Append("\"/>");
                    }
                    buf.Append("</data></request></x3webadmin>");
                    XmlDocument lookup = new XmlDocument();
                    lookup.LoadXml(buf.ToString());

                    // On ajoute le noeud technique
                    XmlNode xmlfichierTechNode = detailRequest.ImportNode(lookup.DocumentElement, true);
                    // The pooldeldef request is appended under the same root as poolsetdef, so a
                    // single document carries both.
                    detailRequest.DocumentElement.AppendChild(xmlfichierTechNode);
                }

                // Version des outils du serveur web
                string x3version = _xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.version").InnerText;

                // Pour les versions autres que 14, 15 et V5 on vérifie la connexion client
                if (!x3version.StartsWith("V14") && !x3version.StartsWith("14")
                    && !x3version.StartsWith("V15") && !x3version.StartsWith("15")
                    && !x3version.StartsWith("V5")
                    )
                {
                    // On verifie si on peut se connecter en tant que client sur les services (si pas disponible arret de la publication)
                    gvalidation = getCliForEntrie(lstrreqUpdPool, lstrreqClientPool);
                    // The client check runs on the deletions only when every updated entry passed.
                    if (gvalidation)
                    {
                        gvalidation = getCliForEntrie(lstrreqDelPool, lstrreqClientPool);
                    }
                }

                // Si c'est OK on envoi la requete
                if (gvalidation)
                {
                    // Lancement de la demande de mise à jour sur module de formatage
                    WebConfigurator dwConfigurator = new WebConfigurator(_xmlWebServer, "poolsetdef", detailRequest, lstrreqUpdPool, lstrreqDelPool, _webCtrl, _cfgConfig);
                    // The configurator is given the request and both lists; it runs inside a modal
                    // progress dialog, so the code below waits until the dialog closes.
                    AdxFrmProgress frmProgress = new AdxFrmProgress(dwConfigurator, _cfgConfig);
                    frmProgress.StrTitre = _txtHelper.getText("msgSetPoolWSSPool");
                    frmProgress.ShowDialog();

                    // On efface l'état des pools si ils existent
                    if (_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef") != null)
                    {
                        // Dropping the cached poolgetdef makes the refresh fetch the pool
                        // definitions the server now has.
                        _xmlWebServer.DocumentElement.RemoveChild(_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef"));
                    }

                    // Clears the modification flag set by ObdelixComposant_ValueChanged before the
                    // screen refreshes.
                    _bHasModif = false;
                    // On appelle le rafraichissement de l'ecran
                    this.refresh_ButtonClick(null, null);
                }
            }
            else
            {
                // The invalid entry sits four levels deep (entry, connection, folder, solution),
                // so each level is opened before it is selected and its parameters shown.
                focusNode.Expand();
                focusNode.Parent.Expand();
                focusNode.Parent.Parent.Expand();
                focusNode.Parent.Parent.Parent.Expand();
                treeView1.SelectedNode = focusNode;
                selectNode((XmlNode)focusNode.Tag);
                MessageBox.Show(_txtHelper.getText("msgErrParamsWSSPool"), _txtHelper.getText("msgSetPoolWSSPool"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return;
            }
        }

        /// <summary>
        /// Checks, entry by entry, that a client can log in with each entry's folder, user,
        /// password and language. Entries whose solution is not in the local list, or whose server
        /// does not resolve to the same full host name, are skipped. Returns true for an empty
        /// list, and false at the first failed login or server load.
        /// </summary>
        protected virtual bool getCliForEntrie(ArrayList plstNodes, ArrayList plstCli)
        {
            bool lboolReturn = true;
            string lstrSolFolder, lstrSolUser, lstrSolLang, lstrSolSvr, lstrSolPasswd, lstrSolAli, lstrSvrInt, lstrPort;

            foreach (XmlNode entum in plstNodes)
            {
                // These values come from the entry's parameter elements; the names are the ones
                // mapped by chargeDicoDefs.
                lstrSvrInt = entum.SelectSingleNode("./" + _wssIdSolutionParam).InnerText;
                lstrSolFolder = entum.SelectSingleNode("./" + _wssIdFolderParam).InnerText;
                lstrSolSvr = entum.SelectSingleNode("./" + _wssIdServerParam).InnerText;
                lstrSolAli = entum.SelectSingleNode("./" + _wssIdAliasParam).InnerText;

                // On recupere le nom de serveur associé au dossier
                string strServer;
                string[] arrFolder;

                // Cas du dossier <> applisrv
                if (lstrSolFolder.Contains("@"))
                {
                    // A prefixed folder gives both server and folder: "H1@F1" gives server H1 and
                    // folder F1. A plain folder uses the entry's own server value.
                    arrFolder = lstrSolFolder.Split('@');
                    strServer = arrFolder[0];
                    lstrSolFolder = arrFolder[1];
                }
                else
                {
                    strServer = lstrSolSvr;
                }

                // Recupération de la solution X3 concernée
                CAdxSolutionList lstSol = ModuleCtrl.getSolutionListDelegate();

                // Si on reconnait la solution voulue
                if (lstSol.Contains(lstrSvrInt) && Serveur.getFullHostName(((IAdxSolution)lstSol[lstrSvrInt]).Server, _cfgConfig) == Serveur.getFullHostName(strServer, _cfgConfig))
                {
                    //Recuperation de l'utilisateur dans le dictionnaire
                    lstrSolLang = entum.SelectSingleNode("./" + _wssIdLangParam).InnerText;
                    // The password parameter is optional in the entry; when it is missing an empty
                    // password is used.
                    if (entum.SelectSingleNode("./" + _wssIdPasswdParam) != null)
                    {
                        lstrSolPasswd = entum.SelectSingleNode("./" + _wssIdPasswdParam).InnerText;
                    }
                    else
                    {
                        lstrSolPasswd = "";
                    }
                    lstrSolUser = entum.SelectSingleNode("./" + _wssIdUserParam).InnerText;
                    lstrPort = entum.SelectSingleNode("./" + _wssIdPortParam).InnerText;

                    // On modifie le serveur pour celui paramétré pour le service web
                    Serveur psrv = ServeurProvider.getServeur(strServer, _cfgConfig);

                    // On passe par la fonction commune d'acces aux données webserveur
                    if (_webCtrl.chargeServeur(psrv, _cfgConfig) == true)
                    {
                        // Names the pool alias being checked in the alert.
                        _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCheckUser") + " - " + lstrSolAli);

                        // On force le port coté client
                        psrv.setPort(lstrPort);

                        // The client uses the entry's port, set on the server just above, instead
                        // of the one loaded by chargeServeur.
                        AdxClient lclient = new AdxClient(lstrSolFolder, lstrSolUser, lstrSolPasswd, lstrSolLang, psrv, _cfgConfig);
                        string resp = lclient.connect();
                        // The connection is only a login check and is closed at once; the client
                        // object is still added to plstCli after a successful check.
                        lclient.close();

                        _webScopePane.Console.FastDialog.closeAlert();

                        if (resp != AdxServeur.CST_RESPONSE_OK)
                        {
                            MessageBox.Show(
                                _txtHelper.getText("errCheckUser")
                                + "\r\n" + lstrSvrInt
                                    + " - " +  lstrSolFolder + "@" + psrv.getHostName() + "/" + psrv.getUser()
                                    + " - " + lstrSolUser + " - " + lstrSolLang + " "
                                + "\r\n" + resp
                                , _txtHelper.getText("msgCheckUser")
                                , MessageBoxButtons.OK
                                , MessageBoxIcon.Hand);
                            // The message gives the solution, folder, host, user and language
                            // along with the server answer before the check stops.
                            lboolReturn = false;
                            break;
                        }

                        plstCli.Add(lclient);
                    }
                    else
                    {
                        // A server that cannot be loaded also stops the check, with no message
                        // here.
                        lboolReturn = false;
                        break;
                    }

                }
            }
            return lboolReturn;
        }

        /// <summary>
        /// Marks the selected pool for deletion by giving it image 1; nothing is sent until
        /// publish. Only entries nodes whose solution, three levels up, is not the unknown-solution
        /// image 12 are affected.
        /// </summary>
        protected virtual void ButtonDel_Click(object sender, System.EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            if (treeView1.SelectedNode != null)
            {
                // On recupere le noeud actif
                TreeNode activenode = treeView1.SelectedNode;
                XmlNode nodeXmlTag = (XmlNode)activenode.Tag;

                // On recupere le noeud actif dans son objet serialisable
                if (nodeXmlTag.Name == "entries" && activenode.Parent.Parent.Parent.ImageIndex != 12)
                {
                    // Suppression de la pool de service
                    treeView1.BeginUpdate();
                    // Image 1 is both the mark the publish pass checks and the delete icon the
                    // user sees; updateToolbarFromEntrieNode leaves the buttons as they are for
                    // this index.
                    activenode.ImageIndex = 1;
                    activenode.SelectedImageIndex = 1;
                    treeView1.EndUpdate();

                }

            }

        }


        /// <summary>
        /// Adds a new pool under the selected connection of a known solution. It builds an entries
        /// element with one child per repository parameter, puts it in the tree, and opens it in
        /// the grid. Nothing reaches the server until publish.
        /// </summary>
        protected virtual void ButtonAdd_Click(object sender, System.EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // On defini le noeud pour ajouter un enregistrement
            if (treeView1.SelectedNode != null)
            {
                // On recupere le noeud actif
                TreeNode activenode = treeView1.SelectedNode;
                XmlNode nodeXmlTag = (XmlNode)activenode.Tag;

                // On ajoute un enregistrement dans le noeud correspondant selon son niveau
                if (nodeXmlTag.Name == "connexion" && activenode.Parent.Parent.ImageIndex != 12)
                {
                    // The random id will not match any entry in the cached definitions, which is
                    // what makes publish treat the pool as new.
                    string lstrId = System.Convert.ToString(Config.RANDOM_GENERATOR.Next());
                    XmlDocument detailAdd = new XmlDocument();
                    detailAdd.LoadXml("<entries format=\"console\" id=\"" + lstrId + "\"/>");

                    XmlNodeList poolParamsList = _xmlPoolRepository.SelectNodes("/x3webadmin/reply/data/params/param");
                    // Every repository parameter gets an element, even if it stays empty, so later
                    // lookups on the entry find the node.
                    foreach (XmlNode poolParamNode in poolParamsList)
                    {
                        string _strWssParam = poolParamNode.Attributes["id"].InnerText;

                        // On creer le noeud technique qui sera applique en modification
                        XmlNode lookup = detailAdd.CreateElement(_strWssParam);
                        detailAdd.DocumentElement.AppendChild(lookup);

                        // Server and port come from the host and port id attributes of the
                        // selected connexion.
                        if (_strWssParam == _wssIdServerParam)
                        {
                            lookup.InnerText = nodeXmlTag.SelectSingleNode("./host").Attributes["id"].InnerText;
                        }
                        else if (_strWssParam == _wssIdPortParam)
                        {
                            lookup.InnerText = nodeXmlTag.SelectSingleNode("./port").Attributes["id"].InnerText;
                        }
                        else if (_strWssParam == _wssIdFolderParam)
                        {
                            // Parent of a connection node is its folder node, whose dossier id
                            // gives the folder value.
                            lookup.InnerText = ((XmlNode)activenode.Parent.Tag).Attributes["id"].InnerText;
                        }
                        else if (_strWssParam == _wssIdSolutionParam)
                        {
                            // Parent of the folder is the solution node, whose id attribute fills
                            // the solution parameter.
                            lookup.InnerText = ((XmlNode)activenode.Parent.Parent.Tag).Attributes["id"].InnerText;
                        }
                        else if (_strWssParam == _wssIdAliasParam)
                        {
                            // Pas de valeur par defaut pour l'alias
                        }
                        else if (_strWssParam == _wssIdLibParam)
                        {
                            // On valorise le libelle par defaut
                            lookup.InnerText = ((XmlNode)activenode.Parent.Parent.Tag).Attributes["id"].InnerText
                                + " - "
                                + ((XmlNode)activenode.Parent.Tag).Attributes["id"].InnerText
                                + " - "
                                + nodeXmlTag.SelectSingleNode("./host").Attributes["id"].InnerText
                                + " - "
                                + nodeXmlTag.SelectSingleNode("./port").Attributes["id"].InnerText
                                ;
                        }
                        else if (_strWssParam == _wssIdMaxSizeParam)
                        {
                            // Max size and initial size start at "0".
                            lookup.InnerText = "0";
                        }
                        else if (_strWssParam == _wssIdInitSizeParam)
                        {
                            lookup.InnerText = "0";
                        }
                        else if (_strWssParam == _wssIdLangParam)
                        {
                            // Pas de valeur par defaut pour la langue
                        }
                        else
                        {
                            // Sinon on valorise avec la valeur par defaut
                            if (poolParamNode.SelectSingleNode("./valueinit") != null)
                            {
                                // Any other parameter takes the repository's valueinit when there
                                // is one, and stays empty otherwise.
                                lookup.InnerText = poolParamNode.SelectSingleNode("./valueinit").InnerText;
                            }
                        }
                    }

                    // Creation du noeud à afficher - selon l'etat
                    TreeNode webTechNode = new TreeNode("..." + " " + "(" + "0" + ")", 18, 18);
                    // Technical child showing max size 0, with its Tag pointing at that element,
                    // as launch does for existing pools.
                    webTechNode.Tag = detailAdd.DocumentElement.SelectSingleNode("./" + _wssIdMaxSizeParam);

                    // The alias is still empty, so the label reads like "SOL1 - F1 - H1 - 1234 -
                    // [ID:]".
                    string lstrServValue = detailAdd.DocumentElement.SelectSingleNode("./" + _wssIdLibParam).InnerText
                        + " - " + "[ID:"
                        + "" + "]";

                    // Image 0 (add icon) marks a pool not yet published; the toolbar ignores this
                    // index.
                    TreeNode servNode = new TreeNode(lstrServValue, 0, 0);

                    // The connexion's grandparent is the solution element, the same place launch
                    // puts imported pools.
                    XmlNode lookup2 = nodeXmlTag.OwnerDocument.ImportNode(detailAdd.DocumentElement, true);
                    nodeXmlTag.ParentNode.ParentNode.AppendChild(lookup2);
                    servNode.Tag = lookup2;

                    // on etend le noeud
                    servNode.Expand();
                    // The technical node goes under the new pool node, as launch does for existing
                    // pools.
                    servNode.Nodes.Add(webTechNode);

                    treeView1.BeginUpdate();
                    activenode.Nodes.Add(servNode);
                    activenode.Expand();
                    activenode.Parent.Expand();
                    activenode.Parent.Parent.Expand();
                    // Selecting the new node lets the user fill in the empty alias and language
                    // right away in the grid.
                    treeView1.SelectedNode = servNode;
                    treeView1.EndUpdate();
                    selectNode(lookup2);
                }
            }
        }

        /// <summary>
        /// Opens the help file resource at the page for this screen; nothing happens if the
        /// resource is null.
        /// </summary>
        public void HelpWeb(Object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // On recupère l'aide associée au module et on redirrige vers la sous rubrique
            HelpObject hh = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "OBDELIX_Help_Install.chm", _cfgConfig);
            if (hh != null)
            {
                // A new Button serves only as the parent control the help call needs.
                hh.ShowHelpTopic(new Button(), "CONSOLE/SRVWSS.htm");
            }
        }

        /// <summary>
        /// Enables the pool commands that fit the entry's state, read from its image index, then
        /// shows its parameters. Index 2 allows stop, restart and lock; 3 allows start only; 6
        /// allows start (which unlocks) and stop; 5 and 19 disable all four. Index 0 (new) and 1
        /// (deleted) leave the buttons as they were.
        /// </summary>
        protected void updateToolbarFromEntrieNode(TreeNode pEntrieNode)
        {
            XmlNode pEntrieXmlTag = (XmlNode)pEntrieNode.Tag;

            switch (pEntrieNode.ImageIndex)
            {
                // Etat démarré
                case 2:
                    tbStart.Enabled = false;
                    tbStop.Enabled = true;
                    tbRestart.Enabled = true;
                    tbLock.Enabled = true;
                    break;
                // Etat arrété
                case 3:
                    tbStart.Enabled = true;
                    tbStop.Enabled = false;
                    tbRestart.Enabled = false;
                    tbLock.Enabled = false;
                    break;
                // Etat bloqué
                case 6:
                    tbStart.Enabled = true;
                    tbStop.Enabled = true;
                    tbRestart.Enabled = false;
                    tbLock.Enabled = false;
                    break;
                // Etat inconnu
                case 5:
                    tbStart.Enabled = false;
                    tbStop.Enabled = false;
                    tbRestart.Enabled = false;
                    tbLock.Enabled = false;
                    break;
                // Index 19 gets the same handling as the warning index 5.
                case 19:
                    tbStart.Enabled = false;
                    tbStop.Enabled = false;
                    tbRestart.Enabled = false;
                    tbLock.Enabled = false;
                    break;
                // Any other index, such as 0 or 1, leaves the buttons unchanged.
                default:
                    break;
            }

            // The grid is shown whatever the state, so new and deleted entries can still be viewed
            // and edited.
            selectNode(pEntrieXmlTag);
        }

        /// <summary>
        /// Entries nodes of known solutions update the toolbar and grid; any other node disables
        /// the four pool commands. The grid stays on the last entry shown.
        /// </summary>
        protected void TreeNode_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

           TreeNode activenode = e.Node;
            XmlNode nodeXmlTag = (XmlNode)activenode.Tag;

            // Parent.Parent.Parent of an entries node is its solution node, whose image 12 marks a
            // solution not known locally.
            if (nodeXmlTag.Name == "entries" && activenode.Parent.Parent.Parent.ImageIndex != 12)
            {
                updateToolbarFromEntrieNode(activenode);
            }
            else
            {
                tbStart.Enabled = false;
                tbStop.Enabled = false;
                tbRestart.Enabled = false;
                tbLock.Enabled = false;
            }
        }

        /// <summary>
        /// Shows the pool parameter grid (panel3) for a pool entry: the repository parameters
        /// with the entry's values. obdelixComposant1.Tag holds the entry, so
        /// ObdelixComposant_ValueChanged writes the edits back into it.
        /// </summary>
        protected void selectNode(XmlNode pxmlEntry)
        {
            // Works on a clone so the value children added below never reach the shared
            // _xmlPoolRepository.
            XmlDocument lxmlParams = (XmlDocument)_xmlPoolRepository.Clone();
            foreach (XmlNode lxmlParam in lxmlParams.SelectNodes("/x3webadmin/reply/data/params/param"))
            {
                XmlNode lxmlValue = pxmlEntry.SelectSingleNode("./" + lxmlParam.Attributes["id"].InnerText);
                string lstrValue = (lxmlValue == null) ? "" : lxmlValue.InnerText;
                // For each parameter, sets value_current and value_init to the entry's value, or
                // empty if the entry lacks it, and sets changed and updated to False.
                foreach (string[] lstrChild in new string[][] { new string[] { "value_current", lstrValue }, new string[] { "value_init", lstrValue },
                                                                new string[] { "changed", bool.FalseString }, new string[] { "updated", bool.FalseString } })
                {
                    // An existing child is reused and otherwise created, so clones made from
                    // repositories with or without these children load the same way.
                    XmlNode lxmlChild = lxmlParam.SelectSingleNode("./" + lstrChild[0]) ?? lxmlParam.AppendChild(lxmlParams.CreateElement(lstrChild[0]));
                    lxmlChild.InnerText = lstrChild[1];
                }
            }
            obdelixComposant1.chargeComponentFromXml(lxmlParams, "/x3webadmin/reply/data");
            obdelixComposant1.Tag = pxmlEntry;

            // 183 is the panel height set in InitializeComponent.
            panel3.Height = 183;
            panel3.Visible = true;
            panel3.Enabled = true;
            splitter1.Enabled = true;
            splitter1.Visible = true;
        }

        /// <summary>
        /// Writes each edited property back into the XML node held in obdelixComposant1.Tag,
        /// creating the child element when it is absent.
        /// </summary>
        protected virtual void ObdelixComposant_ValueChanged(object sender, PropertyChangedEventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // Indiquer si on a modifé quelque chose dans la page
            _bHasModif = true;

            // The property name is the parameter's element name in the entry.
            string name = e.PropertyName;
            string _strVal = obdelixComposant1.getValue(name);

            XmlNode _xmlZone = (XmlNode)obdelixComposant1.Tag;
            string xmlZone = _xmlZone.OuterXml;
            // Parameters the entry lacks, such as those added to the repository after the entry
            // was made, are created on first edit.
            if (_xmlZone.SelectSingleNode("./" + name) != null)
            {
                _xmlZone.SelectSingleNode("./" + name).InnerText = _strVal;
            }
            else
            {
                XmlElement noeud = _xmlZone.OwnerDocument.CreateElement(name);
                noeud.InnerText = _strVal;
                _xmlZone.AppendChild(noeud);
            }
        }

        /// <summary>
        /// Finds which repository parameter plays each known role by reading its consolemapping
        /// child, and stores the id in the matching field. Server, port, folder and solution are
        /// also marked locked, since launch and ButtonAdd_Click set their values from the tree. A
        /// mapping that is missing leaves its field as it was.
        /// </summary>
        private void chargeDicoDefs(XmlDocument pxmlDicoDefs)
        {
            // Variables de charge dynamique de la liste des applications
            XmlNodeList nodeList1 = pxmlDicoDefs.SelectNodes("/x3webadmin/reply/data/params/param");

            // Parcourt de la table de materialisation des types attributs
            foreach (XmlNode tmpxmlNode in nodeList1)
            {
                XmlNode applyconsolemappingnode = tmpxmlNode.SelectSingleNode("./consolemapping");
                if (applyconsolemappingnode != null)
                {
                    // Params with an unrecognized mapping are skipped.
                    switch (applyconsolemappingnode.InnerText)
				    {
                        // Locking changes _xmlPoolRepository itself, so every clone made by
                        // selectNode carries the lock. The param must already have a locked child.
                        case "sol.srv.hostname":
                            _wssIdServerParam = tmpxmlNode.Attributes["id"].InnerText;
                            // On verroue la saisie sur cet attribut
                            tmpxmlNode.SelectSingleNode("./locked").InnerText = System.Boolean.TrueString;
						    break;
                        case "sol.srv.port":
                            _wssIdPortParam = tmpxmlNode.Attributes["id"].InnerText;
                            // On verroue la saisie sur cet attribut
                            tmpxmlNode.SelectSingleNode("./locked").InnerText = System.Boolean.TrueString;
						    break;
                        case "sol.folder":
                            _wssIdFolderParam = tmpxmlNode.Attributes["id"].InnerText;
                            // On verroue la saisie sur cet attribut
                            tmpxmlNode.SelectSingleNode("./locked").InnerText = System.Boolean.TrueString;
						    break;
                        case "solution.id":
                            _wssIdSolutionParam = tmpxmlNode.Attributes["id"].InnerText;
                            // On verroue la saisie sur cet attribut
                            tmpxmlNode.SelectSingleNode("./locked").InnerText = System.Boolean.TrueString;
						    break;
                        // Alias, lib, sizes, language, user and password stay editable; only their
                        // ids are recorded.
                        case "pool.alias":
                            _wssIdAliasParam = tmpxmlNode.Attributes["id"].InnerText;
						    break;
                        case "pool.lib":
                            _wssIdLibParam = tmpxmlNode.Attributes["id"].InnerText;
						    break;
                        case "pool.maxsize":
                            _wssIdMaxSizeParam = tmpxmlNode.Attributes["id"].InnerText;
						    break;
                        case "pool.initsize":
                            _wssIdInitSizeParam = tmpxmlNode.Attributes["id"].InnerText;
						    break;
                        case "sol.folder.lang":
                            _wssIdLangParam = tmpxmlNode.Attributes["id"].InnerText;
						    break;
                        case "pool.username":
                            _wssIdUserParam = tmpxmlNode.Attributes["id"].InnerText;
						    break;
                        case "pool.password":
                            _wssIdPasswdParam = tmpxmlNode.Attributes["id"].InnerText;
						    break;
				    }
                }
            }
        }


        #region Gestion des action lancable par la toolbar graphique
        /// <summary>
        /// Runs one pool command for the selected entries node and updates its icon only when the
        /// command succeeds. Button 0 unlocks an entry at image 6 and otherwise starts it; 1 stops,
        /// 2 restarts and 3 locks. The toolbar is then refreshed from the resulting icon.
        /// </summary>
        protected void ToolBar1ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
        
        {
            if (treeView1.SelectedNode != null)
            {
                TreeNode activenode = treeView1.SelectedNode;
                XmlNode nodeXmlTag = ((XmlNode)activenode.Tag);

                if (nodeXmlTag.Name == "entries")
                {
                    // On prepare l'idententifiant de l'enregistrement
                    string lstrServWebId = nodeXmlTag.Attributes["id"].InnerText;

                    // The button's position in toolBar1 gives the command, following the order set
                    // in InitializeComponent.
                    switch (toolBar1.Buttons.IndexOf(e.Button))
                    {
                        // Demarre
                        case 0:
                            // Si c'est un debloquage
                            if (activenode.ImageIndex == 6)
                            {
                                // A locked entry (image 6) is unlocked rather than started, and
                                // then counts as started.
                                if (unlockSvc(lstrServWebId))
                                {
                                    activenode.ImageIndex = 2;
                                    activenode.SelectedImageIndex = 2;
                                }
                            }
                            // Demarrage
                            else if (startSvc(lstrServWebId))
                            {
                                activenode.ImageIndex = 2;
                                activenode.SelectedImageIndex = 2;
                            }
                            break;
                        // Arrete
                        case 1:
                            if (stopSvc(lstrServWebId))
                            {
                                activenode.ImageIndex = 3;
                                activenode.SelectedImageIndex = 3;
                            }
                            break;
                        // Redemarre
                        case 2:
                            // Restart is a stop followed by a start; because of &&, a failed stop
                            // skips the start and keeps the old icon.
                            if (stopSvc(lstrServWebId) && startSvc(lstrServWebId))
                            {
                                activenode.ImageIndex = 2;
                                activenode.SelectedImageIndex = 2;
                            }
                            break;
                        // Bloque
                        case 3:
                            if (lockSvc(lstrServWebId))
                            {
                                activenode.ImageIndex = 6;
                                activenode.SelectedImageIndex = 6;
                            }
                            break;
                    }
                    // Called after every command, so the buttons match the new icon or the
                    // unchanged one after a failure.
                    updateToolbarFromEntrieNode(activenode);
                }
            }

        }

        /// <summary>
        /// lockSvc, startSvc, unlockSvc and stopSvc each send one command name through launchCmd
        /// and return its result.
        /// </summary>
        protected bool lockSvc(string pstrId)
        {
            return launchCmd("poollock", pstrId);
        }

        protected bool startSvc(string pstrId)
        {

            return launchCmd("poolstart", pstrId);
        }

        protected bool unlockSvc(string pstrId)
        {

            return launchCmd("poolunlock", pstrId);
        }

        protected bool stopSvc(string pstrId)
        {
            return launchCmd("poolstop", pstrId);
        }

        /// <summary>
        /// Sends one pool command for one entry id over a new admin connection. Returns false when
        /// the server cannot be loaded or connected, or when the reply is not "OK", and shows a
        /// message for the last two cases.
        /// </summary>
        public bool launchCmd(string pstrCommand, string pstrIdSvc)
        {
            bool blnReturnValue = true;
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // Uses the same web server as launch, read from module/component.web.servername.
            Serveur psrv = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);
            if (_webCtrl.chargeServeur(psrv, _cfgConfig))
            {
                string resp;

                // On accède au serveur Sadmin de la connexion web
                SadFsq server = new SadFsq(psrv, _cfgConfig);
                resp = server.connect();

                // A failed connection is reported and no command is sent.
                if (resp != AdxServeur.CST_RESPONSE_OK)
                {
                    blnReturnValue = false;
                    _webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                    MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + resp, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                else
                {
                    // Lancement des traitements de contrôle
                    if (pstrCommand == "poolstart")
                    {
                        // The alert text follows the command; other command names send the request
                        // with no alert.
                        _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchStart"));
                    }
                    else if (pstrCommand == "poolstop")
                    {
                        _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchStop"));
                    }
                    else if (pstrCommand == "poollock")
                    {
                        _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchLock"));
                    }
                    else if (pstrCommand == "poolunlock")
                    {
                        _webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchUnLock"));
                    }

                    // On demande la mise à jour d'un service sur un X3 (créer la requete)
                    XmlDocument requestXmlFile = new XmlDocument();
                    // Request with the command as request id and one entries element carrying the
                    // pool id.
                    requestXmlFile.LoadXml("<x3webadmin><request id=\"" + pstrCommand + "\"><data><entries id=\"" + pstrIdSvc + "\"/></data></request></x3webadmin>");

                    // On envoi la requete
                    XmlDocument retourSvr = null;
                    // Only the status string is used; the reply document is not read.
                    resp = _webCtrl.AdxAdminRequest(_xmlWebServer, server, requestXmlFile, out retourSvr);

                    // Si la demande ne s'est pas bien deroulée on affiche l'erreur
                    if (resp != "OK")
                    {
                        // The failure is recorded and shown with the server answer.
                        blnReturnValue = false;
                        _webScopePane.Console.FastDialog.closeAlert();
                        // Affichage de l'erreur
                        MessageBox.Show(_txtHelper.getText("errCommandLaunch") + "\r\n" + resp, _txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }

                    // Reached after both success and failure of the request, so the alert and
                    // connection are always closed once the connection opened.
                    _webScopePane.Console.FastDialog.closeAlert();
                    server.close();
                }
            }
            else
            {
                blnReturnValue = false;
            }

            // True only when the server loaded, the connection opened and the reply was "OK".
            return blnReturnValue;

        }
        #endregion

    }
}
