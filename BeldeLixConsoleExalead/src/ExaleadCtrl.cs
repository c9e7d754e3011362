using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Exalead.ResultPanes;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;

using log4net;


namespace BeldeLix.Console.Exalead
{
	/// <summary>
	/// Contrôleur du module Exalead.
	/// </summary>
	public class ExaleadCtrl : ModuleCtrl
	{
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		public static readonly string CST_PUBLISH_FILENAME = "solutions.xml";
		public static readonly string CST_RUNTIMES_FILENAME = "runtimes.xml";

		private ModuleExalead _moduleExalead = null;

        private ExaleadScopePane _moduleExaleadScopePane = null;

		/// <summary>
		/// Constructeur du controleur du module Exalead
		/// </summary>
		/// <param name="pmoduleExalead">module EXALEAD</param>
		/// <param name="pmoduleExaleadScopePane">arbre du module EXALEAD</param>
		/// <param name="pcfgConfig">configuration de la console</param>
		public ExaleadCtrl(ModuleExalead pmoduleExalead, ExaleadScopePane pmoduleExaleadScopePane, Config pcfgConfig)
			: base(pmoduleExalead, pmoduleExaleadScopePane, pcfgConfig)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pmoduleExalead=\"" + pmoduleExalead + "\"," + "pmoduleExaleadScopePane=\"" + pmoduleExaleadScopePane + "\"," + "pcfgConfig=\"" + pcfgConfig + "\"]"); }

            _moduleExalead = pmoduleExalead;
            _moduleExaleadScopePane = pmoduleExaleadScopePane;
			_console		= pmoduleExaleadScopePane.Console;
			_cfgConfig		= pcfgConfig;

			_traceHelper	= _cfgConfig.MODULETRACE;
			_textHelper		= RessourceHelper.getText(_cfgConfig);
		}

		/// <summary>
		/// Mise à jour du status des bouton de la barre de bouton du module Exalead
		/// </summary>
		public void updateModuleMenuAndToolBar(ExaleadScreenType pScreenType)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pScreenType=\"" + pScreenType + "\"]"); }

			IToolBarButton[] TB_ExaleadButtons	= _moduleExalead.ModuleToolBar;
			IMenuEntry[] MM_ExaleadButtons		= _moduleExalead.ModuleMenu;

			// Bouton non utilisé
			foreach (IToolBarButton tb in TB_ExaleadButtons)
				tb.Pushed = false;

			// Every entry is cleared first, so only the entry for the current screen ends up
			// checked.
			foreach (IMenuEntry tm in MM_ExaleadButtons)
				tm.Checked = false;


			// Bouton réellement utilisé
			switch (pScreenType)
			{
				case ExaleadScreenType.EXALEAD:
					// The toolbar indices and the menu child indices must follow the order of the
					// module buttons. Changing that order means changing these numbers.
					TB_ExaleadButtons[3].Pushed = true;
					MM_ExaleadButtons[0].Childs[3].Checked = true;
					break;
				case ExaleadScreenType.RUNTIMES:
					TB_ExaleadButtons[4].Pushed = true;
					MM_ExaleadButtons[0].Childs[4].Checked = true;
					break;
				case ExaleadScreenType.SERVICES:
					TB_ExaleadButtons[5].Pushed = true;
					MM_ExaleadButtons[0].Childs[5].Checked = true;
					break;
				case ExaleadScreenType.PUBLICATIONS:
					TB_ExaleadButtons[6].Pushed = true;
					MM_ExaleadButtons[0].Childs[6].Checked = true;
					break;
			}
			
			// Mise à jour du menu et barre d'outils
			_moduleExalead.ModuleToolBar= TB_ExaleadButtons;
			_moduleExalead.ModuleMenu	= MM_ExaleadButtons;
		}
		/// <summary>
		/// Chargement du serveur exalead
		/// </summary>
		/// <param name="pxmlExalead">noeud xml du serveur exalead</param>
		public bool loadExalead(XmlDocument pxmlExalead)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pxmlExalead=\"" + pxmlExalead + "\"]"); }

			IAdxComponent iAdxComponent		= null;

			//Récupération du serveur
			Serveur	serverExaServer		= ServeurProvider.getServeur(pxmlExalead.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);

			// Stops without a connection when the server details cannot be loaded. The caller gets
			// false and the status bar shows the reason.
			if (!chargeServeur(serverExaServer, _cfgConfig))
			{
				//ERREUR: Des informations supplémentaires sont nécessaires pour lancer l'opération
				_console.StatusText = _textHelper.getText("errCanGetExalead");
				return false;
			}

			//Je recherche toutes les instances EXALEAD installées sur le serveur
			CAdxInstall adxInstall = null;
			// Lists the components installed on the server. Failure is handled the same way as a
			// server that cannot be loaded.
			if (!loadAdxInstall(out adxInstall, serverExaServer))
			{
				//ERREUR: Des informations supplémentaires sont nécessaires pour lancer l'opération
				_console.StatusText = _textHelper.getText("errCanGetExalead");
				return false;
			}

			//Je recherche le composant dans le noeud XML correspondant dans la liste des composanst EXALEAD
			foreach (IAdxComponent ic in adxInstall.Components)
			{	
				//Je compare les attributs XML à mon composant connu
				if ((ic.Name == pxmlExalead.DocumentElement.Attributes["name"].InnerText) && (ic.Type == pxmlExalead.DocumentElement.Attributes["type"].InnerText) && (ic.Family == "EXALEAD")) 
				{	
					// The first component whose name and type match the XML attributes and whose
					// family is EXALEAD wins.
					iAdxComponent = ic;
					break;
				}
			}	

			//J'ai pas trouvé l'exalead souhaité dans la liste des exaleads existants
			if (iAdxComponent == null)
			{
				//ERREUR: Aucun composant trouvé
				MessageBox.Show(_textHelper.getText("errComponentNotFound"), _textHelper.getText("msgLoadExalead"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				
				//ERREUR: Des informations supplémentaires sont nécessaires pour lancer l'opération
				_console.StatusText = _textHelper.getText("errCanGetExalead");
				return false;
			}

			//Je nettoye le noeud XML existant d'un composant
			if (pxmlExalead.DocumentElement.SelectSingleNode("./module") != null)
				pxmlExalead.DocumentElement.RemoveChild(pxmlExalead.DocumentElement.SelectSingleNode("./module"));

			//Je définis le nom du serveur ciblé par le composant
			//REM:le nom du serveur peut être changé ici
			iAdxComponent.dictionnarySet("component.exalead.servername", serverExaServer.getHostName());

			//Je greffe le composant dans la liste des services et runtimes EXALEAD
			//Ajout du noeud XML dans le noeud XML exalead
			XmlNode newNode = pxmlExalead.ImportNode(iAdxComponent.toXml().DocumentElement, true);
			// The old "module" node was removed above, so the server node always keeps a single
			// module child.
			pxmlExalead.DocumentElement.AppendChild(newNode);
			
			//Traçage de l'opération
			_cfgConfig.MODULETRACE.info(_textHelper.getText("msgLoadServer") + " - " + iAdxComponent.Name);
			_cfgConfig.MODULETRACE.info("[component=\"" + iAdxComponent.Name + "\",family=\"" + iAdxComponent.Family + "\",type=\"" + iAdxComponent.Type + "\",server=\"" + iAdxComponent.ServerName + "\",path=\"" + iAdxComponent.Path + "\"]");
			_cfgConfig.MODULETRACE.info("[Component=\"" + iAdxComponent.Name + "\",Family=\"" + iAdxComponent.Family + "\",Type=\"" + iAdxComponent.Type + "\",Server=\"" + iAdxComponent.ServerName + "\",pstrVersion=\"" + iAdxComponent.Version + "\"]");

			return true;
		}
		/// <summary>
		/// Chargement du panel associé à la vue sur
		/// le serveur exalead sélectionné dans l'arbre
		/// </summary>
		/// <param name="pxmlExalead">XmlDocument d'un noeud de l'arbre</param>
		public void loadExaleadServerResultPane(XmlDocument pxmlExalead)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pxmlExalead=\"" + pxmlExalead + "\"]"); }

			/*----- Traitement -----*/
			if (_console.unloadModulePanel() && _moduleExaleadScopePane.loadExaleadServer(pxmlExalead))
			{
				// A new panel is built only after the previous one unloads and the server node is
				// loaded. Otherwise the current panel stays on screen.
				ExaleadServerPanel ePanel = new ExaleadServerPanel(_moduleExalead, pxmlExalead, _cfgConfig);
				_console.setModulePanel(ePanel);
			}
		}
		/// <summary>
		/// Chargement du panel associé à la vue sur
		/// le composant Runtimes exalead sélectionné dans l'arbre
		/// </summary>
		public void loadExaleadRuntimesResultPane(XmlDocument pxmlExalead)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pxmlExalead=\"" + pxmlExalead + "\"]"); }

			/*----- Traitement -----*/
			if (_console.unloadModulePanel() && _moduleExaleadScopePane.loadExaleadServer(pxmlExalead))
			{
				// Same rule as the server panel: unload first, then load the server node.
				ExaleadRuntimesPanel erPanel = new ExaleadRuntimesPanel(_moduleExalead, pxmlExalead, _cfgConfig);
				_console.setModulePanel(erPanel);
			}
		}
		/// <summary>
		/// Chargement du panel associé à la vue sur
		/// le composant Services Exalead sélectionné dans l'arbre
		/// </summary>
		public void loadExaleadServicesResultPane(XmlDocument pxmlExalead)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pxmlExalead=\"" + pxmlExalead + "\"]"); }

			/*----- Traitement -----*/
			if (_console.unloadModulePanel() && _moduleExaleadScopePane.loadExaleadServer(pxmlExalead))
			{
				// Same rule as the server panel: unload first, then load the server node.
				ExaleadServicesPanel esPanel = new ExaleadServicesPanel(_moduleExalead, pxmlExalead, _cfgConfig);
				_console.setModulePanel(esPanel);
			}
		}
		/// <summary>
		/// Chargement du panel associé à la vue sur
		/// le composant Publications exalead sélectionné dans l'arbre
		/// </summary>
		public void loadExaleadPublicationsResultPane(XmlDocument pxmlExalead)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pxmlExalead=\"" + pxmlExalead + "\"]"); }

			/*----- Traitement -----*/
			if (_console.unloadModulePanel())
			{
				// A node that already holds its module is shown without contacting the server
				// again.
				if (pxmlExalead.DocumentElement.SelectSingleNode("./module") != null)
				{
					//Le noeud XML contient déjà le module
				}
				else if (_moduleExaleadScopePane.loadExaleadServer(pxmlExalead))
				{
					//Le noeud XML ne contient pas le module : il n'est pas nécessaire d'appeler loadExalead, car _moduleExalead.loadExaleadServer à créé le noeud "module" 
				}
				else
				{
					//Le noeud XML ne contient pas le module et il n'est pas possible de l'ajouter : L'utilisateur n'a pas les informations pour se connecter au serveur.
					return;
				}

				// Reached only when the node holds a module, either already present or just added.
				ExaleadPublicationsPanel epPanel = new ExaleadPublicationsPanel(_moduleExalead, pxmlExalead, _cfgConfig);
				_console.setModulePanel(epPanel);
			}
		}
		/// <summary>
		/// Méthode qui renvoie le type de donnée d'un paramètre du dictionnaire Exalead
		/// </summary>
		/// <param name="pxmlExaleadDico">XmlDocument du dictionnaire correspondant au composant Exalead</param>
		/// <param name="pstrPrefix">Préfixe dans le noeud PARAMS</param>
		/// <param name="pxmlNodeParam">denier Noeud Param Renvoyé par le dictionnaire</param>
		/// <param name="pstrNodeId">ID du paramètre auquel on souhaite avoir le type</param>
		/// <returns></returns>
		public XmlNode GetDatatypeForParamExalead(XmlDocument pxmlExaleadDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			System.Xml.XmlNode xmlValue		= null;//Le XML à retourner
			
			try
			{
				// Parameters listed here return null, so no datatype is supplied for them. Every
				// other id goes to the base class.
				switch (pstrNodeId)
				{
					case "doc.files.apachedir":
						//Impossible d'initialiser cette valeur, elle est rentrée
						//à la création manuellement.
						break;
					default:
						xmlValue = base.GetDatatypeForParam(pxmlExaleadDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
				}//END switch
			}
			catch {}//Erreur silencieuse
			// Any exception from the base lookup is swallowed, so callers also get null on error
			// and must handle it.
			return xmlValue;
		}
		/// <summary>
		/// Méthode permettant de renvoyer un XmlDocument contenant le dictionnaire complet avec les valeurs en cours se trouvant chargées dans le composant (pCompExaRuntime)
		/// </summary>
		/// <param name="pxmlExaleadServer">le noeud dictionnaire [module] contenu dans le noeud du serveur du composant</param>
		/// <returns></returns>
		public override XmlDocument getXmlValueFromComponent(XmlDocument pxmlExaleadServer)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pxmlExaleadServer=\"" + pxmlExaleadServer + "\"]"); }

			XmlDocument tmpXmlDoc	= new XmlDocument();
			
			// Precondition: the server node must already hold a "module" child, as added by
			// loadExalead. Otherwise SelectSingleNode returns null and this line throws.
			tmpXmlDoc.LoadXml(pxmlExaleadServer.DocumentElement.SelectSingleNode("./module").OuterXml);

			// Builds a new EXALEAD component and fills it from the module node. Current values
			// come from this node, not from the live server.
			IAdxComponent iCompExaRuntime = CAdxComponentFactory.getAdxComponentFromType("EXALEAD", true, _cfgConfig);//Initialisation du composant
			iCompExaRuntime.fromXml(tmpXmlDoc);//Chargement des valeurs depuis le noeud "module" contenu dans le noeud XML du serveur
			
			XmlDocument resultDoc					= null;//Le résultat de cette fonction que l'on retournera à la fin
			string strXMLFilenameComponentListing	= "";//Le nom du fichier XML dictionnaire à charger
			string strXMLDirComponentListing		= "";//Le nom du dossier où se trouve le fichier XML dictionnaire à charger
			string strXMLFullPath					= "";//Le nom complet passé au XmlDocument.Load( ) vaut strXMLDirComponentListing + '\\' + strXMLFilenameComponentListing
			string strValue							= null;
			
			//-------------------------------------------------------------
			//----- Récupération des informations dans les paramètres -----
			//-------------------------------------------------------------
			
			///Chargement du nom du fichier XML à utiliser depuis les paramètres de la console
			if (log.IsDebugEnabled) { log.Debug("Determining dictionnary file name for component [" + iCompExaRuntime.Family + "," + iCompExaRuntime.Type + "]");}
			// A null here means the dictionary file name is not configured, so the default name is
			// used below.
			strXMLFilenameComponentListing = _cfgConfig.getValue(_cfgConfig.getModuleParameter(ExaleadCST.CST_MODULE_DICTIONARY_EXALEAD_KEY)); 
			
			if (strXMLFilenameComponentListing == null)
			{
				if (log.IsWarnEnabled) {log.Warn("Using default dictionnary file name for component [" + iCompExaRuntime.Family + "," + iCompExaRuntime.Type + "]");}				
				_traceHelper.info(_textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + iCompExaRuntime.Family + "," + iCompExaRuntime.Type + "]");
				strXMLFilenameComponentListing = ExaleadCST.CST_DEFAULT_DICTIONARY_EXALEAD_FILE;
			}
			
			///Chargement du nom du dossier où se trouve le fichier XML dictionnaire depuis les paramètres de la console
			strXMLDirComponentListing = "";
			if (log.IsInfoEnabled) { log.Debug("Determining dictionnary directory name for component [" + iCompExaRuntime.Family + "," + iCompExaRuntime.Type + "]");}
			
			// The configured directory is used as is. Only an absent key falls back to the default
			// resources directory.
			if (_cfgConfig.containsKey(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY)))
			{
				strXMLDirComponentListing = _cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY));
			}
			else
			{
				strXMLDirComponentListing = RessourceHelper.getDefaultResourcesDirectory() + Config.PLATFORMSEP + ConfigCST.CST_DEFAULT_DICTIONARY_DIRECTORY;
				_traceHelper.debug(String.Format(_textHelper.getText("Dictionary resource directory not configured, using default \"{0}\""), strXMLDirComponentListing));
				if (log.IsWarnEnabled) {log.Warn(String.Format("Dictionary resource directory not configured, using default \"{0}\"", strXMLDirComponentListing));}
			}
			
			///Construction du chemain complet vers le fichier XML (sert au chargement avec XmlDocument.Load())
			strXMLFullPath = strXMLDirComponentListing + Config.PLATFORMSEP + strXMLFilenameComponentListing;
	
			///Vérifie que le fichier XML existe bien
			if (!System.IO.File.Exists(strXMLFullPath))
			{
				_traceHelper.error(String.Format(_textHelper.getText("Dictionary file \"{0}\" does not exist !"), strXMLFullPath));
				if (log.IsErrorEnabled) {log.Error(String.Format("Dictionary file \"{0}\" does not exist !", strXMLFullPath));}
				// Fails before any load attempt, so the caller gets the same exception type as for
				// a parse error.
				throw new ApplicationException(_textHelper.getText("errLoadDict") + "[" + strXMLFullPath + "]");
			}

			if (log.IsInfoEnabled) { log.Info("Checking dictionnary file " + strXMLFullPath + " existance for component success [" + iCompExaRuntime.Family + "," + iCompExaRuntime.Type + "]");}			
						
			//-------------------------------------------------------------
			//----- Traitement des informations et chargement du XML -----
			//-------------------------------------------------------------

			///Le document XML 
			XmlDocument xmlDoc = new XmlDocument();
			
			//////////////////////////////////////////////
			/// Je charge le dictionnaire XML
			//////////////////////////////////////////////
			try
			{
				if (log.IsInfoEnabled) {log.Info("Loading dictionnary file " + strXMLFullPath + " for component [" + iCompExaRuntime.Family + "," + iCompExaRuntime.Type + "]");}
				
				///Charge le dictionnaire pour la famille et le type de composant demandé
				xmlDoc.Load(strXMLFullPath);

				//////////////////////////////////////////////
				/// je change les valeurs initiales par des valeurs actuelles uniquement si je suis en runtimePanel
				//////////////////////////////////////////////
				IAdxComponent iAdxCompTemplate	= null;//Utilisé pour stocker dans init les valeurs du template
				iAdxCompTemplate				= iCompExaRuntime;//Utilisé pour restocker le composant avec les valeurs initiales

				// Only params under /repository/params are filled in. An empty list returns the
				// dictionary unchanged.
				XmlNodeList xmlNodeParams		= xmlDoc.SelectNodes("/repository/params/param");
				string[] xmlNodesToRead			= {"value_current", "value_init", "changed", "updated"};//Noeuds du dictionnaire à lire
				
				foreach (XmlNode xmlParam in xmlNodeParams)
				{
					//Je récupère l'"id" interne du dictionnaire
					string strCompDicID	= xmlParam.Attributes["id"].Value;
	
					///
					///Vérification que le dictionnaire ne contient pas les noeuds au premier niveau
					///
					//Début néttoyage
					if (log.IsDebugEnabled) { log.Debug(string.Format("Checking unwanted value \"{1}\" in dictionary file \"{0}\" !",strXMLFullPath, xmlParam.Name));}				
					// Removes one existing node of each generated name before the loop below
					// appends fresh ones, so a dictionary file that already carries these nodes
					// does not end up with two of each.
					foreach (string xmlNodeValue in xmlNodesToRead)
					{
						XmlNode xmlUnwantedNode = xmlParam.SelectSingleNode("./" + xmlNodeValue);
						if (xmlUnwantedNode != null)
						{
							if (log.IsErrorEnabled) { log.Error(string.Format("Deleting unwanted value \"{1}\" in dictionary file \"{0}\"",strXMLFullPath, xmlUnwantedNode.Name));}
							
							_traceHelper.error(string.Format(_textHelper.getText("Noeud {0} non valide dans le fichier dictionnaire {1}"), xmlUnwantedNode.Name, strXMLFullPath));
							xmlParam.RemoveChild(xmlUnwantedNode);
						}
					}
					//Fin néttoyage
	
					if (log.IsInfoEnabled) { log.Debug(string.Format("Adding current value \"{1}\" in dictionary for component [" + iCompExaRuntime.Family + "," + iCompExaRuntime.Type + "]", strXMLFullPath, xmlParam.Name));}				
					
					///
					///Je charge les valeurs initial et actuel dans le XML du dictionnaire
					///
					foreach (string xmlNodeValue in xmlNodesToRead)
					{
						XmlElement xmlNewValue	= xmlDoc.CreateElement(xmlNodeValue);
						string compValuePresent	= iCompExaRuntime.dictionnaryGet(strCompDicID);
						string compValueInit	= iAdxCompTemplate.dictionnaryGet(strCompDicID);
						//REM: la valeur par défaut est stockée dans deux balises "defaut" et "valueinit" pour gérer l'ancien et le nouveau dictionnaire
						string defaultValue		= "";

						// "default" wins over "valueinit" when both exist. If neither exists, the
						// default stays empty, which turns off the fallback in value_current and
						// "changed".
						if (xmlParam.SelectSingleNode("./default") != null)
						{
							defaultValue = xmlParam.SelectSingleNode("./default").InnerText;
						}
						else if(xmlParam.SelectSingleNode("./valueinit") != null)
						{
							defaultValue = xmlParam.SelectSingleNode("./valueinit").InnerText;
						}

						switch (xmlNodeValue)
						{
							case "value_current":
								//Sans valeur initiale, la valeur par défaut du dictionnaire est utilisée
								if (((compValueInit == "") || (compValueInit == null)) && (compValuePresent == compValueInit) && (defaultValue != "") && (defaultValue != null))
									xmlNewValue.InnerText = defaultValue;
								else
									xmlNewValue.InnerText = compValueInit;
								break;
							case "value_init":
								// value_init receives the value currently held by the component.
								xmlNewValue.InnerText = compValuePresent;
								break;
							case "changed":
								// True exactly when the default was used as the current value
								// above, that is when the component value is empty and the
								// dictionary gives a non-empty default. Example: "" with default
								// "8080" gives True. "" with no default gives False.
								if ((compValueInit == "") && (compValuePresent == compValueInit) && (defaultValue != ""))
								{
									xmlNewValue.InnerText = Boolean.TrueString;
								}
								else
								{
									xmlNewValue.InnerText = Boolean.FalseString;
								}
								break;
							case "updated":
								// Flags a parameter whose present value differs from its initial
								// one. Both are read from the same component here.
								if (compValuePresent == compValueInit)
									xmlNewValue.InnerText = Boolean.FalseString;
								else
									xmlNewValue.InnerText = Boolean.TrueString;
								break;
							default:
								break;
						}//END switch
						xmlParam.AppendChild(xmlNewValue);
					}//END foreach (string xmlNodeValue in xmlNodesToRead)
				}//END foreach (XmlNode xmlParam in xmlNodeParams)
				
				resultDoc = xmlDoc;
			}
			catch (Exception e)
			{
				//ERREUR: Des informations supplémentaires sont nécessaires pour lancer l'opération
				_traceHelper.error(String.Format(_textHelper.getText("errLoadDict"), strXMLFullPath));
				if (log.IsErrorEnabled) {log.Error(string.Format("Error loading dictionary file \"{0}\" !", strXMLFullPath), e);}
				// Any failure while loading or filling in the dictionary, including malformed XML,
				// reaches the caller as an ApplicationException that names the file path.
				throw new ApplicationException(_textHelper.getText("errLoadDict") + "[" + strXMLFullPath + "]", e);
			}
			return resultDoc;
		}

		/// <summary>
		/// Méthode non implémentée : renvoie toujours null
		/// </summary>
		/// <param name="pxmldoc">XmlDocument contenant le dictionnaire</param>
		/// <returns></returns>
		public IAdxComponent getComponentFromXmlValue(XmlDocument pxmldoc)
		{
			/*----- Récupération des arguments -----*/
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[" + "pxmldoc=\"" + pxmldoc + "\"]"); }

			return null;
		}



		/// <summary>
		/// Cette fonction est utilisée avant tout enregistrement dictionnaire ou démarrage du runtime : Elle permet de vérifier les valeurs entrée par l'utilisateur pour le dictionnaire
		/// </summary>
		/// <param name="pCompExaRuntime"> Un composant IAdxComponent avec le dictionnaire correspondant remplie avec les paramètres utilisateur</param>
		/// <returns>OK ou le message d'erreur</returns>
		public string verifExaleadRuntime(IAdxComponent pCompExaRuntime)
		{
			string strVerif = "OK";
			string strAdminPwd = pCompExaRuntime.dictionnaryGet("exalead.login.adminpwd");

			if (strAdminPwd == "")
				return _textHelper.getText("errPwdRequire");

			string strPwdServiceUser = pCompExaRuntime.dictionnaryGet("exalead.login.serviceusr");
			string strPwdServicePwd = pCompExaRuntime.dictionnaryGet("exalead.login.servicepwd");
			
			if (strPwdServiceUser == "")
				return _textHelper.getText("errUserNameRequire");
			
			// The comparison ignores case. For LocalSystem no service password is asked for and no
			// connection is tried.
			if (strPwdServiceUser.ToLower() != "localsystem")
				if (strPwdServicePwd == "")
					return _textHelper.getText("errPwdRequire");

			if (strPwdServiceUser.ToLower() != "localsystem")
			{
				// The account is checked by a real connection to the component's server, which
				// needs the server credentials loaded first.
				Serveur server = ServeurProvider.getServeur(pCompExaRuntime.ServerName, _cfgConfig);
	
				if (!chargeServeur(server, _cfgConfig))
				{
					//ERREUR: Des informations supplémentaires sont nécessaires pour lancer l'opération
					_console.StatusText = _textHelper.getText("errCanGetExalead");
					return _textHelper.getText("errCanGetExalead");
				}
	
				AdxAdmin connexionExaServer	= new AdxAdmin(server.getHostName(), server.getPort(), strPwdServiceUser, strPwdServicePwd, _cfgConfig);
				// The connection is closed right after the test. Only the response string is kept.
				strVerif = connexionExaServer.connect();
				connexionExaServer.close();

				if (strVerif != Comm.Client.AdxServeur.CST_RESPONSE_OK)
					return _textHelper.getText("errIncorrectUser") + "\r\n" + strPwdServiceUser + "/" + strPwdServicePwd;
			}

			// Returns "OK" for LocalSystem, otherwise the connect response, which equals the OK
			// constant at this point.
			return strVerif;
		}
	}
}
