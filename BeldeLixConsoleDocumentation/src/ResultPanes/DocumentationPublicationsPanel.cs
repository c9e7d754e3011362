/*
 * Result pane that lists the solutions published on a documentation server and lets the user
 * publish or unpublish them. launch connects to the server named in the server XML, fetches the
 * publication file from the module's documentation path, and adds one list row per solution
 * element. A row counts as unlocked only if the same solution exists locally on the same host.
 * load clears the list and refuses to continue unless the server's DOC module is ACTIVE. The add
 * action checks that the picked solution is not already listed, then runs verifSolution, and only
 * if both pass runs a "publish" DocConfigurator in a progress dialog. Delete runs "unpublish" on
 * an unlocked row; both actions then reload the server and refresh the view. The menu and the
 * toolbar share the same handlers.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Documentation.Configurators;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.Forms;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Configuration;

using log4net;

namespace BeldeLix.Console.Documentation.ResultPanes
{
    /// <summary>
    /// Description résumée de DocumentationPublicationsPanel.
    /// </summary>
    public class DocumentationPublicationsPanel : DocumentationPanelBase
    {
        #region VARS

        /// <summary>
        /// Logger for this class, separate from the base class logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        #endregion VARS

        #region CONSTRUCTOR

        /// <summary>
        /// Constructeur par défaut
        /// </summary>
        public DocumentationPublicationsPanel()
        {
            //Appel requis par le Concepteur Windows Forms
            InitializeComponent();
        }

        /// <summary>
        /// Constructeur du panel des publications
        /// </summary>
        /// <param name="pmodDocumentation">Module</param>
        /// <param name="pxmlDocumentation">The documentation server XmlDocument</param>
        /// <param name="pConfig">Configuration</param>
        public DocumentationPublicationsPanel(ModuleDocumentation pmodDocumentation, System.Xml.XmlDocument pxmlDocumentation, Config pConfig)
            : base(pmodDocumentation, pxmlDocumentation, pConfig)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled)
            {
                log.Debug("[" +
                        "pmodDocumentation=\"" + pmodDocumentation + "\"," +
                        "pxmlDocumentation=\"" + pxmlDocumentation + "\"," +
                        "pConfig=\"" + pConfig + "\"" +
                        "]");
            }

            //Panel des actions
            InitializeComponent();

            //Title of the panel
            label3.Text = _txtHelper.getText("tbcPublications");

            //Creates Lornetro Icon to published
            icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doclink24.ico", _cfgConfig)).ToBitmap();

            //List of publications
            this.listView1.SmallImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig));
            // Three columns: solution ID, solution label, and a localized yes/no flag telling
            // whether the row is locked.
            columnHeader1.Text = _txtHelper.getText("hdrIdSolution");
            columnHeader2.Text = _txtHelper.getText("hdrLabelSolution");
            columnHeader4.Text = _txtHelper.getText("hdrLocked");
        }

        #endregion CONSTRUCTOR

        #region CONTROLS VARS

        /// <summary>
        /// Third list column; it holds the locked flag, whose text ButtonDel_Click compares
        /// against.
        /// </summary>
        private System.Windows.Forms.ColumnHeader columnHeader4;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        /// <summary>
        /// This panel's own designer container; it owns imageList1 and is separate from the private
        /// container in the base class.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.ListView listView1;

        #endregion CONTROLS VARS

        #region BUILD SOLUTION

        /// <summary>
		/// Constructes the actions menu
		/// </summary>
		protected override void constructActionMenu()
		{
            // The menu order is add, delete, separator, refresh, help; _actionMenu is the array
            // the base class reads.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
			//Creates actions
			CMenuEntry addAction = new CMenuEntry(_txtHelper.getText("tipAddPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig));
			addAction.Clicked += new EventHandler(ButtonAdd_Click);

			CMenuEntry delAction = new CMenuEntry(_txtHelper.getText("tipDelPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig));
			delAction.Clicked += new EventHandler(ButtonDel_Click);

			// A separator-only entry with no text, icon or handler.
			CMenuEntry sep1 = new CMenuEntry(); sep1.Separator = true;
        
			//Action Help
			CMenuEntry helpAction = new CMenuEntry(_txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpDoc));

            //Action Refresh
            CMenuEntry refreshAction = new CMenuEntry(_txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.refresh_ButtonClick));

            this._actionMenu = new CMenuEntry[] { addAction, delAction, sep1, refreshAction, helpAction };
		}

		/// <summary>
		/// Constructs toolbar actions
		/// </summary>
		protected override void contructActionToolBar()
		{
            // Builds the same actions as the menu, in the same order, with the same click
            // handlers. Only add and delete get visible text; refresh and help show a tooltip
            // only.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

			//Creates toolbar
			CToolBarButton addAction = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig));
			addAction.Clicked += new EventHandler(ButtonAdd_Click);
			addAction.ToolTipText = _txtHelper.getText("tipAddPublish");
			addAction.Text = _txtHelper.getText("btnAddPublish");

			CToolBarButton delAction = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig));
			delAction.Clicked += new EventHandler(ButtonDel_Click);
			delAction.ToolTipText = _txtHelper.getText("tipDelPublish");
			delAction.Text = _txtHelper.getText("btnUnpublish");

			CToolBarButton sep1 = new CToolBarButton(); sep1.Separator = true;

			CToolBarButton refreshAction = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.refresh_ButtonClick));
			refreshAction.ToolTipText = _txtHelper.getText("tipRefreshScreen");
        
			CToolBarButton helpAction = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpDoc));
			helpAction.ToolTipText = _txtHelper.getText("tipHelp");  
        
            this._actionToolBar = new CToolBarButton[] { addAction, delAction, sep1, refreshAction, helpAction };
        }
        /// <summary>
        /// Selects the PUBLICATIONS screen for both menu updates in the base class. Because the
        /// base constructor reads this property, it returns a constant and uses no field of this
        /// class.
        /// </summary>
        protected override DocumentationScreenType ScreenType
        {
            get
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(MethodInfo.GetCurrentMethod().Name);
                }
                return DocumentationScreenType.PUBLICATIONS;
            }
        }

        #endregion BUILD SOLUTION

        #region PUBLIC FUNCTIONS

        /// <summary>
        /// Called when launch a first time
        /// </summary>
        public override void launch()
        {
            // Reads the server's publication file and adds list rows; it does not clear the list,
            // which load does.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            // The server name comes from the "servername" child of the root element; a missing
            // node throws NullReferenceException.
            Serveur srv = ServeurProvider.getServeur(
                this._xmlDocServer.DocumentElement.SelectSingleNode("./servername").InnerText, this._cfgConfig);

            // When chargeServeur returns false nothing is shown or connected, and the method
            // simply ends.
            if (_documentationCtrl.chargeServeur(srv, _cfgConfig) )
            {
                //L'utilisateur a accepté de prendre en compte ce serveur... so let's go !
                String strResult;
                SadFsq sadfsq = new SadFsq(srv, _cfgConfig);
                strResult = sadfsq.connect();
                // Any reply other than CST_RESPONSE_OK is treated as error text and shown after
                // the localized message.
                if (strResult != AdxServeur.CST_RESPONSE_OK)
                {
                    this._documentationScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                    MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strResult, _txtHelper.getText("errConnectEchec"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop);
                    return;
                }

                //Just displayed a waiting message :)
                this._documentationScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadDocPubs"));

                //Loads the file
                string strFilename = this._xmlDocServer.DocumentElement.SelectSingleNode("./module/component.doc.path").InnerText;
                // Joins the path with the separator for the server's platform, for example
                // documentation path + Unix separator + CST_PUBLISH_FILENAME on a Unix host.
                if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
                {
                    strFilename = strFilename + ConfigCST.CST_UNIX_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME;
                }
                else
                {
                    strFilename = strFilename + ConfigCST.CST_WIN32_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME;
                }
                //Si le fichier est dispo
                if (sadfsq.isFileExist(strFilename) == AdxServeur.CST_RESPONSE_OK)
                {
                    byte[] buffer = null;
                    strResult = sadfsq.getFile(strFilename, out buffer);
                    if (strResult != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._documentationScopePane.Console.StatusText = _txtHelper.getText("errGetDocPubs");
                        _documentationScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(_txtHelper.getText("errGetDocPubs") + "\r\n" + strResult, _txtHelper.getText("titGetDocPubs"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop);
                    }
                    else
                    {
                        try
                        {
                            //Analyze the xml
                            XmlDocument xmldoc = new XmlDocument();
                            // With a null resolver, LoadXml does not fetch external DTDs or
                            // entities referenced by the downloaded file.
                            xmldoc.XmlResolver = null;
                            
                            //Reads the publications file
                            StreamReader strReader = new StreamReader(new MemoryStream(buffer));
                            string strXmlSols = strReader.ReadToEnd();
                            strReader.Close();
                            xmldoc.LoadXml(strXmlSols);

                            // Only "solution" elements directly under a root "solutions" element
                            // are read; with none, the list stays empty.
                            XmlNodeList solNodeList = xmldoc.SelectNodes("/solutions/solution");
                            if (solNodeList.Count > 0)
                            {
                                // Local solution list, used to decide whether each published
                                // solution is locked.
                                CAdxSolutionList obdelixSolList = ModuleCtrl.getSolutionListDelegate();
                                for(Int32 i=0; i<solNodeList.Count ; ++i)
                                {
                                    XmlDocument xmldocSol = new XmlDocument();
                                    xmldocSol.LoadXml(solNodeList[i].OuterXml);
                                    // Each solution element must carry a "type" attribute, which
                                    // picks the concrete solution class. A missing attribute
                                    // throws, and the catch below reports it.
                                    IAdxSolution iadxsol = CAdxSolutionFactory.getAdxSolutionFromType(solNodeList[i].Attributes["type"].InnerText, true, _cfgConfig);
                                    iadxsol.fromXmlDef(xmldocSol);

                                    //Generates ID to display
                                    string strResume = string.Format("[ID : {0}]", iadxsol.Name);
                                    if (iadxsol.Label != null && iadxsol.Label != "")
                                    {
                                        strResume = iadxsol.Label + " " + strResume;
                                    }
                                    // Index 0 is the lock icon, the first image added to the
                                    // freshly created image list in the constructor. Locked rows
                                    // keep this icon.
                                    Int32 iImage = 0;
                                    // A row is unlocked only when the local list has a solution
                                    // with the same Name and both server names resolve to the same
                                    // full host name. Same name on a different host counts as
                                    // locked.
                                    if (obdelixSolList.Contains(iadxsol.Name) &&
                                        Serveur.getFullHostName(((IAdxSolution)obdelixSolList[iadxsol.Name]).Server, _cfgConfig) == Serveur.getFullHostName(iadxsol.Server, _cfgConfig)
                                        )
                                    {
                                        //Creates the picture in solution
                                        iImage = listView1.SmallImageList.Images.Add((Image)ModuleCtrl.getProductIcon(iadxsol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);

                                        //Add an element in the list
                                        ListViewItem item = new ListViewItem(new string[] { iadxsol.Name, ((IAdxSolution)obdelixSolList[iadxsol.Name]).Label, _txtHelper.getText("motNo")}, iImage);
                                        // The parsed solution is kept in Tag; ButtonDel_Click
                                        // reads it back to unpublish.
                                        item.Tag = iadxsol;
                                        listView1.Items.Add(item);
                                    }
                                    else
                                    {
                                        //Add an element in the list
                                        ListViewItem item = new ListViewItem(new string[] { iadxsol.Name, iadxsol.Label, _txtHelper.getText("motYes")}, iImage);
                                        item.Tag = iadxsol;
                                        listView1.Items.Add(item);
                                    }
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // Any error while parsing or building rows ends the loop; rows already
                            // added stay in the list.
                            this._documentationScopePane.Console.FastDialog.closeAlert();
                            this._documentationScopePane.Console.StatusText = _txtHelper.getText("errLoadDocPubs");
                            MessageBox.Show(_txtHelper.getText("errLoadDocPubs") + "\r\n" + e.Message, _txtHelper.getText("titGetDocPubs"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop);
                        }
                    }
                }
                //Close the stream
                sadfsq.close();

                //Close alert
                _documentationScopePane.Console.FastDialog.closeAlert();
            }
        }

        /// <summary>
        /// Clears the list and resets the modified flag, then checks the server's DOC module. It
        /// returns false, after a message, when the status is anything but ACTIVE; it does not fill
        /// the list itself.
        /// </summary>
        public override bool load()
        {
            //Clears the list view
            this.listView1.Items.Clear();

            //Is something modified ?
            this._bHasModif = false;

            //Checks the document module
            XmlDocument subXml = new XmlDocument();
            // Copies the "module" subtree into its own document so the component factory parses
            // only that element.
            subXml.LoadXml(this._xmlDocServer.DocumentElement.SelectSingleNode("./module").OuterXml);
            IAdxComponent iadxcomp  = CAdxComponentFactory.getAdxComponentFromType("DOC", true, this._cfgConfig).fromXml(subXml);
            // Any status other than ACTIVE means the module must be configured before publications
            // can be managed.
            if (iadxcomp.Status != CAdxComponentStatus.ACTIVE)
            {
                //In this case, we need to configure the module...
                MessageBox.Show(_txtHelper.getText("msgDocServerNeedConfig"), _txtHelper.getText("msgLoadDocPubs"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Checks if we can publish this solution
        /// </summary>
        /// <param name="pObdelixSol">Solution</param>
        /// <returns>True, can added / False</returns>
        public bool verifSolution(IAdxSolution pObdelixSol)
        {
            try
            {
                //Analyse du fsq
                Serveur srvLornetro = ServeurProvider.getServeur(pObdelixSol.Server, _cfgConfig);
				// Clears any alert left open before chargeServeur, which can ask the user to
				// accept the server.
				_documentationScopePane.Console.FastDialog.closeAlert();            
				if (!_documentationCtrl.chargeServeur(srvLornetro, _cfgConfig))
				{
					//User abort
					_documentationScopePane.Console.FastDialog.closeAlert();            
					return false;
				}
				//Le serveur est validé par l'utilisateur, affiche
				_documentationScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgUpdateSolution") + "(" + pObdelixSol.Name + ")");
				// Connects with the host, port, user and password taken one by one from the
				// resolved server.
				SadFsq sadfsq = new SadFsq(srvLornetro.getHostName(), srvLornetro.getPort(), srvLornetro.getUser(), srvLornetro.getPwd(), _cfgConfig);
                string strResult = sadfsq.connect();
                if (strResult != AdxServeur.CST_RESPONSE_OK)
                {
					_documentationScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errCantConnect"), _txtHelper.getText("errCantConnect"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop);
                    return false;
                }
                // The default separator is a backslash, switched to "/" on Unix. For example
                // ConfigPath "/opt/sol" on Unix gives "/opt/sol/solution.xml".
                string dirSep;
                dirSep = "\\";
                if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
                {
                    dirSep = "/";
                }
                //Get du fsq au format XML
                byte[] buffer = null;
                strResult = sadfsq.getFile(pObdelixSol.ConfigPath + dirSep + "solution.xml", out buffer);
                if (strResult != AdxServeur.CST_RESPONSE_OK)
                {
                    sadfsq.close();

					_documentationScopePane.Console.FastDialog.closeAlert();
				
					MessageBox.Show(_txtHelper.getText("errCanGetSolution") + "\r\n" + strResult, _txtHelper.getText("titPubSol"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop);
                    return false;
                }
                //Analyse du solution.xml
                StreamReader MyReader = new StreamReader(new MemoryStream(buffer));
                string strXmlSolution = MyReader.ReadToEnd();
                MyReader.Close();
                XmlDocument xmlSolutionSrv = new XmlDocument();
                xmlSolutionSrv.XmlResolver = null;
                xmlSolutionSrv.LoadXml(strXmlSolution);
                CAdxSolution systemSol = new CAdxSolution(_cfgConfig);
                systemSol.fromXml(xmlSolutionSrv);

                // A solution that already has a DOC module is refused, so it cannot be published a
                // second time.
                if (xmlSolutionSrv.SelectSingleNode("/solution/module[@family='DOC']") != null)
                {
                    sadfsq.close();

					_documentationScopePane.Console.FastDialog.closeAlert();
				    
					MessageBox.Show(_txtHelper.getText("errSolDejaDocPub"), _txtHelper.getText("titPubSol"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop);
                    return false;
                }
                sadfsq.close();
            }
            catch (Exception ex)
            {
				// Any exception, including XML parse errors, ends in false with the exception
				// message shown.
				_documentationScopePane.Console.FastDialog.closeAlert();
                MessageBox.Show(_txtHelper.getText("errUnknow") + "\r\n" + ex.Message, _txtHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                return false;
            }

			_documentationScopePane.Console.FastDialog.closeAlert();
			return true;
        }

        #endregion PUBLIC FUNCTIONS

        #region PRIVATE FUNCTIONS

        /// <summary>
        /// Handles ToolBar Button click
        /// </summary>
        protected virtual void ButtonAdd_Click(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            //List of solutions
            
            FrmLstSol frmSolList = new FrmLstSol(ModuleCtrl.getSolutionListDelegate(), _cfgConfig);
            if (frmSolList.ShowDialog() == DialogResult.OK)
            {
                IAdxSolution obdelixSol = frmSolList.SelectedSol;
                ListViewItem itemSelected = null;
                foreach (ListViewItem item in this.listView1.Items)
                {
                    // Matches on the ID column; a solution already listed, whether locked or not,
                    // is only warned about and never published again.
                    if (item.SubItems[0].Text == obdelixSol.Name)
                    {
                        itemSelected = item;
                        MessageBox.Show(_txtHelper.getText("msgAlreadyPublishedSol"), _txtHelper.getText("titPublication"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        break;
                    }
                }

                if (itemSelected == null)
                {
                    //It's allright, we can publish
                    if (this.verifSolution(obdelixSol))
                    {
                        //Construit l'objet
                        XmlDocument xmlDoc = new XmlDocument();
                        // The configurator gets its own copy of the server's "module" subtree.
                        xmlDoc.LoadXml(this._xmlDocServer.DocumentElement.SelectSingleNode("./module").OuterXml);

                        //Settings configurator
                        DocConfigurator docCfg = new DocConfigurator(xmlDoc, "publish", obdelixSol, _documentationCtrl, this._cfgConfig);

                        //Progress form
                        AdxFrmProgress frmProgress = new AdxFrmProgress(docCfg, this._cfgConfig);
                        frmProgress.StrTitre = this._txtHelper.getText("tipPublish");
                        // Modal; the progress form runs the configurator, and its trace is read
                        // only after the dialog closes.
                        frmProgress.ShowDialog();

                        // The trace is written to this pane's trace helper only when that helper
                        // is not the global trace.
                        if (this._traceHelper != Config.GLOBALTRACE)
                        {
                            this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                        }

                        //Work done, reload
                        this._documentationScopePane.loadDocumentationServer(this._xmlDocServer);
                        refresh_ButtonClick(null, null);
                    }
                }     
            }
        }

        /// <summary>
        /// Handles ToolBar Button click
        /// </summary>
        protected virtual void ButtonDel_Click(object sender, EventArgs e)
        {
            // Unpublishes the selected row, but only when it is not locked; locked rows get a
            // warning instead.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            //Selected publication
            if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
            {
                // Compares the displayed flag with the localized "no" text, so it only works while
                // the texts match those used when launch built the rows.
                if (listView1.SelectedItems[0].SubItems[2].Text == _txtHelper.getText("motNo"))
                {
                    IAdxSolution obdelixSol = (IAdxSolution)listView1.SelectedItems[0].Tag;
                    // The localized yes/no words are appended to the question before it is shown.
                    if (MessageBox.Show(_txtHelper.getText("msgUnpubAsk") + _txtHelper.getText("motYes") + " / " + _txtHelper.getText("motNo") + " ?", _txtHelper.getText("titUnpubSol"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        //Construit l'objet
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.LoadXml(_xmlDocServer.DocumentElement.SelectSingleNode("./module").OuterXml);

                        //Settings configurator
                        DocConfigurator docCfg = new DocConfigurator(xmlDoc, "unpublish", obdelixSol, _documentationCtrl, this._cfgConfig);

                        //Progress form
                        AdxFrmProgress frmProgress = new AdxFrmProgress(docCfg, this._cfgConfig);
                        frmProgress.StrTitre = this._txtHelper.getText("tipUnpublish");
                        frmProgress.ShowDialog();

                        if (this._traceHelper != Config.GLOBALTRACE)
                        {
                            this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                        }

                        //Rafraichissement des informations de publication
                        this._documentationScopePane.loadDocumentationServer(this._xmlDocServer);
                        //Rafrachissement de la vue
                        refresh_ButtonClick(null, null);
                    }
                }
                else
                {
                    //The solution is locked, we can not unpublish it
                    MessageBox.Show(_txtHelper.getText("msgLockedSol"), _txtHelper.getText("titUnpubSol"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
        }

        /// <summary>
        /// Method to open the doc
        /// </summary>
        public void HelpDoc(Object sender, EventArgs e)
        {
            // Opens the documentation server topic in the install help file; nothing happens if
            // the help resource cannot be loaded.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            HelpObject help = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "OBDELIX_Help_Install.chm", _cfgConfig);
            if (help != null)
            {
				// A new, unparented Button is passed as the control that owns the help window.
				help.ShowHelpTopic(new Button(), "CONSOLE/SRVDOC.htm");
            }
        }

        #endregion PRIVATE FUNCTIONS

        #region Code généré par le Concepteur Windows Form
        /// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.listView1 = new System.Windows.Forms.ListView();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.listView1);
            this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader4});
            this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView1.FullRowSelect = true;
            this.listView1.GridLines = true;
            this.listView1.Location = new System.Drawing.Point(3, 3);
            this.listView1.MultiSelect = false;
            this.listView1.HideSelection = false;
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(574, 426);
            this.listView1.SmallImageList = this.imageList1;
            this.listView1.TabIndex = 0;
            this.listView1.View = System.Windows.Forms.View.Details;
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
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
            // DocumentationPublicationsPanel
            // 
            this.Name = "DocumentationPublicationsPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion Code généré par le Concepteur Windows Form
    }
}
