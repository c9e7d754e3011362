/*
 * Shows the solution module's scope tree and keeps its menu and toolbars in step with the
 * selection. Each top-level element stands for one solution and is kept in a name-sorted map.
 * Every element built here carries its IAdxSolution in Tag, so handlers read the solution back
 * from whichever element is selected or clicked. Setting the module or changing the selection
 * rebuilds the menu through initMenu, while clicks, menu entries and toolbar buttons go to the
 * SolutionCtrl, which loads result panes. The Module must be set before menus are built, and
 * SolutionCtrl must be assigned before any handler fires.
 */
using System;
using System.Reflection;
using System.Collections;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using log4net;
using System.Xml;
using System.IO;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;

namespace BeldeLix.Console.Solution
{
	/// <summary>
	/// Scope pane specialised for solutions: it fills the inherited Elements, SelectedElement,
	/// ScopeSmallToolBar and Console members from the ModuleSolution it is attached to.
	/// </summary>
	public class SolutionScopePane : CModuleScopePane 
	{
		/// <summary>
		/// One logger for the class, named after the declaring type. Each member logs its own name
		/// at Info level and its argument at Debug level, and the IsInfoEnabled and IsDebugEnabled
		/// checks keep the string concatenation from running when those levels are off.
		/// </summary>
		private static readonly ILog log
			= LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Configuration received in the constructor and passed to every resource, text, server and
		/// module-parameter lookup in this class.
		/// </summary>
		private  Config _cfgConfig;
		/// <summary>
		/// Text source for every label, tooltip and status message. RefreshSolution also compares
		/// toolbar button texts against the same keys, so a key used for a button's Text must stay
		/// in step with those comparisons.
		/// </summary>
		private  IText _consoleTextHelper;
		private  ITrace _consoleTraceHelper;

		/// <summary>
		/// Controller that loads solutions and result panes. It stays null until the SolutionCtrl
		/// setter runs, and the double-click and menu handlers call it without checking.
		/// </summary>
		private SolutionCtrl _solutionCtrl;

		/// <summary>
		/// Top-level scope element of each solution, keyed by solution name. Because this is a
		/// SortedList, its Values come out in name order, which is the order the tree shows.
		/// createElements replaces the map as a whole, while NewSolution and ImportSolution swap
		/// single entries.
		/// </summary>
		private SortedList _lstSolutionsElements = new SortedList();

		/// <summary>
		/// Stores the configuration and resolves the text and trace helpers from it. pConfig must
		/// not be null, since its MODULETRACE is read unconditionally.
		/// </summary>
		public SolutionScopePane(Config pConfig)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)  log.Debug("[pConfig=\"" + pConfig.CONFIGNAME + "\"]");

