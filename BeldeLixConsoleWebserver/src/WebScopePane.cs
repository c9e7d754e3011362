/*
 * Shows the configured web servers as scope elements, rebuilds the module menu and toolbars
 * depending on whether a server is selected, and hands a lock from one remote server to the next.
 * The saved list is held by ModuleWebServer (getWebServerList, saveWebs, loadWebs), and
 * _lstWebElements mirrors it as scope elements keyed by each document's name attribute. Opening a
 * view on a server first releases, through WebCtrl, the lock held on the server recorded in
 * oldSelectedElement. It then locks the new server over a fresh SadFsq connection and asks WebCtrl
 * to load the matching result pane; scopePaneUnload releases whatever lock is still recorded.
 * loadWebServer fetches the getx3world reply for a server and hangs its solutions and folders
 * under that server's element. Set Module or ModuleWebServer first, because its setter runs
 * initMenu, and set WebCtrl before any handler can fire, because the handlers call _webCtrl
 * without checking it.
 */
#region Imports
using System;
using System.Drawing;
using System.Xml;
using System.Windows.Forms;
using System.Collections;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Traces;
#endregion Imports

namespace BeldeLix.Console.Webserver
{
	/// <summary>
	/// Page d'affichage de module de gestion des serveurs web
	/// </summary>
	public class WebScopePane : CModuleScopePane
	{
		#region Variables privées
		/// <summary>
		/// Configuration de la console
		/// </summary>
		private Config _cfgConfig;
		/// <summary>
		/// Classe d'agrégation de la classe des messages
		/// </summary>
		private IText _consoleTextHelper;
		/// <summary>
		/// Classe d'agrégation de la classe de tracing
		/// </summary>
		private ITrace _consoleTraceHelper;
		/// <summary>
		/// Liste des elements de module
		/// </summary>
		private System.Collections.SortedList _lstWebElements = new System.Collections.SortedList();
		/// <summary>
		/// Contrôleur des serveurs web
		/// </summary>
		private WebCtrl _webCtrl;
		/// <summary>
		/// Ancien élément selectionné
		/// </summary>
		private IModuleScopeElement oldSelectedElement;
		/// <summary>
		/// Log
		/// </summary>
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
		#endregion Variables privées
		#region Constructeur
		/// <summary>
		/// CSTR
		/// </summary>
		public WebScopePane(Config pConfig)
		{
			// The constructor only captures configuration-derived helpers. The module, the WebCtrl
			// controller and the menus are attached later through the properties.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pConfig=\"" + pConfig.CONFIGNAME + "\"]");

			_cfgConfig = pConfig;
			// Every label, tooltip and message in this class is looked up by key through this
			// helper, so the keys used below must exist in the text resources for the
			// configuration.
			_consoleTextHelper = RessourceHelper.getText(_cfgConfig);
			_consoleTraceHelper = pConfig.MODULETRACE;
		}
		#endregion Constructeur
		#region Propriétés
		/// <summary>
		/// Module
		/// </summary>
		public override IModule Module
		{
			set
			{
				// Assigning the module immediately rebuilds the menu and toolbars. Any code that
				// swaps modules therefore gets a fresh menu without calling initMenu itself.
				if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");

				// Store the module before initMenu runs, because initMenu reads the module's text
				// and casts it back through the ModuleWebServer property.
				base.Module = value;
				// initMenu writes ModuleToolBar and ModuleMenu on the ModuleWebServer cast, so a
				// module of any other IModule type throws an InvalidCastException at this point.
				this.initMenu();
			}
			get
			{
				if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
				// Returns whatever the base class holds; this override adds only logging on the
				// read side.
				return base.Module;
			}
		}

		/// <summary>
		/// Module ADOX Web Server
		/// </summary>
		public ModuleWebServer ModuleWebServer
		{
			set
			{
				if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");

				// Routes through the Module setter rather than the base, so setting
				// ModuleWebServer also triggers initMenu.
				this.Module = (IModule)value;
			}
			get
			{
				if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
				// Explicit cast: a null module comes back as null, and a module of another type
				// throws InvalidCastException.
				return (ModuleWebServer)this.Module;
			}
		}
		/// <summary>
		/// Contrôleur des serveurs web
		/// </summary>
		public virtual WebCtrl WebCtrl
		{
			set
			{
				if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");

				// A plain store with no menu rebuild. Every lock, unlock and pane-loading call in
				// this class goes through this controller, so it must be set before the first
				// click.
				_webCtrl = value;
			}
			get
			{
				if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
				return _webCtrl;
			}
		}
		#endregion Propriétés
		#region Méthodes
		/// <summary>
		/// Initialisation du menu
		/// </summary>
		public void initMenu ()
		{
			// Builds the whole menu and toolbar set from scratch on each call. It is called again
			// on each selection change, so the entries always reflect the current selection rather
			// than accumulating.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// MENUS CONTEXTUELS
			// Création de la barre de menu contextuelle du Scope : Premier niveau commun
			CToolBarButton btnWebNew = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web16new.ico", this._cfgConfig), new EventHandler(this.NewWebServer));
			// Buttons come in 16- and 32-pixel pairs sharing the same handlers. The small ones end
			// up in ScopeSmallToolBar and the large ones in the module toolbar.
			btnWebNew.ToolTipText = this._consoleTextHelper.getText("tipAddWeb");
			btnWebNew.Text = this._consoleTextHelper.getText("btnAddWeb");
			CToolBarButton btnWebDel = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web16del.ico", this._cfgConfig), new EventHandler(this.DelWebServer));
			btnWebDel.ToolTipText = this._consoleTextHelper.getText("tipDelWeb");
			btnWebDel.Text = this._consoleTextHelper.getText("btnDelWeb");
			CToolBarButton btnWebNewBig = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web32new.ico", this._cfgConfig), new EventHandler(this.NewWebServer));
			btnWebNewBig.ToolTipText = this._consoleTextHelper.getText("tipAddWeb");
			btnWebNewBig.Text = this._consoleTextHelper.getText("btnAddWeb");
			CToolBarButton btnWebDelBig = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web32del.ico", this._cfgConfig), new EventHandler(this.DelWebServer));
			btnWebDelBig.ToolTipText = this._consoleTextHelper.getText("tipDelWeb");
			btnWebDelBig.Text = this._consoleTextHelper.getText("btnDelWeb");
			// The same separator instance is placed in the module toolbar and the small toolbar,
			// and _separatorButton2 likewise appears in both arrays when nothing is selected.
			CToolBarButton _separatorButton = new CToolBarButton();
			_separatorButton.Separator = true;
			CToolBarButton btnWebRefresh = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig), new EventHandler(this.RefreshWebServer));
			btnWebRefresh.ToolTipText = this._consoleTextHelper.getText("tipRefreshWeb");
			CToolBarButton _separatorButton2 = new CToolBarButton();
			_separatorButton2.Separator = true;
			CToolBarButton btnWebHelp = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", this._cfgConfig), new EventHandler(this.HelpWebServer));
			btnWebHelp.ToolTipText = this._consoleTextHelper.getText("tipHelpWeb");

