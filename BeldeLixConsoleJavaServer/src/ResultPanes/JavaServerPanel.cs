/*
 * Shows a JavaServer component's parameters in an editable ObdelixComposant and drives
 * configuration and unconfiguration of that component on the server named in its XML document. The
 * constructor connects the composant to the controller's datatype lookup and marks _bHasModif on
 * every edit, and launch fills the composant from the data part of the controller's XML. Configure
 * and unconfigure both ask the user to confirm, resolve the server from
 * module/component.serverjava.servername, test a connection, run a JavaServerConfigurator under a
 * modal progress form, drop the stored getconfig node, reload through the scope pane and refresh.
 * Unconfigure returns at once unless installstatus is "active", and without the force-reset module
 * setting it is refused while a getx3world request still lists solutions. Refresh reruns load and
 * launch only when the scope pane reports a successful reload.
 */
using log4net;
using System;
using System.Windows.Forms;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Modules;
using System.Xml;
using System.Drawing;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.JavaServer.Configurators;

namespace BeldeLix.Console.JavaServer.ResultPanes
{
    /// <summary>
    /// Result pane for the JavaServer screen; the toolbar and the action menu call the same
    /// handlers, so a change to configure, unconfigure, refresh or help applies to both.
    /// </summary>
    public class JavaServerPanel : JavaServerPanelBase
    {
        #region Attributs
        /// <summary>
        /// Composant d'affichage des paramètres du JavaServer.
        /// </summary>
        private BeldeLix.Console.CommonControls.ObdelixComposant adxComposant1;

        /// <summary>
        /// log.
        /// </summary>
        static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        #endregion

        #region Constructeurs
        /// <summary>
        /// Constructeur.
        /// </summary>
        /// <param name="pmodJavaServer">Module auquel le panel appartient</param>
        /// <param name="pxmlJavaServer">XmlDocument correspondant au JavaServer</param>
        /// <param name="pConfig">Configuration du module JavaServer. Egale null si la console est autonome</param>
        public JavaServerPanel(ModuleJavaServer pmodJavaServer, XmlDocument pxmlJavaServer, Config pConfig)
            : base(pmodJavaServer, pxmlJavaServer,pConfig)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            if (log.IsDebugEnabled) { log.Debug("[" + "pmodJavaServer=\"" + pmodJavaServer + "\",pxmlJavaServer=\"" + pxmlJavaServer + "\",pConfig=\"" + pConfig + "\"]"); }

            // InitializeComponent creates adxComposant1, so it must run before the init call and
            // the event subscription below, which would otherwise dereference a null field.
            InitializeComponent();
            // The delegate lets the composant ask the controller's GetDatatypeForParam for the
            // datatype of each parameter it displays.
            adxComposant1.init(new ObdelixComposant.GetDatatypeDelegate(_javaserverCtrl.GetDatatypeForParam), _cfgConfig);
            this.label3.Text = _txtHelper.getText("tbcConfig");

            // Every value change sets _bHasModif; only a finished configure or unconfigure clears
            // it again.
            adxComposant1.ValueChanged += new System.ComponentModel.PropertyChangedEventHandler(AdxComposant_ValueChanged);
        }
        #endregion

