namespace BeldeLix.Console.Documentation
{
	using System;
	using System.Xml;
	using System.Windows.Forms;
	using System.IO;
	using BeldeLix.Console.AdxComponents;
	using BeldeLix.Console.Comm;
	using BeldeLix.Console.Comm.Client;
	using BeldeLix.Console.Documentation.ResultPanes;
	using BeldeLix.Console.Modules;
	using BeldeLix.Console.ModulesCommons;
	using BeldeLix.Console.Resources;
	using BeldeLix.Console.Resources.Configuration;
	using BeldeLix.Console.Traces;
	using log4net;

	/// <summary>
	/// <para>Classe DocumentationCtrl</para>
	/// <para>Classe de contrôle de la consolle pour le maniement de la documentation</para>
	/// </summary>
	public class DocumentationCtrl : ModuleCtrl
	{
		// Logger
		private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
		/// <summary>
		/// Nom du fichier des liens pour la publication des fichiers.
		/// </summary>
		public static readonly string CST_PUBLISH_FILENAME = "solutions.xml";


		private ModuleDocumentation _moduleDocumentation;
		private DocumentationScopePane _moduleDocumentationScopePane;

		/// <summary>
		/// Constructeur du controle de la consolle pour les modules de la documentation
		/// </summary>
		/// <param name="pmoduleDocumentation">module de la documentation associe au controle</param>
		/// <param name="pmoduleDocumentationScopePane">volet d'exploration des resultats du module</param>
		/// <param name="pcfgConfig">Configuration</param>	
		public DocumentationCtrl(ModuleDocumentation pmoduleDocumentation, DocumentationScopePane pmoduleDocumentationScopePane, Config pcfgConfig) : base(pmoduleDocumentation, pmoduleDocumentationScopePane, pcfgConfig)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pmoduleDocumentation=\"" + pmoduleDocumentation + "\",pmoduleDocumentationScopePane=\"" + pmoduleDocumentationScopePane + "\",pcfgConfig=\"" + pcfgConfig + "\"]");