			// The menu entries mirror the add, delete and refresh buttons and reuse their
			// handlers.
			CMenuEntry mnuNewWeb = new CMenuEntry(_consoleTextHelper.getText("mnuNewWeb"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web16new.ico", this._cfgConfig), new EventHandler(this.NewWebServer));
			CMenuEntry mnuDelWeb = new CMenuEntry(_consoleTextHelper.getText("mnuSupprWeb"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web16del.ico", this._cfgConfig), new EventHandler(this.DelWebServer));
			CMenuEntry mnuSepar = new CMenuEntry ();
			mnuSepar.Separator = true;
			CMenuEntry mnuWebRefresh = new CMenuEntry(_consoleTextHelper.getText("mnuRefreshWeb"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig), new EventHandler(this.RefreshWebServer));

			// Premier niveau défini par plus petit dénominateur commun
			CMenuEntry mnuWeb = new CMenuEntry(this._module.ModuleText);

			// With a server selected, the view entries (configuration, services, folders, web
			// services) are added. Without one, only add, delete and refresh are offered, plus
			// help on the toolbar.
			if (this.getSelectedElement() != null)
			{
				// Second niveau de zoom : Web Server
				// Création d'une boite de deuxième niveau dans le terre-plein
				IModuleScopeElement selectServeurFact = this.getSelectedElement();

				#region Configuration des web services
				// The Text of each view button set below is also what RefreshWebServer compares
				// against to find the pushed view, so the btnConfig, btnAdmin, btnPublications and
				// btnWebservices keys must stay distinct.
				CMenuEntry mnuConfigWebServer = new CMenuEntry(_consoleTextHelper.getText("mnuAffWebServer"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON,"web32.ico", this._cfgConfig), new System.EventHandler(this.menuWebServer_Clicked));
				CToolBarButton btnConfigWeb = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web32.ico", this._cfgConfig), new System.EventHandler(this.menuWebServer_Clicked));
				btnConfigWeb.ToolTipText = this._consoleTextHelper.getText("tbcConfig");
				btnConfigWeb.Text = this._consoleTextHelper.getText("btnConfig");
				#endregion Configuration des web services
				#region Administration des web services
				CMenuEntry mnuAdminServiceWebServer = new CMenuEntry(_consoleTextHelper.getText("mnuAffWebServerServices"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services16.ico", this._cfgConfig), new System.EventHandler(this.menuServices_Clicked));
				CToolBarButton btnServicesWeb = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services32.ico", this._cfgConfig), new System.EventHandler(this.menuServices_Clicked));
				btnServicesWeb.ToolTipText = this._consoleTextHelper.getText("tbcAdminSvc");
				btnServicesWeb.Text = this._consoleTextHelper.getText("btnAdmin");
				#endregion Administration des web services
				#region Administration des répertoires
				CMenuEntry mnuAdminDossierWebServer = new CMenuEntry(_consoleTextHelper.getText("mnuAffWebServerFolders"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", this._cfgConfig), new System.EventHandler(this.menuFolders_Clicked));
				CToolBarButton btnPublications = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub32.ico", this._cfgConfig), new System.EventHandler(this.menuFolders_Clicked));
				btnPublications.ToolTipText = this._consoleTextHelper.getText("tbcPublications");
				btnPublications.Text = this._consoleTextHelper.getText("btnPublications");
				#endregion Administration des répertoires
				#region Administration des web services exposés
				CMenuEntry mnuAdminWebServicesWebServer = new CMenuEntry(_consoleTextHelper.getText("mnuAffWebServerWebServices"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON,"weblink32.ico", this._cfgConfig), new System.EventHandler(this.menuWebServices_Clicked));
				CToolBarButton btnWebservices = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"weblink32.ico", this._cfgConfig), new System.EventHandler(this.menuWebServices_Clicked));
				btnWebservices.ToolTipText = this._consoleTextHelper.getText("tbcWebservices");
				btnWebservices.Text = this._consoleTextHelper.getText("btnWebservices");
				#endregion Administration des web services exposés
				#region Séparateurs
				// This separator pair sits between the view entries and refresh. Only the menu
				// separator is placed in an array below.
				CMenuEntry mnuWebSepar1 = new CMenuEntry();
				mnuWebSepar1.Separator = true;
				CToolBarButton btnWebSepar1 = new CToolBarButton();
				btnWebSepar1.Separator = true;
				#endregion Séparateurs

				// Affectation des menus au module
				mnuWeb.Childs = new CMenuEntry[] {
										mnuNewWeb, mnuDelWeb, mnuSepar,
										mnuConfigWebServer,
										mnuAdminServiceWebServer,
										mnuAdminDossierWebServer,
										mnuAdminWebServicesWebServer,
										mnuWebSepar1,
										mnuWebRefresh
									 };

				// Affectation des boutons de barre d'outil au module
				this.ModuleWebServer.ModuleToolBar = new CToolBarButton[] {
														  btnWebNewBig, btnWebDelBig, _separatorButton,
														  btnConfigWeb,
														  btnServicesWeb,
														  btnPublications,
														  btnWebservices
													  };
			}
			else
			{
				// Affectation des menus au module
				mnuWeb.Childs = new CMenuEntry[] {
										mnuNewWeb,
										mnuDelWeb,
										mnuSepar,
										mnuWebRefresh
									 };

				// Affectation des boutons de barre d'outil au module
				this.ModuleWebServer.ModuleToolBar = new CToolBarButton[] {
														  btnWebNewBig, btnWebDelBig, _separatorButton,
														  btnWebRefresh,_separatorButton2,
														  btnWebHelp
													  };
			}

			// The small scope toolbar is the same whatever the selection: add, delete, refresh and
			// help.
			this.ScopeSmallToolBar = new CToolBarButton[] {
										btnWebNew, btnWebDel, _separatorButton,
										btnWebRefresh,_separatorButton2,
										btnWebHelp
									};
			// Affectation du menu au module
			this.ModuleWebServer.ModuleMenu = new CMenuEntry[] {mnuWeb};
		}

		/// <summary>
		/// Méthode de création des éléments Configurés
		/// </summary>
		public void createElements()
		{
			// Rebuilds every scope element from the module's server list while keeping the current
			// selection by server name. It is called after loadWebs so the pane matches the
			// freshly loaded list.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// The selected element's document is captured before Elements is replaced, because the
			// old element objects are discarded below.
			IModuleScopeElement selectWebServer = this.getSelectedElement();
			XmlDocument selectedWeb = null;

			if (selectWebServer != null)
				selectedWeb = (XmlDocument)selectWebServer.Tag;

			// Each value in this list is an XmlDocument. NewWebServer adds them under the
			// component name, which is also the document's name attribute.
			SortedList lstServeurWeb = this.ModuleWebServer.getWebServerList();
			ArrayList _moduleElementArray = new ArrayList();
			SortedList _moduleElementList = new SortedList();

			foreach (DictionaryEntry s in lstServeurWeb)
			{
				// The root must carry name and type attributes and label, configpath, comment and
				// servername children. A missing one makes InnerText throw a
				// NullReferenceException, and nothing here catches it.
				XmlDocument pXmlWeb = (XmlDocument)s.Value;
				XmlNode pXmlWebServer = pXmlWeb.DocumentElement;

				string id = pXmlWebServer.Attributes["name"].InnerText;
				string type = pXmlWebServer.Attributes["type"].InnerText;
				string sftLabel = pXmlWebServer.SelectSingleNode("./label").InnerText;
				string cfgPath = pXmlWebServer.SelectSingleNode("./configpath").InnerText;
				string comment = pXmlWebServer.SelectSingleNode("./comment").InnerText;
				// The stored server name is expanded through Serveur.getFullHostName, and the
				// result is used only in the display text.
				string servName = Serveur.getFullHostName(pXmlWebServer.SelectSingleNode("./servername").InnerText, _cfgConfig);

				Icon iconElem = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web32.ico", this._cfgConfig);
				// Display text: with label "Prod" and id "W1" it is "Prod [ID : W1]". With an
				// empty label it becomes "W1", the motOn word, the expanded host name, then "[ID :
				// W1]".
				string name = string.Format("[ID : {0}]", id);
				if (sftLabel != null && sftLabel != "")
				{
					name = sftLabel + " " + name;
				}
				else
				{
					name = id + " " + _consoleTextHelper.getText("motOn") + " " + servName + " " + name;
				}

				// Each element's Select and DoubleClick events go to elem_Select and
				// elem_DoubleClick, which handle selection changes and the lock-and-open sequence.
				CModuleScopeElement serveurWebElem = new CModuleScopeElement(name, iconElem);
				serveurWebElem.Select += new System.ComponentModel.CancelEventHandler(this.elem_Select);
				serveurWebElem.DoubleClick +=new EventHandler(this.elem_DoubleClick);
				// The tag is a separate document reparsed from OuterXml, so anything later done to
				// the element's tag leaves the document in the module list untouched.
				XmlDocument xmlWeb = new XmlDocument();
				xmlWeb.LoadXml(pXmlWeb.OuterXml);
				serveurWebElem.Tag = xmlWeb;

				// Selection is restored by matching the name attribute. Only SelectedElement is
				// set here; the menu is not rebuilt.
				if (selectedWeb != null)
					if (selectedWeb.DocumentElement.Attributes["name"].InnerText == id)
						this.SelectedElement = serveurWebElem;

				// SortedList.Add throws ArgumentException on a duplicate id, which happens if two
				// stored documents carry the same name attribute under different list keys.
				_moduleElementList.Add(id, serveurWebElem);
				_moduleElementArray.Add(serveurWebElem);
			}

			// The map is replaced wholesale, so elements from the previous build, including any
			// solution children that loadWebServer attached, are dropped.
			this._lstWebElements.Clear();
			this._lstWebElements = _moduleElementList;
			// Elements follows the order of the module list's keys, while _lstWebElements is
			// ordered by id. The two orders agree when each key equals its name attribute.
			this.Elements = (IModuleScopeElement[])_moduleElementArray.ToArray(typeof(CModuleScopeElement));
		}

		/// <summary>
		/// Création d'un Serveur Web
		/// </summary>
		public void NewWebServer (object sender, EventArgs e)
		{
			// Lets the user pick a component through the installation dialog, then records it as a
			// web server, saves the list and opens the new entry.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			AdxFrmInstallation.InstallationType installationType = AdxFrmInstallation.InstallationType.ITEM;

			// The dialog obtains its item components through the controller's delegate, so
			// _webCtrl must already be assigned or this line throws.
			AdxFrmInstallation.GetItemComponentDelegate getItemComponentDelegate =  new AdxFrmInstallation.GetItemComponentDelegate(_webCtrl.GetItemComponentDelegate);

			// The string array { "WEB" } and the other positional arguments are passed straight to
			// AdxFrmInstallation.
			AdxFrmInstallation frm = new AdxFrmInstallation(installationType,
																	null,
																	getItemComponentDelegate,
																	new String[] { "WEB" },
																	null,
																	false,
																	true,
																	this._cfgConfig);
			// Anything but OK leaves the list and the pane unchanged.
			if( frm.ShowDialog () == DialogResult.OK )
			{
				//On récupère le premier objet sélectionné
				IAdxComponent component = (IAdxComponent) frm.SelectedObject;
				//On vérifie si la configuration n'existe pas déjà et on demande de confirmer le remplacement du fichier
				if (  this.ModuleWebServer.getWebServerList().Contains(component.Name) == false
					|| MessageBox.Show(this._consoleTextHelper.getText("errWebIdentifiantExist"), this._consoleTextHelper.getText("titImportWeb"),
																		MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
				{
					//Instanciation du XMLDocument WebServer
					string name = component.Name,
						   type = component.Family,
						   label = "",
						   cfgPath = component.dictionnaryGet("component.web.path"),
						   comment = "",
						   serverName = Serveur.getFullHostName(component.ServerName, _cfgConfig);
					// The document has the shape createElements reads: a name and type on the root
					// plus label, comment, configpath and servername children. Label and comment
					// are empty here. For a component "W1" of family "F" it starts with <webserver
					// name="W1" type="F"><label></label>.
					string strxml = "<webserver name=\"" + name +  "\" type=\"" + type +  "\"><label>" + label +
									"</label><comment>" + comment +  "</comment><configpath>" +
									cfgPath +  "</configpath><servername>" + serverName +  "</servername></webserver>";
					XmlDocument pXmlWebServer = new XmlDocument();
					// LoadXml throws XmlException if the concatenated text is not well-formed.
					// Nothing in this handler catches it.
					pXmlWebServer.LoadXml (strxml);
					//Ajout à la liste des serveurs
					this.ModuleWebServer.getWebServerList().Remove (component.Name);
					this.ModuleWebServer.getWebServerList().Add(component.Name, pXmlWebServer);
					// The list is persisted before the scope is touched, so a failure afterwards
					// still leaves the new server saved.
					this.ModuleWebServer.saveWebs();
					//On retire l'élément s'il est présent
					this._lstWebElements.Remove (component.Name);

					// Because label is set to "" above, the else branch is the one taken here,
					// giving for example "W1", the motOn word, the expanded host, then "[ID :
					// W1]".
					string strName = string.Format ("[ID : {0}]", component.Name);
					if (label != null && label != "")
					{
						strName = label + " " + strName ;
					}
					else
					{
						strName = name + " " + _consoleTextHelper.getText("motOn") + " " + serverName + " " + strName ;
					}

					// This element uses web16.ico, while createElements uses web32.ico, so the
					// icon changes after the next refresh.
					CModuleScopeElement elementConfig = new CModuleScopeElement(strName,(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "web16.ico", this._cfgConfig));
					elementConfig.Select += new System.ComponentModel.CancelEventHandler(this.elem_Select);
					elementConfig.DoubleClick +=new EventHandler(this.elem_DoubleClick);
					XmlDocument xmlWeb = new XmlDocument();
					xmlWeb.LoadXml (pXmlWebServer.OuterXml);
					elementConfig.Tag = xmlWeb;
					//...on ajout le nouveau
					this._lstWebElements.Add (component.Name, elementConfig);
					// The array is copied from the sorted map, so the new server shows up in id
					// order among the existing ones.
					CModuleScopeElement[] scopeElements = new CModuleScopeElement[this._lstWebElements.Values.Count];
					this._lstWebElements.Values.CopyTo (scopeElements, 0);
					//On attribut le nouvel élément customisé
					this.elem_DoubleClicked (elementConfig);
					this.Elements = scopeElements;
				}
			}
		}

		/// <summary>
		/// Méthode de suppression de serveur web
		/// </summary>
		public void DelWebServer (object sender, EventArgs e)
		{
			// Removes the selected server from the saved list and from the scope. Nothing happens
			// when no element is selected.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			IModuleScopeElement selectWebServer = this.getSelectedElement();
			if (selectWebServer != null)
			{
				// The deletion goes ahead only when _console.setModulePanel(null) returns true;
				// otherwise the list and the scope are left as they were.
				if (_console.setModulePanel(null))
				{
					XmlDocument pXmlWebServer = (XmlDocument)selectWebServer.Tag;
					// The list key is taken from the tag's name attribute, matching how
					// NewWebServer and createElements key their entries.
					string id = pXmlWebServer.DocumentElement.Attributes["name"].InnerText;
					//Retrait dans la table
					this.ModuleWebServer.getWebServerList().Remove(id);
					//On sauvegarde
					this.ModuleWebServer.saveWebs();
					//suppression de l'entrée dans la listbox
					this._lstWebElements.Remove (id);
					CModuleScopeElement[] scopeElements = new CModuleScopeElement[this._lstWebElements.Values.Count];
					this._lstWebElements.Values.CopyTo (scopeElements, 0);
					// The selection is cleared before Elements is replaced, so nothing still
					// points at the removed element when the new array is shown.
					this.SelectedElement = null;
					this.Elements = scopeElements;
				}
			}
		}

		/// <summary>
		/// Méthode de rafraîchissement des serveurs web
		/// </summary>
		public void RefreshWebServer (object sender, EventArgs e)
		{
			// Reloads the list from storage, rebuilds the elements, and if a server is still
			// selected reloads the pane of whichever view button is pushed.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			((ModuleWebServer)this.Module).loadWebs();

			//Recharge des Serveurs
			this.createElements();
			// SelectedElement here has just been restored by createElements through its name
			// match; a server that vanished from storage leaves it as whatever createElements
			// left.
			if (this.SelectedElement != null)
			{
				XmlDocument xmlWeb = (XmlDocument)this.getSelectedElement().Tag;
				// The toolbar examined is the one from the last initMenu call, because
				// createElements does not rebuild menus.
				IToolBarButton[] buttons = this.ModuleWebServer.ModuleToolBar;

				// Views are recognised by comparing each pushed button's Text with the localized
				// captions. With the no-selection toolbar no caption matches, and no pane is
				// reloaded.
				foreach (IToolBarButton btn in buttons)
				{
					if (btn.Pushed == true)
					{
						if (btn.Text == this._consoleTextHelper.getText("btnConfig"))
						{
							this._webCtrl.loadWebServerResultPane(xmlWeb);
						}
						else if (btn.Text == this._consoleTextHelper.getText("btnAdmin"))
						{
							this._webCtrl.loadServicesResultPane(xmlWeb);
						}
						else if (btn.Text == this._consoleTextHelper.getText("btnPublications"))
						{
							this._webCtrl.loadFoldersResultPane(xmlWeb);
						}
						else if (btn.Text == this._consoleTextHelper.getText("btnWebservices"))
						{
							this._webCtrl.loadWebServicesResultPane(xmlWeb);
						}
					}
				}
			}
		}

		/// <summary>
		/// Affichage de l'aide des serveurs web
		/// </summary>
		public void HelpWebServer (object sender, EventArgs e)
		{
			// Opens the help topic from the configured help resource; if the resource lookup
			// returns null, nothing is shown.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			string szHelpFile = "ADX_Help_Install.chm";
			HelpObject aHelpObj = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, szHelpFile, this._cfgConfig);
			if (aHelpObj != null)
			{
				// A new, unattached Button is passed as the control argument to ShowHelpTopic.
				Button ctl = new Button();
				aHelpObj.ShowHelpTopic(ctl, "CONSOLE/SRVWEB.htm");
			}
		}

		/// <summary>
		/// Méthode de Sélection du menu - Web Serveur
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void menuWebServer_Clicked (object sender, EventArgs e)
		{
			// Opens the configuration view for the selected server after moving the lock to it.
			// The services, folders and web-services handlers below repeat this sequence and
			// differ only in the pane loaded at the end.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// bLock only decides whether the wait alert is shown before locking. It becomes true
			// when no lock is recorded or when the previous lock belongs to another server.
			bool bLock = false;
			if (this.getSelectedElement() != null)
			{
				IModuleScopeElement selectedElement = this.getSelectedElement();
				XmlDocument pXmlWeb = (XmlDocument)selectedElement.Tag;
				string id = pXmlWeb.DocumentElement.Attributes["name"].InnerText;

				// Déverrouillage du répertoire sélectionné précédement
				XmlDocument pXmlLastWeb = null;
				// An empty oldId means no server is recorded as locked by this pane.
				string oldId = "";
				if (oldSelectedElement != null)
				{
					pXmlLastWeb = (XmlDocument)oldSelectedElement.Tag;
					oldId = pXmlLastWeb.DocumentElement.Attributes["name"].InnerText;
				}
				else
					bLock = true;
				// The previous lock is released only when it belongs to another server. Example:
				// old "A", new "B" unlocks A then locks B; old "B", new "B" skips both commands
				// and just reloads the pane.
				if (oldId != "" && oldId != id)
				{
					bLock = true;
					Serveur servLast = ServeurProvider.getServeur (pXmlLastWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					// When chargeServeur returns false, the release is skipped without a message
					// and oldSelectedElement stays set.
					if (_webCtrl.chargeServeur (servLast, _cfgConfig))
					{
						_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));
						string return_Reply;
						SadFsq sySocket = new SadFsq(servLast, _cfgConfig);
						return_Reply = sySocket.connect();
						// A failed connection is reported but does not stop the method;
						// oldSelectedElement stays set, so the next open on another server tries
						// the release again.
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);

						}
						else
						{
							// The unlock command goes over the connection just opened, and the
							// socket is closed right after the reply.
							return_Reply = _webCtrl.AdxAdminUnLock (pXmlLastWeb, sySocket);
							sySocket.close();
							if (return_Reply != AdxServeur.CST_RESPONSE_OK)
							{
								_console.FastDialog.closeAlert();
								this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								// The record is cleared only after a confirmed unlock, so a failed
								// release stays recorded for a later retry.
								this.oldSelectedElement = null;
							}
						}
					}
				}

				// The name attribute is never null when it exists, so in practice this blocks only
				// an empty id.
				if (id != "" && id != null)
				{
					Serveur serv = ServeurProvider.getServeur (pXmlWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					// If chargeServeur returns false, no lock is taken and no pane is loaded,
					// without any message.
					if (_webCtrl.chargeServeur (serv, _cfgConfig))
					{

						// When the same server is reopened, bLock stays false and the wait alert
						// is skipped, because no lock command will be sent.
						if (bLock)
						{
							_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
						}

						string return_Reply;
						SadFsq sySocket = new SadFsq(serv, _cfgConfig);

						// Connexion au serveur
						return_Reply = sySocket.connect();
						// Réussie ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							// Returning here leaves oldSelectedElement as it was, so no lock is
							// recorded for the new server.
							return;
						}

						// Commande AdxAdmin verrouillage
						// Si sélection différente (sinon on laisse le verrouillage en l'état)
						if (id != oldId)
							return_Reply = _webCtrl.AdxAdminLock (pXmlWeb, sySocket);
						else
							return_Reply = AdxServeur.CST_RESPONSE_OK;
						//Déconnexion du serveur
						sySocket.close();


						// Réussite ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							// A refused lock ends the method before the new element is recorded or
							// its pane loaded.
							return;
						}

						// From here on this element is treated as the server holding the lock, for
						// the next handoff and for scopePaneUnload.
						oldSelectedElement = selectedElement;
						IModuleScopeElement selectWebServer = this.getSelectedElement();
						// XMLDocument du produit sélectionné
						XmlDocument pxmlWeb = (XmlDocument)selectWebServer.Tag;
						// The selection is read again rather than reusing pXmlWeb; both refer to
						// the same element unless the selection changed while the commands ran.
						_webCtrl.loadWebServerResultPane (pxmlWeb);
					}
				}
			}
		}

		/// <summary>
		/// Méthode de Sélection du menu - Web Serveur - Administration des services
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void menuServices_Clicked (object sender, EventArgs e)
		{
			// Same lock handoff as menuWebServer_Clicked, ending with the services pane.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// As in menuWebServer_Clicked, bLock controls only the wait alert before the lock
			// command.
			bool bLock = false;
			if (this.getSelectedElement() != null)
			{
				IModuleScopeElement selectedElement = this.getSelectedElement();
				XmlDocument pXmlWeb = (XmlDocument)selectedElement.Tag;
				string id = pXmlWeb.DocumentElement.Attributes["name"].InnerText;

				// Déverrouillage du répertoire sélectionné précédement
				XmlDocument pXmlLastWeb = null;
				string oldId = "";
				if (oldSelectedElement != null)
				{
					pXmlLastWeb = (XmlDocument)oldSelectedElement.Tag;
					oldId = pXmlLastWeb.DocumentElement.Attributes["name"].InnerText;
				}
				else
					bLock = true;
				// The release of the previous server follows the same rules: attempted only for a
				// different server, and cleared only on a confirmed unlock.
				if (oldId != "" && oldId != id)
				{
					bLock = true;
					Serveur servLast = ServeurProvider.getServeur (pXmlLastWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if (_webCtrl.chargeServeur (servLast, _cfgConfig))
					{
						_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));
						string return_Reply;
						SadFsq sySocket = new SadFsq(servLast, _cfgConfig);
						return_Reply = sySocket.connect();
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);

						}
						else
						{
							return_Reply = _webCtrl.AdxAdminUnLock (pXmlLastWeb, sySocket);
							sySocket.close();
							if (return_Reply != AdxServeur.CST_RESPONSE_OK)
							{
								_console.FastDialog.closeAlert();
								this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								this.oldSelectedElement = null;
							}
						}
					}
				}

				if (id != "" && id != null)
				{
					Serveur serv = ServeurProvider.getServeur (pXmlWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if (_webCtrl.chargeServeur (serv, _cfgConfig))
					{

						if (bLock)
						{
							_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
						}

						string return_Reply;
						SadFsq sySocket = new SadFsq(serv, _cfgConfig);

						// Connexion au serveur
						return_Reply = sySocket.connect();
						// Réussie ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							// A failed connection to the new server aborts without recording it,
							// so the previous record, if still set, remains.
							return;
						}

						// Commande AdxAdmin verrouillage
						// Si sélection différente (sinon on laisse le verrouillage en l'état)
						if (id != oldId)
							return_Reply = _webCtrl.AdxAdminLock (pXmlWeb, sySocket);
						else
							return_Reply = AdxServeur.CST_RESPONSE_OK;
						//Déconnexion du serveur
						sySocket.close();


						// Réussite ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}

						// Record the element as the lock holder only after the lock command, or
						// the unchanged-selection shortcut, has returned OK.
						oldSelectedElement = selectedElement;
						IModuleScopeElement selectWebServer = this.getSelectedElement();
						// XMLDocument du produit sélectionné
						XmlDocument pxmlWeb = (XmlDocument)selectWebServer.Tag;
						// Loads the services view from the re-read selection's document.
						_webCtrl.loadServicesResultPane (pxmlWeb);
					}
				}
			}
		}

		/// <summary>
		/// Méthode de Sélection du menu - Web Serveur - Gestion des dossiers
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void menuFolders_Clicked (object sender, EventArgs e)
		{
			// Same lock handoff as menuWebServer_Clicked, ending with the folders pane.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			bool bLock = false;
			if (this.getSelectedElement() != null)
			{
				IModuleScopeElement selectedElement = this.getSelectedElement();
				XmlDocument pXmlWeb = (XmlDocument)selectedElement.Tag;
				string id = pXmlWeb.DocumentElement.Attributes["name"].InnerText;

				// Déverrouillage du répertoire sélectionné précédement
				XmlDocument pXmlLastWeb = null;
				string oldId = "";
				if (oldSelectedElement != null)
				{
					pXmlLastWeb = (XmlDocument)oldSelectedElement.Tag;
					oldId = pXmlLastWeb.DocumentElement.Attributes["name"].InnerText;
				}
				else
					bLock = true;
				// The previous server is unlocked only when it differs from the one now selected.
				if (oldId != "" && oldId != id)
				{
					bLock = true;
					Serveur servLast = ServeurProvider.getServeur (pXmlLastWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if (_webCtrl.chargeServeur (servLast, _cfgConfig))
					{
						_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));
						string return_Reply;
						SadFsq sySocket = new SadFsq(servLast, _cfgConfig);
						return_Reply = sySocket.connect();
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);

						}
						else
						{
							return_Reply = _webCtrl.AdxAdminUnLock (pXmlLastWeb, sySocket);
							sySocket.close();
							if (return_Reply != AdxServeur.CST_RESPONSE_OK)
							{
								_console.FastDialog.closeAlert();
								this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								this.oldSelectedElement = null;
							}
						}
					}
				}

				if (id != "" && id != null)
				{
					Serveur serv = ServeurProvider.getServeur (pXmlWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if (_webCtrl.chargeServeur (serv, _cfgConfig))
					{

						if (bLock)
						{
							_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
						}

						string return_Reply;
						SadFsq sySocket = new SadFsq(serv, _cfgConfig);

						// Connexion au serveur
						return_Reply = sySocket.connect();
						// Réussie ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							// Returning after a failed connection leaves the new server
							// unrecorded.
							return;
						}

						// Commande AdxAdmin verrouillage
						// Si sélection différente (sinon on laisse le verrouillage en l'état)
						if (id != oldId)
							return_Reply = _webCtrl.AdxAdminLock (pXmlWeb, sySocket);
						else
							return_Reply = AdxServeur.CST_RESPONSE_OK;
						//Déconnexion du serveur
						sySocket.close();


						// Réussite ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}

						// The element is recorded as holding the lock only once locking has
						// succeeded.
						oldSelectedElement = selectedElement;
						IModuleScopeElement selectWebServer = this.getSelectedElement();
						// XMLDocument du produit sélectionné
						XmlDocument pxmlWeb = (XmlDocument)selectWebServer.Tag;
						// Loads the folders view for the re-read selection.
						_webCtrl.loadFoldersResultPane (pxmlWeb);
					}
				}
			}
		}

		/// <summary>
		/// Méthode de Sélection du menu - Web Serveur - Gestion des web services
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void menuWebServices_Clicked (object sender, EventArgs e)
		{
			// Same lock handoff as menuWebServer_Clicked, ending with the web-services pane.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			bool bLock = false;
			if (this.getSelectedElement() != null)
			{
				IModuleScopeElement selectedElement = this.getSelectedElement();
				XmlDocument pXmlWeb = (XmlDocument)selectedElement.Tag;
				string id = pXmlWeb.DocumentElement.Attributes["name"].InnerText;

				// Déverrouillage du répertoire sélectionné précédement
				XmlDocument pXmlLastWeb = null;
				string oldId = "";
				if (oldSelectedElement != null)
				{
					pXmlLastWeb = (XmlDocument)oldSelectedElement.Tag;
					oldId = pXmlLastWeb.DocumentElement.Attributes["name"].InnerText;
				}
				else
					bLock = true;
				// Release of the previous server, attempted only when another server is recorded.
				if (oldId != "" && oldId != id)
				{
					bLock = true;
					Serveur servLast = ServeurProvider.getServeur (pXmlLastWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if (_webCtrl.chargeServeur (servLast, _cfgConfig))
					{
						_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));
						string return_Reply;
						SadFsq sySocket = new SadFsq(servLast, _cfgConfig);
						return_Reply = sySocket.connect();
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);

						}
						else
						{
							return_Reply = _webCtrl.AdxAdminUnLock (pXmlLastWeb, sySocket);
							sySocket.close();
							if (return_Reply != AdxServeur.CST_RESPONSE_OK)
							{
								_console.FastDialog.closeAlert();
								this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								this.oldSelectedElement = null;
							}
						}
					}
				}

				if (id != "" && id != null)
				{
					Serveur serv = ServeurProvider.getServeur (pXmlWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if (_webCtrl.chargeServeur (serv, _cfgConfig))
					{

						if (bLock)
						{
							_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
						}

						string return_Reply;
						SadFsq sySocket = new SadFsq(serv, _cfgConfig);

						// Connexion au serveur
						return_Reply = sySocket.connect();
						// Réussie ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							// Returning here leaves the new server unrecorded.
							return;
						}

						// Commande AdxAdmin verrouillage
						// Si sélection différente (sinon on laisse le verrouillage en l'état)
						if (id != oldId)
							return_Reply = _webCtrl.AdxAdminLock (pXmlWeb, sySocket);
						else
							return_Reply = AdxServeur.CST_RESPONSE_OK;
						//Déconnexion du serveur
						sySocket.close();


						// Réussite ?
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchLock");
							MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}

						// The element becomes the recorded lock holder only after success.
						oldSelectedElement = selectedElement;
						IModuleScopeElement selectWebServer = this.getSelectedElement();
						// XMLDocument du produit sélectionné
						XmlDocument pxmlWeb = (XmlDocument)selectWebServer.Tag;
						// Loads the web-services view for the re-read selection.
						_webCtrl.loadWebServicesResultPane (pxmlWeb);
					}
				}
			}
		}

		/// <summary>
		/// Méthode d'appel des informations sur double clic sur un élément SCOPE
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void elem_DoubleClick (object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// The sender is cast to IModuleScopeElement, so the event must come from a scope
			// element.
			this.elem_DoubleClicked ((IModuleScopeElement) sender);
		}

		/// <summary>
		/// Méthode d'appel des informations sur double clic sur un élément SCOPE
		/// </summary>
		/// <param name="pElem"></param>
		private void elem_DoubleClicked (IModuleScopeElement pElem)
		{
			// Same handoff as the menu handlers, with three differences: the wait alert is shown
			// before every lock, the element is selected through elem_Selectionned, and the
			// configuration pane is loaded from the element's own tag.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			//Execution du Double clic

			XmlDocument pXmlWeb = (XmlDocument)pElem.Tag;
			// The tag must be a document whose root carries a name attribute and a servername
			// child, the shape that createElements and NewWebServer give each server element.
			string id = pXmlWeb.DocumentElement.Attributes["name"].InnerText;

			// Déverrouillage du répertoire sélectionné précédement
			XmlDocument pXmlLastWeb = null;
			string oldId = "";
			if (oldSelectedElement != null)
			{
				pXmlLastWeb = (XmlDocument)oldSelectedElement.Tag;
				oldId = pXmlLastWeb.DocumentElement.Attributes["name"].InnerText;
			}
			// The previous server is released only when it differs from the element being opened.
			if (oldId != "" && oldId != id)
			{
				Serveur servLast = ServeurProvider.getServeur (pXmlLastWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				if (_webCtrl.chargeServeur (servLast, _cfgConfig))
				{
					_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));
					string return_Reply;
					SadFsq sySocket = new SadFsq(servLast, _cfgConfig);
					return_Reply = sySocket.connect();
					if (return_Reply != AdxServeur.CST_RESPONSE_OK)
					{
						_console.FastDialog.closeAlert();
						this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);

					}
					else
					{
						return_Reply = _webCtrl.AdxAdminUnLock (pXmlLastWeb, sySocket);
						sySocket.close();
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							_console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							this.oldSelectedElement = null;
						}
					}
				}
			}

			if (id != "" && id != null)
			{
				Serveur serv = ServeurProvider.getServeur (pXmlWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				if (_webCtrl.chargeServeur (serv, _cfgConfig))
				{
					// The wait alert is shown unconditionally here, unlike the bLock test in the
					// menu handlers.
					_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
					string return_Reply;
					SadFsq sySocket = new SadFsq(serv, _cfgConfig);

					// Connexion au serveur
					return_Reply = sySocket.connect();
					// Réussie ?
					if (return_Reply != AdxServeur.CST_RESPONSE_OK)
					{
						_console.FastDialog.closeAlert();
						this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						// A failed connection aborts before the element is selected, so the menu
						// keeps its previous layout.
						return;
					}

					// Commande AdxAdmin verrouillage
					// Si sélection différente (sinon on laisse le verrouillage en l'état)
					if (id != oldId)
						return_Reply = _webCtrl.AdxAdminLock (pXmlWeb, sySocket);
					else
						return_Reply = AdxServeur.CST_RESPONSE_OK;
					//Déconnexion du serveur
					sySocket.close();


					// Réussite ?
					if (return_Reply != AdxServeur.CST_RESPONSE_OK)
					{
						_console.FastDialog.closeAlert();
						this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchLock");
						MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}

					// The element becomes the recorded lock holder before selection, so the menu
					// rebuild in elem_Selectionned already sees it as locked.
					oldSelectedElement = pElem;
					// Selecting through elem_Selectionned rebuilds the menu so the view entries
					// for this server appear.
					this.elem_Selectionned (pElem);
					// The pane is loaded from pXmlWeb, the element's own document, without
					// consulting the selection again.
					_webCtrl.loadWebServerResultPane (pXmlWeb);
				}
			}
		}

		/// <summary>
		/// Méthode d'appel
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void elem_Select (object sender, System.ComponentModel.CancelEventArgs e)
		{
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// The CancelEventArgs is not inspected, so the selection is never cancelled here.
			this.elem_Selectionned ((IModuleScopeElement) sender);
		}

		/// <summary>
		/// Méthode d'appel
		/// </summary>
		/// <param name="pElem"></param>
		private void elem_Selectionned (IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			//Execution du click
			this.SelectedElement = pElem;
			// The rebuild switches the menu between the single-server layout and the list layout
			// according to the new selection.
			this.initMenu();
		}

		/// <summary>
		/// Méthode d'appel des informations sur double clic sur un élément SCOPE répertoire
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void elemFold_DoubleClick (object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// Folder and solution elements built by loadWebServer send their double-clicks here,
			// not to elem_DoubleClick.
			this.elemFold_DoubleClicked ((IModuleScopeElement) sender);
		}

		/// <summary>
		/// Méthode d'appel des informations sur double clic sur un élément SCOPE répertoire
		/// </summary>
		/// <param name="pElem"></param>
		private void elemFold_DoubleClicked (IModuleScopeElement pElem)
		{
			// Same handoff as elem_DoubleClicked, ending with the folders pane. The tag here is
			// the document passed to loadWebServer, so it is read for name and servername the same
			// way as a server element's tag.
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			//Execution du Double clic

			XmlDocument pXmlWeb = (XmlDocument)pElem.Tag;
			string id = pXmlWeb.DocumentElement.Attributes["name"].InnerText;

			// Déverrouillage du répertoire sélectionné précédement
			XmlDocument pXmlLastWeb = null;
			string oldId = "";
			if (oldSelectedElement != null)
			{
				pXmlLastWeb = (XmlDocument)oldSelectedElement.Tag;
				oldId = pXmlLastWeb.DocumentElement.Attributes["name"].InnerText;
			}
			// The previous server is released only when its name differs from the tag's name.
			if (oldId != "" && oldId != id)
			{
				Serveur servLast = ServeurProvider.getServeur (pXmlLastWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				if (_webCtrl.chargeServeur (servLast, _cfgConfig))
				{
					_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));
					string return_Reply;
					SadFsq sySocket = new SadFsq(servLast, _cfgConfig);
					return_Reply = sySocket.connect();
					if (return_Reply != AdxServeur.CST_RESPONSE_OK)
					{
						this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);

					}
					else
					{
						return_Reply = _webCtrl.AdxAdminUnLock (pXmlLastWeb, sySocket);
						sySocket.close();
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchUnLock");
							MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							this.oldSelectedElement = null;
						}
					}
				}
			}

			if (id != "" && id != null)
			{
				Serveur serv = ServeurProvider.getServeur (pXmlWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
				if (_webCtrl.chargeServeur (serv, _cfgConfig))
				{
					// The wait alert is shown before every lock attempt, as in elem_DoubleClicked.
					_console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchLock"));
					string return_Reply;
					SadFsq sySocket = new SadFsq(serv, _cfgConfig);

					// Connexion au serveur
					return_Reply = sySocket.connect();
					// Réussie ?
					if (return_Reply != AdxServeur.CST_RESPONSE_OK)
					{
						_console.FastDialog.closeAlert();
						this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}

					// Commande AdxAdmin verrouillage
					// Si sélection différente (sinon on laisse le verrouillage en l'état)
					if (id != oldId)
						return_Reply = _webCtrl.AdxAdminLock (pXmlWeb, sySocket);
					else
						return_Reply = AdxServeur.CST_RESPONSE_OK;
					//Déconnexion du serveur
					sySocket.close();


					// Réussite ?
					if (return_Reply != AdxServeur.CST_RESPONSE_OK)
					{
						_console.FastDialog.closeAlert();
						this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchLock");
						MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}

					// The element is recorded as the lock holder before it is selected.
					oldSelectedElement = pElem;
					this.elem_Selectionned (pElem);
					// The folders pane is loaded from the element's tag, which is the whole server
					// document shared by all children of that server.
					_webCtrl.loadFoldersResultPane (pXmlWeb);
				}
			}
		}

		/// <summary>
		/// Méthode d'appel des informations sur élections d'un élément SCOPE répertoire
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void elemFold_Select (object sender, System.ComponentModel.CancelEventArgs e)
		{
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);

			// The sender must be a scope element; the cancel argument is ignored.
			this.elemFold_Selectionned ((IModuleScopeElement) sender);
		}

		/// <summary>
		/// Méthode d'appel sur sélection d'un élément SCOPE répertoire
		/// </summary>
		/// <param name="pElem"></param>
		private void elemFold_Selectionned (IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pElem=\"" + pElem + "\"]");

			//Execution du click
			this.SelectedElement = pElem;
			// The menu is rebuilt with the single-server layout once a folder element is selected.
			this.initMenu();
		}

		/// <summary>
		/// Chargement d'un serveur web
		/// </summary>
		/// <param name="pxmlWebServer"></param>
		/// <returns></returns>
		public bool loadWebServer(XmlDocument pxmlWebServer)
		{
			if (log.IsInfoEnabled) log.Info (System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlWebServer=\"" + pxmlWebServer + "\"]");

			// Returns false when the controller refuses the document or the reply cannot be
			// handled. Otherwise the method returns true whatever the connection or command result.
			if (_webCtrl.loadWebServer(pxmlWebServer) == false)
				return false;

			// Every failure from here on, including a missing node that makes InnerText throw,
			// lands in the catch. It closes the alert, reports errLoadPubs and returns false.
			try
			{
				// The host is read from ./module/component.web.servername, a different document
				// shape from the list entries, which carry ./servername.
				Serveur serv = ServeurProvider.getServeur (pxmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);
				if (_webCtrl.chargeServeur (serv, _cfgConfig))
				{
					string rep;
					SadFsq sySocket = new SadFsq(serv, _cfgConfig);

					// Connexion au serveur
					rep = sySocket.connect();
					// Réussie ?
					if (rep != AdxServeur.CST_RESPONSE_OK)
					{
						this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
						MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + rep, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
					{
						this.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgRecupPub"));
						// Commande AdxAdminRequest
						XmlDocument return_Reply = null;
						// A document that already holds a getx3world node is answered from that
						// copy without sending a request. rep is forced to "OK" so the same
						// processing runs.
						if (pxmlWebServer.DocumentElement.SelectSingleNode("./getx3world") != null)
						{
							return_Reply = new XmlDocument ();
							return_Reply.AppendChild(return_Reply.ImportNode (pxmlWebServer.DocumentElement.SelectSingleNode("./getx3world/x3webadmin"), true));
							rep = "OK";
						}
						else
						{
							// Otherwise the getx3world request built by the controller is sent,
							// and the reply document comes back through the out parameter.
							rep = _webCtrl.AdxAdminRequest (pxmlWebServer, sySocket, _webCtrl.getXmlRequest (pxmlWebServer, "getx3world"), out return_Reply);
						}
						//Si le résultat de la commande est OK
						if (rep == "OK")
						{
							XmlNode pXmlGetX3World;

							//On ajoute le résultat si nonprésent
							if (pxmlWebServer.DocumentElement.SelectSingleNode("./getx3world") == null)
							{
								// The reply is stored under a new getx3world element, so the next
								// call for this same document takes the cached branch above.
								pXmlGetX3World = pxmlWebServer.CreateElement("getx3world");
								pXmlGetX3World.AppendChild(pxmlWebServer.ImportNode(return_Reply.DocumentElement, true));
								pxmlWebServer.DocumentElement.AppendChild(pXmlGetX3World);
							}

							// Each solution node under reply/data/solutions becomes a child
							// element of the server. Zero matches clear the children in the else
							// branch.
							XmlNodeList pXmlLstGetX3World = return_Reply.SelectNodes("/x3webadmin/reply/data/solutions/solution");
							CAdxSolutionList solutionList = ModuleCtrl.getSolutionListDelegate ();
							if (pXmlLstGetX3World.Count > 0)
							{
								SortedList _moduleElementList = new SortedList();
								foreach (XmlNode node in pXmlLstGetX3World)
								{
									//Instanciation des Tags
									string id = node.Attributes["id"].InnerText,
											name = "",
											serverName = "";

									// The wait alert is raised again for each solution.
									this.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgRecupPub"));

									CModuleScopeElement pref_doss = new CModuleScopeElement();
									pref_doss.DoubleClick +=new EventHandler(this.elemFold_DoubleClick);
									pref_doss.Select += new System.ComponentModel.CancelEventHandler(this.elemFold_Select);
									// Each solution element carries the whole server document as
									// its tag, so a double-click on it goes through the same lock
									// handoff as its server.
									pref_doss.Tag = pxmlWebServer;
									string prodName = "";
									// The host of the connexion marked applisrv='yes' is expanded
									// like the stored server names. A solution without such a
									// connexion throws, and the catch ends the load.
									string sNomH2APlusPrefixe = Serveur.getFullHostName(node.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText, _cfgConfig);
									// prodName takes the known solution's server only when the
									// solution is in the list and that server equals the expanded
									// host. Otherwise it stays "".
									if (solutionList.Contains (id) && ((IAdxSolution)solutionList[id]).Server == sNomH2APlusPrefixe)
										prodName = ((IAdxSolution)solutionList[id]).Server;
									// A matching solution is shown with its label and product
									// icon. Otherwise the solution shows only "[ID:" plus its id
									// and "]", with appliverrou16.ico.
									if (prodName == sNomH2APlusPrefixe)
									{
										IAdxSolution sol = (IAdxSolution)solutionList[(string)node.Attributes["id"].InnerText];
										if (sol.Label != null && sol.Label != "")
										{
											// Example: label "Test" and name "S1" give "Test -
											// [ID:S1]"; with an empty label it is "[ID:S1]".
											name = sol.Label + " - [ID:" + sol.Name + "]";
										}
										else
										{
											name = "[ID:" + sol.Name + "]";
										}
										pref_doss.ElementIcon = ModuleCtrl.getProductIcon (sol.Type, true, this._cfgConfig);
										pref_doss.ElementText = name;
									}
									else
									{
										name = "[ID:" + id + "]";
										pref_doss.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", this._cfgConfig);
										pref_doss.ElementText = name;
									}

									//Identification des répertoires
									XmlNodeList pXmlLstDossiers = node.SelectNodes("./dossiers/dossier");
									// Folders are split into regular ones keyed by their id and
									// archive ones keyed by their archiveof attribute. A duplicate
									// key in either list throws from SortedList.Add, and the catch
									// ends the load.
									if (pXmlLstDossiers.Count > 0)
									{
										SortedList _moduleFoldElementList = new SortedList();
										SortedList _moduleFoldHistoElementList = new SortedList();
										foreach (XmlNode dossier in pXmlLstDossiers)
										{
											//Instanciation des Tags
											string foldName = dossier.Attributes["id"].InnerText;
											CModuleScopeElement folderElem = new CModuleScopeElement(foldName);
											folderElem.DoubleClick +=new EventHandler(this.elemFold_DoubleClick);
											folderElem.Select +=new System.ComponentModel.CancelEventHandler(this.elemFold_Select);
											folderElem.Tag = pxmlWebServer;
											if (dossier.Attributes["archiveof"] != null)
											{
												string archiveof = dossier.Attributes["archiveof"].InnerText;
												// Recherche de l'archive
												Icon iconElem1 = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", this._cfgConfig);
												folderElem.ElementIcon = iconElem1;
												_moduleFoldHistoElementList.Add(archiveof, folderElem);
											}
											else
											{
												Icon iconElem1 = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", this._cfgConfig);
												folderElem.ElementIcon = iconElem1;
												_moduleFoldElementList.Add(foldName, folderElem);
											}
										}
										// Each archive becomes the only child of the regular
										// folder whose id equals its archiveof value. Example:
										// folder "A" with archive "AH" (archiveof "A") shows AH
										// under A; an archive whose original is absent is listed
										// at the top level under its archiveof key.
										foreach (string dossierKeys in _moduleFoldHistoElementList.Keys)
										{
											if (_moduleFoldElementList.ContainsKey(dossierKeys))
											{
												CModuleScopeElement dossElement = (CModuleScopeElement)_moduleFoldElementList[dossierKeys];
												dossElement.Childs = new CModuleScopeElement[] {(CModuleScopeElement)_moduleFoldHistoElementList[dossierKeys]};
											}
											else
											{
												_moduleFoldElementList.Add(dossierKeys, _moduleFoldHistoElementList[dossierKeys]);
											}
										}
										// The folder children are ordered by their SortedList
										// keys: a regular folder's id, or an unmatched archive's
										// archiveof value.
										ArrayList _moduleFoldElementArray = new ArrayList(_moduleFoldElementList.Values);
										pref_doss.Childs = (CModuleScopeElement[])_moduleFoldElementArray.ToArray(typeof(CModuleScopeElement));
									}
									// Solutions are keyed by id, so two solution nodes with the
									// same id make Add throw and the load ends in the catch.
									_moduleElementList.Add(id, pref_doss);
								}
								ArrayList _moduleElementArray = new ArrayList(_moduleElementList.Values);
								// The server element is found through the ./module name attribute.
								// It must already be in _lstWebElements, or the null lookup makes
								// the Childs assignment throw.
								CModuleScopeElement configElem = (CModuleScopeElement)this._lstWebElements[pxmlWebServer.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText];
								configElem.Childs = (CModuleScopeElement[])_moduleElementArray.ToArray(typeof(CModuleScopeElement));
								// The server node is expanded so its newly attached solutions are
								// visible at once.
								configElem.Expanded = true;
							}
							//Aucun Produits Configurés...
							else
							{
								CModuleScopeElement configElem = (CModuleScopeElement)this._lstWebElements[pxmlWebServer.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText];
								// With no solutions in the reply, any children attached by an
								// earlier load are removed.
								configElem.Childs = null;
							}
							//Ajout à la liste des répertoires résultants
							ArrayList _moduleWebServerElementArray = new ArrayList(this._lstWebElements.Values);
							// Elements is reassigned from the map, in id order, so the scope shows
							// the new children.
							this.Elements = (CModuleScopeElement[])_moduleWebServerElementArray.ToArray(typeof(CModuleScopeElement));
						}
						//Réussite : Ajout à la liste des répertoires résultants
						//Echec : Affichage de l'erreur de la commande retournée
						else
						{
							this.Console.FastDialog.closeAlert();
							// A command failure closes the alert and reports the reply text, but
							// the method still returns true.
							MessageBox.Show(this._consoleTextHelper.getText("errLoadPubs") + "\r\n" + rep, this._consoleTextHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						// The alert and the socket are closed after both the success and the
						// command-failure paths; the catch path closes only the alert.
						this.Console.FastDialog.closeAlert();
						sySocket.close();
					}
				}
			}
			catch (Exception ex)
			{
				if (log.IsErrorEnabled) log.Error(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
				this.Console.FastDialog.closeAlert();
				MessageBox.Show(this._consoleTextHelper.getText("errLoadPubs") + "\r\n" + ex.Message, this._consoleTextHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Releases the lock recorded in oldSelectedElement when the pane is unloaded. Unlike the
		/// handlers, it releases whenever any server is recorded, and it returns true even when the
		/// release fails, so unloading is never blocked.
		/// </summary>
		public override bool scopePaneUnload()
		{
				// Déverrouillage du répertoire sélectionné précédement
				XmlDocument pXmlLastWeb = null;
				string oldId = "";
				if (oldSelectedElement != null)
				{
					pXmlLastWeb = (XmlDocument)oldSelectedElement.Tag;
					oldId = pXmlLastWeb.DocumentElement.Attributes["name"].InnerText;
				}
				// Any recorded server is released, because no newly selected server can take over
				// the lock here.
				if (oldId != "")
				{
					Serveur servLast = ServeurProvider.getServeur (pXmlLastWeb.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
					if (_webCtrl.chargeServeur (servLast, _cfgConfig))
					{
						this.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._consoleTextHelper.getText("msgCommandLaunchUnLock"));
						string return_Reply;
						SadFsq sySocket = new SadFsq(servLast, _cfgConfig);
						return_Reply = sySocket.connect();
						if (return_Reply != AdxServeur.CST_RESPONSE_OK)
						{
							this.Console.FastDialog.closeAlert();
							this.Console.StatusText = this._consoleTextHelper.getText("errConnectEchec");
							MessageBox.Show(this._consoleTextHelper.getText("errConnectEchec") + "\r\n" + return_Reply, this._consoleTextHelper.getText("msgRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Error);

						}
						else
						{
							return_Reply = _webCtrl.AdxAdminUnLock (pXmlLastWeb, sySocket);
							sySocket.close();
							if (return_Reply != AdxServeur.CST_RESPONSE_OK)
							{
								this.Console.FastDialog.closeAlert();
								this.Console.StatusText = this._consoleTextHelper.getText("msgCommandLaunchUnLock");
								MessageBox.Show(return_Reply, this._consoleTextHelper.getText("msgCommandLaunchUnLock"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								// The record is cleared only after a confirmed unlock; after a
								// failure it stays set, but the pane still unloads.
								this.oldSelectedElement = null;
							}
						}
					}
				}
				// True is returned on every path, so a failed connection or unlock never blocks
				// the unload.
				return true;
		}
		#endregion Méthodes
	}
}