        /// <summary>
        /// Construction du Menu Action
        /// </summary>
        protected override void constructActionMenu()
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // Each entry pairs a localized label from _txtHelper with an icon loaded through
            // RessourceHelper for the current config.
            CMenuEntry configureEntry = new CMenuEntry(_txtHelper.getText("btnConf"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverjavaconfig16.ico", _cfgConfig));
            configureEntry.Clicked += new EventHandler(configure_ButtonClick);

            CMenuEntry unconfigureEntry = new CMenuEntry(_txtHelper.getText("btnDeconf"),
               (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverjavadeconfig16.ico", _cfgConfig));
            unconfigureEntry.Clicked += new EventHandler(unconfigure_ButtonClick);

            // A CMenuEntry with Separator set draws a divider between the configuration actions
            // and refresh/help.
            CMenuEntry separator1 = new CMenuEntry();
            separator1.Separator = true;

            CMenuEntry helpEntry = new CMenuEntry(_txtHelper.getText("btnHelp"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(this.HelpJavaServer));
            CMenuEntry refreshButton = new CMenuEntry(_txtHelper.getText("btnRefresh"),
                 (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.refresh_ButtonClick));

            // The menu ends with refresh and then help, the same order as the toolbar array built
            // in contructActionToolBar.
            _actionMenu = new CMenuEntry[] { configureEntry, unconfigureEntry,separator1, refreshButton, helpEntry };
        }

        /// <summary>
        /// Construction de la barre d'outils de la page
        /// </summary>
        protected override void contructActionToolBar()
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // The toolbar buttons use the same icons as the menu entries but carry their own
            // tooltip and label keys.
            CToolBarButton configureButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverjavaconfig16.ico", _cfgConfig));
            configureButton.ToolTipText = _txtHelper.getText("tipConfigJavaServer");
            configureButton.Text = _txtHelper.getText("btnConfigJavaServer");
            configureButton.Clicked += new EventHandler(configure_ButtonClick);

            CToolBarButton unconfigureButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverjavadeconfig16.ico", _cfgConfig));
            unconfigureButton.ToolTipText = _txtHelper.getText("tipDeconfJavaServer");
            unconfigureButton.Text = _txtHelper.getText("btnDeconfJavaServer");
            unconfigureButton.Clicked += new EventHandler(unconfigure_ButtonClick);

            CToolBarButton separator1 = new CToolBarButton();
            separator1.Separator = true;

            CToolBarButton refreshButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
                new EventHandler(this.refresh_ButtonClick));
            refreshButton.ToolTipText = _txtHelper.getText("tipRefreshScreen");

            CToolBarButton helpImage = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig),
                new EventHandler(this.HelpJavaServer)); 			
                helpImage.ToolTipText = _txtHelper.getText("tipHelp");

            // Separator sits between the two configuration buttons and the refresh/help pair, as
            // in the menu.
            _actionToolBar = new CToolBarButton[] { configureButton, unconfigureButton, separator1, refreshButton, helpImage };
        }

