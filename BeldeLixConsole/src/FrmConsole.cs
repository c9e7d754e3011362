/*
 * Loads module assemblies at start, wraps each module in a ModuleSection that serves as its
 * scope-pane container, and shows the modules' elements in a tree on the left and either a result
 * pane or a home list on the right. The main menu and toolbar are rebuilt from fixed console
 * entries, the selected module's menu and toolbar, and the current result pane's actions. Modules
 * and panes call back through IConsole, IConsoleAlert and IConsoleNetActivityMonitor, and each of
 * these calls is moved onto the UI thread with Invoke or BeginInvoke. Closing first releases the
 * current pane, then ends the modules in reverse order, once.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

using BeldeLix.Console.AdxScreens;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Components;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console
{
	/// <summary>
	/// The console's main window, host of the modules. The modules panel (left) holds each
	/// module's scope tree, the work area (right) the result pane a module or a console screen
	/// hands to setModulePanel, or the home view listing the modules. Modules are the public
	/// IModule classes of the assemblies in the modules folder beside the executable, taken in
	/// Position order.
	/// </summary>
	public class FrmConsole : Form, IConsole, IConsoleAlert, IConsoleNetActivityMonitor
	{
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		#region Variables
		private Config _cfgConfig;
		private IText _txtHelper;
		private ITrace _traceHelper;

		/// <summary>
		/// ModuleSection objects in Position order, inactive ones included; a module whose
		/// moduleLoad returned false is never added.
		/// </summary>
		private ArrayList _modules = new ArrayList();
		private ModuleSection _currentSection;
		private ModulesPanelState _panelState = ModulesPanelState.Splitted;
		private IModuleResultPane _currentPane;
		/// <summary>
		/// Set from the selected module, in TvScopeAfterSelect or through the ModuleMenu and
		/// ModuleToolBar setters.
		/// </summary>
		private IMenuEntry[] _moduleMenu;
		private IToolBarButton[] _moduleToolBar;
		/// <summary>
		/// Set from the current result pane in setModulePanel and cleared when it is released.
		/// </summary>
		private IMenuEntry[] _actionMenu;
		private IToolBarButton[] _actionToolBar;
		/// <summary>
		/// The top-level items rebuildMenus inserted for the module menu, kept so the next rebuild
		/// removes exactly these and no fixed menu.
		/// </summary>
		private ArrayList _moduleMenuItems = new ArrayList();
		/// <summary>
		/// Maps each Icon object to its index in treeImages, so an icon used by many nodes is added
		/// to the image list once.
		/// </summary>
		private Hashtable _treeIcons = new Hashtable();
		/// <summary>
		/// Count of the console's own tool images (seven: the ten positions less three separators);
		/// rebuildToolBar trims the image list back to it.
		/// </summary>
		private int _nConsoleImages;
		/// <summary>
		/// True while the tree is rebuilt, so the select, expand and collapse handlers do not call
		/// into module elements.
		/// </summary>
		private bool _bUpdatingTree = false;
		/// <summary>
		/// Makes terminateModules run once and lets a later Closing pass straight through.
		/// </summary>
		private bool _bTerminated = false;

		private MainMenu mainMenu;
		private MenuItem mnuConsole;
		private MenuItem mnuAction;
		private MenuItem mnuModuleView;
		private MenuItem mnuModuleSplit;
		private MenuItem mnuModuleNoSplit;
		private ToolBar toolBar;
		private ImageList toolImages;
		private StatusBar statusBar;
		private StatusBarPanel statusText;
		private StatusBarPanel statusNet;
		private Panel panModules;
		private ComboBox cbModules;
		private ToolBar scopeToolBar;
		private ImageList scopeImages;
		private TreeView tvScope;
		private ImageList treeImages;
		private Splitter splitter;
		private Panel panWork;
		private Label lblAlert;
		private ImageList alertImages;
		private ListView lvHome;
		#endregion

		#region Start
		/// <summary>
		/// Mono now and then paints a link label with a link region it has not measured (ArgumentNullException in its
		/// LinkLabelPainter) or fails a drawing call (GDI+ InvalidParameter); unhandled, either ends the console with all
		/// its windows. Only these paint glitches are let pass (a repaint follows); any other exception is thrown on.
		/// </summary>
		static FrmConsole()
		{
			// The static constructor runs before Main, so this handler is in place before
			// Application.Run starts. An exception is thrown on unless its stack contains WmPaint
			// and it is one of the two listed paint glitches; ExceptionDispatchInfo keeps the
			// original stack trace.
			Application.ThreadException += delegate(object sender, System.Threading.ThreadExceptionEventArgs e)
			{
				// An exception without a stack trace gets an empty string, lacks WmPaint and is
				// therefore thrown on.
				string strTrace = e.Exception.StackTrace ?? "";
				if (!strTrace.Contains("WmPaint") || !(e.Exception is ArgumentNullException && strTrace.Contains("LinkLabelPainter")
					|| e.Exception is ArgumentException && e.Exception.Message.Contains("GDI+ status: InvalidParameter")))
					System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.Exception).Throw();
			};
		}

		/// <summary>
		/// Windows Forms needs a single-threaded apartment on the UI thread.
		/// </summary>
		[STAThread]
		public static void Main()
		{
			Application.Run(new FrmConsole());
		}

		public FrmConsole()
		{
			// Config and the text helper come first because InitializeComponent reads texts and
			// icons through them.
			_cfgConfig = Config.getConfig();
			_txtHelper = RessourceHelper.getText(_cfgConfig);
			_traceHelper = _cfgConfig.MODULETRACE;
			InitializeComponent();
			ServeurProvider.init(this);
			// Modules are loaded after the controls exist; setPanelState then fills the combo and
			// tree from them and showHome lists them.
			loadModules();
			setPanelState(ModulesPanelState.Splitted);
			showHome();
			StatusText = _txtHelper.getText("lblReady");
		}

		/// <summary>
		/// Controls dock in reverse order of adding: the status bar takes the bottom first, then
		/// the toolbar the top, the modules panel the left, the splitter beside it, and the work
		/// panel the rest. Toolbar buttons are added at every array position, separators included,
		/// so each ConsoleMainToolBarButtons value equals its button index and the cast of i gives
		/// the button's Tag.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			this.Text = _txtHelper.getText("frmConsole");
			this.Icon = (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "beldelix.ico", _cfgConfig);
			this.ClientSize = new Size(900, 600);
			this.StartPosition = FormStartPosition.CenterScreen;
			this.Closing += new CancelEventHandler(this.FrmConsoleClosing);

			// main menu, after ConsoleMainMenuButtons
			this.mnuConsole = newMenu(ConsoleMainMenuButtons.CONSOLE, "mnuConsole", new MenuItem[] {
				newMenu(ConsoleMainMenuButtons.SETTINGS, "mnuPreferences", null),
				new MenuItem("-"),
				newMenu(ConsoleMainMenuButtons.QUIT, "mnuQuit", null) });
			this.mnuAction = newMenu(ConsoleMainMenuButtons.ACTION, "mnuAction", new MenuItem[0]);
			this.mnuAction.Enabled = false;
			this.mnuModuleView = newMenu(ConsoleMainMenuButtons.MODULE_VIEW, "mnuModulesView", null);
			this.mnuModuleSplit = newMenu(ConsoleMainMenuButtons.MODULE_SPLIT, "mnuModulesSplit", null);
			this.mnuModuleNoSplit = newMenu(ConsoleMainMenuButtons.MODULE_NOSPLIT, "mnuModulesNoSplit", null);
			this.mnuModuleView.Checked = true;
			this.mnuModuleSplit.RadioCheck = this.mnuModuleNoSplit.RadioCheck = true;
			this.mainMenu = new MainMenu(new MenuItem[] {
				this.mnuConsole,
				this.mnuAction,
				newMenu(ConsoleMainMenuButtons.VIEW, "mnuView", new MenuItem[] { this.mnuModuleView, new MenuItem("-"), this.mnuModuleSplit, this.mnuModuleNoSplit }),
				newMenu(ConsoleMainMenuButtons.TOOLS, "mnuTools", new MenuItem[] {
					newMenu(ConsoleMainMenuButtons.GLOBALTRACE, "mnuGlobalTrace", null),
					newMenu(ConsoleMainMenuButtons.ACCOUNTS, "mnuAdxAccounts", null) }),
				newMenu(ConsoleMainMenuButtons.HELP, "mnuHelp", new MenuItem[] {
					newMenu(ConsoleMainMenuButtons.CONSOLE_HELP, "mnuConsoleHelp", null),
					newMenu(ConsoleMainMenuButtons.CONSOLE_ABOUT, "mnuAbout", null) }) });
			this.Menu = this.mainMenu;

			// toolbar, after ConsoleMainToolBarButtons: positions 1, 4 and 8 are separators
			this.toolImages = new ImageList();
			this.toolImages.ColorDepth = ColorDepth.Depth32Bit;
			this.toolImages.ImageSize = new Size(16, 16);
			this.toolBar = new ToolBar();
			this.toolBar.Name = "toolBar";
			this.toolBar.Appearance = ToolBarAppearance.Flat;
			this.toolBar.TextAlign = ToolBarTextAlign.Right;
			this.toolBar.ImageList = this.toolImages;
			this.toolBar.ButtonClick += new ToolBarButtonClickEventHandler(this.ToolBarButtonClick);
			string[] icons = { "home16.ico", null, "modules16.ico", "split16.ico", null, "pref16.ico", "trace16.ico", "exit16.ico", null, "help16.ico" };
			string[] tips = { "tipHome", null, "tipModules", "tipModulesSplit", null, "tipPref", "tipGlobalTrace", "tipQuit", null, "tipHelp" };
			for (int i = 0; i < icons.Length; i++)
			{
				ToolBarButton button = new ToolBarButton();
				if (icons[i] == null)
				{
					button.Style = ToolBarButtonStyle.Separator;
				}
				else
				{
					this.toolImages.Images.Add((Icon) RessourceHelper.getResource(ResourceTypes.ICON, icons[i], _cfgConfig));
					button.ImageIndex = this.toolImages.Images.Count - 1;
					button.ToolTipText = _txtHelper.getText(tips[i]);
					button.Tag = (ConsoleMainToolBarButtons) i;
				}
				this.toolBar.Buttons.Add(button);
			}
			this.toolBar.Buttons[(int) ConsoleMainToolBarButtons.MODULES].Style = ToolBarButtonStyle.ToggleButton;
			this.toolBar.Buttons[(int) ConsoleMainToolBarButtons.MODULES].Pushed = true;
			this.toolBar.Buttons[(int) ConsoleMainToolBarButtons.MODULES_SPLIT].Style = ToolBarButtonStyle.ToggleButton;
			this._nConsoleImages = this.toolImages.Images.Count;

			// status bar: the status text, then the network activity
			this.statusText = new StatusBarPanel();
			this.statusText.AutoSize = StatusBarPanelAutoSize.Spring;
			this.statusNet = new StatusBarPanel();
			this.statusNet.Width = 250;
			this.statusBar = new StatusBar();
			this.statusBar.Name = "statusBar";
			this.statusBar.ShowPanels = true;
			this.statusBar.Panels.AddRange(new StatusBarPanel[] { this.statusText, this.statusNet });

			// modules panel: module chooser (single view), the module's small toolbar, the scope tree
			this.cbModules = new ComboBox();
			this.cbModules.Name = "cbModules";
			this.cbModules.Dock = DockStyle.Top;
			this.cbModules.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cbModules.SelectedIndexChanged += new EventHandler(this.CbModulesSelectedIndexChanged);
			this.scopeImages = new ImageList();
			this.scopeImages.ColorDepth = ColorDepth.Depth32Bit;
			this.scopeImages.ImageSize = new Size(16, 16);
			this.scopeToolBar = new ToolBar();
			this.scopeToolBar.Name = "scopeToolBar";
			this.scopeToolBar.Appearance = ToolBarAppearance.Flat;
			this.scopeToolBar.ImageList = this.scopeImages;
			this.scopeToolBar.ButtonClick += new ToolBarButtonClickEventHandler(this.ToolBarButtonClick);
			this.treeImages = new ImageList();
			this.treeImages.ColorDepth = ColorDepth.Depth32Bit;
			this.treeImages.ImageSize = new Size(16, 16);
			this.tvScope = new TreeView();
			this.tvScope.Name = "tvScope";
			this.tvScope.Dock = DockStyle.Fill;
			this.tvScope.HideSelection = false;
			this.tvScope.ImageList = this.treeImages;
			this.tvScope.BeforeSelect += new TreeViewCancelEventHandler(this.TvScopeBeforeSelect);
			this.tvScope.AfterSelect += new TreeViewEventHandler(this.TvScopeAfterSelect);
			this.tvScope.BeforeExpand += new TreeViewCancelEventHandler(this.TvScopeBeforeExpand);
			this.tvScope.BeforeCollapse += new TreeViewCancelEventHandler(this.TvScopeBeforeCollapse);
			this.tvScope.NodeMouseDoubleClick += new TreeNodeMouseClickEventHandler(this.TvScopeNodeMouseDoubleClick);
			this.panModules = new Panel();
			this.panModules.Name = "panModules";
			this.panModules.Dock = DockStyle.Left;
			this.panModules.Width = 260;
			this.panModules.Controls.Add(this.tvScope);
			this.panModules.Controls.Add(this.scopeToolBar);
			this.panModules.Controls.Add(this.cbModules);
			this.splitter = new Splitter();
			this.splitter.Dock = DockStyle.Left;

			// work area: the fast dialog band over the result pane or the home view
			this.alertImages = new ImageList();
			this.alertImages.ColorDepth = ColorDepth.Depth32Bit;
			this.alertImages.ImageSize = new Size(16, 16);
			// order of IConsoleAlertIcon: Error, Info, Warning, Wait
			foreach (string ico in new string[] { "error16.ico", "info16.ico", "warning16.ico", "progress.ico" })
			{
				this.alertImages.Images.Add((Icon) RessourceHelper.getResource(ResourceTypes.ICON, ico, _cfgConfig));
			}
			this.lblAlert = new Label();
			this.lblAlert.Name = "lblAlert";
			this.lblAlert.Dock = DockStyle.Top;
			this.lblAlert.Height = 28;
			this.lblAlert.BackColor = SystemColors.Info;
			this.lblAlert.ImageList = this.alertImages;
			this.lblAlert.ImageAlign = ContentAlignment.MiddleLeft;
			this.lblAlert.TextAlign = ContentAlignment.MiddleLeft;
			this.lblAlert.Visible = false;
			this.lvHome = new ListView();
			this.lvHome.Name = "lvHome";
			this.lvHome.Dock = DockStyle.Fill;
			this.lvHome.View = View.LargeIcon;
			this.lvHome.LargeImageList = new ImageList();
			this.lvHome.LargeImageList.ColorDepth = ColorDepth.Depth32Bit;
			this.lvHome.LargeImageList.ImageSize = new Size(32, 32);
			this.lvHome.ItemActivate += new EventHandler(this.LvHomeItemActivate);
			this.panWork = new Panel();
			this.panWork.Name = "panWork";
			this.panWork.Dock = DockStyle.Fill;
			this.panWork.Controls.Add(this.lblAlert);

			this.Controls.Add(this.panWork);
			this.Controls.Add(this.splitter);
			this.Controls.Add(this.panModules);
			this.Controls.Add(this.toolBar);
			this.Controls.Add(this.statusBar);
			this.ResumeLayout(false);
		}

		/// <summary>
		/// A null child array makes a leaf wired to MainMenuClick; any array, even an empty one as
		/// for ACTION, makes a parent with no click handler. The Tag carries the id the click
		/// switch reads.
		/// </summary>
		private MenuItem newMenu(ConsoleMainMenuButtons pId, string pstrTextId, MenuItem[] pChilds)
		{
			MenuItem item = (pChilds == null) ? new MenuItem(_txtHelper.getText(pstrTextId), new EventHandler(this.MainMenuClick))
				: new MenuItem(_txtHelper.getText(pstrTextId), pChilds);
			item.Tag = pId;
			return item;
		}
		#endregion

		#region Modules life cycle
		/// <summary>
		/// Creates the modules found in the modules folder and runs load, init and scope pane init
		/// and load on each; a module whose load fails is dropped, one whose init fails (or is
		/// disabled) stays listed as inactive.
		/// </summary>
		private void loadModules()
		{
			// Collected first so every module can be sorted by Position before any of them starts.
			ArrayList modules = new ArrayList();
			string strDir = Config.DEFAULTCONFIGHOME + Config.PLATFORMSEP + ConfigCST.CST_DEFAULT_MODULES_DIRECTORY;
			if (Directory.Exists(strDir))
			{
				foreach (string strFile in Directory.GetFiles(strDir, "*.dll"))
				{
					Type[] types;
					try
					{
						types = Assembly.LoadFrom(strFile).GetTypes();
					}
					catch (ReflectionTypeLoadException e)
					{
						// The types that did load are kept; those that failed are null in e.Types,
						// which the filter below skips.
						types = e.Types;
					}
					catch (Exception e)
					{
						// Any other load failure skips this file only.
						_traceHelper.error(String.Format("Could not load module assembly {0}", strFile));
						_traceHelper.error(e);
						continue;
					}
					foreach (Type type in types)
					{
						// Only public, concrete classes implementing IModule with a parameterless
						// constructor, which Activator.CreateInstance(type) needs.
						if (type != null && type.IsPublic && type.IsClass && !type.IsAbstract
							&& typeof(IModule).IsAssignableFrom(type) && type.GetConstructor(Type.EmptyTypes) != null)
						{
							modules.Add(Activator.CreateInstance(type));
						}
					}
				}
			}
			// ArrayList.Sort is not stable, so modules with the same Position may come in either
			// order.
			modules.Sort(new ModulePositionComparer());

			foreach (IModule module in modules)
			{
				try
				{
					// A module that fails to load is not listed anywhere, not even in the home
					// view.
					if (!module.moduleLoad())
					{
						_traceHelper.error(String.Format("Module {0} load has failed", module.ModuleName));
						continue;
					}
					// The section is listed before init, so a module whose init fails still shows
					// as inactive; State starts as Inactive.
					ModuleSection section = new ModuleSection(this, module);
					_modules.Add(section);
					if (module.moduleInit(this) && module.ModuleScopePane != null)
					{
						IModuleScopePane pane = module.ModuleScopePane;
						pane.scopePaneInit(section);
						section.State = ConsoleModuleCompSate.Open;
						// The Elements setter calls refreshSection, which returns at once here:
						// the view is split and section.Node is still null until refreshTree runs.
						section.Elements = pane.Elements;
						section.ScopeSmallToolBar = pane.ScopeSmallToolBar;
						// Loaded only after the section already holds the pane's elements and
						// toolbar.
						pane.scopePaneLoad();
					}
					else
					{
						_traceHelper.info(String.Format("Module {0} is inactive", module.ModuleName));
					}
				}
				catch (Exception e)
				{
					// The section keeps whatever it reached: Inactive when init or scopePaneInit
					// threw, Open when a later step threw.
					_traceHelper.error(String.Format("Module {0} start has failed", module.ModuleName));
					_traceHelper.error(e);
				}
			}
		}

		/// <summary>
		/// The life cycle in reverse, then the daemon connections are closed.
		/// </summary>
		private void terminateModules()
		{
			if (_bTerminated) return;
			_bTerminated = true;
			// Reverse of the Position order the modules were started in.
			for (int i = _modules.Count - 1; i >= 0; i--)
			{
				ModuleSection section = (ModuleSection) _modules[i];
				try
				{
					// Only sections that got past scope pane init have their pane unloaded and
					// terminated; every listed module is unloaded and terminated, each inside its
					// own try, so one failure does not stop the rest.
					if (section.State != ConsoleModuleCompSate.Inactive)
					{
						section.Module.ModuleScopePane.scopePaneUnload();
						section.Module.ModuleScopePane.scopePaneTerminate();
					}
					section.Module.moduleUnload();
					section.Module.moduleTerminate();
				}
				catch (Exception e)
				{
					_traceHelper.error(e);
				}
			}
			SadFsq.CleanUpSadfsqEngine();
		}

		private void FrmConsoleClosing(object sender, CancelEventArgs e)
		{
			if (!_bTerminated)
			{
				// a result pane refusing to be released keeps the console open
				if (!unloadModulePanel())
				{
					// Cancelling keeps the form and its modules running.
					e.Cancel = true;
					return;
				}
				terminateModules();
			}
		}

		/// <summary>
		/// Orders by Position alone.
		/// </summary>
		private class ModulePositionComparer : IComparer
		{
			public int Compare(object x, object y)
			{
				return ((IModule) x).Position.CompareTo(((IModule) y).Position);
			}
		}
		#endregion

		#region IConsole
		public string StatusText
		{
			set
			{
				// Calls from other threads post the setter again to the UI thread and return
				// before the text is shown.
				if (InvokeRequired) { BeginInvoke(new MethodInvoker(delegate { StatusText = value; })); return; }
				statusText.Text = value;
			}
		}

		public IConsoleAlert FastDialog
		{
			// The form implements the alert and monitor interfaces itself.
			get { return this; }
		}

		public IConsoleNetActivityMonitor NetMonitor
		{
			get { return this; }
		}

		public IMenuEntry[] ModuleMenu
		{
			set
			{
				if (InvokeRequired) { BeginInvoke(new MethodInvoker(delegate { ModuleMenu = value; })); return; }
				_moduleMenu = value;
				// This menu lasts until the next tree selection, where TvScopeAfterSelect replaces
				// it with the selected module's menu.
				rebuildMenus();
			}
		}

		public IToolBarButton[] ModuleToolBar
		{
			set
			{
				if (InvokeRequired) { BeginInvoke(new MethodInvoker(delegate { ModuleToolBar = value; })); return; }
				_moduleToolBar = value;
				rebuildToolBar();
			}
		}

		/// <summary>
		/// Shows a result pane in the work area, null the home view. The current pane is released
		/// first; when it refuses, nothing changes and false is returned.
		/// </summary>
		public bool setModulePanel(IModuleResultPane pModuleResult)
		{
			// Invoke waits, because the caller needs the boolean result from the UI thread.
			if (InvokeRequired) return (bool) Invoke(new SetPanelDelegate(setModulePanel), new object[] { pModuleResult });
			// Releasing first means a refusing pane stays in place; with a null argument the home
			// view, already shown by unloadModulePanel, stays.
			if (!unloadModulePanel()) return false;
			if (pModuleResult == null) return true;
			// When loading fails, the earlier pane is already released, so the home view remains
			// and false is returned.
			if (!pModuleResult.load())
			{
				_traceHelper.error("Result pane load has failed");
				return false;
			}
			_currentPane = pModuleResult;
			Control pane = pModuleResult.ResultPane;
			pane.Dock = DockStyle.Fill;
			panWork.Controls.Remove(lvHome);
			panWork.Controls.Add(pane);
			pane.BringToFront();
			_actionMenu = pModuleResult.ActionMenu;
			_actionToolBar = pModuleResult.ActionToolBar;
			rebuildMenus();
			rebuildToolBar();
			// Launched only after the pane is visible and its action menu and toolbar are in
			// place.
			pModuleResult.launch();
			return true;
		}

		/// <summary>
		/// Releases the current result pane and shows the home view; false when the pane refuses.
		/// </summary>
		public bool unloadModulePanel()
		{
			if (InvokeRequired) return (bool) Invoke(new UnloadPanelDelegate(unloadModulePanel));
			if (_currentPane != null)
			{
				// A refusal leaves the pane, menus and toolbar as they were.
				if (!_currentPane.release()) return false;
				panWork.Controls.Remove(_currentPane.ResultPane);
				_currentPane = null;
				_actionMenu = null;
				_actionToolBar = null;
				rebuildMenus();
				rebuildToolBar();
			}
			// The home list is rebuilt even when no pane was shown.
			showHome();
			return true;
		}

		private delegate bool SetPanelDelegate(IModuleResultPane pModuleResult);
		private delegate bool UnloadPanelDelegate();
		#endregion

		#region IConsoleAlert, IConsoleNetActivityMonitor
		public void alert(IConsoleAlertIcon pIcon, string pstrMessage)
		{
			if (InvokeRequired) { BeginInvoke(new MethodInvoker(delegate { alert(pIcon, pstrMessage); })); return; }
			lblAlert.ImageIndex = (int) pIcon;
			// Leading spaces keep the text clear of the left-aligned icon.
			lblAlert.Text = "      " + pstrMessage;
			lblAlert.Visible = true;
			lblAlert.BringToFront();
			// Paints at once, so the message appears even when the UI thread stays busy right
			// after.
			lblAlert.Update();
		}

		public void closeAlert()
		{
			if (InvokeRequired) { BeginInvoke(new MethodInvoker(closeAlert)); return; }
			lblAlert.Visible = false;
		}

		public void showMonitor(string pstrMessage)
		{
			if (InvokeRequired) { BeginInvoke(new MethodInvoker(delegate { showMonitor(pstrMessage); })); return; }
			statusNet.Text = pstrMessage;
		}

		public void hideMonitor()
		{
			if (InvokeRequired) { BeginInvoke(new MethodInvoker(hideMonitor)); return; }
			statusNet.Text = "";
		}
		#endregion

		#region Menus and toolbars
		/// <summary>
		/// The module menus stand after CONSOLE; ACTION holds the result pane's action menu.
		/// </summary>
		private void rebuildMenus()
		{
			// Removes only the items added by an earlier rebuild; the fixed console menus stay.
			foreach (MenuItem item in _moduleMenuItems)
			{
				mainMenu.MenuItems.Remove(item);
			}
			_moduleMenuItems.Clear();
			if (_moduleMenu != null)
			{
				foreach (IMenuEntry entry in _moduleMenu)
				{
					if (entry == null) continue;
					MenuItem item = toMenuItem(entry, false);
					// Inserted just after CONSOLE at index 0: two entries go to indexes 1 and 2,
					// pushing ACTION to 3.
					mainMenu.MenuItems.Add(1 + _moduleMenuItems.Count, item);
					_moduleMenuItems.Add(item);
				}
			}
			mnuAction.MenuItems.Clear();
			if (_actionMenu != null)
			{
				foreach (IMenuEntry entry in _actionMenu)
				{
					// Action entries carry icons; top-level module entries are built without them.
					if (entry != null) mnuAction.MenuItems.Add(toMenuItem(entry, true));
				}
			}
			// ACTION is enabled only when it has items.
			mnuAction.Enabled = mnuAction.MenuItems.Count > 0;
		}

		private MenuItem toMenuItem(IMenuEntry pEntry, bool pbIcon)
		{
			if (pEntry.isSeparator()) return new MenuItem("-");
			RichMenuItem item = new RichMenuItem(pEntry.Text);
			// Children are always built with icons allowed, whatever pbIcon is at the top.
			if (pbIcon && pEntry.MenuEntryIcon != null) item.Icon = pEntry.MenuEntryIcon.ToBitmap();
			item.Enabled = pEntry.Enabled;
			item.Checked = pEntry.Checked;
			item.Tag = pEntry;
			// An entry with children opens a submenu; only leaf entries get a click handler.
			if (pEntry.Childs != null && pEntry.Childs.Length > 0)
			{
				foreach (IMenuEntry child in pEntry.Childs)
				{
					if (child != null) item.MenuItems.Add(toMenuItem(child, true));
				}
			}
			else
			{
				item.Click += new EventHandler(this.MenuEntryClick);
			}
			return item;
		}

		/// <summary>
		/// The console buttons, then the module's, then the result pane's actions.
		/// </summary>
		private void rebuildToolBar()
		{
			toolBar.SuspendLayout();
			// HELP is 9, so the ten console positions 0 to 9 stay and every later button goes.
			while (toolBar.Buttons.Count > (int) ConsoleMainToolBarButtons.HELP + 1)
			{
				toolBar.Buttons.RemoveAt(toolBar.Buttons.Count - 1);
			}
			// Drops the images added for earlier module and action buttons; the console images
			// come first, so their indexes stay valid.
			while (toolImages.Images.Count > _nConsoleImages)
			{
				toolImages.Images.RemoveAt(toolImages.Images.Count - 1);
			}
			// Module buttons first, then action buttons; each non-empty group starts with a
			// separator.
			foreach (IToolBarButton[] buttons in new IToolBarButton[][] { _moduleToolBar, _actionToolBar })
			{
				if (buttons == null || buttons.Length == 0) continue;
				ToolBarButton sep = new ToolBarButton();
				sep.Style = ToolBarButtonStyle.Separator;
				toolBar.Buttons.Add(sep);
				foreach (IToolBarButton button in buttons)
				{
					if (button != null) toolBar.Buttons.Add(toToolBarButton(button, toolImages));
				}
			}
			toolBar.ResumeLayout();
		}

		/// <summary>
		/// IToolBarButton properties are copied by name onto the ToolBarButton (see the interface).
		/// </summary>
		private ToolBarButton toToolBarButton(IToolBarButton pButton, ImageList pImages)
		{
			ToolBarButton button = new ToolBarButton();
			if (pButton.isSeparator())
			{
				button.Style = ToolBarButtonStyle.Separator;
				return button;
			}
			// Each IToolBarButton property is copied onto a writable ToolBarButton property of the
			// same name and type, such as Pushed; properties without such a match are left out.
			foreach (PropertyInfo prop in typeof(IToolBarButton).GetProperties())
			{
				PropertyInfo target = typeof(ToolBarButton).GetProperty(prop.Name);
				if (target != null && target.CanWrite && target.PropertyType == prop.PropertyType)
				{
					target.SetValue(button, prop.GetValue(pButton, null), null);
				}
			}
			if (pButton.Icon != null)
			{
				// Appended at the end of the list; indexes stay valid until rebuildToolBar trims
				// or refreshScopeToolBar clears it.
				pImages.Images.Add(pButton.Icon);
				button.ImageIndex = pImages.Images.Count - 1;
			}
			// The Tag lets ToolBarButtonClick hand the click back to the module's button.
			button.Tag = pButton;
			return button;
		}

		private void refreshScopeToolBar()
		{
			scopeToolBar.Buttons.Clear();
			// The scope image list holds only scope button icons, so it is cleared along with the
			// buttons.
			scopeImages.Images.Clear();
			ModuleSection section = selectedSection();
			if (section != null && section.ScopeSmallToolBar != null)
			{
				foreach (IToolBarButton button in section.ScopeSmallToolBar)
				{
					if (button != null) scopeToolBar.Buttons.Add(toToolBarButton(button, scopeImages));
				}
			}
			// Hidden when the selected module has no scope buttons.
			scopeToolBar.Visible = scopeToolBar.Buttons.Count > 0;
		}

		private void MenuEntryClick(object sender, EventArgs e)
		{
			((IMenuEntry) ((MenuItem) sender).Tag).Click();
		}

		private void MainMenuClick(object sender, EventArgs e)
		{
			// The Tag is the id given by newMenu; only leaves reach this handler.
			switch ((ConsoleMainMenuButtons) ((MenuItem) sender).Tag)
			{
				case ConsoleMainMenuButtons.SETTINGS:
					setModulePanel(new AdxConfigPanel(this, _cfgConfig));
					break;
				case ConsoleMainMenuButtons.QUIT:
					Close();
					break;
				case ConsoleMainMenuButtons.MODULE_VIEW:
					showModulesPanel(!panModules.Visible);
					break;
				case ConsoleMainMenuButtons.MODULE_SPLIT:
					setPanelState(ModulesPanelState.Splitted);
					break;
				case ConsoleMainMenuButtons.MODULE_NOSPLIT:
					setPanelState(ModulesPanelState.Single);
					break;
				case ConsoleMainMenuButtons.GLOBALTRACE:
					showGlobalTrace();
					break;
				case ConsoleMainMenuButtons.ACCOUNTS:
					setModulePanel(new AdxAdminsPanel(this, _cfgConfig));
					break;
				case ConsoleMainMenuButtons.CONSOLE_HELP:
					showHelp();
					break;
				case ConsoleMainMenuButtons.CONSOLE_ABOUT:
					MessageBox.Show(this, _txtHelper.getText("frmConsole") + "\r\n"
						+ _txtHelper.getText("lblVersion") + " " + _cfgConfig.getConsoleVersion() + "\r\n"
						+ _txtHelper.getText("lblCopyright") + "\r\n" + _txtHelper.getText("lblCopyright2"),
						_txtHelper.getText("mnuAbout"), MessageBoxButtons.OK, MessageBoxIcon.Information);
					break;
			}
		}

		private void ToolBarButtonClick(object sender, ToolBarButtonClickEventArgs e)
		{
			// The scope toolbar shares this handler. For a module or pane button, its pushed state
			// is copied to the interface before Click, so the module sees the toggled state.
			IToolBarButton button = e.Button.Tag as IToolBarButton;
			if (button != null)
			{
				button.Pushed = e.Button.Pushed;
				button.Click();
				return;
			}
			// Separators carry no Tag and end here.
			if (!(e.Button.Tag is ConsoleMainToolBarButtons)) return;
			switch ((ConsoleMainToolBarButtons) e.Button.Tag)
			{
				case ConsoleMainToolBarButtons.HOME:
					setModulePanel(null);
					break;
				case ConsoleMainToolBarButtons.MODULES:
					showModulesPanel(e.Button.Pushed);
					break;
				case ConsoleMainToolBarButtons.MODULES_SPLIT:
					// A pushed MODULES_SPLIT button stands for the single view.
					setPanelState(e.Button.Pushed ? ModulesPanelState.Single : ModulesPanelState.Splitted);
					break;
				case ConsoleMainToolBarButtons.SETTINGS:
					setModulePanel(new AdxConfigPanel(this, _cfgConfig));
					break;
				case ConsoleMainToolBarButtons.GLOBALTRACE:
					showGlobalTrace();
					break;
				case ConsoleMainToolBarButtons.QUIT:
					Close();
					break;
				case ConsoleMainToolBarButtons.HELP:
					showHelp();
					break;
			}
		}

		private void showHelp()
		{
			HelpObject help = (HelpObject) RessourceHelper.getResource(ResourceTypes.HELP, HelpObject.CST_HELP_DEFAULT_FILE, _cfgConfig);
			// Nothing is shown when the help resource is not found.
			if (help != null) help.ShowHelpTopic(this, "CONSOLE/INDEX.htm");
		}

		/// <summary>
		/// The global trace in a read-only window: the trace file, or the memory trace's content.
		/// </summary>
		private void showGlobalTrace()
		{
			string strContent = "";
			if (Config.GLOBALTRACE is FileTrace)
			{
				string strFile = ((FileTrace) Config.GLOBALTRACE).getFileFullName();
				// FileShare.ReadWrite lets the file be read while the trace writer still holds it
				// open.
				using (StreamReader reader = new StreamReader(new FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
				{
					strContent = reader.ReadToEnd();
				}
			}
			else if (Config.GLOBALTRACE is MemoryTrace)
			{
				strContent = ((MemoryTrace) Config.GLOBALTRACE).getTraceContent();
			}
			Form frm = new Form();
			frm.Text = _txtHelper.getText("mnuGlobalTrace");
			frm.Icon = this.Icon;
			frm.Size = new Size(700, 450);
			TextBox text = new TextBox();
			text.Multiline = true;
			text.ReadOnly = true;
			text.ScrollBars = ScrollBars.Both;
			text.WordWrap = false;
			text.Dock = DockStyle.Fill;
			// Line ends are first made LF, then every LF becomes CRLF for the TextBox: "a\nb\r\nc"
			// becomes "a\r\nb\r\nc".
			text.Text = strContent.Replace("\r\n", "\n").Replace("\n", "\r\n");
			frm.Controls.Add(text);
			// Owned by the console but not modal.
			frm.Show(this);
		}
		#endregion

		#region Modules panel and home view
		private void showModulesPanel(bool pbVisible)
		{
			// The splitter is hidden and shown with the panel.
			panModules.Visible = splitter.Visible = pbVisible;
			mnuModuleView.Checked = pbVisible;
			toolBar.Buttons[(int) ConsoleMainToolBarButtons.MODULES].Pushed = pbVisible;
		}

		/// <summary>
		/// Split: every module is a branch of the tree. Single: the chosen module's elements only.
		/// </summary>
		private void setPanelState(ModulesPanelState pState)
		{
			_panelState = pState;
			mnuModuleSplit.Checked = (pState == ModulesPanelState.Splitted);
			mnuModuleNoSplit.Checked = (pState == ModulesPanelState.Single);
			toolBar.Buttons[(int) ConsoleMainToolBarButtons.MODULES_SPLIT].Pushed = (pState == ModulesPanelState.Single);
			cbModules.Visible = (pState == ModulesPanelState.Single);
			// Only active sections are offered; the combo shows each section's module text through
			// ToString.
			cbModules.Items.Clear();
			foreach (ModuleSection section in _modules)
			{
				if (section.State != ConsoleModuleCompSate.Inactive) cbModules.Items.Add(section);
			}
			// The first active module is chosen when none is yet; an earlier choice is kept.
			// Setting SelectedItem fires the change handler, which returns because the item is
			// already _currentSection.
			if (_currentSection == null && cbModules.Items.Count > 0) _currentSection = (ModuleSection) cbModules.Items[0];
			if (_currentSection != null) cbModules.SelectedItem = _currentSection;
			refreshTree();
		}

		private void CbModulesSelectedIndexChanged(object sender, EventArgs e)
		{
			// Reacts only to a real change of module.
			if (cbModules.SelectedItem != null && cbModules.SelectedItem != _currentSection)
			{
				_currentSection = (ModuleSection) cbModules.SelectedItem;
				refreshTree();
				// Called with no event so the scope toolbar, menus and toolbar follow the new
				// module.
				TvScopeAfterSelect(cbModules, null);
			}
		}

		private void showHome()
		{
			lvHome.Items.Clear();
			lvHome.LargeImageList.Images.Clear();
			foreach (ModuleSection section in _modules)
			{
				ListViewItem item = new ListViewItem(section.Module.ModuleText);
				item.Tag = section.Module;
				if (section.Module.ModuleIcon != null)
				{
					lvHome.LargeImageList.Images.Add(section.Module.ModuleIcon);
					item.ImageIndex = lvHome.LargeImageList.Images.Count - 1;
				}
				// Inactive modules are still listed, in gray.
				if (section.State == ConsoleModuleCompSate.Inactive) item.ForeColor = SystemColors.GrayText;
				lvHome.Items.Add(item);
			}
			// This placeholder has no Tag, so activating it does nothing.
			if (_modules.Count == 0) lvHome.Items.Add(_txtHelper.getText("lblNoModule"));
			// Added only when absent, as setModulePanel removes it while a pane is shown.
			if (!panWork.Controls.Contains(lvHome))
			{
				panWork.Controls.Add(lvHome);
				lvHome.BringToFront();
			}
		}
		/// <summary>
		/// A module of the home view tells about itself.
		/// </summary>
		private void LvHomeItemActivate(object sender, EventArgs e)
		{
			if (lvHome.SelectedItems.Count > 0 && lvHome.SelectedItems[0].Tag is IModule)
			{
				((IModule) lvHome.SelectedItems[0].Tag).moduleAbout();
			}
		}
		#endregion

		#region Scope tree
		private void refreshTree()
		{
			// The selected node's Tag, an element or a section, is kept so the same object can be
			// reselected in the new tree.
			object selected = (tvScope.SelectedNode != null) ? tvScope.SelectedNode.Tag : null;
			_bUpdatingTree = true;
			tvScope.BeginUpdate();
			tvScope.Nodes.Clear();
			if (_panelState == ModulesPanelState.Splitted)
			{
				foreach (ModuleSection section in _modules)
				{
					// Nodes are recreated each time; section.Node is kept so refreshSection can
					// rebuild one module alone.
					section.Node = new TreeNode(section.Module.ModuleText);
					section.Node.Tag = section;
					section.Node.ImageIndex = section.Node.SelectedImageIndex = treeIcon(section.Module.ModuleIcon);
					tvScope.Nodes.Add(section.Node);
					// An inactive module is a gray node with no children.
					if (section.State == ConsoleModuleCompSate.Inactive)
					{
						section.Node.ForeColor = SystemColors.GrayText;
						continue;
					}
					addNodes(section.Node.Nodes, section.Elements);
					// Only sections marked Open are expanded; one the user collapsed is Close and
					// stays collapsed.
					if (section.State == ConsoleModuleCompSate.Open) section.Node.Expand();
				}
			}
			else if (_currentSection != null)
			{
				addNodes(tvScope.Nodes, _currentSection.Elements);
			}
			// A selection a module asked for while its node was missing wins over the one held
			// before the rebuild.
			TreeNode node = findNode(tvScope.Nodes, _pendingSelection) ?? findNode(tvScope.Nodes, selected);
			_pendingSelection = null;
			if (node != null) tvScope.SelectedNode = node;
			tvScope.EndUpdate();
			_bUpdatingTree = false;
			// The selected section may have changed, so its scope toolbar is rebuilt.
			refreshScopeToolBar();
		}

		/// <summary>
		/// Rebuilds one module's nodes, keeping the selected element selected when it is still there.
		/// </summary>
		private void refreshSection(ModuleSection pSection)
		{
			// From another thread the rebuild is posted and runs later on the UI thread.
			if (tvScope.InvokeRequired) { tvScope.BeginInvoke(new MethodInvoker(delegate { refreshSection(pSection); })); return; }
			TreeNodeCollection nodes;
			// Split view rebuilds the module's branch; single view the whole tree, but only for
			// the chosen module; any other case shows nothing of the section.
			if (_panelState == ModulesPanelState.Splitted && pSection.Node != null && pSection.State != ConsoleModuleCompSate.Inactive)
				nodes = pSection.Node.Nodes;
			else if (_panelState == ModulesPanelState.Single && pSection == _currentSection)
				nodes = tvScope.Nodes;
			else
				return;
			object selected = (tvScope.SelectedNode != null) ? tvScope.SelectedNode.Tag : null;
			_bUpdatingTree = true;
			tvScope.BeginUpdate();
			nodes.Clear();
			addNodes(nodes, pSection.Elements);
			TreeNode node = findNode(tvScope.Nodes, _pendingSelection) ?? findNode(tvScope.Nodes, selected);
			_pendingSelection = null;
			if (node != null) tvScope.SelectedNode = node;
			tvScope.EndUpdate();
			_bUpdatingTree = false;
		}

		private void addNodes(TreeNodeCollection pNodes, IModuleScopeElement[] pElements)
		{
			if (pElements == null) return;
			foreach (IModuleScopeElement element in pElements)
			{
				if (element == null) continue;
				TreeNode node = new TreeNode(element.ElementText);
				node.Tag = element;
				node.ImageIndex = node.SelectedImageIndex = treeIcon(element.ElementIcon);
				pNodes.Add(node);
				// Children are built before the node expands; the expand handler stays quiet
				// because _bUpdatingTree is set by every caller.
				addNodes(node.Nodes, element.Childs);
				if (element.Expanded) node.Expand();
			}
		}

		private int treeIcon(Icon pIcon)
		{
			// -1 means no image.
			if (pIcon == null) return -1;
			if (!_treeIcons.ContainsKey(pIcon))
			{
				treeImages.Images.Add(pIcon);
				_treeIcons[pIcon] = treeImages.Images.Count - 1;
			}
			return (int) _treeIcons[pIcon];
		}

		private TreeNode findNode(TreeNodeCollection pNodes, object pTag)
		{
			if (pTag == null) return null;
			foreach (TreeNode node in pNodes)
			{
				// Matches by reference, depth first, returning the first match.
				if (node.Tag == pTag) return node;
				TreeNode found = findNode(node.Nodes, pTag);
				if (found != null) return found;
			}
			return null;
		}

		/// <summary>
		/// The module section of the selected node, or the chosen module in single view.
		/// </summary>
		private ModuleSection selectedSection()
		{
			return sectionOf(tvScope.SelectedNode);
		}

		/// <summary>
		/// The module section of a node of the tree.
		/// </summary>
		private ModuleSection sectionOf(TreeNode pNode)
		{
			// In single view every node belongs to the chosen module.
			if (_panelState == ModulesPanelState.Single) return _currentSection;
			TreeNode node = pNode;
			while (node != null && node.Parent != null) node = node.Parent;
			// In split view the root node's Tag is the section; its descendants carry elements.
			return (node != null) ? node.Tag as ModuleSection : null;
		}

		private IModuleScopeElement getSelectedElement(ModuleSection pSection)
		{
			// Invoke waits so the element can be returned.
			if (tvScope.InvokeRequired) return (IModuleScopeElement) tvScope.Invoke(new GetElementDelegate(getSelectedElement), new object[] { pSection });
			// Until its node appears, the element a module selected is still its selection.
			if (_pendingSelection != null && _pendingSection == pSection) return _pendingSelection;
			// While a node is being selected, its element is the one selected.
			TreeNode node = _nodeSelecting ?? tvScope.SelectedNode;
			IModuleScopeElement element = (node != null) ? node.Tag as IModuleScopeElement : null;
			// An element selected under another module gives null.
			return (element != null && sectionOf(node) == pSection) ? element : null;
		}

		/// <summary>
		/// The node whose element is being asked to accept its selection.
		/// </summary>
		private TreeNode _nodeSelecting;

		private void selectElement(ModuleSection pSection, IModuleScopeElement pElement)
		{
			if (tvScope.InvokeRequired) { tvScope.Invoke(new MethodInvoker(delegate { selectElement(pSection, pElement); })); return; }
			TreeNode node = findNode(tvScope.Nodes, pElement);
			// Setting the node already being selected would start its selection again.
			if (node != null && node != _nodeSelecting) tvScope.SelectedNode = node;
			// a module selects a new element before it hands on the elements that hold it
			_pendingSelection = (node == null) ? pElement : null;
			// Stored even when the node was found; only the pending element decides.
			_pendingSection = pSection;
		}

		/// <summary>
		/// The element a module selected before its node was in the tree (its selection for the module until then);
		/// selected once its elements come.
		/// </summary>
		private IModuleScopeElement _pendingSelection;
		private ModuleSection _pendingSection;

		private delegate IModuleScopeElement GetElementDelegate(ModuleSection pSection);

		/// <summary>
		/// The element accepts or refuses its selection; the one left is told after.
		/// </summary>
		private void TvScopeBeforeSelect(object sender, TreeViewCancelEventArgs e)
		{
			// Selections made while rebuilding are not reported to elements.
			if (_bUpdatingTree) return;
			IModuleScopeElement element = e.Node.Tag as IModuleScopeElement;
			IModuleScopeElement previous = (tvScope.SelectedNode != null) ? tvScope.SelectedNode.Tag as IModuleScopeElement : null;
			// Set so that a SelectedElement read from inside moduleScopeElementSelect returns the
			// new element; finally clears it even when the element throws.
			_nodeSelecting = e.Node;
			try
			{
				if (element != null && !element.moduleScopeElementSelect())
				{
					e.Cancel = true;
					return;
				}
			}
			finally
			{
				_nodeSelecting = null;
			}
			// Told only after the new element accepted; selecting a section node also unselects
			// the previous element.
			if (previous != null && previous != element) previous.moduleScopeElementUnSelected();
		}

		/// <summary>
		/// The selected module's menu and toolbar stand in the bars; an inactive module has none.
		/// </summary>
		private void TvScopeAfterSelect(object sender, TreeViewEventArgs e)
		{
			refreshScopeToolBar();
			ModuleSection section = selectedSection();
			// An inactive module, or no selection, clears the module menu and toolbar.
			bool bActive = section != null && section.State != ConsoleModuleCompSate.Inactive;
			_moduleMenu = bActive ? section.Module.ModuleMenu : null;
			_moduleToolBar = bActive ? section.Module.ModuleToolBar : null;
			rebuildMenus();
			rebuildToolBar();
		}

		private void TvScopeBeforeExpand(object sender, TreeViewCancelEventArgs e)
		{
			if (_bUpdatingTree) return;
			IModuleScopeElement element = e.Node.Tag as IModuleScopeElement;
			// Elements decide for themselves; a section node records its state so refreshTree
			// expands it again or keeps it closed.
			if (element != null) e.Cancel = !element.moduleScopeElementExpand();
			else if (e.Node.Tag is ModuleSection) ((ModuleSection) e.Node.Tag).State = ConsoleModuleCompSate.Open;
		}

		private void TvScopeBeforeCollapse(object sender, TreeViewCancelEventArgs e)
		{
			if (_bUpdatingTree) return;
			IModuleScopeElement element = e.Node.Tag as IModuleScopeElement;
			if (element != null) e.Cancel = !element.moduleScopeElementCollapse();
			else if (e.Node.Tag is ModuleSection) ((ModuleSection) e.Node.Tag).State = ConsoleModuleCompSate.Close;
		}

		private void TvScopeNodeMouseDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
		{
			IModuleScopeElement element = e.Node.Tag as IModuleScopeElement;
			// Only element nodes react to a double click.
			if (element != null) element.moduleScopeElementDoubleClick();
		}
		#endregion

		#region ModuleSection
		/// <summary>
		/// The console's scope container for one module, given to its scope pane's scopePaneInit:
		/// the elements and small toolbar the pane sets are shown in the modules panel.
		/// </summary>
		private class ModuleSection : IModuleScopePane
		{
			private FrmConsole _host;
			private IModuleScopeElement[] _elements;
			private IToolBarButton[] _toolBar;
			private IConsole _console;
			public IModule Module;
			/// <summary>
			/// Stays Inactive until loadModules finishes the module's scope pane.
			/// </summary>
			public ConsoleModuleCompSate State = ConsoleModuleCompSate.Inactive;
			public TreeNode Node;

			public ModuleSection(FrmConsole pHost, IModule pModule)
			{
				_host = pHost;
				// The host is the console until a pane sets another one.
				_console = pHost;
				Module = pModule;
			}

			public IModuleScopeElement[] Elements
			{
				get { return _elements; }
				set
				{
					_elements = value;
					// The tree follows at once, from any thread, through refreshSection.
					_host.refreshSection(this);
				}
			}

			public IToolBarButton[] ScopeSmallToolBar
			{
				get { return _toolBar; }
				set
				{
					_toolBar = value;
					// From another thread the refresh is posted to the UI thread.
					if (_host.InvokeRequired) _host.BeginInvoke(new MethodInvoker(_host.refreshScopeToolBar));
					else _host.refreshScopeToolBar();
				}
			}

			/// <summary>
			/// The section's own pane calls do nothing and succeed; it only carries elements,
			/// toolbar and selection between module and console.
			/// </summary>
			public bool scopePaneInit(IModuleScopePane pScopePaneContainer) { return true; }
			public bool scopePaneLoad() { return true; }
			public bool scopePaneUnload() { return true; }
			public bool scopePaneTerminate() { return true; }

			public IModuleScopeElement SelectedElement
			{
				// Reads and writes go through the host, which keeps a pending selection for
				// elements not yet in the tree.
				get { return _host.getSelectedElement(this); }
				set { _host.selectElement(this, value); }
			}

			public IConsole Console
			{
				get { return _console; }
				set { _console = value; }
			}

			public override string ToString()
			{
				// Text shown for the section in the module combo.
				return Module.ModuleText;
			}
		}
		#endregion
	}
}
