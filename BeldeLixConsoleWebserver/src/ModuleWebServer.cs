/*
 * Plugs a web server administration module into the console. moduleLoad reads the module
 * configuration, localized texts, trace and tree icon. moduleInit then builds the scope pane and
 * controller, imports legacy per-folder definitions when webs.xml is absent, and loads webs.xml
 * into a name-sorted list holding one XmlDocument per server. saveWebs writes that list back as a
 * single document through a temporary file. moduleLoad must run before moduleInit, because
 * moduleInit logs through the trace helper that moduleLoad sets.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using System.Drawing;

using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Comm.Client;

namespace BeldeLix.Console.Webserver
{
	/// <summary>
	/// Description résumée de ModuleWebServer.	
	/// </summary>
	public class ModuleWebServer : CModule
	{
		#region "Ressources"

        /// <summary>
        /// Resolved from the module configuration in moduleLoad; supplies the module label and
        /// every message box text.
        /// </summary>
        private IText _consoleTextHelper;
		/// <summary>
		/// Taken from the module configuration in moduleLoad; moduleInit and the web methods log
		/// through it, so they rely on moduleLoad having run.
		/// </summary>
		private ITrace _consoleTraceHelper;

        #endregion

		#region "Variables"

        /// <summary>
        /// Created in moduleInit and null before it; moduleUnload dereferences it, so unloading
        /// relies on a prior init.
        /// </summary>
        private WebScopePane _webScopePane;
        /// <summary>
        /// Built in moduleInit after the pane, so the pane can be passed to its constructor.
        /// </summary>
        private WebCtrl _webCtrl;

		/// <summary>
		/// Instance field evaluated at construction from config constants; CST_WEB_FILENAME is
		/// const, so it is usable in this initializer.
		/// </summary>
		public readonly string CST_WEB_FILE = Config.CONFIGHOME + Config.PLATFORMSEP + CST_WEB_FILENAME;
		public const string CST_HELP_FILE = "ADX_Help_Install.chm";
		public const string CST_MODULE_ICON_NAME = "web32.ico";
		public const string CST_WEB_FILENAME = "webs.xml";

		/// <summary>
		/// Holds the whole file from the last loadWebs; per-server entries are copies, not nodes of
		/// this document.
		/// </summary>
		private XmlDocument _xmlWebs = new XmlDocument();
        /// <summary>
        /// Keys are the servers' name attributes and values are standalone XmlDocuments; the
        /// SortedList keeps name order, which saveWebs reproduces in the file.
        /// </summary>
        private SortedList _lstWebs = new SortedList();


        #endregion

        #region "Constructeurs"

		/// <summary>
		/// Constructeur
		/// </summary>
		public ModuleWebServer()
		{
			// Placeholder values; moduleLoad replaces ModuleText with the localized label.
			ModuleName = "Web";
			ModuleText = "Serveurs Web";
			Position = 40;
        }

        #endregion

        #region "Propriétées"

		/// <summary>
		/// Nom court du module
		/// </summary>
		public override string ModuleName
		{
            get
            {
                return _moduleName;
            }
			set
			{
                _moduleName = value;
			}
		}

		/// <summary>
		/// Nom du module
		/// </summary>
		public override string ModuleText
		{
            get
            {
                return _moduleText;
            }
			set
			{
                _moduleText = value;
			}
		}

		/// <summary>
		/// Icone du module
		/// </summary>
		public override Icon ModuleIcon
		{
            get
            {
                return _moduleIcon;
            }
            set
            {
                _moduleIcon = value;
            }
		}

        #endregion

        #region "Méthodes"
		/// <summary>
		/// Chargement des resources
		/// </summary>
		public override bool moduleLoad()
		{
			//
			// Recherche de la configuration pour l'initialisation du trace
			//
            _moduleConfig = Config.getConfig(_moduleName);
            _consoleTextHelper = RessourceHelper.getText(_moduleConfig);

			// Text key is built from the module name, e.g. "Web" gives "lblModuleWeb".
			ModuleText = _consoleTextHelper.getText("lblModule" + ModuleName);

			_consoleTraceHelper = _moduleConfig.MODULETRACE;

			//
			// Chargement de l'icone pour l'arbre
			//
			Icon moduleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, CST_MODULE_ICON_NAME, _moduleConfig);
			
			if(moduleIcon != null)
			{
				ModuleIcon = moduleIcon;
				_consoleTraceHelper.info(string.Format("Module {0} icon loaded", ModuleName));
			}
			else
			{
				_consoleTraceHelper.error(string.Format("Module {0} icon not found, using defaults", ModuleName));
				// Fallback icon is assigned without a null check.
				ModuleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "unknow32.ico", _moduleConfig);

			}
			return true;
		}

		/// <summary>
		/// Déchargement des ressources
		/// </summary>
		public override bool moduleUnload()
		{
            // Pane resources are released before the base class unloads the module.
            _webScopePane.scopePaneUnload();
			return base.moduleUnload();
        }

        public WebScopePane WebScopePane
        {
            get
            {
                return _webScopePane;
            }
        }

        public WebCtrl WebCtrl
        {
            get
            {
                return _webCtrl;
            }
        }

		/// <summary>
		/// Initialisation module
		/// </summary>
		public override bool moduleInit(IConsole pConsole)
		{
			bool _isEnabled = true;

			_consoleTraceHelper.info(string.Format("Begin module {0} initialization", ModuleName));

			// The base init runs first; on failure nothing is built and false is returned.
			if(!base.moduleInit(pConsole))
			{
				_consoleTraceHelper.fatal(string.Format("Module {0} initialization has failed !", ModuleName));
				return false;
			}

            _webScopePane = new WebScopePane(_moduleConfig); 
            _webScopePane.Module = this;
            _webScopePane.Console = _Console;

            // Also stored in the base field so the base class works with the same pane.
            _moduleScopePane = _webScopePane;

            _webCtrl = new WebCtrl(this,_webScopePane, _moduleConfig);
            // Pane and controller reference each other, so the link is set after both exist.
            _webScopePane.WebCtrl = _webCtrl;

            // On a pas de webs on essaie d'importer les anciens
            if (!File.Exists(CST_WEB_FILE))
            {
                // Import only runs when webs.xml is missing; once it writes the file, later inits
                // skip it.
                importOldWebs();
            }

			loadWebs();


			// Runs after loadWebs, so the web list is already filled when elements are created.
			_webScopePane.createElements();

			string isEnabled = _moduleConfig.getValue(_moduleConfig.getModuleParameter(WebCST.CST_MODULE_WEB_ENABLED_KEY));
			// Only "false" or "off", ignoring case, disables the module; any other value,
			// including an empty one, keeps it enabled. A disabled module also returns false, like
			// a failed init.
			if (string.Compare(isEnabled, "false", true) == 0 || string.Compare(isEnabled, "off", true) == 0)
			{
				_isEnabled = false;
			}


			_consoleTraceHelper.info(string.Format("Module {0} initialization ending with success", ModuleName));

			return _isEnabled;
		}

		#endregion

		#region Webs

		/// <summary>
		/// Chargement du fichier CST_WEB_FILE (webs.xml) des serveurs Web
		/// </summary>
		public void loadWebs()
		{
			// Chargement des webs
			if (File.Exists(CST_WEB_FILE))
			{
				try
				{
					// A null resolver stops external DTDs and entities from being fetched.
					_xmlWebs.XmlResolver = null;
					_xmlWebs.Load(CST_WEB_FILE);
					XmlNodeList webs = _xmlWebs.SelectNodes("/webservers/webserver");

					// Cleared only after Load succeeds, so an unparsable file leaves the previous
					// list intact; an exception inside the loop leaves it partly filled.
					_lstWebs.Clear();

					foreach(XmlNode webNode in webs)
					{
						if (webNode.SelectSingleNode("./module") != null)
						{
							// Removing the module child also alters _xmlWebs, and the per-server
							// copy never carries it.
							webNode.RemoveChild(webNode.SelectSingleNode("./module"));
						}
                        
						XmlDocument www = new XmlDocument();
						// Each server is copied into its own document, detached from _xmlWebs.
						www.LoadXml(webNode.OuterXml);

						// On a duplicate name the first entry is kept and later ones are reported
						// and skipped. A missing name attribute throws, is caught below, and stops
						// the loop.
						if (_lstWebs.ContainsKey(webNode.Attributes["name"].InnerText))
						{
							MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_WEB_FILE + "\r\n" + 
								_consoleTextHelper.getText("errDuplicatKey") + " - " + webNode.Attributes["name"].InnerText,
							_consoleTextHelper.getText("msgloadWebs"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Error);
						}
						else
						{
                            _lstWebs.Add(webNode.Attributes["name"].InnerText, www);
						}
					}
				}
				catch (Exception e)
				{
					_consoleTraceHelper.error(string.Format("Loading of web file {0} failed !", CST_WEB_FILE));
					_consoleTraceHelper.error(e);
					MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_WEB_FILE + "\r\n" + e.Message,
							_consoleTextHelper.getText("msgloadWebs"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Error);
				}
			}
        }

        public SortedList getWebServerList()
        {
            // Returns the live list, not a copy, so changes made by callers are what saveWebs
            // writes.
            return _lstWebs;
        }

		/// <summary>
		/// Import des anciennes définitions de serveurs Web
		/// </summary>
		public void importOldWebs()
		{
			string path = null;
            // Looks for a subfolder named Web_Servers, ignoring case, and takes the first match.
            string[] hierarPaths = Directory.GetDirectories(Config.DEFAULTCONFIGHOME);    // Hierarchie
			foreach (string hierarPath in hierarPaths)
			{
                DirectoryInfo hierarDir = new DirectoryInfo(hierarPath);
				if (String.Compare(hierarDir.Name,"Web_Servers",true) == 0)
				{
					path = hierarPath;
					break;
				}
			}

			// Without that folder nothing is written, so the import is tried again at the next
			// init.
			if (path != null)
			{
				try
				{
                    // The alert stays open for the whole import and is closed in the finally
                    // block.
                    _Console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgOldWebsImport"));

					XmlDocument _wwws = new XmlDocument();
					_wwws.InnerXml = "<webservers/>";

					string[] webPaths = Directory.GetDirectories(path);
					foreach (string webPath in webPaths)
					{
                        DirectoryInfo webDir = new DirectoryInfo(webPath);
						// Expected file name, e.g. folder "W1" gives "W1.webserver.xml", matched
						// ignoring case.
						string webDefFileName = webDir.Name + ".webserver.xml";
						string webDefPath = null;


						string[] webFiles = Directory.GetFiles(webPath);
						foreach (string webFile in webFiles)
						{
							FileInfo webFileInfo = new FileInfo(webFile);
							if (String.Compare(webFileInfo.Name,webDefFileName,true) == 0)
							{
								webDefFileName = webFileInfo.Name;
								webDefPath = webFile;
								break;
							}
						}

						// Folders without a matching definition file are skipped.
						if (webDefPath != null)
						{
							try
							{
                                XmlDocument importedWeb = new XmlDocument();
                                importedWeb.XmlResolver = null;
                                importedWeb.Load(webDefPath);

                                // Transfo
                                XmlNode webServer = importedWeb.SelectSingleNode("/webserver");
                                if (webServer != null)
                                {
                                    XmlNode webServerNode = _wwws.CreateElement("webserver");

                                    XmlNode newWebLabel = _wwws.CreateElement("label");
                                    XmlNode newWebConfigPath = _wwws.CreateElement("configpath");
                                    // A missing component.web.path or component.web.servername
                                    // node throws here; the catch below skips only this server.
                                    newWebConfigPath.InnerText = webServer.SelectSingleNode("./component.web.path").InnerText;
                                    XmlNode newWebComment = _wwws.CreateElement("comment");
                                    XmlNode newWebHostame = _wwws.CreateElement("servername");
                                    // The stored host name is the full name returned by
                                    // Serveur.getFullHostName.
                                    newWebHostame.InnerText = Serveur.getFullHostName(webServer.SelectSingleNode("./component.web.servername").InnerText, _moduleConfig);

                                    XmlAttribute xmlAttrName = _wwws.CreateAttribute("name");
                                    xmlAttrName.InnerText = webServer.Attributes["name"].InnerText;
                                    XmlAttribute xmlAttrType = _wwws.CreateAttribute("type");
                                    // The legacy family attribute becomes the type attribute.
                                    xmlAttrType.InnerText = webServer.Attributes["family"].InnerText;

                                    webServerNode.Attributes.Append(xmlAttrName);
                                    webServerNode.Attributes.Append(xmlAttrType);

                                    // Label and comment are created empty.
                                    webServerNode.AppendChild(newWebLabel);
                                    webServerNode.AppendChild(newWebConfigPath);
                                    webServerNode.AppendChild(newWebComment);
                                    webServerNode.AppendChild(newWebHostame);

                                    _wwws.DocumentElement.AppendChild(webServerNode);

                                }
							}
							catch (Exception e)
							{
                                _consoleTraceHelper.error(string.Format("Import of web file {0} failed !", webDefPath));
				                _consoleTraceHelper.error(e);
							}

						}

					}
					// Written straight to the final path, even when no server was imported, which
					// gives an empty webservers root.
					XmlTextWriter newWebsFile = new XmlTextWriter(CST_WEB_FILE, Encoding.UTF8);
					newWebsFile.Formatting = Formatting.Indented;
					newWebsFile.WriteStartDocument(true);
					_wwws.WriteTo(newWebsFile);
					newWebsFile.Close();
				}
				catch (Exception e)
				{
                    _consoleTraceHelper.error("Error in old webs import");
				    _consoleTraceHelper.error(e);
				}
				finally
				{
                    _Console.FastDialog.closeAlert();
				}
			}
		}

		/// <summary>
		/// Sauvegarde des webs
		/// </summary>
		public bool saveWebs()
		{
            // Stays true unless any step throws.
            bool _result = true;

            try
            {
                XmlDocument _xmlWebsFile = new XmlDocument();
                _xmlWebsFile.LoadXml("<webservers/>");

                foreach (XmlDocument webServerDoc in _lstWebs.Values)
                {

                    // ImportNode makes a deep copy, so module and version are removed only from
                    // the written copy, not from the in-memory documents.
                    XmlNode wwwToClone = _xmlWebsFile.ImportNode(webServerDoc.DocumentElement, true);
                    _xmlWebsFile.DocumentElement.AppendChild(wwwToClone);

                    if (wwwToClone.SelectSingleNode("./module") != null)
                    {
                        wwwToClone.RemoveChild(wwwToClone.SelectSingleNode("./module"));
                    }
                    if (wwwToClone.SelectSingleNode("./version") != null)
                    {
                        wwwToClone.RemoveChild(wwwToClone.SelectSingleNode("./version"));
                    }
                }

                // Written to a .tmp file first; a failure while writing leaves the current
                // webs.xml untouched.
                XmlTextWriter _newWebsFile = new XmlTextWriter(CST_WEB_FILE + ".tmp", Encoding.UTF8);
                _newWebsFile.Formatting = Formatting.Indented;
                _newWebsFile.WriteStartDocument(true);
                // WriteContentTo writes the document's children after the declaration.
                _xmlWebsFile.WriteContentTo(_newWebsFile);
                _newWebsFile.Close();
                // The existing file is only replaced once the new one has been written in full.
                if (File.Exists(CST_WEB_FILE))
                {
                    // Between the delete and the move, no webs.xml exists.
                    File.Delete(CST_WEB_FILE);
                }
                File.Move(CST_WEB_FILE + ".tmp", CST_WEB_FILE);

            }
            catch (Exception)
            {
                // Any failure, including a failed move, returns false with no trace or message,
                // and the .tmp file may remain.
                _result = false;
            }
            return _result;
		}

#endregion

    }
}
