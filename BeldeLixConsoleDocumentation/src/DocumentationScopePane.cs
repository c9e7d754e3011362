/*
 * Builds and drives the documentation module's tree pane: each configured documentation server
 * becomes a tree element, and each solution it publishes can become a child of that element.
 * createElements turns the module's server list of XmlDocument definitions into elements, and
 * _lstDocumentationElements indexes them by their name attribute. NewDoc, DelDoc and
 * loadDocumentationServer change that index and then rebuild Elements from its values. Selecting
 * or double-clicking an element sets SelectedElement and calls initMenu, which rebuilds the
 * toolbars and menus for the new selection. The Module and DocumentationCtrl properties must both
 * be assigned before any menu or element handler runs.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

using log4net;


using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Comm;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.Documentation
{
	/// <summary>
	/// Cette classe gère l'arborescence du module de documentation.
	/// </summary>
	public class DocumentationScopePane : CModuleScopePane
	{
		/// <summary>
		/// Le trace Log4net.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		#region"Attributs"

		/// <summary>
		/// La configuration courante.
		/// </summary>
		private Config _cfgConfig;

		/// <summary>
		/// La ressource texte.
		/// </summary>
		private IText _consoleTextHelper;

		/// <summary>
		/// Le trace.
		/// </summary>
		private ITrace _consoleTraceHelper;

		/// <summary>
		/// Le gestionnaire de contrôles
		/// </summary>
		private DocumentationCtrl _documentationCtrl;

		/// <summary>
		/// Rangement des documents dans un sortedlist pour accès par clé.
		/// </summary>
		private SortedList _lstDocumentationElements = new SortedList();
		#endregion
	
		#region"Constructeur"
		/// <summary>
		/// Le constructeur de classe.
		/// </summary>
		/// <param name="pConfig">Configuration courante.</param>
		public DocumentationScopePane(Config pConfig) : base()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("["+ "pConfig=\"" + pConfig.CONFIGNAME + "\""+"]");
			}

			// Stockage de la configuration
			this._cfgConfig = pConfig ;
			// Both helpers are set once for the pane's lifetime. Every label, tooltip and message
			// in initMenu, NewDoc and loadDocumentationServer is fetched by key through
			// _consoleTextHelper.
			this._consoleTextHelper = RessourceHelper.getText(this._cfgConfig) ;
			this._consoleTraceHelper = pConfig.MODULETRACE ;
		}
		#endregion

		#region"Accesseurs"
		/// <summary>
		/// Le module associé.
		/// </summary>
		public override IModule Module
		{
			get 
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				return base.Module; 
			}
			set 
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				if (log.IsDebugEnabled)
				{
					log.Debug("["+ "value=\"" + value + "\""+"]");
				}

				// base.Module must be stored before initMenu runs, because initMenu reads
				// _module.ModuleText and writes ModuleToolBar and ModuleMenu through
				// ModuleDocumentation. So each module assignment rebuilds the menus.
				base.Module = value;
				this.initMenu();
			}
		}

		/// <summary>
		/// Accesseur en lecture/écriture du module sous sa forme typée.
		/// </summary>
		public ModuleDocumentation ModuleDocumentation
		{
			get 
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				// The cast throws InvalidCastException if Module holds another IModule type; a
				// null Module gives null.
				return (ModuleDocumentation)this.Module; 
			}
			set 
			{ 
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				if (log.IsDebugEnabled)
				{
					log.Debug("["+ "value=\"" + value + "\""+"]");
				}

				// Goes through Module rather than base.Module, so assigning the typed module also
				// rebuilds the menus.
				this.Module = value;
			}
		}

		/// <summary>
		/// Contrôleur de documentation
		/// </summary>
		public virtual DocumentationCtrl DocumentationCtrl
		{
			get 
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				return this._documentationCtrl; 
			}
			set 
			{ 
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				if (log.IsDebugEnabled)
				{
					log.Debug("["+ "value=\"" + value + "\""+"]");
				}

				// No member of this class checks _documentationCtrl for null. NewDoc, RefreshDoc,
				// the click handlers and loadDocumentationServer all dereference it, so it must be
				// set first.
				this._documentationCtrl = value; 
			}
		}
		#endregion

		#region"Méthodes"
		/// <summary>
		/// Méthode d'initialisation du menu de la vue.
		/// </summary>
		public void initMenu()
		{
			// Called on every selection change and each module assignment, initMenu creates fresh
			// button and menu objects on each call. The layout depends only on whether
			// getSelectedElement returns an element.
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			//Barre d'outils de l'arborescence
			CToolBarButton buttAddDoc = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16new.ico", this._cfgConfig), new System.EventHandler(this.NewDoc));
			// The tree-pane buttons use 16-pixel icons and the view buttons use 32-pixel icons,
			// but both sets call the same NewDoc and DelDoc handlers.
			buttAddDoc.ToolTipText = this._consoleTextHelper.getText("tipAddDoc");
			buttAddDoc.Text = this._consoleTextHelper.getText("btnAddDoc");
			CToolBarButton buttDelDoc = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16del.ico", this._cfgConfig), new System.EventHandler(this.DelDoc));
			buttDelDoc.ToolTipText = this._consoleTextHelper.getText("tipDelDoc");
			buttDelDoc.Text = this._consoleTextHelper.getText("btnDelDoc");

			//Barre d'outils de la vue
			CToolBarButton viewButtAddDocServer = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "docsrv32new.ico", this._cfgConfig), new System.EventHandler(this.NewDoc));
			viewButtAddDocServer.ToolTipText = this._consoleTextHelper.getText("tipAddDoc");
			viewButtAddDocServer.Text = this._consoleTextHelper.getText("btnAddDoc");
			CToolBarButton viewButtDelDocServer = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "docsrv32del.ico", this._cfgConfig), new System.EventHandler(this.DelDoc));
			viewButtDelDocServer.ToolTipText = this._consoleTextHelper.getText("tipDelDoc");
			viewButtDelDocServer.Text = this._consoleTextHelper.getText("btnDelDoc");
			// viewButtSep and viewButtSep2 are the same instances placed in both the module
			// toolbar and ScopeSmallToolBar below.
			CToolBarButton viewButtSep = new CToolBarButton();
			viewButtSep.Separator = true;

			CToolBarButton buttRefreshDoc = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig), new System.EventHandler(this.RefreshDoc));
			buttRefreshDoc.ToolTipText = this._consoleTextHelper.getText("tipRefreshDoc");
		
			CToolBarButton viewButtSep2 = new CToolBarButton();
			viewButtSep2.Separator = true;
			CToolBarButton viewButtHelp = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", this._cfgConfig), new System.EventHandler(this.HelpDoc));
			viewButtHelp.ToolTipText = this._consoleTextHelper.getText("tipHelpDoc");;
		

			//Menu de l'arborescence
			CMenuEntry menuArboAddDoc = new CMenuEntry(this._consoleTextHelper.getText("mnuNewDoc") , (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16new.ico", this._cfgConfig), new System.EventHandler(this.NewDoc));
			CMenuEntry menuArboDelDoc = new CMenuEntry(this._consoleTextHelper.getText("mnuSupprDoc") , (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16del.ico", this._cfgConfig), new System.EventHandler(this.DelDoc));
			CMenuEntry menuArboSep = new CMenuEntry();
			menuArboSep.Separator = true;
			CMenuEntry menuArboRefreshDoc = new CMenuEntry(this._consoleTextHelper.getText("mnuRefreshDoc"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig), new System.EventHandler(this.RefreshDoc));
			// The children given here are replaced in both branches below, so only the menu title,
			// the module's text, is kept from this constructor call.
			CMenuEntry menuScope = new CMenuEntry(_module.ModuleText, new CMenuEntry[]{
				menuArboAddDoc,
				menuArboDelDoc,
				menuArboSep,
				menuArboRefreshDoc});

			//par précaution
			if (this.getSelectedElement() != null)
			{
				// With a selection, the tree menu gains entries that open the server pane and the
				// publications pane for the selected element's Tag.
				IModuleScopeElement elem = this.getSelectedElement();

				//Menu de l'arborescence
				CMenuEntry menuArboDocServer = new CMenuEntry(this._consoleTextHelper.getText("mnuAffDocumentationServer") , (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "docsrv16.ico", this._cfgConfig), new System.EventHandler(this.menuDocumentationServer_Clicked));
				CToolBarButton viewButtDocServer = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "docsrv32.ico", this._cfgConfig), new System.EventHandler(this.menuDocumentationServer_Clicked));
				viewButtDocServer.ToolTipText = this._consoleTextHelper.getText("tbcConfig");
				// RefreshDoc finds the pressed pane button by comparing its Text with these
				// btnConfig and btnPublications strings, so changing these texts changes what a
				// refresh reloads.
				viewButtDocServer.Text = this._consoleTextHelper.getText("btnConfig");
				CMenuEntry menuArboDocPub = new CMenuEntry(this._consoleTextHelper.getText("mnuAffDocPublications") , (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doclink16.ico", this._cfgConfig), new System.EventHandler(this.menuPublications_Clicked));
				CToolBarButton viewButtDocPub = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doclink24.ico", this._cfgConfig), new System.EventHandler(this.menuPublications_Clicked));
				viewButtDocPub.ToolTipText = this._consoleTextHelper.getText("tbcPublications");
				viewButtDocPub.Text = this._consoleTextHelper.getText("btnPublications");

				CMenuEntry menuArboSep2 = new CMenuEntry();
				menuArboSep2.Separator = true;

				CToolBarButton viewButtSep3 = new CToolBarButton();
				viewButtSep3.Separator = true;

				menuScope.Childs = new CMenuEntry[]{
								  menuArboAddDoc,
								  menuArboDelDoc,
								  menuArboSep,
								  menuArboDocServer,
								  menuArboDocPub,
								  menuArboSep2,
								  menuArboRefreshDoc
							  };

				// With a selection, the module toolbar drops refresh and help and offers the two
				// pane buttons instead.
				this.ModuleDocumentation.ModuleToolBar = new CToolBarButton[]{ 
																  viewButtAddDocServer, 
																  viewButtDelDocServer, 
																  viewButtSep,
																  viewButtDocServer,
																  viewButtDocPub
															  };
			}
			else
			{
				menuScope.Childs = new CMenuEntry[]{
								  menuArboAddDoc,
								  menuArboDelDoc,
								  menuArboSep,
								  menuArboRefreshDoc};

				// Without a selection there is nothing to show in a pane, so the module toolbar
				// offers refresh and help.
				this.ModuleDocumentation.ModuleToolBar = new CToolBarButton[]{
															  viewButtAddDocServer, 
															  viewButtDelDocServer, 
															  viewButtSep,
															  buttRefreshDoc,
															  viewButtSep2,
															  viewButtHelp
														  };
			}

			//scopepane
			this.ScopeSmallToolBar = new CToolBarButton[]{
													 buttAddDoc, 
													 buttDelDoc, 
													 viewButtSep,
													 buttRefreshDoc,
													 viewButtSep2,
													 viewButtHelp
												 };

			// ModuleMenu has a single top-level entry, titled with the module text, that holds the
			// tree entries chosen above.
			this.ModuleDocumentation.ModuleMenu = new CMenuEntry[]{
															  menuScope
														  };  
		}

		/// <summary>
		/// Méthode de création des différents composants du scope.
		/// </summary>
		public void createElements()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			// createElements rebuilds the top level of the tree from the module's server list. It
			// makes one element per definition, in the list's key order, and replaces
			// _lstDocumentationElements with a new index keyed by each definition's name
			// attribute.
			IModuleScopeElement docElemSelect = this.getSelectedElement();
			XmlDocument docSelect = null;
			if (docElemSelect != null)
			{
				docSelect = (XmlDocument)(docElemSelect.Tag);
			}
			// Each value is read as an XmlDocument whose root has name and type attributes and
			// label, configpath, comment and servername children. A missing child makes
			// SelectSingleNode return null, and the InnerText access then throws.
			SortedList docServerList = this.ModuleDocumentation.getDocumentationServerList();
			ArrayList scopeElementList = new ArrayList();
			SortedList dictScopeElemIDKey = new SortedList();

			//Docs
			foreach(DictionaryEntry entry in docServerList)
			{
				//docServer recupéré
				XmlDocument oDocServer= (XmlDocument)entry.Value;
				//Construction de l'arbre des solutions pour chaque docserver
				XmlNode nodeDoc = oDocServer.DocumentElement;
				// Acquisition du  nom de la solution.
				string sDocName = nodeDoc.Attributes["name"].InnerText;
				// Acquisition du  type de la solution.
				string sDocTypeComponent = nodeDoc.Attributes["type"].InnerText;
				//Acquisition du label
				string sDocLabel = nodeDoc.SelectSingleNode("./label").InnerText;
				//Acquisition du chemin du répertoire de conf
				string sDocConfigPath = nodeDoc.SelectSingleNode("./configpath").InnerText;
				//Acquisition du commentaire
				string sDocComment = nodeDoc.SelectSingleNode("./comment").InnerText;
				// The resolved full host name is used only for the display text.
				string sSrvName = Serveur.getFullHostName(nodeDoc.SelectSingleNode("./servername").InnerText , this._cfgConfig);

				Icon _icDynFolder = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "docsrv16.ico", this._cfgConfig);
				string sComp = string.Format("[ID : {0}]", sDocName);
				// The display text puts the label before the ID. For example, name DOC1 with label
				// Manuals gives "Manuals [ID : DOC1]". With an empty label it gives "DOC1", the
				// motOn word, the host name, then "[ID : DOC1]".
				if (sDocLabel != null && sDocLabel != "")
				{
					sComp = sDocLabel + " " + sComp;
				}
				else
				{
					sComp = sDocName + " " + this._consoleTextHelper.getText("motOn") + " " + sSrvName +" "+sComp;
				}

				CModuleScopeElement elemConfig = new CModuleScopeElement(sComp, _icDynFolder);
				elemConfig.Select += new CancelEventHandler(elem_Select);
				elemConfig.DoubleClick += new EventHandler(elem_DoubleClick);
				//Tag
				XmlDocument xmlDocTmp = new XmlDocument();
				// Reloading OuterXml gives the element its own XmlDocument, so later changes to
				// the module's list entry do not alter this Tag.
				xmlDocTmp.LoadXml(oDocServer.OuterXml);
				elemConfig.Tag = xmlDocTmp;
								
				//on en fait aussi un sortedlist pour pouvoir y accéder par son id directement
				dictScopeElemIDKey.Add(sDocName, elemConfig);
				scopeElementList.Add(elemConfig);
			}
			// The new index replaces the old one wholesale. The new elements have no children, so
			// solution sub-elements built earlier by loadDocumentationServer are not carried over.
			this._lstDocumentationElements.Clear();
			this._lstDocumentationElements = dictScopeElemIDKey;

			//Ajout des documentations au scopepane
			this.Elements = (IModuleScopeElement[])scopeElementList.ToArray(typeof(CModuleScopeElement));
		}

		/// <summary>
		/// Méthode de création d'un nouveau document.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Evénement associé.</param>
		public void NewDoc(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			//Appel fenêtre secondaire des docs
			AdxFrmInstallation.InstallationType insType = AdxFrmInstallation.InstallationType.ITEM;
			// NewDoc lets the user pick a component of kind DOC in the installation dialog, then
			// writes its definition to the module's list and saves it. It then rebuilds the tree
			// and opens the new server's pane.
			AdxFrmInstallation.GetItemComponentDelegate aDelegateResponse = new AdxFrmInstallation.GetItemComponentDelegate(this._documentationCtrl.GetItemComponentDelegate);
			AdxFrmInstallation oForm1 = new AdxFrmInstallation(insType, null , aDelegateResponse , new string[]{"DOC"}, null , false , true , this._cfgConfig);
			if (oForm1.ShowDialog()==DialogResult.OK)
			{
				// The test that follows proceeds when the component's name is not yet in the
				// server list. If the name is already there, it proceeds only when the user
				// answers Yes to replacing it.
				IAdxComponent obdelixSelectedComponent = (IAdxComponent)oForm1.SelectedObject;
				//Gestion de l'existence préalable de la documentation
				if (!this.ModuleDocumentation.getDocumentationServerList().Contains(obdelixSelectedComponent.Name) || (MessageBox.Show( this._consoleTextHelper.getText("errDocIdentifiantExist") , this._consoleTextHelper.getText("titImportDoc"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes))
				{
					string idx = obdelixSelectedComponent.Name;
					string type = obdelixSelectedComponent.Type;
					string label = "";
					string conf = obdelixSelectedComponent.dictionnaryGet("component.doc.path");
					string comment = "";
					string server = Serveur.getFullHostName(obdelixSelectedComponent.ServerName , this._cfgConfig);
					// The definition is assembled as text with the same shape createElements
					// reads. The label and comment are left empty, and configpath comes from the
					// component's component.doc.path entry.
					string docDef = "<documentation name=\"" + idx + "\" type=\"" + type + "\">" + 
						"<label>" + label +  "</label>" +
						"<comment>" + comment + "</comment>" + 
						"<configpath>" + conf + "</configpath>" + 
						"<servername>"+ server + "</servername>" + 
						"</documentation>";
					
					XmlDocument xmlDocDef = new XmlDocument();
					xmlDocDef.LoadXml(docDef);
				
					//Stocker les documentations au fur à mesure du traitement et persistage
					this.ModuleDocumentation.getDocumentationServerList().Remove(obdelixSelectedComponent.Name);
					// SortedList.Add throws on an existing key, so the Remove just before it turns
					// this into a replace. saveDocumentations then persists the whole list.
					this.ModuleDocumentation.getDocumentationServerList().Add(obdelixSelectedComponent.Name , xmlDocDef);
					this.ModuleDocumentation.saveDocumentations();

					//on retire des éléments de la vue l'élément sélectionné
					this._lstDocumentationElements.Remove(obdelixSelectedComponent.Name);
					
					//création du scopeelement
					string sComp = string.Format("[ID : {0}]", obdelixSelectedComponent.Name);
					// label is always empty at this point, so the display text always takes the
					// name, motOn and server form.
					if (label != null && label != "")
					{
						sComp = label + " " + sComp;
					}
					else
					{
						sComp = idx + " " + this._consoleTextHelper.getText("motOn") + " " + server +" "+sComp;
					}
					
					CModuleScopeElement elemConfig = new CModuleScopeElement(sComp, (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "docsrv16.ico", this._cfgConfig) );
					elemConfig.Select += new CancelEventHandler(elem_Select);
					elemConfig.DoubleClick += new EventHandler(elem_DoubleClick);
					//Tag
					XmlDocument xmlDocTmp = new XmlDocument();
					xmlDocTmp.LoadXml(xmlDocDef.OuterXml);
					elemConfig.Tag = xmlDocTmp;
					
					// The earlier Remove on this index keeps Add from throwing when an existing
					// documentation is replaced.
					this._lstDocumentationElements.Add(obdelixSelectedComponent.Name , elemConfig);

					CModuleScopeElement[] docServerList = new CModuleScopeElement[this._lstDocumentationElements.Values.Count];
					this._lstDocumentationElements.Values.CopyTo(docServerList, 0);			
					// The double-click path runs before Elements is reset: it selects the new
					// element, rebuilds the menus and loads the server pane for its Tag.
					this.elem_DoubleClicked(elemConfig);
					this.Elements = (IModuleScopeElement[])docServerList;

				}
			}
		}

		/// <summary>
		/// Méthode de suppression d'un document.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Evénement associé.</param>
		public void DelDoc(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			// DelDoc removes the selected documentation from the module list, persists it and
			// removes it from the tree. The key is the name attribute of the selected element's
			// Tag.
			IModuleScopeElement docElemSelected = this.getSelectedElement();
			// Nothing is deleted unless an element is selected and Console.setModulePanel(null)
			// returns true. A publication child carries its server's definition as Tag, so
			// deleting while a child is selected removes its parent server.
			if ((docElemSelected != null) && (this.Console.setModulePanel(null)))
			{
				// Acquisition du  tag.
				XmlDocument compTag = (XmlDocument) docElemSelected.Tag;
				// Acquisition du  nom de la solution.
				string compName = compTag.DocumentElement.Attributes["name"].InnerText;
				//Supprimer l'élément du XMLDoc
				this.ModuleDocumentation.getDocumentationServerList().Remove(compName);
				//persistance de la solution xml supprimée
				this.ModuleDocumentation.saveDocumentations();

				// The view index must lose the same key, or the rebuilt Elements would still show
				// the deleted server.
				this._lstDocumentationElements.Remove(compName);

				CModuleScopeElement[] docsServer = new CModuleScopeElement[this._lstDocumentationElements.Values.Count];
				this._lstDocumentationElements.Values.CopyTo(docsServer, 0);			
				// The selection is cleared before Elements is replaced, so it does not point at
				// the removed element.
				this.SelectedElement = null;
				this.Elements = (IModuleScopeElement[])docsServer;
			}
		}

		/// <summary>
		/// Méthode de rafraîchissement d'un document.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Evénement associé.</param>
		public void RefreshDoc(object sender, EventArgs e)
		{
			// RefreshDoc reloads the definitions through the module and rebuilds the tree. If an
			// element is still selected, it then reloads whichever pane button is pressed.
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			//Rechargement des documentations configurées
			((ModuleDocumentation)(this.Module)).loadDocumentations();

			this.createElements();

			//Ensuite si une sol est sélectionnée ajout des outils pour un element sélectionné
			if (this.SelectedElement != null)
			{
				XmlDocument xmlDocSelected = (XmlDocument)(this.getSelectedElement().Tag);
				IToolBarButton[] panelToolBar = this.ModuleDocumentation.ModuleToolBar;
				// Only pushed buttons are checked, and each is matched to a pane by its Text. A
				// pushed button whose Text matches neither btnConfig nor btnPublications reloads
				// nothing.
				for (int i = 0; i < panelToolBar.Length ; i++) 
				{
					if (panelToolBar[i].Pushed)
					{
						if ((panelToolBar[i]).Text == this._consoleTextHelper.getText("btnConfig"))
						{
							this._documentationCtrl.loadDocumentationServerResultPane(xmlDocSelected);
						}
						else if ((panelToolBar[i]).Text == this._consoleTextHelper.getText("btnPublications"))
						{
							this._documentationCtrl.loadDocsPublicationsResultPane(xmlDocSelected);
						}
					}
				}
			}
		}

		/// <summary>
		/// Méthode d'affichage de l'aide associée au document.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Evénement associé.</param>
		public void HelpDoc(object sender, EventArgs e)
		{
			// HelpDoc opens the help resource at the documentation server topic; when the resource
			// lookup returns null, nothing is shown.
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			//Ouverture du chm sur fiche adhoc type Btn on ne passe pas en paramètre le pointeur sur la fenetre console
			HelpObject help = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "OBDELIX_Help_Install.chm" ,this._cfgConfig);
			//Focus sur la table des matières de la page affichée
			if (help != null)
			{
				// A new, unparented Button is passed as the owner control, so the help window is
				// not tied to the console window.
				help.ShowHelpTopic(new Button() , "CONSOLE/SRVDOC.htm");
			}
		}

		/// <summary>
		/// Shows the server pane for the selected element's Tag; it does nothing when nothing is
		/// selected.
		/// </summary>
		private void menuDocumentationServer_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			IModuleScopeElement _selectedElem = this.getSelectedElement();
			if  (_selectedElem != null)
			{
				XmlDocument xmlDocSelected = (XmlDocument)(_selectedElem.Tag);
				this._documentationCtrl.loadDocumentationServerResultPane(xmlDocSelected);
			}
		}

		/// <summary>
		/// Shows the publications pane for the selected element's Tag; it does nothing when nothing
		/// is selected.
		/// </summary>
		private void menuPublications_Clicked(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			IModuleScopeElement _selectedElem = this.getSelectedElement();
			if  (_selectedElem != null)
			{
				XmlDocument xmlDocSelected = (XmlDocument)(_selectedElem.Tag);
				this._documentationCtrl.loadDocsPublicationsResultPane(xmlDocSelected);
			}
		}

		/// <summary>
		/// Registered only on server elements, this handler routes to elem_DoubleClicked with the
		/// sender as the element.
		/// </summary>
		private void elem_DoubleClick(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			this.elem_DoubleClicked((IModuleScopeElement)sender);
		}

		/// <summary>
		/// Selects the element and rebuilds the menus first, then loads the server pane from the
		/// element's Tag.
		/// </summary>
		private void elem_DoubleClicked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("["+ "pElem=\"" + pElem + "\""+"]");
			}

			this.elem_Selectionned(pElem);
			
			//Afficher ou revisualiser les informations du serveur de documentation.
			this._documentationCtrl.loadDocumentationServerResultPane((XmlDocument)(pElem.Tag));
		}

		/// <summary>
		/// The CancelEventArgs is never set to cancel, so every selection of a server element is
		/// accepted.
		/// </summary>
		private void elem_Select(object sender, CancelEventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			this.elem_Selectionned((IModuleScopeElement)sender);
		}

		/// <summary>
		/// Every selection change goes through here or through elemFold_Selectionned; each stores
		/// the element and rebuilds the menus, since initMenu's layout depends on the selection.
		/// </summary>
		private void elem_Selectionned(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("["+ "pElem=\"" + pElem + "\""+"]");
			}
			//ELement sélectionné = serveur de documentation
			this.SelectedElement = pElem;
			this.initMenu();
		}

		/// <summary>
		/// Registered only on solution child elements built by loadDocumentationServer.
		/// </summary>
		private void elemFold_DoubleClick(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			this.elemFold_DoubleClicked((IModuleScopeElement)sender);
		}

		/// <summary>
		/// A solution child's Tag is its server's definition, so the publications pane is loaded
		/// for the whole server, not for the single solution.
		/// </summary>
		private void elemFold_DoubleClicked(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("["+ "pElem=\"" + pElem + "\""+"]");
			}

			this.elem_Selectionned(pElem);
			//Afficher ou revisualiser les informations des publications.
			this._documentationCtrl.loadDocsPublicationsResultPane((XmlDocument)(pElem.Tag));
		}

		/// <summary>
		/// Like elem_Select, this never cancels the selection.
		/// </summary>
		private void elemFold_Select(object sender, CancelEventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			this.elemFold_Selectionned((IModuleScopeElement)sender);
		}

		/// <summary>
		/// This does the same as elem_Selectionned: it stores the element and rebuilds the menus.
		/// </summary>
		private void elemFold_Selectionned(IModuleScopeElement pElem)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("["+ "pElem=\"" + pElem + "\""+"]");
			}
			this.SelectedElement = pElem;
			this.initMenu();
		}

		/// <summary>
		/// Méthode de chargement d'un docserver et des documents qu'il publie.
		/// </summary>
		/// <param name="pxmlDocServer">Document de définition d'un docserver.</param>
		public bool loadDocumentationServer(XmlDocument pxmlDocServer) 
		{
			// loadDocumentationServer returns false only when the controller's loadDocumentation
			// fails. Connection, file and parse failures are reported in message boxes while the
			// method still returns true.
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("["+ "pxmlDocServer=\"" + pxmlDocServer + "\""+"]");
			}
			//Chargement du serveur de documents
			bool _success = this._documentationCtrl.loadDocumentation(pxmlDocServer);
			if (_success)
			{
				//Chargement documents publiés 
				//Récupération publication
				Serveur svr = ServeurProvider.getServeur(pxmlDocServer.DocumentElement.SelectSingleNode("./servername").InnerText , _cfgConfig);
				//Connexion au serveur
				if (this._documentationCtrl.chargeServeur(svr, this._cfgConfig))
				{
					string retour = null; 
					//Reconnexion au serveur en tant que SadFsq
					SadFsq sadFs = new SadFsq(svr , this._cfgConfig);
					// When connect does not return CST_RESPONSE_OK, nothing more happens; the
					// alert was not yet opened and close is not called.
					retour = sadFs.connect();
					if (retour == AdxServeur.CST_RESPONSE_OK)
					{
						// The alert stays open during the transfer; each exit path below closes
						// it, and the error paths may close it twice.
						this.Console.FastDialog.alert( IConsoleAlertIcon.Info, this._consoleTextHelper.getText("msgLoadDocPubs"));
						//Chargement du fichier de publication
						string strPathFileDocPubs = pxmlDocServer.DocumentElement.SelectSingleNode("./module/component.doc.path").InnerText;
						// The publication file sits in the directory named by
						// module/component.doc.path, joined with the separator of the server's
						// platform. For example, a path /docs on Unix with the Unix separator
						// gives /docs, then the separator, then CST_PUBLISH_FILENAME.
						if (sadFs.PlateForm == ConfigCST.CST_UNIX )
						{
							strPathFileDocPubs = strPathFileDocPubs + ConfigCST.CST_UNIX_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME ;
						}
						else
						{
							strPathFileDocPubs = strPathFileDocPubs + ConfigCST.CST_WIN32_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME ;
						}
						// If the file does not exist, the code skips straight to closing the
						// connection and the alert, with no message.
						if (sadFs.isFileExist(strPathFileDocPubs) == AdxServeur.CST_RESPONSE_OK)
						{
							byte[] bufXmlDoc = null;
							retour = sadFs.getFile(strPathFileDocPubs , out bufXmlDoc);
							if (retour != AdxServeur.CST_RESPONSE_OK)
							{
								this.Console.StatusText = this._consoleTextHelper.getText("errGetDocPubs");
								this.Console.FastDialog.closeAlert();
								MessageBox.Show( this._consoleTextHelper.getText("errGetDocPubs") + "\r\n" + retour ,
									this._consoleTextHelper.getText("titGetDocPubs"),MessageBoxButtons.OK, MessageBoxIcon.Hand);
							}
							else
							{
								//Traitement du fichier de publication
								try 
								{
									XmlDocument xmlDocPublish = new XmlDocument();
									// StreamReader over the raw bytes decodes as UTF-8 unless a
									// byte order mark names another encoding.
									System.IO.StreamReader sr = new System.IO.StreamReader(new System.IO.MemoryStream(bufXmlDoc));
									string strFile = sr.ReadToEnd();
									sr.Close();
									// After parsing, the server's own tree element is looked up in
									// _lstDocumentationElements by the definition's name
									// attribute. If it is absent, element is null and its first
									// use throws inside this try, which shows up as the
									// errLoadDocPubs message.
									xmlDocPublish.LoadXml(strFile);
									// Existence des solutions.
									XmlNodeList cptNodeList = xmlDocPublish.SelectNodes("/solutions/solution");
									 
									//récupérer le docserver concerné
									CModuleScopeElement element = (CModuleScopeElement)(this._lstDocumentationElements[(string)pxmlDocServer.DocumentElement.Attributes["name"].InnerText]);
							
									//Si des solutions ont été chargées, construction d'un ScopeElement par solution
									if (cptNodeList.Count > 0) 
									{
										//Acquisition de la liste des solutions de la console.
										CAdxSolutionList oSolList = ModuleCtrl.getSolutionListDelegate();
										// For each solution node, a solution object is built by
										// the factory from its type attribute, filled from the
										// node's XML, and turned into a child element.
										ArrayList solElemList = new ArrayList();

										//Parcours de la liste des noeuds dans la publication de la documentation
										foreach (XmlNode nodeSol in cptNodeList)
										{
											// Acquisition du  document Xml de la solution.
											XmlDocument xmldocSol = new XmlDocument();
											xmldocSol.LoadXml(nodeSol.OuterXml);

											// Création de la solution.
											IAdxSolution sol = CAdxSolutionFactory.getAdxSolutionFromType(nodeSol.Attributes["type"].InnerText , true , this._cfgConfig);
											sol.fromXmlDef(xmldocSol);
						
											//cration d'un ScopeElement: pour faire le lien avec sol dans l'arborescence
											string sSol =  string.Format("[ID : {0}]", sol.Name);
											if (sol.Label != null && sol.Label != "")
											{
												sSol = sol.Label + " "+sSol;
											}
											//Tag
											CModuleScopeElement elemSol = new CModuleScopeElement(sSol);
											elemSol.Select += new CancelEventHandler(elemFold_Select);
											elemSol.DoubleClick += new EventHandler(elemFold_DoubleClick);
											// The child's Tag is the server definition, not the
											// solution, which is why the elemFold handlers open
											// the server's publications pane.
											elemSol.Tag = pxmlDocServer;
											//Le nom est identique et le server aussi?
											if ( (oSolList.Contains(sol.Name)) && ( ((IAdxSolution)(oSolList[sol.Name])).Server == sol.Server))
											{
												// A solution whose name is in the console's solution
												// list with the same Server gets its product icon.
												// Any other solution gets the lock icon.
												elemSol.ElementIcon = ModuleCtrl.getProductIcon(sol.Type , true , this._cfgConfig); 
											}
											else
											{
												elemSol.ElementIcon = (Icon)RessourceHelper.getResource( ResourceTypes.ICON, "appliverrou16.ico" , this._cfgConfig);
											}
											solElemList.Add(elemSol);

										}
										// The children replace any built earlier, and the server
										// element is expanded to show them.
										element.Childs = (IModuleScopeElement[])(CModuleScopeElement[])solElemList.ToArray(typeof(CModuleScopeElement));
										element.Expanded = true;
								
										CModuleScopeElement[] docServerList = new CModuleScopeElement[this._lstDocumentationElements.Values.Count];
										this._lstDocumentationElements.Values.CopyTo(docServerList, 0);			
										//On reaffiche les solutions et on redistribue l'item sélectionné
										this.SelectedElement = element;
										this.Elements = (IModuleScopeElement[])docServerList;
										this.SelectedElement = element;
									}
									else
									{
										//effacer les enfants de l'element de l'arbre
										element.Childs = null;
										// With no solution nodes, the element's children are
										// cleared and the tree is rebuilt from the index with the
										// element selected.
										this.SelectedElement = element;
								
										ArrayList _docServerList = new ArrayList(this._lstDocumentationElements.Values);
										this.Elements = (IModuleScopeElement[])(CModuleScopeElement[])_docServerList.ToArray(typeof(CModuleScopeElement)) ;
									}
								}
								catch(System.Exception e)
								{
									// Parse errors, factory errors and a missing tree element all
									// end here. The alert is closed before the error box so the
									// two do not overlap.
									this.Console.FastDialog.closeAlert();
									this.Console.StatusText = this._consoleTextHelper.getText("errLoadDocPubs");
									MessageBox.Show( this._consoleTextHelper.getText("errLoadDocPubs") + "\r\n" + e.Message ,
										this._consoleTextHelper.getText("titGetDocPubs"),MessageBoxButtons.OK, MessageBoxIcon.Hand);
								}
							}
						}
						//déconnexion du serveur
						sadFs.close();
						// Reached after both a successful and a failed read; the connection is
						// closed before the alert.
						this.Console.FastDialog.closeAlert();
					}
				}
			}
			else
			{
				// Only this branch returns false; every path after a successful loadDocumentation
				// returns true.
				return false;
			}
			return true;
		}
		
		#endregion
	}
}
