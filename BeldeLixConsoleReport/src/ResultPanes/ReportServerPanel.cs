/*
 * Shows the REPORT screen of a report server: the component's parameters in an editable control,
 * with actions to configure, unconfigure, refresh and open help. The constructor binds the control
 * to the controller's datatype lookup, launch fills it from the server XML, and any edit sets
 * _bHasModif. Configure and unconfigure both test the server connection and run a
 * ReportConfigurator in a modal progress form. Each then removes the cached getconfig node,
 * reloads the server through the scope pane and calls refresh, which reloads the panel and calls
 * launch again. Unconfigure acts only on an active component and, unless force reset is enabled,
 * only when the solutions list comes back empty.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

using log4net;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Report.Configurators;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;


namespace BeldeLix.Console.Report.ResultPanes
{
    public class ReportServerPanel : ReportPanelBase
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Created in InitializeComponent; it is null before that call.
        /// </summary>
        private BeldeLix.Console.CommonControls.ObdelixComposant adxComposant1;

        public ReportServerPanel(ModuleReportServer pmodReportServer, XmlDocument pxmlReportServer, Config pConfig)
            : base(pmodReportServer, pxmlReportServer, pConfig)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[" + "pmodReportServer=\"" + pmodReportServer + "\"," + "pxmlReportServer=\"" + pxmlReportServer + "\"," + "pConfig=\"" + pConfig + "\""+"]");

            // Must run before the next lines, which use adxComposant1.
            InitializeComponent();

            label3.Text = _txtHelper.getText("tbcConfig");
            // The control asks the controller for each parameter's datatype through this delegate.
            // The ValueChanged subscription marks the panel as modified.
            adxComposant1.init(new ObdelixComposant.GetDatatypeDelegate(_reportCtrl.GetDatatypeForParam), _cfgConfig);
            adxComposant1.ValueChanged += new System.ComponentModel.PropertyChangedEventHandler(this.AdxComposant_ValueChanged);

        }
        #region Windows Form Designer generated code
        /// <summary>
        /// Places the component control inside panel2, docked to fill it, between suspend and
        /// resume layout calls.
        /// </summary>
        private void InitializeComponent()
        {
            this.adxComposant1 = new BeldeLix.Console.CommonControls.ObdelixComposant();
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
            // ReportServerPanel
            // 
            this.Name = "ReportServerPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion
        #region Menus & barres d'outils

        /// <summary>
        /// On construit le menu contextuel sur le serveur ou de référence.
        /// </summary>
        protected override void constructActionMenu()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // The configure and unconfigure entries get their handlers through Clicked; help and
            // refresh receive theirs through the constructor.
            CMenuEntry conf_Menu = new CMenuEntry(_txtHelper.getText("btnConf"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "reportconfig16.ico", _cfgConfig));
            conf_Menu.Clicked += new EventHandler(configure_ButtonClick);

            CMenuEntry deconf_Menu = new CMenuEntry(_txtHelper.getText("btnDeconf"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "reportdeconfig16.ico", _cfgConfig));
            deconf_Menu.Clicked += new EventHandler(unconfigure_ButtonClick);

            CMenuEntry separator_Menu = new CMenuEntry();
            separator_Menu.Separator = true;

            CMenuEntry help_Menu = new CMenuEntry(_txtHelper.getText("btnHelp"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpEdit));

            CMenuEntry refresh_Menu = new CMenuEntry(_txtHelper.getText("btnRefresh"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
                new EventHandler(this.refresh_ButtonClick));

            // Menu order: configure, unconfigure, separator, refresh, help.
            _actionMenu = new CMenuEntry[] { conf_Menu, deconf_Menu, separator_Menu, refresh_Menu, help_Menu };
        }

        /// <summary>
        /// Builds the same five actions as the menu, in the same order. Only configure and
        /// unconfigure get a text label; refresh and help have a tooltip only.
        /// </summary>
        protected override void contructActionToolBar()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            CToolBarButton conf_ToolButton = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "reportconfig16.ico", _cfgConfig));
            conf_ToolButton.ToolTipText = _txtHelper.getText("tipConfigReport");
            conf_ToolButton.Text = _txtHelper.getText("btnConfigReport");
            conf_ToolButton.Clicked += new EventHandler(configure_ButtonClick);

            CToolBarButton deconf_ToolButton = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "reportdeconfig16.ico", _cfgConfig));
            deconf_ToolButton.ToolTipText = _txtHelper.getText("tipDeconfReport");
            deconf_ToolButton.Text = _txtHelper.getText("btnDeconfReport");
            deconf_ToolButton.Clicked += new EventHandler(unconfigure_ButtonClick);

            CToolBarButton separator_ToolButton = new CToolBarButton();
            separator_ToolButton.Separator = true;

            CToolBarButton refresh_ToolButton = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
                new EventHandler(this.refresh_ButtonClick));
            refresh_ToolButton.ToolTipText = _txtHelper.getText("tipRefreshScreen");

            CToolBarButton help_ToolButton = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpEdit));
            help_ToolButton.ToolTipText = _txtHelper.getText("tipHelp");

            _actionToolBar = new CToolBarButton[] { conf_ToolButton, deconf_ToolButton,
                                                separator_ToolButton, refresh_ToolButton, help_ToolButton 
                                              };

            #endregion
        }

        /// <summary>
        /// Renvoie le type de cet écran.
        /// </summary>
        protected override ReportScreenType ScreenType
        {
            // REPORT, which updateModuleMenuAndToolBar maps to toolbar button 3 and menu child 3.
            get
            {
                if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
                return ReportScreenType.REPORT;
            }
        }

        #region Méthodes

        /// <summary>
        /// cf. descendant
        /// </summary>
        public override void launch()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // The info alert stays up while loading. It is closed in the catch before the error
            // box, and again in finally whether or not loading failed.
            _reportScopePane.Console.StatusText = _txtHelper.getText("msgReportDict");
            _reportScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info,
                                                      _txtHelper.getText("msgReportDict"));

            try
            {
                // Fills the control from the controller's component XML, reading parameters under
                // /x3webadmin/reply/data.
                this.adxComposant1.chargeComponentFromXml(_reportCtrl.getXmlValueFromComponent(_xmlReportServer), "/x3webadmin/reply/data");
            }
            catch (Exception ex)
            {
                _reportScopePane.Console.FastDialog.closeAlert();
                // A load error is shown and not rethrown, so the panel keeps whatever was loaded.
                MessageBox.Show(_txtHelper.getText("errLoadReportServer") + "\r\n" + ex.Message, _txtHelper.getText("msgLoadReportServer"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
            finally { _reportScopePane.Console.FastDialog.closeAlert(); }
        }

        protected void configure_ButtonClick(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            // Any answer other than Yes leaves everything unchanged.
            if (MessageBox.Show(_txtHelper.getText("msgConfirmConfig"),
                                _txtHelper.getText("titConfirmAsk"), System.Windows.Forms.MessageBoxButtons.YesNo,
                                System.Windows.Forms.MessageBoxIcon.Question) != System.Windows.Forms.DialogResult.Yes)
            {
                return;
            }

            XmlDocument pxmlAdxAdminRequest = new XmlDocument();
            // Skeleton of the setconfig request; the data element receives one child per
            // parameter.
            pxmlAdxAdminRequest.LoadXml("<x3webadmin><request id=\"" +
                    "setconfig" + "\"><data/></request></x3webadmin>");
            XmlNode request_dataXmlNode = pxmlAdxAdminRequest.SelectSingleNode("/x3webadmin/request/data");

            #region On récupère les informations du modules renseignées dans les paramètres de requête
            string[] paramsKey = this.adxComposant1.getParamsName();
            foreach (string param in paramsKey)
            {
                // installstatus is not sent, because its own comment marks the key as
                // non-persistent. Every other parameter becomes an element named after it, so each
                // name must be a valid XML element name or CreateElement throws.
                if (param != "component.report.installstatus") //Clé non persistante
                {
                    XmlNode paramXmlNode = pxmlAdxAdminRequest.CreateElement(param);
                    paramXmlNode.InnerText = this.adxComposant1.getValue(param);
                    request_dataXmlNode.AppendChild(paramXmlNode);
                }
            }


            #endregion

            // The server name comes from ./module/component.report.servername; if that node is
            // missing, reading InnerText throws.
            Serveur serveur = ServeurProvider.getServeur(_xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText, _cfgConfig);


            // If chargeServeur returns false, the method ends without any message.
            if (_reportCtrl.chargeServeur(serveur, _cfgConfig))
            {


                string strRc;
                SadFsq sadFsq = new SadFsq(serveur, _cfgConfig);
                // The connection is opened and closed at once only to test it. Any result other
                // than CST_RESPONSE_OK is reported and stops the configuration.
                strRc = sadFsq.connect();
                sadFsq.close();
                if (strRc != AdxServeur.CST_RESPONSE_OK)
                {
                    _reportScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                    MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRc,
                        _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return;
                }

                ReportConfigurator configurator = new ReportConfigurator(
                        _xmlReportServer,
                        "setconfig",
                        pxmlAdxAdminRequest,
                        null,
                        _reportCtrl,
                        _cfgConfig);
                AdxFrmProgress frmProgress = new AdxFrmProgress(configurator, _cfgConfig);

                // ShowDialog blocks until the progress form closes. Its trace is then written to
                // the module trace only when that helper differs from the global trace.
                frmProgress.ShowDialog();

                if (_traceHelper != Config.GLOBALTRACE)
                {
                    _traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                }
                // Removes the cached getconfig child before the scope pane reloads the server.
                if (_xmlReportServer.DocumentElement.SelectSingleNode("./getconfig") != null)
                {
                    _xmlReportServer.DocumentElement.RemoveChild(_xmlReportServer.DocumentElement.SelectSingleNode("./getconfig"));
                }
                _reportScopePane.loadReportServer(_xmlReportServer);
                // Clears the modified flag before refresh reloads and relaunches the panel.
                _bHasModif = false;
                // Pas d'arguments à la méthode refresh_ButtonClick
                refresh_ButtonClick(null, null);
            }
        }

        /// <summary>
        /// Returns false only when a solutions list is obtained and holds no solution element. A
        /// failed chargeServeur, a failed connection or a request error all leave the default true.
        /// </summary>
        protected bool reportStillpublish()
        {
            bool rc = true;

            Serveur serveur = ServeurProvider.getServeur(_xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText, _cfgConfig);

            if (_reportCtrl.chargeServeur(serveur, _cfgConfig))
            {
                SadFsq sadFsq = new SadFsq(serveur, _cfgConfig);

                string err = sadFsq.connect();
                if (err != AdxServeur.CST_RESPONSE_OK)
                {
                    _reportScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                    MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + err,
                        _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                else
                {
                    _reportScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgReportVerifPublish"));

                    XmlDocument xmlAdxSols = null;
                    // A cached getadxsols node is reused: its x3webadmin element is imported into
                    // a new document and the result is treated as "OK". Otherwise the controller
                    // sends a getadxsols request over the open connection.
                    if (_xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") != null)
                    {
                        xmlAdxSols = new XmlDocument();
                        xmlAdxSols.AppendChild(xmlAdxSols.ImportNode(_xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols/x3webadmin"), true));
                        err = "OK";
                    }
                    else
                    {
                        err = _reportCtrl.AdxAdminRequest(_xmlReportServer, sadFsq, _reportCtrl.getXmlRequest(_xmlReportServer, "getadxsols"), out xmlAdxSols);
                    }

                    if (err == "OK")
                    {
                        // A fresh reply is cached under getadxsols, so later calls reuse it
                        // instead of sending the request again.
                        if (_xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") == null)
                        {
                            XmlNode adxSolsXmlNode = _xmlReportServer.CreateElement("getadxsols");
                            adxSolsXmlNode.AppendChild(_xmlReportServer.ImportNode(xmlAdxSols.DocumentElement, true));
                            _xmlReportServer.DocumentElement.AppendChild(adxSolsXmlNode);
                        }
                        XmlNodeList solutions = xmlAdxSols.SelectNodes("/x3webadmin/reply/data/solutions/solution");
                        // Example: a reply with zero /x3webadmin/reply/data/solutions/solution
                        // nodes makes rc false; one or more keeps it true.
                        if (solutions.Count == 0)
                        {
                            rc = false;
                        }
                    }
                    else
                    {
                        _reportScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(_txtHelper.getText("errGetAdxSol") + "\r\n" + err,
                            _txtHelper.getText("errGetAdxSol"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }


                    _reportScopePane.Console.FastDialog.closeAlert();

                    sadFsq.close();
                }
            }
            return rc;
        }

        /// <summary>
        /// Only Yes proceeds; No and Cancel both do nothing. The flow mirrors configure, but sends
        /// a resetcomponent request built by the controller.
        /// </summary>
        protected virtual void unconfigure()
        {
            if ((MessageBox.Show(_txtHelper.getText("msgDeconfReport"), _txtHelper.getText("titWebDeconfProgress"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)) == DialogResult.Yes)
            {

                Serveur serveur = ServeurProvider.getServeur(_xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText, _cfgConfig);

                if (_reportCtrl.chargeServeur(serveur, _cfgConfig))
                {

                    string strRc;

                    SadFsq sadFsq = new SadFsq(serveur, _cfgConfig);

                    strRc = sadFsq.connect();
                    sadFsq.close();

                    if (strRc != AdxServeur.CST_RESPONSE_OK)
                    {
                        _reportScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                        MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRc,
                            _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        return;
                    }

                    ReportConfigurator configurator = new ReportConfigurator(
                            _xmlReportServer,
                            "resetcomponent",
                            _reportCtrl.getXmlRequest(_xmlReportServer, "resetcomponent"),
                            null,
                            _reportCtrl,
                            _cfgConfig);
                    AdxFrmProgress frmProgress = new AdxFrmProgress(configurator, _cfgConfig);
                    // Gives the progress form the unconfigure title.
                    frmProgress.StrTitre = _txtHelper.getText("titReportDeconfProgress");

                    frmProgress.ShowDialog();

                    if (_traceHelper != Config.GLOBALTRACE)
                    {
                        _traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                    }

                    // Same cleanup as after configure: remove the cached getconfig node, reload
                    // the server, clear the modified flag and refresh.
                    if (_xmlReportServer.DocumentElement.SelectSingleNode("./getconfig") != null)
                    {
                        _xmlReportServer.DocumentElement.RemoveChild(_xmlReportServer.DocumentElement.SelectSingleNode("./getconfig"));
                    }
                    _reportScopePane.loadReportServer(_xmlReportServer);
                    _bHasModif = false;
                    // Pas d'arguments à la méthode refresh_ButtonClick
                    refresh_ButtonClick(null, null);
                }


            }
        }

        protected void unconfigure_ButtonClick(object sender, System.EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            bool bForce = false;
            // Force reset is on only when the configuration contains the module key and its value,
            // lowercased, equals "true". For example, "True" enables it and "yes" does not.
            if (this._cfgConfig.containsKey(this._cfgConfig.getModuleParameter(ReportCST.CST_MODULE_REPORT_FORCERESET_ENABLED_KEY))
                && this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ReportCST.CST_MODULE_REPORT_FORCERESET_ENABLED_KEY)).ToLower() == "true")
            {
                bForce = true;
            }

            // Only an install status of "active", in any letter case, goes further; any other
            // status returns silently. A missing installstatus node throws.
            if (_xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.installstatus").InnerText.ToLower() != "active")
            {
                return;
            }

            // With force-reset enabled, removal runs without checking the publications; without
            // it, reportStillpublish is queried once, so a failed lookup counts as still publishing.
            if (bForce)
            {
                this.unconfigure();
            }
            else
            {
                if (this.reportStillpublish())
                {
                    MessageBox.Show(_txtHelper.getText("errReportStillPublish"),
                        _txtHelper.getText("titDeconfAbort"));
                    return;
                }
                else
                {
                    this.unconfigure();
                }
            }

        }

        /**
         * Méthode en charge de rafraîchir les données du serveur.
         */
        protected override void refresh_ButtonClick(object sender, System.EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // If the scope pane fails to reload the server, the panel is not refreshed.
            if (_reportScopePane.loadReportServer(_xmlReportServer))
            {
                this.load();
                this.launch();
            }
        }

        protected virtual void AdxComposant_ValueChanged(Object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // Set on any edit; configure and unconfigure clear it after they finish.
            _bHasModif = true;
        }

        public void HelpEdit(object sender, System.EventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // When the help resource is not found, getResource returns null and nothing happens.
            BeldeLix.Console.Resources.Help.HelpObject helper = (BeldeLix.Console.Resources.Help.HelpObject) RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
            if(helper != null)
            {
                // A new Button is passed as the control argument to ShowHelpTopic.
                Button bouton = new Button();
                helper.ShowHelpTopic(bouton, "CONSOLE/SRVEDIT.htm");
            }
        }




        #endregion

    }
}
