/*
 * Shows the Java servers held by ModuleJavaServer as elements of a console scope pane and builds
 * the module menu and toolbars that act on them. createElements and the add, delete and refresh
 * handlers keep three collections in step: the module's saved server list, the
 * _lstJavaServerElements map keyed by server name, and the pane's Elements array. Opening a server
 * or one of its views runs AdxAdminUnLock on the server recorded in oldSelectedElement and
 * AdxAdminLock on the new one over SadFsq connections, then asks JavaServerCtrl for a result pane.
 * Module and JavaServerCtrl must be set first; scopePaneUnload releases the recorded server.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using log4net;

namespace BeldeLix.Console.JavaServer
{
	/// <summary>
	/// Panneau des serveurs Java.
	/// </summary>
	public class JavaServerScopePane : BeldeLix.Console.Modules.CModuleScopePane
	{
		/// <summary>
		/// Logger
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		
		/// <summary>
		/// Configuration given to the constructor. It is passed on to the resource, host-name,
		/// SadFsq and server lookups throughout this class.
		/// </summary>
		BeldeLix.Console.Resources.Configuration.Config _cfgConfig = null;
		/// <summary>
		/// Text lookup resolved from the configuration. Captions, tooltips and messages come from
		/// it by key, and RefreshJavaServer compares button texts against lookups of the same keys.
		/// </summary>
		BeldeLix.Console.Resources.Texts.IText _consoleTextHelper = null;
		BeldeLix.Console.Traces.ITrace _consoleTraceHelper = null;

		#region attributs d'instances
		/// <summary>
		/// Pane elements keyed by server name, the root element's name attribute. SortedList keeps
		/// keys ordered, so copying its Values yields the elements sorted by name. loadJavaServer
		/// looks parents up here to attach solution children, so this map must hold the same
		/// elements that Elements shows.
		/// </summary>
		private SortedList _lstJavaServerElements = new SortedList();
		/// <summary>
		/// Controller that supplies the component lookup for the installation dialog, the lock,
		/// unlock and request calls, and the result panes. Most handlers dereference it, so it must
		/// be assigned through JavaServerCtrl before they run.
		/// </summary>
		private JavaServerCtrl _javaserverCtrl = null;
		/// <summary>
		/// Element whose server last received a successful AdxAdminLock, or null. The open handlers
		/// compare its name with the new target to decide whether to call AdxAdminUnLock on it
		/// first. It is set to null only after such an unlock returns CST_RESPONSE_OK.
		/// </summary>
		private BeldeLix.Console.Modules.IModuleScopeElement oldSelectedElement = null;
		#endregion #region attributs d'instances

		/// <summary>
		/// Constructeur.
		/// </summary>
		public JavaServerScopePane(BeldeLix.Console.Resources.Configuration.Config pConfig)
		{
			// pConfig must not be null, because MODULETRACE is read from it below and CONFIGNAME
			// is read when debug logging is on. The Is*Enabled guards stop the message strings
			// from being built when those log levels are off.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if(log.IsDebugEnabled) log.Debug("[" + "pConfig=\""  + pConfig.CONFIGNAME + "\"]");
			
			_cfgConfig = pConfig;
			// Resolved once here and reused by initMenu and every handler, so all later captions
			// use this configuration's texts.
			_consoleTextHelper = BeldeLix.Console.Resources.RessourceHelper.getText(_cfgConfig);
			_consoleTraceHelper = pConfig.MODULETRACE;
		}
		
		#region Propriétés
		/// <summary>
		/// Retourne ou défini le module attaché au panneau.
		/// </summary>
		public override BeldeLix.Console.Modules.IModule Module
		{
			get
			{
				if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				return base.Module;
			}
			set
			{
				if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				if(log.IsDebugEnabled) log.Debug("[" + "value=\""  + value + "\"]");
				// The base module must be stored before initMenu runs, because initMenu reads
				// this._module.ModuleText and writes the toolbar and menu through
				// ModuleJavaServer. Assigning a module that is not a ModuleJavaServer makes that
				// cast throw inside initMenu.
				base.Module = value;
				initMenu();
			}
		}

		/// <summary>
		/// Retourne ou défini le module des serveurs java attaché au panneau.
		/// </summary>
		public ModuleJavaServer ModuleJavaServer
		{
			get
			{
				if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				// A plain cast of Module. It throws InvalidCastException if another IModule type
				// was assigned, and it returns null when no module is set.
				return (ModuleJavaServer)this.Module;
			}
			set
			{
				if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				if(log.IsDebugEnabled) log.Debug("[" + "value=\""  + value + "\"]");
				// Going through Module rather than base.Module means the menus are rebuilt for the
				// new module.
				this.Module = (BeldeLix.Console.Modules.IModule) value;
			}
		}
		
		/// <summary>
		/// Retourne ou défini le controleur de Java Server.
		/// </summary>
		public virtual JavaServerCtrl JavaServerCtrl
		{
			get
			{
				if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				return _javaserverCtrl;
			}
			set
			{
				if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				if(log.IsDebugEnabled) log.Debug("[" + "value=\""  + value + "\"]");
				// Only stores the reference. No menu or element is rebuilt, so the handlers use
				// whichever controller is set at the time they run.
				_javaserverCtrl = value;
			}
		}

		#endregion #region Propriétés

		/// <summary>
		/// Initialise les menus
		/// </summary>
		public void initMenu()
		{
			// Creates every button and menu entry anew on each call, then picks a set based on the
			// selection. With a selected element, the module menu and toolbar gain the
			// configuration, services and publications actions; without one, the module toolbar
			// offers refresh and help instead. Its only lasting effects are the assignments to
			// ModuleToolBar, ScopeSmallToolBar and ModuleMenu at the end.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			
			//-> Creation des nouvelles entrees de menus
			BeldeLix.Console.Modules.CToolBarButton btnNewJavaServerSmall = new BeldeLix.Console.Modules.CToolBarButton(
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava16new.ico", _cfgConfig),
				new System.EventHandler(this.NewJavaServer));
			// The Small pair, built from the 16 icons, goes into ScopeSmallToolBar, and the pair
			// built from the 24 icons goes into ModuleToolBar. Both pairs share the NewJavaServer
			// and DelJavaServer handlers.
			btnNewJavaServerSmall.ToolTipText = _consoleTextHelper.getText("tipAddJavaServer");
			btnNewJavaServerSmall.Text = _consoleTextHelper.getText("btnAddJavaServer");
			BeldeLix.Console.Modules.CToolBarButton btnDelJavaServerSmall = new BeldeLix.Console.Modules.CToolBarButton(
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava16del.ico", _cfgConfig),
				new System.EventHandler(this.DelJavaServer));
			btnDelJavaServerSmall.ToolTipText = _consoleTextHelper.getText("tipDelJavaServer");
			btnDelJavaServerSmall.Text = _consoleTextHelper.getText("btnDelJavaServer");
			BeldeLix.Console.Modules.CToolBarButton btnNewJavaServer = new BeldeLix.Console.Modules.CToolBarButton(
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava24new.ico", _cfgConfig),
				new System.EventHandler(this.NewJavaServer));
			btnNewJavaServer.ToolTipText = _consoleTextHelper.getText("tipAddJavaServer");
			btnNewJavaServer.Text = _consoleTextHelper.getText("btnAddJavaServer");
			BeldeLix.Console.Modules.CToolBarButton btnDelJavaServer = new BeldeLix.Console.Modules.CToolBarButton(
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava24del.ico", _cfgConfig),
				new System.EventHandler(this.DelJavaServer));
			btnDelJavaServer.ToolTipText = _consoleTextHelper.getText("tipDelJavaServer");
			btnDelJavaServer.Text = _consoleTextHelper.getText("btnDelJavaServer");
			// Separator button. This same instance is placed in both ModuleToolBar and
			// ScopeSmallToolBar below.
			BeldeLix.Console.Modules.CToolBarButton BarECVBLanceRefresh = new BeldeLix.Console.Modules.CToolBarButton();
			BarECVBLanceRefresh.Separator = true;
			BeldeLix.Console.Modules.CToolBarButton BarECVBLanceRefreshDoSad = new BeldeLix.Console.Modules.CToolBarButton(
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
				new System.EventHandler(this.RefreshJavaServer));
			BarECVBLanceRefreshDoSad.ToolTipText = _consoleTextHelper.getText("tipRefreshJavaServer");
			// The help separator and button appear in the module toolbar only when nothing is
			// selected, but ScopeSmallToolBar holds them in both cases, together with the refresh
			// button.
			BeldeLix.Console.Modules.CToolBarButton BarECVBLanceHelp = new BeldeLix.Console.Modules.CToolBarButton();
			BarECVBLanceHelp.Separator = true;
			BeldeLix.Console.Modules.CToolBarButton BarECVBLanceHelpDoSad = new BeldeLix.Console.Modules.CToolBarButton(
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "help16.ico", _cfgConfig),
				new System.EventHandler(this.HelpJavaServer));
			BarECVBLanceHelpDoSad.ToolTipText = _consoleTextHelper.getText("tipHelpJavaServer");

			// Menu entries mirror the toolbar actions and share the same handlers, so a menu click
			// and a button click behave the same.
			BeldeLix.Console.Modules.CMenuEntry menuJavaServer = new BeldeLix.Console.Modules.CMenuEntry(
				_consoleTextHelper.getText("mnuNewJavaServer"),
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava16new.ico", _cfgConfig),
				new System.EventHandler(this.NewJavaServer));
			BeldeLix.Console.Modules.CMenuEntry menuSupprJavaServer = new BeldeLix.Console.Modules.CMenuEntry(
				_consoleTextHelper.getText("mnuSupprJavaServer"),
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava16del.ico", _cfgConfig),
				new System.EventHandler(this.DelJavaServer));
			BeldeLix.Console.Modules.CMenuEntry mnuECVHSep5 = new BeldeLix.Console.Modules.CMenuEntry();
			mnuECVHSep5.Separator = true;
			BeldeLix.Console.Modules.CMenuEntry menuRefreshJavaServer = new BeldeLix.Console.Modules.CMenuEntry(
				_consoleTextHelper.getText("mnuRefreshJavaServer"),
				(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
				new System.EventHandler(this.RefreshJavaServer));
			// Top-level entry captioned with the module text. It is the single entry placed in
			// ModuleMenu, and its Childs are filled below according to the selection.
			BeldeLix.Console.Modules.CMenuEntry menuJavaServer2 = new BeldeLix.Console.Modules.CMenuEntry(this._module.ModuleText);
			// The selection decides which variant is built, so code that changes the selection
			// must call initMenu again, as elem_Selectionned and elemFold_Selectionned do.
			if(this.getSelectedElement() != null)
			{
				BeldeLix.Console.Modules.CMenuEntry menuAffJavaServer = new BeldeLix.Console.Modules.CMenuEntry(
					_consoleTextHelper.getText("mnuAffJavaServer"),
					(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava16.ico", _cfgConfig),
					new System.EventHandler(this.menuJavaServer_Clicked));
				// btnConfig, btnServices and btnPublications get the texts for keys btnConfig,
				// btnAdmin and btnPublications. RefreshJavaServer identifies a pushed button by
				// comparing its Text with those lookups, so changing these keys changes which pane
				// a refresh reloads.
				BeldeLix.Console.Modules.CToolBarButton btnConfig = new BeldeLix.Console.Modules.CToolBarButton(
					(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava24.ico", _cfgConfig),
					new System.EventHandler(this.menuJavaServer_Clicked));
				btnConfig.ToolTipText = _consoleTextHelper.getText("tbcConfig");
				btnConfig.Text = _consoleTextHelper.getText("btnConfig");
				BeldeLix.Console.Modules.CMenuEntry menuServices = new BeldeLix.Console.Modules.CMenuEntry(
					_consoleTextHelper.getText("mnuAffJavaServerServices"),
					(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "services16.ico", _cfgConfig),
					new System.EventHandler(this.menuServices_Clicked));
				BeldeLix.Console.Modules.CToolBarButton btnServices = new BeldeLix.Console.Modules.CToolBarButton(
					(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "services32.ico", _cfgConfig),
					new System.EventHandler(this.menuServices_Clicked));
				btnServices.ToolTipText = _consoleTextHelper.getText("tbcAdminSvc");
				btnServices.Text = _consoleTextHelper.getText("btnAdmin");
				BeldeLix.Console.Modules.CMenuEntry menuPublications = new BeldeLix.Console.Modules.CMenuEntry(
					_consoleTextHelper.getText("mnuAffjavaServerPublication"),
					(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "pub16.ico", _cfgConfig),
					new System.EventHandler(this.menuPublications_Clicked));
				BeldeLix.Console.Modules.CToolBarButton btnPublications = new BeldeLix.Console.Modules.CToolBarButton(
					(Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "pub32.ico", _cfgConfig),
					new System.EventHandler(this.menuPublications_Clicked));
				btnPublications.ToolTipText = _consoleTextHelper.getText("tbcPublications");
				btnPublications.Text = _consoleTextHelper.getText("btnPublications");
				BeldeLix.Console.Modules.CMenuEntry mnuECVHSep3 = new BeldeLix.Console.Modules.CMenuEntry();
				mnuECVHSep3.Separator = true;
				BeldeLix.Console.Modules.CToolBarButton separator2 = new BeldeLix.Console.Modules.CToolBarButton();
				separator2.Separator = true;

				//-> Valorisation des items de menu de l'element selectionne
				menuJavaServer2.Childs = new BeldeLix.Console.Modules.IMenuEntry[] { menuJavaServer, menuSupprJavaServer, mnuECVHSep5, menuAffJavaServer, menuServices, menuPublications, mnuECVHSep3, menuRefreshJavaServer };
				// With a selection, the module toolbar replaces the refresh and help buttons with
				// the three view buttons; the add and delete buttons stay first.
				this.ModuleJavaServer.ModuleToolBar = new BeldeLix.Console.Modules.CToolBarButton[] { btnNewJavaServer, btnDelJavaServer, BarECVBLanceRefresh, btnConfig, btnServices, btnPublications};
			}
			else
			{
				//-> Valorisation des items de menu sans element selectionne
				menuJavaServer2.Childs = new BeldeLix.Console.Modules.IMenuEntry[] { menuJavaServer, menuSupprJavaServer, mnuECVHSep5, menuRefreshJavaServer};
				// Without a selection, only add, delete, refresh and help are offered. The view
				// handlers also check for a selection themselves and do nothing without one.
				this.ModuleJavaServer.ModuleToolBar = new BeldeLix.Console.Modules.CToolBarButton[] { btnNewJavaServer, btnDelJavaServer, BarECVBLanceRefresh, BarECVBLanceRefreshDoSad, BarECVBLanceHelp, BarECVBLanceHelpDoSad};
			}

			//-> Valorisation des items de menu
			this.ScopeSmallToolBar = new BeldeLix.Console.Modules.CToolBarButton[] { btnNewJavaServerSmall, btnDelJavaServerSmall, BarECVBLanceRefresh, BarECVBLanceRefreshDoSad, BarECVBLanceHelp, BarECVBLanceHelpDoSad};
			// ScopeSmallToolBar is identical in both cases; only the module toolbar and the menu
			// children depend on the selection.
			this.ModuleJavaServer.ModuleMenu = new BeldeLix.Console.Modules.IMenuEntry[] { menuJavaServer2 };
		}
		
		/// <summary>
		/// Construit les elements a partir d'une liste de serveur java magasin
		/// </summary>
		public void createElements()
		{
			// Builds one element per server in the module's current list, replacing
			// _lstJavaServerElements and Elements as a whole. It keeps the previous selection when
			// a server with the same name is still present. Solution children attached earlier by
			// loadJavaServer are not carried over, because every element here is newly created.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			
			//-> Recuperation et stockage de l'element avant reconstruction des elements
			BeldeLix.Console.Modules.IModuleScopeElement pElemSAD55 = this.getSelectedElement();
			// Only the XML of the old selection is kept, since the element objects are about to be
			// replaced. The match is made later on the root name attribute.
			XmlDocument pXmlCurrentJavaServer = null; // Conserve l'element qui sera selectionne
			if(pElemSAD55 != null)
			{
				pXmlCurrentJavaServer = (XmlDocument)pElemSAD55.Tag;
			}
			//-> Récupération de la liste des magasins
			SortedList wJavaServerList = this.ModuleJavaServer.getJavaServerList();
			ArrayList wJavaServerElements = new ArrayList();
			SortedList wJavaServerElementList = new SortedList();
			// If any document below is malformed, the loop throws before either collection is
			// replaced, so the pane keeps its previous elements.
			foreach (DictionaryEntry wJavaServerEntry in wJavaServerList)
			{
				XmlDocument wJavaServer = (XmlDocument)wJavaServerEntry.Value;
				XmlNode npdJavaServer =  wJavaServer.DocumentElement;
				
				// Each document needs a root with name and type attributes plus label, configpath,
				// comment and servername children. If one is missing, Attributes or
				// SelectSingleNode returns null and the InnerText access throws.
				string wIdName = npdJavaServer.Attributes["name"].InnerText;
				string wType = npdJavaServer.Attributes["type"].InnerText;
				string wLabel = npdJavaServer.SelectSingleNode("./label").InnerText;
				string wConfigPath = npdJavaServer.SelectSingleNode("./configpath").InnerText;
				string wComment = npdJavaServer.SelectSingleNode("./comment").InnerText;
				// The servername value is expanded through getFullHostName with the configuration,
				// and that expanded form is what appears in the caption.
				string wServername = BeldeLix.Console.Comm.Client.Serveur.getFullHostName(npdJavaServer.SelectSingleNode("./servername").InnerText, _cfgConfig);
				// Elements built here use the serverjava32 icon; NewJavaServer uses serverjava16
				// for the element it adds, so the icon changes at the next rebuild.
				Icon wIcon = (Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava32.ico", _cfgConfig);

				// Caption rule: with a label, it is the label plus the id tag; otherwise it is the
				// name, the motOn word, the host and the id tag. Example: name JS1 with an empty
				// label on host srv gives "JS1 <motOn text> <full host of srv> [ID : JS1]", while
				// label Prod gives "Prod [ID : JS1]".
				string wText = string.Format("[ID : {0}]", wIdName);
				if((wLabel != null) && (wLabel != ""))
				{
					wText = wLabel + " " + wText;
				}
				else
				{
					wText = wIdName + " " + _consoleTextHelper.getText("motOn") + " "+ wServername + " " + wText;
				}
				BeldeLix.Console.Modules.CModuleScopeElement wJavaServerElem =
					new BeldeLix.Console.Modules.CModuleScopeElement(wText, wIcon);
				wJavaServerElem.Select += new CancelEventHandler(elem_Select);
				wJavaServerElem.DoubleClick += new EventHandler(elem_DoubleClick);
				// The Tag gets a separate copy parsed from OuterXml, so changes made through the
				// element's Tag do not reach the document held in the module's list.
				XmlDocument wxmlJavaServerElt = new XmlDocument();
				wxmlJavaServerElt.LoadXml(wJavaServer.OuterXml);
				wJavaServerElem.Tag = wxmlJavaServerElt;
				
				// Reselection by name. The element built for the previously selected server is
				// assigned to SelectedElement directly, without going through elem_Selectionned,
				// so initMenu is not called here.
				if((pXmlCurrentJavaServer != null) && (pXmlCurrentJavaServer.DocumentElement.Attributes["name"].InnerText == wIdName))
				{
					this.SelectedElement = (BeldeLix.Console.Modules.IModuleScopeElement) wJavaServerElem;
				}
				
				// If two documents carry the same name attribute, SortedList.Add throws
				// ArgumentException, and the old map and Elements stay in place.
				wJavaServerElementList.Add(wIdName, wJavaServerElem);
				wJavaServerElements.Add(wJavaServerElem);
			}
			// The old map is cleared and the new map and array are assigned back to back, so both
			// hold the same elements afterwards.
			this._lstJavaServerElements.Clear();
			this._lstJavaServerElements = wJavaServerElementList;
			this.Elements = (BeldeLix.Console.Modules.CModuleScopeElement[]) wJavaServerElements.ToArray(typeof(BeldeLix.Console.Modules.CModuleScopeElement));
		}

		/// <summary>
		/// Accès à la fonction de création d'un nouveau magasin
		/// </summary>
		public void NewJavaServer(object sender, System.EventArgs e)
		{
			// Adds or replaces one server chosen in the installation dialog. The new entry is
			// saved to the module list, a matching element is put into the pane, and that element
			// is then opened as if double-clicked, which runs the lock handover and loads its
			// configuration pane.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			
			//-> Recuperation d'un nouveau serveur java magasin
			BeldeLix.Console.CommonControls.AdxFrmInstallation.InstallationType pmenu = BeldeLix.Console.CommonControls.AdxFrmInstallation.InstallationType.ITEM;
			// The dialog asks the controller for components through this delegate, so
			// _javaserverCtrl must be set before this handler runs.
			BeldeLix.Console.CommonControls.AdxFrmInstallation.GetItemComponentDelegate _GetItemComponentDelegate = new BeldeLix.Console.CommonControls.AdxFrmInstallation.GetItemComponentDelegate(_javaserverCtrl.GetItemComponentDelegate);
			// Only components of the SERVERJAVA family are offered. Cancel, or any result other
			// than OK, leaves everything unchanged.
			BeldeLix.Console.CommonControls.AdxFrmInstallation wfrmInstallation = new BeldeLix.Console.CommonControls.AdxFrmInstallation(pmenu, null, _GetItemComponentDelegate, new String[] { "SERVERJAVA" }, null, false, true, _cfgConfig);
			if (wfrmInstallation.ShowDialog() == DialogResult.OK)
			{
				BeldeLix.Console.AdxComponents.IAdxComponent pComponent = (BeldeLix.Console.AdxComponents.IAdxComponent) wfrmInstallation.SelectedObject;
				bool wContinued = false;
				// An existing name is overwritten only after the user answers Yes. No leaves
				// wContinued false, and nothing is saved.
				if (this.ModuleJavaServer.getJavaServerList().Contains(pComponent.Name))
				{
					if(MessageBox.Show(_consoleTextHelper.getText("errJavaServerIdentifiantExist"), 
						_consoleTextHelper.getText("titImportJavaServer"),
						MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
					{
						wContinued = true;
					}
				}
				else
				{
					wContinued = true;
				}
				if(wContinued)
				{
					string wIdName = pComponent.Name;
					// The component family becomes the type attribute of the stored document.
					string wType = pComponent.Family;
					string wLabel = "";
					// Only the configuration path from the component dictionary and the host name
					// are taken from the component. Label and comment start empty, so the caption
					// falls back to the name-on-host form.
					string wConfigPath =  pComponent.dictionnaryGet("component.serverjava.path");
					string wComment = "";
					string wServername = BeldeLix.Console.Comm.Client.Serveur.getFullHostName(pComponent.ServerName, _cfgConfig);
					
					//-> Initialisation d'un nouveau dataset magasin
					string wXmlJavaServer = 
						"<javaserver name=\"" + wIdName + "\" type=\"" + wType + "\">"
						+ "<label>" + wLabel + "</label>"
						+ "<comment>" + wComment + "</comment>"
						+ "<configpath>" + wConfigPath + "</configpath>"
						+ "<servername>" + wServername + "</servername>"
						+ "</javaserver>";
					XmlDocument pxmlJavaServerElt = new XmlDocument();
					
					// The document is assembled with the same shape that createElements reads. If
					// a value contains characters such as < or &, LoadXml throws here, before
					// anything has been saved.
					pxmlJavaServerElt.LoadXml(wXmlJavaServer);
					
					//-> Ajout du nouveau serveur java
					//--> Suppression dans la liste des magasins
					this.ModuleJavaServer.getJavaServerList().Remove(pComponent.Name);
					//--> Ajout dans la liste des magasins
					this.ModuleJavaServer.getJavaServerList().Add(pComponent.Name, pxmlJavaServerElt);
					// Remove before Add is needed because SortedList.Add throws on an existing
					// key. Remove on an absent key does nothing, so the same two calls handle both
					// new and overwritten servers. The list is saved right away, before the pane
					// is updated.
					this.ModuleJavaServer.saveJavaServers();
					//-> Suppression de l'objet dans la liste des objets du scopepane
					this._lstJavaServerElements.Remove(pComponent.Name);
					
					// Same caption rule as createElements. wLabel is empty here, so the else
					// branch is the one taken.
					string wText = string.Format("[ID : {0}]", wIdName);
					if((wLabel != null) && (wLabel != ""))
					{
						wText = wLabel + " " + wText;
					}
					else
					{
						wText = wIdName + " " + _consoleTextHelper.getText("motOn") + " "+ wServername + " " + wText;
					}
					// A new element replaces any earlier element of the same name, because the map
					// entry was removed just above.
					BeldeLix.Console.Modules.CModuleScopeElement wJavaServerElem =
						new BeldeLix.Console.Modules.CModuleScopeElement(wText, (Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "serverjava16.ico", _cfgConfig));
					wJavaServerElem.Select += new CancelEventHandler(elem_Select);
					wJavaServerElem.DoubleClick += new EventHandler(elem_DoubleClick);
					// As in createElements, the Tag is a separate copy of the saved document.
					XmlDocument wxmlJavaServerElt = new XmlDocument();
					wxmlJavaServerElt.LoadXml(pxmlJavaServerElt.OuterXml);
					wJavaServerElem.Tag = wxmlJavaServerElt;
					
					//-> Ajout de l'objet dans la liste des objets du scopepane
					this._lstJavaServerElements.Add(pComponent.Name, wJavaServerElem);
					
					//-> Récupération d'un tableau
					BeldeLix.Console.Modules.CModuleScopeElement[] wJavaServerElements = 
						new BeldeLix.Console.Modules.CModuleScopeElement[_lstJavaServerElements.Values.Count];
					// Values come out sorted by name, so the new server is placed in name order
					// rather than at the end.
					_lstJavaServerElements.Values.CopyTo(wJavaServerElements, 0);
					
					//-> Double click
					this.elem_DoubleClicked(wJavaServerElem);
					// Elements is assigned only after elem_DoubleClicked has run the unlock and
					// lock handover, selected the new element and loaded its configuration pane.
					// If that handover fails, the element is still added to the list but not
					// selected.
					this.Elements = wJavaServerElements;
				}
			}
		}
		
		/// <summary>
		/// Accès à la fonction de suppression d'un magasin
		/// </summary>
		public void DelJavaServer(object sender, System.EventArgs e)
		{
			// Removes the selected server from the module list, saves, and drops its element from
			// the pane.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			//-> Recuperation et stockage du Java Server selectionne
			BeldeLix.Console.Modules.IModuleScopeElement pElemSAD55 = this.getSelectedElement();
			// The short-circuit && calls setModulePanel(null) only when an element is selected. If
			// that call returns false, nothing is removed.
			if((pElemSAD55 != null) && (this._console.setModulePanel(null)))
			{
				// The name comes from the element's own XML copy and is used as the key for both
				// removals below.
				XmlDocument pXmlCurrentJavaServer = (XmlDocument)pElemSAD55.Tag;
				string wJavaServerIdName = pXmlCurrentJavaServer.DocumentElement.Attributes["name"].InnerText;

				//-> Mise a jour de la liste des serveurs java magasin
				this.ModuleJavaServer.getJavaServerList().Remove(wJavaServerIdName);
				// Saved immediately after the removal from the module list, before the pane
				// collections change.
				this.ModuleJavaServer.saveJavaServers();
				//-> Suppression de l'objet dans la liste des objets du scopepane
				this._lstJavaServerElements.Remove(wJavaServerIdName);
				//-> Récupération d'un tableau
				BeldeLix.Console.Modules.CModuleScopeElement[] wJavaServerElements = 
					new BeldeLix.Console.Modules.CModuleScopeElement[_lstJavaServerElements.Values.Count];
				_lstJavaServerElements.Values.CopyTo(wJavaServerElements, 0);
				// The removed element was the selection, so SelectedElement is cleared. initMenu
				// is not rerun here.
				this.SelectedElement = null;
				this.Elements = wJavaServerElements;
			}
		}
		
		/// <summary>
		/// Accès à la fonction de rafraichissement des magasins
		/// </summary>
		public void RefreshJavaServer(object sender, System.EventArgs e)
		{
			// Reloads the module list through loadJavaServers and rebuilds every element. It then
			// reloads whichever result pane a pushed toolbar button stands for, for the reselected
			// server.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			//-> Raffraichissement de la liste des serveurs java magasin
			((ModuleJavaServer)this.Module).loadJavaServers();
			//-> Raffraichissement des elements
			this.createElements();
			
			// Runs only when a selection existed before the rebuild and its name survived the
			// reload.
			if(this.SelectedElement != null)
			{
				// The Tag is the XML copy just made by createElements, so the pane is reloaded
				// from the reloaded data.
				XmlDocument pxmlJavaServer = (XmlDocument)this.getSelectedElement().Tag;
				BeldeLix.Console.Modules.IToolBarButton[] wToolBarButtons = this.ModuleJavaServer.ModuleToolBar;
				foreach(BeldeLix.Console.Modules.IToolBarButton wToolBarButton in wToolBarButtons)
				{
					if(wToolBarButton.Pushed)
					{
						// Pushed buttons are matched by caption against the texts initMenu gave
						// btnConfig, btnServices and btnPublications. No lock handover happens on
						// this path, and oldSelectedElement is left unchanged.
						if(wToolBarButton.Text == _consoleTextHelper.getText("btnConfig"))
						{
							this._javaserverCtrl.loadJavaServerResultPane(pxmlJavaServer);
						}
						else if(wToolBarButton.Text == _consoleTextHelper.getText("btnAdmin"))
						{
							this._javaserverCtrl.loadServicesResultPane(pxmlJavaServer);
						}
						else if(wToolBarButton.Text == _consoleTextHelper.getText("btnPublications"))
						{
							this._javaserverCtrl.loadPublicationsResultPane(pxmlJavaServer);
						}
					}
				}
			}
		}

		/// <summary>
		/// Accès à la fonction d'aide
		/// </summary>
		public void HelpJavaServer(object sender, System.EventArgs e)
		{
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// The help file is fetched as a HELP resource. A null result skips showing help
			// without any message.
			BeldeLix.Console.Resources.Help.HelpObject helpProvider = (BeldeLix.Console.Resources.Help.HelpObject)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			if(helpProvider != null)
			{
				// A new, unattached Button is passed as the control argument for showing the help
				// topic.
				helpProvider.ShowHelpTopic(new Button(), "CONSOLE/SRVJAVA.htm");
			}
		}
		/// <summary>
		/// Accès aux propriétés du serveur Java
		/// </summary>
		private void menuJavaServer_Clicked(object sender, System.EventArgs e)
		{
			// Opens the configuration view of the selected server in two steps. First, if a
			// different server is recorded in oldSelectedElement, AdxAdminUnLock is sent to it
			// over its own SadFsq connection. Then the selected server is connected, AdxAdminLock
			// is sent unless it is already the recorded one, and on success it becomes
			// oldSelectedElement and loadJavaServerResultPane is called. A connect or lock failure
			// on the selected server shows a message and returns before the pane is loaded.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// Decides whether the lock step shows a wait alert. It is set when no server is
			// recorded or when the recorded one is being released; reselecting the recorded server
			// leaves it false, since AdxAdminLock is skipped then.
			bool wEnableActiveDoSad = false;
			if(this.getSelectedElement() != null)
			{
				BeldeLix.Console.Modules.IModuleScopeElement pElemSAD55 = this.getSelectedElement();
				
				XmlDocument pJavaserverDoc = (XmlDocument)pElemSAD55.Tag;
				// The selected element's name attribute, compared as a string with the recorded
				// server's name.
				String pJavaserverIdName = pJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
				XmlDocument pOldJavaserverDoc = null;
				String poldJavaserverIdName = "";
				// poldJavaserverIdName stays empty when nothing is recorded, and the checks below
				// treat that as nothing to release.
				if(this.oldSelectedElement != null)
				{
					pOldJavaserverDoc = (XmlDocument)this.oldSelectedElement.Tag;
					poldJavaserverIdName = pOldJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
				}
				else
				{
					wEnableActiveDoSad = true;
				}
				//-> Si apres la dernière opération, l'état est differéent,
				//--> On désactive l'ancien
				if((poldJavaserverIdName != "") && (poldJavaserverIdName != pJavaserverIdName))
				{
					// Example: A is recorded and B is selected. A gets AdxAdminUnLock here, B gets
					// AdxAdminLock below, and oldSelectedElement ends as B. Selecting B again
					// finds matching names, so this block is skipped and the lock call is replaced
					// by CST_RESPONSE_OK.
					wEnableActiveDoSad = true;

					//-> Si l'element n'est pas NULL
					BeldeLix.Console.Comm.Client.Serveur pOldServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pOldJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					// The release step runs only when chargeServeur accepts the old server.
					// Otherwise it is skipped and the code goes straight to the selected server.
					if(this._javaserverCtrl.chargeServeur(pOldServeur, _cfgConfig))
					{
						//-> DEBUT AFFICHAGE PROGRESSION
						this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));

						string wStatus;
						BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pOldServeur, _cfgConfig);
						wStatus = pSadDo.connect();
						// A failed connect or unlock only reports and falls through.
						// oldSelectedElement then still points to the old server, and the selected
						// server is still processed below.
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
								_consoleTextHelper.getText("msgRecupPub"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							wStatus = _javaserverCtrl.AdxAdminUnLock(pOldJavaserverDoc, pSadDo);
							// The connection is closed right after AdxAdminUnLock, before its
							// status is checked.
							pSadDo.close();
							if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
							{
								//-> FIN AFFICHAGE PROGRESSION
								this._console.FastDialog.closeAlert();

								this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchUnLock"),
									MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								// The record is cleared only on a confirmed unlock.
								// poldJavaserverIdName still holds the old name, so the lock step
								// below still sees a different name and locks the new server.
								this.oldSelectedElement = null;
							}
						}
					}
				}
				
				// An empty name skips both the lock step and the pane load.
				if((pJavaserverIdName != null) && (pJavaserverIdName != ""))
				{
					BeldeLix.Console.Comm.Client.Serveur pServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if(this._javaserverCtrl.chargeServeur(pServeur, _cfgConfig))
					{
						//-> DEBUT AFFICHAGE PROGRESSION
						if(wEnableActiveDoSad)
						{
							this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
						}

						string wStatus;
						BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pServeur, _cfgConfig);
						// A new connection to the selected server is opened on every click. A
						// failure closes the alert, reports and returns, leaving
						// oldSelectedElement as the release step left it.
						wStatus = pSadDo.connect();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
								_consoleTextHelper.getText("msgRecupPub"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}

						//-> Si l'element n'est pas NULL
						if(pJavaserverIdName != poldJavaserverIdName)
						{
							// Names are compared rather than element objects, so an element
							// rebuilt for the same server, as after createElements, counts as
							// already locked.
							wStatus = _javaserverCtrl.AdxAdminLock(pJavaserverDoc, pSadDo);
						}
						else
						{
							wStatus = BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK;
						}
						
						// Closed before the status check, so the connection is released whether
						// the lock succeeded or not.
						pSadDo.close();

						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchLock"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}
						// Recorded only after the lock succeeded or was skipped, so the next open
						// and scopePaneUnload know which server to release.
						oldSelectedElement = pElemSAD55;
						XmlDocument pxmlJavaServer = (XmlDocument)this.getSelectedElement().Tag;
						// The pane is loaded from the selected element's Tag, the XML copy made by
						// createElements or NewJavaServer.
						this._javaserverCtrl.loadJavaServerResultPane(pxmlJavaServer);
					}
				}
			}
		}
		/// <summary>
		/// Accès aux services du serveur Java
		/// </summary>
		private void menuServices_Clicked(object sender, System.EventArgs e)
		{
			// Follows the same release-then-lock sequence as menuJavaServer_Clicked step for step,
			// but ends with loadServicesResultPane. The sequence is repeated in
			// menuJavaServer_Clicked, menuServices_Clicked, menuPublications_Clicked,
			// elem_DoubleClicked and elemFold_DoubleClicked, and the release part again in
			// scopePaneUnload, so a change to it must be made in each.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			bool wEnableActiveDoSad = false;
			if(this.getSelectedElement() != null)
			{
				BeldeLix.Console.Modules.IModuleScopeElement pElemSAD55 = this.getSelectedElement();
				
				XmlDocument pJavaserverDoc = (XmlDocument)pElemSAD55.Tag;
				String pJavaserverIdName = pJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
				XmlDocument pOldJavaserverDoc = null;
				String poldJavaserverIdName = "";
				if(this.oldSelectedElement != null)
				{
					pOldJavaserverDoc = (XmlDocument)this.oldSelectedElement.Tag;
					poldJavaserverIdName = pOldJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
				}
				else
				{
					// No server is recorded, so the lock step will show its wait alert.
					wEnableActiveDoSad = true;
				}
				//-> Si apres la dernière opération, l'état est differéent,
				//--> On désactive l'ancien
				if((poldJavaserverIdName != "") && (poldJavaserverIdName != pJavaserverIdName))
				{
					// A different server is recorded: it is released first, and the lock step also
					// shows an alert.
					wEnableActiveDoSad = true;

					//-> Si l'element n'est pas NULL
					BeldeLix.Console.Comm.Client.Serveur pOldServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pOldJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if(this._javaserverCtrl.chargeServeur(pOldServeur, _cfgConfig))
					{
						//-> DEBUT AFFICHAGE PROGRESSION
						this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));

						string wStatus;
						BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pOldServeur, _cfgConfig);
						wStatus = pSadDo.connect();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
								_consoleTextHelper.getText("msgRecupPub"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							wStatus = _javaserverCtrl.AdxAdminUnLock(pOldJavaserverDoc, pSadDo);
							pSadDo.close();
							if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
							{
								//-> FIN AFFICHAGE PROGRESSION
								this._console.FastDialog.closeAlert();

								this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchUnLock"),
									MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								// The record is cleared only on a confirmed unlock; the old name
								// remains in poldJavaserverIdName for the lock decision below.
								this.oldSelectedElement = null;
							}
						}
					}
				}
				
				if((pJavaserverIdName != null) && (pJavaserverIdName != ""))
				{
					BeldeLix.Console.Comm.Client.Serveur pServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if(this._javaserverCtrl.chargeServeur(pServeur, _cfgConfig))
					{
						//-> DEBUT AFFICHAGE PROGRESSION
						if(wEnableActiveDoSad)
						{
							this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
						}

						string wStatus;
						BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pServeur, _cfgConfig);
						wStatus = pSadDo.connect();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
								_consoleTextHelper.getText("msgRecupPub"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}

						//-> Si l'element n'est pas NULL
						if(pJavaserverIdName != poldJavaserverIdName)
						{
							wStatus = _javaserverCtrl.AdxAdminLock(pJavaserverDoc, pSadDo);
						}
						else
						{
							// The selected server is already the recorded one, so AdxAdminLock is
							// skipped and treated as success.
							wStatus = BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK;
						}
						pSadDo.close();

						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(wStatus,
								_consoleTextHelper.getText("msgCommandLaunchLock"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}
						// The element is recorded only once the lock step has succeeded; then the
						// services pane is loaded from the selection's Tag.
						oldSelectedElement = pElemSAD55;
						XmlDocument pxmlJavaServer = (XmlDocument)this.getSelectedElement().Tag;
						this._javaserverCtrl.loadServicesResultPane(pxmlJavaServer);
					}
				}
			}
		}
		/// <summary>
		/// Accès aux publications du serveur Java
		/// </summary>
		private void menuPublications_Clicked(object sender, System.EventArgs e)
		{
			// Same handover as the other two menu handlers, ending with loadPublicationsResultPane
			// for the selected server.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			bool wEnableActiveDoSad = false;
			if(this.getSelectedElement() != null)
			{
				BeldeLix.Console.Modules.IModuleScopeElement pElemSAD55 = this.getSelectedElement();
				
				XmlDocument pJavaserverDoc = (XmlDocument)pElemSAD55.Tag;
				String pJavaserverIdName = pJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
				XmlDocument poldJavaserverDoc = null;
				String poldJavaserverIdName = "";
				if(this.oldSelectedElement != null)
				{
					poldJavaserverDoc = (XmlDocument)this.oldSelectedElement.Tag;
					poldJavaserverIdName = poldJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
				}
				else
				{
					wEnableActiveDoSad = true;
				}
				//-> Si apres la dernière opération, l'état est differéent,
				//--> On désactive l'ancien
				if((poldJavaserverIdName != "") && (poldJavaserverIdName != pJavaserverIdName))
				{
					wEnableActiveDoSad = true;

					//-> Si l'element n'est pas NULL
					BeldeLix.Console.Comm.Client.Serveur pOldServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(poldJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if(this._javaserverCtrl.chargeServeur(pOldServeur, _cfgConfig))
					{
						//-> DEBUT AFFICHAGE PROGRESSION
						this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));

						string wStatus;
						BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pOldServeur, _cfgConfig);
						wStatus = pSadDo.connect();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
								_consoleTextHelper.getText("msgRecupPub"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							wStatus = _javaserverCtrl.AdxAdminUnLock(poldJavaserverDoc, pSadDo);
							pSadDo.close();
							if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
							{
								//-> FIN AFFICHAGE PROGRESSION
								this._console.FastDialog.closeAlert();

								this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchUnLock"),
									MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								// The record is cleared only on a confirmed unlock; the old name
								// stays in poldJavaserverIdName, so the selected server is still
								// locked below.
								oldSelectedElement = null;
							}
						}
					}
				}
				
				if((pJavaserverIdName != null) && (pJavaserverIdName != ""))
				{
					BeldeLix.Console.Comm.Client.Serveur pServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if(this._javaserverCtrl.chargeServeur(pServeur, _cfgConfig))
					{
						//-> DEBUT AFFICHAGE PROGRESSION
						if(wEnableActiveDoSad)
						{
							this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
						}

						string wStatus;
						BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pServeur, _cfgConfig);
						wStatus = pSadDo.connect();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
								_consoleTextHelper.getText("msgRecupPub"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}

						//-> Si l'element n'est pas NULL
						if(pJavaserverIdName != poldJavaserverIdName)
						{
							wStatus = _javaserverCtrl.AdxAdminLock(pJavaserverDoc, pSadDo);
						}
						else
						{
							wStatus = BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK;
						}
						pSadDo.close();

						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{

							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(wStatus,
								_consoleTextHelper.getText("msgCommandLaunchLock"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}
						// The selected element becomes the recorded one before its publications
						// pane is loaded.
						this.oldSelectedElement = pElemSAD55;
						XmlDocument pxmlJavaserverDoc = (XmlDocument)this.getSelectedElement().Tag;
						this._javaserverCtrl.loadPublicationsResultPane(pxmlJavaserverDoc);
					}
				}
			}
		}

		/// <summary>
		/// Permet la selection d'un element de l'arbre
		/// </summary>
		private void elem_DoubleClick(object sender, System.EventArgs e)
		{
			// Event entry point. The sender is cast to IModuleScopeElement, which the elements
			// built in createElements and NewJavaServer satisfy, since they subscribe here.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			this.elem_DoubleClicked((BeldeLix.Console.Modules.IModuleScopeElement)sender);
		}
		/// <summary>
		/// Handover used by double-click and by NewJavaServer. It acts on pElem rather than on the
		/// current selection, always shows the wait alert for the lock step, and on success selects
		/// pElem through elem_Selectionned before loading the configuration pane.
		/// </summary>
		private void elem_DoubleClicked(BeldeLix.Console.Modules.IModuleScopeElement pElem)
		{
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if(log.IsDebugEnabled) log.Debug("[" + "pElem=\""  + pElem + "\"]");
			
			XmlDocument pJavaserverDoc = ((XmlDocument)pElem.Tag);
			String pJavaserverIdName = pJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
			XmlDocument pOldJavaserverDoc = null;
			String poldJavaserverIdName = "";
			// No alert flag is kept here, unlike in the menu handlers.
			if(this.oldSelectedElement != null)
			{
				pOldJavaserverDoc = (XmlDocument)this.oldSelectedElement.Tag;
				poldJavaserverIdName = pOldJavaserverDoc.DocumentElement.Attributes["name"].InnerText;

			}
			//-> Si apres la dernière opération, l'état est differéent,
			//--> On désactive l'ancien
			if((poldJavaserverIdName != "") &&
				(poldJavaserverIdName != pJavaserverIdName))
			{
				//-> Si l'element n'est pas NULL
				BeldeLix.Console.Comm.Client.Serveur pOldServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pOldJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				// Release of the recorded server works as in the menu handlers: failures report
				// and continue to the lock step.
				if(this._javaserverCtrl.chargeServeur(pOldServeur, _cfgConfig))
				{
					//-> DEBUT AFFICHAGE PROGRESSION
					this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));

					string wStatus;
					BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pOldServeur, _cfgConfig);
					wStatus = pSadDo.connect();
					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{

						//-> FIN AFFICHAGE PROGRESSION
						this._console.FastDialog.closeAlert();

						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
							_consoleTextHelper.getText("msgRecupPub"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
					{
						wStatus = _javaserverCtrl.AdxAdminUnLock(pOldJavaserverDoc, pSadDo);
						pSadDo.close();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{
							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchUnLock"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							oldSelectedElement = null;
						}
					}
				}
			}
			
			if((pJavaserverIdName != null) && (pJavaserverIdName != ""))
			{
				BeldeLix.Console.Comm.Client.Serveur pServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				if(this._javaserverCtrl.chargeServeur(pServeur, _cfgConfig))
				{
					//-> DEBUT AFFICHAGE PROGRESSION
					this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));

					string wStatus;
					BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pServeur, _cfgConfig);
					wStatus = pSadDo.connect();
					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{

						//-> FIN AFFICHAGE PROGRESSION
						this._console.FastDialog.closeAlert();

						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
							_consoleTextHelper.getText("msgRecupPub"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}

					//-> Si l'element n'est pas NULL
					if(pJavaserverIdName != poldJavaserverIdName)
					{
						wStatus = _javaserverCtrl.AdxAdminLock(pJavaserverDoc, pSadDo);
					}
					else
					{
						wStatus = BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK;
					}
					pSadDo.close();

					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{

						//-> FIN AFFICHAGE PROGRESSION
						this._console.FastDialog.closeAlert();

						this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
						MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchLock"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}
					// Reached only after AdxAdminLock succeeded or was skipped. On any failure
					// above, the method has already returned and the selection is unchanged.
					this.oldSelectedElement = pElem;
					
					// Selecting here rebuilds the menus, so the view buttons appear for the newly
					// opened server.
					this.elem_Selectionned(pElem);

					//-> ON ATTACHE LES DATA AU LE SCOPE PANEL - DEBUT CHARGEMENT DETAILS
					this._javaserverCtrl.loadJavaServerResultPane((XmlDocument)pElem.Tag);
				}
			}
			
		}
		/// <summary>
		/// Permet la selection d'un element de l'arbre
		/// </summary>
		private void elem_Select(object sender, CancelEventArgs e)
		{
			// Select event entry point. The CancelEventArgs is not touched, so this handler does
			// not cancel the selection.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			this.elem_Selectionned((BeldeLix.Console.Modules.IModuleScopeElement)sender);
		}
		private void elem_Selectionned(BeldeLix.Console.Modules.IModuleScopeElement pElem)
		{
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if(log.IsDebugEnabled) log.Debug("[" + "pElem=\""  + pElem + "\"]");
			
			// Only the selection and the menus change here. No server call is made, so a single
			// click does not move the lock.
			this.SelectedElement = pElem;
			initMenu();
		}

		/// <summary>
		/// Permet la selection d'un element de l'arbre
		/// </summary>
		private void elemFold_DoubleClick(object sender, System.EventArgs e)
		{
			// Double-click on a solution child created by loadJavaServer. The child's Tag is the
			// server document passed to loadJavaServer, and all sibling children share it.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			this.elemFold_DoubleClicked((BeldeLix.Console.Modules.IModuleScopeElement)sender);
		}

		/// <summary>
		/// Same handover as elem_DoubleClicked, applied to the server document held by a solution
		/// child, and ending with loadPublicationsResultPane. Every child of one server carries
		/// that same document, so double-clicking siblings in turn finds the same name and skips
		/// AdxAdminLock.
		/// </summary>
		private void elemFold_DoubleClicked(BeldeLix.Console.Modules.IModuleScopeElement pElem)
		{
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if(log.IsDebugEnabled) log.Debug("[" + "pElem=\""  + pElem + "\"]");
			
			// The name attribute and the servername child are read from the root of the document
			// stored on the child, so that document must hold them directly under its root.
			XmlDocument pxmlJavaserverDoc = ((XmlDocument)pElem.Tag);
			String wJavaserverIdName = pxmlJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
			XmlDocument pOldJavaserverDoc = null;
			String poldJavaserverIdName = "";
			if(this.oldSelectedElement != null)
			{
				pOldJavaserverDoc = (XmlDocument)this.oldSelectedElement.Tag;
				poldJavaserverIdName = pOldJavaserverDoc.DocumentElement.Attributes["name"].InnerText;
			}
			//-> Si apres la dernière opération, l'état est differéent,
			//--> On désactive l'ancien
			if((poldJavaserverIdName != "") &&
				(poldJavaserverIdName != wJavaserverIdName))
			{
				//-> Si l'element n'est pas NULL
				BeldeLix.Console.Comm.Client.Serveur pOldServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pOldJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				if(this._javaserverCtrl.chargeServeur(pOldServeur, _cfgConfig))
				{
					//-> DEBUT AFFICHAGE PROGRESSION
					this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));

					string wStatus;
					BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pOldServeur, _cfgConfig);
					wStatus = pSadDo.connect();
					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{

						//-> FIN AFFICHAGE PROGRESSION
						this._console.FastDialog.closeAlert();

						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
							_consoleTextHelper.getText("msgRecupPub"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
					{
						wStatus = _javaserverCtrl.AdxAdminUnLock(pOldJavaserverDoc, pSadDo);
						pSadDo.close();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{
							//-> FIN AFFICHAGE PROGRESSION
							this._console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchUnLock"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							oldSelectedElement = null;
						}
					}
				}
			}
			
			if((wJavaserverIdName != null) && (wJavaserverIdName != ""))
			{
				BeldeLix.Console.Comm.Client.Serveur pServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pxmlJavaserverDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				// The wait alert is shown unconditionally, as in elem_DoubleClicked.
				if(this._javaserverCtrl.chargeServeur(pServeur, _cfgConfig))
				{
					//-> DEBUT AFFICHAGE PROGRESSION
					this._console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));

					string wStatus;
					BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pServeur, _cfgConfig);
					wStatus = pSadDo.connect();
					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{

						//-> FIN AFFICHAGE PROGRESSION
						this._console.FastDialog.closeAlert();

						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
							_consoleTextHelper.getText("msgRecupPub"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}

					//-> Si l'element n'est pas NULL
					if(wJavaserverIdName != poldJavaserverIdName)
					{
						wStatus = _javaserverCtrl.AdxAdminLock(pxmlJavaserverDoc, pSadDo);
					}
					else
					{
						wStatus = BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK;
					}
					pSadDo.close();

					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{

						//-> FIN AFFICHAGE PROGRESSION
						this._console.FastDialog.closeAlert();

						this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchLock");
						MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchLock"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}
					this.oldSelectedElement = pElem;
					// The solution child becomes the selection, so initMenu builds the menus as it
					// does for any selected element.
					this.elem_Selectionned(pElem);

					//-> ON ATTACHE LES DATA AU LE SCOPE PANEL - DEBUT CHARGEMENT DETAILS
					this._javaserverCtrl.loadPublicationsResultPane((XmlDocument)pElem.Tag);
				}
			}
			
		}
		/// <summary>
		/// Permet la selection d'un element de l'arbre
		/// </summary>
		private void elemFold_Select(object sender, CancelEventArgs e)
		{
			// Select event for solution children; it only sets the selection and rebuilds the
			// menus.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			this.elemFold_Selectionned((BeldeLix.Console.Modules.IModuleScopeElement)sender);
		}
		/// <summary>
		/// Sets the selection and rebuilds the menus without any server call.
		/// </summary>
		private void elemFold_Selectionned(BeldeLix.Console.Modules.IModuleScopeElement pElem)
		{
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if(log.IsDebugEnabled) log.Debug("[" + "pElem=\""  + pElem + "\"]");
			
			this.SelectedElement = pElem;
			initMenu();
		}
		/// <summary>
		/// Charge un serveur Java
		/// </summary>
		public bool loadJavaServer(XmlDocument pxmlJavaServer)
		{
			// Loads one server through the controller, fetches its solution list from a cached
			// getx3world node or a remote AdxAdminRequest, and attaches one child element per
			// solution under the matching server element. It returns false only when the
			// controller's loadJavaServer fails; every later failure is either reported or
			// swallowed, and the method returns true.
			if(log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if(log.IsDebugEnabled) log.Debug("[" + "pxmlJavaServer=\""  + pxmlJavaServer + "\"]");
			
			// The controller's own load must succeed first; otherwise nothing in the pane changes.
			if(!this._javaserverCtrl.loadJavaServer(pxmlJavaServer))
			{
				return false;
			}
			
			// Any exception in this block, such as a missing node in the document or in a solution
			// entry, is caught and discarded, and the method still returns true.
			try
			{
				//-> Chargement... Chargement des solutions du serveur JavaServer pour les publications
				BeldeLix.Console.Comm.Client.Serveur pServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pxmlJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.servername").InnerText, _cfgConfig);
				// The host is read from module/component.serverjava.servername, a different path
				// from the servername child used by the handover methods, so pxmlJavaServer must
				// contain that node.
				if(this._javaserverCtrl.chargeServeur(pServeur, _cfgConfig))
				{
					string wStatus;
					BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pServeur, _cfgConfig);
					wStatus = pSadDo.connect();
					// A connect failure only reports. No alert has been opened yet on this path,
					// and true is still returned.
					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{
						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
							_consoleTextHelper.getText("msgRecupPub"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
					{
						// The wait alert opened here is closed at the end of this block on both
						// the success and error paths.
						this.Console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgRecupPub"));

						//-> Recuperation de la liste des solutions
						XmlDocument pxmlResult = null;
						// Cache check: if an earlier call stored a getx3world node, its x3webadmin
						// child is copied into a standalone document and no request is sent. The
						// status is set to the same "OK" that the test below expects.
						if(pxmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") != null)
						{
							pxmlResult = new XmlDocument();
							pxmlResult.AppendChild(pxmlResult.ImportNode(pxmlJavaServer.DocumentElement.SelectSingleNode("./getx3world/x3webadmin"), true));
							wStatus = "OK";
						}
						else
						{
							// Otherwise the controller builds a getx3world request for this
							// document and sends it over the open connection, filling pxmlResult
							// through the out parameter.
							wStatus = this._javaserverCtrl.AdxAdminRequest(pxmlJavaServer, pSadDo, _javaserverCtrl.getXmlRequest(pxmlJavaServer, "getx3world"), out pxmlResult);
						}
						// Success here means the literal "OK", which both the cached path and the
						// request path must produce.
						if(wStatus == "OK")
						{
							// The first successful fetch stores the reply under a new getx3world
							// element in pxmlJavaServer itself, so a later call on the same
							// document takes the cache path above.
							if(pxmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") == null)
							{
								XmlNode pnewChild = pxmlJavaServer.CreateElement("getx3world");
								pnewChild.AppendChild(pxmlJavaServer.ImportNode(pxmlResult.DocumentElement, true));
								pxmlJavaServer.DocumentElement.AppendChild(pnewChild);
							}

							// Each solution node under reply/data/solutions becomes one child
							// element; the console's own solution list is fetched once for
							// comparison.
							XmlNodeList wSolutions = pxmlResult.SelectNodes("/x3webadmin/reply/data/solutions/solution");
							//-> RECUPERATION DES SOLUTIONS
							BeldeLix.Console.AdxComponents.CAdxSolutionList solutionList = (BeldeLix.Console.AdxComponents.CAdxSolutionList)BeldeLix.Console.ModulesCommons.ModuleCtrl.getSolutionListDelegate();
							
							// When there are no solutions, the server element's children are set
							// to null instead.
							if(wSolutions.Count > 0)
							{
								SortedList lstSolutions = new SortedList();
								foreach (XmlNode wOneSolution in wSolutions)
								{
									// The solution id is the name attribute when present,
									// otherwise the id attribute. A node with neither makes the
									// access throw into the catch.
									string wIdSolution = "";
									if (wOneSolution.Attributes["name"] != null)
									{
										wIdSolution = wOneSolution.Attributes["name"].InnerText;
									}
									else
									{
										wIdSolution = wOneSolution.Attributes["id"].InnerText;
									}
									string wText = "";

									// The same wait alert text is shown again for each solution.
									this.Console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgRecupPub"));

									BeldeLix.Console.Modules.CModuleScopeElement wSolutionElem =
										new BeldeLix.Console.Modules.CModuleScopeElement();
									wSolutionElem.DoubleClick += new EventHandler(elemFold_DoubleClick);
									wSolutionElem.Select += new CancelEventHandler(elemFold_Select);
									// Children share pxmlJavaServer itself, not a copy, and
									// subscribe to the elemFold handlers, which open the
									// publications pane.
									wSolutionElem.Tag = pxmlJavaServer;
									string wIdServer = "";
									string wCurrentIdServer = "";
									// The solution's host comes from its servername child, or
									// otherwise from the host id of the connexion marked
									// applisrv='yes'. In both cases it is expanded with
									// getFullHostName before comparison.
									if (wOneSolution.SelectSingleNode("./servername") != null)
									{
										wCurrentIdServer = BeldeLix.Console.Comm.Client.Serveur.getFullHostName(wOneSolution.SelectSingleNode("./servername").InnerText, _cfgConfig);
									}
									else
									{
										wCurrentIdServer = BeldeLix.Console.Comm.Client.Serveur.getFullHostName(
											wOneSolution.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText, _cfgConfig);
									}
									// wIdServer is filled only when the console's solution list
									// has this id registered on the same host; otherwise it stays
									// empty.
									if(solutionList.Contains(wIdSolution) && (((BeldeLix.Console.AdxComponents.IAdxSolution)solutionList[wIdSolution]).Server == wCurrentIdServer))
									{
										wIdServer = ((BeldeLix.Console.AdxComponents.IAdxSolution)solutionList[wIdSolution]).Server;
									}
									// Example: the list holds S1 on host h1. If the reply lists S1
									// on h1, the caption uses the list's label and name plus the
									// product icon. If the reply lists S1 on h2, or an unknown S2,
									// the caption is just the bracketed id and the appliverrou16
									// icon is used.
									if(wIdServer == wCurrentIdServer)
									{
										BeldeLix.Console.AdxComponents.IAdxSolution pSolution1 = null;
										if (wOneSolution.Attributes["name"] != null)
										{
											pSolution1 = (BeldeLix.Console.AdxComponents.IAdxSolution)solutionList[wOneSolution.Attributes["name"].InnerText];
										}
										else
										{
											pSolution1 = (BeldeLix.Console.AdxComponents.IAdxSolution)solutionList[wOneSolution.Attributes["id"].InnerText];
										}
										if((pSolution1.Label != null) && (pSolution1.Label != ""))
										{
											wText = pSolution1.Label + " - [ID:" + pSolution1.Name + "]";
										}
										else
										{
											wText = "[ID:" + pSolution1.Name + "]";
										}
										wSolutionElem.ElementIcon = BeldeLix.Console.ModulesCommons.ModuleCtrl.getProductIcon(pSolution1.Type, true, this._cfgConfig);
										wSolutionElem.ElementText = wText;
									}
									else
									{
										wText = "[ID:" + wIdSolution + "]";
										wSolutionElem.ElementIcon = (Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig);
										wSolutionElem.ElementText = wText;
									}
									// Children are keyed by solution id, so they come out sorted
									// by id. A repeated id makes Add throw into the catch, and the
									// children are then left unassigned.
									lstSolutions.Add(wIdSolution, wSolutionElem);
								}

								ArrayList lstArray = new ArrayList(lstSolutions.Values);
								// The parent is found by module/@name, which must match the key
								// used by createElements or NewJavaServer. Otherwise the lookup
								// returns null and the Childs assignment throws into the catch.
								BeldeLix.Console.Modules.CModuleScopeElement pOldJavaserver = (BeldeLix.Console.Modules.CModuleScopeElement) this._lstJavaServerElements[pxmlJavaServer.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText];
								pOldJavaserver.Childs = (BeldeLix.Console.Modules.CModuleScopeElement[]) lstArray.ToArray(typeof(BeldeLix.Console.Modules.CModuleScopeElement));
								pOldJavaserver.Expanded = true;
							}
							else
							{
								BeldeLix.Console.Modules.CModuleScopeElement pOldJavaserver = (BeldeLix.Console.Modules.CModuleScopeElement) this._lstJavaServerElements[pxmlJavaServer.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText];
								pOldJavaserver.Childs = (BeldeLix.Console.Modules.CModuleScopeElement[]) null;
							}
							//-> RECUPERATION DES SOLUTIONS - FIN
							//-> Mise a jour des entrees de menus
							ArrayList lstArray2 = new ArrayList(this._lstJavaServerElements.Values);
							// Elements is reassigned from the map after the children change, in
							// server-name order.
							this.Elements = (BeldeLix.Console.Modules.CModuleScopeElement[]) lstArray2.ToArray(typeof(BeldeLix.Console.Modules.CModuleScopeElement));
						}
						else
						{
							// On a failed fetch, the alert is closed before the error box; the
							// closeAlert after this if/else runs as well.
							this.Console.FastDialog.closeAlert();
							MessageBox.Show(
								_consoleTextHelper.getText("errLoadPubs") + "\r\n" + wStatus,
								_consoleTextHelper.getText("errCommandLaunch"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
						}

						this.Console.FastDialog.closeAlert();
						// The connection is closed last, after the alert.
						pSadDo.close();
					}
				}

			}
			catch(Exception) { }
			
			// Reached after success and after any reported or swallowed failure past the
			// controller load.
			return true;
		}
		
		/// <summary>
		/// Action supplémentaire a faire avant de décharger le panneau!
		/// </summary>
		/// <returns>true si on doit décharger le panneau, false ne fait pas le déchargement</returns>
		public override bool scopePaneUnload()
		{
			// Runs before the pane is unloaded. If a server is recorded in oldSelectedElement,
			// AdxAdminUnLock is sent to it over a new connection, and the record is cleared on
			// success. Failures are reported, but the method returns true whenever it completes,
			// so a failed unlock does not stop the unload.
			XmlDocument pOldNetsadDoc = null;
			String pOldIdName = "";
			if(this.oldSelectedElement != null)
			{
				pOldNetsadDoc = (XmlDocument)this.oldSelectedElement.Tag;
				pOldIdName = pOldNetsadDoc.DocumentElement.Attributes["name"].InnerText;

			}
			//-> Si l'element n'est pas NULL
			if(pOldIdName != "")
			{
				// The host comes from the recorded element's servername child. If chargeServeur
				// refuses it, nothing is sent and the record stays set.
				BeldeLix.Console.Comm.Client.Serveur pServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(pOldNetsadDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				if(this._javaserverCtrl.chargeServeur(pServeur, _cfgConfig))
				{
					//-> DEBUT AFFICHAGE PROGRESSION
					this.Console.FastDialog.alert(BeldeLix.Console.Modules.IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));

					string wStatus;
					BeldeLix.Console.Comm.Client.SadFsq pSadDo = new BeldeLix.Console.Comm.Client.SadFsq(pServeur, _cfgConfig);
					wStatus = pSadDo.connect();
					if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
					{

						//-> FIN AFFICHAGE PROGRESSION
						this.Console.FastDialog.closeAlert();

						this.Console.StatusText = _consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(_consoleTextHelper.getText("errConnectEchec") + "\r\n" + wStatus,
							_consoleTextHelper.getText("msgRecupPub"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
					{
						wStatus = _javaserverCtrl.AdxAdminUnLock(pOldNetsadDoc, pSadDo);
						pSadDo.close();
						if(wStatus != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
						{
							//-> FIN AFFICHAGE PROGRESSION
							this.Console.FastDialog.closeAlert();

							this.Console.StatusText = _consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(wStatus, _consoleTextHelper.getText("msgCommandLaunchUnLock"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							// Only a confirmed unlock clears the record.
							oldSelectedElement = null;
						}
					}
				}
			}
			

			// true lets the unload proceed whatever the outcome of the unlock above.
			return true;
		}
		
	}
	
}
