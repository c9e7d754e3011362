/*
 * Shows the solutions that a Java server publishes, and lets the user publish or unpublish one of
 * them. launch() connects to the server and reads the getx3world reply. It takes that reply from a
 * copy cached under the server XML node, or requests it from the server and then caches it. It
 * fills listView1 with one row per solution and stores that solution's XML in the row's Tag. The
 * add and delete handlers build a setx3world request from those Tags and run a
 * JavaServerConfigurator under a progress dialog. Then they drop the cached reply, reload the
 * scope pane and refresh, so the list is read again from the server.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

using log4net;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.JavaServer.Configurators;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.Forms;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;

#endregion

namespace BeldeLix.Console.JavaServer.ResultPanes
{
    /// <summary>
    /// Panel de liste des solutions publiées par le Java Server
    /// </summary>
    internal class JavaServerPublicationsPanel
        : BeldeLix.Console.JavaServer.ResultPanes.JavaServerPanelBase
    {
        #region Variables privées

        /// <summary>
        /// System.Windows.Forms.ColumnHeader
        /// </summary>
        private System.Windows.Forms.ColumnHeader columnHeader4;
        /// <summary>
        /// System.Windows.Forms.ColumnHeader
        /// </summary>
        private System.Windows.Forms.ColumnHeader columnHeader2;
        /// <summary>
        /// System.Windows.Forms.ColumnHeader
        /// </summary>
        private System.Windows.Forms.ColumnHeader columnHeader1;

        /// <summary>
        /// Génération par le concepteur Windows Forms utilisée pour gérer l'ensemble des composants.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Liste d'images pour les icones de chaque solution
        /// </summary>
        private System.Windows.Forms.ImageList imageList1;
        /// <summary>
        /// Liste des solutions
        /// </summary>
        private System.Windows.Forms.ListView listView1;

        /// <summary>
        /// Logger
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger( MethodBase.GetCurrentMethod().DeclaringType);

        #endregion

        #region Méthodes

        /// <summary>
        /// Constructeur
        /// </summary>
        public JavaServerPublicationsPanel()
        {
            // Only creates the controls. Header texts, the title, the icon and the lock image stay
            // unset, because they need the text helper and configuration that the other
            // constructor passes to the base class.
            this.InitializeComponent();
        }

        /// <summary>
        /// Constructeur
        /// </summary>
        public JavaServerPublicationsPanel( ModuleJavaServer pmodJavaServer, XmlDocument pxmlJavaServer, BeldeLix.Console.Resources.Configuration.Config pConfig)
            :
                base( pmodJavaServer, pxmlJavaServer, pConfig)
        {
            // Every method of the panel logs its own name at info level on entry, using this same
            // pattern.
            MethodBase currentMethod = MethodInfo.GetCurrentMethod();
            if ( log.IsInfoEnabled)
            {
                log.Info(currentMethod.Name);
            }
            if ( log.IsDebugEnabled)
            {
                // The debug line joins each argument's ToString() output and is built only when
                // debug logging is enabled.
                log.Debug("[" + "pmodJavaServer" + "=\"" + pmodJavaServer + "\"," + "pxmlJavaServer" + "=\"" + pxmlJavaServer + "\"," + "pConfig" + "=\"" + pConfig + "\"]");
            }
            // Must run before the lines below, because they use listView1, its image list and the
            // column headers that InitializeComponent creates.
            this.InitializeComponent();
            this.label3.Text = this._txtHelper.getText("tbcPublications");
            this.icoSol.Image = ((BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "pub32.ico", this._cfgConfig)) as System.Drawing.Icon).ToBitmap();
            // imageList1 is empty after InitializeComponent, so this lock icon gets index 0.
            // launch() relies on that index for rows of solutions that are not matched in the
            // local solution list (intTemp stays 0).
            this.listView1.SmallImageList.Images.Add( (BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
            "appliverrou16.ico", this._cfgConfig)) as System.Drawing.Icon);
            // Column order is id, label, locked. ButtonDel_Click reads the locked flag from
            // SubItems[2] and ButtonAdd_Click matches names on SubItems[0].
            this.columnHeader1.Text = this._txtHelper.getText("hdrIdSolution");
            this.columnHeader2.Text = this._txtHelper.getText("hdrLabelSolution");
            this.columnHeader4.Text = this._txtHelper.getText("hdrLocked");
        }

        /// <summary>
        /// Méthode générée automatiquement pour gérer l'ensemble des composants.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.listView1 = new System.Windows.Forms.ListView();
            this.imageList1 = new System.Windows.Forms.ImageList( this.components);
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel2
            // 
            this.panel2.Controls.Add( this.listView1);
            // 
            // listView1
            // 
            this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader4});
            this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView1.FullRowSelect = true;
            this.listView1.GridLines = true;
            this.listView1.Location = new System.Drawing.Point( 3, 3);
            this.listView1.MultiSelect = false;
            this.listView1.HideSelection = false;
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size( 574, 426);
            this.listView1.SmallImageList = this.imageList1;
            this.listView1.TabIndex = 0;
            this.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.listView1.View = System.Windows.Forms.View.Details;
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList1.ImageSize = new System.Drawing.Size( 16, 16);
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // columnHeader1
            // 
            this.columnHeader1.Width = 123;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Width = 226;
            // 
            // columnHeader4
            // 
            this.columnHeader4.Width = 57;
            // 
            // JavaServerPublicationsPanel
            // 
            this.Name = "JavaServerPublicationsPanel";
            this.panel1.ResumeLayout( false);
            this.panel2.ResumeLayout( false);
            this.ResumeLayout( false);

        }

        /// <summary>
        /// Builds the action menu in the order publish, unpublish, separator, refresh, help. The
        /// publish and unpublish entries share their handlers with the toolbar buttons built in
        /// contructActionToolBar.
        /// </summary>
        protected override void constructActionMenu()
        {
            MethodBase currentMethod = MethodInfo.GetCurrentMethod();
            if ( log.IsInfoEnabled)
            {
                log.Info(currentMethod.Name);
            }
            CMenuEntry mbtnAddPublish = new CMenuEntry(this._txtHelper.getText("tipAddPublish"),
            (RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "applinew16.ico",
            this._cfgConfig)) as System.Drawing.Icon);
            // Publish and unpublish are wired through the Clicked event, while help and refresh
            // get their handler through the constructor.
            mbtnAddPublish.Clicked += new System.EventHandler(this.ButtonAdd_Click);
            CMenuEntry mbtnDelPublish = new CMenuEntry(this._txtHelper.getText("tipDelPublish"),
            (RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "applidel16.ico",
            this._cfgConfig)) as System.Drawing.Icon);
            mbtnDelPublish.Clicked += new System.EventHandler(this.ButtonDel_Click);
            CMenuEntry mbtnSep = new CMenuEntry();
            mbtnSep.Separator = true;
            CMenuEntry mbtnHelp = new CMenuEntry(this._txtHelper.getText("btnHelp"),
            (RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "help16.ico", this._cfgConfig)) as System.Drawing.Icon, new System.EventHandler( 
            this.HelpJavaServer));
            CMenuEntry mbtnRefresh = new CMenuEntry(this._txtHelper.getText("btnRefresh"),
            (RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "refresh16.ico",
            this._cfgConfig)) as System.Drawing.Icon, new System.EventHandler( this.refresh_ButtonClick));
            // The array is stored in the base field _actionMenu, in the order the entries were
            // built.
            base._actionMenu = new CMenuEntry[]
            {
              mbtnAddPublish,
              mbtnDelPublish,
              mbtnSep,
              mbtnRefresh,
              mbtnHelp
    };
        }

        /// <summary>
        /// Builds the toolbar with the same five actions and handlers as the menu.
        /// </summary>
        protected override void contructActionToolBar()
        {
            MethodBase currentMethod = MethodInfo.GetCurrentMethod();
            if ( log.IsInfoEnabled)
            {
                log.Info(currentMethod.Name);
            }
            CToolBarButton cmtbtnAddPublish = new CToolBarButton(( RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "applinew16.ico",
            this._cfgConfig)) as System.Drawing.Icon);
            cmtbtnAddPublish.Clicked += new System.EventHandler(this.ButtonAdd_Click);
            cmtbtnAddPublish.ToolTipText = this._txtHelper.getText("tipAddPublish");
            // The button captions use their own keys (btnAddPublish, btnUnpublish), while the
            // tooltips reuse the menu's texts.
            cmtbtnAddPublish.Text = this._txtHelper.getText("btnAddPublish");
            CToolBarButton cmtbtnDelPublish = new CToolBarButton(( RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "applidel16.ico",
            this._cfgConfig)) as System.Drawing.Icon);
            cmtbtnDelPublish.Clicked += new System.EventHandler(this.ButtonDel_Click);
            cmtbtnDelPublish.ToolTipText = this._txtHelper.getText("tipDelPublish");
            cmtbtnDelPublish.Text = this._txtHelper.getText("btnUnpublish");
            CToolBarButton cmtSep = new CToolBarButton();
            cmtSep.Separator = true;
            // The refresh and help buttons get only a tooltip and no caption.
            CToolBarButton cmtbtnRefresh = new CToolBarButton(( RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "refresh16.ico",
            this._cfgConfig)) as System.Drawing.Icon, new System.EventHandler( this.refresh_ButtonClick));
            cmtbtnRefresh.ToolTipText = this._txtHelper.getText("tipRefreshScreen");
            CToolBarButton cmtbtnHelp = new CToolBarButton(( RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "help16.ico", this._cfgConfig)) as System.Drawing.Icon,
            new System.EventHandler( this.HelpJavaServer));
            cmtbtnHelp.ToolTipText = this._txtHelper.getText("tipHelp");
            base._actionToolBar = new CToolBarButton[]
            {
              cmtbtnAddPublish,
              cmtbtnDelPublish,
              cmtSep,
              cmtbtnRefresh,
              cmtbtnHelp
    };
        }

        #endregion

        #region Accesseurs

        /// <summary>
        /// Type d'écran : Publications
        /// </summary>
        protected override JavaServerScreenType ScreenType
        {
            get
            {
                MethodBase currentMethod = MethodInfo.GetCurrentMethod();
                if ( log.IsInfoEnabled)
                {
                    log.Info(currentMethod.Name);
                }
                // Fixed value for this panel, whatever the server's state.
                return JavaServerScreenType.PUBLICATIONS;
            }
        }

        #endregion

        #region Interface IAdxScreen

        /// <summary>
        /// Charge les informations à afficher
        /// </summary>
        public override void launch()
        {
            MethodBase currentMethod = MethodInfo.GetCurrentMethod();
            if ( log.IsInfoEnabled)
            {
                log.Info(currentMethod.Name);
            }
            // Requires a servername child under the root of _xmlJavaServer. The server object is
            // looked up by that name and the configuration.
            Serveur pServer = BeldeLix.Console.Comm.ServeurProvider.getServeur( this._xmlJavaServer.DocumentElement.SelectSingleNode( 
            "./servername").InnerText, this._cfgConfig);
            // When chargeServeur returns false, launch ends here with no message and the list
            // untouched.
            if ( this._javaserverCtrl.chargeServeur( pServer, this._cfgConfig))
            {
                string error;
                SadFsq fsadServer = new SadFsq( pServer, this._cfgConfig);
                // connect() returns a status string. Anything other than
                // AdxServeur.CST_RESPONSE_OK is shown in the status bar and in a message box
                // together with the returned text.
                error = fsadServer.connect();
                if ( error != AdxServeur.CST_RESPONSE_OK)
                {
                    this._javaserverScopePane.Console.StatusText = this._txtHelper.getText("errConnectEchec");
                    System.Windows.Forms.MessageBox.Show(this._txtHelper.getText( "errConnectEchec") + "\r\n" + error,
                        this._txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                else
                {
                    // This alert stays open during the load. It is closed at the end of this
                    // branch, and also before each error message box, so it may be closed twice.
                    this._javaserverScopePane.Console.FastDialog.alert(
                            IConsoleAlertIcon.Info, this._txtHelper.getText(
                            "msgLoadJavaServerPubs"));
                    XmlDocument xmlResult = null;
                    // A getx3world child left by an earlier launch is reused as the reply, and no
                    // request is sent. The connection is still opened above in that case.
                    if ( this._xmlJavaServer.DocumentElement.SelectSingleNode( 
                        "./getx3world") != null)
                    {
                        xmlResult = new XmlDocument();
                        // A deep import copies the cached x3webadmin subtree into its own
                        // document, so xmlResult is rooted at x3webadmin as in the server-reply
                        // case.
                        xmlResult.AppendChild( xmlResult.ImportNode( this._xmlJavaServer.DocumentElement.SelectSingleNode( 
                            "./getx3world/x3webadmin"), true));
                        error = "OK";
                    }
                    else
                    {
                        // Sends the getx3world request built by getXmlRequest. The returned status
                        // is compared with the literal "OK" below, not with CST_RESPONSE_OK.
                        error = this._javaserverCtrl.AdxAdminRequest( this._xmlJavaServer, fsadServer, this._javaserverCtrl.getXmlRequest( this._xmlJavaServer, "getx3world"),
                            out xmlResult);
                    }
                    if ( error == "OK")
                    {
                        // Caches the reply under a new getx3world element so the next launch skips
                        // the request. On the cached path the node already exists, so no duplicate
                        // is added.
                        if ( this._xmlJavaServer.DocumentElement.SelectSingleNode( 
                            "./getx3world") == null)
                        {
                            XmlNode mXmlNodeTemp = this._xmlJavaServer.CreateElement( "getx3world");
                            mXmlNodeTemp.AppendChild( this._xmlJavaServer.ImportNode( xmlResult.DocumentElement, true));
                            this._xmlJavaServer.DocumentElement.AppendChild( mXmlNodeTemp);
                        }
                        try
                        {
                            // The XPath is absolute, so it only matches when the root of xmlResult
                            // is x3webadmin. With zero matches no row is added, and launch itself
                            // does not clear rows already in the list.
                            XmlNodeList xlstResultSolutions = xmlResult.SelectNodes( "/x3webadmin/reply/data/solutions/solution");
                            if ( xlstResultSolutions.Count > 0)
                            {
                                // Local list of solutions the console knows. A published solution
                                // is matched against it by name and by server.
                                CAdxSolutionList lstSolListTemp = ModuleCtrl.getSolutionListDelegate();
                                foreach ( XmlNode xnTemp in xlstResultSolutions)
                                {
                                    // Each solution node is parsed into its own document, so it
                                    // becomes a DocumentElement that fromXmlDef and the add and
                                    // delete handlers can import as a whole.
                                    XmlDocument xmlTemp = new XmlDocument();
                                    xmlTemp.LoadXml( xnTemp.OuterXml);
                                    // The type attribute selects the solution class. A node
                                    // without it throws, the catch below reports the error and any
                                    // rows already added stay.
                                    IAdxSolution iSolTemp = CAdxSolutionFactory.getAdxSolutionFromType( xnTemp.Attributes[ "type"].InnerText,
                                        true, this._cfgConfig);
                                    iSolTemp.fromXmlDef( xmlTemp);
                                    string strTempItem = string.Format("[ID : {0}]", iSolTemp.Name);
                                    if ( iSolTemp.Label != null && iSolTemp.Label != "")
                                    {
                                        strTempItem = iSolTemp.Label + " " + strTempItem;
                                    }
                                    // Index 0 is the lock icon added in the constructor, kept for
                                    // solutions that do not match.
                                    int intTemp = 0;
                                    // A match needs the same name in the local list and the same
                                    // string from getFullHostName for both servers. Example: local
                                    // SOL1 on server a, published SOL1 on server a gives a match;
                                    // the same name on another host does not.
                                    if ( lstSolListTemp.Contains( iSolTemp.Name)
                                        && Serveur.getFullHostName( ( lstSolListTemp[ iSolTemp.Name] as IAdxSolution).Server, this._cfgConfig)
                                        == Serveur.getFullHostName( iSolTemp.Server, this._cfgConfig))
                                    {
                                        // For a matched solution the XML is rebuilt from
                                        // _xmlJavaServer. When that gives a document, it replaces
                                        // both the solution's state and the XML stored in the row.
                                        // When it gives null, the server's XML is kept and the row
                                        // is painted red below.
                                        XmlDocument xmlTempNew = this._javaserverCtrl.createNewNodeSolution( this._xmlJavaServer, iSolTemp);
                                        if ( xmlTempNew != null)
                                        {
                                            iSolTemp.fromXmlDef( xmlTempNew);
                                            xmlTemp = xmlTempNew;
                                        }
                                        // Each matched row appends its product icon to the shared
                                        // image list and uses the returned index, so the list
                                        // grows on every load.
                                        intTemp = this.listView1.SmallImageList.Images.Add( ModuleCtrl.getProductIcon( iSolTemp.Type, true, this._cfgConfig).ToBitmap(),
                                            System.Drawing.Color.Transparent);
                                        // Matched rows show the label from the local list, not the
                                        // server's label. Their locked column is "motNo", the only
                                        // value ButtonDel_Click accepts for unpublishing.
                                        ListViewItem lviTemp = new ListViewItem( new string[] { iSolTemp.Name, ( lstSolListTemp[ iSolTemp.Name] as IAdxSolution).Label,
                                        this._txtHelper.getText( "motNo")}, intTemp);
                                        // The handlers cast each Tag back to XmlDocument to
                                        // rebuild the publication list, so every row must carry
                                        // one.
                                        lviTemp.Tag = xmlTemp;
                                        if ( xmlTempNew == null)
                                        {
                                            lviTemp.BackColor = System.Drawing.Color.Red;
                                        }
                                        this.listView1.Items.Add( lviTemp);
                                    }
                                    else
                                    {
                                        // Unmatched rows keep the server's label, the lock icon
                                        // and "motYes", so they cannot be unpublished from this
                                        // panel.
                                        ListViewItem lviTemp = new ListViewItem( new string[] { iSolTemp.Name, iSolTemp.Label, this._txtHelper.getText(
                                        "motYes")}, intTemp);
                                        lviTemp.Tag = xmlTemp;
                                        this.listView1.Items.Add( lviTemp);
                                    }
                                }
                            }
                        }
                        catch ( System.Exception ex)
                        {
                            // Rows added before the failure stay in the list. The alert is closed
                            // before the message box so it does not remain behind it.
                            this._javaserverScopePane.Console.FastDialog.closeAlert();
                            System.Windows.Forms.MessageBox.Show( this._txtHelper.getText(
                                "errLoadPubs") + "\r\n" + ex.Message, this._txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                        }
                    }
                    else
                    {
                        this._javaserverScopePane.Console.FastDialog.closeAlert();
                        System.Windows.Forms.MessageBox.Show( this._txtHelper.getText(
                                "errLoadPubs") + "\r\n" + error, this._txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                    }
                    // Runs after both the success and the error paths of the getx3world step.
                    fsadServer.close();
                    this._javaserverScopePane.Console.FastDialog.closeAlert();
                }
            }
        }

        /// <summary>
        /// Chargement de l'affichage avec le JavaServer sélectionné
        /// 
        /// Méthode surchargée
        /// </summary>
        /// <returns>true si il y a des modifications à sauvegarder</returns>
        public override bool load()
        {
            // The list and the modification flag are reset here, because launch only appends rows.
            this.listView1.Items.Clear();
            this._bHasModif = false;
            XmlDocument xmlTempModule = new XmlDocument();
            // Requires a module child under the root. It is reparsed into its own document before
            // it is read as a component.
            xmlTempModule.LoadXml( this._xmlJavaServer.DocumentElement.SelectSingleNode( "./module").OuterXml);
            // The "module" node is read as a SERVERJAVA component. If its status is not OK, the
            // base load still runs, a configuration warning is shown, and false is returned
            // whatever the base reported.
            if ( ( CAdxComponentFactory.getAdxComponentFromType( "SERVERJAVA", true, this._cfgConfig).fromXml( xmlTempModule)).Status !=
                CAdxComponentStatus.ACTIVE)
            {
                base.load();
                System.Windows.Forms.MessageBox.Show( this._txtHelper.getText( "msgJavaServerNeedConfig"),
                    this._txtHelper.getText("msgLoadJavaServerPubs"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return false;
            }
            else
            {
                // With an ACTIVE module, the result is whatever the base load reports.
                return base.load();
            }
        }

        #endregion

        #region Méthode JavaServerPublicationsPanel
        /// <summary>
        /// Returns true for any solution, so this check never stops a publication in
        /// ButtonAdd_Click.
        /// </summary>
        public bool verifSolution( IAdxSolution pAdxSol)
        {
            return true;
        }
        #endregion

        #region Méthodes evenementielles

        /// <summary>
        /// Gestionnaire d'événement :
        /// Demande d'ajout d'une solution.
        /// </summary>
        /// <param name="sender">null</param>
        /// <param name="e">null</param>
        protected virtual new void ButtonAdd_Click( object sender, System.EventArgs e)
        {
            MethodBase currentMethod = MethodInfo.GetCurrentMethod();
            if ( log.IsInfoEnabled)
            {
                log.Info(currentMethod.Name);
            }
            // The dialog offers the local solutions. Any result other than OK leaves the panel
            // unchanged.
            FrmLstSol frmTemp = new FrmLstSol( ModuleCtrl.getSolutionListDelegate(), this._cfgConfig);
            if ( frmTemp.ShowDialog() == DialogResult.OK)
            {
                XmlDocument xmlTempRequest = new XmlDocument();
                // The request must list every solution that stays published, so each current row's
                // XML is copied into the solutions element and the new solution is added after
                // them.
                xmlTempRequest.LoadXml( "<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");
                IAdxSolution iSol = frmTemp.SelectedSol;
                ListViewItem lstTempExist = null;
                // Copying stops at the first row whose id equals the chosen name. Example: rows A,
                // B, C and choosing B copies A, warns on B, and sends nothing, because
                // lstTempExist is then set.
                foreach ( ListViewItem lvTemp in this.listView1.Items)
                {
                    if ( lvTemp.SubItems[ 0].Text == iSol.Name)
                    {
                        lstTempExist = lvTemp;
                        System.Windows.Forms.MessageBox.Show( this._txtHelper.getText( "msgAlreadyPublishedSol"), this._txtHelper.getText( "titPublication"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        break;
                    }
                    else
                    {
                        XmlDocument xmlTempToAppend = (XmlDocument)lvTemp.Tag;
                        XmlNode xnTemp = xmlTempRequest.ImportNode( xmlTempToAppend.DocumentElement, true);
                        xmlTempRequest.SelectSingleNode( "/x3webadmin/request/data/solutions").AppendChild( xnTemp);
                    }
                }
                if ( lstTempExist == null
                    && verifSolution( iSol))
                {
                    // A null result makes the import below throw. The catch then shows the
                    // message, and the cache drop and refresh still follow.
                    XmlDocument xmlTempNew = this._javaserverCtrl.createNewNodeSolution( this._xmlJavaServer, iSol);
                    try
                    {
                        // Ajout à la liste des publications
                        XmlNode xnTempToAppend = xmlTempRequest.ImportNode( xmlTempNew.DocumentElement, true);
                        xmlTempRequest.SelectSingleNode( "/x3webadmin/request/data/solutions").AppendChild( xnTempToAppend);
                        // The configurator gets the action "addx3world", the full request and the
                        // new solution. AdxFrmProgress runs it in a modal dialog.
                        JavaServerConfigurator jscoTemp = new JavaServerConfigurator( this._xmlJavaServer, "addx3world",
                            xmlTempRequest, iSol, this._javaserverCtrl, this._cfgConfig);
                        AdxFrmProgress cfpTemp = new AdxFrmProgress(jscoTemp, this._cfgConfig);
                        cfpTemp.StrTitre = this._txtHelper.getText("tipPublish");
                        cfpTemp.ShowDialog();
                        // The progress trace is appended only when this panel's trace helper is a
                        // different object from the global trace.
                        if ( !object.ReferenceEquals( this._traceHelper, BeldeLix.Console.Resources.Configuration.Config.GLOBALTRACE))
                        {
                            this._traceHelper.info( "------------------------------------------------------------------\r\n"
                                                    + cfpTemp.StrTrace);
                        }
                    }
                    catch ( System.Exception ex)
                    {
                        // The error is logged with its exception before the message box is shown.
                        log.Error( currentMethod.Name, ex);
                        System.Windows.Forms.MessageBox.Show( ex.Message, this._txtHelper.getText( "tipPublish"), MessageBoxButtons.OK,
                            MessageBoxIcon.Hand);
                    }
                    // The cached getx3world reply is dropped so that the refresh below queries the
                    // server again. This runs even if the configurator threw, after the error is
                    // shown.
                    if ( this._xmlJavaServer.DocumentElement.SelectSingleNode(
                        "./getx3world") != null)
                    {
                        this._xmlJavaServer.DocumentElement.RemoveChild( this._xmlJavaServer.DocumentElement.SelectSingleNode(
                            "./getx3world"));
                    }
                    // The scope pane is reloaded from the changed server XML, then the refresh
                    // handler is called with null sender and arguments.
                    this._javaserverScopePane.loadJavaServer( this._xmlJavaServer);
                    this.refresh_ButtonClick( null, null);
                }
            }
        }

        /// <summary>
        /// Gestionnaire d'événement :
        /// Demande de suppression d'une solution.
        /// </summary>
        /// <param name="sender">null</param>
        /// <param name="e">null</param>
        protected virtual new void ButtonDel_Click( object sender, System.EventArgs e)
        {
            MethodBase currentMethod = MethodInfo.GetCurrentMethod();
            if ( log.IsInfoEnabled)
            {
                log.Info(currentMethod.Name);
            }
            // With MultiSelect off, at most one item is selected, and only the first one is used.
            if ( this.listView1.SelectedItems != null
                && this.listView1.SelectedItems.Count > 0)
            {
                // Only rows marked "motNo" (solutions matched to the local list) can be
                // unpublished. Other rows get the locked-solution warning.
                if ( this.listView1.SelectedItems[ 0].SubItems[ 2].Text == this._txtHelper.getText( "motNo"))
                {
                    XmlDocument xmlTemp = (XmlDocument)this.listView1.SelectedItems[ 0].Tag;
                    // The name comes from the root's name attribute in the stored XML, not from
                    // the id column.
                    string strSolName = xmlTemp.DocumentElement.Attributes[ "name"].InnerText;
                    // The question text ends with the localized yes and no words, and only Yes
                    // goes on.
                    if ( System.Windows.Forms.MessageBox.Show( this._txtHelper.getText( "msgUnpubAsk") + this._txtHelper.getText( 
                        "motYes") + " / " + this._txtHelper.getText( "motNo") + " ?",
                        this._txtHelper.getText("titUnpubSol"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        XmlDocument xmlTempRequest = new XmlDocument();
                        xmlTempRequest.LoadXml( "<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");
                        // The request lists every row except the one being removed. Example: rows
                        // A, B, C and deleting B sends A and C.
                        foreach ( ListViewItem lvTemp in this.listView1.Items)
                        {
                            if ( lvTemp.SubItems[ 0].Text != strSolName)
                            {
                                XmlDocument xmlTempToAppend = (XmlDocument)lvTemp.Tag;
                                XmlNode xnTemp = xmlTempRequest.ImportNode( xmlTempToAppend.DocumentElement, true);
                                xmlTempRequest.SelectSingleNode( "/x3webadmin/request/data/solutions").AppendChild( xnTemp);
                            }
                        }
                        // The solution is rebuilt from the row's XML and passed to the
                        // configurator with the action "delx3world". There is no catch in this
                        // handler, so an exception from these steps leaves it.
                        IAdxSolution iSol = CAdxSolutionFactory.getAdxSolutionFromType( xmlTemp.DocumentElement.Attributes[ "type"].InnerText, true, this._cfgConfig);
                        iSol.fromXmlDef( xmlTemp);
                        JavaServerConfigurator jscoTemp = new JavaServerConfigurator( this._xmlJavaServer, "delx3world",
                            xmlTempRequest, iSol, this._javaserverCtrl, this._cfgConfig);
                        AdxFrmProgress cfpTemp = new AdxFrmProgress(jscoTemp, this._cfgConfig);
                        cfpTemp.StrTitre = this._txtHelper.getText("tipUnpublish");
                        cfpTemp.ShowDialog();
                        if ( !object.ReferenceEquals( this._traceHelper, BeldeLix.Console.Resources.Configuration.Config.GLOBALTRACE))
                        {
                            this._traceHelper.info( "------------------------------------------------------------------\r\n"
                                                    + cfpTemp.StrTrace);
                        }
                        // As in ButtonAdd_Click, the cached getx3world reply is removed so that
                        // the following refresh asks the server again.
                        if ( this._xmlJavaServer.DocumentElement.SelectSingleNode(
                            "./getx3world") != null)
                        {
                            this._xmlJavaServer.DocumentElement.RemoveChild( this._xmlJavaServer.DocumentElement.SelectSingleNode(
                                "./getx3world"));
                        }
                        this._javaserverScopePane.loadJavaServer( this._xmlJavaServer);
                        this.refresh_ButtonClick( null, null);
                    }
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show( this._txtHelper.getText( "msgLockedSol"), this._txtHelper.getText( "titUnpubSol"),
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
        }

        /// <summary>
        /// Ouvre le manuel d'aide du Java Server
        /// </summary>
        /// <param name="sender">null</param>
        /// <param name="e">null</param>
        public void HelpJavaServer( object sender, System.EventArgs e)
        {
            MethodBase currentMethod = MethodInfo.GetCurrentMethod();
            if ( log.IsInfoEnabled)
            {
                log.Info(currentMethod.Name);
            }
            // When the resource is missing or not a HelpObject, help is null and nothing is shown.
            HelpObject help = RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.HELP, "ADX_Help_Install.chm",
            this._cfgConfig) as HelpObject;
            if ( help != null)
            {
                // A new Button is passed as the control argument, and the topic path is given
                // relative to the help file.
                help.ShowHelpTopic( new Button(), "CONSOLE/SRVJAVA.htm");
            }
        }

        #endregion
    }
}
