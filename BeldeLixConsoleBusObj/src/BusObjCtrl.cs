/*
 * Controls the business-object module of the console. It keeps the module menu and toolbar in step
 * with the screen shown, checks a business-object XML description against the components installed
 * on its server, swaps the console's result panel, and builds the parameter dictionary used for
 * editing. loadBusObj changes the caller's document in place: it adds the matching component's own
 * XML as a "module" child. loadDocsPublicationsResultPane and getXmlValueFromComponent then read
 * that child. The server, console, configuration, trace and text helpers are fields shared with
 * the ModuleCtrl base, and the constructor fills them before any other method runs.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Windows.Forms;
using System.IO;
using log4net;
using System.Reflection;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Traces;
using BeldeLix.Console.BusObj.ResultPanes;

namespace BeldeLix.Console.BusObj
{
    /// <summary>
    /// Keeps the module and its scope pane in typed fields, next to the state it assigns on the
    /// base class.
    /// </summary>
    public class BusObjCtrl : ModuleCtrl
    {
       private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        // -
        private ModuleBusObj _moduleBusObj;
        private BusObjScopePane _moduleBusObjScopePane;
        // -

        public BusObjCtrl(ModuleBusObj pmoduleBusObj, BusObjScopePane pmoduleBusObjScopePane, Config pcfgConfig):
            base(pmoduleBusObj, pmoduleBusObjScopePane, pcfgConfig)
        {
            // -
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pmoduleBusObj=\"" + pmoduleBusObj + "\"," + 
                                                  "pmoduleBusObjScopePane=\"" + pmoduleBusObjScopePane + "\"," + 
                                                  "pcfgConfig=\"" + pcfgConfig + "\"]");
            // -
            _moduleBusObj = pmoduleBusObj;
            _moduleBusObjScopePane = pmoduleBusObjScopePane;
            // The console is read from the scope pane passed in, so that pane must be non-null.
            // Whatever its Console returns at construction is the console every later method
            // reports to.
            _console = pmoduleBusObjScopePane.Console;
            _cfgConfig = pcfgConfig;
            _traceHelper = _cfgConfig.MODULETRACE;
            // The text helper supplies every status and message-box string this controller shows.
            _textHelper = RessourceHelper.getText(_cfgConfig);
        }

        /// <summary>
        /// Clears Pushed on each toolbar button and Checked on each top-level menu entry, then sets
        /// the pair that matches the screen. Screen types other than BUSOBJ and PUBLICATIONS leave
        /// everything cleared.
        /// </summary>
        public void updateModuleMenuAndToolBar(BusObjScreenType pScreenType)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pScreenType=\"" + pScreenType + "\"]");
            // -
            IToolBarButton[] arrmoduleToolBar = _moduleBusObj.ModuleToolBar;
            foreach (IToolBarButton tbrButton in arrmoduleToolBar)
            {
                tbrButton.Pushed = false;
            }
            // -
            IMenuEntry[] arrmoduleMenu = _moduleBusObj.ModuleMenu;
            foreach (IMenuEntry mnuEntry in arrmoduleMenu)
            {
                mnuEntry.Checked = false;
            }
            // -
            switch (pScreenType)
            {
                case BusObjScreenType.BUSOBJ:
                    // BUSOBJ maps to toolbar button index 3 and to child 3 of the first menu
                    // entry. If either array is shorter, an IndexOutOfRangeException is thrown.
                    arrmoduleToolBar[3].Pushed = true;
                    arrmoduleMenu[0].Childs[3].Checked = true;
                    break;
                case BusObjScreenType.PUBLICATIONS:
                    // PUBLICATIONS uses index 4 in both places, the position after BUSOBJ.
                    arrmoduleToolBar[4].Pushed = true;
                    arrmoduleMenu[0].Childs[4].Checked = true;
                    break;
                default:
                    break;
            }
            // -
            _moduleBusObj.ModuleToolBar = arrmoduleToolBar;
            _moduleBusObj.ModuleMenu = arrmoduleMenu;
        }

        /// <summary>
        /// Returns true only when three steps succeed: the server named in the servername child
        /// loads, its installation data loads, and a component with the document element's name and
        /// type attributes and family BUSOBJ is found. Each failure sets the same status text and
        /// returns false.
        /// </summary>
        public bool loadBusObj(XmlDocument pxmlBusObj)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pxmlBusObj=\"" + pxmlBusObj + "\"]");
            // -
            IAdxComponent adxComponent = null;
            // -
            string strServeur = pxmlBusObj.DocumentElement.SelectSingleNode("servername").InnerText;
            Serveur servServeur = ServeurProvider.getServeur(strServeur, _cfgConfig);
            if (!chargeServeur(servServeur, _cfgConfig))
            {
                this._console.StatusText = this._textHelper.getText("errCanGetBusObj");
                return false;
            }
            // -
            CAdxInstall adxInstall = null;
            if (!loadAdxInstall(out adxInstall, servServeur))
            {
                this._console.StatusText = this._textHelper.getText("errCanGetBusObj");
                return false;
            }
            // -
            foreach (IAdxComponent adxComponentTest in adxInstall.Components)
            {
                // The first component whose name, type and family all match exactly is used, and
                // the search stops there.
                if (adxComponentTest.Name == pxmlBusObj.DocumentElement.Attributes["name"].InnerText &&
                    adxComponentTest.Type == pxmlBusObj.DocumentElement.Attributes["type"].InnerText &&
                    adxComponentTest.Family == "BUSOBJ")
                {
                    adxComponent = adxComponentTest;
                    break;
                }
            }
            if (adxComponent == null)
            {
                // Only the not-found case also shows a modal error box; the server and
                // installation failures update the status bar only.
                MessageBox.Show(_textHelper.getText("errComponentNotFound"), _textHelper.getText("msgLoadBusObj"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
                this._console.StatusText = this._textHelper.getText("errCanGetBusObj");
                return false;
            }
            else
            {
                // on supprime l'ancienne trace dans l'xml BusObj s'il y en a une
                if (pxmlBusObj.DocumentElement.SelectSingleNode("module") != null) pxmlBusObj.DocumentElement.RemoveChild(pxmlBusObj.DocumentElement.SelectSingleNode("module"));
                // on rajoute la nouvelle trace
                XmlNode xmlNod = pxmlBusObj.ImportNode(adxComponent.toXml().DocumentElement, true);
                // ImportNode makes a copy owned by this document, which AppendChild requires.
                // Because the earlier module node is removed first, repeated loads replace the
                // component snapshot rather than add a second one, provided at most one was
                // present.
                pxmlBusObj.DocumentElement.AppendChild(xmlNod);
                return true;
            }
        }

        // affichage du résultat de la requete BusObj
        public void loadBusObjServerResultPane(XmlDocument pxmlBusObj)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pxmlBusObj=\"" + pxmlBusObj + "\"]");
            // -
            if (_console.unloadModulePanel())
            {
                // The new panel is created only when the console agrees to unload its current
                // panel and the scope pane reports that the server loaded.
                if (_moduleBusObjScopePane.loadBusObjServer(pxmlBusObj))
                {
                    
                    // The panel receives the same XML document, including any module child added
                    // by loadBusObj.
                    BusObjServerPanel moduleBusObjServerResultPane = new BusObjServerPanel(_moduleBusObj, pxmlBusObj, _cfgConfig);
                    _console.setModulePanel(moduleBusObjServerResultPane);

                }
            }
        }

        public void loadDocsPublicationsResultPane(XmlDocument pxmlBusObj)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pxmlBusObj=\"" + pxmlBusObj + "\"]");
            // -
            if (_console.unloadModulePanel())
            {
                // The check short-circuits. If a module child is already attached, the server is
                // not reloaded. Otherwise the scope pane must load it successfully first.
                if (pxmlBusObj.DocumentElement.SelectSingleNode("module") != null || _moduleBusObjScopePane.loadBusObjServer(pxmlBusObj))
                {
                    BusObjPublicationsPanel moduleBusObjServerResultPane = new BusObjPublicationsPanel(_moduleBusObj, pxmlBusObj, _cfgConfig);
                    _console.setModulePanel(moduleBusObjServerResultPane);
                }
            }
        }

        /// <summary>
        /// Only the doc.files.apachedir parameter gets the base's Apache-directory datatype; every
        /// other id goes to the base default. The configuration passed as a parameter, not the
        /// field, is forwarded. Any exception is swallowed and null is returned, so callers must
        /// handle null.
        /// </summary>
        public override XmlNode GetDatatypeForParam(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
        {
            // -
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            // -
            XmlNode xmlnDataType = null;
            try
            {
                switch (pstrNodeId)
                {
                    case "doc.files.apachedir":
                        xmlnDataType = base.GetDatatypeForParamApachedir(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
                        break;
                    default:
                        xmlnDataType = base.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
                        break;
                }  
            }
            catch { }
            // -
            return xmlnDataType;
        }

        /// <summary>
        /// Rebuilds the BUSOBJ component from the module child of the server document. It then
        /// loads the data dictionary file and adds four generated nodes to each param, filled from
        /// the component's values and the param's defaults. The dictionary document is returned,
        /// not the module document.
        /// </summary>
        public override XmlDocument getXmlValueFromComponent(XmlDocument pxmlDocServer)
        {
            // -
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pxmlDocServer=\"" + pxmlDocServer + "\"]");
            // -
            XmlDocument xmlDocument = new XmlDocument();
            // The module child must exist. Its OuterXml is loaded into a standalone document so
            // the component reads it as the root element.
            xmlDocument.LoadXml(pxmlDocServer.DocumentElement.SelectSingleNode("module").OuterXml);

            IAdxComponent adxComponentTmp = CAdxComponentFactory.getAdxComponentFromType("BUSOBJ", true, this._cfgConfig);
            adxComponentTmp.fromXml(xmlDocument);
            // -
            XmlDocument xmlDocDictionary = null;
            // -
            string strDictionaryFile = "";
            if (log.IsDebugEnabled) log.Debug("Determining dictionnary file name for component [" + adxComponentTmp.Family + "," + adxComponentTmp.Type + "]");
            // Only a null value falls back to the default file name. An empty configured value is
            // kept as is.
            strDictionaryFile = _cfgConfig.getValue(_cfgConfig.getModuleParameter(BusObjCST.CST_MODULE_DICTIONARY_BUSOBJ_KEY));
            if (strDictionaryFile == null)
            {
                // par defaut
                if (log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + adxComponentTmp.Family + "," + adxComponentTmp.Type + "]");
                _traceHelper.info(_textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + adxComponentTmp.Family + "," + adxComponentTmp.Type + "]");
                strDictionaryFile = BusObjCST.CST_DEFAULT_DICTIONARY_BUSOBJ_FILE;
            }
            // -
            string strDictionnaryFolder = "";
            if (log.IsInfoEnabled) log.Debug("Determining dictionnary directory name for component [" + adxComponentTmp.Family + "," + adxComponentTmp.Type + "]");
            // The folder is tested by key presence rather than by a null value. If the key is
            // absent, the default resources directory plus the default dictionary subfolder is
            // used.
            if (_cfgConfig.containsKey(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY)))
            {
                strDictionnaryFolder = _cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY));
            }
            else
            {
                strDictionnaryFolder = RessourceHelper.getDefaultResourcesDirectory() + Config.PLATFORMSEP + ConfigCST.CST_DEFAULT_DICTIONARY_DIRECTORY;
                _traceHelper.debug(string.Format(_textHelper.getText("Dictionary resource directory not configured, using default \"{0}\""), strDictionnaryFolder));
                if (log.IsWarnEnabled) log.Warn(string.Format("Dictionary resource directory not configured, using default \"{0}\"", strDictionnaryFolder));
            }
            // -
            // Chargement du résultat du chemin contenant le fichier du dictionnaire de données
            string strXmlDictionnaryPath = strDictionnaryFolder + Config.PLATFORMSEP + strDictionaryFile;
            // A missing file throws here, outside the try block, so this ApplicationException is
            // not wrapped again by the catch below.
            if (!File.Exists(strXmlDictionnaryPath))
            {
                _traceHelper.error(string.Format(_textHelper.getText("Dictionary file \"{0}\" does not exist !"), strXmlDictionnaryPath));                
                if (log.IsErrorEnabled) log.Error(string.Format("Dictionary file \"{0}\" does not exist !", strXmlDictionnaryPath));
                throw new System.ApplicationException(
                    this._textHelper.getText("errLoadDict") + 
                    "[" + strXmlDictionnaryPath + "]"
                    );
            }
            else
            {
                if (log.IsInfoEnabled) log.Info("Checking dictionnary file " + strXmlDictionnaryPath + " existance for component success [" + adxComponentTmp.Family + "," + adxComponentTmp.Type + "]");
            }
            
            // chargement du dictionnaire de données standard
            xmlDocDictionary = new XmlDocument();
            try
            {
                if (log.IsInfoEnabled) log.Info("Loading dictionnary file " + strXmlDictionnaryPath + " for component [" + adxComponentTmp.Family + "," + adxComponentTmp.Type + "]");
                xmlDocDictionary.Load(strXmlDictionnaryPath);
                // -
                IAdxComponent adxComponentDefaults = null;
                // adxComponentDefaults refers to the same object as adxComponentTmp, so
                // strCodeInit and strCodeInit2 below are read from one component.
                adxComponentDefaults = adxComponentTmp;
                // -
                XmlNodeList xmlnlstParam = xmlDocDictionary.SelectNodes("/repository/params/param");
                // These four names are both stripped from and regenerated on each param. The array
                // order is the order in which the new child nodes are appended.
                string[] arrstrDico = new string[] { "value_current", "value_init", "changed", "updated" };
                foreach (XmlNode xmlnParam in xmlnlstParam)
                {
                    // identifiant
                    string strId = xmlnParam.Attributes["id"].Value;
                    if (log.IsDebugEnabled) log.Debug(string.Format("Checking unwanted value \"{1}\" in dictionary file \"{0}\" !", strXmlDictionnaryPath, xmlnParam.Name));
                    // on enlève les noeuds value_current, value_init, changed et updated présents dans le fichier dictionnaire
                    foreach (string str in arrstrDico)
                    {
                        // Copies already stored in the file are removed first, so each param ends
                        // with freshly computed nodes. Only the first node of each name is
                        // removed.
                        XmlNode xmlnValueDico = xmlnParam.SelectSingleNode("./" + str);
                        if (xmlnValueDico != null)
                        {
                            if (log.IsErrorEnabled) log.Error(string.Format("Deleting unwanted value \"{1}\" in dictionary file \"{0}\"", strXmlDictionnaryPath, xmlnValueDico.Name));
                            _traceHelper.error(string.Format(_textHelper.getText("Noeud {0} non valide dans le fichier dictionnaire {1}"), xmlnValueDico.Name, strXmlDictionnaryPath));
                            xmlnParam.RemoveChild(xmlnValueDico);
                        }
                    }
                    if (log.IsInfoEnabled) log.Debug(string.Format("Adding current value \"{1}\" in dictionary for component [" + adxComponentTmp.Family + "," + adxComponentTmp.Type + "]", strXmlDictionnaryPath, xmlnParam.Name));

                    // on recopie les valeurs de current, init et défaut 
                    // -
                    foreach(string str in arrstrDico)
                    {
                        XmlNode xmlnNode = xmlDocDictionary.CreateElement(str);

                        string strCodeInit = adxComponentTmp.dictionnaryGet(strId);
                        string strCodeInit2 = adxComponentDefaults.dictionnaryGet(strId);
                        string strDefaultValue = string.Empty;
                        // The default value comes from a default child if present, otherwise from
                        // a valueinit child, and is empty when neither exists.
                        if (xmlnParam.SelectSingleNode("./default") != null)
                        {
                            strDefaultValue = xmlnParam.SelectSingleNode("./default").InnerText;
                        }
                        else if (xmlnParam.SelectSingleNode("./valueinit") != null)
                        {
                            strDefaultValue = xmlnParam.SelectSingleNode("./valueinit").InnerText;
                        }
                        
                        switch (str)
                        {
                            case "value_current":
                                // If the component has no value for the id and the param has a
                                // default, the default is used. Example: value "" and default "80"
                                // give "80"; value "443" gives "443".
                                if (string.IsNullOrEmpty(strCodeInit2) && (strCodeInit == strCodeInit2) && (strDefaultValue != ""))
                                {
                                    xmlnNode.InnerText = strDefaultValue;
                                }
                                else
                                {
                                    xmlnNode.InnerText = strCodeInit2;
                                }
                                break;
                            case "value_init":
                                // value_init always holds the component's value unchanged, even
                                // when value_current took the default.
                                xmlnNode.InnerText = strCodeInit;
                                break;
                            case "changed":
                                // Unlike value_current, this test compares with "" only. A null
                                // lookup result gives False here even though value_current still
                                // takes the default. Example: value "" and default "80" give True.
                                if ((strCodeInit2 == "") && (strCodeInit == strCodeInit2) && (strDefaultValue != ""))
                                {
                                    xmlnNode.InnerText = Boolean.TrueString;
                                }
                                else
                                {
                                    xmlnNode.InnerText = Boolean.FalseString;
                                }
                                break;
                            case "updated":
                                // True only when the two lookups return different strings.
                                if (strCodeInit != strCodeInit2)
                                {
                                    xmlnNode.InnerText = Boolean.TrueString;
                                }
                                else
                                {
                                    xmlnNode.InnerText = Boolean.FalseString;
                                }
                                break;
                            default:
                                break;
                        }
                        xmlnParam.AppendChild(xmlnNode);
                    }
                }
                // The merged dictionary replaces the module copy as the result.
                xmlDocument = xmlDocDictionary;
            }
            catch (Exception exc)
            {
                // Any failure during loading or merging, such as a param without an id attribute,
                // is traced and then rethrown as an ApplicationException carrying the path and the
                // original exception.
                _traceHelper.error(string.Format(_textHelper.getText("errLoadDict"), strXmlDictionnaryPath));
                if (log.IsErrorEnabled) log.Error(string.Format("Error loading dictionary file \"{0}\" !", strXmlDictionnaryPath), exc);
                throw new System.ApplicationException(
                    this._textHelper.getText("errLoadDict") + 
                    "[" + strXmlDictionnaryPath + "]", exc
                    );
            }
            return xmlDocument;
            // -
        }

        // récupère un composant à partir du tag XML module lu en fichier
        public IAdxComponent getComponentFromXmlValue(XmlDocument pxmldoc)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pxmldoc=\"" + pxmldoc + "\"]");
            // -
            return null;
        }
    }
}
