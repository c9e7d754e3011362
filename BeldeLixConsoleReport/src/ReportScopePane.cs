/*
 * Lists report servers in a console scope pane, lets the user add, remove, refresh and open them,
 * and builds a tree of solutions and folders under an opened server. Each server is described by
 * an XmlDocument in the module's report server list. createElements turns those documents into
 * scope elements held in _lstReportElements, and NewReportServer and DelReportServer change both
 * the module list, which they save, and that field. Opening a server, by double-click or a pane
 * button, first releases the lock on the server recorded in oldSelectedElement, then locks the new
 * one over a SadFsq connection and asks ReportCtrl to fill a result pane. initMenu rebuilds the
 * menus and toolbars whenever the module or the selection changes, scopePaneUnload releases the
 * held lock, and loadReportServer hangs solution and folder elements under a server's root
 * element.
 */
using System;
using System.Collections;
using System.Drawing;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Traces;
using System.Xml;
using System.Windows.Forms;

namespace BeldeLix.Console.Report
{
	/// <summary>
	/// Builds on CModuleScopePane, from which it uses Elements, SelectedElement,
	/// getSelectedElement, ScopeSmallToolBar, _console and _module.
	/// </summary>
	public class ReportScopePane : CModuleScopePane
	{
		
		/// <summary>
		/// Passed to every resource, text, help and server lookup below.
		/// </summary>
		private Config _cfgConfig;
		/// <summary>
		/// Every label, tooltip and message is looked up here by key. RefreshReportServer also
		/// compares button texts against these lookups to tell which pane is showing.
		/// </summary>
		private IText _consoleTextHelper;
		private ITrace _consoleTraceHelper;
        /// <summary>
        /// Set only through the ReportCtrl property. NewReportServer, every lock handler and
        /// loadReportServer dereference it, so it must be assigned before any of them runs.
        /// </summary>
        private ReportCtrl _reportCtrl;
		/// <summary>
		/// The last server whose lock was taken and not yet released; null when none is held.
		/// </summary>
		private IModuleScopeElement oldSelectedElement;
		
		/// <summary>
		/// Server scope elements keyed by server name. They are kept in step with the module's
		/// server list by createElements, NewReportServer and DelReportServer.
		/// </summary>
		private SortedList _lstReportElements = new SortedList();
		
		
		/// <summary>
		/// The Config gives the text and trace helpers for this module; the logging line assumes
		/// pConfig is not null.
		/// </summary>
		public ReportScopePane(Config pConfig)
        {
			// This is the only member that checks log for null; every other member reads
			// IsInfoEnabled directly.
			if (log != null && log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			if (log != null && log.IsDebugEnabled) log.Debug("[pConfig=\"" + pConfig.CONFIGNAME + "\"]");
			
			_cfgConfig = pConfig;
			// The text helper is resolved once here and reused for the life of the pane.
			_consoleTextHelper = RessourceHelper.getText(_cfgConfig);
			_consoleTraceHelper = pConfig.MODULETRACE;
		}
		
		
		public override IModule Module {
			get {
				// The reflection call that gets the method name is inside the condition, so it
				// runs only when Info logging is on.
				if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
				return base.Module;
			}
			// Setting the module also rebuilds the menus, which need ModuleReportServer to be set.
			set {
				if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
				
				// The base module is stored before initMenu runs, because initMenu reads
				// this._module.ModuleText and casts Module to ModuleReportServer.
				base.Module = value;
				
				// Assigning a module of another type makes initMenu throw in the
				// ModuleReportServer cast.
				initMenu();
			}
		}
		
		
		/// <summary>
		/// Typed view of Module. The cast throws if the module is of any other type.
		/// </summary>
		public ModuleReportServer ModuleReportServer {
			get {
				if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
				// Returns null when no module is set, because the cast of null succeeds.
				return (ModuleReportServer)this.Module;
			}
			set {
				if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
				
				// Goes through the Module setter, so assigning here also rebuilds the menus.
				this.Module = value;
			}
		}
		
		
		/// <summary>
		/// Holds the controller that checks servers, sends lock and admin requests and fills the
		/// result panes.
		/// </summary>
		public virtual ReportCtrl ReportCtrl {
			get {
				if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
				return _reportCtrl;
			}
			set {
				if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
				
				_reportCtrl = value;
			}
		}
		
		
		/// <summary>
		/// Creates every button and menu entry anew on each call and keeps none of them in a field.
		/// Its only effect is to replace ModuleReportServer.ModuleToolBar,
		/// ModuleReportServer.ModuleMenu and ScopeSmallToolBar. The layout depends only on whether
		/// an element is selected.
		/// </summary>
		public void initMenu()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			// The small and big add and remove buttons share their handlers with the menu entries
			// and differ only by icon size.
			CToolBarButton newReportSmallButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"report16new.ico", _cfgConfig), new EventHandler(NewReportServer));
			
			newReportSmallButton.ToolTipText = _consoleTextHelper.getText("tipAddReport");
			newReportSmallButton.Text = _consoleTextHelper.getText("btnAddReport");
			