        /// <summary>
        /// Fixed identifier for this pane's screen kind; the info log line runs on every read of
        /// the property.
        /// </summary>
        protected override JavaServerScreenType ScreenType
        {
            get 
            {
                if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }
                return JavaServerScreenType.JAVASERVER; 
            }

        }
        /// <summary>
        /// Lancement de la page. Affichage messages, et chargement du composant graphique
        /// </summary>
        public override void launch()
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // The status text and info alert go up before the load, which needs the controller's
            // XML, and the finally block always dismisses the alert.
            _javaserverScopePane.Console.StatusText = _txtHelper.getText("msgJavaServerDict");
            _javaserverScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgJavaServerDict"));
            try
            {
                // The controller turns _xmlJavaServer into the component's XML, and the composant
                // loads the nodes found under /x3webadmin/reply/data.
                adxComposant1.chargeComponentFromXml(_javaserverCtrl.getXmlValueFromComponent(_xmlJavaServer), "/x3webadmin/reply/data");
            }
            catch (Exception pe)
            {
                // The alert is closed before the modal error box is shown; the finally block
                // closes it a second time.
                _javaserverScopePane.Console.FastDialog.closeAlert();

                System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errLoadJavaServer") + "\r\n" + pe.Message,
                  _txtHelper.getText("msgLoadJavaServer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                _javaserverScopePane.Console.FastDialog.closeAlert();
            }
        }

        /// <summary>
        /// Méthode de gestion du bouton de configuration
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void configure_ButtonClick(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // Only a Yes answer proceeds; No leaves the server and the document untouched.
            if (System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgConfirmConfig"),
                _txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                XmlDocument xmlClientRequest = new XmlDocument();
                // Request skeleton with id "setconfig"; one child element per parameter is
                // appended under its data node.
                xmlClientRequest.LoadXml("<x3webadmin><request id=\"setconfig\"><data/></request></x3webadmin>");

                XmlNode dataClientRequest = xmlClientRequest.SelectSingleNode("/x3webadmin/request/data");
                string[] adxParams = adxComposant1.getParamsName();
                foreach (string s in adxParams)
                {
                    // installstatus is left out of the request; every other parameter becomes an
                    // element named after it, so a parameter a.b with value 5 gives <a.b>5</a.b>,
                    // and names must be valid XML element names or CreateElement throws
                    // XmlException.
                    if (s != "component.serverjava.installstatus")
                    {
                        XmlNode fragmentData = xmlClientRequest.CreateElement(s);
                        fragmentData.InnerText = adxComposant1.getValue(s);
                        dataClientRequest.AppendChild(fragmentData);
                    }
                }
                // The module node must carry component.serverjava.servername; that name is
                // resolved to a Serveur through ServeurProvider with the current config.
                string serveurName = _xmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.servername").InnerText;
                Comm.Client.Serveur serveur = Comm.ServeurProvider.getServeur(serveurName,_cfgConfig);
                // When chargeServeur returns false the configuration is skipped and this method
                // shows no message.
                if (_javaserverCtrl.chargeServeur(serveur,_cfgConfig))
                {
                    AdxServeur adxServeur = new SadFsq(serveur,_cfgConfig);
                    // This connection is only a test and is closed at once; any reply other than
                    // CST_RESPONSE_OK shows the returned text and stops before any configuration
                    // runs.
                    string sMessageRetour = adxServeur.connect();
                    adxServeur.close();
                    if (sMessageRetour != AdxServeur.CST_RESPONSE_OK)
                    {
                        _javaserverScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                        System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + sMessageRetour,
                            _txtHelper.getText("errConnectEchec")
                            , MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    // The configurator receives the document, the action id "setconfig" and the
                    // request built above; ShowDialog blocks until the progress form closes.
                    JavaServerConfigurator cfg = new JavaServerConfigurator(_xmlJavaServer, "setconfig", xmlClientRequest, null, _javaserverCtrl,_cfgConfig);
                    AdxFrmProgress frmProgress = new AdxFrmProgress(cfg,_cfgConfig);
                    frmProgress.StrTitre = _txtHelper.getText("titJavaServerConfProgress");
                    frmProgress.ShowDialog();
			        // The casts force a reference comparison, so the progress trace is appended
			        // only when this pane's trace helper is a different instance from the global
			        // trace.
			        if ((object)_traceHelper != (object)Config.GLOBALTRACE)
					{
                        _traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
					}

                    // Drops any stored getconfig node before reloading, so the document no longer
                    // holds the configuration read before this change.
                    if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getconfig") != null)
                    {
                        _xmlJavaServer.DocumentElement.RemoveChild( _xmlJavaServer.DocumentElement.SelectSingleNode("./getconfig"));
                    }
                    _javaserverScopePane.loadJavaServer(_xmlJavaServer);
                    // Values are now on the server, so the modification flag is cleared, and
                    // refresh reloads the pane and reruns load and launch when the reload
                    // succeeds.
                    _bHasModif = false;
                    this.refresh_ButtonClick(null, null);
                }

            }
        }

        /// <summary>
        /// Returns false only when a getx3world reply lists zero solutions; a failed chargeServeur,
        /// a failed connection or a failed request all leave it true, so the caller then refuses to
        /// unconfigure.
        /// </summary>
        protected bool JavaServerStillpublish()
        {
            bool retour = true;
            string serveurName = _xmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.servername").InnerText;
            Comm.Client.Serveur serveur = Comm.ServeurProvider.getServeur(serveurName,_cfgConfig);
            if (_javaserverCtrl.chargeServeur(serveur,_cfgConfig))
            {
                AdxServeur adxServeur = new SadFsq(serveur,_cfgConfig);
                string sMessageRetour = adxServeur.connect();
                if (sMessageRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    _javaserverScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + sMessageRetour,
                        _txtHelper.getText("errConnectEchec")
                        , MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return retour;
                }

                _javaserverScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info,
                     _txtHelper.getText("msgJavaServerVerifPublish"));
                // A getx3world node already in the document is reused instead of querying the
                // server; setting "OK" sends both paths through the same check below.
                XmlDocument xmlGetX3World = null;
                if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") != null)
                {
                    xmlGetX3World = new XmlDocument();
                    // The stored x3webadmin element is imported deep into a new document so the
                    // absolute /x3webadmin XPath below matches it.
                    xmlGetX3World.AppendChild(xmlGetX3World.ImportNode(_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world/x3webadmin"), true));
                    sMessageRetour = "OK";
                }
                else
                {
                    // Otherwise the controller sends its getx3world request over the open
                    // connection and returns the reply through the out parameter.
                    sMessageRetour = _javaserverCtrl.AdxAdminRequest(_xmlJavaServer, adxServeur, _javaserverCtrl.getXmlRequest(_xmlJavaServer, "getx3world"), out xmlGetX3World);
                }
                if (sMessageRetour == "OK")
                {
                    // A fresh reply is stored under a new getx3world element, so later calls take
                    // the cached branch above instead of asking the server again.
                    if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") == null)
                    {
                        XmlNode getSolutions = _xmlJavaServer.CreateElement("getx3world");
                        getSolutions.AppendChild(_xmlJavaServer.ImportNode(xmlGetX3World.DocumentElement, true));
                        _xmlJavaServer.DocumentElement.AppendChild(getSolutions);
                    }
                    XmlNodeList solutions = xmlGetX3World.SelectNodes("/x3webadmin/reply/data/solutions/solution");
                    // Example: a reply with two solution nodes keeps true and blocks
                    // unconfiguration; a reply with none returns false and lets it proceed.
                    if (solutions.Count == 0)
                    {
                        retour = false;
                    }
                }
                else
                {
                    _javaserverScopePane.Console.FastDialog.closeAlert();
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errGetAdxSol") + "\r\n" + sMessageRetour,
                        _txtHelper.getText("msgJavaServerVerifPublish"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // The alert and the connection are closed on both the success path and the error
                // path.
                _javaserverScopePane.Console.FastDialog.closeAlert();
                adxServeur.close();
            }
            return retour;
        }

        protected void unconfigure()
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // YesNoCancel, but only Yes proceeds; No and Cancel both leave everything unchanged.
            if (System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgDeconfJavaServer"),
                _txtHelper.getText("titJavaServerDeconfProgress"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                string serveurName = _xmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.servername").InnerText;
                Comm.Client.Serveur serveur = Comm.ServeurProvider.getServeur(serveurName,_cfgConfig);
                if (_javaserverCtrl.chargeServeur(serveur,_cfgConfig))
                {
                    string sMessageRetour;

                    // As in configuration, the connection is only tested and closed before the
                    // configurator runs.
                    AdxServeur adxServeur = new SadFsq(serveur, _cfgConfig);
                    sMessageRetour = adxServeur.connect();
                    adxServeur.close();
                    if (sMessageRetour != AdxServeur.CST_RESPONSE_OK)
                    {
                        _javaserverScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                        System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + sMessageRetour,
                            _txtHelper.getText("errConnectEchec")
                            , MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    // The "resetcomponent" request comes from the controller, not from the
                    // composant's values, so unsaved edits are not sent.
                    JavaServerConfigurator cfg = new JavaServerConfigurator(_xmlJavaServer, "resetcomponent", _javaserverCtrl.getXmlRequest(_xmlJavaServer, "resetcomponent"), null, _javaserverCtrl,_cfgConfig);
                    AdxFrmProgress frmProgress = new AdxFrmProgress(cfg,_cfgConfig);
                    frmProgress.StrTitre = _txtHelper.getText("titJavaServerDeconfProgress");
                    frmProgress.ShowDialog();
			        if ((object)_traceHelper != (object)Config.GLOBALTRACE)
					{
                        _traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
					}

                     // Same cleanup and reload as after configuration: stored getconfig removed,
                     // pane reloaded, flag cleared, screen refreshed.
                     if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getconfig") != null)
                    {
                        _xmlJavaServer.DocumentElement.RemoveChild( _xmlJavaServer.DocumentElement.SelectSingleNode("./getconfig"));
					}
                    _javaserverScopePane.loadJavaServer(_xmlJavaServer);
                    _bHasModif = false;
                    this.refresh_ButtonClick(null, null);
                }
            }
        }



        /// <summary>
        /// Méthode de gestion du bouton de déconfiguration
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void unconfigure_ButtonClick(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }
            bool forcerdeconf = false;
            // The key is checked with containsKey before getValue is read; the value is compared
            // case-insensitively, so "TRUE" also enables a forced unconfiguration.
            if (_cfgConfig.containsKey(_cfgConfig.getModuleParameter(JavaServerCST.CST_MODULE_JAVASERVER_FORCERESET_ENABLED_KEY)) &&
                _cfgConfig.getValue(_cfgConfig.getModuleParameter(JavaServerCST.CST_MODULE_JAVASERVER_FORCERESET_ENABLED_KEY)).ToLower() == "true")
            {

                forcerdeconf = true;
            }
            // Any installstatus other than "active" (in any case) returns silently, since the
            // component is already unconfigured.
            if (_xmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.installstatus").InnerText.ToLower() != "active")
            {
                return;     //Déjà déconfiguré
            }
            if (forcerdeconf)
            {
                unconfigure();
            }
            else
            {
                // Without forcing, unconfiguration runs only when JavaServerStillpublish finds no
                // solution; otherwise the user gets an abort message.
                if (JavaServerStillpublish())
                {
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errJavaServerStillPublish"), _txtHelper.getText("titDeconfAbort"));
                    return;
                }
                else
                {
                    unconfigure();
                }
            }
        }

        protected override void refresh_ButtonClick(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // loadJavaServer reports whether the document could be reloaded; when it fails, the
            // composant keeps its current values.
            if (_javaserverScopePane.loadJavaServer(_xmlJavaServer))
            {
                load();
                launch();
            }
        }

        /// <summary>
        /// Aide 'En ligne' relative à la fonctionnalité JavaServer
        /// </summary>
        public void HelpJavaServer(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // When the help resource cannot be loaded, the getResource result is null and nothing
            // is shown.
            HelpObject help = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm",_cfgConfig);
            if (help != null)
                help.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/SRVJAVA.htm");
        }

        protected virtual void AdxComposant_ValueChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // Marks the screen as modified; configure and unconfigure reset it after they finish.
            _bHasModif = true;
        }
        /// <summary>
        /// Builds the composant with the current config and docks it to fill panel2; layout is
        /// suspended on both panels and the pane while the control is added and resumed afterwards.
        /// </summary>
        private void InitializeComponent()
        {
            this.adxComposant1 = new BeldeLix.Console.CommonControls.ObdelixComposant(_cfgConfig);
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.adxComposant1);
            // 
            // adxComposant1
            // 
            this.adxComposant1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.adxComposant1.Location = new System.Drawing.Point(0, 0);
            this.adxComposant1.Name = "adxComposant1";
            this.adxComposant1.Size = new System.Drawing.Size(584, 436);
            this.adxComposant1.TabIndex = 0;
            this.adxComposant1.Title = "label1";
            // 
            // JavaServerPanel
            // 
            this.Name = "JavaServerPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
