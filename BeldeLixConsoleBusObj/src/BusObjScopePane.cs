/*
 * Presents a module's business-object entries as a tree of scope elements and handles the commands
 * that act on them. The module keeps each entry as an XmlDocument in a SortedList, and this pane
 * mirrors that list in _lstBusObjElements, keyed by each document's name attribute. The add and
 * delete handlers update both lists, save through the module and hand a fresh array to Elements.
 * Each selection or Module assignment rebuilds menus and toolbars to match, and loadBusObjServer
 * connects to the entry's server to add solution and datawarehouse children read from a remote
 * file. BusObjCtrl must be assigned before any element or menu event fires, because every handler
 * that loads a result pane calls it.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources;

namespace BeldeLix.Console.BusObj
{
	/// <summary>
	/// Scope BusObj
	/// </summary>
	public class BusObjScopePane : CModuleScopePane
	{
		/// <summary>
        /// Logger de la classe.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        
		#region ATTRIBUTS

		/// <summary>
		/// Fichier de configuration de l'IHM.
		/// </summary>
		private Config _cfgConfig;

		/// <summary>
		/// Textes contextualisés de l'IHM.
		/// </summary>
		private IText _consoleTextHelper;

		/// <summary>
		/// Outil trace de l'IHM.
		/// </summary>
		private Traces.ITrace _consoleTraceHelper;

		/// <summary>
		/// Controleur du module
		/// </summary>
		private BusObjCtrl _busobjCtrl;

		/// <summary>
		/// Elements graphiques du scope
		/// </summary>
		private SortedList _lstBusObjElements = new SortedList();

		#endregion

		#region CONSTRUCTEUR

		/// <summary>
		/// Constructeur 
		/// </summary>
		/// <param name="pConfig">le fichier de configuration</param>
		public BusObjScopePane(Config pConfig)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);
			
			if (log.IsDebugEnabled)
				log.Debug("[pConfig=\"" + pConfig.CONFIGNAME + "\"]");
			
            _cfgConfig = pConfig;

            // Recuperation des textes de l'IHM
            _consoleTextHelper = RessourceHelper.getText(_cfgConfig);

            // Reading MODULETRACE dereferences pConfig, so a null config throws here. The stored
            // _cfgConfig is passed to every later icon, text and host-name lookup in this class.
            _consoleTraceHelper = pConfig.MODULETRACE;
		}

		#endregion

		#region ACCESSEURS

		/// <summary>
		/// Recupere / Positionne le module associe
		/// </summary>
		public override IModule Module
		{
			get
			{
				if (log.IsInfoEnabled)
					log.Info(MethodBase.GetCurrentMethod().Name);

				return base.Module;
			}
			set
			{
				if (log.IsInfoEnabled)
					log.Info(MethodBase.GetCurrentMethod().Name);

				if (log.IsDebugEnabled)
					log.Debug("[value=\"" + value + "\"]");

				// The base module must be stored before initMenu runs, because initMenu reads
				// _module.ModuleText and casts Module to ModuleBusObj to assign its toolbar and
				// menu. Any module assignment therefore rebuilds every menu.
				base.Module = value;
				// Init les menu
				initMenu();
			}
		}

		/// <summary>
		/// Recupere le module BusObj associe au panel
		/// </summary>
		public ModuleBusObj ModuleBusObj
		{
			get
			{
				if (log.IsInfoEnabled)
					log.Info(MethodBase.GetCurrentMethod().Name);

				// Hard cast: a module of another type throws InvalidCastException, and a null
				// module returns null.
				return (ModuleBusObj)Module;
			}

			set
			{
				if (log.IsInfoEnabled)
					log.Info(MethodBase.GetCurrentMethod().Name);

				if (log.IsDebugEnabled)
					log.Debug("[value=\"" + value + "\"]");

				// Goes through the Module setter, so assigning here also rebuilds the menus.
				Module = value;
			}
		}


	    /// <summary>
		/// Recupere le controleur "BusObj associé"
		/// </summary>
		public virtual BusObjCtrl BusObjCtrl
		{
			get
			{
				if (log.IsInfoEnabled)
					log.Info(MethodBase.GetCurrentMethod().Name);

				// Stays null until assigned. NewBusObj, the double-click handlers, the menu
				// handlers, RefreshBusObj and loadBusObjServer all call this controller.
				return _busobjCtrl;
			}
			set
			{
				if (log.IsInfoEnabled)
					log.Info(MethodBase.GetCurrentMethod().Name);

				if (log.IsDebugEnabled)
					log.Debug("[value=\"" + value + "\"]");

				_busobjCtrl = value;
			}
		}

		#endregion

		#region METHODES PRIVEES

		/// <summary>
		/// Initialisation des menus
		/// </summary>
		public void initMenu()
		{
			// Creates new buttons and menu entries on every call and replaces the module's
			// toolbar, the module's menu and the scope toolbar. The layout depends only on whether
			// an element is currently selected.
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			// Menu BusObj New
			CToolBarButton btnNewBusObj16 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16add.ico", _cfgConfig), new EventHandler(this.NewBusObj));
			btnNewBusObj16.ToolTipText = _consoleTextHelper.getText("tipAddBusObj");
			btnNewBusObj16.Text = _consoleTextHelper.getText("btnAddBusObj");

			// Menu BusObj Suppr 
			CToolBarButton btnDelBusObj16 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16del.ico", _cfgConfig), new EventHandler(this.DelBusObj));
			btnDelBusObj16.ToolTipText = _consoleTextHelper.getText("tipDelBusObj");
			btnDelBusObj16.Text = _consoleTextHelper.getText("btnDelBusObj");
            
			// Menu BusObj New
			CToolBarButton btnNewBusObj24 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo24add.ico", _cfgConfig), new EventHandler(this.NewBusObj));
			btnNewBusObj24.ToolTipText = _consoleTextHelper.getText("tipAddBusObj");
			btnNewBusObj24.Text = _consoleTextHelper.getText("btnAddBusObj");

			// Menu BusObj Suppr 
			CToolBarButton btnDelBusObj24 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo24del.ico", _cfgConfig), new EventHandler(this.DelBusObj));
			btnDelBusObj24.ToolTipText = _consoleTextHelper.getText("tipDelBusObj");
			btnDelBusObj24.Text = _consoleTextHelper.getText("btnDelBusObj");
			
			// Separateur
			CToolBarButton SepToolBox = new CToolBarButton();
			// This one separator instance is placed in both the module toolbar and the scope
			// toolbar.
			SepToolBox.Separator = true;

			// Menu Refresh BusObjs
			CToolBarButton btnRefreshBusObj16 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.RefreshBusObj));
			btnRefreshBusObj16.ToolTipText = _consoleTextHelper.getText("tipRefreshBusObj");

			// Separateur
			CToolBarButton SepHelp = new CToolBarButton();
			SepHelp.Separator = true;

			// Menu Aide
			CToolBarButton btnHelp16 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(this.HelpBusObj));
			btnHelp16.ToolTipText = _consoleTextHelper.getText("tipHelpBusObj");

			#region Items des menu contextuels au noeud BusObjs
			// Menu BusObjs New
			CMenuEntry mnuNewBusObj = new CMenuEntry(_consoleTextHelper.getText("mnuNewBusObj"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16add.ico", _cfgConfig), new EventHandler(this.NewBusObj));
			// Menu BusObjs Suppr 
			CMenuEntry mnuSupprBusObj = new CMenuEntry(_consoleTextHelper.getText("mnuSupprBusObj"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16del.ico", _cfgConfig), new EventHandler(this.DelBusObj));
			//separator
			CMenuEntry SepCMenuEntryBusObj = new CMenuEntry();
			// The module menu is first built with new, delete, separator and refresh. The
			// selection test below then replaces its children.
			SepCMenuEntryBusObj.Separator = true;
			// Menu Refresh BusObjs
			CMenuEntry mnuRefreshBusObj = new CMenuEntry(_consoleTextHelper.getText("mnuRefreshBusObj"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.RefreshBusObj));
			#endregion

			// Ajout du Menu du panel BusObj
			CMenuEntry mnuModule = new CMenuEntry(_module.ModuleText,
													mnuNewBusObj,
													mnuSupprBusObj,
													SepCMenuEntryBusObj,
													mnuRefreshBusObj);


			// S'il y a des elements, ajout des menus specifiques
			if (getSelectedElement() != null)
			{
                // With a selection, the menu adds server and publications entries before refresh.
                // The module toolbar then shows new, delete, separator, config and publications,
                // with no refresh or help. Without a selection, the menu keeps four entries and
                // the toolbar ends with refresh and help. The scope toolbar gets the same six
                // small buttons in both cases.
                IModuleScopeElement pElem = getSelectedElement();

				// Menu BusObj Server
				CMenuEntry mnuBusObjServer = new CMenuEntry(_consoleTextHelper.getText("mnuAffBusObjServer"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16config.ico", _cfgConfig), new EventHandler(this.menuBusObjServer_Clicked));
				// The menu entry and this button both open the server result pane. RefreshBusObj
				// compares a pushed button's Text with the "btnConfig" text to decide which pane
				// to reload, so that key must stay as set here.
				CToolBarButton btnConfig24 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo24config.ico", _cfgConfig), new EventHandler(this.menuBusObjServer_Clicked));
				btnConfig24.ToolTipText = _consoleTextHelper.getText("tbcConfig");
                btnConfig24.Text = _consoleTextHelper.getText("btnConfig");
			 
				// Menu BusObj Publications 
				CMenuEntry mnuBusObjPublications = new CMenuEntry(_consoleTextHelper.getText("mnuAffBusObjPublications"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16link.ico", _cfgConfig), new EventHandler(this.menuPublications_Clicked));
				// Opens the publications pane. RefreshBusObj matches this button's Text against
				// the "btnPublications" text in the same way.
				CToolBarButton btnPublications24 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo24link.ico", _cfgConfig), new EventHandler(this.menuPublications_Clicked));
				btnPublications24.ToolTipText = _consoleTextHelper.getText("tbcPublications");
                btnPublications24.Text = _consoleTextHelper.getText("btnPublications");
            
				//separator
				CMenuEntry SepBusObjParam1 = new CMenuEntry();
				SepBusObjParam1.Separator = true;

				// Separateur
				CToolBarButton SepToolBusObjParam1 = new CToolBarButton();
				SepToolBusObjParam1.Separator = true;

				// Ajout du Menu
				mnuModule.Childs = new CMenuEntry[] {
															mnuNewBusObj,
															mnuSupprBusObj,
															SepCMenuEntryBusObj,
															mnuBusObjServer,
															mnuBusObjPublications,
															SepBusObjParam1,
															mnuRefreshBusObj };


				// Ajout des Menu dans la ToolBar
				this.ModuleBusObj.ModuleToolBar = new CToolBarButton[] { btnNewBusObj24,
																btnDelBusObj24,
																SepToolBox,
																btnConfig24,
																btnPublications24};
			}
			else
			{
				// Ajout du Menu
				mnuModule.Childs = new CMenuEntry[] {
															mnuNewBusObj,
															mnuSupprBusObj,
															SepCMenuEntryBusObj,
															mnuRefreshBusObj };

				// Ajout des Menu dans la ToolBar
				this.ModuleBusObj.ModuleToolBar = new CToolBarButton[] { btnNewBusObj24,
																btnDelBusObj24,
																SepToolBox,
																btnRefreshBusObj16,
																SepHelp,
																btnHelp16};
			}

			// Ajout des Menu dans la ScopeToolBar et dans le module
			base.ScopeSmallToolBar = new CToolBarButton[] { btnNewBusObj16,
															btnDelBusObj16,
															SepToolBox,
															btnRefreshBusObj16,
															SepHelp,
															btnHelp16};

			// Ajout des Menu dans le module
			this.ModuleBusObj.ModuleMenu = new CMenuEntry[] { mnuModule };
		}

		/// <summary>
		/// Initialisation des elements
		/// </summary>
		public void createElements()
		{
			// Rebuilds every top-level scope element from the module's list and replaces
			// _lstBusObjElements. Children added earlier by loadBusObjServer are lost, because all
			// elements are new.
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

            IModuleScopeElement pElem = getSelectedElement();
			if (pElem != null)
			{
				XmlDocument selected = (XmlDocument)pElem.Tag;
			}

			// The module's SortedList maps keys to XmlDocuments. Iteration follows key order,
			// which sets the order of lstElements and so the order of the displayed elements.
			SortedList slstBusObjs = this.ModuleBusObj.getBusObjServerList();
			ArrayList lstElements = new ArrayList();
			SortedList tmpBusObjs = new SortedList();

			foreach (DictionaryEntry newItem in slstBusObjs) 
			{
				XmlDocument pxmlBusObj = (XmlDocument)newItem.Value;
				XmlNode nBusObj = pxmlBusObj.DocumentElement;

				// Each document must have name and type attributes on its root and label, comment,
				// configpath and servername children. A missing one yields null and throws on
				// InnerText, which stops the rebuild before _lstBusObjElements is replaced.
				string myBusObjId = nBusObj.Attributes["name"].InnerText;
				string myBusObjType = nBusObj.Attributes["type"].InnerText;
				string mylabel = nBusObj.SelectSingleNode("./label").InnerText;
                string mycomment = nBusObj.SelectSingleNode("./comment").InnerText;
                string myconfigpath = nBusObj.SelectSingleNode("./configpath").InnerText;

				string serverName = Serveur.getFullHostName(nBusObj.SelectSingleNode("./servername").InnerText, _cfgConfig);
				Icon icon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16.ico", _cfgConfig);
                
				// Example: id X with label "Sales" gives "Sales [ID : X]". Id X with an empty
				// label and server S gives "X", the motOn text, then "S [ID : X]".
				string busobjLabel = string.Format("[ID : {0}]", myBusObjId);
				if (mylabel != null && mylabel != "") busobjLabel = mylabel + " " +  busobjLabel;
				else busobjLabel = myBusObjId + " " + _consoleTextHelper.getText("motOn") + " "  + serverName + " " + busobjLabel;

				//Création d'un element de scope avec nom, icone, select et doubleclick
				CModuleScopeElement newelement = new CModuleScopeElement(busobjLabel, icon);
				// A click selects the element and rebuilds the menus. A double-click also loads
				// the server result pane.
				newelement.Select += new System.ComponentModel.CancelEventHandler(this.elem_Select);
				newelement.DoubleClick += new EventHandler(this.elem_DoubleClick);

				// attribue les valeurs du busobj à l'element de scope
				XmlDocument pElemXmlDoc = new XmlDocument();
				// The tag holds a separate document parsed from OuterXml, so later changes to the
				// module's document and to the tag do not affect each other.
				pElemXmlDoc.LoadXml(pxmlBusObj.OuterXml);
				newelement.Tag = pElemXmlDoc;

				// ajouter l'element de scope a la liste
				tmpBusObjs.Add(myBusObjId, newelement);
				lstElements.Add(newelement);
			}

			// initialiser la liste des elements
			_lstBusObjElements.Clear();
			// Elements hands the array to the base pane for display.
			_lstBusObjElements = tmpBusObjs;

			// lance le positionnement des elements de scope
			Elements = (CModuleScopeElement[])lstElements.ToArray(typeof(CModuleScopeElement));
        }

		#endregion

		#region EVENEMENTS
		/// <summary>
		/// Evento ined pour ajouter un nv BusObj
		/// </summary>
		/// <param name="sender">source de l'action</param>
		/// <param name="e">evenement</param>
		public void NewBusObj(System.Object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			// Opens the installation dialog in ITEM mode, limited to "BUSOBJ" components, and uses
			// the controller's delegate to list the items.
			AdxFrmInstallation.InstallationType type = AdxFrmInstallation.InstallationType.ITEM;
			AdxFrmInstallation.GetItemComponentDelegate dlg = new AdxFrmInstallation.GetItemComponentDelegate(_busobjCtrl.GetItemComponentDelegate);
			AdxFrmInstallation install = new AdxFrmInstallation(type, null, dlg, new string[] { "BUSOBJ" }, null, false, true, this._cfgConfig);
			if (install.ShowDialog() == DialogResult.OK)
			{
				IAdxComponent cmpnt = (IAdxComponent)install.SelectedObject;

				// Goes on when the id is not yet in the module's list, or when the user answers
				// Yes to the overwrite prompt. Any other answer leaves everything unchanged.
				if (!this.ModuleBusObj.getBusObjServerList().Contains(cmpnt.Name) || 
					MessageBox.Show(_consoleTextHelper.getText("errBusObjIdentifiantExist"), _consoleTextHelper.getText("titImportBusObj"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
				{
					//RECUPERER LES INFORMATIONS NÉCESSAIRES
					string busobjId = cmpnt.Name;
					string busobjProduit = cmpnt.Type;
					// Label and comment are always empty for a new entry, so its scope label uses
					// the "id motOn host [ID : id]" form.
					string busobjLabel = "";
					string busobjConfigPath = cmpnt.dictionnaryGet("component.busobj.path");
					string busobjComment = "";
					// The host is resolved before it is stored, so the servername element holds
					// the full host name.
					string busobjHost = Serveur.getFullHostName(cmpnt.ServerName, _cfgConfig);

					//Création du BusObj XMLDoc
					string busobj = "<busobj name=\"" + busobjId +
					"\" type=\"" + busobjProduit +
					"\"><label>" + busobjLabel +
					"</label><comment>" + busobjComment +
					"</comment><configpath>" + busobjConfigPath +
					"</configpath><servername>" + busobjHost + "</servername></busobj>";
					XmlDocument pxmlBusObj = new XmlDocument();
					// The document has the same layout createElements reads: a busobj root with
					// name and type attributes, and label, comment, configpath and servername
					// children.
					pxmlBusObj.LoadXml(busobj);

					//Ajout du document dans le noeud de l'arbre
					this.ModuleBusObj.getBusObjServerList().Remove(cmpnt.Name);
					// Remove comes before Add because SortedList.Add throws on an existing key, so
					// an accepted overwrite replaces the old entry. saveBusObjs then stores the
					// updated list.
					this.ModuleBusObj.getBusObjServerList().Add(cmpnt.Name, pxmlBusObj);
					this.ModuleBusObj.saveBusObjs();

					//Ajout dans le scope
					_lstBusObjElements.Remove(cmpnt.Name);
					// Same label rule as createElements. With the empty label, entry X on host H
					// becomes "X", the motOn text, then "H [ID : X]".
					string newElLabel = string.Format("[ID : {0}]", cmpnt.Name);
					if (busobjLabel != null && busobjLabel != "") newElLabel = busobjLabel + " " + newElLabel;
					else newElLabel = busobjId + " " + _consoleTextHelper.getText("motOn") + " "  + busobjHost + " " + newElLabel;
					//Création d'un element de scope avec nom, icone, select et doubleclick
					CModuleScopeElement newelement = new CModuleScopeElement(newElLabel, (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bo16.ico", _cfgConfig));
            
					newelement.Select += new System.ComponentModel.CancelEventHandler(this.elem_Select);
					newelement.DoubleClick += new EventHandler(this.elem_DoubleClick);

					// attribue les valeurs du busobj à l'element de scope
					XmlDocument pElemXmlDoc = new XmlDocument();
					// The tag again gets its own parsed copy, kept apart from the document stored
					// in the module.
					pElemXmlDoc.LoadXml(pxmlBusObj.OuterXml);
					newelement.Tag = pElemXmlDoc;

					// ajouter l'element de scope a la liste
					_lstBusObjElements.Add(cmpnt.Name, newelement);

					//	déclenche le redessin du scope.
					CModuleScopeElement[] lstBusObjs = new CModuleScopeElement[_lstBusObjElements.Values.Count];
					// The values come out in id order, so the new element takes its sorted place
					// among the others.
					_lstBusObjElements.Values.CopyTo(lstBusObjs, 0);

					// afficher les infos du busobj
					this.elem_DoubleClicked(newelement);
		
					// elem_DoubleClicked has already run by this point: it selected the new
					// element, rebuilt the menus and loaded its server pane. The scope then
					// receives the updated array.
					Elements = lstBusObjs;
				}
			}
		}

		/// <summary>
		/// Evento ined pour supprimer le BusObj
		/// </summary>
		/// <param name="sender">source de l'action</param>
		/// <param name="e">evenement</param>
		public void DelBusObj(System.Object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

            // Does nothing without a selection.
            IModuleScopeElement pElem = getSelectedElement();
			if (pElem != null)
			{
			    // If the console refuses to clear its module panel, the deletion stops here and
			    // nothing is changed.
			    if (!_console.setModulePanel(null)) return;

				// recuperer les infos du BusObj
				XmlDocument pxmlBusObj = (XmlDocument)pElem.Tag;
				// The name attribute is the key used both in the module's list and in
				// _lstBusObjElements.
				string busobjId = pxmlBusObj.DocumentElement.Attributes["name"].InnerText;

				// supprimer l'élément
				this.ModuleBusObj.getBusObjServerList().Remove(busobjId);
				// The module's list is saved before the scope is updated.
				this.ModuleBusObj.saveBusObjs();
				
				// effacer l'élément dans le scope
				_lstBusObjElements.Remove(busobjId);

				// affecter les nouveaux elements de scope
				CModuleScopeElement[] lstBusObjs = new CModuleScopeElement[_lstBusObjElements.Values.Count];
				_lstBusObjElements.Values.CopyTo(lstBusObjs, 0);
				// The selection is cleared before the elements are replaced, so the removed
				// element is no longer the selected one.
				SelectedElement = null;
				Elements = lstBusObjs; 
			}
        }

		/// <summary>
		/// Evento ined pour Rafraichir le BusObj
		/// </summary>
		/// <param name="sender">source de l'action</param>
		/// <param name="e">evenement</param>
		public void RefreshBusObj(System.Object sender, EventArgs e)
		{
			// Reloads the module's list from storage and then rebuilds every element through
			// createElements.
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);
			
			((ModuleBusObj)Module).loadBusObjs();
			createElements();
			
			//	Recharger les infos du BusObj actuel si c'est le cas
			if (SelectedElement != null)
			{
				// Reads the document of the element getSelectedElement returns after the rebuild.
				XmlDocument pxmlBusObj = (XmlDocument)getSelectedElement().Tag;

                // Finds which result pane is in use from the pushed module toolbar button. A
                // pushed config button reloads the server pane and a pushed publications button
                // reloads the publications pane. If neither is pushed, nothing reloads.
                IToolBarButton[] lstbtn = ModuleBusObj.ModuleToolBar;
                foreach (BeldeLix.Console.Modules.IToolBarButton tbbtn in lstbtn)
                {
				if (tbbtn.Pushed) 
					if (tbbtn.Text == _consoleTextHelper.getText("btnConfig"))                   
						_busobjCtrl.loadBusObjServerResultPane(pxmlBusObj);
					else if (tbbtn.Text == _consoleTextHelper.getText("btnPublications"))                   
						_busobjCtrl.loadDocsPublicationsResultPane(pxmlBusObj);
                }
			}
		}

		/// <summary>
		/// Evento ined pour afficher l'aide du BusObj
		/// </summary>
		/// <param name="sender">source de l'action</param>
		/// <param name="e">evenement</param>
		public void HelpBusObj(System.Object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			// A null help object leaves the call without effect. Otherwise the topic opens with a
			// new Button as the parent control.
			HelpObject helpObject = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			if (helpObject != null) 
                helpObject.ShowHelpTopic(new Button(), "CONSOLE/SRVBUSOBJ.htm");
        }

		private void menuBusObjServer_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			// Does nothing without a selection. Otherwise it passes the selected element's
			// document to the controller.
			if (getSelectedElement() != null)
			{
				XmlDocument pxmlBusObj = (XmlDocument)getSelectedElement().Tag;
				_busobjCtrl.loadBusObjServerResultPane(pxmlBusObj);
            }
        }
		private void menuPublications_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			// Same as the server handler, but loads the publications pane.
			if (getSelectedElement() != null)
			{
				XmlDocument pxmlBusObj = (XmlDocument)getSelectedElement().Tag;
				_busobjCtrl.loadDocsPublicationsResultPane(pxmlBusObj);
			}
		}

		private void elem_DoubleClick(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);
               
			// The sender is the scope element whose DoubleClick event fired. Only elements built
			// in createElements and NewBusObj use this handler.
			this.elem_DoubleClicked((IModuleScopeElement)sender);
		}
		private void elem_DoubleClicked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled)
				log.Debug("[pElem=\"" + pElem + "\"]");
			
			// The element is selected first so the menus switch to the selected layout, and then
			// its document goes to the server pane.
			this.elem_Selectionned(pElem);

			// Recuperer le BusObj
			XmlDocument pxmlBusObj = (XmlDocument)pElem.Tag;
			
			_busobjCtrl.loadBusObjServerResultPane(pxmlBusObj);
		}

		/// <summary>
		/// Evento appellé quand on selectionne un den du scope
		/// </summary>
		/// <param name="sender">source de l'evenement</param>
		/// <param name="e">evenement</param>
		private void elem_Select(object sender, CancelEventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);
			
			// The sender is the element that raised Select. The cancel argument is not changed, so
			// the selection always goes ahead.
			this.elem_Selectionned((IModuleScopeElement)sender);
		}
		private void elem_Selectionned(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled)
				log.Debug("[pElem=\"" + pElem + "\"]");
			
			// positionner l'element selectionné
			SelectedElement = pElem;

			// init les menu
			this.initMenu();
		}



		/// <summary>
		/// Handlers for the solution and datawarehouse children built in loadBusObjServer. Each
		/// child's tag is its owner entry's document.
		/// </summary>
		private void elemFold_DoubleClick(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			this.elemFold_DoubleClicked((IModuleScopeElement)sender);
		}

		private void elemFold_DoubleClicked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled)
				log.Debug("[pElem=\"" + pElem + "\"]");
			
			this.elem_Selectionned(pElem);

			// Recuperer le BusObj
			XmlDocument pxmlBusObj = (XmlDocument)pElem.Tag;
			
			// Double-clicking a child opens the publications pane for the owner entry, not the
			// server pane.
			_busobjCtrl.loadDocsPublicationsResultPane(pxmlBusObj);
		}
		private void elemFold_Select(object sender, CancelEventArgs e)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);
			
			this.elemFold_Selectionned((IModuleScopeElement)sender);
		}
		private void elemFold_Selectionned(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);

			if (log.IsDebugEnabled)
				log.Debug("[pElem=\"" + pElem + "\"]");

			// positionner l'element selectionné
			SelectedElement = pElem;

			// init les menu
			this.initMenu();
		}

		#endregion
	
		#region METHODES PROTECTED

		/// <summary>
		/// Charger les publications du BusObj dans le scope.
		/// </summary>
		public bool loadBusObjServer(XmlDocument pxmlBusObj)
		{
			// Loads the entry through the controller, looks up its server, loads that server and
			// connects. Returns false only when loadBusObj rejects the document. Every later
			// failure still returns true and is reported through status text or message boxes.
			if (log.IsInfoEnabled)
				log.Info(MethodBase.GetCurrentMethod().Name);
			
			if (log.IsDebugEnabled)
				log.Debug("[pxmlBusObj=\"" + pxmlBusObj + "\"]");
			
			//Charger le BusObj
			if (this._busobjCtrl.loadBusObj(pxmlBusObj))
			{
				//Charger le Serveur
                Serveur pServeur = ServeurProvider.getServeur(pxmlBusObj.DocumentElement.SelectSingleNode("./servername").InnerText, this._cfgConfig);
				if (this._busobjCtrl.chargeServeur(pServeur, _cfgConfig))
				{
				    //Connection au serveur
				    string retour;
					// The steps below run only when connect returns CST_RESPONSE_OK.
					SadFsq pSadFsq = new SadFsq(pServeur, this._cfgConfig);
					retour = pSadFsq.connect();
					if (retour == AdxServeur.CST_RESPONSE_OK)
					{
						//Affichage alerte
						Console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgLoadBusObjPubs"));

						//Récupérer le fichier de description des publications
						string pubsPath = pxmlBusObj.DocumentElement.SelectSingleNode("./module/component.busobj.path").InnerText;
						// Base path P becomes P + CST_UNIX_SEP + CST_PUBLISH_FILENAME when
						// PlateForm equals CST_UNIX. Any other platform value uses CST_WIN32_SEP.
						if (pSadFsq.PlateForm == ConfigCST.CST_UNIX) pubsPath += ConfigCST.CST_UNIX_SEP + BusObjCST.CST_PUBLISH_FILENAME;
						else pubsPath += ConfigCST.CST_WIN32_SEP + BusObjCST.CST_PUBLISH_FILENAME;
						// If the file does not exist, the pane stays as it was and the method goes
						// straight to closing the connection.
						if (pSadFsq.isFileExist(pubsPath) == AdxServeur.CST_RESPONSE_OK) 
						{
							byte[] pFileContent = null;
							retour = pSadFsq.getFile(pubsPath, out pFileContent);
							// On a download failure the status text is set, the alert is closed
							// and the returned code is shown in the message.
							if (retour != AdxServeur.CST_RESPONSE_OK) 
							{
								Console.StatusText = _consoleTextHelper.getText("errGetBusObjPubs");
								Console.FastDialog.closeAlert();
								MessageBox.Show(_consoleTextHelper.getText("errGetBusObjPubs") + "\r\n" + retour, _consoleTextHelper.getText("titGetBusObjPubs"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
							else
							{
								try
								{
									//Construire le xmldoc
									XmlDocument pxmlpPubs = new XmlDocument();
									// StreamReader reads the bytes as UTF-8 unless a byte-order
									// mark names another encoding.
									System.IO.StreamReader pSR = new System.IO.StreamReader(new System.IO.MemoryStream(pFileContent));
									string strXml = pSR.ReadToEnd();
									pSR.Close();
									pxmlpPubs.LoadXml(strXml);

									//Lister les Publications du fichier XML
									XmlNodeList lstSolutions = pxmlpPubs.SelectNodes("/boworld/data/solutions/solution");

									//Element de scope du BusObj
									CModuleScopeElement busobjElement = (CModuleScopeElement)_lstBusObjElements[pxmlBusObj.DocumentElement.Attributes["name"].InnerText];

									// busobjElement is looked up by name, so the entry must
									// already be in _lstBusObjElements. Otherwise it is null, and
									// the NullReferenceException is handled by the catch below.
									// Each solution under /boworld/data/solutions/solution becomes
									// a child of this element.
									if (lstSolutions.Count > 0)
									{
										//Liste des solutions
										CAdxSolutionList lstSol = ModuleCtrl.getSolutionListDelegate();
                
										//Création de la liste des publications
										ArrayList tmpSolsScope = new ArrayList();

										foreach (XmlNode nSolps in lstSolutions)
										{
											//solution id (cn)
											string solp_id = nSolps.Attributes["id"].InnerText;

											//host
											string solp_host = null;
											string solp_ServerName = "";
											// The host attribute is optional. If it is missing,
											// the exception is swallowed and the host stays null.
											try
											{
												solp_host = Serveur.getFullHostName(nSolps.Attributes["host"].InnerText, _cfgConfig);
											}
											catch(Exception)
											{}

											// Test si la solution est connue server/service
											if (lstSol.Contains(solp_id))
												solp_ServerName = ((IAdxSolution)lstSol[solp_id]).Server;

											string solpLabel = string.Format("[ID : {0}]", solp_id);
											Icon icon = null;
											// Example: solution S1 is known with Server "h1", and
											// its host attribute resolves to "h1". It gets its
											// label prefixed and a product icon. Unknown
											// solutions, other servers and a null host get the
											// fallback icon and the bare "[ID : S1]" label.
											if (solp_ServerName == solp_host)
											{
												// type (product name)
												IAdxSolution pSolServeur = (IAdxSolution)lstSol[solp_id];

												if (pSolServeur.Label != null && pSolServeur.Label != "") solpLabel = pSolServeur.Label + " " +  solpLabel;
												icon = ModuleCtrl.getProductIcon(pSolServeur.Type, true, _cfgConfig);
											}
											else icon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig);
                
											//Ajout de la solution en scope
											CModuleScopeElement newPubs = new CModuleScopeElement(solpLabel);
											newPubs.Select += new System.ComponentModel.CancelEventHandler(this.elemFold_Select);
											newPubs.DoubleClick += new EventHandler(this.elemFold_DoubleClick);
											newPubs.ElementIcon = icon;
											// Every child shares the same pxmlBusObj instance as
											// its tag, with no copy. The elemFold handlers use it
											// to open the owner's publications pane.
											newPubs.Tag = pxmlBusObj;

											tmpSolsScope.Add(newPubs);

											//lister les datawarehouses
											XmlNodeList lstdtw = nSolps.SelectNodes("./datawarehouses/datawarehouse");

											if (lstdtw.Count > 0)
											{
												ArrayList tmpdtwsScope = new ArrayList();

												foreach (XmlNode NewsPubs in lstdtw)
												{
													//solution id (cn)
													string newsolp_id = NewsPubs.Attributes["id"].InnerText;

													//host
													string newsolp_host = null;
													string newsolp_ServerName = "";
													try
													{
														newsolp_host = Serveur.getFullHostName(NewsPubs.Attributes["host"].InnerText, _cfgConfig);
													}
													catch(Exception)
													{}

													// Test si la solution est connue server/service
													if (lstSol.Contains(newsolp_id))
														newsolp_ServerName = ((IAdxSolution)lstSol[newsolp_id]).Server;
                
													// A datawarehouse with the same id and resolved host
													// as its parent solution is skipped, so a solution
													// is not listed under itself.
													if (solp_id == newsolp_id && solp_host == newsolp_host) continue;

													string newsolpLabel = string.Format("[ID : {0}]", newsolp_id);
													Icon newicon = null;
													if (newsolp_ServerName == newsolp_host)
													{
														// type (product name)
														IAdxSolution pSolServeur = (IAdxSolution)lstSol[newsolp_id];


														if (pSolServeur.Label != null && pSolServeur.Label != "") newsolpLabel = pSolServeur.Label + " " +  newsolpLabel;
														newicon = ModuleCtrl.getProductIcon(pSolServeur.Type, true, _cfgConfig);
													}
													else newicon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig);
                
													//Ajout de la solution en scope
													CModuleScopeElement newdtw = new CModuleScopeElement(newsolpLabel);
													newdtw.Select += new System.ComponentModel.CancelEventHandler(this.elemFold_Select);
													newdtw.DoubleClick += new EventHandler(this.elemFold_DoubleClick);
													newdtw.ElementIcon = newicon;
													newdtw.Tag = pxmlBusObj;

													tmpdtwsScope.Add(newdtw);
												}

												//Ajout des dtw
												if (tmpdtwsScope.Count > 0) 
												{
													// Children are attached and expanded only when at
													// least one datawarehouse remains after the skip.
													newPubs.Childs = (CModuleScopeElement[])tmpdtwsScope.ToArray(typeof(CModuleScopeElement));
													newPubs.Expanded = true;
												}
											}
										}
										//Mise en scope de la liste construite
										busobjElement.Childs = (CModuleScopeElement[])tmpSolsScope.ToArray(typeof(CModuleScopeElement));
										// Replaces any earlier children, so a repeated load does
										// not add duplicates.
										busobjElement.Expanded = true;

										//Redessiner les elements du scope
										CModuleScopeElement[] lstBusObjs = new CModuleScopeElement[_lstBusObjElements.Values.Count];
										_lstBusObjElements.Values.CopyTo(lstBusObjs, 0);
										// The selection is set both before and after Elements is
										// replaced, so busobjElement is the selection once the
										// scope redraws.
										SelectedElement = busobjElement;
										Elements = lstBusObjs;
										SelectedElement = busobjElement;
									}
									else
									{
										// With no solutions, earlier children are removed and the
										// element stays selected.
										busobjElement.Childs = (CModuleScopeElement[])null;
										SelectedElement = busobjElement;
										ArrayList lstElements = new ArrayList(_lstBusObjElements.Values);
										Elements = (CModuleScopeElement[])lstElements.ToArray(typeof(CModuleScopeElement));
									}
								}
								catch (Exception ex)
								{
									// Any parse or build error is caught here, including malformed
									// XML, a missing id attribute or an unknown entry. The alert
									// is closed and the exception message is shown. Children are
									// only assigned at the end, so a failure partway leaves them
									// unchanged.
									Console.FastDialog.closeAlert();
									Console.StatusText = _consoleTextHelper.getText("errLoadBusObjPubs");
									MessageBox.Show(_consoleTextHelper.getText("errLoadBusObjPubs") + "\r\n" + ex.Message, _consoleTextHelper.getText("titGetBusObjPubs"), MessageBoxButtons.OK, MessageBoxIcon.Error);
								}
							}
						}
				
						//deconnecter le socket
						pSadFsq.close();

						//Stop alerte
						Console.FastDialog.closeAlert();
					}
				}
			}
			else return false;

            // Reached whenever loadBusObj succeeded, whatever happened with the server, the
            // connection or the file.
            return true;
        }
		

        #endregion
      }
}
