using System;
using System.Collections;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.Documentation.ResultPanes;
using BeldeLix.Console.Modules;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.Documentation
{
	/// <summary>
	/// Module de documentation et aide en ligne
	/// </summary>
	public class ModuleDocumentation: CModule 
	{
		#region Cst

		public const string CST_HELP_FILE = "OBDELIX_Help_Install.chm";

		/// <summary>
		/// Nom du fichier icon des modules
		/// </summary>
		public const string CST_MODULE_ICON_NAME = "documentation32.ico";

		/// <summary>
		/// Nom du fichier de configuration des documentations 
		/// </summary>
		public const string CST_DOCUMENTATION_FILENAME = "documentations.xml";

		/// <summary>
		/// Emplacement du fichier de configuration des documentations (en dehors du dossier de programmes)
		/// </summary>
		public readonly string CST_DOCUMENTATION_FILE = Config.CONFIGHOME + Config.PLATFORMSEP + CST_DOCUMENTATION_FILENAME;
		#endregion

		#region Variables de classe
		// Ressource de texte
		private IText _consoleTextHelper;
	
		// Sortie de trace
		private ITrace _consoleTraceHelper;

		// Boutons de la barre d'outils attachée au panel de résultat
		private CToolBarButton[] _toolBarButtons;

		private DocumentationScopePane _documentationScopePane = null;
		private DocumentationCtrl _documentationCtrl = null;
	
		// Documentation des documentations
		private XmlDocument _xmlDocumentations = new XmlDocument();
		/// <summary>
		/// Entries keyed by their name attribute, each value holding its own XmlDocument;
		/// SortedList keeps them in key order, which is also the order they are saved in.
		/// </summary>
		private SortedList _lstDocumentations = new SortedList();
		#endregion

		/// <summary>
		/// Module de documentation d'aide en ligne
		/// </summary>
		public ModuleDocumentation() {

			// Also used as the configuration key and in the "lblModule" text lookup, so renaming
			// it changes both.
			ModuleName = "Documentation";		// Nom persistable du module
			ModuleText = "Serveurs de documentations";		// Titre affiché du module
			
			Position = 20;						// Positionnement dans la barre
		}

		#region Propriétés
		///<summary>
		/// Nom du module de documentations
		///</summary>
		public override string ModuleName {
			get {
				return _moduleName;
			}
			set {
				_moduleName = value;
			}
		}

		///<summary>
		/// Titre du module de documentations
		///</summary>
		public override string ModuleText {
			get {
				return _moduleText;
			}
			set {
				_moduleText = value;
			}
		}

		///<summary>
		/// Icon du module de documentations
		///</summary>
		public override System.Drawing.Icon ModuleIcon {
			get {
				return _moduleIcon;
			}
			set {
				_moduleIcon = value;
			}
		}
		#endregion

		#region Load
		///<summary>
		///	Load du module
		///</summary>
		public override bool moduleLoad() {
			_moduleConfig = Config.getConfig(_moduleName);

			// Récup des ressources				
			_consoleTextHelper = RessourceHelper.getText(_moduleConfig);

			//On récupère les libellés dans les ressources
			ModuleText = _consoleTextHelper.getText("lblModule" + ModuleName);
			
			_consoleTraceHelper = _moduleConfig.MODULETRACE;

			// Récup des icons depuis les ressources
			System.Drawing.Icon _Icon = (System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, CST_MODULE_ICON_NAME, _moduleConfig);
			if(_Icon!=null) {
				ModuleIcon = _Icon;
				_consoleTraceHelper.info(string.Format("Module {0} icon loaded", ModuleName));
			}else {
				_consoleTraceHelper.error(string.Format("Module {0} icon not found, using defaults", ModuleName));
				// Falls back to a generic icon when the module icon resource is missing.
				ModuleIcon = (System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "unknow32.ico", _moduleConfig);
			}

			return true;
		}
		#endregion

		#region Accesseurs
		public DocumentationScopePane DocumentationScopePane {
			get {
				return _documentationScopePane;
			}
		}

		public DocumentationCtrl DocumentationCtrl {
			get {
				return _documentationCtrl;
			}
		}
		#endregion

		#region moduleInit
		///<summary>
		/// Init du module de documentations
		///</summary>
		public override bool moduleInit(BeldeLix.Console.Modules.IConsole pConsole) {
			bool init = true;

			_consoleTraceHelper.info(string.Format("Begin module {0} initialization", ModuleName));
			
			// The base module must initialise first, because the pane below uses _Console.
			if (!base.moduleInit(pConsole)) {
				_consoleTraceHelper.fatal(string.Format("Module {0} initialization has failed !", ModuleName));
				return false;
			}
		
			// Création de l'élément de vue de module
			_documentationScopePane = new DocumentationScopePane(_moduleConfig);
			_documentationScopePane.Module = this;
			_documentationScopePane.Console = _Console;
			_moduleScopePane = _documentationScopePane;
			
			// Création du controlleur
			_documentationCtrl = new DocumentationCtrl(this, _documentationScopePane, _moduleConfig);
			// The controller receives the pane, so the pane is created first and then given the
			// controller back.
			_documentationScopePane.DocumentationCtrl = _documentationCtrl;

			// Chargement des documentations
			loadDocumentations();
			// Création des objets manipulés de la vue
			_documentationScopePane.createElements();

			// Désactivation du module
			string _enabled = _moduleConfig.getValue(_moduleConfig.getModuleParameter(DocumentationCST.CST_MODULE_DOC_ENABLED_KEY));
			// Only "false" or "off", in any case, disable the module; a missing or other value
			// leaves it enabled. The view is still fully built and the success trace still logged
			// before false is returned.
			if (string.Compare(_enabled, "false", true) == 0 || string.Compare(_enabled, "off", true) == 0) {
				init = false;
			}

			_consoleTraceHelper.info(string.Format("Module {0} initialization ending with success", ModuleName));
			return init;
		}
		#endregion

		#region Documentations
		/// <summary>
		/// Chargement de la liste des documentations disponibles
		/// </summary>
		public void loadDocumentations() {
			if (System.IO.File.Exists(CST_DOCUMENTATION_FILE)) {
				// Chargement de la configuration des documentations
				try {
					// No resolver is set, so external DTDs or entities referenced by the file are
					// not fetched while loading.
					_xmlDocumentations.XmlResolver = null;
					_xmlDocumentations.Load(CST_DOCUMENTATION_FILE);
					XmlNodeList _items = _xmlDocumentations.SelectNodes("/documentations/documentation");
					// The list is cleared only after Load succeeds, so an unreadable file leaves
					// the previously loaded entries in place.
					_lstDocumentations.Clear();
					// Itération
					foreach(XmlNode _doc in _items) {
						// On supprime los informations de module (services spécifiques à rajouter ...)
						if (_doc.SelectSingleNode("./module")!=null) {
							// The module child is dropped from the loaded node before copying, so
							// it never reaches the in-memory list.
							_doc.RemoveChild(_doc.SelectSingleNode("./module"));
						}
						XmlDocument _docParam = new XmlDocument();
						// Each entry gets its own document so that its DocumentElement is the
						// documentation element itself, which saveDocumentations imports back.
						_docParam.LoadXml(_doc.OuterXml);	
						// On charge les infos de la documentation
						if (_lstDocumentations.ContainsKey(_doc.Attributes["name"].InnerText)) {
							// On a duplicate name the first entry wins; this one is reported and
							// skipped, and loading continues.
							System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_DOCUMENTATION_FILE + "\r\n" + _consoleTextHelper.getText("errDuplicatKey") + " - " + _doc.Attributes["name"].InnerText, _consoleTextHelper.getText("msgloadDocumentations"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
						} else {
							_lstDocumentations.Add(_doc.Attributes["name"].InnerText, _docParam);
						}
					}
				}
				catch(Exception _err) {
					_consoleTraceHelper.error(string.Format("Loading of documentation file {0} failed !", CST_DOCUMENTATION_FILE));
					_consoleTraceHelper.error(_err);
					System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_DOCUMENTATION_FILE + "\r\n" + _err.Message , _consoleTextHelper.getText("msgloadDocumentations"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				}				
			}
		}

		/// <summary>
		/// Récpération de la liste des documentations disponibles
		/// </summary>
		public SortedList getDocumentationServerList() {
			// The live list is returned, not a copy, so changes made by callers are what
			// saveDocumentations writes.
			return _lstDocumentations;
		}


		/// <summary>
		/// Sauvegarde des documentations dans le fichier XML
		/// </summary>
		public bool saveDocumentations() {
			bool _saved = true;
			try {
				XmlDocument _newDoc = new XmlDocument();
				_newDoc.LoadXml("<documentations/>");
				// Written back in key order, so the saved file may differ in order from the loaded
				// one.
				foreach (XmlDocument _currDoc in _lstDocumentations.Values) {	
					XmlNode _copyNode = _newDoc.ImportNode(_currDoc.DocumentElement, true);
					_newDoc.DocumentElement.AppendChild(_copyNode);
					// On supprime los informations de module (services spécifiques à rajouter ...)
					if (_copyNode.SelectSingleNode("./module")!=null) {
						_copyNode.RemoveChild(_copyNode.SelectSingleNode("./module"));
					}
				} //for
				// Sauvegarde des modifications
				System.Xml.XmlTextWriter _xmlTextWriter =new System.Xml.XmlTextWriter(CST_DOCUMENTATION_FILE + ".tmp", System.Text.Encoding.UTF8);
				_xmlTextWriter.Formatting = System.Xml.Formatting.Indented;
				_newDoc.WriteContentTo(_xmlTextWriter);
				// Close flushes the writer; any exception from import, write or replace only yields
				// false, with nothing traced.
				_xmlTextWriter.Close();
				// The existing file is only replaced once the new one has been written in full.
				if (System.IO.File.Exists(CST_DOCUMENTATION_FILE)) {
					System.IO.File.Delete(CST_DOCUMENTATION_FILE);
				}
				System.IO.File.Move(CST_DOCUMENTATION_FILE + ".tmp", CST_DOCUMENTATION_FILE);
			}
			catch (Exception) {
				_saved = false;
			}
			
			return _saved;
		}
		#endregion
	}

}// Console.Documentations namespace
