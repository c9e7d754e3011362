/*
 * Edits the database, application and main runtime components of one solution in three stacked
 * panes, and runs the remote actions that configure, save or drop them. load() binds each pane to
 * a datatype lookup chosen by the database type and sets titles and icons. launch() sizes the
 * panes, fills them from the XML of the stored components, and flags changes and stopped database
 * services. The value-change handler marks the panel modified and runs remote lookups for some
 * parameters. The menu and toolbar handlers build updated components by overlaying pane values
 * onto copies of the stored ones, push them to the servers or pass their XML to configurators
 * shown in a progress dialog, and then refresh the screen.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using System.Reflection;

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
using BeldeLix.Console.Solution.Configurators;
using BeldeLix.Console.Solution.Forms;
using BeldeLix.Console.Traces;
using log4net;
using ZALTALIA = CompatModule.ZALTALIA;

namespace BeldeLix.Console.Solution.ResultPanes {
    /// <summary>
    /// Relies on members it does not declare, such as _adxSolution, _solutionCtrl, _txtHelper,
    /// _cfgConfig, _traceHelper, _solutionScopePane, _bHasModif, panel1, panel2 and label3. Its two
    /// builder overrides fill _actionMenu and _actionToolBar. Each pane below works on its own
    /// component, and _adxSolution keeps the stored values that the panes are compared with and
    /// overlaid onto.
    /// </summary>
    public class SolutionMainPanel : SolutionPanelBase, IModuleResultPane {
        /// <summary>
        /// Sits between the database and application panes. launch() sets its SplitPosition to give
        /// the database pane one third of the usable height.
        /// </summary>
        private System.Windows.Forms.Splitter splitter1;
        /// <summary>
        /// Sits between the application and main runtime panes. launch() sets its SplitPosition to
        /// the same third as the first splitter.
        /// </summary>
        private System.Windows.Forms.Splitter splitter2;
        /// <summary>
        /// Pane for the database component. Its values feed getUpdatedDatabaseComponent and the
        /// checks in verifDatabaseParamsOracle and verifDatabaseParamsSQLServer, and those checks
        /// can also write default directories back into it.
        /// </summary>
        private ObdelixComposant adxCompDatabase;
        /// <summary>
        /// Pane for the application component. Its installstatus and apachedir values decide which
        /// configuration actions are allowed.
        /// </summary>
        private ObdelixComposant adxCompApplication;
        /// <summary>
        /// Pane for the main runtime component. It is the only pane with a before-change guard, and
        /// it fills the rest of panel2 below the other two.
        /// </summary>
        private ObdelixComposant adxCompMainRuntime;

        /// <summary>
        /// One logger for the type. Most methods below log their own name at Info level through
        /// reflection, and only when Info is enabled, so the reflection cost is paid only then.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Builds the controls only. No solution is bound and no change handlers are attached, so
        /// edits in the panes raise nothing this panel handles.
        /// </summary>
        public SolutionMainPanel() : base() {
            InitializeComponent();
        }

        /// <summary>
        /// Hands the module, solution and config to the base constructor, builds the controls and
        /// then subscribes the change handlers. The panes stay empty until load() and launch() are
        /// called.
        /// </summary>
        public SolutionMainPanel(ModuleSolution pmodSolution, IAdxSolution padxSol, Config pConfig)
            : base(pmodSolution, padxSol, pConfig) {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled) {
                // Concatenates the ToString() text of each argument. A null argument shows as an
                // empty value between the quotes.
                log.Debug("[pmodSolution=\"" + pmodSolution + "\",padxSol=\"" + padxSol + "\",pConfig=\"" + pConfig + "\"]");
            }


            // Must run before the subscriptions below, because it creates the three pane objects.
            // Subscribing first would dereference null fields.
            InitializeComponent();

            // Sets the section label text before the handlers are attached, so it is not treated
            // as an edit.
            this.label3.Text = this._txtHelper.getText("tbcDataAppli");
            
            // All three panes share one handler. It tells the edits apart by e.PropertyName alone
            // and never reads the sender, so parameter names must not repeat across panes in a way
            // the branches would confuse.
            this.adxCompDatabase.ValueChanged += new System.ComponentModel.PropertyChangedEventHandler(this.AdxComposant_ValueChanged);
            this.adxCompApplication.ValueChanged += new System.ComponentModel.PropertyChangedEventHandler(this.AdxComposant_ValueChanged);
            this.adxCompMainRuntime.ValueChanged += new System.ComponentModel.PropertyChangedEventHandler(this.AdxComposant_ValueChanged);
            // Only the main runtime pane has a before-change guard, which is used for the service
            // password.
            this.adxCompMainRuntime.BeforeValueChanged += new System.ComponentModel.CancelEventHandler(this.AdxComposant_BeforeValueChanged);
        }


        /// <summary>
        /// Creates the splitters and panes and docks them in panel2. With Top docking, the control
        /// added last is docked first and sits highest, so the reverse Add order gives, from the
        /// top: database at y=0, splitter1 at 144, application at 147, splitter2 at 291, and the
        /// Fill-docked main runtime from 294 down.
        /// </summary>
        private void InitializeComponent() {
            this.adxCompDatabase = new BeldeLix.Console.CommonControls.ObdelixComposant();
            this.splitter1 = new System.Windows.Forms.Splitter();
            this.adxCompApplication = new BeldeLix.Console.CommonControls.ObdelixComposant();
            this.splitter2 = new System.Windows.Forms.Splitter();
            this.adxCompMainRuntime = new BeldeLix.Console.CommonControls.ObdelixComposant();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel2
            // 
            this.panel2.AutoScroll = true;
            this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.panel2.DockPadding.All = 3;
            this.panel2.Controls.Add(this.adxCompMainRuntime);
            this.panel2.Controls.Add(this.splitter2);
            this.panel2.Controls.Add(this.adxCompApplication);
            this.panel2.Controls.Add(this.splitter1);
            this.panel2.Controls.Add(this.adxCompDatabase);
            // 
            // adxCompDatabase
            // 
            this.adxCompDatabase.Dock = System.Windows.Forms.DockStyle.Top;
            this.adxCompDatabase.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.adxCompDatabase.Location = new System.Drawing.Point(0, 0);
            this.adxCompDatabase.Name = "adxCompDatabase";
            this.adxCompDatabase.Size = new System.Drawing.Size(580, 144);
            this.adxCompDatabase.TabIndex = 0;
            this.adxCompDatabase.Title = "label1";
            // 
            // splitter1
            // 
            this.splitter1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.splitter1.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitter1.Location = new System.Drawing.Point(0, 144);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(580, 3);
            this.splitter1.TabIndex = 1;
            this.splitter1.TabStop = false;
            // 
            // adxCompApplication
            // 
            this.adxCompApplication.Dock = System.Windows.Forms.DockStyle.Top;
            this.adxCompApplication.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.adxCompApplication.Location = new System.Drawing.Point(0, 147);
            this.adxCompApplication.Name = "adxCompApplication";
            this.adxCompApplication.Size = new System.Drawing.Size(580, 144);
            this.adxCompApplication.TabIndex = 2;
            this.adxCompApplication.Title = "label1";
            // 
            // splitter2
            // 
            this.splitter2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.splitter2.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitter2.Location = new System.Drawing.Point(0, 291);
            this.splitter2.Name = "splitter2";
            this.splitter2.Size = new System.Drawing.Size(580, 3);
            this.splitter2.TabIndex = 3;
            this.splitter2.TabStop = false;
            // 
            // adxCompMainRuntime
            // 
            this.adxCompMainRuntime.Dock = System.Windows.Forms.DockStyle.Fill;
            this.adxCompMainRuntime.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.adxCompMainRuntime.Location = new System.Drawing.Point(0, 294);
            this.adxCompMainRuntime.Name = "adxCompMainRuntime";
            this.adxCompMainRuntime.Size = new System.Drawing.Size(580, 138);
            this.adxCompMainRuntime.TabIndex = 4;
            this.adxCompMainRuntime.Title = "label1";
            // 
            // SolutionMainPanel
            // 
            this.Name = "SolutionMainPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Builds the context-menu entries from localized text keys and icons fetched through
        /// RessourceHelper. The "as Icon" cast yields null when the resource is not an Icon, so an
        /// entry can end up with no image. The order of the final array, not the order of
        /// declaration, sets the order of the menu.
        /// </summary>
        protected override void constructActionMenu() {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Shares Save_ButtonClick with the toolbar Save button, so both follow the same save
            // and refresh path.
            CMenuEntry save = new CMenuEntry(this._txtHelper.getText("btnSaveSolution"),
                                       BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                        SolutionCST.CST_ICO_SAVE,
                                                                                        this._cfgConfig) as Icon,
                                       new System.EventHandler(this.Save_ButtonClick));

            // A separator is an entry built with no arguments and with Separator set. It carries
            // no handler.
            CMenuEntry separatorConfig = new CMenuEntry();
            separatorConfig.Separator = true;

            // Uses the text key "btnData", while the toolbar button for the same
            // ConfigDatabase_ButtonClick handler uses "btnConfigData", so the two captions can
            // differ.
            CMenuEntry configData = new CMenuEntry(this._txtHelper.getText("btnData"),
                                       BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                        SolutionCST.CST_ICO_DATABASE,
                                                                                        this._cfgConfig) as Icon,
                                       new System.EventHandler(this.ConfigDatabase_ButtonClick));

            CMenuEntry configAppli = new CMenuEntry(this._txtHelper.getText("btnAppli"),
                           BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                            SolutionCST.CST_ICO_APPLICATION,
                                                                            this._cfgConfig) as Icon,
                           new System.EventHandler(this.ConfigAppli_ButtonClick));

            // The HTTP action refuses BI solutions and inactive applications inside its handler,
            // so the entry is always shown.
            CMenuEntry configHTTP = new CMenuEntry(this._txtHelper.getText("btnConfHttp"),
                       BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                        SolutionCST.CST_ICO_HTTP,
                                                                        this._cfgConfig) as Icon,
                       new System.EventHandler(this.ConfigHTTP_ButtonClick));

            CMenuEntry separatorDeconf = new CMenuEntry();
            separatorDeconf.Separator = true;


            // Unconfiguring removes the solution from the module list when it succeeds. Its checks
            // are in DeconfSoluton_ButtonClick, not here.
            CMenuEntry deconfSoluton = new CMenuEntry(this._txtHelper.getText("btnDeconf"),
                                                       BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                        SolutionCST.CST_ICO_UNCONFIGURE,
                                                                                                        this._cfgConfig) as Icon,
                                                       new System.EventHandler(this.DeconfSoluton_ButtonClick));

            CMenuEntry separatorHelp = new CMenuEntry();
            separatorHelp.Separator = true;

            // HelpSolution is the only public handler wired here. It ignores its sender and
            // arguments.
            CMenuEntry help = new CMenuEntry(this._txtHelper.getText("btnHelp"),
                                               BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                SolutionCST.CST_ICO_HELP,
                                                                                                this._cfgConfig) as Icon,
                                               new System.EventHandler(this.HelpSolution));

            CMenuEntry separatorRefresh = new CMenuEntry();
            separatorRefresh.Separator = true;

            // Shares refresh_ButtonClick with the toolbar Refresh button.
            CMenuEntry refresh = new CMenuEntry(this._txtHelper.getText("btnRefresh"),
                                               BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                SolutionCST.CST_ICO_REFRESH,
                                                                                                this._cfgConfig) as Icon,
                                               new System.EventHandler(this.refresh_ButtonClick));


            // Final menu order: save, separator, database, application, HTTP, separator,
            // unconfigure, separator, refresh, help. separatorHelp sits before refresh, and help
            // comes last with no separator between them.
            this._actionMenu = new CMenuEntry[] { save, separatorConfig, configData, configAppli, configHTTP, separatorDeconf, deconfSoluton, separatorHelp, refresh, help };
        }

        /// <summary>
        /// Mirrors the action menu with the same handlers and icons. Tooltip and caption texts come
        /// from separate keys ("tip..." and "btn..."), and the keys for the application and
        /// unconfigure captions differ from the ones the menu uses.
        /// </summary>
        protected override void contructActionToolBar() {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            CToolBarButton save = new CToolBarButton(BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                     SolutionCST.CST_ICO_SAVE,
                                                                                                     this._cfgConfig) as System.Drawing.Icon,
                                                      new System.EventHandler(this.Save_ButtonClick));
            // Sets both a tooltip and a caption. Refresh and Help below get only a tooltip, so
            // they show no text.
            save.ToolTipText = this._txtHelper.getText("tipSaveSolution");
            save.Text = this._txtHelper.getText("btnSaveSolution");

            CToolBarButton separatorConfig = new CToolBarButton();
            separatorConfig.Separator = true;

            CToolBarButton configData = new CToolBarButton(BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                     SolutionCST.CST_ICO_DATABASE,
                                                                                                     this._cfgConfig) as System.Drawing.Icon,
                                                      new System.EventHandler(this.ConfigDatabase_ButtonClick));
            configData.ToolTipText = this._txtHelper.getText("tipConfigData");
            // Uses "btnConfigData", while the menu uses "btnData" for the same action.
            configData.Text = this._txtHelper.getText("btnConfigData");

            CToolBarButton configAppli = new CToolBarButton(BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                     SolutionCST.CST_ICO_APPLICATION,
                                                                                                     this._cfgConfig) as System.Drawing.Icon,
                                                      new System.EventHandler(this.ConfigAppli_ButtonClick));
            configAppli.ToolTipText = this._txtHelper.getText("tipAppliMain");
            // Uses "btnAppliMain", while the menu uses "btnAppli".
            configAppli.Text = this._txtHelper.getText("btnAppliMain");

            CToolBarButton configHTTP = new CToolBarButton(BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                          SolutionCST.CST_ICO_HTTP,
                                                                                                          this._cfgConfig) as System.Drawing.Icon,
                                                          new System.EventHandler(this.ConfigHTTP_ButtonClick));
            configHTTP.ToolTipText = this._txtHelper.getText("tipConfHttp");
            configHTTP.Text = this._txtHelper.getText("btnConfHttp");

            CToolBarButton separatorDeconf = new CToolBarButton();
            separatorDeconf.Separator = true;

            CToolBarButton deconfSoluton = new CToolBarButton(BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                     SolutionCST.CST_ICO_UNCONFIGURE,
                                                                                                     this._cfgConfig) as System.Drawing.Icon,
                                                      new System.EventHandler(this.DeconfSoluton_ButtonClick));
            deconfSoluton.ToolTipText = this._txtHelper.getText("tipDeconfSolution");
            // Uses "btnDeconfSolution", while the menu uses "btnDeconf".
            deconfSoluton.Text = this._txtHelper.getText("btnDeconfSolution");

            CToolBarButton separatorRefresh = new CToolBarButton();
            separatorRefresh.Separator = true;

            CToolBarButton refresh = new CToolBarButton(BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                     SolutionCST.CST_ICO_REFRESH,
                                                                                                     this._cfgConfig) as System.Drawing.Icon,
                                                      new System.EventHandler(this.refresh_ButtonClick));
            // No caption is set, so the button shows only its icon.
            refresh.ToolTipText = this._txtHelper.getText("tipRefreshScreen");

            // Unlike the menu, the toolbar puts a separator between Refresh and Help. This one
            // object is never placed in the array.
            CToolBarButton separator = new CToolBarButton();
            separator.Separator = true;

            CToolBarButton help = new CToolBarButton(BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON,
                                                                                                     SolutionCST.CST_ICO_HELP,
                                                                                                     this._cfgConfig) as System.Drawing.Icon,
                                                      new System.EventHandler(this.HelpSolution));
            help.ToolTipText = this._txtHelper.getText("tipHelp");


            // Same order as the menu array. separatorRefresh sits before refresh, and help is
            // last. The separator declared just before help is not part of the array.
            this._actionToolBar = new CToolBarButton[] { save, separatorConfig, configData, configAppli, configHTTP, separatorDeconf, deconfSoluton, separatorRefresh, refresh, help };

        }

        /// <summary>
        /// Tells the base which kind of screen this is. The getter always returns SOLUTION and logs
        /// on every read.
        /// </summary>
        protected override SolutionScreenType ScreenType {
            get {
                if (log.IsInfoEnabled) {
                    log.Info(MethodBase.GetCurrentMethod().Name);
                }
                return SolutionScreenType.SOLUTION;
            }

        }

        /// <summary>
        /// Binds the panes to a datatype lookup and sets titles and icons from the stored
        /// components. It reads no parameter values, and it clears the modified flag.
        /// </summary>
        public override bool load() {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Any database type other than "ORACLE" gets the SQL Server datatype mapping.
            if (this._adxSolution.ComponentDatabase.Type == "ORACLE") {
                // The lookup picked from the database type goes to all three panes, so the
                // application and runtime panes also follow the ORACLE versus SQL datatype rules.
                this.adxCompMainRuntime.init(new ObdelixComposant.GetDatatypeDelegate(_solutionCtrl.GetDatatypeForParamOra), this._cfgConfig);
                this.adxCompDatabase.init(new ObdelixComposant.GetDatatypeDelegate(_solutionCtrl.GetDatatypeForParamOra), this._cfgConfig);
                this.adxCompApplication.init(new ObdelixComposant.GetDatatypeDelegate(_solutionCtrl.GetDatatypeForParamOra), this._cfgConfig);
            } else {
                this.adxCompMainRuntime.init(new ObdelixComposant.GetDatatypeDelegate(_solutionCtrl.GetDatatypeForParamSQL), this._cfgConfig);
                this.adxCompDatabase.init(new ObdelixComposant.GetDatatypeDelegate(_solutionCtrl.GetDatatypeForParamSQL), this._cfgConfig);
                this.adxCompApplication.init(new ObdelixComposant.GetDatatypeDelegate(_solutionCtrl.GetDatatypeForParamSQL), this._cfgConfig);
            }

            // Title and icon come from ModuleCtrl for each stored component. They are set after
            // init, so init does not overwrite them.
            this.adxCompMainRuntime.Title = ModuleCtrl.getComponentTitle(this._adxSolution.ComponentRuntimeMain, this._cfgConfig);
            this.adxCompMainRuntime.Icon = ModuleCtrl.getComponentIco(this._adxSolution.ComponentRuntimeMain, this._cfgConfig);

            this.adxCompDatabase.Title = ModuleCtrl.getComponentTitle(this._adxSolution.ComponentDatabase, this._cfgConfig);
            this.adxCompDatabase.Icon = ModuleCtrl.getComponentIco(this._adxSolution.ComponentDatabase, this._cfgConfig);

            this.adxCompApplication.Title = ModuleCtrl.getComponentTitle(this._adxSolution.ComponentApplication, this._cfgConfig);
            this.adxCompApplication.Icon = ModuleCtrl.getComponentIco(this._adxSolution.ComponentApplication, this._cfgConfig);
            

            // Loading is not a user edit, so the modified flag starts cleared.
            this._bHasModif = false;

            // Always returns true. Nothing above reports failure through the return value.
            return true;
        }

        /// <summary>
        /// Sizes the panes, loads their values and then runs the post-load checks, all inside one
        /// try block so that any failure shows a single load error box. The progress alert is
        /// reopened for each step and closed in finally.
        /// </summary>
        public override void launch() {

            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Par défaut on partage equitablement le composant
            int heigthPane = (this.panel2.Height - 6) / 3;

            // Chargement des valeurs des composants
            this.panel1.SuspendLayout();
            // heigthPane is (panel2.Height - 6) / 3, where 6 is the two 3-pixel splitters, and
            // integer division drops the remainder. Example: a height of 438 gives (438 - 6) / 3 =
            // 144 pixels each, which matches the designer sizes. The Fill-docked runtime pane
            // takes what is left.
            this.splitter1.SplitPosition = heigthPane;
            // On a Top-docked splitter, SplitPosition sets the height of the control docked just
            // above it, so this sizes the application pane.
            this.splitter2.SplitPosition = heigthPane;
            // Both positions change while layout is suspended. Resuming, invalidating with
            // children and calling PerformLayout then applies and redraws the new heights at once.
            this.panel1.ResumeLayout();
            this.panel1.Invalidate(true);
            this.panel1.PerformLayout();
            try {
                // Chargement de la base de donnée
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgLoadDatabase");
                // Each step first updates the status bar and the alert with the same text, so the
                // user sees which component is loading if the call blocks.
                this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgLoadDatabase"));
                // Fills the pane from the XML the controller returns for the stored component,
                // starting at the "/repository" node. The order of the three loads matches the
                // visual order of the panes.
                this.adxCompDatabase.chargeComponentFromXml(_solutionCtrl.getXmlValueFromComponent(this._adxSolution.ComponentDatabase), "/repository");

                // Chargement de l'application
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgLoadAppli");
                this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgLoadAppli"));
                this.adxCompApplication.chargeComponentFromXml(_solutionCtrl.getXmlValueFromComponent(this._adxSolution.ComponentApplication), "/repository");
                
                // Chargement du runtime principal
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgLoadMain");
                this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgLoadMain"));
                this.adxCompMainRuntime.chargeComponentFromXml(_solutionCtrl.getXmlValueFromComponent(this._adxSolution.ComponentRuntimeMain), "/repository");

                // Ajout de l'eventuel message de modification depuis la derniere configuration
                if (this._adxSolution.ComponentDatabase.Status == CAdxComponentStatus.ACTIVE && this.adxCompDatabase.Changed) {
                    // The warning is added only for an ACTIVE component whose pane reports Changed
                    // right after loading, before any user edit. A component that is not yet
                    // installed gets no such tip.
                    this.adxCompDatabase.AddTipMsg(ObdelixToolTip.CST_NWARN, this._txtHelper.getText("msgChangeDetect"));
                }

                if (this._adxSolution.ComponentApplication.Status == CAdxComponentStatus.ACTIVE && this.adxCompApplication.Changed) {
                    this.adxCompApplication.AddTipMsg(ObdelixToolTip.CST_NWARN, this._txtHelper.getText("msgChangeDetect"));
                }

                if (this._adxSolution.ComponentRuntimeMain.Status == CAdxComponentStatus.ACTIVE && this.adxCompMainRuntime.Changed) {
                    this.adxCompMainRuntime.AddTipMsg(ObdelixToolTip.CST_NWARN, this._txtHelper.getText("msgChangeDetect"));
                }


                // Service checks run only for an ACTIVE database. An IDLE or unconfigured database
                // is not expected to be running.
                if (this._adxSolution.ComponentDatabase.Status == CAdxComponentStatus.ACTIVE) {
                    // The service check runs only when the manual-configuration flag is absent or
                    // equals "False", ignoring case. Any other value skips the check.
                    if ((!this._adxSolution.ComponentDatabase.dictionnaryContainsKey("component.database.manualconf")) || (String.Compare(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf"), "False", true) == 0)) {
                        this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgVerifBaseRunning");
                        this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgVerifBaseRunning"));
                        // The server is looked up by the name stored on the database component.
                        // When chargeServeur returns false, the check is skipped and no tip or
                        // message is added.
                        Serveur serveurDb = ServeurProvider.getServeur(this._adxSolution.ComponentDatabase.ServerName, this._cfgConfig);
                        if (_solutionCtrl.chargeServeur(serveurDb, this._cfgConfig)) {
                            string strServiceName = "";
                            string strServiceStatut = "";
                            // The switch uses exact, case-sensitive strings. A type that matches
                            // neither case falls to the default branch, although load() already
                            // gave it the SQL datatype mapping.
                            switch (this._adxSolution.ComponentDatabase.Type) {
                                case "ORACLE":
                                    // The instance name is upper-cased before being added to the
                                    // process or service name, so the name checked is always in
                                    // upper case.
                                    string sid = this._adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.orasid").ToUpper();
                                    // The platform is compared case-insensitively here, unlike in
                                    // updateOraDbVer, which uses ==.
                                    if (String.Compare(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform"), ConfigCST.CST_UNIX, true) == 0) {
                                        // sous UNIX on verifie que le processus d'instance est actif
                                        strServiceName = "ora_pmon_" + sid;
                                    } else {
                                        // sous win32 on verifie que le service d'instance est actif
                                        strServiceName = "OracleService" + sid;
                                    }
                                    // isServiceStarted returns "OK" or a failure text. A failure
                                    // text is shown as an info tip, followed by a warning that the
                                    // base is not started.
                                    strServiceStatut = _solutionCtrl.isServiceStarted(strServiceName, serveurDb.getHostName());
                                    if (strServiceStatut != "OK") {
                                        this.adxCompDatabase.AddTipMsg(ObdelixToolTip.CST_NINFO, strServiceStatut);
                                        this.adxCompDatabase.AddTipMsg(ObdelixToolTip.CST_NWARN, this._txtHelper.getText("errAppliBaseNotStart"));
                                    }
                                    break;
                                case "SQLSERVER":
                                    // Example: an instance value "prod" gives the service name
                                    // "MSSQL$PROD" on the first try and "SQL Server (PROD)" on the
                                    // second.
                                    string instance = this._adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance").ToUpper();
                                    strServiceName = @"MSSQL$" + instance;
                                    strServiceStatut = _solutionCtrl.isServiceStarted(strServiceName, serveurDb.getHostName());
                                    // Tries the second service-name form, "SQL Server (instance)",
                                    // when the MSSQL$ form is not running. A warning is added only
                                    // when both forms fail, and both failure texts are shown.
                                    if (strServiceStatut != "OK") {
                                        strServiceName = @"SQL Server (" + instance + ")";
                                        string strEchec = strServiceStatut;
                                        strServiceStatut = _solutionCtrl.isServiceStarted(strServiceName, serveurDb.getHostName());
                                        if (strServiceStatut != "OK") {
                                            this.adxCompDatabase.AddTipMsg(ObdelixToolTip.CST_NINFO, strEchec);
                                            this.adxCompDatabase.AddTipMsg(ObdelixToolTip.CST_NINFO, strServiceStatut);
                                            this.adxCompDatabase.AddTipMsg(ObdelixToolTip.CST_NWARN, this._txtHelper.getText("errAppliBaseNotStart"));
                                        }
                                    }
                                    break;
                                default:
                                    // An unknown type gets a modal error box and a trace entry,
                                    // but no tip on the pane.
                                    MessageBox.Show(this._txtHelper.getText("errUnknowDatabaseType"), this._txtHelper.getText("msgVerifBaseRunning"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    this._traceHelper.error(this._txtHelper.getText("errUnknowDatabaseType"));
                                    break;
                            }
                        }
                    }
                }
            } catch (Exception e) {
                // The alert is closed before the error box so that it does not stay over it; the
                // finally block closes it again.
                this._solutionScopePane.Console.FastDialog.closeAlert();
                // Shows the localized load error followed by the exception message. The same text
                // goes to the trace helper.
                MessageBox.Show(this._txtHelper.getText("errLoadSolution") + "\r\n" + e.Message, this._txtHelper.getText("msgLoadSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                this._traceHelper.error(this._txtHelper.getText("errLoadSolution") + "\r\n" + e.Message);
            } finally {
                // Runs after both the normal path and the catch, so the alert is closed however
                // launch() ends.
                this._solutionScopePane.Console.FastDialog.closeAlert();
            }
        }

        /// <summary>
        /// Detects the version for the ORACLE type by running the sqlplus command on the database
        /// server and reading the version from its banner, then writes dbver and dbsver into the
        /// database pane. Called from the value-change handler when dbhome changes. Each failure
        /// after connecting closes the connection and the alert before its error box and then
        /// returns. If chargeServeur fails, nothing is shown.
        /// </summary>
        private void updateOraDbVer() {
            Serveur serveurDb = ServeurProvider.getServeur(this._adxSolution.ComponentDatabase.ServerName, this._cfgConfig);
            if (_solutionCtrl.chargeServeur(serveurDb, this._cfgConfig)) {
                this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgGetDBVer"));
                // Opens a remote session on the database server. The same connection object is
                // used for the file check, the script upload, the command run and the delete
                // below.
                SadFsq connectBase = new SadFsq(serveurDb, this._cfgConfig);
                if (connectBase.connect() == AdxServeur.CST_RESPONSE_OK) {
                    // Uses the dbhome value now in the pane, which is the value that raised the
                    // change, not the saved one.
                    string strOraHome = this.adxCompDatabase.getValue("database.software.dbhome");
                    string strSep = null;
                    // The platform comparison here is exact and case-sensitive, unlike the
                    // case-insensitive check in launch(). A platform value in a different case is
                    // treated as Win32 here.
                    if (this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform") == ConfigCST.CST_UNIX) {
                        strSep = ConfigCST.CST_UNIX_SEP;
                    } else {
                        strSep = ConfigCST.CST_WIN32_SEP;
                    }

                    // Writes a one-line "exit" script so that sqlplus quits at once after printing
                    // its banner, and the version can then be read from stdout.
                    string strSqlFile = connectBase.StrAdxDirTmp + strSep + "exit.sql";
                    // The sqlplus path is built from the dbhome value entered in the panel, not
                    // from the saved component. The ".exe" suffix is added only when the separator
                    // is the Win32 one.
                    string strSqlplus = strOraHome + strSep + "bin" + strSep + "sqlplus";
                    // With dbhome H and separator S, the path is H S "bin" S "sqlplus", plus
                    // ".exe" only when S equals CST_WIN32_SEP.
                    if (strSep == ConfigCST.CST_WIN32_SEP) {
                        strSqlplus += ".exe";
                    }

                    // "/nolog" starts sqlplus without logging in, and "@" runs the uploaded
                    // script, which only contains "exit".
                    string strSqlplusCmd = strSqlplus + " /nolog @" + strSqlFile;

                    // Checks that the executable exists first, so a wrong dbhome is reported with
                    // the full path it tried.
                    string strResult = connectBase.isFileExist(strSqlplus);
                    if (strResult != AdxServeur.CST_RESPONSE_OK) {
                        connectBase.close();
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + strSqlplus, this._txtHelper.getText("titGetDBVer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        this._traceHelper.error(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + strSqlplus);
                        return;
                    }

                    // Uploads the one-word script into the server's temporary directory, at the
                    // path built above.
                    strResult = connectBase.putFile(strSqlFile, "exit");
                    if (strResult != AdxServeur.CST_RESPONSE_OK) {
                        connectBase.close();
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(this._txtHelper.getText("errCantGetDBVer") + "\r\n@exit.sql", this._txtHelper.getText("titGetDBVer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        this._traceHelper.error(this._txtHelper.getText("errCantGetDBVer") + "\r\n@exit.sql");
                        return;
                    }


                    string strCmdOut = "";
                    string strCmdError = "";
                    // Compares the platform with == again, so a lower-case platform value takes
                    // the Win32 form of the command.
                    if (this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform") == ConfigCST.CST_UNIX) {
                        // ORACLE_HOME must be set in the same command as sqlplus for it to run.
                        // Unix chains with ";" and Win32 with a line break.
                        strResult = connectBase.runCmd("export ORACLE_HOME=" + strOraHome + ";" + strSqlplusCmd, out strCmdOut, out strCmdError);
                    } else {
                        strResult = connectBase.runCmd("set ORACLE_HOME=" + strOraHome + "\r\n" + strSqlplusCmd, out strCmdOut, out strCmdError);
                    }
                    // Any text on stderr counts as a failure, even when the command status is OK.
                    if (strResult != AdxServeur.CST_RESPONSE_OK || (strCmdError != "")) {
                        connectBase.close();
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + strCmdError, this._txtHelper.getText("titGetDBVer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        this._traceHelper.error(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + strCmdError);
                        return;
                    }

                    // Deletes the temporary script once the command has run cleanly, before the
                    // banner is parsed.
                    connectBase.delFile(strSqlFile);

                    // Versions are matched by substring, checked in order, against the sqlplus
                    // banner. An output holding none of 9.2, 10.2, 11.1 or 11.2 is reported as a
                    // failure, and dbver and dbsver stay unchanged.
                    if (strCmdOut.IndexOf("9.2") != -1) {
                        this.adxCompDatabase.setValue("database.software.dbver", "9");
                        this.adxCompDatabase.setValue("database.software.dbsver", "2");
                    } else if (strCmdOut.IndexOf("10.2") != -1) {
                        this.adxCompDatabase.setValue("database.software.dbver", "10");
                        this.adxCompDatabase.setValue("database.software.dbsver", "2");
                    } else if (strCmdOut.IndexOf("11.1") != -1) {
                        this.adxCompDatabase.setValue("database.software.dbver", "11");
                        this.adxCompDatabase.setValue("database.software.dbsver", "1");
                    } else if (strCmdOut.IndexOf("11.2") != -1) {
                        this.adxCompDatabase.setValue("database.software.dbver", "11");
                        this.adxCompDatabase.setValue("database.software.dbsver", "2");
                    } else {
                        connectBase.close();
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + strCmdOut, this._txtHelper.getText("titGetDBVer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        this._traceHelper.error(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + strCmdOut);
                        return;
                    }
                    // Closes the connection on the success path. Every failure branch above closes
                    // it before returning.
                    connectBase.close();
                } else {
                    this._solutionScopePane.Console.FastDialog.closeAlert();
                    // The connection failure is reported with the fixed suffix ERR_CONNECT after
                    // the localized message.
                    MessageBox.Show(this._txtHelper.getText("errCantGetDBVer") + "\r\nERR_CONNECT", this._txtHelper.getText("titGetDBVer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    this._traceHelper.error(this._txtHelper.getText("errCantGetDBVer") + "\r\nERR_CONNECT");
                }
            }
        }

        /// <summary>
        /// Runs before the runtime pane applies an edit, and setting e.Cancel vetoes that edit.
        /// SelectedParam names the parameter about to change, and the service user is read from the
        /// pane, not from the saved component.
        /// </summary>
        protected virtual void AdxComposant_BeforeValueChanged(object sender, System.ComponentModel.CancelEventArgs e) {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Cancels editing of the service password while the service account is localsystem,
            // compared without regard to case. The matching handler blanks the password when the
            // account is changed to localsystem.
            if ((this.adxCompMainRuntime.SelectedParam == "runtime.login.adxservicepwd") &&
                (String.Compare(this.adxCompMainRuntime.getValue("runtime.login.adxserviceusr"), "localsystem", true) == 0)) {
                // Cancels only that single edit. Other parameters and other service users pass
                // through unchanged.
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Handles every edit from all three panes. It marks the panel modified and then runs at
        /// most one branch chosen by the property name: a dbhome change looks up the database
        /// version, apachedir gives a change warning, the service user clears the password, and
        /// orasid checks whether the SID is already in use.
        /// </summary>
        protected virtual void AdxComposant_ValueChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Set before any branch, so every edit counts as a modification even when a branch
            // below throws or fails.
            _bHasModif = true;

            // bool.Parse throws when manualconf is empty or is not "True" or "False". This
            // condition is evaluated first for every property change, so a bad value stops the
            // whole handler.
            if (!bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf")) && e.PropertyName == "database.software.dbhome") {
                // The ORACLE type uses the sqlplus banner in updateOraDbVer. Any other type
                // matches the entered dbhome against the client list the controller returns.
                if (this._adxSolution.ComponentDatabase.Type == "ORACLE") {
                    updateOraDbVer();
                } else {
                    // The server comes from the stored component's ServerName. If chargeServeur
                    // fails, no alert or message is shown.
                    Serveur serveurDb = ServeurProvider.getServeur(this._adxSolution.ComponentDatabase.ServerName, this._cfgConfig);
                    if (_solutionCtrl.chargeServeur(serveurDb, this._cfgConfig)) {
                        // The alert opened here is closed by the final closeAlert at the end of
                        // the handler, or earlier on a failure.
                        this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgGetDBVer"));
                        SadFsq connectBase = new SadFsq(serveurDb, this._cfgConfig);
                        if (connectBase.connect() == AdxServeur.CST_RESPONSE_OK) {
                            // Filled by SqlClientPath. Its keys are read below as version strings.
                            Hashtable lstClient = new Hashtable();
                            // v is CST_RESPONSE_OK or a failure text, and the failure text is
                            // shown in the error box.
                            string v = _solutionCtrl.SqlClientPath(connectBase, lstClient, this._cfgConfig);

                            if (v == AdxServeur.CST_RESPONSE_OK) {
                                foreach (string strVer in lstClient.Keys) {
                                    // Tests whether each detected client key contains the entered
                                    // dbhome value as a substring. An empty dbhome matches every
                                    // key.
                                    if (strVer.IndexOf(this.adxCompDatabase.getValue(e.PropertyName)) != -1) {
                                        // Keeps the text before the first dot of a matching client
                                        // key as the major version. Example: a key "10.0" gives
                                        // dbver "10". If several keys contain the dbhome value,
                                        // the last one enumerated wins, and Hashtable order is
                                        // unspecified. A key with no dot makes IndexOf return -1,
                                        // and Substring then throws.
                                        this.adxCompDatabase.setValue("database.software.dbver", strVer.Substring(0, strVer.IndexOf('.')));
                                    }
                                }

                            } else {
                                this._solutionScopePane.Console.FastDialog.closeAlert();
                                MessageBox.Show(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + v, this._txtHelper.getText("titGetDBVer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                                this._traceHelper.error(this._txtHelper.getText("errCantGetDBVer") + "\r\n" + v);
                            }
                            // Closes the connection whether or not the client list was read.
                            connectBase.close();
                        } else {
                            this._solutionScopePane.Console.FastDialog.closeAlert();
                            // The connection failure uses the fixed suffix ERR_CAN_CONNECT, unlike
                            // updateOraDbVer, which uses ERR_CONNECT.
                            MessageBox.Show(this._txtHelper.getText("errCantGetDBVer") + "\r\nERR_CAN_CONNECT", this._txtHelper.getText("titGetDBVer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            this._traceHelper.error(this._txtHelper.getText("errCantGetDBVer") + "\r\nERR_CAN_CONNECT");
                        }
                    }
                }
            } else if (e.PropertyName == "application.http.apachedir") {
                // Warns only when the application is already active, a previous web-server
                // directory was saved, and the new trimmed value differs from it. A first
                // assignment on an active application gives no warning.
                if ((this.adxCompApplication.getValue("component.application.installstatus").ToUpper() == "ACTIVE") && (this._adxSolution.ComponentApplication.dictionnaryGet("application.http.apachedir").Trim() != "") && (this._adxSolution.ComponentApplication.dictionnaryGet("application.http.apachedir").Trim() != this.adxCompApplication.getValue("application.http.apachedir").Trim())) {
                    // Warns only. The new directory stays in the pane and is kept on save.
                    MessageBox.Show(this._txtHelper.getText("warnHttpdChanged"), this._txtHelper.getText("titHttpdChanged"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    this._traceHelper.warning(this._txtHelper.getText("warnHttpdChanged"));
                }
            } else if (e.PropertyName == "runtime.login.adxserviceusr") {
                // A localsystem service account has no password, so the stored password is cleared
                // to stay consistent with the before-change guard.
                if (String.Compare(this.adxCompMainRuntime.getValue("runtime.login.adxserviceusr"), "localsystem", true) == 0) {
                    // Blanks the password in the pane only, and only when the new user equals
                    // "localsystem" ignoring case. Other users keep the password already entered.
                    this.adxCompMainRuntime.setValue("runtime.login.adxservicepwd", "");
                }

            } else if (!bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf")) && e.PropertyName == "database.adonix.orasid") {
                // The SID check runs only when manualconf parses as False. A bad manualconf value
                // would already have thrown in the first branch test.
                Serveur serveurDb = ServeurProvider.getServeur(this._adxSolution.ComponentDatabase.ServerName, this._cfgConfig);
                if (_solutionCtrl.chargeServeur(serveurDb, this._cfgConfig)) {
                    this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgVerifSid"));
                    SadFsq connectBase = new SadFsq(serveurDb, this._cfgConfig);
                    if (connectBase.connect() == AdxServeur.CST_RESPONSE_OK) {
                        // Win32 is the default: "net start" lists running services, which are
                        // searched for "OracleService" + SID. On a Unix platform, the command is
                        // replaced with "ps -ef | grep ora_pmon_" and the pmon process name is
                        // searched for instead.
                        string osid = "OracleService" + this.adxCompDatabase.getValue(e.PropertyName);
                        string cmdService = "net start";
                        bool isExist = false;

                        // Reads the platform from the connection's PlateForm, not from the
                        // component's platform parameter as launch() and updateOraDbVer do.
                        if (connectBase.PlateForm == ConfigCST.CST_UNIX) {
                            cmdService = "ps -ef | grep ora_pmon_";
                            osid = "ora_pmon_" + this.adxCompDatabase.getValue(e.PropertyName);
                        }
                        string strResult = null;
                        string strCmdOut;
                        string strCmdErr;
                        // Output and error text are captured in one call, so the connection can be
                        // closed right after.
                        strResult = connectBase.runCmd(cmdService, out strCmdOut, out strCmdErr);
                        connectBase.close();
                        if ((strResult != AdxServeur.CST_RESPONSE_OK) || (strCmdErr != "")) {
                            connectBase.close();
                            this._solutionScopePane.Console.FastDialog.closeAlert();
                            MessageBox.Show(this._txtHelper.getText("errVerifSid") + "\r\n" + strCmdErr, this._txtHelper.getText("titVerifSid"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            this._traceHelper.error(this._txtHelper.getText("errVerifSid") + "\r\n" + strCmdErr);
                            return;
                        }

                        // Reads the captured output line by line until Peek returns -1 at the end
                        // of the text.
                        System.IO.StringReader response = new System.IO.StringReader(strCmdOut);
                        while (response.Peek() != -1) {
                            // Trim removes the padding around each line so that EndsWith sees the
                            // name at the true end. The SID is used exactly as typed here, with no
                            // upper-casing, and EndsWith is case-sensitive.
                            string line = response.ReadLine().Trim();
                            // Matches on the end of each trimmed line. In "ps -ef" and "net start"
                            // output, the process or service name is the last field, so a line
                            // ending with the name means the SID is already in use.
                            if (line.EndsWith(osid)) {
                                isExist = true;
                                break;
                            }
                        }
                        // Closes the alert before any message box, so it does not stay above the
                        // dialog.
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        if (isExist) {
                            // The same message is shown as an error box and written as an error
                            // trace entry.
                            MessageBox.Show(this._txtHelper.getText("errVerifSidExist"), this._txtHelper.getText("titVerifSid"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            this._traceHelper.error(this._txtHelper.getText("errVerifSidExist"));
                            // Clears the SID when it is already in use. This raises ValueChanged
                            // again for the same property, and that second pass runs the check
                            // with an empty SID.
                            this.adxCompDatabase.setValue(e.PropertyName, "");
                        }
                    } else {
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(this._txtHelper.getText("errVerifSid") + "\r\nERR_CAN_CONNECT", this._txtHelper.getText("titVerifSid"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        this._traceHelper.error(this._txtHelper.getText("errVerifSid") + "\r\nERR_CAN_CONNECT");
                    }
                }
            }
            // Closes the progress alert on every path that falls through. Paths that return early
            // close it themselves first.
            this._solutionScopePane.Console.FastDialog.closeAlert();

        }

        /// <summary>
        /// Resets the modified flag and reloads the screen only when saveSolution succeeds.
        /// </summary>
        protected virtual void Save_ButtonClick(object sender, System.EventArgs e) {
            if (this.saveSolution()) {
                this._bHasModif = false;
                this.refreshSolution();
            }
        }

        /// <summary>
        /// Pushes one component into the install description held on its server. It opens an
        /// AdxAdmin session with the server's host, port, user and password, reads the description,
        /// replaces the content of the matching component and writes the whole description back.
        /// Returns true only when every step succeeds. Only the "not found" and write failures show
        /// a message; a failed server load, connect or read returns false silently.
        /// </summary>
        public virtual bool updateAdxInstalls(IAdxComponent pComp) {
            // ouverture de la connexion
            Serveur serveur = ServeurProvider.getServeur(pComp.ServerName, this._cfgConfig);
            // When the server cannot be loaded, the method returns false at the end with no
            // message and no connection opened.
            if (_solutionCtrl.chargeServeur(serveur, this._cfgConfig)) {
                AdxAdmin adxConnect = new AdxAdmin(serveur.getHostName(),
                                                        serveur.getPort(),
                                                        serveur.getUser(),
                                                        serveur.getPwd(),
                                                        this._cfgConfig);
                string strResult = adxConnect.connect();
                // Returns without closing here because the connection did not open.
                if (strResult != AdxServeur.CST_RESPONSE_OK) {
                    return false;
                }

                CAdxInstall sadInstall = null;
                // Fills sadInstall through the out parameter. It is used only when the result is
                // CST_RESPONSE_OK.
                strResult = adxConnect.getAdxInstall(out sadInstall);
                if (strResult != AdxServeur.CST_RESPONSE_OK) {
                    adxConnect.close();
                    return false;
                }

                IAdxComponent compOlder = null;
                // Matches on name, type and family together. If several components match, the last
                // one is updated.
                foreach (IAdxComponent iterComp in sadInstall.Components) {
                    if (iterComp.Name == pComp.Name &&
                        iterComp.Type == pComp.Type &&
                        iterComp.Family == pComp.Family) {
                        compOlder = iterComp;
                    }
                }
                // With no match nothing is written and the save chain in saveSolution stops.
                if (compOlder == null) {
                    MessageBox.Show(this._txtHelper.getText("errCompNotFoundAdxInstall"), this._txtHelper.getText("titAdxInstallSave"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    this._traceHelper.error(this._txtHelper.getText("errCompNotFoundAdxInstall") + " - " + pComp.Name + " - " + pComp.Type + " - " + pComp.Family);
                    adxConnect.close();
                    return false;
                }

                // Copies the edited component into the remote install description through an XML
                // round trip, then writes the whole description back.
                compOlder.fromXml(pComp.toXml());

                // Sends back the whole description, so every other component in it is written as
                // it was read.
                strResult = adxConnect.setAdxInstall(sadInstall);
                if (strResult != AdxServeur.CST_RESPONSE_OK) {
                    MessageBox.Show(this._txtHelper.getText("errPutSolution") + "\r\n" + strResult, this._txtHelper.getText("titAdxInstallSave"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    this._traceHelper.error(this._txtHelper.getText("errPutSolution") + "\r\n" + strResult);
                    adxConnect.close();
                    return false;
                }
                // Closes on success before returning true. Each failure branch after connecting
                // closes it too, except the failed connect itself.
                adxConnect.close();
                return true;
            }
            return false;
        }

        protected virtual bool saveSolution() {
            // Builds a new solution from the XML of the current one. Only the database component
            // comes from the panel; the application and main runtime edits are saved through
            // updateAdxInstalls.
            IAdxSolution solUpdated = CAdxSolutionFactory.getAdxSolutionFromType(this._adxSolution.Type, true, this._cfgConfig);
            // Copies the whole current solution through XML. The identity properties are then
            // copied again one by one, so they hold the current values whatever fromXml set.
            solUpdated.fromXml(this._adxSolution.toXml());
            solUpdated.Comment = this._adxSolution.Comment;
            solUpdated.ConfigPath = this._adxSolution.ConfigPath;
            solUpdated.Label = this._adxSolution.Label;
            solUpdated.Name = this._adxSolution.Name;
            solUpdated.Server = this._adxSolution.Server;
            solUpdated.Type = this._adxSolution.Type;

            // Only this component goes into solUpdated. The runtime and application built next
            // from the panes are pushed separately and never stored in solUpdated.
            solUpdated.ComponentDatabase = this.getUpdatedDatabaseComponent();
            IAdxComponent compMainRuntime = this.getUpdatedRuntimeComponent();
            IAdxComponent appComp = this.getUpdatedApplicationComponent();

            // The alert stays open through the three remote pushes and is closed on every return
            // path below.
            this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgSaveAdxInstallComps"));

            // Marks an installed main runtime whose values changed as MODIFIED before it is
            // pushed, so its stored state records changes since the last configuration.
            if (compMainRuntime.Status == CAdxComponentStatus.ACTIVE && this.adxCompMainRuntime.Changed) {
                compMainRuntime.Status = CAdxComponentStatus.UPDATE;
            }

            // Saves in a fixed order: application, then database, then main runtime, then the
            // solution file. The chain stops at the first failure, and earlier updates stay
            // applied. The database push is skipped when manualconf is True.
            if (this.updateAdxInstalls(appComp)) {
                // Reads manualconf from the component built from the pane. Because of
                // short-circuit ||, a True value skips the database push and moves straight to the
                // main runtime.
                if (bool.Parse(solUpdated.ComponentDatabase.dictionnaryGet("component.database.manualconf")) || this.updateAdxInstalls(solUpdated.ComponentDatabase)) {
                    if (this.updateAdxInstalls(compMainRuntime)) {
                        // Closes the alert before the solution file is written. It is closed again
                        // on both outcomes below.
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        // The controller writes the updated solution. The boolean argument is
                        // passed as true on this only call.
                        if (this._solutionCtrl.saveSolution(solUpdated, true, this._cfgConfig)) {
                            // Only the database component of the in-memory solution is replaced
                            // after a successful save.
                            this._adxSolution.ComponentDatabase = solUpdated.ComponentDatabase;
                            // Returns true only when all pushes and the file write succeeded. Only
                            // then does Save_ButtonClick clear the modified flag.
                            this._solutionScopePane.Console.FastDialog.closeAlert();
                            return true;

                        } else {
                            this._solutionScopePane.Console.FastDialog.closeAlert();
                            return false;
                        }
                    }
                }
            }

            // Reached when any updateAdxInstalls call failed. Components pushed before the failure
            // are not rolled back.
            this._solutionScopePane.Console.FastDialog.closeAlert();
            return false;
        }

        /// <summary>
        /// After a confirmation, either configures the application (adding the main runtime when it
        /// is not active) or, when the application is already active, only updates the main
        /// runtime. The pane values are used directly and nothing is saved first; the screen is
        /// refreshed after each attempt.
        /// </summary>
        protected virtual void ConfigAppli_ButtonClick(object sender, System.EventArgs e) {
            // Any answer other than Yes ends the handler without action.
            if (MessageBox.Show(this._txtHelper.getText("msgConfirmConfig"), this._txtHelper.getText("titVerifAppliParams"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes) {

                // Application configuration needs an active database with no unsaved database
                // edits.
                if (this.adxCompDatabase.getValue("component.database.installstatus").ToLower() != "active" || this.adxCompDatabase.Changed) {
                    MessageBox.Show(this._txtHelper.getText("errDBMustConfigure"), this._txtHelper.getText("titVerifAppliParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                // Status values are compared in lower case, so "ACTIVE" and "active" are treated
                // alike.
                if (this.adxCompApplication.getValue("component.application.installstatus").ToLower() != "active") {
                    ArrayList configParams = new ArrayList();

                    // bool.Parse throws if manualconf is not "True" or "False", and no handler
                    // here catches it.
                    if (bool.Parse(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf"))) {
                        // "/M" is added only when the stored database component has manualconf
                        // True. The pane's manualconf is not read here.
                        configParams.Add("/M");
                    }

                    // Always present. Example: manualconf True and an inactive runtime give the
                    // parameter list {"/M", "/valfil", "/main"}.
                    configParams.Add("/valfil");

                    // "/main" is added so that the main runtime is configured in the same run when
                    // it is not active yet.
                    if (this.adxCompMainRuntime.getValue("component.runtime.installstatus").ToLower() != "active") {
                        configParams.Add("/main");
                    }

                    // The runtime is checked first. If it fails, the application check is not run
                    // and no configuration or refresh happens.
                    if (this.verifRuntimeParams() && this.verifApplicationParams()) {
                        try {
                            // the main runtime configured in the same run reads the application of the solution
                            this.updateApplicationComponent();
                            // Built after the in-memory application component was updated, so it
                            // carries the same pane values that were just written into
                            // _adxSolution.
                            IAdxComponent appComp = this.getUpdatedApplicationComponent();
                            IAdxComponent mainComp = this.getUpdatedRuntimeComponent();

                            string[] aConfigParam = (string[])configParams.ToArray(typeof(string));

                            // The configurator gets the solution object and the XML of both
                            // components, and runs only when the progress dialog shows it.
                            ZALTALIA.SrvApplication configurator = new ZALTALIA.SrvApplication(this._adxSolution, appComp.toXml(), mainComp.toXml(), aConfigParam, this._solutionCtrl, this._cfgConfig);

                            // The progress form drives the configurator modally. Its StrTrace text
                            // is copied to the local trace afterwards.
                            AdxFrmProgress frmProgress = new AdxFrmProgress(configurator, this._cfgConfig);
                            frmProgress.StrTitre = this._txtHelper.getText("titAppliConfiguration");
                            frmProgress.ShowDialog();
                            // Trace output is copied only to a helper other than the global one,
                            // so it is not written twice.
                            if (this._traceHelper != Config.GLOBALTRACE) {
                                this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                            }

                        } catch (Exception ex) {
                            MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message, this._txtHelper.getText("titProgress"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            this._traceHelper.error(this._txtHelper.getText("titAppliConfiguration") + "\r\n" + this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
                        }
                        // Refreshes after both success and failure, because the catch block does
                        // not return.
                        this.refreshSolution();
                    }
                } else {
                    // Appli deja configuree : mise a jour du Main
                    if (this.verifRuntimeParams()) {
                        try {
                            IAdxComponent mainComp = this.getUpdatedRuntimeComponent();

                            // Only the runtime XML is passed, with the single parameter "/main".
                            ZALTALIA.SrvRuntime configurator = new ZALTALIA.SrvRuntime(this._adxSolution, mainComp.toXml(), new string[] { "/main" }, this._solutionCtrl, this._cfgConfig);

                            AdxFrmProgress frmProgress = new AdxFrmProgress(configurator, this._cfgConfig);
                            frmProgress.StrTitre = this._txtHelper.getText("titMainConfiguration");
                            frmProgress.ShowDialog();
                            if (this._traceHelper != Config.GLOBALTRACE) {
                                this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                            }

                        } catch (Exception ex) {
                            MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message, this._txtHelper.getText("titProgress"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            this._traceHelper.error(this._txtHelper.getText("titMainConfiguration") + "\r\n" + this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
                        }
                        // Refreshes after the attempt whatever its outcome, as in the application
                        // branch.
                        this.refreshSolution();
                    }
                }
            }
        }

        /// <summary>
        /// Configures the web server of an already configured application. It refuses BI solutions,
        /// inactive applications and an empty apachedir, in that order, and otherwise runs the
        /// application configurator with "/HTTP" using the pane values unsaved. The screen is
        /// refreshed afterwards even when the configurator throws.
        /// </summary>
        protected virtual void ConfigHTTP_ButtonClick(object sender, System.EventArgs e) {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            // The solution type is compared exactly, so only "BI" in upper case is refused here.
            if (this._adxSolution.Type == "BI") {
                MessageBox.Show(this._txtHelper.getText("errBiSolNoHttp"), this._txtHelper.getText("titHttpConfig"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            if (String.Compare(this.adxCompApplication.getValue("component.application.installstatus"), "active", true) != 0) {
                MessageBox.Show(this._txtHelper.getText("msgSolutionNeedConfig"), this._txtHelper.getText("titVerifAppliParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // The value is not trimmed here, unlike in verifApplicationParams, so a value of only
            // spaces passes this check.
            if (this.adxCompApplication.getValue("application.http.apachedir") == "") {
                MessageBox.Show(this._txtHelper.getText("errApachSrvRequire"), this._txtHelper.getText("titVerifAppliParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            try {
                IAdxComponent appComp = this.getUpdatedApplicationComponent();
                IAdxComponent mainComp = this.getUpdatedRuntimeComponent();

                // Passes both the application and the main runtime XML, though only "/HTTP" is
                // requested.
                ZALTALIA.SrvApplication configurator = new ZALTALIA.SrvApplication(this._adxSolution, appComp.toXml(), mainComp.toXml(), new String[] { "/HTTP" }, this._solutionCtrl, this._cfgConfig);

                AdxFrmProgress frmProgress = new AdxFrmProgress(configurator, this._cfgConfig);
                frmProgress.StrTitre = this._txtHelper.getText("titHttpConfig");
                frmProgress.ShowDialog();
                if (this._traceHelper != Config.GLOBALTRACE) {
                    this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                }

            } catch (Exception ex) {
                MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message, this._txtHelper.getText("titProgress"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                this._traceHelper.error(this._txtHelper.getText("titHttpConfig") + "\r\n" + this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
            }
            this.refreshSolution();


        }

        /// <summary>
        /// Drops the whole solution when it holds only the database, the application and the main
        /// runtime. An inactive main runtime is dropped after one confirmation. An active one first
        /// needs no connected users and a non-blank saved service port. On success the solution is
        /// removed from the module list, the list is saved, the scope pane is rebuilt and the panel
        /// is unloaded.
        /// </summary>
        protected virtual void DeconfSoluton_ButtonClick(object sender, System.EventArgs e) {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            // Becomes true when a blocking component is found, and true means the drop does not go
            // ahead.
            bool bContinue = false;

            // Scans every component of the stored solution. The first blocking one shows its
            // message and ends the loop.
            foreach (IAdxComponent comp in this._adxSolution.Components) {
                // Unconfiguration is refused when the solution holds anything beyond the database,
                // the application and the main runtime. Extra runtimes and any other family each
                // stop the loop with their own message.
                if (comp.Family == "DATABASE" || comp.Family == "APPLICATION" || (comp.Family == "RUNTIME" && comp.Type == "MAIN")) {
                    continue;
                } else if (comp.Family == "RUNTIME") {
                    bContinue = true;
                    MessageBox.Show(this._txtHelper.getText("errDeconfRuntSupp"), this._txtHelper.getText("titDeconfAbort"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    break;
                } else {
                    bContinue = true;
                    MessageBox.Show(this._txtHelper.getText("errDeconfPubs"), this._txtHelper.getText("titDeconfAbort"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    break;
                }
            }
            if (!bContinue) {
                // Both components are built from the current pane values, so unsaved edits are
                // part of the drop request.
                IAdxComponent appComp = this.getUpdatedApplicationComponent();
                IAdxComponent mainComp = this.getUpdatedRuntimeComponent();

                // A main runtime that is not installed is dropped without checking connected users
                // or the service port.
                if (mainComp.Status != CAdxComponentStatus.ACTIVE) {
                    // A three-button question. Only Yes proceeds; No and Cancel both leave
                    // everything unchanged.
                    if (MessageBox.Show(this._txtHelper.getText("msgDeconfSolution"), this._txtHelper.getText("tipDeconfSolution"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == DialogResult.Yes) {

                        try {
                            // The same configurator class as for configuration, with the single
                            // parameter "/drop".
                            ZALTALIA.SrvApplication configurator = new ZALTALIA.SrvApplication(this._adxSolution, appComp.toXml(), mainComp.toXml(), new string[] { "/drop" }, this._solutionCtrl, this._cfgConfig);

                            AdxFrmProgress frmProgress = new AdxFrmProgress(configurator, this._cfgConfig);
                            frmProgress.StrTitre = this._txtHelper.getText("lblDeconfOf") + " " + this._adxSolution.Name;
                            frmProgress.ShowDialog();
                            if (this._traceHelper != Config.GLOBALTRACE) {
                                this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                            }
                        } catch (Exception ex) {
                            MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message, this._txtHelper.getText("titProgress"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            this._traceHelper.error(this._txtHelper.getText("titAppliConfiguration") + "\r\n" + this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
                            // Returns on failure, so the solution stays in the module list and the
                            // panel stays loaded.
                            return;
                        }

                        ((ModuleSolution)this._module).getSolutionList().Remove(this._adxSolution.Name);
                        ((ModuleSolution)this._module).saveSolutions();

                        // Rebuilt after the list was saved, so the removed solution is no longer
                        // shown, and the panel is unloaded last.
                        this._solutionScopePane.createElements();

                        this._solutionScopePane.Console.unloadModulePanel();
                    }
                } else {
                    bool isBusy = false;
                    // Connected-user checks are skipped for BI applications. The first runtime
                    // with users connected shows them and blocks the drop.
                    if (this._adxSolution.ComponentApplication.Type != "BI") {
                        foreach (IAdxComponent compRt in this._adxSolution.Components) {
                            // Checks each RUNTIME component of the stored solution. The first one
                            // with users connected shows them and blocks the drop without a
                            // confirmation question.
                            if (compRt.Family == "RUNTIME" && this._solutionCtrl.isUserConnected(compRt, this._adxSolution)) {
                                isBusy = true;
                                this._solutionCtrl.showUsers(compRt, this._adxSolution);
                                break;
                            }
                        }
                    }

                    // A drop needs a non-blank service port on the saved main runtime. Otherwise
                    // nothing happens and no message is shown.
                    if (!isBusy && (this._adxSolution.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport") != null) && (this._adxSolution.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport").Trim() != "")) {
                        // Asked only after the user and port checks pass.
                        if (MessageBox.Show(this._txtHelper.getText("msgDeconfSolution"), this._txtHelper.getText("tipDeconfSolution"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == DialogResult.Yes) {

                            try {

                                ZALTALIA.SrvApplication configurator = new ZALTALIA.SrvApplication(this._adxSolution, appComp.toXml(), mainComp.toXml(), new string[] { "/drop" }, this._solutionCtrl, this._cfgConfig);

                                AdxFrmProgress frmProgress = new AdxFrmProgress(configurator, this._cfgConfig);
                                frmProgress.StrTitre = this._txtHelper.getText("lblDeconfOf") + " " + this._adxSolution.Name;
                                frmProgress.ShowDialog();
                                if (this._traceHelper != Config.GLOBALTRACE) {
                                    this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                                }

                            } catch (Exception ex) {
                                MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message, this._txtHelper.getText("titProgress"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                                this._traceHelper.error(this._txtHelper.getText("titAppliConfiguration") + "\r\n" + this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
                                // Returns before touching the module list, as in the
                                // inactive-runtime branch.
                                return;
                            }
                            ((ModuleSolution)this._module).getSolutionList().Remove(this._adxSolution.Name);
                            ((ModuleSolution)this._module).saveSolutions();

                            this._solutionScopePane.createElements();

                            this._solutionScopePane.Console.unloadModulePanel();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Configures the database after checking its status and parameters. The solution is saved
        /// first, and only when the save succeeds does the configurator run. Manual configuration
        /// asks for a scripts directory and uses mode 1. Otherwise the user picks one of three
        /// configuration types, whose value is passed as the mode.
        /// </summary>
        protected virtual void ConfigDatabase_ButtonClick(object sender, System.EventArgs e) {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            bool bPermitForce = false;
            // Forced reconfiguration needs the module key to be present and equal to "true",
            // ignoring case. Without it, only an IMPORTED database can be configured.
            if (this._cfgConfig.containsKey(_cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DATABASE_FORCECONFIGURE_ENABLED_KEY)) && (this._cfgConfig.getValue(_cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DATABASE_FORCECONFIGURE_ENABLED_KEY)).ToLower() == "true")) {
                // With forcing enabled, a database in any status other than IDLE can be configured
                // once the user answers Yes. An IDLE database goes ahead without the question in
                // every case.
                bPermitForce = true;
            }

            // Controle de l'etat d'activation de la base de donnee
            if ((this._adxSolution.ComponentDatabase.Status == CAdxComponentStatus.IDLE) || (bPermitForce && MessageBox.Show(this._txtHelper.getText("msgLaunchDbActive"), this._txtHelper.getText("titDatabaseConfiguration"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == DialogResult.Yes)) {

                // Controle de la cohérence des paramétres saisies 
                if (this.verifDatabaseParams()) {
                    // Reads manualconf from the pane. A value other than "True" or "False" throws,
                    // and nothing here catches it.
                    if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                        try {
                            // Demande le repertoire de chargement des parametres manuels
                            string strTitre = this._txtHelper.getText("lblMdbScrPath");
                            string strHelp = this._txtHelper.getText("msgMdbScrPath");
                            // The input dialog is driven by a small parameter definition built in
                            // memory rather than one loaded from resources.
                            XmlDocument configScrPath = new XmlDocument();
                            // Builds the parameter definition for the scripts-path input, with C:\
                            // as the initial value. The label and info text go under an element
                            // named after the language code in lower case.
                            configScrPath.LoadXml("<param id=\"scriptspath\"><label></label><info></info><value_current>C:\\</value_current><value_init>C:\\</value_init></param>");
                            // The element name is the configured language code in lower case, and
                            // the same name is used for both the label and the info text.
                            XmlNode labelNode = configScrPath.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
                            labelNode.InnerText = strTitre;
                            configScrPath.SelectSingleNode("/param/label").AppendChild(labelNode);
                            XmlNode infoNode = configScrPath.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
                            infoNode.InnerText = strHelp;
                            configScrPath.SelectSingleNode("/param/info").AppendChild(infoNode);

                            XmlDocument dtLocalPath = new XmlDocument();
                            // The path field is limited by format "K:255X", and only the
                            // characters in the like pattern are accepted.
                            dtLocalPath.LoadXml("<datatype id=\"localpathtype\"><type>LP</type><format>K:255X</format><like>[a-z,A-Z, ,/,\\,_,0-9,:,.,-]</like></datatype>");
                            // The dialog gets the parameter node, the datatype node and the id
                            // "scriptspath". StrValue holds the entered path after OK.
                            Frm_Saisie frmPath = new Frm_Saisie(configScrPath.DocumentElement, dtLocalPath.DocumentElement, "scriptspath", this._cfgConfig);
                            
                            // Mise a jours de la base de donnee d origine
                            if (frmPath.ShowDialog() == DialogResult.OK && this.saveSolution()) {
                                
                                // Lancement de la configuration de la base
                                DatabaseConfigurator dbConfigurator = new DatabaseConfigurator(this._adxSolution, this.getUpdatedDatabaseComponent().toXml(), 1, frmPath.StrValue, this._solutionCtrl, this._cfgConfig);

                                // The configurator gets the database XML rebuilt from the pane
                                // after the save, the mode 1, and the entered scripts path.
                                AdxFrmProgress frmProgress = new AdxFrmProgress(dbConfigurator, this._cfgConfig);
                                frmProgress.StrTitre = this._txtHelper.getText("titDatabaseConfiguration");
                                frmProgress.ShowDialog();
                                if (this._traceHelper != Config.GLOBALTRACE) {
                                    this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                                }
                                // Refreshes only when the dialog was confirmed and the save
                                // succeeded. Failure in this branch goes to the catch with no
                                // refresh.
                                this.refreshSolution();
                            }
                        } catch (Exception ex) {
                            // Also catches exceptions from the input dialog and from saveSolution,
                            // not only from the configurator.
                            MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message, this._txtHelper.getText("titProgress"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            this._traceHelper.error(this._txtHelper.getText("titDatabaseConfiguration") + "\r\n" + this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
                        }
                    } else {
                        // Demande le type de configuration a pratiquer
                        string[] aConfig = new string[]{this._txtHelper.getText("typedbconfgen"),
                                                          this._txtHelper.getText("typedbconfexec"),
                                                          this._txtHelper.getText("typedbconfall")};
                        // Offers three localized choices. Its getValue() result is passed to the
                        // configurator as the mode.
                        Frm_AskDatabase askDatabase = new Frm_AskDatabase(aConfig, this._cfgConfig);

                        // Mise a jours de la base de donnee d origine
                        if (askDatabase.ShowDialog() == DialogResult.OK && this.saveSolution()) {

                            try {
                                // Lancement de la configuration de la base
                                DatabaseConfigurator dbConfigurator = new DatabaseConfigurator(this._adxSolution, this.getUpdatedDatabaseComponent().toXml(), askDatabase.getValue(), null, this._solutionCtrl, this._cfgConfig);
                                AdxFrmProgress frmProgress = new AdxFrmProgress(dbConfigurator, this._cfgConfig);
                                frmProgress.StrTitre = this._txtHelper.getText("titDatabaseConfiguration");
                                frmProgress.ShowDialog();
                                if (this._traceHelper != Config.GLOBALTRACE) {
                                    this._traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
                                }
                            } catch (Exception ex) {
                                MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message, this._txtHelper.getText("titProgress"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                                this._traceHelper.error(this._txtHelper.getText("titDatabaseConfiguration") + "\r\n" + this._txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
                            }

                            // Runs after the attempt whether or not the configurator threw, but
                            // only when the dialog was confirmed and the save succeeded.
                            this.refreshSolution();
                        }
                    }
                }
            } else {
                // Reached when the status is not IDLE and either forcing is off or the user did
                // not answer Yes.
                MessageBox.Show(this._txtHelper.getText("errDBAlreadyActive"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        public void HelpSolution(Object sender, System.EventArgs e) {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            // Loads the help resource as a HelpObject. When the resource is missing or of another
            // type the cast yields null and nothing is shown.
            HelpObject helpInst = RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", this._cfgConfig) as HelpObject;
            if (helpInst != null) {
                // Opens the help page through a temporary Button, used only as the parent control
                // for the help call.
                helpInst.ShowHelpTopic(new Button(), "CONSOLE/SOLMINI.htm");
            }

        }

        /// <summary>
        /// Chooses the checks by the stored database type. Any type other than "ORACLE" gets the
        /// SQL checks.
        /// </summary>
        protected virtual bool verifDatabaseParams() {
            if (this._adxSolution.ComponentDatabase.Type == "ORACLE") {
                return this.verifDatabaseParamsOracle();
            } else {
                return this.verifDatabaseParamsSQLServer();
            }
        }

        /// <summary>
        /// Checks the ORACLE parameters in the pane and may fill in defaults. In automatic mode,
        /// each empty directory is given a default and written back into the pane. In manual mode,
        /// the first empty directory stops the check with its message. The SID, version, passwords
        /// and port are always required. The first failure shows a box and returns false, and
        /// defaults written before it stay in the pane.
        /// </summary>
        protected virtual bool verifDatabaseParamsOracle() {

            // Picks the path separator from ConfigPath: "/" when it starts with a slash, otherwise
            // "\". It is used for every default directory below.
            string strSep = "/";
            // The separator comes from the solution's ConfigPath, not from the database path.
            // Example: a ConfigPath that does not start with "/" gives "\", so a path "D:\db"
            // makes the dump directory "D:\db\dump".
            if (!this._adxSolution.ConfigPath.StartsWith(strSep)) {
                strSep = "\\";
            }

            // With manual configuration, each directory is required. Otherwise an empty one
            // defaults under component.database.path. Example: path "/u01/db" gives
            // "/u01/db/dump".
            if (this.adxCompDatabase.getValue("database.adonix.oradirdmp") == "") {
                // manualconf is read again and parsed for each directory. A value that is not
                // "True" or "False" throws at the first empty directory.
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBDmpDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                // Writing through setValue changes the pane, so the default is visible and is
                // included in the next component built from it.
                this.adxCompDatabase.setValue("database.adonix.oradirdmp", this.adxCompDatabase.getValue("component.database.path") + strSep + "dump");
            }

            if (this.adxCompDatabase.getValue("database.adonix.oradirsys") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBSysDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.oradirsys", this.adxCompDatabase.getValue("component.database.path") + strSep + "system");
            }

            if (this.adxCompDatabase.getValue("database.adonix.oradirtmp") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBTmpDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                // The temporary and undo directories default to the system directory, so the
                // system directory must be resolved first.
                this.adxCompDatabase.setValue("database.adonix.oradirtmp", this.adxCompDatabase.getValue("database.adonix.oradirsys"));
            }

            if (this.adxCompDatabase.getValue("database.adonix.oradirundo") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBUndoDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.oradirundo", this.adxCompDatabase.getValue("database.adonix.oradirsys"));
            }

            if (this.adxCompDatabase.getValue("database.adonix.oradirscr") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBScriptDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.oradirscr", this.adxCompDatabase.getValue("component.database.path") + strSep + "scripts");
            }

            if (this.adxCompDatabase.getValue("database.adonix.oradirlog2") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBLog2DirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.oradirlog2", this.adxCompDatabase.getValue("component.database.path") + strSep + "log2");
            }

            if (this.adxCompDatabase.getValue("database.adonix.oradirlog1") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBLog1DirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.oradirlog1", this.adxCompDatabase.getValue("component.database.path") + strSep + "log1");
            }

            if (this.adxCompDatabase.getValue("database.adonix.oradirdat") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBDataDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.oradirdat", this.adxCompDatabase.getValue("component.database.path") + strSep + "data");
            }

            // dbdirtra is shared with the SQL checks, with "traces" as the default folder name in
            // both.
            if (this.adxCompDatabase.getValue("database.adonix.dbdirtra") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBTraceDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.dbdirtra", this.adxCompDatabase.getValue("component.database.path") + strSep + "traces");
            }
            if (this.adxCompDatabase.getValue("database.adonix.oradiridx") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBIdxDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.oradiridx", this.adxCompDatabase.getValue("component.database.path") + strSep + "index");
            }

            // These values have no default and are always required, whatever the configuration
            // mode.
            if (this.adxCompDatabase.getValue("database.adonix.orasid") == "") {
                // Checked after all directory defaults, so in automatic mode defaults can already
                // be written when this check fails.
                MessageBox.Show(this._txtHelper.getText("errDBSidRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            if (this.adxCompDatabase.getValue("database.software.dbver") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBVerRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            if (this.adxCompDatabase.getValue("database.software.orainternalpwd") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBInternalRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            if (this.adxCompDatabase.getValue("database.software.sqlsystempwd") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBSystemRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            if (this.adxCompDatabase.getValue("database.software.oraport") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBPortRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            // True means every required value is present. In automatic mode, the pane now also
            // holds every directory.
            return true;
        }

        /// <summary>
        /// Checks the SQL database parameters in the pane. The base name, version, instance and
        /// home are always required and are checked before any directory. Each directory then
        /// defaults under component.database.path in automatic mode, or is required in manual mode.
        /// The first failure shows a box and returns false.
        /// </summary>
        protected virtual bool verifDatabaseParamsSQLServer() {
            if (this.adxCompDatabase.getValue("database.adonix.sqlbase") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBNameRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            if (this.adxCompDatabase.getValue("database.software.dbver") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBVerRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            if (this.adxCompDatabase.getValue("database.adonix.sqlinstance") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBInstanceRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            if (this.adxCompDatabase.getValue("database.software.dbhome") == "") {
                MessageBox.Show(this._txtHelper.getText("errDBHomeRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            // Example: a database path "E:\sql" gives "E:\sql\data" in automatic mode.
            if (this.adxCompDatabase.getValue("database.adonix.sqldirdat") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBDataDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                // SQL Server defaults always use a backslash, whatever the platform.
                this.adxCompDatabase.setValue("database.adonix.sqldirdat", this.adxCompDatabase.getValue("component.database.path") + @"\data");
            }

            if (this.adxCompDatabase.getValue("database.adonix.sqldirlog") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBLogDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.sqldirlog", this.adxCompDatabase.getValue("component.database.path") + @"\logs");
            }

            if (this.adxCompDatabase.getValue("database.adonix.sqldirscr") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBScriptsDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.sqldirscr", this.adxCompDatabase.getValue("component.database.path") + @"\scripts");
            }

            if (this.adxCompDatabase.getValue("database.adonix.dbdirtra") == "") {
                if (bool.Parse(this.adxCompDatabase.getValue("component.database.manualconf"))) {
                    MessageBox.Show(this._txtHelper.getText("errDBTraceDirRequired"), this._txtHelper.getText("titVerifDatabaseParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
                this.adxCompDatabase.setValue("database.adonix.dbdirtra", this.adxCompDatabase.getValue("component.database.path") + @"\traces");
            }

            // All required values are present and every empty directory now has its default.
            return true;
        }

        /// <summary>
        /// The version comes from the stored application component, but the directory from the
        /// pane. Example: version "v14r2" upper-cases to "V14R2", starts with "V14", and skips the
        /// directory check.
        /// </summary>
        protected virtual bool verifApplicationParams() {
            // The web-server directory is required unless the version starts with "V14" or "140"
            // (case-insensitive) or the solution type is BI.
            if (!this._adxSolution.ComponentApplication.Version.ToUpper().StartsWith("V14") && !this._adxSolution.ComponentApplication.Version.ToUpper().StartsWith("140") && this.adxCompApplication.getValue("application.http.apachedir").Trim() == "" && this._adxSolution.Type != "BI") {
                MessageBox.Show(this._txtHelper.getText("errApachSrvRequire"), this._txtHelper.getText("titVerifAppliParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Validates the main runtime through the controller, using the server named on the stored
        /// runtime. When that server cannot be loaded, it returns false with no message.
        /// </summary>
        protected virtual bool verifRuntimeParams() {
            IAdxComponent compMainRuntime = this.getUpdatedRuntimeComponent();

            Serveur serveurRt = ServeurProvider.getServeur(this._adxSolution.ComponentRuntimeMain.ServerName, this._cfgConfig);
            if (!_solutionCtrl.chargeServeur(serveurRt, this._cfgConfig)) {
                return false;
            }

            // The service port value of the panel-updated main runtime is the port to check.
            string strAdxdPort = compMainRuntime.dictionnaryGet("runtime.adxd.adxport");
            // The controller returns CST_RESPONSE_OK or a failure text, and that text is shown and
            // traced as is.
            string strResult = this._solutionCtrl.verifRuntime(this._adxSolution, strAdxdPort, compMainRuntime, serveurRt);

            if (strResult != AdxServeur.CST_RESPONSE_OK) {
                MessageBox.Show(strResult, this._txtHelper.getText("titVerifAdxParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                this._traceHelper.error(strResult);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Applies the pane values to the stored database component itself, so later readers of
        /// _adxSolution see the edits without a save.
        /// </summary>
        protected virtual void updateDatabaseComponent() {
            IAdxComponent oldComp = this._adxSolution.ComponentDatabase;
            IAdxComponent newComp = this.getUpdatedDatabaseComponent();
            // Writes the panel values into the in-memory component through an XML round trip,
            // keeping the same object.
            oldComp.fromXml(newComp.toXml());
        }

        /// <summary>
        /// Builds a new database component from the stored one plus the pane values. It does not
        /// change _adxSolution.
        /// </summary>
        protected virtual IAdxComponent getUpdatedDatabaseComponent() {
            IAdxComponent oldComp = this._adxSolution.ComponentDatabase;
            // Starts from a copy of the stored component, then overlays every parameter shown in
            // the panel. Keys the panel does not show keep their stored values, and keys the
            // stored component lacks are added.
            IAdxComponent compDatabase = CAdxComponentFactory.getAdxComponentFromType("DATABASE", true, this._cfgConfig);
            compDatabase.fromXml(oldComp.toXml());
            // Only the parameters the pane shows are overlaid. An empty pane value replaces a
            // stored non-empty one.
            string[] lstUpdaParams = this.adxCompDatabase.getParamsName();
            foreach (string key in lstUpdaParams) {
                // Set for keys already present, Add for new ones, so each pane parameter ends up
                // in the component exactly once.
                if (compDatabase.dictionnaryContainsKey(key)) {
                    compDatabase.dictionnarySet(key, this.adxCompDatabase.getValue(key));
                } else {
                    compDatabase.dictionnaryAdd(key, this.adxCompDatabase.getValue(key));
                }
            }
            return compDatabase;
        }

        /// <summary>
        /// Used by ConfigAppli_ButtonClick before a full application configuration, so the
        /// configurator reads the edited application from _adxSolution.
        /// </summary>
        protected virtual void updateApplicationComponent() {
            IAdxComponent oldComp = this._adxSolution.ComponentApplication;
            IAdxComponent newComp = this.getUpdatedApplicationComponent();
            oldComp.fromXml(newComp.toXml());
        }

        /// <summary>
        /// Same overlay as for the database component: a copy of the stored application with every
        /// pane parameter set or added.
        /// </summary>
        protected virtual IAdxComponent getUpdatedApplicationComponent() {
            IAdxComponent oldComp = this._adxSolution.ComponentApplication;
            IAdxComponent compApp = CAdxComponentFactory.getAdxComponentFromType("APPLICATION", true, this._cfgConfig);
            compApp.fromXml(oldComp.toXml());
            string[] lstUpdaParams = this.adxCompApplication.getParamsName();
            foreach (string key in lstUpdaParams) {
                if (compApp.dictionnaryContainsKey(key)) {
                    compApp.dictionnarySet(key, this.adxCompApplication.getValue(key));
                } else {
                    compApp.dictionnaryAdd(key, this.adxCompApplication.getValue(key));
                }
            }
            return compApp;
        }

        /// <summary>
        /// Applies the runtime pane values to the stored main runtime component in place, keeping
        /// the same object.
        /// </summary>
        protected virtual void updateRuntimeComponent() {
            IAdxComponent oldComp = this._adxSolution.ComponentRuntimeMain;
            IAdxComponent newComp = this.getUpdatedRuntimeComponent();
            oldComp.fromXml(newComp.toXml());
        }

        /// <summary>
        /// Same overlay for the main runtime. saveSolution, the configuration handlers and
        /// verifRuntimeParams all build their runtime from this method, so each call makes a fresh
        /// copy.
        /// </summary>
        protected virtual IAdxComponent getUpdatedRuntimeComponent() {
            IAdxComponent oldComp = this._adxSolution.ComponentRuntimeMain;
            IAdxComponent compMainRuntime = CAdxComponentFactory.getAdxComponentFromType("RUNTIME", true, this._cfgConfig);
            compMainRuntime.fromXml(oldComp.toXml());
            string[] lstUpdaParams = this.adxCompMainRuntime.getParamsName();
            foreach (string key in lstUpdaParams) {
                if (compMainRuntime.dictionnaryContainsKey(key)) {
                    compMainRuntime.dictionnarySet(key, this.adxCompMainRuntime.getValue(key));
                } else {
                    compMainRuntime.dictionnaryAdd(key, this.adxCompMainRuntime.getValue(key));
                }
            }
            return compMainRuntime;
        }
    }
}