			CToolBarButton suppReportSmallButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"report16del.ico", _cfgConfig), new EventHandler(DelReportServer));
			
			suppReportSmallButton.ToolTipText = _consoleTextHelper.getText("tipDelReport");
            suppReportSmallButton.Text = _consoleTextHelper.getText("btnDelReport");
			
			CToolBarButton newReportBigButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"report32new.ico", _cfgConfig), new EventHandler(NewReportServer));
			
			newReportBigButton.ToolTipText = _consoleTextHelper.getText("tipAddReport");
			newReportBigButton.Text = _consoleTextHelper.getText("btnAddReport");
			
			CToolBarButton suppReportBigButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"report32del.ico", _cfgConfig), new EventHandler(DelReportServer));
			
			suppReportBigButton.ToolTipText = _consoleTextHelper.getText("tipDelReport");
            suppReportBigButton.Text = _consoleTextHelper.getText("btnDelReport");
            
            // This single separator instance goes into both the module toolbar and the scope
            // toolbar arrays.
            CToolBarButton tbSep1 = new CToolBarButton();
            tbSep1.Separator = true;
			
			CToolBarButton refreshReportSmallButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"refresh16.ico", _cfgConfig), new EventHandler(RefreshReportServer));
			
			refreshReportSmallButton.ToolTipText = _consoleTextHelper.getText("tipRefreshReport");
            
            CToolBarButton tbSep2 = new CToolBarButton();
            tbSep2.Separator = true;
            
            CToolBarButton helpReportSmallButton = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"help16.ico", _cfgConfig), new EventHandler(HelpReportServer));
            
            helpReportSmallButton.ToolTipText = _consoleTextHelper.getText("tipHelpReport");
            
        	CMenuEntry menuNewReport = new CMenuEntry(_consoleTextHelper.getText("mnuNewReport"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report16new.ico", _cfgConfig), new EventHandler(NewReportServer));
			CMenuEntry menuDelReport = new CMenuEntry(_consoleTextHelper.getText("mnuSupprReport"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report16del.ico", _cfgConfig), new EventHandler(DelReportServer));
			CMenuEntry mnuSep3 = new CMenuEntry();
			mnuSep3.Separator = true;
			CMenuEntry menuRefreshReport = new CMenuEntry(_consoleTextHelper.getText("mnuRefreshReport"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(RefreshReportServer));
			
			// The four children given here are replaced by the Childs assignment in either branch
			// below.
			CMenuEntry emplReports = new CMenuEntry(this._module.ModuleText,
			                                             menuNewReport, menuDelReport,
			                                             mnuSep3, menuRefreshReport);
			
			// With a selection, the refresh and help buttons move from the large toolbar to the
			// small one, making room for the three pane buttons.
			CToolBarButton[] scopeSmallToolBar;
			
			if (this.getSelectedElement() != null) {
				IModuleScopeElement newElem = this.getSelectedElement();
				
				// The Text values set on the three pane buttons ("btnConfig", "btnAdmin",
				// "btnPublications") are what RefreshReportServer matches to find the pushed pane.
				CMenuEntry menuAffReportServer = new CMenuEntry(_consoleTextHelper.getText("mnuAffReportServer"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report32.ico", _cfgConfig), new EventHandler(menuReportServer_Clicked));
				// The configuration button and menu entry both use the 32-pixel icon, while the
				// services and publications entries use 16-pixel icons.
				CToolBarButton toolReportServer = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report32.ico", _cfgConfig), new EventHandler(menuReportServer_Clicked));
				toolReportServer.ToolTipText = _consoleTextHelper.getText("tbcConfig");
				toolReportServer.Text = _consoleTextHelper.getText("btnConfig");
				
				CMenuEntry menuAffReportServerServices = new CMenuEntry(_consoleTextHelper.getText("mnuAffReportServerServices"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services16.ico", _cfgConfig), new EventHandler(menuServices_Clicked));
				CToolBarButton toolReportServerServices = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services32.ico", _cfgConfig), new EventHandler(menuServices_Clicked));
				toolReportServerServices.ToolTipText = _consoleTextHelper.getText("tbcAdminSvc");
				toolReportServerServices.Text = _consoleTextHelper.getText("btnAdmin");
				
				CMenuEntry menuAffReportServerFolders = new CMenuEntry(_consoleTextHelper.getText("mnuAffReportServerFolders"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig), new EventHandler(menuFolders_Clicked));
				CToolBarButton toolReportServerFolders = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub32.ico", _cfgConfig), new EventHandler(menuFolders_Clicked));
				toolReportServerFolders.ToolTipText = _consoleTextHelper.getText("tbcPublications");
				toolReportServerFolders.Text = _consoleTextHelper.getText("btnPublications");
				
				
				
				CMenuEntry mnuSep31 = new CMenuEntry();
				mnuSep31.Separator = true;
                CToolBarButton tbSep16 = new CToolBarButton();
                tbSep16.Separator = true;
				
				// With a selection, the menu gains the three pane entries between the remove entry
				// and the refresh entry, set off by their own separator.
				emplReports.Childs = new CMenuEntry[] { menuNewReport, menuDelReport,
			                                             mnuSep3, menuAffReportServer, menuAffReportServerServices,
			                                             menuAffReportServerFolders,
			                                             mnuSep31, menuRefreshReport };
				
				ModuleReportServer.ModuleToolBar = new CToolBarButton[] { newReportBigButton, suppReportBigButton,
			                                                         tbSep1, toolReportServer,
			                                                         toolReportServerServices,
			                                                         toolReportServerFolders };
				
				// The scope toolbar has the same content in both branches; only the module toolbar
				// and the menu differ.
				scopeSmallToolBar = new CToolBarButton[] { newReportSmallButton, suppReportSmallButton,
			                                                         tbSep1, refreshReportSmallButton,
			                                                         tbSep2, helpReportSmallButton };
			} else {
				emplReports.Childs = new CMenuEntry[] { menuNewReport, menuDelReport,
			                                                mnuSep3, menuRefreshReport };
				
				// Without a selection, the large toolbar carries the small refresh and help
				// buttons, so no pane buttons can be pressed.
				ModuleReportServer.ModuleToolBar = new CToolBarButton[] { newReportBigButton, suppReportBigButton,
			                                                         tbSep1, refreshReportSmallButton,
			                                                         tbSep2, helpReportSmallButton };
				
				scopeSmallToolBar = new CToolBarButton[] { newReportSmallButton, suppReportSmallButton,
			                                                         tbSep1, refreshReportSmallButton,
			                                                         tbSep2, helpReportSmallButton };
			}
			
			// The scope toolbar is set before the module menu. Both are fresh arrays, so earlier
			// button objects are no longer referenced from here.
			this.ScopeSmallToolBar = scopeSmallToolBar;
			ModuleReportServer.ModuleMenu = new CMenuEntry[] { emplReports };
		}
		
		
		/// <summary>
		/// Rebuilds the server elements from the module's list in memory and does not reload it;
		/// RefreshReportServer calls loadReports first. Each list value must be an XmlDocument
		/// whose root has name and type attributes and label, configpath, comment and servername
		/// children. A missing attribute or child makes its InnerText read throw a
		/// NullReferenceException.
		/// </summary>
		public void createElements()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			// Entries are enumerated in key order, so both the element array and the new keyed
			// list follow server names.
			SortedList lst = ModuleReportServer.getReportServerList();
			ArrayList rlst = new ArrayList();
			
			SortedList reportElements = new SortedList();
			
			foreach (DictionaryEntry xmlRep in lst) {
				
				XmlDocument xmlDocument = (XmlDocument)xmlRep.Value;
				
				XmlNode reportServerNode = xmlDocument.DocumentElement;
				
				string name = reportServerNode.Attributes["name"].InnerText;
				string type = reportServerNode.Attributes["type"].InnerText;
				string adxComponentLabel = reportServerNode.SelectSingleNode("./label").InnerText;
				string configpath = reportServerNode.SelectSingleNode("./configpath").InnerText;
				string comment = reportServerNode.SelectSingleNode("./comment").InnerText;
				// The full host name is used only in the fallback display text below.
				string adxComponentServerName = Serveur.getFullHostName(reportServerNode.SelectSingleNode("./servername").InnerText, _cfgConfig);
				
				Icon ico = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report16.ico", _cfgConfig);
				
				// For example, a server named R1 with label "Main" shows "Main [ID : R1]". Without
				// a label it shows the name, the "motOn" text and the full host name, then "[ID :
				// R1]".
				string text = string.Format("[ID : {0}]", name);
				
				// An empty label element gives "" and takes the fallback branch.
				if (adxComponentLabel != null && adxComponentLabel != "") {
					text = adxComponentLabel + " " + text;
				} else {
					text = name + " " + _consoleTextHelper.getText("motOn") + " " + adxComponentServerName + " " + text;
				}
				
				
				CModuleScopeElement elemNew = new CModuleScopeElement(text, ico);
				// Element events are wired per element: a single click selects, and a double-click
				// opens and locks.
				elemNew.Select += new System.ComponentModel.CancelEventHandler(this.elem_Select);
				elemNew.DoubleClick += new System.EventHandler(this.elem_DoubleClick);
				
				// Tag receives a copy parsed from OuterXml, so later changes to the Tag document,
				// such as the getadxsols cache added by loadReportServer, do not reach the
				// module's list or its saved file.
				XmlDocument newXmlDocument = new XmlDocument();
				newXmlDocument.LoadXml(xmlDocument.OuterXml);
				
				elemNew.Tag = newXmlDocument;
				
				// Keyed by server name; this throws if two documents in the list share a name.
				reportElements.Add(name, elemNew);
				rlst.Add(elemNew);
			}
			
			// The old list is replaced wholesale, so elements removed from the module's list
			// disappear from the pane.
			_lstReportElements.Clear();
			// The old list is emptied before the reference moves, so anything still holding that
			// old object sees it empty.
			_lstReportElements = reportElements;
			
			// The display order follows the module's SortedList, which is ordered by key.
			Elements = (CModuleScopeElement[])rlst.ToArray(typeof(CModuleScopeElement));
		}
		
		
		/// <summary>
		/// Adds a server chosen in the installation dialog, or replaces one with the same name. The
		/// entry is saved to the module list, its element is rebuilt, and the new server is then
		/// opened.
		/// </summary>
		public void NewReportServer(object sender, EventArgs e)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			// The dialog is limited to components of the "REPORT" family, and ReportCtrl supplies
			// the delegate that lists its items.
			AdxFrmInstallation.InstallationType type = AdxFrmInstallation.InstallationType.ITEM;
			AdxFrmInstallation.GetItemComponentDelegate deleg = new AdxFrmInstallation.GetItemComponentDelegate(_reportCtrl.GetItemComponentDelegate);
			AdxFrmInstallation frm = new AdxFrmInstallation(type, null, deleg, new string[]{"REPORT"},
			                                                 null, false, true, _cfgConfig);
			
			// Cancelling the dialog leaves everything unchanged.
			if (frm.ShowDialog() == DialogResult.OK) {
				IAdxComponent adc = (IAdxComponent)frm.SelectedObject;
				// When the name is already listed, the user is asked to confirm. Any answer other
				// than Yes returns before anything is changed. The other condition is checked
				// first, so the question appears only for duplicates.
				if (ModuleReportServer.getReportServerList().Contains(adc.Name) && MessageBox.Show(_consoleTextHelper.getText("errReportIdentifiantExist"),  _consoleTextHelper.getText("titImportReport"),  MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes) {
					return;
				}
				
				
				string name = adc.Name;
				string type2 = adc.Family;
				string label = "";
				// The configuration path comes from the component's "component.report.path" entry.
				string configPath = adc.dictionnaryGet("component.report.path");
				string comment = "";
				
				// The host name is expanded the same way createElements does it, so both paths
				// produce the same display text.
				string serverName = Serveur.getFullHostName(adc.ServerName, _cfgConfig);
				
				// The document is built by string concatenation, so a value containing XML special
				// characters would make LoadXml below throw. Label and comment always start empty.
				string xml = "<reportserver name=\""+ name + "\" type=\"" + type2 + "\">" + 
					"<label>"+ label + "</label>" + 
					"<comment>" + comment + "</comment>" + 
					"<configpath>" + configPath + "</configpath>" + 
					"<servername>" + serverName + "</servername>" + 
					"</reportserver>";
				
				XmlDocument reportServerDoc = new XmlDocument();
				reportServerDoc.LoadXml(xml);
				
				// Remove before Add, because SortedList.Add throws on a key that is already
				// present. This is what makes the replace case work.
				ModuleReportServer.getReportServerList().Remove(adc.Name);
				ModuleReportServer.getReportServerList().Add(adc.Name, reportServerDoc);
				
				// The list is saved before the pane is updated, so the new server is kept even if
				// opening it fails.
				ModuleReportServer.saveReports();
				
				// SortedList.Remove on a missing key does nothing, so this line covers both the
				// new and the replace case.
				_lstReportElements.Remove(adc.Name);
				
				string text = string.Format("[ID : {0}]", adc.Name);
				
				// label is always empty here, so the text always takes the fallback form, for
				// example "R1 <motOn text> host.domain [ID : R1]".
				if (label != null && label != "") {
					text = label + " " + text;
				} else {
					text = name + " " + _consoleTextHelper.getText("motOn") + " " + serverName + " " + text;
				}
				
				CModuleScopeElement elemNew = new CModuleScopeElement(text, (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report16.ico", _cfgConfig));
				elemNew.Select += new System.ComponentModel.CancelEventHandler(this.elem_Select);
				elemNew.DoubleClick += new System.EventHandler(this.elem_DoubleClick);
				
				// As in createElements, the element's Tag is a separate copy of the saved
				// document.
				XmlDocument newXmlDocument = new XmlDocument();
				newXmlDocument.LoadXml(reportServerDoc.OuterXml);
				
				elemNew.Tag = newXmlDocument;
				
				_lstReportElements.Add(adc.Name, elemNew);
				
				// The array is copied from the keyed list, so it holds every server in name order,
				// not just the new one.
				CModuleScopeElement[] nodeScope = new CModuleScopeElement[_lstReportElements.Values.Count];
				_lstReportElements.Values.CopyTo(nodeScope, 0);
				
				// The new server is opened, and therefore locked, before the element list is
				// refreshed.
				elem_DoubleClicked(elemNew);
				
				Elements = nodeScope;
				
			}
		}
		
		
		/// <summary>
		/// Removes the selected server from the module list, saves the list, then removes its
		/// element from the pane.
		/// </summary>
		public void DelReportServer(object sender, EventArgs e)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			IModuleScopeElement selektElem = this.getSelectedElement();
			// Short-circuit order means setModulePanel is called only when something is selected.
			// If the console refuses to clear the module panel, nothing is deleted.
			if (selektElem != null && _console.setModulePanel(null)) {
				XmlDocument xmlReportServer = (XmlDocument)selektElem.Tag;
				
				// The server key is read back from the element's Tag document rather than from its
				// display text.
				string name = xmlReportServer.DocumentElement.Attributes["name"].InnerText;
				
				// The removal is saved right away, before the pane is updated.
				ModuleReportServer.getReportServerList().Remove(name);
				ModuleReportServer.saveReports();
				
				_lstReportElements.Remove(name);
				
				CModuleScopeElement[] nodeScope = new CModuleScopeElement[_lstReportElements.Values.Count];
				_lstReportElements.Values.CopyTo(nodeScope, 0);
				
				// The selection is cleared before the elements are reassigned, so it never points
				// at a removed element.
				SelectedElement = null;
				
				Elements = nodeScope;
				
			}
		}
		
		
		/// <summary>
		/// Reloads the module's list from storage, rebuilds every server element, and then reloads
		/// whichever result pane's button is pushed for the current selection.
		/// </summary>
		public void RefreshReportServer(object sender, EventArgs e)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			((ModuleReportServer)Module).loadReports();
			createElements();
			// When nothing is selected, only the element list is refreshed.
			if (SelectedElement != null) {
				// createElements has just made new elements, so the selected element's Tag read
				// here may be a document from before the reload.
				XmlDocument xmlReportServer = (XmlDocument)getSelectedElement().Tag;
				IToolBarButton[] bouts = ModuleReportServer.ModuleToolBar;
				// The pushed pane is found by comparing each button's Text with the localized
				// labels, so the label texts must stay distinct. If several buttons were pushed,
				// each matching pane would load in toolbar order.
				foreach (IToolBarButton bou in bouts) {
					if (bou.Pushed) {
						if (bou.Text == _consoleTextHelper.getText("btnConfig")) {
							_reportCtrl.loadReportServerResultPane(xmlReportServer);
						} else if (bou.Text == _consoleTextHelper.getText("btnAdmin")) {
							_reportCtrl.loadServicesResultPane(xmlReportServer);
						} else if (bou.Text == _consoleTextHelper.getText("btnPublications")) {
							_reportCtrl.loadFoldersResultPane(xmlReportServer);
						}
					}
				}
			}
        }
		
		
		public void HelpReportServer(object sender, EventArgs e)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			// A null result means no help object is available, and nothing is shown.
			BeldeLix.Console.Resources.Help.HelpObject help =
				(BeldeLix.Console.Resources.Help.HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm",  _cfgConfig);
			
			// The topic is shown with a new, unparented Button as the control argument.
			if (help != null)
				help.ShowHelpTopic(new Button(), "CONSOLE/SRVEDIT.htm");
        }
		
		
		/// <summary>
		/// Opens the configuration pane for the selected server. Examples: holder A and selection B
		/// unlocks A, then locks B. Holder A and selection A skips both steps but still connects
		/// and loads the pane. No holder just locks the selection. menuServices_Clicked and
		/// menuFolders_Clicked repeat this protocol and differ only in the pane they load.
		/// </summary>
		private void menuReportServer_Clicked(object sender, EventArgs e)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			// Records whether a lock request is coming, so the progress alert shows only then.
			bool verrouiller = false;
			
			// With no selection the handler does nothing.
			if (this.getSelectedElement() != null) {
				IModuleScopeElement selectedElem = this.getSelectedElement();
				XmlDocument xmlReportServer = (XmlDocument)selectedElem.Tag;
				string newElemName = xmlReportServer.DocumentElement.Attributes["name"].InnerText;
				
				// An empty oldElemName is the sign that no lock is held, and it turns the unlock
				// step off.
				XmlDocument xmlReportServerOld = null;
				string oldElemName = "";
				
				if (oldSelectedElement != null) {
					xmlReportServerOld = (XmlDocument)oldSelectedElement.Tag;
					oldElemName = xmlReportServerOld.DocumentElement.Attributes["name"].InnerText;
				} else
					verrouiller = true;
				
				// The old server is unlocked only when it differs from the new one. If the unlock
				// fails, oldSelectedElement keeps pointing at it, and the next change of selection
				// tries again.
				if (oldElemName != "" && oldElemName != newElemName) {
					
					verrouiller = true;
					
					// The old server is looked up from the servername of its own Tag document, not
					// from the new one's.
					Serveur srv = ServeurProvider.getServeur(xmlReportServerOld.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					
					// When chargeServeur refuses the old server, no unlock is tried and
					// oldSelectedElement stays set, so the return below follows.
					if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
						_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchUnLock"));
						
						SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
						string rep = srvSadFsq.connect();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						} else {
							// The connection is closed only on this success path; after a failed
							// connect nothing is closed.
							rep = _reportCtrl.AdxAdminUnLock(xmlReportServerOld, srvSadFsq);
							srvSadFsq.close();
							if (rep != SadFsq.CST_RESPONSE_OK) {
								_console.FastDialog.closeAlert();
								this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							} else {
								oldSelectedElement = null;
							}
						}
					}
					
					// An old server whose lock was not released stays recorded, and no other is locked.
					if (oldSelectedElement != null)
						return;
				}
				
				// A server whose name attribute is empty is never locked or loaded.
				if (newElemName != null && newElemName != "") {
					Serveur srv = ServeurProvider.getServeur(xmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					
					// When chargeServeur refuses the new server, the handler ends silently.
					if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
						
						// The progress alert is shown only when a lock is actually about to be
						// requested: no previous selection, or the previous one was a different
						// server.
						if (verrouiller) {
							_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchLock"));
						}
						
						SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
						string rep = srvSadFsq.connect();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							// On a failed connection the method returns without updating
							// oldSelectedElement or loading the pane.
							return;
						}
						
						// When the same server is selected again its lock is already held, so a
						// success reply is used instead of sending a second lock request.
						if (newElemName != oldElemName)
							rep = _reportCtrl.AdxAdminLock(xmlReportServer, srvSadFsq);
						else
							rep = SadFsq.CST_RESPONSE_OK;
						
						// The connection is closed whether or not the lock succeeded.
						srvSadFsq.close();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							return;
						}
						
						// oldSelectedElement records which server currently holds the lock.
						// scopePaneUnload and the next selection change rely on it to know what to
						// unlock.
						oldSelectedElement = selectedElem;
						
						// The Tag is read from the current selection again; it is the same element
						// as selectedElem.
						XmlDocument xmlReportServer2 = (XmlDocument)getSelectedElement().Tag;
						_reportCtrl.loadReportServerResultPane(xmlReportServer2);
					}
				}
			}
        }
		
		
		/// <summary>
		/// Opens the services pane for the selected server through the same unlock-then-lock steps
		/// as menuReportServer_Clicked.
		/// </summary>
		private void menuServices_Clicked(object sender, EventArgs e)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			bool verrouiller = false;
			
			if (this.getSelectedElement() != null) {
				IModuleScopeElement selectedElem = this.getSelectedElement();
				XmlDocument xmlReportServer = (XmlDocument)selectedElem.Tag;
				string newElemName = xmlReportServer.DocumentElement.Attributes["name"].InnerText;
				
				XmlDocument xmlReportServerOld = null;
				string oldElemName = "";
				
				if (oldSelectedElement != null) {
					xmlReportServerOld = (XmlDocument)oldSelectedElement.Tag;
					oldElemName = xmlReportServerOld.DocumentElement.Attributes["name"].InnerText;
				} else
					verrouiller = true;
				
				// Unlocks only when a different server holds the lock; reopening the same server
				// goes straight to the lock step.
				if (oldElemName != "" && oldElemName != newElemName) {
					
					verrouiller = true;
					
					Serveur srv = ServeurProvider.getServeur(xmlReportServerOld.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					
					if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
						_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchUnLock"));
						
						SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
						string rep = srvSadFsq.connect();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						} else {
							rep = _reportCtrl.AdxAdminUnLock(xmlReportServerOld, srvSadFsq);
							srvSadFsq.close();
							if (rep != SadFsq.CST_RESPONSE_OK) {
								_console.FastDialog.closeAlert();
								this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							} else {
								oldSelectedElement = null;
							}
						}
					}
					
					// An old server whose lock was not released stays recorded, and no other is locked.
					if (oldSelectedElement != null)
						return;
				}
				
				if (newElemName != null && newElemName != "") {
					Serveur srv = ServeurProvider.getServeur(xmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					
					if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
						
						if (verrouiller) {
							_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchLock"));
						}
						
						SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
						string rep = srvSadFsq.connect();
						// On a failed connection the lock record is left unchanged and no pane is
						// loaded.
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							return;
						}
						
						// The same server is not locked a second time, and its existing lock is
						// treated as a success.
						if (newElemName != oldElemName)
							rep = _reportCtrl.AdxAdminLock(xmlReportServer, srvSadFsq);
						else
							rep = SadFsq.CST_RESPONSE_OK;
						srvSadFsq.close();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							return;
						}
						
						// The selected element is recorded as the lock holder only after a
						// successful lock or a reuse.
						oldSelectedElement = selectedElem;
						
						XmlDocument xmlReportServer2 = (XmlDocument)getSelectedElement().Tag;
						// The services pane is filled from the selected element's document.
						_reportCtrl.loadServicesResultPane(xmlReportServer2);
					}
				}
			}
        }
		
		
		/// <summary>
		/// Opens the publications pane for the selected server with the same protocol as the other
		/// two pane handlers.
		/// </summary>
		private void menuFolders_Clicked(object sender, EventArgs e)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			bool verrouiller = false;
			
			if (this.getSelectedElement() != null) {
				IModuleScopeElement selectedElem = this.getSelectedElement();
				XmlDocument xmlReportServer = (XmlDocument)selectedElem.Tag;
				string newElemName = xmlReportServer.DocumentElement.Attributes["name"].InnerText;
				
				XmlDocument xmlReportServerOld = null;
				string oldElemName = "";
				
				if (oldSelectedElement != null) {
					xmlReportServerOld = (XmlDocument)oldSelectedElement.Tag;
					oldElemName = xmlReportServerOld.DocumentElement.Attributes["name"].InnerText;
				} else
					verrouiller = true;
				
				// Unlocks only when a different server holds the lock.
				if (oldElemName != "" && oldElemName != newElemName) {
					
					verrouiller = true;
					
					Serveur srv = ServeurProvider.getServeur(xmlReportServerOld.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					
					if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
						_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchUnLock"));
						
						SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
						string rep = srvSadFsq.connect();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						} else {
							rep = _reportCtrl.AdxAdminUnLock(xmlReportServerOld, srvSadFsq);
							srvSadFsq.close();
							if (rep != SadFsq.CST_RESPONSE_OK) {
								_console.FastDialog.closeAlert();
								this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							} else {
								oldSelectedElement = null;
							}
						}
					}
					
					// An old server whose lock was not released stays recorded, and no other is locked.
					if (oldSelectedElement != null)
						return;
				}
				
				if (newElemName != null && newElemName != "") {
					// The new server is looked up from the servername of the selected element's
					// Tag.
					Serveur srv = ServeurProvider.getServeur(xmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					
					if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
						
						if (verrouiller) {
							_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchLock"));
						}
						
						SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
						string rep = srvSadFsq.connect();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							return;
						}
						
						// Locks only when the server changes.
						if (newElemName != oldElemName)
							rep = _reportCtrl.AdxAdminLock(xmlReportServer, srvSadFsq);
						else
							rep = SadFsq.CST_RESPONSE_OK;
						srvSadFsq.close();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							return;
						}
						
						// After this, scopePaneUnload and the next change of selection will unlock
						// this server.
						oldSelectedElement = selectedElem;
						
						XmlDocument xmlReportServer2 = (XmlDocument)getSelectedElement().Tag;
						// The folders pane is filled last, after the lock state is settled.
						_reportCtrl.loadFoldersResultPane(xmlReportServer2);
					}
				}
			}
        }
		
		
		/// <summary>
		/// The sender is always a server element created in createElements or NewReportServer, so
		/// the cast holds for these subscriptions.
		/// </summary>
		private void elem_DoubleClick(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			this.elem_DoubleClicked((IModuleScopeElement)sender);
		}
		
		
		/// <summary>
		/// Opens a server element and loads its configuration pane. Unlike the button handlers it
		/// has no verrouiller flag, so the lock alert appears even when the same server is
		/// reopened. pElem need not be the current selection; NewReportServer passes an element
		/// that is not yet in Elements.
		/// </summary>
		private void elem_DoubleClicked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");
			
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");
			
			XmlDocument newXmlReportServer = (XmlDocument)pElem.Tag;
			string newElemName = newXmlReportServer.DocumentElement.Attributes["name"].InnerText;
			
			XmlDocument oldXmlReportServer = null;
			string oldElemName = "";
			
			if (oldSelectedElement != null) {
				oldXmlReportServer = (XmlDocument)oldSelectedElement.Tag;
				oldElemName = oldXmlReportServer.DocumentElement.Attributes["name"].InnerText;
			}
			
			// Unlocks only when a different server holds the lock.
			if (oldElemName != "" && oldElemName != newElemName) {
				
				// The server to unlock comes from the old element's own document.
				Serveur srv = ServeurProvider.getServeur(oldXmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				
				if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
					_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchUnLock"));
					
					SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
					string rep = srvSadFsq.connect();
					if (rep != SadFsq.CST_RESPONSE_OK) {
						_console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
					} else {
						// A successful unlock clears the record, which lets the check below fall
						// through to locking the new server.
						rep = _reportCtrl.AdxAdminUnLock(oldXmlReportServer, srvSadFsq);
						srvSadFsq.close();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						} else {
							oldSelectedElement = null;
						}
					}
				}
				
				// An old server whose lock was not released stays recorded, and no other is locked.
				if (oldSelectedElement != null)
					return;
			}
			
			if (newElemName != null && newElemName != "") {
				Serveur srv = ServeurProvider.getServeur(newXmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				
				if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
					
					// The alert is raised before connecting and is closed on every failure branch
					// below.
					_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchLock"));
					
					SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
					string rep = srvSadFsq.connect();
					if (rep != SadFsq.CST_RESPONSE_OK) {
						_console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						return;
					}
					
					// Reopening the held server does not send a second lock request.
					if (newElemName != oldElemName)
						rep = _reportCtrl.AdxAdminLock(newXmlReportServer, srvSadFsq);
					else
						rep = SadFsq.CST_RESPONSE_OK;
					srvSadFsq.close();
					if (rep != SadFsq.CST_RESPONSE_OK) {
						_console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
						MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						return;
					}
					// The lock is recorded before the element is selected, so the menu rebuilt by
					// elem_Selectionned already sees a current server.
					oldSelectedElement = pElem;
					
					// This selects the element and rebuilds the menus, so the pane buttons appear.
					elem_Selectionned(pElem);
					// The configuration pane is loaded from pElem's Tag rather than from the
					// selection.
					_reportCtrl.loadReportServerResultPane((XmlDocument)pElem.Tag);
				}
			}
		}
		
		
		/// <summary>
		/// Selecting an element only records the selection and rebuilds the menu. No lock is taken
		/// until the element is opened.
		/// </summary>
		private void elem_Select(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			// The cancel argument is never set, so a selection is never refused.
			this.elem_Selectionned((IModuleScopeElement)sender);
		}
		
		
		private void elem_Selectionned(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");
			
			// The selection is stored before initMenu runs, because initMenu chooses its layout
			// from getSelectedElement.
			SelectedElement = pElem;
			
			initMenu();
		}
		
		
		/// <summary>
		/// Attached only to solution and folder elements built in loadReportServer, whose Tag is
		/// the server document passed to that method.
		/// </summary>
		private void elemFold_DoubleClick(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			this.elemFold_DoubleClicked((IModuleScopeElement)sender);
		}
		
		
		/// <summary>
		/// Same unlock-then-lock steps as elem_DoubleClicked, applied to a solution or folder
		/// element, ending with the folders pane. The element's name comparison reads the name
		/// attribute of the shared server document.
		/// </summary>
		private void elemFold_DoubleClicked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");
			
			XmlDocument newXmlReportServer = (XmlDocument)pElem.Tag;
			string newElemName = newXmlReportServer.DocumentElement.Attributes["name"].InnerText;
			
			XmlDocument oldXmlReportServer = null;
			string oldElemName = "";
			
			if (oldSelectedElement != null) {
				oldXmlReportServer = (XmlDocument)oldSelectedElement.Tag;
				oldElemName = oldXmlReportServer.DocumentElement.Attributes["name"].InnerText;
			}
			
			// Elements that share one server document compare equal by name here, so moving
			// between folders of the locked server skips the unlock.
			if (oldElemName != "" && oldElemName != newElemName) {
				
				Serveur srv = ServeurProvider.getServeur(oldXmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				
				if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
					_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchUnLock"));
					
					SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
					string rep = srvSadFsq.connect();
					if (rep != SadFsq.CST_RESPONSE_OK) {
						_console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
					} else {
						rep = _reportCtrl.AdxAdminUnLock(oldXmlReportServer, srvSadFsq);
						srvSadFsq.close();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							_console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						} else {
							oldSelectedElement = null;
						}
					}
				}
				
				// An old server whose lock was not released stays recorded, and no other is locked.
				if (oldSelectedElement != null)
					return;
			}
			
			if (newElemName != null && newElemName != "") {
				Serveur srv = ServeurProvider.getServeur(newXmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				
				if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
					
					// The lock alert is shown on every attempt, even when no lock request follows.
					_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchLock"));
					
					SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
					string rep = srvSadFsq.connect();
					if (rep != SadFsq.CST_RESPONSE_OK) {
						_console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						return;
					}
					
					// No new lock is requested when the name has not changed.
					if (newElemName != oldElemName)
						rep = _reportCtrl.AdxAdminLock(newXmlReportServer, srvSadFsq);
					else
						rep = SadFsq.CST_RESPONSE_OK;
					srvSadFsq.close();
					if (rep != SadFsq.CST_RESPONSE_OK) {
						_console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
						MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						return;
					}
					// The folder or solution element becomes the lock holder, and its Tag still
					// identifies the server for later unlocks.
					oldSelectedElement = pElem;
					
					// Selecting the element rebuilds the menus before the folders pane loads.
					elem_Selectionned(pElem);
					// The folders pane receives the server document, not any data about the folder
					// itself.
					_reportCtrl.loadFoldersResultPane((XmlDocument)pElem.Tag);
				}
			}
		}
		
		
		private void elemFold_Select(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			
			// As with elem_Select, the cancel argument is left alone.
			this.elemFold_Selectionned((IModuleScopeElement)sender);
		}
		
		
		private void elemFold_Selectionned(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");
			
			// Stored first, because initMenu reads the selection.
			SelectedElement = pElem;
			
			initMenu();
		}
		
		
		/// <summary>
		/// The document must already be accepted by ReportCtrl; nothing is requested remotely
		/// otherwise.
		/// </summary>
		public bool loadReportServer(XmlDocument pxmlReportServer)
        {
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlReportServer=\"" + pxmlReportServer + "\"]");
			// This check runs outside the try block, so if it throws, the exception reaches the
			// caller.
			if (!_reportCtrl.loadReportServer(pxmlReportServer)) return false;
			
			try {
				
				// The server host is read from the module node here, not from the top-level
				// servername node used by the other handlers.
				Serveur srv = ServeurProvider.getServeur(pxmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText, _cfgConfig);
				
				// When chargeServeur refuses the server, the method does nothing more and returns
				// true.
				if (_reportCtrl.chargeServeur(srv, _cfgConfig)) {
					
					string rep;
					SadFsq srvSadFsq = new SadFsq(srv, _cfgConfig);
					rep = srvSadFsq.connect();
					// No alert has been raised yet on this path, so none is closed.
					if (rep != SadFsq.CST_RESPONSE_OK) {
						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
					} else {
						
						// The alert is raised once here and raised again for each solution in the
						// loop below.
						_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgRecupPub"));
						
						XmlDocument resultXmlDocument = null;
						// A cached getadxsols reply stored in the server document is reused
						// instead of asking the remote admin service again. Only the first
						// successful load makes a request.
						if (pxmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") != null) {
							resultXmlDocument = new XmlDocument();
							
							// Copies the cached x3webadmin node into a new document, so the code
							// below reads both branches the same way.
							resultXmlDocument.AppendChild(resultXmlDocument.ImportNode(pxmlReportServer.DocumentElement.SelectSingleNode("./getadxsols/x3webadmin"), true));
							
							// The cached branch sets "OK" directly, which is the literal that the
							// check below compares against.
							rep = "OK";
						} else {
							// The request body is built by ReportCtrl for the "getadxsols"
							// command, and the reply comes back through the out parameter.
							rep = _reportCtrl.AdxAdminRequest(pxmlReportServer, srvSadFsq, _reportCtrl.getXmlRequest(pxmlReportServer, "getadxsols"), out resultXmlDocument);
						}
						
						if (rep == "OK") {
							
							// The reply is cached inside the server document itself, so later
							// calls for the same document take the cached branch above.
							if (pxmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") == null) {
								// The reply is imported into the server document, since a node
								// cannot be appended across documents without ImportNode.
								XmlNode getadxsols = pxmlReportServer.CreateElement("getadxsols");
								getadxsols.AppendChild(pxmlReportServer.ImportNode(resultXmlDocument.DocumentElement, true));
								pxmlReportServer.DocumentElement.AppendChild(getadxsols);
							}
							
							// Solutions are read from /x3webadmin/reply/data/solutions/solution in
							// the reply.
							XmlNodeList soluces = resultXmlDocument.SelectNodes("/x3webadmin/reply/data/solutions/solution");
							// The locally known solutions are fetched here and used to decide each
							// solution's label and icon.
							CAdxSolutionList adxSolutions = ModuleCtrl.getSolutionListDelegate();
							
							if (soluces.Count > 0) {
								SortedList elemSoluces = new SortedList();
								foreach (XmlNode soluce in soluces) {
									// The solution id is both the key in elemSoluces and the
									// lookup key in the local solution list.
									string adxsolution = soluce.Attributes["id"].InnerText;
									
									string element = "";
									
									_console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgRecupPub"));
									
									// The element text and icon are set further down, depending on
									// whether the solution is known locally.
									CModuleScopeElement elemSol = new CModuleScopeElement();
									elemSol.DoubleClick += new System.EventHandler(this.elemFold_DoubleClick);
									elemSol.Select += new System.ComponentModel.CancelEventHandler(this.elemFold_Select);
									// Every solution and folder element shares the same server
									// document as its Tag.
									elemSol.Tag = pxmlReportServer;
									
									string serverSoluce = "";
									// This reads the id of the host on the application-server
									// connection. A solution with no such connection makes this
									// line throw.
									string serverMeta = Serveur.getFullHostName(soluce.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText, _cfgConfig);
									// A solution gets its own label and product icon only when it
									// is known locally and its server matches the host of the
									// connection flagged applisrv='yes'. Otherwise it is shown by
									// id with the locked-application icon.
									if (adxSolutions.Contains(adxsolution) && ((IAdxSolution)adxSolutions[adxsolution]).Server == serverMeta)
										serverSoluce = ((IAdxSolution)adxSolutions[adxsolution]).Server;
									
									if (serverSoluce == serverMeta) {
										
										// Reached only when the lookup above matched, so the cast
										// cannot be of a missing entry.
										IAdxSolution sol = (IAdxSolution)adxSolutions[soluce.Attributes["id"].InnerText];
										
										if (sol.Label != null && sol.Label != "") {
											// For example, label "Prod" and name "S1" give "Prod -
											// [ID:S1]". Without a label the text is "[ID:S1]".
											element = sol.Label + " - [ID:" + sol.Name + "]";
										} else {
											element = "[ID:" + sol.Name + "]";
										}
										
										// The product icon is chosen from the solution's type.
										elemSol.ElementIcon = ModuleCtrl.getProductIcon(sol.Type, true, _cfgConfig);
										elemSol.ElementText = element;
									} else {
										// An unknown or mismatched solution shows only its id, for
										// example "[ID:S1]".
										element = "[ID:" + adxsolution + "]";
										
										elemSol.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig);
										elemSol.ElementText = element;
									}
									
									
									
									// A solution with no dossier nodes gets no children and keeps
									// any Childs it had by default.
									XmlNodeList foldList = soluce.SelectNodes("./dossiers/dossier");
									
									if (foldList.Count > 0) {
										// These two lists are locals that shadow the field of the
										// same name for the rest of this block only. Ordinary
										// folders are keyed by their own id, archive folders by
										// the id of the folder they archive.
										SortedList _lstReportElements = new SortedList();
										SortedList _lstArchiveElements = new SortedList();
										
										foreach (XmlNode folder in foldList) {
											string folderName = folder.Attributes["id"].InnerText;
											
											// Folder elements show their raw id as their text.
											CModuleScopeElement elemFolder = new CModuleScopeElement(folderName);
											elemFolder.DoubleClick += new System.EventHandler(this.elemFold_DoubleClick);
											elemFolder.Select += new System.ComponentModel.CancelEventHandler(this.elemFold_Select);
											elemFolder.Tag = pxmlReportServer;
											
											// A folder with an archiveof attribute is an archive.
											// For example, folder F2 with archiveof="F1" is keyed
											// "F1" in the archive list.
											if (folder.Attributes["archiveof"] != null) {
												string repOf = folder.Attributes["archiveof"].InnerText;
												
												elemFolder.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", _cfgConfig);
												_lstArchiveElements.Add(repOf, elemFolder);
												
											} else {
												elemFolder.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", _cfgConfig);
												// Two folders with the same id would make this Add
												// throw.
												_lstReportElements.Add(folderName, elemFolder);
											}
										}
										
										// An archive whose original folder exists becomes that
										// folder's only child. An archive with no matching
										// original is shown at the solution level under the
										// original's id. Two archives of the same folder would
										// make the Add in the loop above throw.
										foreach (string key in _lstArchiveElements.Keys) {
											if (_lstReportElements.ContainsKey(key)) {
												CModuleScopeElement elemFolder = (CModuleScopeElement)_lstReportElements[key];
												elemFolder.Childs = new CModuleScopeElement[] { (CModuleScopeElement)_lstArchiveElements[key] };
											} else
												_lstReportElements.Add(key, _lstArchiveElements[key]);
										}
										
										// The children follow key order, so an orphan archive
										// sorts by its original's id, not its own.
										ArrayList alFold = new ArrayList(_lstReportElements.Values);
										elemSol.Childs = (CModuleScopeElement[])alFold.ToArray(typeof(CModuleScopeElement));
									}
									
									// A repeated solution id makes this Add throw, which the catch
									// below reports.
									elemSoluces.Add(adxsolution, elemSol);
									
								}
								
								
								// Solutions are shown in id order.
								ArrayList alSoluces = new ArrayList(elemSoluces.Values);
								
								// Outside the folder block the name _lstReportElements means the
								// field again, keyed by server name, so the root found here is the
								// scope element created for this server in createElements or
								// NewReportServer. The key comes from the module node's name
								// attribute of the loaded document.
								CModuleScopeElement elemRoot = (CModuleScopeElement)_lstReportElements[pxmlReportServer.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText];
								elemRoot.Childs = (CModuleScopeElement[])alSoluces.ToArray(typeof(CModuleScopeElement));
								// The server root is expanded so the solutions show at once.
								elemRoot.Expanded = true;
								
							} else {
								CModuleScopeElement elemRoot = (CModuleScopeElement)_lstReportElements[pxmlReportServer.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText];
								// An empty reply removes any solution children left from an
								// earlier load.
								elemRoot.Childs = null;
							}
							
							
							{
								ArrayList alReport = new ArrayList(_lstReportElements.Values);
								// Every server element is assigned again in name order so the pane
								// picks up the new children.
								Elements = (CModuleScopeElement[])alReport.ToArray(typeof(CModuleScopeElement));
							}
						} else {
							_console.FastDialog.closeAlert();
							// The error message includes the raw reply.
							MessageBox.Show(_consoleTextHelper.getText("errLoadPubs") + "\r\n" + rep, _consoleTextHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						}
						// The alert is closed on both paths; in the failure branch it has already
						// been closed once before the message box.
						_console.FastDialog.closeAlert();
						// The connection is closed only after a successful connect; after a failed
						// connect there is nothing to close.
						srvSadFsq.close();
						
					}
				}
				
			} catch (Exception e) {
				// Any exception raised in the block above, such as a missing node or a duplicate
				// key, closes the alert and is shown in a message box instead of reaching the
				// caller.
				_console.FastDialog.closeAlert();
				MessageBox.Show(_consoleTextHelper.getText("errLoadPubs") + "\r\n" + e.Message, _consoleTextHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
			return true;
		}
		
		
		/// <summary>
		/// Releases the lock recorded in oldSelectedElement when the pane unloads. It returns true
		/// on every path, so a failed unlock never stops the unload, although the record then stays
		/// set.
		/// </summary>
		public override bool scopePaneUnload()
		{
			XmlDocument xmlReportServer = null;
			string reportServerName = "";
			
			// With no holder recorded, the name stays empty and no request is sent.
			if (oldSelectedElement != null) {
				xmlReportServer = (XmlDocument)oldSelectedElement.Tag;
				reportServerName = xmlReportServer.DocumentElement.Attributes["name"].InnerText;
				
			}
			
			// An empty name means no server currently holds a lock, so nothing is sent.
			if (reportServerName != "") {
				
				// The server is looked up from the holder's servername node.
				Serveur srvRef = ServeurProvider.getServeur(xmlReportServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				
				// When chargeServeur refuses the server, the lock record is left as it is.
				if (_reportCtrl.chargeServeur(srvRef, _cfgConfig)) {
					
					this.Console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgCommandLaunchUnLock"));
					
					SadFsq srvSadFsq = new SadFsq(srvRef, _cfgConfig);
					string rep;
					rep = srvSadFsq.connect();
					if (rep != SadFsq.CST_RESPONSE_OK) {
						this.Console.FastDialog.closeAlert();
						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, _consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
					} else {
						rep = _reportCtrl.AdxAdminUnLock(xmlReportServer, srvSadFsq);
						srvSadFsq.close();
						if (rep != SadFsq.CST_RESPONSE_OK) {
							this.Console.FastDialog.closeAlert();
							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(rep, _consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						} else {
							// The record is cleared only after the server confirms the unlock.
							this.oldSelectedElement = null;
						}
					}
				}
			}
			return true;
		}
		
		
		/// <summary>
		/// A static logger for this type. The method-name lookups passed to it run only when the
		/// level check before them is true.
		/// </summary>
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
		 
	}
}