			_cfgConfig = pConfig;
			_consoleTextHelper = RessourceHelper.getText(_cfgConfig);
			_consoleTraceHelper = pConfig.MODULETRACE;
		}


		/// <summary>
		/// Setting the module rebuilds the menu straight after the base class stores it. initMenu
		/// needs this order because it reads Module.ModuleText and writes the menu and toolbar back
		/// onto the module through the ModuleSolution cast.
		/// </summary>
		public override IModule Module
		{
			get
			{
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				return base.Module;
			}
			set
			{
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
				base.Module = value;
				initMenu();
			}
		}

		/// <summary>
		/// Typed view of Module. The getter casts, so it throws InvalidCastException when the
		/// module is not a ModuleSolution. The setter goes through Module and therefore rebuilds
		/// the menu as well.
		/// </summary>
		public ModuleSolution ModuleSolution
		{
			get
			{
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				return (ModuleSolution)this.Module;
			}
			set
			{
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
				this.Module = value;
			}
		}
		
		/// <summary>
		/// Plain accessor for _solutionCtrl; assigning it is what makes the handlers below usable.
		/// </summary>
		public virtual SolutionCtrl SolutionCtrl
		{
			get
			{
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				return _solutionCtrl;
			}
			set
			{
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
				_solutionCtrl = value;
			}
		}

		/// <summary>
		/// Rebuilds the module menu and the module toolbar from the current selection. Both start
		/// with new, import and delete plus a separator. With a selection, solution, runtimes and
		/// scripts entries follow, then links and folders unless the type is "BI", then properties,
		/// editor and refresh menu entries. Without a selection, only refresh goes into the menu,
		/// and refresh, a separator and help go into the toolbar. For a "BI" solution this yields
		/// 12 menu entries and 7 buttons; other types get 14 and 9.
		/// </summary>
		public void initMenu()
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			
			ArrayList menuEntrys      = new ArrayList();
			ArrayList smallToolsBtns  = new ArrayList();

			CMenuEntry mnuNewSolution     = new CMenuEntry(_consoleTextHelper.getText("mnuNewSolution"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "solution16new.ico", _cfgConfig),
														   new EventHandler(this.NewSolution));

			CMenuEntry mnuImportSolution  = new CMenuEntry(_consoleTextHelper.getText("mnuImportSolution"), 
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "solution16import.ico", _cfgConfig),
														   new EventHandler(this.ImportSolution));

			CMenuEntry mnuDelSolution     = new CMenuEntry(_consoleTextHelper.getText("mnuSupprSolution"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "solution16del.ico", _cfgConfig),
														   new EventHandler(this.DelSolution));

			CMenuEntry mnuSep1 = new CMenuEntry();
			mnuSep1.Separator = true;

			CMenuEntry mnuSep2 = new CMenuEntry();
			mnuSep2.Separator = true;

			CMenuEntry mnuRefreshSolution     = new CMenuEntry(_consoleTextHelper.getText("mnuRefreshSolution"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
														   new EventHandler(this.RefreshSolution));

			// Single top-level menu entry titled with the module text; the entries built below
			// become its children at the end.
			CMenuEntry mnuSolutions       = new CMenuEntry(Module.ModuleText);

			menuEntrys.Add(mnuNewSolution);
			menuEntrys.Add(mnuImportSolution);
			menuEntrys.Add(mnuDelSolution);
			menuEntrys.Add(mnuSep1);

			CToolBarButton btnNewSolution  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "solution32new.ico", _cfgConfig), new EventHandler(this.NewSolution));
			btnNewSolution.ToolTipText = _consoleTextHelper.getText("tipAddSolution");
			btnNewSolution.Text        = _consoleTextHelper.getText("btnAddSolution");

			CToolBarButton btnImportSolution  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "consoleImport32.ico", _cfgConfig), new EventHandler(this.ImportSolution));
			btnImportSolution.ToolTipText = _consoleTextHelper.getText("tipImportSolution");
			btnImportSolution.Text        = _consoleTextHelper.getText("btnImportSolution");

			CToolBarButton btnDelSolution  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "solution16del.ico", _cfgConfig), new EventHandler(this.DelSolution));
			btnDelSolution.ToolTipText = _consoleTextHelper.getText("tipDelSolution");
			btnDelSolution.Text        = _consoleTextHelper.getText("btnDelSolution");

			CToolBarButton btnSep1  = new CToolBarButton();
			btnSep1.Separator     = true;

			CToolBarButton btnSep2  = new CToolBarButton();
			btnSep2.Separator       = true;

			CToolBarButton btnRefreshSolution  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.RefreshSolution));
			btnRefreshSolution.ToolTipText = _consoleTextHelper.getText("tipRefreshSolution");

			CToolBarButton btnHelpSolution  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(this.HelpSolution));
			btnHelpSolution.ToolTipText = _consoleTextHelper.getText("tipHelpSolution");

			smallToolsBtns.Add(btnNewSolution);
			smallToolsBtns.Add(btnImportSolution);
			smallToolsBtns.Add(btnDelSolution);
			smallToolsBtns.Add(btnSep1);

			// The selected element may be a top-level solution or any child built by loadSolution
			// or loadFoldersElements. Each element built in this class carries the owning solution
			// in Tag, so the menu describes that solution.
			if (this.getSelectedElement() != null)
			{
				IModuleScopeElement selectedElt = this.getSelectedElement();
				IAdxSolution selectedSol = (IAdxSolution)selectedElt.Tag;

				CMenuEntry mnuSolution     = new CMenuEntry(_consoleTextHelper.getText("mnuSolAff"),
					ModuleCtrl.getProductIconSmall(selectedSol.Type, _cfgConfig),
					new EventHandler(this.menuSolution_Clicked));

				CToolBarButton btnSolution  = new CToolBarButton(
					ModuleCtrl.getProductIconLarge(selectedSol.Type, _cfgConfig),
					new EventHandler(this.menuSolution_Clicked));

				// The button Text set here from "btnDataAppli" is what RefreshSolution matches to
				// know the solution pane was open. The runtimes, links, scripts and folders
				// buttons are matched the same way through "tbcRuntimes", "btnLinkServer",
				// "tbcScripts" and "btnFolders".
				btnSolution.ToolTipText = _consoleTextHelper.getText("tbcDataAppli");
				btnSolution.Text        = _consoleTextHelper.getText("btnDataAppli");

				menuEntrys.Add(mnuSolution);
				smallToolsBtns.Add(btnSolution);

				CMenuEntry mnuRuntimes     = new CMenuEntry(_consoleTextHelper.getText("mnuAffRuns"),(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services16.ico", _cfgConfig),
															new EventHandler(this.menuRuntimes_Clicked));

				CToolBarButton btnRuntimes  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services32.ico", _cfgConfig), new EventHandler(this.menuRuntimes_Clicked));

				btnRuntimes.ToolTipText = _consoleTextHelper.getText("tbcRuntimes");
				btnRuntimes.Text        = _consoleTextHelper.getText("tbcRuntimes");

				menuEntrys.Add(mnuRuntimes);
				smallToolsBtns.Add(btnRuntimes);

				CMenuEntry mnuScripts     = new CMenuEntry(_consoleTextHelper.getText("mnuAffScripts"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "dbfiles16.ico", _cfgConfig),
														   new EventHandler(this.menuScripts_Clicked));

				CToolBarButton btnScripts  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "dbfiles32.ico", _cfgConfig), new EventHandler(this.menuScripts_Clicked));

				btnScripts.ToolTipText = _consoleTextHelper.getText("tbcScripts");
				btnScripts.Text        = _consoleTextHelper.getText("tbcScripts");

				menuEntrys.Add(mnuScripts);
				smallToolsBtns.Add(btnScripts);

				// Link-server and folder views are offered for every solution type except "BI".
				if (selectedSol.Type != "BI")
				{
					CMenuEntry mnuLinks     = new CMenuEntry(_consoleTextHelper.getText("mnuAffLinks"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverlink16.ico", _cfgConfig),
														   new EventHandler(this.menuLinks_Clicked));

					CToolBarButton btnLinks  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverlink32.ico", _cfgConfig), new EventHandler(this.menuLinks_Clicked));

					btnLinks.ToolTipText = _consoleTextHelper.getText("tbcLinkServer");
					btnLinks.Text        = _consoleTextHelper.getText("btnLinkServer");

					CMenuEntry mnuFolders     = new CMenuEntry(_consoleTextHelper.getText("mnuAffFolders"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "lstfld16.ico", _cfgConfig),
														   new EventHandler(this.menuFolders_Clicked));

					CToolBarButton btnFolders  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "folders32.ico", _cfgConfig), new EventHandler(this.menuFolders_Clicked));

					btnFolders.ToolTipText = _consoleTextHelper.getText("tbcFolders");
					btnFolders.Text        = _consoleTextHelper.getText("btnFolders");

					menuEntrys.Add(mnuLinks);
					menuEntrys.Add(mnuFolders);

					smallToolsBtns.Add(btnLinks);
					smallToolsBtns.Add(btnFolders);

				}

				CMenuEntry mnuSep3 = new CMenuEntry();
				mnuSep3.Separator = true;


				CMenuEntry mnuProps       = new CMenuEntry(_consoleTextHelper.getText("mnuPropSol"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "install16.ico", _cfgConfig),
														   new EventHandler(this.menuProps_Clicked));

				CMenuEntry mnuEditSol     = new CMenuEntry(_consoleTextHelper.getText("mnuEditSol"),
														   (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "xml16.ico", _cfgConfig),
														   new EventHandler(this.menuEditSol_Clicked));

				menuEntrys.Add(mnuSep2);
				menuEntrys.Add(mnuProps);
				menuEntrys.Add(mnuEditSol);
				menuEntrys.Add(mnuSep3);
				menuEntrys.Add(mnuRefreshSolution);

			}
			else
			{
				// No selection: the menu offers only refresh after the first separator, and the
				// toolbar gets refresh, a separator and help, none of which needs a solution.
				menuEntrys.Add(mnuRefreshSolution);
				smallToolsBtns.Add(btnRefreshSolution);
				smallToolsBtns.Add(btnSep2);
				smallToolsBtns.Add(btnHelpSolution);
			}

			// ToArray with CToolBarButton as the element type yields a CToolBarButton[], which the
			// cast accepts through array covariance. The module toolbar therefore changes with the
			// selection.
			this.ModuleSolution.ModuleToolBar = (IToolBarButton[])smallToolsBtns.ToArray(typeof(CToolBarButton));

			// The scope pane's own small toolbar holds the same seven buttons whatever is
			// selected, unlike the module toolbar above.
			this.ScopeSmallToolBar = new CToolBarButton[]{btnNewSolution, btnImportSolution, btnDelSolution, btnSep1, btnRefreshSolution, btnSep2, btnHelpSolution};
			mnuSolutions.Childs = (IMenuEntry[])menuEntrys.ToArray(typeof(CMenuEntry));

			this.ModuleSolution.ModuleMenu = new CMenuEntry[] {mnuSolutions};

			
		}


		/// <summary>
		/// Rebuilds the top-level elements from the module's solution list, one per solution and
		/// without children. Expanded state is carried over from the previous element of the same
		/// name. The element whose solution name matches the previously selected one becomes
		/// selected again. Names act as keys, so two solutions sharing a Name would make
		/// SortedList.Add throw.
		/// </summary>
		public void createElements()
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			SortedList trtLstSolutionsElements = new SortedList();

			// The selection is read before the old elements are dropped. It is matched by Name
			// below, which still works after RefreshSolution has just reloaded the solution
			// objects.
			IModuleScopeElement selectedElement = getSelectedElement();
			IAdxSolution selectedSol = null;
			if (selectedElement != null) selectedSol = (IAdxSolution)selectedElement.Tag;

			foreach (IAdxSolution adxSol in ((ModuleSolution)this.Module).getSolutionList().Values)
			{
				CModuleScopeElement stdElementSol = getStdElement(adxSol);

				if (_lstSolutionsElements.ContainsKey(adxSol.Name))
				{
					CModuleScopeElement oldSolutionsElement = (CModuleScopeElement)_lstSolutionsElements[adxSol.Name];
					// Only the Expanded flag is copied; children that loadSolution added to the
					// old element are not carried over.
					stdElementSol.Expanded = oldSolutionsElement.Expanded;
				}

				if (selectedSol != null  && selectedSol.Name == adxSol.Name)
				{
					this.SelectedElement = (IModuleScopeElement)stdElementSol;
				}
				trtLstSolutionsElements.Add(adxSol.Name, stdElementSol);
			}
			// After the swap the map holds exactly the current solutions, so a solution removed
			// from the module list loses its element here.
			_lstSolutionsElements.Clear();

			_lstSolutionsElements = trtLstSolutionsElements;

			ArrayList elts = new ArrayList(trtLstSolutionsElements.Values);
			
			// Elements come from the sorted list's Values, so the tree shows solutions in name
			// order.
			this.Elements = (IModuleScopeElement[])elts.ToArray(typeof(CModuleScopeElement));
			
		}

		/// <summary>
		/// Builds the top-level element of a solution. Its text is "[ID : name]", prefixed by the
		/// label and a space when the label is non-empty. For example, Name "S1" with Label "Prod"
		/// gives "Prod [ID : S1]", and an empty label gives "[ID : S1]". Select and double-click
		/// are wired to the pane, and Tag holds the solution.
		/// </summary>
		public CModuleScopeElement getStdElement(IAdxSolution padxSol)
		{
			string elementSolName = padxSol.Name;
			string elementSolType = padxSol.Type;
			string elementSolLabel = padxSol.Label;
			string elementSolPath = padxSol.ConfigPath;
			string elementSolServer = padxSol.Server;
			string elementSolComment = padxSol.Comment;
			// Side effect: each time an element is built for the solution, its Server is
			// overwritten with the full host name resolved from its current value.
			string hostSolServer = Serveur.getFullHostName(elementSolServer, this._cfgConfig);
			padxSol.Server = hostSolServer;

			Icon stdElementSolIcon = ModuleCtrl.getProductIconSmall(elementSolType, _cfgConfig);

			string stdElementText = String.Format("[ID : {0}]", elementSolName);

			if (elementSolLabel != null && elementSolLabel != "")
			{
				stdElementText = elementSolLabel + " " + stdElementText;
			}

			CModuleScopeElement stdElementSol = new CModuleScopeElement(stdElementText, stdElementSolIcon);

			stdElementSol.Select += new CancelEventHandler(elem_Select);
			stdElementSol.DoubleClick += new EventHandler(elem_DoubleClick);
			stdElementSol.Tag = padxSol;
			return stdElementSol;
		}

		
		/// <summary>
		/// Folder double-click casts the sender back to the scope element and hands over to
		/// elem_DoubleClickedFolder. The runtime, linked and plain double-click handlers below
		/// follow the same pattern.
		/// </summary>
		private void elem_DoubleClickFolder(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			this.elem_DoubleClickedFolder((IModuleScopeElement)sender);	
		}

		private void elem_DoubleClickedFolder(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			// Selecting first rebuilds the menu for the clicked element's solution; the folders
			// pane is loaded after that.
			this.elem_Selectionned(pElem);
			
			IAdxSolution adxSolution = (IAdxSolution)pElem.Tag;

			_solutionCtrl.loadFoldersResultPane(adxSolution);			
		}

        private void elem_DoubleClickLinked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			this.elem_DoubleClickedLinked((IModuleScopeElement)sender);	
		}

		/// <summary>
		/// Opens the linked-components pane for the solution tagged on the clicked element, after
		/// selecting it; this is wired to the "other family" children built in loadSolution.
		/// </summary>
		private void elem_DoubleClickedLinked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			this.elem_Selectionned(pElem);
			
			IAdxSolution adxSolution = (IAdxSolution)pElem.Tag;

			_solutionCtrl.loadLinkedResultPane(adxSolution);			
		}

        private void elem_DoubleClickRuntime(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			this.elem_DoubleClickedRuntime((IModuleScopeElement)sender);	
		}

		/// <summary>
		/// Opens the runtimes pane. It is wired to the main runtime, its FULL sub-runtimes and the
		/// test runtimes.
		/// </summary>
		private void elem_DoubleClickedRuntime(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			this.elem_Selectionned(pElem);
			
			IAdxSolution adxSolution = (IAdxSolution)pElem.Tag;

			_solutionCtrl.loadRuntimesResultPane(adxSolution);			
		}

        private void elem_DoubleClick(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			this.elem_DoubleClicked((IModuleScopeElement)sender);	
		}

		/// <summary>
		/// Opens the solution pane. It is used by top-level, database and application elements, and
		/// by NewSolution and ImportSolution right after adding a solution.
		/// </summary>
		private void elem_DoubleClicked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			this.elem_Selectionned(pElem);
			
			IAdxSolution adxSolution = (IAdxSolution)pElem.Tag;

			_solutionCtrl.loadSolutionResultPane(adxSolution);			
		}

		/// <summary>
		/// Select handler: the CancelEventArgs is never set to cancel, so every selection goes
		/// through.
		/// </summary>
		private void elem_Select(object sender, CancelEventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			this.elem_Selectionned((IModuleScopeElement)sender);	
		}

		/// <summary>
		/// Selection step shared by all handlers: store the element, then rebuild the menu and
		/// toolbar so they match the newly selected solution.
		/// </summary>
		private void elem_Selectionned(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			this.SelectedElement = pElem;
			this.initMenu();
		}

		/// <summary>
		/// Loads the solution through the controller. On success it fills the solution's top-level
		/// element with children: database, application with its folder tree, main runtime with
		/// matching FULL runtimes, each TEST runtime with its own FULL runtimes, then every
		/// component of another family. It returns the controller's result and leaves the tree
		/// untouched on failure. An element for padxSol.Name must already be in
		/// _lstSolutionsElements.
		/// </summary>
		public bool loadSolution(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled) log.Debug("[padxSol=\"" + padxSol + "\"]");

			bool trtResult = _solutionCtrl.loadSolution(padxSol);

			if (trtResult)
			{
				CModuleScopeElement stdSolElement = (CModuleScopeElement)_lstSolutionsElements[padxSol.Name];

				ArrayList SolutionsComponentsElements = new ArrayList();

				// Recomputes the element text with the same label rule as getStdElement.
				string elementDatabaseName2 = String.Format("[ID : {0}]", padxSol.Name);

				if (padxSol.Label != null && padxSol.Label != "")
				{
					elementDatabaseName2 = padxSol.Label + " " + elementDatabaseName2;
				}

				stdSolElement.ElementText = elementDatabaseName2;

				// Bd
				string elementDatabaseName = ServeurProvider.getServeur(padxSol.ComponentDatabase.ServerName,_cfgConfig).getHostName();
				// The database child reads "<host> - <database name>", with the host taken from
				// the component's server entry.
				elementDatabaseName = elementDatabaseName + " - " + padxSol.ComponentDatabase.Name;
				
				Icon elementDatabaseIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bd16.ico", _cfgConfig);

				CModuleScopeElement solElementDatabase = new CModuleScopeElement(elementDatabaseName, elementDatabaseIcon);

				solElementDatabase.Select += new CancelEventHandler(this.elem_Select);
				solElementDatabase.DoubleClick += new EventHandler(this.elem_DoubleClick);
				solElementDatabase.Tag = padxSol;
				SolutionsComponentsElements.Add(solElementDatabase);

				// Application				
				string elementApplicationName = ServeurProvider.getServeur(padxSol.ComponentApplication.ServerName, _cfgConfig).getHostName();
				elementApplicationName = elementApplicationName + " - " + padxSol.ComponentApplication.Name;

				Icon elementApplicationIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appli16.ico", _cfgConfig);

				CModuleScopeElement solElementApplication = new CModuleScopeElement(elementApplicationName, elementApplicationIcon);

				solElementApplication.Select += new CancelEventHandler(this.elem_Select);
				solElementApplication.DoubleClick += new EventHandler(this.elem_DoubleClick);
				solElementApplication.Tag = padxSol;

				// The folder tree is null when the application component is IDLE or the load
				// fails; Childs is then assigned null.
				solElementApplication.Childs = loadFoldersElements(padxSol);
				solElementApplication.Expanded = true;
				
				SolutionsComponentsElements.Add(solElementApplication);

				// Runtime
				string elementRuntimeName = ServeurProvider.getServeur(padxSol.ComponentRuntimeMain.ServerName, _cfgConfig).getHostName();

				// Port of the main runtime, read from its dictionary. It appears in the label and
				// decides which FULL components become its sub-runtimes.
				string runtimePort = padxSol.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport");

				// Example: host "srv", runtime "MAIN" and port "1801" give "srv - MAIN (1801)".
				elementRuntimeName = elementRuntimeName + " - " + padxSol.ComponentRuntimeMain.Name + " (" + runtimePort + ")";

				Icon elementRuntimeIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "main16.ico", _cfgConfig);
        
				CModuleScopeElement solElementRuntime = new CModuleScopeElement(elementRuntimeName, elementRuntimeIcon);

				solElementRuntime.Select += new CancelEventHandler(this.elem_Select);
				solElementRuntime.DoubleClick += new EventHandler(this.elem_DoubleClickRuntime);
				solElementRuntime.Tag = padxSol;

				SolutionsComponentsElements.Add(solElementRuntime);

				ArrayList SolutionsSubComponentsElements = new ArrayList();

				// A FULL component is nested under the main runtime only when its port string
				// equals the main runtime's. With a main port of "1801", a FULL component on
				// "1802" is left for a TEST runtime with that port.
				foreach (IAdxComponent component in padxSol.Components)
				{
					if (component.Type == "FULL" && component.dictionnaryGet("runtime.adxd.adxport") == runtimePort)
					{
						string elementCompSubRuntimeName = ServeurProvider.getServeur(component.ServerName, _cfgConfig).getHostName();

						string runtimeCompSubPort = component.dictionnaryGet("runtime.adxd.adxport");

						elementCompSubRuntimeName = elementCompSubRuntimeName + " - " + component.Name + " (" + runtimeCompSubPort + ")";

						Icon elementCompSubRuntimeIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16.ico", _cfgConfig);
        
						CModuleScopeElement solElementCompSubRuntime = new CModuleScopeElement(elementCompSubRuntimeName, elementCompSubRuntimeIcon);

						solElementCompSubRuntime.Select += new CancelEventHandler(this.elem_Select);
						solElementCompSubRuntime.DoubleClick += new EventHandler(this.elem_DoubleClickRuntime);
						solElementCompSubRuntime.Tag = padxSol;

						SolutionsSubComponentsElements.Add(solElementCompSubRuntime);
					}
				}

				// The sub-runtime list is attached even when empty, and the main runtime is shown
				// expanded.
				solElementRuntime.Childs = (CModuleScopeElement[])SolutionsSubComponentsElements.ToArray(typeof(CModuleScopeElement));
				solElementRuntime.Expanded = true;

                // Test Runtime				
                foreach (IAdxComponent component in padxSol.Components)
                {
                    // Every TEST component becomes a direct child of the solution, next to the
                    // main runtime, in component-list order. A nested pass over the components
                    // gathers the FULL ones that share its port.
                    if (component.Type == "TEST")
                    {
                        string elementTestRuntimeName = ServeurProvider.getServeur(component.ServerName, _cfgConfig).getHostName();

                        string testRuntimePort = component.dictionnaryGet("runtime.adxd.adxport");

                        elementTestRuntimeName = elementTestRuntimeName + " - " + component.Name + " (" + testRuntimePort + ")";

                        Icon elementTestRuntimeIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "test16.ico", _cfgConfig);

                        CModuleScopeElement solElementTestRuntime = new CModuleScopeElement(elementTestRuntimeName, elementTestRuntimeIcon);

                        solElementTestRuntime.Select += new CancelEventHandler(this.elem_Select);
                        solElementTestRuntime.DoubleClick += new EventHandler(this.elem_DoubleClickRuntime);
                        solElementTestRuntime.Tag = padxSol;

                        SolutionsComponentsElements.Add(solElementTestRuntime);

						ArrayList SolutionsSubTestComponentsElements = new ArrayList();

						foreach (IAdxComponent compTest in padxSol.Components)
						{
							// Same port match as for the main runtime, but against this test
							// runtime's port.
							if (compTest.Type == "FULL" && compTest.dictionnaryGet("runtime.adxd.adxport") == testRuntimePort)
							{
								string elementCompSubRuntimeName = ServeurProvider.getServeur(compTest.ServerName, _cfgConfig).getHostName();

								string runtimeCompSubPort = compTest.dictionnaryGet("runtime.adxd.adxport");

								elementCompSubRuntimeName = elementCompSubRuntimeName + " - " + compTest.Name + " (" + runtimeCompSubPort + ")";

								Icon elementCompSubRuntimeIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16.ico", _cfgConfig);
        
								CModuleScopeElement solElementCompSubRuntime = new CModuleScopeElement(elementCompSubRuntimeName, elementCompSubRuntimeIcon);

								solElementCompSubRuntime.Select += new CancelEventHandler(this.elem_Select);
								solElementCompSubRuntime.DoubleClick += new EventHandler(this.elem_DoubleClickRuntime);
								solElementCompSubRuntime.Tag = padxSol;

								SolutionsSubTestComponentsElements.Add(solElementCompSubRuntime);
							}
						}

                        solElementTestRuntime.Childs = (CModuleScopeElement[])SolutionsSubTestComponentsElements.ToArray(typeof(CModuleScopeElement));
                        solElementTestRuntime.Expanded = true;
                    }
                }

								
				// Others
				foreach (IAdxComponent component in padxSol.Components)
				{
					// Others: any component whose Family is not RUNTIME, APPLICATION or DATABASE
					// gets a plain child whose double-click opens the linked pane. Its icon is
					// chosen from family and type with the UNKNOW status.
					if (component.Family != "RUNTIME" && component.Family != "APPLICATION" && component.Family != "DATABASE")
					{
						string elementLabel = ServeurProvider.getServeur(component.ServerName, _cfgConfig).getHostName();

						elementLabel = elementLabel + " - " + component.Name;
						Icon elementIcon =  ModuleCtrl.getComponentIco(component.Family, component.Type, CAdxComponentStatus.UNKNOW, _cfgConfig);
        
						CModuleScopeElement solElement = new CModuleScopeElement(elementLabel, elementIcon);

						solElement.Select += new CancelEventHandler(this.elem_Select);
						solElement.DoubleClick += new EventHandler(this.elem_DoubleClickLinked);
						solElement.Tag = padxSol;

						SolutionsComponentsElements.Add(solElement);
					}
				}

				// Children order is database, application, main runtime, test runtimes, then the
				// others, each group in component-list order.
				stdSolElement.Childs = (CModuleScopeElement[])SolutionsComponentsElements.ToArray(typeof(CModuleScopeElement));
				stdSolElement.Expanded = true;

				// The top-level array is rebuilt from the sorted map and reassigned so the pane
				// shows the new children.
				CModuleScopeElement[] _ModulesScopeElements = new CModuleScopeElement[_lstSolutionsElements.Values.Count];

				_lstSolutionsElements.Values.CopyTo(_ModulesScopeElements, 0);

				// Selection is set both before and after Elements is replaced, so it points at
				// this solution's element once the new array is in place.
				this.SelectedElement = stdSolElement;
				this.Elements = (IModuleScopeElement[])_ModulesScopeElements;


				this.SelectedElement = stdSolElement;

				// A non-blank solution comment is shown once in an information box titled with the
				// label.
				if (padxSol.Comment != null && padxSol.Comment.Trim() != "")
				{
					MessageBox.Show(padxSol.Comment, padxSol.Label, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
			}
			return trtResult;
		}


		/// <summary>
		/// Builds the folder tree of the solution's application, or returns null. Nothing is done
		/// when the application component is IDLE or the controller cannot load its server.
		/// Otherwise FOLDERS.xml is fetched from the application path and parsed. A first pass
		/// makes one element per FOLDER ID, and a second hangs each folder under its origin or
		/// mother, leaving the rest as roots. Any fetch or parse failure closes the wait alert,
		/// shows the errLoadFolders status text and yields null.
		/// </summary>
		public virtual CModuleScopeElement[] loadFoldersElements(IAdxSolution padxSol)
		{

			CModuleScopeElement[] rootFolderElements = null;

			IAdxComponent appliComponent = padxSol.ComponentApplication;

			if (appliComponent.Status != CAdxComponentStatus.IDLE)
			{
				// The status text announces the load before the server is contacted; the wait
				// alert opens only once chargeServeur succeeds.
				this.Console.StatusText = _consoleTextHelper.getText("msgLoadFolders");
				Serveur appliServer = ServeurProvider.getServeur(appliComponent.ServerName, _cfgConfig);

				if (this._solutionCtrl.chargeServeur(appliServer, _cfgConfig))
				{
					this.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _consoleTextHelper.getText("msgLoadFolders"));
					_cfgConfig.MODULETRACE.info(_consoleTextHelper.getText("msgLoadFolders"));
					SadFsq appliFsq = new SadFsq(appliServer, _cfgConfig);

					if (appliFsq.connect() == AdxServeur.CST_RESPONSE_OK)
					{
						string foldersFilePath = "";

						string appliPath = appliComponent.dictionnaryGet("component.application.path");
						// The path separator follows the platform reported by the connection, so
						// the joined path matches the server's file system.
						if (appliFsq.PlateForm == Resources.Configuration.ConfigCST.CST_UNIX)
						{
							foldersFilePath = appliPath + Resources.Configuration.ConfigCST.CST_UNIX_SEP + "FOLDERS.xml";
						}
						else
						{
							foldersFilePath = appliPath + Resources.Configuration.ConfigCST.CST_WIN32_SEP + "FOLDERS.xml";
						}
						byte[] buffer = null;
						string responseDownload = appliFsq.getFile(foldersFilePath, out buffer);

						// The connection is closed right after the download and before parsing,
						// whether or not the download succeeded.
						appliFsq.close();

						if (responseDownload == AdxServeur.CST_RESPONSE_OK)
						{
							try
							{
								XmlDocument xmlDocFileDef = new XmlDocument();
								// With no resolver, loading the downloaded bytes does not fetch
								// external DTDs or entities.
								xmlDocFileDef.XmlResolver = null;

								xmlDocFileDef.Load(new MemoryStream(buffer));

								// Only FOLDER nodes under /INFOFOLDERS/ACTUAL are used.
								XmlNodeList trtFolders = xmlDocFileDef.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER");

								if (trtFolders.Count > 0)
								{
									ArrayList foldersResult = new ArrayList();

									Hashtable hashFolders = new Hashtable();

									foreach (XmlNode Folder in trtFolders)
									{
										// The ID attribute and the VERSION, RELEASE, PATCH, UPDATE
										// and LANGS children must exist. A missing one makes
										// InnerText fail on null, and the exception is caught
										// below, failing the whole folder load.
										string folderId = Folder.Attributes["ID"].InnerText;
										string folderHistOriginId = "";
										string folderVersion = Folder.SelectSingleNode("./VERSION").InnerText;
										string folderRelease = Folder.SelectSingleNode("./RELEASE").InnerText;
										string folderPatch = Folder.SelectSingleNode("./PATCH").InnerText;
										string folderUpdate = Folder.SelectSingleNode("./UPDATE").InnerText;
										string folderLangs = Folder.SelectSingleNode("./LANGS").InnerText;

										// Set to 1 only for a HIST folder that has an ORIGINE
										// child; it selects the hfld16 icon instead of fld16.
										int intFolderHistOriginId = 0;

										// HIST takes precedence over MOTH1. The three branches
										// differ only in what the trace line records as mother and
										// origin.
										if (Folder.Attributes["HIST"] != null)
										{
											XmlNode xmlNodeHistOriginId = Folder.SelectSingleNode("./ORIGINE");
											if (xmlNodeHistOriginId != null)
											{
												folderHistOriginId = Folder.SelectSingleNode("./ORIGINE").InnerText;
												intFolderHistOriginId = 1;
											}
											_cfgConfig.MODULETRACE.info("[folder=\"" + folderId + "\",mother=\"\",origin=\"" + folderHistOriginId + "\",version=\"" + folderVersion + "\",release=\"" + folderRelease + "\",patch=\"" + folderPatch + "\",update=\"" + folderUpdate + "\",langs=\"" + folderLangs +"\"]");
										}
										else if (Folder.Attributes["MOTH1"] != null)
										{
											_cfgConfig.MODULETRACE.info("[folder=\"" + folderId + "\",mother=\"" + Folder.Attributes["MOTH1"].InnerText + "\",origin=\"\",version=\"" + folderVersion + "\",release=\"" + folderRelease + "\",patch=\"" + folderPatch + "\",update=\"" + folderUpdate + "\",langs=\"" + folderLangs + "\"]");
											intFolderHistOriginId = 0;
										}
										else
										{
											_cfgConfig.MODULETRACE.info("[folder=\"" + folderId + "\",mother=\"\",origin=\"\",version=\"" + folderVersion + "\",release=\"" + folderRelease + "\",patch=\"" + folderPatch + "\",update=\"" + folderUpdate + "\",langs=\"" + folderLangs + "\"]");
										}



										CModuleScopeElement folderElt = new CModuleScopeElement(folderId);

										if (intFolderHistOriginId == 0)
										{
											folderElt.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", _cfgConfig);
										}
										else
										{
											folderElt.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", _cfgConfig);
										}
										folderElt.Tag = padxSol;
										folderElt.DoubleClick += new EventHandler(this.elem_DoubleClickFolder);

										// Hashtable.Add throws on a repeated folder ID, which also
										// ends in the catch below.
										hashFolders.Add(folderId, folderElt);
									}
									// The second pass runs once every element exists, so a folder
									// can point at one listed later in the file. Example: A with
									// no attribute, B with MOTH1="A", and C with HIST and ORIGINE
									// "A" give one root A with children B then C.
									foreach (XmlNode Folder in trtFolders)
									{
										string folderUltimeOriginId = "";
										string folderIdEnCours = Folder.Attributes["ID"].InnerText;
										CModuleScopeElement folderScopeElementEnCours = (CModuleScopeElement)hashFolders[folderIdEnCours];

										if (Folder.Attributes["HIST"] != null)
										{
											XmlNode xmlNodeHistOriginId = Folder.SelectSingleNode("./ORIGINE");
											if (xmlNodeHistOriginId != null)
											{
												folderUltimeOriginId = Folder.SelectSingleNode("./ORIGINE").InnerText;
											}
										}
										else if (Folder.Attributes["MOTH1"] != null)
										{
											folderUltimeOriginId = Folder.Attributes["MOTH1"].InnerText;
										}

										// A HIST folder without ORIGINE, or a folder with neither
										// attribute, stays a root.
										if (folderUltimeOriginId != "")
										{
											// The origin or mother ID is expected to be one of the
											// listed ACTUAL folders.
											CModuleScopeElement folderScopeElement = (CModuleScopeElement)hashFolders[folderUltimeOriginId];

											ArrayList folderChildElements = new ArrayList();

											// Childs is an array, so it is copied into a list,
											// extended and written back. Children keep document
											// order, and the parent is shown expanded.
											if (folderScopeElement.Childs != null)
											{
												folderChildElements.AddRange(folderScopeElement.Childs);
											}
											folderChildElements.Add(folderScopeElementEnCours);

											folderScopeElement.Childs = (IModuleScopeElement[])folderChildElements.ToArray(typeof(CModuleScopeElement));
											folderScopeElement.Expanded = true;
										}
										else
										{
											foldersResult.Add(folderScopeElementEnCours);
										}
									}

									rootFolderElements = (CModuleScopeElement[])foldersResult.ToArray(typeof(CModuleScopeElement));
								}
								else
								{
									// No folders in the file: a single placeholder element with
									// the lblNoFolders text is created. It is still tagged and
									// double-clickable, so the folders pane can be opened from it.
									CModuleScopeElement folderElt = new CModuleScopeElement(_consoleTextHelper.getText("lblNoFolders"));

									folderElt.Tag = padxSol;
									folderElt.DoubleClick += new EventHandler(this.elem_DoubleClickFolder);

									rootFolderElements = new CModuleScopeElement[] {folderElt};
								}
							}
							catch (Exception )
							{
								// Any error while parsing is swallowed: the user sees only the
								// status text, and null is returned because the result is assigned
								// last inside the try.
								this.Console.FastDialog.closeAlert();

								this.Console.StatusText = _consoleTextHelper.getText("errLoadFolders");
							}
						}
						else
						{
							this.Console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("errLoadFolders");
						}

					}
					else
					{
						this.Console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("errLoadFolders");
					}
					// Closes the wait alert at the end of this branch whatever the outcome.
					this.Console.FastDialog.closeAlert();
				}
				
			}
			return rootFolderElements;
		}

		/// <summary>
		/// Menu and toolbar handlers: each reads the solution from the selected element's Tag and
		/// asks the controller for one pane. Each does nothing when no element is selected.
		/// </summary>
		private void menuSolution_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (this.getSelectedElement() != null)
			{
				IAdxSolution adxSolution = (IAdxSolution)this.getSelectedElement().Tag;
				this._solutionCtrl.loadSolutionResultPane(adxSolution);
			}
		}
		
		private void menuRuntimes_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (this.getSelectedElement() != null)
			{
				IAdxSolution adxSolution = (IAdxSolution)this.getSelectedElement().Tag;
				this._solutionCtrl.loadRuntimesResultPane(adxSolution);
			}
		}

		private void menuScripts_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (this.getSelectedElement() != null)
			{
				IAdxSolution adxSolution = (IAdxSolution)this.getSelectedElement().Tag;
				this._solutionCtrl.loadScriptsResultPane(adxSolution);
			}
		}

		private void menuLinks_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (this.getSelectedElement() != null)
			{
				IAdxSolution adxSolution = (IAdxSolution)this.getSelectedElement().Tag;
				this._solutionCtrl.loadLinkedResultPane(adxSolution);
			}
		}

		private void menuFolders_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (this.getSelectedElement() != null)
			{
				IAdxSolution adxSolution = (IAdxSolution)this.getSelectedElement().Tag;
				this._solutionCtrl.loadFoldersResultPane(adxSolution);
			}
		}

		/// <summary>
		/// Properties pane, reached only from the menu, since initMenu builds no toolbar button for
		/// it.
		/// </summary>
		private void menuProps_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (this.getSelectedElement() != null)
			{
				IAdxSolution adxSolution = (IAdxSolution)this.getSelectedElement().Tag;
				this._solutionCtrl.loadPropertiesResultPane(adxSolution);
			}
		}

		/// <summary>
		/// Editor pane, also reachable only from the menu.
		/// </summary>
		private void menuEditSol_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			if (this.getSelectedElement() != null)
			{
				IAdxSolution adxSolution = (IAdxSolution)this.getSelectedElement().Tag;
				this._solutionCtrl.loadSolEditorResultPane(adxSolution);
			}
		}
		/// <summary>
		/// Runs the new-solution wizard. On OK the factory makes a fresh solution of the chosen
		/// type and fills it from the wizard's object through a toXmlDef/fromXmlDef round trip. The
		/// copy is added, or replaces an entry of the same name, in both the module list and the
		/// element map. The list is then saved, and the new element is selected and opened.
		/// </summary>
		public void NewSolution(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			Forms.NewSolutionWizard wizard = new  Forms.NewSolutionWizard(_solutionCtrl, _cfgConfig);
			if (wizard.ShowDialog() == DialogResult.OK)
			{
				IAdxSolution newSolution = (IAdxSolution) wizard.SelectedObject;

				IAdxSolution newSol = CAdxSolutionFactory.getAdxSolutionFromType(newSolution.Type, true, _cfgConfig);
				newSol.fromXmlDef(newSolution.toXmlDef());

				// getStdElement also rewrites newSol.Server to the full host name before the
				// solution is stored and saved.
				CModuleScopeElement newSolElement = getStdElement(newSol);

				// Remove then Add, because adding an existing key to either collection would
				// throw.
				if (this.ModuleSolution.getSolutionList().Contains(newSol.Name))
				{
					this.ModuleSolution.getSolutionList().Remove(newSol.Name);
					this.ModuleSolution.getSolutionList().Add(newSol.Name, newSol);
					_lstSolutionsElements.Remove(newSol.Name);
					_lstSolutionsElements.Add(newSol.Name, newSolElement);
				}
				else
				{
					this.ModuleSolution.getSolutionList().Add(newSol.Name, newSol);
					_lstSolutionsElements.Add(newSol.Name, newSolElement);
				}

				this.ModuleSolution.saveSolutions();

				this.SelectedElement = (IModuleScopeElement)newSolElement;

				// Top-level elements are reassigned from the map, which places the new solution in
				// name order.
				ArrayList lstEltToLoad = new ArrayList(_lstSolutionsElements.Values);
				
				this.Elements = (IModuleScopeElement[])lstEltToLoad.ToArray(typeof(CModuleScopeElement));
				// Opening it through elem_DoubleClicked selects it again and rebuilds the menu
				// before the solution pane loads.
				this.elem_DoubleClicked(newSolElement);
			}
		}

		/// <summary>
		/// Runs the installation form in SOLUTION mode, with the controller supplying items through
		/// its delegate. On OK the chosen solution is stored, saved, given a top-level element and
		/// opened.
		/// </summary>
		public void ImportSolution(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			AdxFrmInstallation adxFrmInst = new AdxFrmInstallation(AdxFrmInstallation.InstallationType.SOLUTION, new AdxFrmInstallation.GetItemSolutionDelegate(this._solutionCtrl.GetItemSolutionDelegate),
										null,
								 _cfgConfig);

			if (adxFrmInst.ShowDialog() == DialogResult.OK)
			{
				IAdxSolution solutionToImport = (IAdxSolution)adxFrmInst.SelectedObject;

				// Module parameter that lets an import overwrite a solution of the same name. The
				// value is upper-cased, so "on", "true" or "yes" in any case count as enabled.
				string forceImportWhenSolIdExists = _cfgConfig.getValue(_cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_SOLUTION_FORCEIMPORT_ENABLED_KEY));
				if (forceImportWhenSolIdExists != null) forceImportWhenSolIdExists = forceImportWhenSolIdExists.ToUpper();

				// Short-circuit order: there is no prompt when the name is new or the parameter is
				// enabled. Only otherwise is the user asked, and No cancels the import. Example:
				// an existing name with the parameter "yes" imports without asking.
				if (!((ModuleSolution)this.Module).getSolutionList().Contains(solutionToImport.Name) ||
					forceImportWhenSolIdExists == "ON" || forceImportWhenSolIdExists == "TRUE" || forceImportWhenSolIdExists == "YES" ||
					MessageBox.Show(_consoleTextHelper.getText("errIdentifiantExist"), _consoleTextHelper.getText("titImportSol"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
				{

				((ModuleSolution)this.Module).getSolutionList().Remove(solutionToImport.Name);
				((ModuleSolution)this.Module).getSolutionList().Add(solutionToImport.Name, solutionToImport);

				((ModuleSolution)this.Module).saveSolutions();

				// Removing a missing key does nothing, so this line also covers new names before
				// the Add below.
				_lstSolutionsElements.Remove(solutionToImport.Name);


				// Same text rule as getStdElement, but built inline, so the imported solution's
				// Server is not rewritten to the full host name here.
				string solutionScopeElement2Text = String.Format("[ID : {0}]", solutionToImport.Name);

				if (solutionToImport.Label != null && solutionToImport.Label != "")
				{
					solutionScopeElement2Text = solutionToImport.Label + " " + solutionScopeElement2Text;
				}

				CModuleScopeElement solutionScopeElement2        = new CModuleScopeElement(solutionScopeElement2Text, ModuleCtrl.getProductIconSmall(solutionToImport.Type, _cfgConfig));
				solutionScopeElement2.Select += new CancelEventHandler(this.elem_Select);
				solutionScopeElement2.DoubleClick += new EventHandler(this.elem_DoubleClick);
				solutionScopeElement2.Tag = solutionToImport;

				_lstSolutionsElements.Add(solutionToImport.Name, solutionScopeElement2);

				CModuleScopeElement[] modulesScopeElements = new CModuleScopeElement[_lstSolutionsElements.Values.Count];
				_lstSolutionsElements.Values.CopyTo(modulesScopeElements, 0);
				this.Elements = (IModuleScopeElement[])modulesScopeElements;
				this.elem_DoubleClicked(solutionScopeElement2);
				}
				
			}
			
		}

		/// <summary>
		/// Hands the selected solution to the controller for deletion; the element map and Elements
		/// are not changed here.
		/// </summary>
		public void DelSolution(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			IModuleScopeElement curElem = this.getSelectedElement();

			if (curElem != null)
			{
				IAdxSolution delSolution = (IAdxSolution)curElem.Tag;
				this._solutionCtrl.DelSolution(delSolution);
			}	
		}

		/// <summary>
		/// Reloads the solution list in the module and rebuilds the top-level elements. If a
		/// selection survives, it reloads whichever pane's toolbar button is pushed. Buttons are
		/// recognised by comparing their Text with the same text keys initMenu used.
		/// </summary>
		public void RefreshSolution(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			((ModuleSolution)(this.Module)).loadSolutions();
			this.createElements();

			if (this.SelectedElement != null)
			{
				IAdxSolution solutionSelected = (IAdxSolution) this.getSelectedElement().Tag;

				// Module toolbar as last built by initMenu; only a pushed button whose Text
				// matches one of the five keys triggers a reload.
				IToolBarButton[] toolBars = this.ModuleSolution.ModuleToolBar;
				foreach (IToolBarButton toolBarBtn in toolBars)
				{
					if (toolBarBtn.Pushed)
					{
						if (toolBarBtn.Text == _consoleTextHelper.getText("btnDataAppli"))
						{
							this._solutionCtrl.loadSolutionResultPane(solutionSelected);
						}
						else if (toolBarBtn.Text == _consoleTextHelper.getText("tbcRuntimes"))
						{
							this._solutionCtrl.loadRuntimesResultPane(solutionSelected);
						}
						else if (toolBarBtn.Text == _consoleTextHelper.getText("btnLinkServer"))
						{
							this._solutionCtrl.loadLinkedResultPane(solutionSelected);
						}
						else if (toolBarBtn.Text == _consoleTextHelper.getText("tbcScripts"))
						{
							this._solutionCtrl.loadScriptsResultPane(solutionSelected);
						}
						else if (toolBarBtn.Text == _consoleTextHelper.getText("btnFolders"))
						{
							this._solutionCtrl.loadFoldersResultPane(solutionSelected);
						}
					}
				}
			}
		}

		/// <summary>
		/// Opens a topic of the help resource; if the resource cannot be obtained, nothing happens.
		/// </summary>
		public void HelpSolution(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			BeldeLix.Console.Resources.Help.HelpObject ho = (BeldeLix.Console.Resources.Help.HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);

			if (ho != null)
			{
				ho.ShowHelpTopic(new Button(), "CONSOLE/SOLMINI.htm");
			}
		}
	}
}
