/*
 * Shows a solution's runtime components in a Windows Forms list and lets the user start, stop,
 * add, configure, unconfigure and inspect them on their servers. load fills the list from the
 * solution's RUNTIME components. launch then contacts each server, checks that the component is
 * still in the server's install list, and starts one background ItemUpdater per row; each updater
 * fills the state and version columns through the list view's thread. Activating a row loads that
 * component's XML into xmlComp and builds an editor in the bottom panel; start, stop, users,
 * configure, unconfigure and the file editors do nothing until that has happened. Edits only set
 * _bHasModif; getUpdatedRuntimeComponent merges the editor's values into a fresh component just
 * before configuring, unconfiguring or verifying, and remote shell lines wrap paths and names with
 * quoteUnix or quoteDos.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;

[assembly: SuppressMessage("StyleCop.CSharp.NamingRules", "SA1313:ParameterNamesMustBeginWithLowerCaseLetter", Justification = "Reviewed. Suppression is OK here.")]
[assembly: SuppressMessage("StyleCop.CSharp.NamingRules", "SA1307:AccessibleFieldsMustBeginWithUpperCaseLetter", Justification = "Reviewed. Suppression is OK here.")]
[assembly: SuppressMessage("StyleCop.CSharp.NamingRules", "SA1304:NonPrivateReadonlyFieldsMustBeginWithUpperCaseLetter", Justification = "Reviewed. Suppression is OK here.")]
[assembly: SuppressMessage("StyleCop.CSharp.NamingRules", "SA1312:VariableNamesMustBeginWithLowerCaseLetter", Justification = "Reviewed. Suppression is OK here.")]

namespace BeldeLix.Console.Solution.ResultPanes
{
    using BeldeLix.Console.AdxComponents;
    using BeldeLix.Console.CommonControls;
    using BeldeLix.Console.Comm;
    using BeldeLix.Console.Comm.Client;
    using ZALTALIA = CompatModule.ZALTALIA;
    using BeldeLix.Console.Configuration;
    using BeldeLix.Console.ModulesCommons;
    using BeldeLix.Console.ModulesCommons.ResultPanes;
    using BeldeLix.Console.Modules;
    using BeldeLix.Console.Resources;
    using BeldeLix.Console.Resources.Configuration;
    using BeldeLix.Console.Resources.Texts;
    using BeldeLix.Console.Solution;
    using BeldeLix.Console.Solution.Forms;
    using BeldeLix.Console.Traces;
    
    /// <summary>
    /// Runtime list panel built on SolutionPanelBase. The base supplies the _adxSolution,
    /// _solutionCtrl, _cfgConfig, text and trace helpers and the header controls used here, since
    /// none of them is declared in this class. Each row keeps its IAdxComponent in Tag and shows
    /// eight columns in a fixed order that the rest of the class reads by index: 0 name, 1 server,
    /// 2 port, 3 path, 4 state, 5 type, 6 install status, 7 version.
    /// </summary>
    public class SolutionRuntimesPanel : SolutionPanelBase
    {
        /// <summary>
        /// The log
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// The compRuntime
        /// </summary>
        private ObdelixComposant compRuntime;

        /// <summary>
        /// The xmlComp
        /// </summary>
        private System.Xml.XmlDocument xmlComp;

        /// <summary>
        /// The toolBar1
        /// </summary>
        private ToolBar toolBar1;

        /// <summary>
        /// The bt run start
        /// </summary>
        private ToolBarButton btRunStart;

        /// <summary>
        /// The bt run stop
        /// </summary>
        private ToolBarButton btRunStop;

        /// <summary>
        /// The bt run restart
        /// </summary>
        private ToolBarButton btRunRestart;

        /// <summary>
        /// The toolBarButton1
        /// </summary>
        private ToolBarButton toolBarButton1;

        /// <summary>
        /// The bt run users
        /// </summary>
        private ToolBarButton btRunUsers;

        /// <summary>
        /// The toolBarButton2
        /// </summary>
        private ToolBarButton toolBarButton2;

        /// <summary>
        /// The bt run refresh
        /// </summary>
        private ToolBarButton btRunRefresh;

        /// <summary>
        /// The toolBarButton3
        /// </summary>
        private ToolBarButton toolBarButton3;

        /// <summary>
        /// The bt run help
        /// </summary>
        private ToolBarButton btRunHelp;

        /// <summary>
        /// The panel3
        /// </summary>
        private System.Windows.Forms.Panel panel3;

        /// <summary>
        /// The column header1
        /// </summary>
        private ColumnHeader columnHeader1;

        /// <summary>
        /// The column header2
        /// </summary>
        private ColumnHeader columnHeader2;

        /// <summary>
        /// The column header3
        /// </summary>
        private ColumnHeader columnHeader3;

        /// <summary>
        /// The column header4
        /// </summary>
        private ColumnHeader columnHeader4;

        /// <summary>
        /// The column header5
        /// </summary>
        private ColumnHeader columnHeader5;

        /// <summary>
        /// The column header6
        /// </summary>
        private ColumnHeader columnHeader6;

        /// <summary>
        /// The column header7
        /// </summary>
        private ColumnHeader columnHeader7;

        /// <summary>
        /// The column header8
        /// </summary>
        private ColumnHeader columnHeader8;

        /// <summary>
        /// The panel4
        /// </summary>
        private System.Windows.Forms.Panel panel4;

        /// <summary>
        /// The splitter1
        /// </summary>
        private Splitter splitter1;

        /// <summary>
        /// The lvRuntimes
        /// </summary>
        private ListView lvRuntimes;

        /// <summary>
        /// Initializes a new instance of the solution runtimes panel.
        /// </summary>
        /// <param name="pmodSolution">The pmod solution.</param>
        /// <param name="padxSol">The padx sol.</param>
        /// <param name="pConfig">The p config.</param>
        public SolutionRuntimesPanel(ModuleSolution pmodSolution, IAdxSolution padxSol, Config pConfig)
            : base(pmodSolution, padxSol, pConfig)
        {
		    // Every method opens with this guarded log4net call; checking IsInfoEnabled first
		    // skips the reflection lookup of the method name when info logging is off.
		    if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name );} 
			// With debug logging on, the three constructor arguments are written through their
			// string form as well.
			if(log.IsDebugEnabled){log.Debug("[pmodSolution=\"" + pmodSolution
			                                   + "\",padxSol=\"" + padxSol
			                                   + "\",pConfig=\"" + pConfig
			                                   + "\"]");} 
			
			// InitializeComponent must run first: it creates the toolbar, buttons, headers, list
			// view, panels and splitter that every following line configures, and touching any of
			// them earlier would throw a NullReferenceException.
			InitializeComponent();

            // Barre d'outils MONITORING TOOLBAR ICONES LVVIEW
            this.toolBar1.ImageList = new System.Windows.Forms.ImageList();
            // The toolbar image list uses 32-bit colour at 16 by 16 pixels, the same size as the
            // toolbar buttons set in InitializeComponent.
            this.toolBar1.ImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.toolBar1.ImageList.ImageSize = new System.Drawing.Size(16, 16);
            // Icons are added in a fixed order so that positions 0 to 5 match the ImageIndex
            // values set on the buttons just below; inserting an icon here would shift the image
            // of every later button.
            this.toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", this._cfgConfig));
            this.toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "stop16.ico", this._cfgConfig));
            this.toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "restart16.ico", this._cfgConfig));
            this.toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "users16.ico", this._cfgConfig));
            this.toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig));
            this.toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", this._cfgConfig));

            // These indexes point into the image list filled above: start 0, stop 1, restart 2,
            // users 3, refresh 4, help 5.
            this.btRunStart.ImageIndex = 0;
            this.btRunStop.ImageIndex = 1;
            this.btRunRestart.ImageIndex = 2;
            this.btRunUsers.ImageIndex = 3;
            this.btRunRefresh.ImageIndex = 4;
            this.btRunHelp.ImageIndex = 5;

            // Only the first four action buttons get tooltips here; refresh and help keep none,
            // although ShowToolTips is on.
            this.btRunStart.ToolTipText = this._txtHelper.getText("tipRunStart");
            this.btRunStop.ToolTipText = this._txtHelper.getText("tipRunStop");
            this.btRunRestart.ToolTipText = this._txtHelper.getText("tipRunReStart");
            this.btRunUsers.ToolTipText = this._txtHelper.getText("tipRunUsers");

            // Invalidate(true) repaints the toolbar and its children, so the icons and tooltips
            // assigned after construction show at once.
            this.toolBar1.Invalidate(true);
            // The single click handler tells buttons apart by their position in toolBar1.Buttons,
            // so the button order set in InitializeComponent is part of its contract.
            this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBar1_ButtonClick);

            // les colonnes du panel:
            this.columnHeader1.Text = this._txtHelper.getText("hdrName");
            // Header texts come from the localized text helper; the column order itself is fixed
            // in InitializeComponent and is read by index throughout the class.
            this.columnHeader2.Text = this._txtHelper.getText("hdrServer");
            this.columnHeader3.Text = this._txtHelper.getText("hdrPort");
            this.columnHeader4.Text = this._txtHelper.getText("hdrPath");
            this.columnHeader5.Text = this._txtHelper.getText("hdrState");
            this.columnHeader6.Text = this._txtHelper.getText("hdrType");
            this.columnHeader7.Text = this._txtHelper.getText("hdrStatus");
            this.columnHeader8.Text = this._txtHelper.getText("hdrTechVersion");

            // MultiSelect false keeps SelectedItems[0] as the only row that any action works on;
            // FullRowSelect and HideSelection repeat the designer values.
            this.lvRuntimes.MultiSelect = false;
            this.lvRuntimes.FullRowSelect = true;
            this.lvRuntimes.HideSelection = false;
            // A fresh small image list is attached; load and launch append one icon per row and
            // point that row at the last index.
            this.lvRuntimes.SmallImageList = new System.Windows.Forms.ImageList();
            this.lvRuntimes.SmallImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.lvRuntimes.SmallImageList.ImageSize = new System.Drawing.Size(16, 16);

            // The editor area and its splitter stay hidden until a row is activated and its XML
            // loads in lvRuntimes_ItemActivate.
            this.splitter1.Visible = false;
            this.panel4.Visible = false;

            // label3 and icoSol belong to the panel header and get the runtimes caption and a
            // 32-pixel icon converted to a bitmap.
            this.label3.Text = this._txtHelper.getText("tbcRuntimes");
            this.icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services32.ico", this._cfgConfig)).ToBitmap();
        }	// constructor

        /// <summary>
        /// Initializes the component.
        /// </summary>
        private void InitializeComponent()
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name );}
			
			this.toolBar1 = new System.Windows.Forms.ToolBar();
            this.btRunStart = new System.Windows.Forms.ToolBarButton();
            this.btRunStop = new System.Windows.Forms.ToolBarButton();
            this.btRunRestart = new System.Windows.Forms.ToolBarButton();
            this.toolBarButton1 = new System.Windows.Forms.ToolBarButton();
            this.btRunUsers = new System.Windows.Forms.ToolBarButton();
            this.toolBarButton2 = new System.Windows.Forms.ToolBarButton();
            this.btRunRefresh = new System.Windows.Forms.ToolBarButton();
            this.toolBarButton3 = new System.Windows.Forms.ToolBarButton();
            this.btRunHelp = new System.Windows.Forms.ToolBarButton();
            this.panel3 = new System.Windows.Forms.Panel();
            this.lvRuntimes = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader8 = new System.Windows.Forms.ColumnHeader();
            this.panel4 = new System.Windows.Forms.Panel();
            this.splitter1 = new System.Windows.Forms.Splitter();

            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.panel3.SuspendLayout();
            this.SuspendLayout();

            // 
            // panel1
            // 
            this.panel1.Name = "panel1";
            // 
            // icoSol
            // 
            this.icoSol.Name = "icoSol";
            // 
            // label1
            // 
            this.label1.Name = "label1";
            // 
            // label2
            // 
            this.label2.Name = "label2";
            // 
            // panel2
            // 
            this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;

			this.panel2.AutoScroll = true;
            this.panel2.Controls.Add(this.panel3);
            this.panel2.Controls.Add(this.toolBar1);
            this.panel2.DockPadding.All = 3;
            this.panel2.Name = "panel2";
            // 
            // toolBar1
            // 
            this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
            this.toolBar1.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {
            this.btRunStart,
            this.btRunStop,
            this.btRunRestart,
            this.toolBarButton1,
            this.btRunUsers,
            this.toolBarButton2,
            this.btRunRefresh,
            this.toolBarButton3,
            this.btRunHelp});
            this.toolBar1.ButtonSize = new System.Drawing.Size(16, 16);
            this.toolBar1.DropDownArrows = true;
            this.toolBar1.Location = new System.Drawing.Point(3, 3);
            this.toolBar1.Name = "toolBar1";
            this.toolBar1.ShowToolTips = true;
            this.toolBar1.Size = new System.Drawing.Size(574, 28);
            this.toolBar1.TabIndex = 0;
            // 
            // toolBarButton1
            // 
            this.toolBarButton1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
            // 
            // toolBarButton2
            // 
            this.toolBarButton2.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
            // 
            // toolBarButton3
            // 
            this.toolBarButton3.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.lvRuntimes);
            this.panel3.Controls.Add(this.splitter1);
            this.panel3.Controls.Add(this.panel4);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel3.Location = new System.Drawing.Point(3, 31);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(574, 398);
            this.panel3.TabIndex = 1;
            // 
            // lvRuntimes
            // 
            this.lvRuntimes.Activation = System.Windows.Forms.ItemActivation.OneClick;
            this.lvRuntimes.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3,
            this.columnHeader4,
            this.columnHeader5,
            this.columnHeader6,
            this.columnHeader7,
            this.columnHeader8});
            this.lvRuntimes.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvRuntimes.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
            this.lvRuntimes.FullRowSelect = true;
            this.lvRuntimes.GridLines = true;
            this.lvRuntimes.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.lvRuntimes.HideSelection = false;
            this.lvRuntimes.Location = new System.Drawing.Point(0, 0);
            this.lvRuntimes.MultiSelect = false;
            this.lvRuntimes.Name = "lvRuntimes";
            this.lvRuntimes.Size = new System.Drawing.Size(574, 398);
            this.lvRuntimes.TabIndex = 0;
            this.lvRuntimes.View = System.Windows.Forms.View.Details;
            this.lvRuntimes.ItemActivate += new System.EventHandler(this.lvRuntimes_ItemActivate);
            this.lvRuntimes.SelectedIndexChanged += new System.EventHandler(this.lvRuntimes_SelectedItemChange);
            // 
            // panel4
            // 
            this.panel4.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel4.Location = new System.Drawing.Point(0, 198);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(574, 200);
            this.panel4.TabIndex = 1;
            // 
            // splitter1
            // 
            this.splitter1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.splitter1.Location = new System.Drawing.Point(0, 195);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(574, 3);
            this.splitter1.TabIndex = 2;
            this.splitter1.TabStop = false;
            // 
            // SolutionRuntimesPanel
            // 
            this.Name = "SolutionRuntimesPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.ResumeLayout(false);

        }	// InitializeComponent

        /// <summary>
        /// Constructs the action menu.
        /// </summary>
        protected override void constructActionMenu()
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}

            // Entries go into an untyped ArrayList and are copied into a CMenuEntry array at the
            // end, so every item added must be a CMenuEntry or the typed ToArray call throws.
            ArrayList lstMenues = new ArrayList();
            CMenuEntry mnu;
            // The add, configure and unconfigure entries share their handlers with the first three
            // buttons of the action toolbar built in contructActionToolBar.
            mnu = new CMenuEntry(this._txtHelper.getText("mnuAddRuntime"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16new.ico", this._cfgConfig));
            mnu.Clicked += new EventHandler(this.addRuntime_Click);
            lstMenues.Add(mnu);

            mnu = new CMenuEntry(this._txtHelper.getText("mnuConfigureRuntime"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16link.ico", this._cfgConfig));
            mnu.Clicked += new EventHandler(this.ConfigRuntime_Click);
            lstMenues.Add(mnu);

            mnu = new CMenuEntry(this._txtHelper.getText("mnuUnConfigureRuntime"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16del.ico", this._cfgConfig));
            mnu.Clicked += new EventHandler(this.DeleteRuntime_Click);
            lstMenues.Add(mnu);

            // An empty CMenuEntry flagged as Separator only draws a divider and has no handler.
            mnu = new CMenuEntry();
            mnu.Separator = true;
            lstMenues.Add(mnu);

            // Editing the volume file works on the main runtime and needs no activated row, unlike
            // the three file entries that follow.
            mnu = new CMenuEntry(this._txtHelper.getText("mnuEditAdxVolume"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtimeadxvolumes32.ico", this._cfgConfig));
            mnu.Clicked += new EventHandler(this.adxVolume_Click);
            lstMenues.Add(mnu);

            mnu = new CMenuEntry(this._txtHelper.getText("mnuEditEnv"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bat16.ico", this._cfgConfig));
            mnu.Clicked += new EventHandler(this.mnuEditEnv_Click);
            lstMenues.Add(mnu);

            // The environment file and the adcrap file entries reuse the same batch-file icon.
            mnu = new CMenuEntry(this._txtHelper.getText("mnuEditAdCrap"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bat16.ico", this._cfgConfig));
            mnu.Clicked += new EventHandler(this.mnuEditAdCrap_Click);
            lstMenues.Add(mnu);

            mnu = new CMenuEntry(this._txtHelper.getText("mnuEditTmpDir"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "tree16.ico", this._cfgConfig));
            mnu.Clicked += new EventHandler(this.mnuEditTmpDir_Click);
            lstMenues.Add(mnu);

            mnu = new CMenuEntry();
            mnu.Separator = true;
            lstMenues.Add(mnu);

            // Refresh and help pass their handler to the constructor instead of subscribing to
            // Clicked afterwards.
            mnu = new CMenuEntry(this._txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig), new EventHandler(this.refresh_ButtonClick));
            lstMenues.Add(mnu);
            mnu = new CMenuEntry(this._txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", this._cfgConfig), new EventHandler(this.HelpSolution));
            lstMenues.Add(mnu);

            this._actionMenu = (CMenuEntry[])lstMenues.ToArray(typeof(CMenuEntry));
        }	// constructActionMenu

        /// <summary>
        /// Contructs the action tool bar.
        /// </summary>
        protected override void contructActionToolBar()
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// The action toolbar mirrors the action menu without the environment, adcrap and
			// temporary-folder entries; tbt3, tbt5 and tbt7 are separators.
			CToolBarButton tbt = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16new.ico", this._cfgConfig));
            tbt.Clicked += new EventHandler(this.addRuntime_Click);
            tbt.ToolTipText = this._txtHelper.getText("tipAddRuntime");
            tbt.Text = this._txtHelper.getText("btnAddRuntime");

            CToolBarButton tbt1 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16link.ico", this._cfgConfig));
            tbt1.ToolTipText = this._txtHelper.getText("tipConfigureRuntime");
            tbt1.Text = this._txtHelper.getText("btnConfigureRuntime");
            tbt1.Clicked += new EventHandler(this.ConfigRuntime_Click);

            CToolBarButton tbt2 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16del.ico", this._cfgConfig));
            tbt2.ToolTipText = this._txtHelper.getText("tipDeconfigureRuntime");
            tbt2.Text = this._txtHelper.getText("btnDeconfigureRuntime");
            tbt2.Clicked += new EventHandler(this.DeleteRuntime_Click);

            CToolBarButton tbt3 = new CToolBarButton();
            tbt3.Separator = true;

            CToolBarButton tbt4 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtimeadxvolumes32.ico", this._cfgConfig));
            tbt4.ToolTipText = this._txtHelper.getText("tipEditAdxVolume");
            tbt4.Text = this._txtHelper.getText("btnEditAdxVolume");
            tbt4.Clicked += new EventHandler(this.adxVolume_Click);

            CToolBarButton tbt5 = new CToolBarButton();
            tbt5.Separator = true;

            // Refresh and help get a tooltip but no Text label, unlike the four action buttons
            // above.
            CToolBarButton tbt6 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig), new EventHandler(this.refresh_ButtonClick));
            tbt6.ToolTipText = this._txtHelper.getText("tipRefreshScreen");

            CToolBarButton tbt7 = new CToolBarButton();
            tbt7.Separator = true;

            CToolBarButton tbt8 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", this._cfgConfig), new EventHandler(this.HelpSolution));
            tbt8.ToolTipText = this._txtHelper.getText("tipHelp");

            // Array order is the on-screen order of the action toolbar.
            this._actionToolBar = new CToolBarButton[] { tbt, tbt1, tbt2, tbt3, tbt4, tbt5, tbt6, tbt7, tbt8 };
        }	// contructActionToolBar

        /// <summary>
        /// Gets the type of the screen.
        /// </summary>
        /// <value>The type of the screen.</value>
        protected override SolutionScreenType ScreenType
        {
            get
            {
	        	if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Constant answer: this panel always reports the RUNTIMES screen type.
			return SolutionScreenType.RUNTIMES;
            }
        }	// SCREENTYPE (Get)

        /// <summary>
        /// Loads this instance.
        /// </summary>
        /// <returns>the result</returns>
        public override bool load()
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Layout is suspended while rows are rebuilt, so the list is laid out once, at
			// ResumeLayout(true) below.
			this.panel3.SuspendLayout();

            // Reloading drops the rows, hides the editor area and forgets the activated
            // component's XML, so start, stop and the other row actions stay inert until a row is
            // activated again.
            this.lvRuntimes.Items.Clear();
            this.panel4.Visible = false;
            this.splitter1.Visible = false;
            this.xmlComp = null;

            // Only components whose Family is exactly the string RUNTIME become rows; components
            // of any other family are skipped.
            foreach (IAdxComponent oAdxCmp in this._adxSolution.Components)
            {
                if (oAdxCmp.Family == "RUNTIME")
                {
                    // The icon is appended before the item is built, so Images.Count - 1 is this
                    // row's icon; with three runtimes, the rows take the last three indexes added.
                    this.lvRuntimes.SmallImageList.Images.Add(ModuleCtrl.getComponentIco(oAdxCmp, this._cfgConfig));

                    // The state column (4) and the version column (7) start with the running
                    // placeholder text, and ItemUpdater replaces them once launch queries the
                    // server; port and install status come from the component dictionary.
                    ListViewItem newItem = new ListViewItem(new String[] {
                        oAdxCmp.Name,
                        oAdxCmp.ServerName,
                        oAdxCmp.dictionnaryGet("runtime.adxd.adxport"),
                        oAdxCmp.Path,
						this._txtHelper.getText("lblRunning"), 
						oAdxCmp.Type,
                        oAdxCmp.dictionnaryGet("component.runtime.installstatus"),
                        this._txtHelper.getText("lblRunning")
                    },
                        this.lvRuntimes.SmallImageList.Images.Count - 1);

                    // Tag holds the solution's component object itself; DeleteRuntime_Click
                    // removes that same object from _adxSolution.Components, and the toolbar
                    // handler reads its Status.
                    newItem.Tag = oAdxCmp;
                    this.lvRuntimes.Items.Add(newItem);
                }	// if (oAdxCmp.Family == "RUNTIME")
            }	// foreach(IAdxComponent oAdxCmp in this.adxSolution.Components)

            this.panel3.ResumeLayout(true);
            // A fresh load counts as unmodified, so activating a row right afterwards does not ask
            // for confirmation.
            this._bHasModif = false;

            // Always returns true; there is no failure path in this method.
            return true;
        }	// load

        /// <summary>
        /// Launches this instance.
        /// </summary>
        public override void launch()
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			//Attente message
            this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgLoadFull");
            // The wait alert stays up for the whole loop and closes only at the end; every server
            // round trip below runs on the calling UI thread.
            this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgLoadFull"));

            foreach (ListViewItem currentItem in this.lvRuntimes.Items)
            {
                // Each row passes four steps: the server loads, the admin connection opens, the
                // install list is read, and the component is found in it. Any failing step paints
                // the row red with an unknown state and the not-found status.
                IAdxComponent oRuntime = (IAdxComponent)(currentItem.Tag);
                // The server name comes from the component in Tag, not from column 1, although
                // load put the same value there.
                Serveur serveur = ServeurProvider.getServeur(oRuntime.ServerName, this._cfgConfig);

                // If chargeServeur fails, the row is marked and no AdxAdmin connection is opened
                // for it.
                if (!this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
                {
                    this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errCanGetRuntimeVersion");
                    currentItem.SubItems[4].Text = this._txtHelper.getText("lblUnknow");
                    currentItem.SubItems[6].Text = this._txtHelper.getText("errCompNotFoundAdxInstall"); //probleme de connexion
                    currentItem.BackColor = Color.Red;
                    currentItem.ForeColor = Color.White;
                }	// if (!this._solutionCtrl.chargeServeur(serveur))
                else 
                {
                    // The admin client uses the server's own host, port and credentials, not the
                    // runtime port shown in column 2.
                    AdxAdmin oAdxAdmin = new AdxAdmin(serveur.getHostName(), serveur.getPort(),
													serveur.getUser(), serveur.getPwd(), this._cfgConfig); 
					
                    String resultOAdxAdmin = oAdxAdmin.connect();
                    if (resultOAdxAdmin != AdxServeur.CST_RESPONSE_OK)
                    {
                        // close is called on the failed connection before the row is marked.
                        oAdxAdmin.close();
                        this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errCanGetRuntimeVersion");
                        currentItem.SubItems[4].Text = this._txtHelper.getText("lblUnknow");
                        currentItem.SubItems[6].Text = this._txtHelper.getText("errCompNotFoundAdxInstall"); //probleme de connexion
                        currentItem.BackColor = Color.Red;
                        currentItem.ForeColor = Color.White;
                    }
                    else
                    {
                        CAdxInstall oAdxInstall = null;
                        // The connection is closed right after the install list is read; the rest
                        // of the row work uses only the returned oAdxInstall.
                        resultOAdxAdmin = oAdxAdmin.getAdxInstall(out oAdxInstall);
                        oAdxAdmin.close();
                        
                        if (resultOAdxAdmin != AdxServeur.CST_RESPONSE_OK)
                        {
                            this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errCanGetRuntimeVersion");
                            currentItem.SubItems[4].Text = this._txtHelper.getText("lblUnknow");
                            currentItem.SubItems[6].Text = this._txtHelper.getText("errCompNotFoundAdxInstall"); //probleme de connexion
                            currentItem.BackColor = Color.Red;
                            currentItem.ForeColor = Color.White;
                        }	// if (resultOAdxAdmin != AdxServeur.CST_RESPONSE_OK)
                        else 
                        {
                            IAdxComponent comp = null;
                            // A match needs name, type and family all equal; if several installed
                            // components match, the last one wins, because the loop does not stop
                            // at the first.
                            foreach (IAdxComponent cmp in oAdxInstall.Components)
                            {
                                if (cmp.Name == oRuntime.Name && cmp.Type == oRuntime.Type && cmp.Family == oRuntime.Family)
                                    comp = cmp;
                            }

                            if (comp == null)
                            {
                                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errCanGetRuntimeVersion");
                                currentItem.SubItems[4].Text = this._txtHelper.getText("lblUnknow");
                                currentItem.SubItems[6].Text = this._txtHelper.getText("errCompNotFoundAdxInstall"); //probleme de connexion
                                currentItem.BackColor = Color.Red;
                                currentItem.ForeColor = Color.White;
                            }
                            else
                            {
                                // A status-specific icon is appended and the row is switched to
                                // it; the icon added by load stays in the image list, no longer
                                // used by this row.
                                this.lvRuntimes.SmallImageList.Images.Add(ModuleCtrl.getComponentIco("RUNTIME", oRuntime.Type, comp.Status, this._cfgConfig));
                                currentItem.ImageIndex = this.lvRuntimes.SmallImageList.Images.Count -1;

                                // Rows whose installed status is UPDATE get the update colour;
                                // other rows keep whatever colour they already had.
                                if (comp.Status == CAdxComponentStatus.UPDATE)
                                    currentItem.BackColor = ConfigCST.updateColor;

                                currentItem.SubItems[0].Text = oRuntime.Name;
                                currentItem.SubItems[1].Text = oRuntime.ServerName;
                                
                                // The installed component's port is preferred; when its dictionary
                                // has none, the main runtime's port from the solution is shown
                                // instead.
                                if (comp.dictionnaryGet("runtime.adxd.adxport") != null)
                                    currentItem.SubItems[2].Text = comp.dictionnaryGet("runtime.adxd.adxport");
                                else
                                    currentItem.SubItems[2].Text = this._adxSolution.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport");

                                currentItem.SubItems[3].Text = comp.Path;
                                // State and version go back to the placeholder before ItemUpdater
                                // runs; its constructor writes the same placeholders again.
                                currentItem.SubItems[4].Text = this._txtHelper.getText("lblRunning");
                                currentItem.SubItems[5].Text = oRuntime.Type;
                                currentItem.SubItems[6].Text = comp.dictionnaryGet("component.runtime.installstatus");
                                currentItem.SubItems[7].Text = this._txtHelper.getText("lblRunning");

                                // Each row that passed the checks gets its own thread;
                                // IsBackground lets the application exit without waiting for slow
                                // servers, and the thread writes its results back through Invoke.
                                ItemUpdater up = new ItemUpdater(currentItem, this._solutionCtrl, this._solutionScopePane, this._cfgConfig);
                                Thread oThrd = new Thread(new ThreadStart(up.update));
                                
                                oThrd.IsBackground = true;
                                oThrd.Start();
                            }
                        }	// else
                    }	// else
                }	// else
            }	// foreach ( ListViewItem currentItem in this.lvRuntimes.Items)

            // Invalidate and PerformLayout make the colour and text changes above visible at once
            // rather than on the next paint.
            this.lvRuntimes.Invalidate(true);
            this.lvRuntimes.PerformLayout();

            // The alert closes once every row has been handled; the background updaters may still
            // be running.
            this._solutionScopePane.Console.FastDialog.closeAlert();
        }	// launch

        /// <summary>
        /// Tools the bar1_ button click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.ToolBarButtonClickEventArgs"/> instance containing the event data.</param>
        protected void toolBar1_ButtonClick(object sender, ToolBarButtonClickEventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Positions in toolBar1.Buttons are 0 start, 1 stop, 2 restart, 3 separator, 4 users,
			// 5 separator, 6 refresh, 7 separator, 8 help; indexes below 5 are the row actions.
			if (this.toolBar1.Buttons.IndexOf(e.Button) < (int)(5)) //tous sauf: refresh & help
            {
                // Row actions need a selected row whose component is not IDLE and whose XML was
                // loaded by activation; otherwise the click does nothing.
                if (this.lvRuntimes.SelectedItems.Count > 0)
                {
                    ListViewItem oItem = this.lvRuntimes.SelectedItems[0];
                    IAdxComponent component = (IAdxComponent)oItem.Tag;

                    // xmlComp is set only by lvRuntimes_ItemActivate and is cleared by load, so a
                    // row must be activated after the last refresh before these buttons act.
                    if (component != null && component.Status != CAdxComponentStatus.IDLE && this.xmlComp != null)
                    {
                        switch (this.toolBar1.Buttons.IndexOf(e.Button))
                        {
                            case (int)(0):
                                // The return values of start and stop are ignored here; only
                                // restart uses stop's result.
                                startService(this.xmlComp, oItem);
                                break;
                            case (int)(1):
                                stopService(this.xmlComp, oItem);
                                break;
                            case (int)(2):
                                // Restart starts only when stop returns true, which includes a
                                // runtime that was already stopped; a refused users prompt or a
                                // failed stop skips the start.
                                if (this.stopService(this.xmlComp, oItem))
                                    this.startService(this.xmlComp, oItem);
                                break;
                            case 4:
                                // The users view gets the row's component; index 3 is a separator
                                // and falls to default.
                                this._solutionCtrl.showUsers((IAdxComponent)oItem.Tag, this._adxSolution);
                                break;
                            default:
                                break;
                        }
                    }	// if (component != null && ...)
                }	// if (this.lvRuntimes.SelectedItems.Count > 0)
                else
                {
                    // With no selection, the click is dropped whatever the button; index 3 is a
                    // separator, so both branches end without action.
                    if (this.toolBar1.Buttons.IndexOf(e.Button) != 3)
                        return; //dispo que si un composant a ete selectionne
                }
            }
            else
            {
                switch (this.toolBar1.Buttons.IndexOf(e.Button))
                {
                    // Refresh rebuilds the rows from the solution and then queries every server
                    // again; launch must follow load, because it walks the rows that load created.
                    case 6: //RefreshPanel
                        this.load();
                        this.launch();
                        break;
                    case 8: //Help
                        this.HelpSolution(sender, e);
                        break;
                    default:
                        break;
                }
            }
        }	// toolBar1_ButtonClick

        /// <summary>
        /// Starts the service.
        /// </summary>
        /// <param name="xmlRuntime">The XML runtime.</param>
        /// <param name="pItem">The p item.</param>
        /// <returns>the result</returns>
        public bool startService(XmlDocument xmlRuntime, ListViewItem pItem)
        {
            // result stays empty unless a remote command runs; the early returns below all happen
            // before that.
            String result = "";
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            if (log.IsDebugEnabled)
            {
                log.Debug("[xmlRuntime=\"" + xmlRuntime
                                    + "\",pItem=\"" + pItem
                                    + "\"]");
            }

            // The server is looked up by the name in column 1 of the row.
            Serveur serveur = ServeurProvider.getServeur(pItem.SubItems[1].Text, this._cfgConfig);
            if (!this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
            {
                // If the server cannot be loaded, the method returns false with no message and no
                // alert.
                return false;
            }	// if (!this._solutionCtrl.chargeServeur(serveur))        
            // The alert is shown before the port checks; every later return path closes it.
            this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgCommandLaunchStart"));


            // Use the port of the runtime
            String init_port = serveur.getPort();
            // The Serveur object is pointed at the runtime port from column 2 so the runtime
            // itself can be probed; init_port keeps the server's own port for the second probe.
            serveur.setPort(pItem.SubItems[2].Text);

            // A runtime that already answers on its port is not started again, and the method
            // returns false.
            if (this._solutionCtrl.isRuntimeStarted(serveur, this._cfgConfig))
            {
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgRuntimeStart");
                this._solutionScopePane.Console.FastDialog.closeAlert();
                return false;
            }


            // This status text is set before the second probe and stays if the start goes ahead.
            this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgRuntimeStop");

            // Back on the server's own port, a second isRuntimeStarted call must succeed before
            // any command is sent; if it fails, the user gets a socket error, it is traced with
            // host and port, and the method returns false.
            serveur.setPort(init_port);

            if (!this._solutionCtrl.isRuntimeStarted(serveur, this._cfgConfig))//ERR_CANT_LAUNCH | ERR_CANT_OPEN
            {
                this._solutionScopePane.Console.FastDialog.closeAlert();
                MessageBox.Show(this._txtHelper.getText("errCantOpenSocket"), this._txtHelper.getText("errCantOpenServer"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                this._traceHelper.error(this._txtHelper.getText("msgRuntimeStart") + "\r\n" + this._txtHelper.getText("errCantOpenSocket")
                                                     + " - " + serveur.getHostName() + " - " + serveur.getPort());
                return false;
            }//false: port plus utilise par autre runtime..

            String strResult = "", strErr = "";
            SadFsq oSadFsq;
            this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgCommandLaunchStart"));
            // Unix and Windows use different commands; the platform comes from the Serveur object.
            if (serveur.PlateForm == ConfigCST.CST_UNIX)
            {
                // On Unix the command runs as the service account whose login and password are
                // read from the activated runtime's XML. SelectSingleNode returns null for a
                // missing node, so reading InnerText throws if either parameter is absent.
                String strUser = xmlRuntime.SelectSingleNode("/repository/params/param[@id='runtime.login.adxserviceusr']/value_current").InnerText;
                String strPwd = xmlRuntime.SelectSingleNode("/repository/params/param[@id='runtime.login.adxservicepwd']/value_current").InnerText;
                // The service credentials are set on the Serveur object and then passed to the
                // SadFsq constructor.
                serveur.setUser(strUser);
                serveur.setPwd(strPwd);
                oSadFsq = new SadFsq(serveur.getHostName(), serveur.getPort(),
                                     serveur.getUser(), serveur.getPwd(),
									 this._cfgConfig); 

                // A random suffix keeps the temporary script name apart between calls; Next
                // returns a non-negative int, giving names such as /tmp/startadxd1234567.
                String strSuffix = Convert.ToString(Config.RANDOM_GENERATOR.Next());
                // The script path is quoted twice because echo strips one level. For path /opt/rt,
                // the file /tmp/startadxdN receives '/opt/rt/tmp/startadxd' followed by an
                // ampersand, since the escaped ampersand is written rather than run. The shell
                // then enters the runtime folder, sources its .profile, appends the current folder
                // to /tmp/pwdpath, moves into tmp and runs the script under nohup.
                String strRunUnixScript = "echo " + quoteUnix(quoteUnix(pItem.SubItems[3].Text + "/tmp/startadxd")) + " \\& > /tmp/startadxd" + strSuffix
                                          + " ; chmod u+x /tmp/startadxd" + strSuffix + "; cd " + quoteUnix(pItem.SubItems[3].Text)
                                          + ";. " + quoteUnix(pItem.SubItems[3].Text + "/.profile")
                                          + "; echo $PWD >> /tmp/pwdpath; cd tmp;nohup /tmp/startadxd" + strSuffix;
                // runUnixCmd returns a status string and fills standard output and standard error
                // through the out parameters.
                result = oSadFsq.runUnixCmd(strRunUnixScript, out strResult, out strErr);
            }
            else
            {
                oSadFsq = new SadFsq(serveur.getHostName(), serveur.getPort(),
                                     serveur.getUser(), serveur.getPwd(),
                                     this._cfgConfig);
                // On Windows the runtime is started as a service named after column 0, with any
                // double quotes removed by quoteDos.
                result = oSadFsq.runDosCmd("net start " + quoteDos(pItem.SubItems[0].Text), out strResult, out strErr);
            }

            this._solutionScopePane.Console.FastDialog.closeAlert();
            // The connection closes before the result boxes; strResult and strErr were already
            // captured.
            oSadFsq.close();

            // Success needs both an OK status and a standard error that is empty after trimming;
            // any error text, even with OK, is reported as a failed launch and traced.
            if (result == AdxServeur.CST_RESPONSE_OK && strErr.Trim() == "")
            {
                MessageBox.Show(result + "\r\n" + strResult + "\r\n" + strErr,
                    this._txtHelper.getText("tipSvcStart"), MessageBoxButtons.OK,MessageBoxIcon.Information);
            }
            else
            {
                MessageBox.Show(this._txtHelper.getText("errCommandLaunch") + "\r\n" + strResult + "\r\n" + strErr + "\r\n" + result,
                    this._txtHelper.getText("tipSvcStart"), MessageBoxButtons.OK,MessageBoxIcon.Error);
                this._traceHelper.error(this._txtHelper.getText("errCommandLaunch") + "\r\n"
                                           + strResult + "\r\n" + strErr + "\r\n" + result);
            }


            // A background ItemUpdater refreshes the row's state and version whatever the outcome;
            // its constructor first resets columns 4 and 7 to the placeholder on this thread.
            ItemUpdater up = new ItemUpdater(pItem, this._solutionCtrl, this._solutionScopePane, this._cfgConfig);
            Thread oThrd = new Thread(new ThreadStart(up.update));
            oThrd.IsBackground = true;
            oThrd.Start();

            // Retablit port
            serveur.setPort(pItem.SubItems[2].Text);
            // True only when the command reported OK and the runtime now answers on its own port,
            // which the line above restored; a slow start can therefore return false even after a
            // good command.
            return result == AdxServeur.CST_RESPONSE_OK && this._solutionCtrl.isRuntimeStarted(serveur, this._cfgConfig);
        }	// startService

        /// <summary>
        /// Stops the service.
        /// </summary>
        /// <param name="xmlRuntime">The XML runtime.</param>
        /// <param name="pItem">The p item.</param>
        /// <returns>the result</returns>
        public bool stopService(XmlDocument xmlRuntime, ListViewItem pItem)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			if (log.IsDebugEnabled)
            {
                log.Debug("[xmlRuntime=\"" + xmlRuntime
                                    + "\",pItem=\"" + pItem
                                    + "\"]");
            }

            // Same server lookup and two-port probing as startService, with the first test
            // reversed.
            Serveur serveur = ServeurProvider.getServeur(pItem.SubItems[1].Text, this._cfgConfig);
            if (!this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
            {
                return false;
            }	// if (!this._solutionCtrl.chargeServeur(serveur))        
            this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgCommandLaunchStop"));


            // Use the port of the runtime
            String init_port = serveur.getPort();
            // Probing first uses the runtime port from column 2; init_port keeps the server's own
            // port.
            serveur.setPort(pItem.SubItems[2].Text);


            // A runtime that does not answer counts as stopped, and the method returns true, so a
            // restart goes on to start it.
            if (!this._solutionCtrl.isRuntimeStarted(serveur, this._cfgConfig)) //RUNTIME ALREADY STOPPED
            {
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgRuntimeStop"); //"Runtime arrete";
                this._solutionScopePane.Console.FastDialog.closeAlert();
                return true;
            }


            // Back on the server's own port, which must answer before anything is sent; otherwise
            // a socket error is shown and false is returned.
            this._solutionScopePane.Console.StatusText = this._txtHelper.getText("msgRuntimeStart");
            serveur.setPort(init_port);

            if (!this._solutionCtrl.isRuntimeStarted(serveur, this._cfgConfig))//ERR_CANT_LAUNCH | ERR_CANT_OPEN
            {
                this._solutionScopePane.Console.FastDialog.closeAlert();
                MessageBox.Show(this._txtHelper.getText("errCantOpenSocket"),
                                this._txtHelper.getText("errCantOpenServer"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
                this._traceHelper.error(this._txtHelper.getText("errCantOpenSocket") +
                                           " - " + serveur.getHostName() + " - " + serveur.getPort());
                return false;
            }//false: port plus utilise par autre runtime..


            // Server name, path and port are read from the activated XML, path and port from
            // value_init rather than value_current; they are used only to list sessions.
            String strServerName = xmlRuntime.SelectSingleNode("/repository/params/param[@id='component.runtime.servername']/value_current").InnerText;
            String strAdxPath = xmlRuntime.SelectSingleNode("/repository/params/param[@id='component.runtime.path']/value_init").InnerText;
            String strAdxPort = xmlRuntime.SelectSingleNode("/repository/params/param[@id='runtime.adxd.adxport']/value_init").InnerText.Trim();
            // For any application type other than BI, the connected sessions are counted before
            // stopping; BI applications skip the user check.
            if (this._adxSolution.ComponentApplication.Type != "BI")
            {
                Frm_Sessions frmSess = new Frm_Sessions(this._adxSolution, strServerName, strAdxPort, strAdxPath, this._solutionCtrl, this._cfgConfig);
                frmSess.chargeListeUtilisateurs();
                // NbUsers of -1 takes the errLstUsersVerif prompt and a positive count takes the
                // users-still-connected prompt; in both, answering No returns false, and a count
                // of zero goes straight on.
                if (frmSess.NbUsers == -1)
                {
                    this._solutionScopePane.Console.FastDialog.closeAlert();
                    if (MessageBox.Show(this._txtHelper.getText("errLstUsersVerif"), this._txtHelper.getText("tipLstUserConnect"),
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.No)
                        return false;
                }
                else
                {
                    if (frmSess.NbUsers > 0)
                    {
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        if (MessageBox.Show(this._txtHelper.getText("msgUsersStillConnected"), this._txtHelper.getText("tipLstUserConnect"),
                                            MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.No)
                            return false;
                    }
                }
            }

            // The alert is shown again, because the prompts above close it.
            this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgCommandLaunchStop"));
            String strResult = "", strErr = "";
            String result = "";
            SadFsq oSadFsq;
            if (serveur.PlateForm == ConfigCST.CST_UNIX)
            {
                // As in startService, the Unix stop runs under the service login and password from
                // the XML, and a missing node makes InnerText throw.
                String strUser = xmlRuntime.SelectSingleNode("/repository/params/param[@id='runtime.login.adxserviceusr']/value_current").InnerText;
                String strPwd = xmlRuntime.SelectSingleNode("/repository/params/param[@id='runtime.login.adxservicepwd']/value_current").InnerText;
                serveur.setUser(strUser);
                serveur.setPwd(strPwd);
                oSadFsq = new SadFsq(serveur.getHostName(), serveur.getPort(),
                                     serveur.getUser(), serveur.getPwd(), 
									 this._cfgConfig); 

                // Recherche le pid de cet ADXd
                String[] strArrayFilter = { pItem.SubItems[0].Text, pItem.SubItems[2].Text };//servicename et port
                // Two searches run, one on the service name from column 0 and one on the port from
                // column 2, each looking for adxd processes launched with -s followed by that
                // value.
                foreach (String strFound in strArrayFilter)
                {
                    // The pipeline lists processes, keeps adxd lines containing the pattern, drops
                    // the grep process itself and prints the PID column. For name X the shell
                    // passes \-s X to grep, and the backslash stops grep from reading the pattern
                    // as an option.
                    result = oSadFsq.runUnixCmd("ps -ef | grep \"adxd\" | grep " + quoteUnix("\\-s " + strFound) + " | grep -v \"grep\" | awk '{print $2}'", out strResult, out strErr);
                    // A non-OK status or any standard error text ends the search loop early.
                    if (result != AdxServeur.CST_RESPONSE_OK || strErr.Trim() != "")
                    {
                        break;
                    }

                    // Empty output means no process matched this filter, and the next filter is
                    // tried; otherwise the trimmed output, one or more PIDs, goes to kill.
                    if (strResult.Trim() != "")
                    {
                        // Envoie signal d'arret soft...
                        result = oSadFsq.runUnixCmd("echo $PWD >> /tmp/pwdpath ; kill -USR1 " + strResult.Trim(), out strResult, out strErr);
                        // USR1 goes to the PIDs found, after the remote current folder is appended
                        // to /tmp/pwdpath; a failing kill forces result to NOK, so the error box
                        // is shown below.
                        if (result != AdxServeur.CST_RESPONSE_OK || strErr.Trim() != "")
                        {
                            result = AdxServeur.CST_RESPONSE_NOK;
                            break;
                        }
                    }
                }	// foreach (String strFound in strArrayFilter)
            }	// if (serveur.PlateForm == ConfigCST.CST_UNIX)
            else
            {
                oSadFsq = new SadFsq(serveur.getHostName(), serveur.getPort(),
                                     serveur.getUser(), serveur.getPwd(),
                                     this._cfgConfig);
                // On Windows the service named in column 0 is stopped with net stop.
                result = oSadFsq.runDosCmd("net stop " + quoteDos(pItem.SubItems[0].Text), out strResult, out strErr);
            }	// else

            this._solutionScopePane.Console.FastDialog.closeAlert();
            oSadFsq.close();
            // On success only non-empty output is shown; on Unix, a run where no process matched
            // leaves no output.
            if (result == AdxServeur.CST_RESPONSE_OK)
            {
                if (strResult.Trim() != "")
                {
                    MessageBox.Show(strResult,
                        this._txtHelper.getText("tipSvcStop"), MessageBoxButtons.OK,MessageBoxIcon.Information);
                }
            }	// if (result == AdxServeur.CST_RESPONSE_OK)
            else
            {
                // Failures show the command's output, error text and status together.
                MessageBox.Show(this._txtHelper.getText("errCommandLaunch") + "\r\n" + strResult + "\r\n" + strErr + "\r\n" + result,
                    this._txtHelper.getText("errUnknow"), MessageBoxButtons.OK,MessageBoxIcon.Information);
            }	// else

            // The row's state is refreshed in the background after any outcome.
            ItemUpdater up = new ItemUpdater(pItem, this._solutionCtrl, this._solutionScopePane, this._cfgConfig);
            Thread oThrd = new Thread(new ThreadStart(up.update));
            oThrd.IsBackground = true;
            oThrd.Start();

            // Retablit port
            serveur.setPort(pItem.SubItems[2].Text);
            // True when the command was OK and the runtime no longer answers on its own port; a
            // runtime still shutting down yields false, and restart then does not start it.
            return result == AdxServeur.CST_RESPONSE_OK && !this._solutionCtrl.isRuntimeStarted(serveur, this._cfgConfig);
        }	// stopService

        /// <summary>
        /// Lvs the runtimes_ selected item change.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void lvRuntimes_SelectedItemChange(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Selection changes only reapply the update colour; column 6 is upper-cased before
			// convertStatus, and nothing is reset when the status is not UPDATE.
			if (this.lvRuntimes.SelectedItems.Count > 0 )
            {
                ListViewItem oItem = this.lvRuntimes.SelectedItems[0];
                if (ModuleCtrl.convertStatus(oItem.SubItems[6].Text.ToUpper()) == CAdxComponentStatus.UPDATE)
                    oItem.BackColor = ConfigCST.updateColor;
            }	// if (this.lvRuntimes.SelectedItems.Count > 0 )
        }	// lvRuntimes_SelectedItemChange

        /// <summary>
        /// Lvs the runtimes_ item activate.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void lvRuntimes_ItemActivate(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Activating another row would drop unsaved edits in the editor, so with _bHasModif
			// set the user must confirm; answering No keeps the current editor and XML.
			if (this._bHasModif)
            {
                if (MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titConfirmAsk"),
                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    return;
            }	// if (this._bHasModif)

            // The old XML and the modification flag are cleared before loading, so a failed load
            // leaves the row actions inert.
            this.xmlComp = null;
            this._bHasModif = false;
            // This relies on a selected row being present, as with the one-click activation set in
            // InitializeComponent.
            ListViewItem oItem = this.lvRuntimes.SelectedItems[0];
            try
            {
                // Any exception here marks the row as in a failed launch check and reports the
                // message; xmlComp then stays null and no editor is built.
                this.xmlComp = this._solutionCtrl.getXmlValueFromComponent((IAdxComponent)oItem.Tag);
            }
            catch (Exception oEx)
            {
                oItem.SubItems[4].Text = this._txtHelper.getText("lblUnknow");
                oItem.SubItems[6].Text = this._txtHelper.getText("errCompNotFoundAdxInstall");
                oItem.BackColor = Color.Red;
                oItem.ForeColor = Color.White;
                this._solutionScopePane.Console.FastDialog.closeAlert();
                MessageBox.Show(this._txtHelper.getText("errLoadRuntime") + "\r\n" + oEx.Message, this._txtHelper.getText("msgLoadRuntime"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            if (this.xmlComp != null)
            {
                this.panel4.SuspendLayout();
                // The editor area gets its 200-pixel height only when it is first shown, so a
                // height set later with the splitter is kept on further activations.
                if (!this.panel4.Visible)
                {
                    this.panel4.Height = 200;
                    this.panel4.Visible = true;
                }
                // Earlier editors are removed; a new ObdelixComposant is built for every
                // activation and stored in compRuntime, which getUpdatedRuntimeComponent reads.
                this.panel4.Controls.Clear();

                this.compRuntime = new ObdelixComposant(this._cfgConfig);
                this.compRuntime.Dock = System.Windows.Forms.DockStyle.Fill;
                this.compRuntime.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
                this.compRuntime.Location = new System.Drawing.Point(3, 3);
                this.compRuntime.Name = "adxCompRuntime";
                this.compRuntime.Size = new System.Drawing.Size(574, 144);
                this.compRuntime.TabIndex = 0;
                this.panel4.Controls.Add(this.compRuntime);

                // An ORACLE database type selects GetDatatypeForParamOra; any other type selects
                // GetDatatypeForParamSQL.
                if (this._adxSolution.ComponentDatabase.Type == "ORACLE")
                    this.compRuntime.init(new ObdelixComposant.GetDatatypeDelegate(this._solutionCtrl.GetDatatypeForParamOra), this._cfgConfig);
                else
                    this.compRuntime.init(new ObdelixComposant.GetDatatypeDelegate(this._solutionCtrl.GetDatatypeForParamSQL), this._cfgConfig);

                // Icon and title come from the row columns (type, install status, server) rather
                // than from the XML.
                this.compRuntime.Icon = ModuleCtrl.getComponentIco("RUNTIME", oItem.SubItems[5].Text, ModuleCtrl.convertStatus(oItem.SubItems[6].Text.ToUpper()), this._cfgConfig);
                this.compRuntime.Title = ModuleCtrl.getComponentTitle("RUNTIME", oItem.SubItems[5].Text, oItem.SubItems[1].Text, this._cfgConfig);
                // Editor fields are filled from the XML under the /repository root, the same root
                // that the start and stop XPath queries use.
                this.compRuntime.chargeComponentFromXml(this.xmlComp, "/repository");
                // The handler is attached after loading, so filling the editor does not count as a
                // modification.
                this.compRuntime.ValueChanged += new PropertyChangedEventHandler(this.AdxComposant_ValueChanged);

                this.panel4.ResumeLayout();
                // The splitter appears last, once the editor panel is in place.
                this.splitter1.Visible = true;
            }
        }	// lvRuntimes_ItemActivate

        /// <summary>
        /// Adx the composant_ value changed.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="PropertyChangedEventArgs"/> instance containing the event data.</param>
        protected virtual void AdxComposant_ValueChanged(object sender, PropertyChangedEventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Set on every editor change; load and each new activation clear it, and it drives the
			// confirmation prompts before activation and before adding.
			this._bHasModif = true;
        }	// this.AdxComposant_ValueChanged

        /// <summary>
        /// Addes the runtime_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected virtual void addRuntime_Click(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// sinon on ecrase!!!
            if (this._bHasModif && this._bHasModif && MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titAddRuntime"),
                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
            {
                // Declining the prompt leaves both the panel and the solution unchanged.
                return;
            }

			// The picker offers only RUNTIME components of type TEST or FULL.
			String[] families = new String[1];
			families[0] = "RUNTIME";

			String[] types = new String[2];
			types[0] = "TEST";
			types[1] = "FULL";
              
			// ITEM mode with no initial object; the picker gets its components through the
			// solution controller's GetItemComponentDelegate.
			AdxFrmInstallation.InstallationType insType = AdxFrmInstallation.InstallationType.ITEM;
			var frmInst = new AdxFrmInstallation(insType, null,
												new AdxFrmInstallation.GetItemComponentDelegate(this._solutionCtrl.GetItemComponentDelegate),
												families, types, false,
												false, this._cfgConfig);

			if(frmInst.ShowDialog() == DialogResult.OK)
			{

				Boolean continuer = true;
				// The chosen component is checked against the main runtime before it is added;
				// each failing check shows its own error and skips the checks after it.
				IAdxComponent cmp = (IAdxComponent)frmInst.SelectedObject;

				// A TEST runtime must sit on the main runtime's host; both names go through
				// Serveur.getFullHostName before comparing.
				if (cmp.Type == "TEST" && Serveur.getFullHostName(cmp.ServerName, this._cfgConfig)
						!= Serveur.getFullHostName(this._adxSolution.ComponentRuntimeMain.ServerName, this._cfgConfig))
				{
					MessageBox.Show(this._txtHelper.getText("errDistantTest"), this._txtHelper.getText("titVerifAdxParams"),
						MessageBoxButtons.OK, MessageBoxIcon.Error);
                    continuer = false;
				}

				// A runtime whose platform is the Unix constant is refused when the solution
				// database type is SQLSERVER.
				if (continuer && cmp.dictionnaryGet("component.runtime.platform") == ConfigCST.CST_UNIX
					&& this._adxSolution.ComponentDatabase.Type == "SQLSERVER")
				{
					MessageBox.Show(this._txtHelper.getText("errDBTypSQLUnix"), this._txtHelper.getText("titVerifAdxParams"),
						MessageBoxButtons.OK, MessageBoxIcon.Error);
                    continuer = false;
				}

				// A FULL runtime must be on a different host from the main runtime, the reverse of
				// the TEST rule.
				if (continuer && cmp.Type == "FULL" && Serveur.getFullHostName(cmp.ServerName, this._cfgConfig)
						== Serveur.getFullHostName(this._adxSolution.ComponentRuntimeMain.ServerName, this._cfgConfig))
				{
					MessageBox.Show(this._txtHelper.getText("errNoDistantFull"), this._txtHelper.getText("titVerifAdxParams"),
						 MessageBoxButtons.OK, MessageBoxIcon.Error);
					continuer = false;
				}

				if (continuer)
				{
					// A component that passes all checks is added, the solution is saved and the
					// view is reloaded; nothing is saved when any check fails.
					this._adxSolution.Components.Add((IAdxComponent)frmInst.SelectedObject);
					this._solutionCtrl.saveSolution(this._adxSolution, true, this._cfgConfig);
					this.refreshSolution();
				}
			}	// if (frmInst.ShowDialog() == DialogResult.OK) : Ajout runtime dans solution

        }	// addRuntime_Click

        /// <summary>
        /// Configs the runtime_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected virtual void ConfigRuntime_Click(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// All four conditions are checked left to right: editor shown, XML loaded, a Yes from
			// the user, then verifRuntimeParams, which contacts the server only after the Yes.
			if (this.panel4.Visible && this.xmlComp != null &&
                MessageBox.Show(this._txtHelper.getText("msgConfirmConfig"), this._txtHelper.getText("titConfirmAsk"),
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes
                && this.verifRuntimeParams())
            {
                try
                {
                    // The edited values are merged into a new component; the row's own component
                    // supplies only the name, server and type.
                    IAdxComponent cmp = this.getUpdatedRuntimeComponent();
                    String componentName = ((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Name;
                    String serveurName = ((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).ServerName;
                    // The argument is a slash followed by the runtime type, for example /TEST for
                    // a TEST runtime.
                    String cmpCst = "/" + ((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Type;

					// SrvRuntime gets the solution, the edited component as XML and that single
					// argument; AdxFrmProgress runs it in a modal dialog.
					ZALTALIA.SrvRuntime srvRuntime = new ZALTALIA.SrvRuntime(this._adxSolution, cmp.toXml(), new String[] { cmpCst }, this._solutionCtrl, this._cfgConfig);
					var adxAssistant = new AdxFrmProgress(srvRuntime, this._cfgConfig);
					adxAssistant.StrTitre = this._txtHelper.getText("msgConfigOf") + " " + componentName + " " + this._txtHelper.getText("motOn") + " " + serveurName;

					adxAssistant.ShowDialog();
					// The progress trace is appended to this panel's trace unless that is the
					// global trace object.
					if(this._traceHelper != Config.GLOBALTRACE)
					{
						this._traceHelper.info("------------------------------------------------------------------\r\n" + adxAssistant.StrTrace);
					}
                }
                catch (Exception oEx)
                {
                    // Errors while building or running the progress dialog are shown and traced,
                    // not rethrown.
                    MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + oEx.Message, this._txtHelper.getText("titProgress"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
                    this._traceHelper.error(this._txtHelper.getText("titAdxConfiguration") + "\r\n" +
                                            this._txtHelper.getText("errProgressEchec") + "\r\n" + oEx.Message);
                }
                // The solution is refreshed after success and failure alike.
                this.refreshSolution();
            }	// if ( this.panel4.Visible )
        }	// ConfigRuntime_Click

        /// <summary>
        /// Deletes the runtime_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected virtual void DeleteRuntime_Click(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
            // Same gate as configuring: editor shown, XML loaded, and a Yes to the unconfigure
            // question.
            if (this.panel4.Visible && this.xmlComp != null &&
                MessageBox.Show(this._txtHelper.getText("msgConfirmUnConfig"), this._txtHelper.getText("titConfirmAsk"),
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                // A MAIN runtime is refused here with an error and is never unconfigured.
                if (((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Type == "MAIN")
                {
                    MessageBox.Show(this._txtHelper.getText("errDeconfMainOnly"), this._txtHelper.getText("titDeconfAbort"),
                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                // An IDLE component is only dropped from the solution, which is then saved and the
                // list refreshed; no remote command runs.
                if (((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Status == CAdxComponentStatus.IDLE)
                {
                    this._adxSolution.Components.Remove((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag);
                    this._solutionCtrl.saveSolution(this._adxSolution, true, this._cfgConfig);
                    this.refresh_ButtonClick(null, null);
                    return;
                }
                // With users connected, the users list is shown instead, and nothing is removed.
                if (this._solutionCtrl.isUserConnected((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag, this._adxSolution))
                {
                    this._solutionCtrl.showUsers((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag, this._adxSolution);
                    return;
                }	// if (this._solutionCtrl.isUserConnected((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag, this._adxSolution))

                // For a TEST runtime, a FULL runtime with the same port text blocks removal unless
                // its state column shows the stopped label.
                Boolean bdeconfTest = true;
                if (((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Type == "TEST")
                {
                    String port = this.lvRuntimes.SelectedItems[0].SubItems[2].Text;
                    
                    foreach (ListViewItem runtimeItem in this.lvRuntimes.Items)
                    {
                        // Port and type are read from the columns; type is compared with FULL
                        // case-sensitively.
                        String runtimePort = runtimeItem.SubItems[2].Text;
                        String type = runtimeItem.SubItems[5].Text;

                        if (type == "FULL")
                        {
                            if (runtimePort == port)
                            {
                                // Runtime demarre
                                if (runtimeItem.SubItems[4].Text == this._txtHelper.getText("lblStateStart"))
                                {
                                    // The state text is what ItemUpdater wrote, so a row still
                                    // showing the running placeholder or an error label also
                                    // blocks removal. Example: TEST and FULL both on port 1801
                                    // with FULL shown as started, and the removal is refused.
                                    bdeconfTest = false;
                                    MessageBox.Show(this._txtHelper.getText("msgDeconfRuntimeTest"), this._txtHelper.getText("titDeconfAbort"),
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                                else if (runtimeItem.SubItems[4].Text != this._txtHelper.getText("lblStateStop"))
                                {
                                    // Si etat inconnu dconf pas autorise evidemment!!
                                    bdeconfTest = false;
                                    MessageBox.Show(this._txtHelper.getText("msgDeconfRuntimeTest"), this._txtHelper.getText("titDeconfAbort"),
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                            }
                        }
                    }	// foreach(ListViewItem runtimeItem in this.lvRuntimes.Items)

                }	// if( ((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Type == "TEST" )

                {
    				// The edited component and the server are prepared even when removal is
    				// blocked; the question and the removal run only while bdeconfTest is true.
    				var compToDeconfig = this.getUpdatedRuntimeComponent();
                    String componentName = ((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Name;
                    String serveurNameOfComp = ((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).ServerName;

    				Serveur serveurOfComp = ServeurProvider.getServeur(serveurNameOfComp, this._cfgConfig);
    				// The server object is pointed at the runtime's own port from its dictionary.
    				serveurOfComp.setPort(((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).dictionnaryGet("runtime.adxd.adxport"));

	                // YesNoCancel is asked, but only Yes goes ahead; No and Cancel both leave the
	                // runtime configured.
	                if(bdeconfTest
						 && MessageBox.Show(this._txtHelper.getText("msgAskDeconfRuntime"), this._txtHelper.getText("btnDeconf"),
		                                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == DialogResult.Yes)
					{
		                try
		                {
		                    String cmpCst = "/" + ((IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag).Type;

							// Same SrvRuntime call as configuring, with /drop added after the type
							// argument.
							ZALTALIA.SrvRuntime srvRuntime = new ZALTALIA.SrvRuntime(this._adxSolution, compToDeconfig.toXml(), new String[] { cmpCst, "/drop" }, this._solutionCtrl, this._cfgConfig);
							var adxAssistant = new AdxFrmProgress(srvRuntime, this._cfgConfig);
							adxAssistant.StrTitre = this._txtHelper.getText("lblDeconfOf") + " " + componentName + " " + this._txtHelper.getText("motOn") + " " + serveurNameOfComp;

							adxAssistant.ShowDialog();
							if(this._traceHelper != Config.GLOBALTRACE)
							{
								this._traceHelper.info("------------------------------------------------------------------\r\n" + adxAssistant.StrTrace);
							}
		                }	// try
		                catch (Exception oEx)
		                {
		                    MessageBox.Show(this._txtHelper.getText("errProgressEchec") + "\r\n" + oEx.Message, this._txtHelper.getText("titProgress"),
		                                        MessageBoxButtons.OK, MessageBoxIcon.Error);
		                    this._traceHelper.error(this._txtHelper.getText("titAdxConfiguration") + "\r\n" +
		                                            this._txtHelper.getText("errProgressEchec") + "\r\n" + oEx.Message);
		                }
		                // The refresh follows every attempt, successful or not.
		                this.refreshSolution();
	    			}	// if( MessageBox.Show...
				}
            }	// if ( this.panel4.Visible &&
        }	// DeleteRuntime_Click

        /// <summary>
        /// Adxes the volume_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected virtual void adxVolume_Click(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Ouvre la connexion
            Serveur serveur = ServeurProvider.getServeur(this._adxSolution.ComponentRuntimeMain.ServerName, this._cfgConfig);
            // The volume file is always the main runtime's, whatever row is selected, and no
            // activation is needed.
            if (!this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
            {
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errCanConnect");
                return;
            }	// if (!this._solutionCtrl.chargeServeur(serveur))

            // A SadFsq built from the Serveur object must connect before any file can be read or
            // written.
            SadFsq sFsq = new SadFsq(serveur, this._cfgConfig);
            String result = sFsq.connect();
            if (result != AdxServeur.CST_RESPONSE_OK)
            {
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errCanConnect");
                MessageBox.Show(this._txtHelper.getText("errCanConnect") + "\r\n" + result, this._txtHelper.getText("titDlgAdxvolumes"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }	// if (result != AdxServeur.CST_RESPONSE_OK)

            // Charge le fichier
            String strPath = this._adxSolution.ComponentRuntimeMain.Path;
            // The separator follows the platform reported by the connection; a main path of
            // /opt/rt gives /opt/rt/adxvolumes on Unix.
            if (sFsq.PlateForm == ConfigCST.CST_UNIX)
            {
                strPath = strPath + ConfigCST.CST_UNIX_SEP + "adxvolumes";
            }	// if (sFsq.PlateForm == ConfigCST.CST_UNIX)
            else
            {
                strPath = strPath + ConfigCST.CST_WIN32_SEP + "adxvolumes";
            }	// if (sFsq.PlateForm != ConfigCST.CST_UNIX)

            String contents = "";
            // readFile returns a status string and hands the text back through contents.
            result = sFsq.readFile(strPath, out contents);
            if (result != AdxServeur.CST_RESPONSE_OK)
            {
                this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errLoadAdxVolume");
                MessageBox.Show(this._txtHelper.getText("errLoadAdxVolume") + "\r\n" + result, this._txtHelper.getText("titDlgAdxvolumes"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }	// if (result != AdxServeur.CST_RESPONSE_OK)
            else
            {
                // Editeur de fichier
                // d'abord je remplace \r par :\n , tous les deux pour apres avoir \r\n
                var frmAdxVol = new Forms.Frm_AdxVol(this._adxSolution, this._solutionCtrl, this._cfgConfig);
                // Line endings are made uniform for the editor. "a\r\nb" goes to "a\nb", then
                // "a\r\nb". A lone "\r" or "\n" also becomes "\r\n". Blank lines are kept.
                frmAdxVol.AdxVolumeText = contents.Replace("\r\n", "\n").Replace("\r", "\n").Replace("\n", "\r\n");

                if (frmAdxVol.ShowDialog() == DialogResult.OK)
                {
                    // Saved text is turned back into bare newline endings before upload, whatever
                    // the platform.
                    contents = frmAdxVol.AdxVolumeText.Replace("\r\n", "\n");
                    result = sFsq.putFile(strPath, contents);
                    if (result != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errPutAdxVolume");
                        MessageBox.Show(this._txtHelper.getText("errPutAdxVolume") + "\r\n" + result, this._txtHelper.getText("titDlgAdxvolumes"),
                                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }	// if (result != AdxServeur.CST_RESPONSE_OK)
                }	// if (frmAdxVol.ShowDialog() == DialogResult.OK)
            }
            // The connection closes after the read, the edit and the write.
            sFsq.close();


        }	// adxVolume_Click

        /// <summary>
        /// Mnus the edit tmp dir_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected virtual void mnuEditTmpDir_Click(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// This needs an activated row; without one the menu entry does nothing.
			if (this.panel4.Visible && this.xmlComp != null)
            {
                // Path and server come from the row's component, not from the edited values.
                IAdxComponent cloneComp = (IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag;

                String path = cloneComp.Path;
                // Unix runtimes browse the tmp folder with a slash, others with a backslash, under
                // the runtime path.
                if (cloneComp.dictionnaryGet("component.runtime.platform") == ConfigCST.CST_UNIX)
                    path += "/tmp";
                else
                    path += "\\tmp";

				Serveur serveur = ServeurProvider.getServeur(cloneComp.ServerName, this._cfgConfig);
                // The viewer replaces the console's module panel only when the server loads;
                // otherwise nothing happens.
                if (this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
                    this._solutionScopePane.Console.setModulePanel(new DirectoryFileViewer(this._modSolution, path, serveur, this._cfgConfig));
            }	// if (this.panel4.Visible && this.xmlComp != null)
        }	// mnuEditTmpDir_Click

        /// <summary>
        /// Mnus the edit env_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected virtual void mnuEditEnv_Click(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			if (this.panel4.Visible && this.xmlComp != null)
            {
                IAdxComponent cloneComp = (IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag;

                String path = cloneComp.Path;
                // type tells FileEditorPanel the file kind; bat is the default and is set again
                // below.
                String type = "bat";
                // Unix opens .profile in the runtime folder as sh; Windows opens bin\env.bat as
                // bat.
                if (cloneComp.dictionnaryGet("component.runtime.platform") == ConfigCST.CST_UNIX)
                {
                    path += "/.profile";
                    type = "sh";
                }
                else
                {
                    path += "\\bin\\env.bat";
                    type = "bat";
                }
				
				Serveur serveur = ServeurProvider.getServeur(cloneComp.ServerName, this._cfgConfig);
                if (this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
                    this._solutionScopePane.Console.setModulePanel(new FileEditorPanel(this._modSolution, path, type, serveur, this._cfgConfig));
            }	// if ( this.panel4.Visible && this.xmlComp != null )
        }	// mnuEditEnv_Click

        /// <summary>
        /// Mnus the edit ad crap_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected virtual void mnuEditAdCrap_Click(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			if (this.panel4.Visible && this.xmlComp != null)
            {
                IAdxComponent cloneComp = (IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag;

                String path = cloneComp.Path;
                String type = "bat";
                // Unix edits ebin/adcrap.local; Windows picks the ORACLE or the other local batch
                // file by database type.
                if (cloneComp.dictionnaryGet("component.runtime.platform") == ConfigCST.CST_UNIX)
                {
                    path += "/ebin/adcrap.local";
                    type = "sh";
                }
                else
                {
                    if (this._adxSolution.ComponentDatabase.Type == "ORACLE")
                        path += "\\ebin\\adcrapora_local.bat";
                    else
                        path += "\\ebin\\adcrapss7_local.bat";
                    type = "bat";
                }
                Serveur serveur = ServeurProvider.getServeur(cloneComp.ServerName, this._cfgConfig);
                if (this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
                {
                    // The alert stays up during connection and the existence check, and closes
                    // before any prompt.
                    this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgLoadFile"));

                    SadFsq oSadFsq = new SadFsq(serveur, this._cfgConfig);
                    String result = oSadFsq.connect();
                    if (result != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._solutionScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(this._txtHelper.getText("errCanConnect") + "\r\n" + result, this._txtHelper.getText("msgLoadFile"),
                                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }	// if (result != AdxServeur.CST_RESPONSE_OK)
                    // Fichier non existant
                    else
                    {
                        // Any non-OK answer from isFileExist is treated as a missing file.
                        result = oSadFsq.isFileExist(path);
                        if (result != AdxServeur.CST_RESPONSE_OK)
                        {
                            this._solutionScopePane.Console.FastDialog.closeAlert();
                            // Yes copies a template first, No opens the editor on the missing file
                            // as it is, and Cancel stops; each path closes the connection.
                            DialogResult dlgResult = MessageBox.Show(this._txtHelper.getText("askCreateAdCrap"),
                                                                     this._txtHelper.getText("msgLoadFile"),
                                                                     MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                            if (dlgResult == DialogResult.Cancel)
                            {
                                oSadFsq.close();
                                return;
                            }
                            else
                                if (dlgResult == DialogResult.No)
                            {
                                oSadFsq.close();
                                // Editeur de fichier
                                this._solutionScopePane.Console.setModulePanel(new FileEditorPanel(this._modSolution, path, type, serveur, this._cfgConfig));
                                return;
                            }
                            else
                                    if (dlgResult == DialogResult.Yes)
                            {
                                this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._txtHelper.getText("msgLoadFile"));

                                // Copie (soit .std (Unix), soit 8, 9 ou rien.bat (Windows))
                                String strCommand;
                                // Template choice: Unix copies adcrap.std, Windows with the ORACLE
                                // type copies adcrapora_std.bat, and other database types choose
                                // by version.
                                if (cloneComp.dictionnaryGet("component.runtime.platform") == ConfigCST.CST_UNIX)
                                    strCommand = "cp " + quoteUnix(cloneComp.Path + "/ebin/adcrap.std") + " " + quoteUnix(path);
                                else
                                {
                                    if (this._adxSolution.ComponentDatabase.Type == "ORACLE")
                                        strCommand = "copy " + quoteDos(cloneComp.Path + "\\ebin\\adcrapora_std.bat") + " " + quoteDos(path);
                                    else
                                    {
                                        // Version 8 or 2000 tries the std8 template and version 9
                                        // tries std9; either falls back to adcrapss7_std.bat when
                                        // the specific file is missing, and any other version
                                        // aborts with an error.
                                        String strVersion = this._adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver");

                                        if (strVersion == "8" || strVersion == "2000")
                                        {
                                            strCommand = "copy " + quoteDos(cloneComp.Path + "\\ebin\\adcrapss7_std8.bat") + " " + quoteDos(path);
                                            // The copy command is built before the check and is
                                            // replaced when the specific template is absent.
                                            result = oSadFsq.isFileExist(cloneComp.Path + "\\ebin\\adcrapss7_std8.bat");
                                            if (result != AdxServeur.CST_RESPONSE_OK)
                                                strCommand = "copy " + quoteDos(cloneComp.Path + "\\ebin\\adcrapss7_std.bat") + " " + quoteDos(path);
                                        }
                                        else
                                            if (strVersion == "9")
                                        {
                                            strCommand = "copy " + quoteDos(cloneComp.Path + "\\ebin\\adcrapss7_std9.bat") + " " + quoteDos(path);
                                            result = oSadFsq.isFileExist(cloneComp.Path + "\\ebin\\adcrapss7_std9.bat");
                                            if (result != AdxServeur.CST_RESPONSE_OK)
                                                strCommand = "copy " + quoteDos(cloneComp.Path + "\\ebin\\adcrapss7_std.bat") + " " + quoteDos(path);
                                        }
                                        else
                                        {
                                            oSadFsq.close();
                                            this._solutionScopePane.Console.FastDialog.closeAlert();
                                            MessageBox.Show(this._txtHelper.getText("errDBMustConfigure"), this._txtHelper.getText("msgLoadFile"),
                                                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return;
                                        }
                                    }
                                }
                                String strResult, strErr;
                                // runCmd runs the copy; any standard error text counts as failure,
                                // since strErr is compared untrimmed.
                                result = oSadFsq.runCmd(strCommand, out strResult, out strErr);
                                if (result != AdxServeur.CST_RESPONSE_OK || strErr != "")
                                {
                                    oSadFsq.close();
                                    this._solutionScopePane.Console.FastDialog.closeAlert();
                                    MessageBox.Show(this._txtHelper.getText("errLoadFile") + "\r\n" + result + "\r\n" + strErr, this._txtHelper.getText("msgLoadFile"),
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    return;
                                }
                                oSadFsq.close();

                                // Editeur de fichier
                                this._solutionScopePane.Console.setModulePanel(new FileEditorPanel(this._modSolution, path, type, serveur, this._cfgConfig));
                                return;
                            }
                        }	// if (result != AdxServeur.CST_RESPONSE_OK)
                        // Fichier existant
                        else
                        {
                            // An existing file opens straight in the editor.
                            oSadFsq.close();
                            // Editeur de fichier
                            this._solutionScopePane.Console.setModulePanel(new FileEditorPanel(this._modSolution, path, type, serveur, this._cfgConfig));
                        }
                    }
                }	// if (this._solutionCtrl.chargeServeur(serveur))
            }
        }	// mnuEditAdCrap_Click

        /// <summary>
        /// Helps the solution.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        public void HelpSolution(object sender, EventArgs e)
        {
	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// The help file comes from resources and may be null, in which case nothing is shown;
			// a new Button serves as the parent control for the topic.
			Resources.Help.HelpObject helpObj = (Resources.Help.HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", this._cfgConfig);
            if (helpObj != null)
                helpObj.ShowHelpTopic(new Button(), "CONSOLE/PROC.htm");
        }	// HelpSolution

        /// <summary>
        /// Verifs the runtime params.
        /// </summary>
        /// <returns>the result</returns>
        protected virtual Boolean verifRuntimeParams()
        {
            // Validation runs on the edited values, not on the saved component.
            IAdxComponent cloneComp = this.getUpdatedRuntimeComponent();
			Serveur serveur = ServeurProvider.getServeur(cloneComp.ServerName, this._cfgConfig);
			// A server that cannot be loaded fails validation with no message.
			if(!this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
			{
				return false;
			}	// if(!this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
			
            String port = cloneComp.dictionnaryGet("runtime.adxd.adxport");
            // verifRuntime answers the OK constant or an error text, which is shown as is.
            String erreur = this._solutionCtrl.verifRuntime(this._adxSolution, port, cloneComp, serveur);

            if (erreur != AdxServeur.CST_RESPONSE_OK)
            {
                MessageBox.Show(erreur, this._txtHelper.getText("titVerifAdxParams"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }   // if (erreur != AdxServeur.CST_RESPONSE_OK)
            return true;
        }	// verifRuntimeParams

        /// <summary>
        /// Gets the updated runtime component.
        /// </summary>
        /// <returns>the result</returns>
		protected virtual IAdxComponent getUpdatedRuntimeComponent()
        {
            // Needs a selected row and an editor built by activation; compRuntime is null before
            // the first activation.
            IAdxComponent cloneComp = (IAdxComponent)this.lvRuntimes.SelectedItems[0].Tag;
            // A new RUNTIME component is filled from the selected one's XML, so the dictionary
            // writes below go into it and not into the Tag object held by the list.
            IAdxComponent updatedComp = CAdxComponentFactory.getAdxComponentFromType("RUNTIME", true, this._cfgConfig);

            updatedComp.fromXml(cloneComp.toXml());

            // Each parameter the editor knows overwrites the value in the new component, or is
            // added when the key is missing; keys the editor does not know keep their loaded
            // values.
            String[] csttabl = this.compRuntime.getParamsName();
            foreach (String cstchaine in csttabl)
            {
                if (updatedComp.dictionnaryContainsKey(cstchaine))
                {
                    updatedComp.dictionnarySet(cstchaine, this.compRuntime.getValue(cstchaine));
                }	// if (updatedComp.dictionnaryContainsKey(cstchaine))
                else
                {
                    updatedComp.dictionnaryAdd(cstchaine, this.compRuntime.getValue(cstchaine));
                }	// if (!updatedComp.dictionnaryContainsKey(cstchaine))
            }	// foreach (String cstchaine in csttabl)

            return updatedComp;
        }	// getUpdatedRuntimeComponent

        /// <summary>
        /// Quotes a value as a single argument of a Unix shell command.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>the quoted value</returns>
        private static String quoteUnix(String value)
        {
            // Single quotes stop all shell expansion; each embedded quote closes the string, adds
            // an escaped quote and reopens it. It's becomes 'It'\''s', and null becomes ''.
            return "'" + (value ?? "").Replace("'", "'\\''") + "'";
        }	// quoteUnix

        /// <summary>
        /// Quotes a value as a single argument of a Windows command.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>the quoted value</returns>
        private static String quoteDos(String value)
        {
            // Double quotes keep spaces inside one argument; embedded double quotes are removed
            // rather than escaped, so a"b c becomes "ab c", and null gives "".
            return "\"" + (value ?? "").Replace("\"", "") + "\"";
        }	// quoteDos

        /// <summary>
        /// Updates the state and the version of a runtime item in the background.
        /// </summary>
        public class ItemUpdater
        {
            /// <summary>
            /// The log
            /// </summary>
            private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

            /// <summary>
            /// The lv item
            /// </summary>
            private ListViewItem _lvItem;
            /// <summary>
            /// The STR text etat
            /// </summary>
            private String strTxtEtat = "";
            /// <summary>
            /// The STR text version
            /// </summary>
            private String strTxtVersion = "";
            /// <summary>
            /// The config config
            /// </summary>
            private Config _cfgConfig;
            /// <summary>
            /// The solution ctrl
            /// </summary>
            private SolutionCtrl _solutionCtrl;
            /// <summary>
            /// The solution scope pane
            /// </summary>
            private SolutionScopePane _solutionScopePane;
            /// <summary>
            /// The TXT helper
            /// </summary>
            private IText _txtHelper;

            /// <summary>
            /// Gets or sets the lv item.
            /// </summary>
            /// <value>The lv item.</value>
            public ListViewItem LvItem
            {
                get
                {
        	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 

			return this._lvItem;	
                }
                set
                {
         	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
				if(log.IsDebugEnabled){log.Debug("[value=\"" + value
			                                       + "\"]");}
			
            // Only the constructor uses the setter; update and updateTexts read the field
            // directly, except for the ListView used for Invoke.
            this._lvItem = value;
            }	// LvItem (Set)
            }

            /// <summary>
            /// Initializes a new instance of the item updater.
            /// </summary>
            /// <param name="plvItem">The P lv item.</param>
            /// <param name="psolutionCtrl">The psolution ctrl.</param>
            /// <param name="psolutionScopePane">The psolution scope pane.</param>
            /// <param name="pConfig">The p config.</param>
            public ItemUpdater(ListViewItem plvItem, SolutionCtrl psolutionCtrl, SolutionScopePane psolutionScopePane, Config pConfig)
            {
            
    	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			if(log.IsDebugEnabled){log.Debug("[plvItem=\"" + plvItem
			                                   + "\",psolutionCtrl=\"" + psolutionCtrl
			                                   + "\",psolutionScopePane=\"" + psolutionScopePane
			                                   + "\",pConfig=\"" + pConfig
			                                   + "\"]");}
			
                // The row is kept so the background work and the final text update both target it.
                this.LvItem = plvItem;

                this._cfgConfig = pConfig;
                this._solutionCtrl = psolutionCtrl;
                this._solutionScopePane = psolutionScopePane;

                // A text helper is fetched from the config for the placeholders; update asks
                // RessourceHelper again for each label.
                this._txtHelper = RessourceHelper.getText(this._cfgConfig);

                // These run on the creating thread, which for every caller here is the list's UI
                // thread, so the placeholders appear before the worker starts.
                plvItem.SubItems[4].Text = this._txtHelper.getText("lblRunning");   //Etat
                plvItem.SubItems[7].Text = this._txtHelper.getText("lblRunning");   //vers
            }	// constructor

            /// <summary>
            /// Updates this instance.
            /// </summary>
            public void update()
            {
        	        if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
			
			// Runs on a background thread: all server work happens here, and only updateTexts
			// writes to the row, through Invoke.
			Serveur serveur = ServeurProvider.getServeur(this._lvItem.SubItems[1].Text, this._cfgConfig);
                if (!this._solutionCtrl.chargeServeur(serveur, this._cfgConfig))
                {
                    // If the server cannot be loaded, the state is unknown and the version is ???.
                    this.strTxtEtat = RessourceHelper.getText(this._cfgConfig).getText("lblStateUnknow");
                    this.strTxtVersion = "???";
                }	// if (!this._solutionCtrl.chargeServeur(serveur))
                else
                {


                    // get runtime satus: IDLE if component not installed
                    if (((IAdxComponent)this._lvItem.Tag).Status != CAdxComponentStatus.IDLE)
                    {
                        // For installed runtimes the daemon is asked for its folder on the runtime
                        // port; an answer starting with the error prefix sets the state from the
                        // error name.
                        serveur.setPort(this._lvItem.SubItems[2].Text);
                        AdxdWhat oAdxAdm = new AdxdWhat(serveur.getHostName(),
                                                                serveur.getPort(),
                                                                serveur.getUser(), serveur.getPwd(), this._cfgConfig);

                        String strAdxDir = oAdxAdm.AskWhat(Comm.CommCST.CST_ADXDIR);
                        if (strAdxDir.StartsWith(Comm.CommCST.CST_ERR_MESSAGE_PREFIX))
                        {
                            // ERR_CANT_LAUNCH maps to the started label, both open errors map to
                            // stopped, and anything else maps to unknown; the version is ??? in
                            // all three cases.
                            switch (strAdxDir)
                            {
                                case "ERR_CANT_LAUNCH":
                                    this.strTxtEtat = RessourceHelper.getText(this._cfgConfig).getText("lblStateStart");                        
                                    break;

                                case "ERR_CANT_OPEN_SERVER": 
                                case "ERR_CANT_OPEN":
                                    this.strTxtEtat = RessourceHelper.getText(this._cfgConfig).getText("lblStateStop");
                                    break;

                                default:
                                    this.strTxtEtat = RessourceHelper.getText(this._cfgConfig).getText("errUnknow");
                                    break;
                            }                            
                            this.strTxtVersion = "???";
                        }	// if (strAdxDir.StartsWith(Comm.CommCST.CST_ERR_MESSAGE_PREFIX))
                        else
                        {
                            // A normal answer means the runtime is started; the version comes from
                            // getRuntimeVersion, or ??? when that call returns false.
                            this.strTxtEtat = RessourceHelper.getText(this._cfgConfig).getText("lblStateStart");
                            String version = null;
                            if (this._solutionCtrl.getRuntimeVersion((IAdxComponent)(_lvItem.Tag), out version, true, this._cfgConfig))
                                this.strTxtVersion = version;
                            else
                                this.strTxtVersion = "???";
                        }	// if (!strAdxDir.StartsWith(Comm.CommCST.CST_ERR_MESSAGE_PREFIX))

                        // The query connection is closed on both answer paths.
                        oAdxAdm.close();
                    }// if (Status != CAdxComponentStatus.IDLE)
                    else
                    {
                        // IDLE components skip the daemon query and are labelled idle, but a
                        // version is still requested.
                        this.strTxtEtat = RessourceHelper.getText(this._cfgConfig).getText("lblIdle");
                        String version = null;
                        if (this._solutionCtrl.getRuntimeVersion((IAdxComponent)(_lvItem.Tag), out version, true, this._cfgConfig))
                            this.strTxtVersion = version;
                        else
                            this.strTxtVersion = "???";
                    }	// if (Status == CAdxComponentStatus.IDLE)

                }	// if (this._solutionCtrl.chargeServeur(serveur))
                try
                {
                    // Control.Invoke runs updateTexts on the thread that owns the list and waits
                    // for it. Any exception, for example when the row was removed so ListView is
                    // null, is dropped, and the row keeps its placeholders.
                    this.LvItem.ListView.Invoke(new myMethodDelegate(this.updateTexts));
                }
                catch (Exception)
                {
                }

                
            }	// update

            /// <summary>
            /// Updates the texts.
            /// </summary>
            public void updateTexts()
            {
	            if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);} 
				
				// Runs on the UI thread and writes the two computed strings into the state column
				// (4) and the version column (7).
				this._lvItem.SubItems[4].Text = this.strTxtEtat;
                this._lvItem.SubItems[7].Text = this.strTxtVersion;
            }	// updateTexts

            /// <summary>
            /// Delegate used to update the texts on the list view thread.
            /// </summary>
            public delegate void myMethodDelegate();
        }	// public class ItemUpdater

    }	// public class SolutionRuntimesPanel

}	// namespace