			this._moduleDocumentation = pmoduleDocumentation;
			this._moduleDocumentationScopePane = pmoduleDocumentationScopePane;
			this._console = pmoduleDocumentationScopePane.Console;
			this._cfgConfig = pcfgConfig;
			this._traceHelper = this._cfgConfig.MODULETRACE;
			this._textHelper = RessourceHelper.getText(this._cfgConfig);
		}

		/// <summary>
		/// Met a jour le menu et la barre d'outil du module de la documentation
		/// </summary>
		/// <param name="pScreenType">impression ecran associee a la documentation</param>
		public void updateModuleMenuAndToolBar(DocumentationScreenType pScreenType)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pScreenType=\"" + pScreenType + "\"]");

			// - on vide l'etat de tous les boutons et de toutes les menus
			IToolBarButton[] laTools = this._moduleDocumentation.ModuleToolBar;
			foreach (IToolBarButton ltoolToolBarButton in laTools)
			{
				ltoolToolBarButton.Pushed = false;
			}

			IMenuEntry[] laMenu = _moduleDocumentation.ModuleMenu;
			foreach (IMenuEntry lmenuEntry in laMenu)
			{
				lmenuEntry.Checked = false;
			}

			// - on met a jour l'etat des boutons et des menus
			switch (pScreenType)
			{
				case DocumentationScreenType.DOCUMENTATION:
					// Buttons 3 and 4 and the first menu's children 3 and 4 are assumed to be the
					// documentation and publications entries; the arrays must be at least that
					// long. Any other screen type leaves everything cleared.
					laTools[3].Pushed = true;
					laMenu[0].Childs[3].Checked = true;
					break;
				case DocumentationScreenType.PUBLICATIONS:
					laTools[4].Pushed = true;
					laMenu[0].Childs[4].Checked = true;
					break;
			}
			// The arrays are assigned back so the module can apply the new pushed and checked
			// states, not just the changes made through the entries.
			_moduleDocumentation.ModuleToolBar = laTools;
			_moduleDocumentation.ModuleMenu = laMenu;
		}

		/// <summary>
		/// Charge la documentation associee aux components du serveur
		/// </summary>
		/// <param name="pxmlDocumentation">objet Xml contenant les resultats de l'exploration du serveur</param>
		/// <returns>vrai si la documentation a ete chargee, faux sinon</returns>
		public bool loadDocumentation(XmlDocument pxmlDocumentation)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlDocumentation=\"" + pxmlDocumentation + "\"]");

			// recherche du composant selectionne
			IAdxComponent cpnSelected = null;
			// The document element must contain a "servername" child and carry "name" and "type"
			// attributes (used below), otherwise a null reference is thrown.
			Serveur srvSelected = BeldeLix.Console.Comm.ServeurProvider.getServeur(pxmlDocumentation.DocumentElement.SelectSingleNode("./servername").InnerText, this._cfgConfig);

			// - appel du chargement du serveur si necessaire puis recherche du composant selectionne
			if (!this.chargeServeur(srvSelected, this._cfgConfig))
			{
				_console.StatusText = this._textHelper.getText("errCanGetDocumentation");
				return false;
			}
			CAdxInstall adxInstall = null;
			// si le chargement de l'install a echoue, on retourne une erreur
			if (!this.loadAdxInstall(out adxInstall, srvSelected))
			{
				_console.StatusText = this._textHelper.getText("errCanGetDocumentation");
				return false;
			}
			foreach (IAdxComponent cpn in adxInstall.Components)
			{
				// Only components of family "DOC" match, so a component with the same name and
				// type in another family is ignored; the first match wins.
				if ((cpn.Name == pxmlDocumentation.DocumentElement.Attributes["name"].InnerText) && (cpn.Type == pxmlDocumentation.DocumentElement.Attributes["type"].InnerText) && (cpn.Family == "DOC"))
				{
					cpnSelected = cpn;
					break;
				}
			}

			// si le composant n'a pas ete trouve, on affiche une erreur
			if (cpnSelected == null)
			{
				// message d'erreur
				MessageBox.Show(_textHelper.getText("errComponentNotFound"), _textHelper.getText("msgLoadDocumentation"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				_console.StatusText = this._textHelper.getText("errCanGetDocumentation");
				return false;
			}

			// suppression du noeud module associe au volet d'exploration
			if (pxmlDocumentation.DocumentElement.SelectSingleNode("./module") != null)
			{
				pxmlDocumentation.DocumentElement.RemoveChild(pxmlDocumentation.DocumentElement.SelectSingleNode("./module"));
			}
			// The host name is stored in the component dictionary before serialising, so it is
			// included in the XML appended below.
			cpnSelected.dictionnarySet("component.doc.servername", srvSelected.getHostName());

			// - chargement du module des parcourir
			XmlNode xmlnWorkspace = pxmlDocumentation.ImportNode(cpnSelected.toXml().DocumentElement, true);
			pxmlDocumentation.DocumentElement.AppendChild(xmlnWorkspace);
			_cfgConfig.MODULETRACE.info(this._textHelper.getText("msgLoadServer") + " - " + cpnSelected.Name);
			_cfgConfig.MODULETRACE.info("[component=\"" + cpnSelected.Name + "\",family=\"" + cpnSelected.Family + "\",type=\"" + cpnSelected.Type + "\",server=\"" + cpnSelected.ServerName + "\",path=\"" + cpnSelected.Path + "\"]");
			_cfgConfig.MODULETRACE.info("[Component=\"" + cpnSelected.Name + "\",Family=\"" + cpnSelected.Family + "\",Type=\"" + cpnSelected.Type + "\",Server=\"" + cpnSelected.ServerName + "\",pstrVersion=\"" + cpnSelected.Version + "\"]");
			return true;
		}

		/// <summary>
		/// Charge le volet des resultats de l'exploration du serveur pour la documentation
		/// </summary>
		/// <param name="pxmlDocumentation">objet Xml contenant les resultats de l'exploration du serveur</param>
		public void loadDocumentationServerResultPane(XmlDocument pxmlDocumentation)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlDocumentation=\"" + pxmlDocumentation + "\"]");

			// - mise a jour du volet de navigation des resultats 
			if (_console.unloadModulePanel() && _moduleDocumentationScopePane.loadDocumentationServer(pxmlDocumentation))
			{
				// - on cree un nouveau documentation server panel et on l'affiche
				_console.setModulePanel(new DocumentationServerPanel(this._moduleDocumentation, pxmlDocumentation, this._cfgConfig));
			}
		}

		/// <summary>
		/// Charge le volet des resultats des publications de la documentation
		/// </summary>
		/// <param name="pxmlDocumentation">objet Xml contenant les resultats de l'exploration du serveur</param>
		public void loadDocsPublicationsResultPane(XmlDocument pxmlDocumentation)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlDocumentation=\"" + pxmlDocumentation + "\"]");

			// - mise a jour du volet de navigation des resultats 
			if (_console.unloadModulePanel())
			{
				// An existing "module" node means the server data is already loaded, so the scope
				// pane is only reloaded when it is absent.
				if ((pxmlDocumentation.DocumentElement.SelectSingleNode("./module") != null) || (_moduleDocumentationScopePane.loadDocumentationServer(pxmlDocumentation)))
				{
					// - on cree un nouveau documentation publications panel et on l'affiche
					_console.setModulePanel(new DocumentationPublicationsPanel(this._moduleDocumentation, pxmlDocumentation, this._cfgConfig));
				}
			}
		}

		/// <summary>
		/// On cherche le parametre dans le dictionnaire en fonction du composant selectionne, dans HPCD ou environnement
		/// </summary>
		/// <param name="pxmlDocDico">fichier xml du composant du dictionnaire Familly,Type</param>
		/// <param name="pstrPrefix">prefixe du node</param>
		/// <param name="pxmlNodeParam">noeud parametre provenant du serveur</param>
		/// <param name="pstrNodeId">id du noeud param courant</param>
		/// <param name="_cfgConfig">Configuration</param>	
		/// <returns>le noeud dictionnaire ou null</returns>
		public XmlNode GetDatatypeForParamDoc(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);

			XmlNode xmlnRet = null;

			try
			{
				// The Apache directory param uses its own lookup; every other id uses the generic
				// one.
				switch (pstrNodeId)
				{
					case "doc.files.apachedir":
						xmlnRet = base.GetDatatypeForParamApachedir(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					default:
						xmlnRet = base.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
				}
			}
			catch
			{
			}

			return xmlnRet;
		}

		/// <summary>
		/// recupereation des données de la documentation en fonction du composant
		/// </summary>
		/// <param name="pxmlDocServer">document xml contenant les donnees du serveur</param>
		/// <returns>donnees de la documentation sous forme de document xml</returns>
		public override XmlDocument getXmlValueFromComponent(XmlDocument pxmlDocServer)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmlDocServer=\"" + pxmlDocServer + "\"]");

			// on recupere le component dans le document xml
			XmlDocument xmldComp = new XmlDocument();
			// The server document must already hold a "module" child, which loadDocumentation
			// appends; without it SelectSingleNode returns null and this line throws.
			xmldComp.LoadXml(pxmlDocServer.DocumentElement.SelectSingleNode("./module").OuterXml);
			IAdxComponent cpn = CAdxComponentFactory.getAdxComponentFromType("DOC", true, this._cfgConfig);
			cpn.fromXml(xmldComp);

			XmlDocument xmldRet = null;
			XmlDocument xmldDico = null;
			string strFileName = "";
			string strDirName = "";
			string strFullPathFileName = "";

			// - on determine le file du dictionnaire
			if (log.IsDebugEnabled) log.Debug("Determining dictionnary file name for component [" + cpn.Family + "," + cpn.Type + "]");
			strFileName = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(DocumentationCST.CST_MODULE_DICTIONARY_DOCUMENTATION_KEY));
			// A missing module key falls back to the default dictionary file name; an empty string
			// is kept as a file name.
			if (strFileName == null)
			{
				if (log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + cpn.Family + "," + cpn.Type + "]");
				this._traceHelper.info(this._textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + cpn.Family + "," + cpn.Type + "]");
				strFileName = DocumentationCST.CST_DEFAULT_DICTIONARY_DOCUMENTATION_FILE;
			}

			// - on determine le directory du dictionnaire
			strDirName = "";
			if (log.IsInfoEnabled) log.Debug("Determining dictionnary directory name for component [" + cpn.Family + "," + cpn.Type + "]");
			if (this._cfgConfig.containsKey(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY)))
			{
				strDirName = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY));
			}
			else
			{
				strDirName = RessourceHelper.getDefaultResourcesDirectory() + Config.PLATFORMSEP + ConfigCST.CST_DEFAULT_DICTIONARY_DIRECTORY;
				this._traceHelper.debug(string.Format(this._textHelper.getText("Dictionary resource directory not configured, using default \"{0}\""), strDirName));
				if (log.IsWarnEnabled) log.Warn(string.Format("Dictionary resource directory not configured, using default \"{0}\"", strDirName));
			}
			// - on verifie la presence du fichier
			strFullPathFileName = strDirName + Config.PLATFORMSEP + strFileName;
			// The dictionary is required: without the file no document can be built, so the caller
			// gets an exception rather than null.
			if (!File.Exists(strFullPathFileName))
			{
				this._traceHelper.error(string.Format(this._textHelper.getText("Dictionary file \"{0}\" does not exist !"), strFullPathFileName));
				if (log.IsErrorEnabled) log.Error(string.Format("Dictionary file \"{0}\" does not exist !", strFullPathFileName));
				throw new ApplicationException(this._textHelper.getText("errLoadDict") + "[" + strFullPathFileName + "]");
			}
			if (log.IsInfoEnabled) log.Info("Checking dictionnary file " + strFullPathFileName + " existance for component success [" + cpn.Family + "," + cpn.Type + "]");

			// - on charge le fichier dictionnaire
			xmldDico = new XmlDocument();
			try
			{
				if (log.IsInfoEnabled) log.Info("Loading dictionnary file " + strFullPathFileName + " for component [" + cpn.Family + "," + cpn.Type + "]");
				xmldDico.Load(strFullPathFileName);
				IAdxComponent adxcpnCurrent = null;
				adxcpnCurrent = cpn;
				// Only params under /repository/params/param are processed; each must carry an
				// "id" attribute, otherwise reading it throws and the whole load fails through the
				// catch below.
				XmlNodeList nlParams = xmldDico.SelectNodes("/repository/params/param");
				// These four child names are both stripped from each dictionary param and
				// re-added, so a dictionary file that already carries any of them is cleaned
				// before the computed values are appended; each param ends up with exactly one of
				// each.
				string[] straXmlValues = { "value_current", "value_init", "changed", "updated" };
				foreach (XmlNode xmlnParam in nlParams)
				{
					string strValueId = xmlnParam.Attributes["id"].Value;

					// - on verifie que le dictionnaire ne contient pas de valeurs non permises
					if (log.IsDebugEnabled) log.Debug(string.Format("Checking unwanted value \"{1}\" in dictionary file \"{0}\" !", strFullPathFileName, xmlnParam.Name));
					foreach (string strValue in straXmlValues)
					{
						XmlNode xmlnValue = xmlnParam.SelectSingleNode("./" + strValue);
						if (xmlnValue != null)
						{
							if (log.IsErrorEnabled) log.Error(string.Format("Deleting unwanted value \"{1}\" in dictionary file \"{0}\"", strFullPathFileName, xmlnValue.Name));
							this._traceHelper.error(string.Format(this._textHelper.getText("Noeud {0} non valide dans le fichier dictionnaire {1}"), xmlnValue.Name, strFullPathFileName));
							xmlnParam.RemoveChild(xmlnValue);
						}
					}

					// - on rajoute les valeurs "value_current", "value_init", "changed" et "updated" pour chaque valeur d'entree
					if (log.IsInfoEnabled) log.Debug(string.Format("Adding current value \"{1}\" in dictionary for component [" + cpn.Family + "," + cpn.Type + "]", strFullPathFileName, xmlnParam.Name));
					foreach (string strValue in straXmlValues)
					{
						XmlNode xmlnNewValue = xmldDico.CreateElement(strValue);
						string strValueCurrent = cpn.dictionnaryGet(strValueId);
						// adxcpnCurrent is the same object as cpn, so strValueInit always equals
						// strValueCurrent here; the "changed" and "updated" branches below
						// therefore depend only on whether that shared value is empty and whether
						// a default exists.
						string strValueInit = adxcpnCurrent.dictionnaryGet(strValueId);
						string strValueDef = "";

						// si la balise de valeur par defaut existe
						if (xmlnParam.SelectSingleNode("./default") != null)
						{
							strValueDef = xmlnParam.SelectSingleNode("./default").InnerText;
						}
						// si la balise de valeur d'init existe
						else if (xmlnParam.SelectSingleNode("./valueinit") != null)
						{
							strValueDef = xmlnParam.SelectSingleNode("./valueinit").InnerText;
						}

						switch (strValue)
						{
							case "value_current":
								// si l'etat ancien est absent mais la valeur courante est affectee
								if ((strValueInit == string.Empty) || (strValueInit == null))
								{
									// s'il y a une valeur par defaut dans le dictionnaire et que la valeur courante est egale a cette valeur par defaut alors on met la valeur par defaut
									if ((strValueCurrent == strValueInit) && (strValueDef != string.Empty))
									{
										xmlnNewValue.InnerText = strValueDef;
										// This break leaves the switch, so the fallback assignment
										// below is skipped only when a default was applied.
										break;
									}

								}
								xmlnNewValue.InnerText = strValueInit;
								break;
							case "value_init":
								xmlnNewValue.InnerText = strValueCurrent;
								break;
							case "changed":
								// A null value does not match string.Empty here, so "changed" is
								// True only for an empty (not null) value that has a non-empty
								// default, while value_current also substitutes for null.
								if ((strValueInit == string.Empty) && (strValueCurrent == strValueInit) && (strValueDef != string.Empty))
								{
									xmlnNewValue.InnerText = bool.TrueString;
								}
								else
								{
									xmlnNewValue.InnerText = bool.FalseString;
								}
								break;
							case "updated":
								// With both values read from the same component, this comparison
								// is always equal and "updated" is always False.
								if (strValueCurrent == strValueInit)
								{
									xmlnNewValue.InnerText = bool.FalseString;
								}
								else
								{
									xmlnNewValue.InnerText = bool.TrueString;
								}
								break;
							default:
								break;
						}
						xmlnParam.AppendChild(xmlnNewValue);
					}
				}
				xmldRet = xmldDico;
			}
			catch (Exception e)
			{
				this._traceHelper.error(string.Format(this._textHelper.getText("errLoadDict"), strFullPathFileName));
				if (log.IsErrorEnabled) log.Error(string.Format("Error loading dictionary file \"{0}\" !", strFullPathFileName), e);
				throw new ApplicationException(this._textHelper.getText("errLoadDict") + "[" + strFullPathFileName + "]", e);
			}

			return xmldRet;
		}

		/// <summary>
		/// creation d'un objet component a partir du xml
		/// </summary>
		/// <param name="pxmldoc">document xml</param>
		/// <returns>un objet component IAdxComponent</returns>
		public IAdxComponent getComponentFromXmlValue(XmlDocument pxmldoc)
		{
			if ( log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pxmldoc=\"" + pxmldoc + "\"]");

			return null;
		}
	}
}
