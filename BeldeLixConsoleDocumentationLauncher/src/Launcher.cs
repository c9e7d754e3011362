/*
 * Runs one documentation action from the command line: configure, publish, unpublish, compress or
 * expand a documentation component on a remote host. The switch properties store the name,
 * definition file, host and solution. The action switches do their work inside their setters, so
 * each action uses whatever those values hold at the moment its setter runs. Each action first
 * builds a normalized definition in loadTargetDocumentation, then reads the live component from
 * the host's install description in loadDocumentationFromHost; publishing also checks the solution
 * through loadSolutionFromHost. A DocConfigurator then runs through MonitorConfigurator, using
 * _moduleDoc and _docCtrl from initModule, and most failure paths log, trace and call Config.Exit
 * with code 21, 26, 69 or 70.
 */
#region Using Directives

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Documentation.Configurators;
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Xml;

#endregion Using Directives

namespace BeldeLix.Console.Documentation
{
    /// <summary>
    /// Launcher for Documentation Module
    /// </summary>
    class Launcher : CLauncherBase
    {

        #region Fields

        /// <summary>
        /// Documentation Module
        /// </summary>
        private ModuleDocumentation _moduleDoc;

        /// <summary>
        /// DocumentationCtrl of Documentation Module
        /// </summary>
        private DocumentationCtrl _docCtrl;

        /// <summary>
        /// Documentation Module initialisation succeeded
        /// </summary>
        private bool _bmoduleInit;

        /// <summary>
        /// Solution Name
        /// </summary>
        private string _strSolutionName;

        /// <summary>
        /// Documentation Name
        /// </summary>
        private string _strDocName;

        /// <summary>
        /// Documentation Host
        /// </summary>
        private string _strDocHost;

        /// <summary>
        /// Targeted Documentation
        /// </summary>
        private string _strTargetDoc;

        /// <summary>
        /// Targeted Documentation
        /// </summary>
        private IAdxComponent _adxDocTarget;

        /// <summary>
        /// Targeted Documentation xml definition
        /// </summary>
        private XmlDocument _adxXmlDefDocTarget;

        /// <summary>
        /// Solution Module
        /// </summary>
        private Solution.ModuleSolution _moduleSolution;

        /// <summary>
        /// SolutionCtrl of Solution Module
        /// </summary>
        private Solution.SolutionCtrl _solutionCtrl;

        /// <summary>
        /// Solution Module initialisation succeeded
        /// </summary>
        private bool _bmoduleSolutionInit;

        /// <summary>
        /// Module name.
        /// </summary>
        private static readonly string CST_MODULE_NAME = "documentation"; // default module name !

        /// <summary>
        /// Logger
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        #endregion Fields

        #region Properties

        /// <summary>
        /// Gets the config name.
        /// </summary>
        /// <value>The config name.</value>
        public override string ConfigName
        {
            get
            {
                // Always the constant "documentation", whatever the command line holds.
                return CST_MODULE_NAME;
            }
        }

        /// <summary>
        /// Gets or Sets the target Documentation server attributes.
        /// </summary>
        public XmlDocument AdxXmlDefTargetDoc
        {
            // Holds the normalized definition built by loadTargetDocumentation: a documentation
            // root with name and type attributes and label, comment, configpath and servername
            // children. loadDocumentationFromHost later edits it in place and appends the host's
            // install node to it.
            get { return _adxXmlDefDocTarget; }
            set { _adxXmlDefDocTarget = value; }
        }

        /// <summary>
        /// Gets or Sets the target Documentation server.
        /// </summary>
        public IAdxComponent AdxTargetDoc
        {
            // Set only in the TargetDoc branches of loadTargetDocumentation. From a solution or
            // install file it also gets the module's own settings through fromXml; from a
            // documentations file it gets only the definition.
            get { return _adxDocTarget; }
            set { _adxDocTarget = value; }
        }

        /// <summary>
        /// Documentation name from config file.
        /// </summary>
        /// <value>
        /// Documentation name.
        /// </value>
        [CommandLineSwitch("name", "Set working Sage X3 Documentation Server name"), CommandLineAlias("N")]
        public string DocName
        {
            get { return _strDocName; }
            // Trim runs on assignment, so a null value throws here, and leading or trailing spaces
            // never reach the name comparisons in loadTargetDocumentation.
            set { _strDocName = value.Trim(); }
        }

        /// <summary>
        /// Documentation file from config file.
        /// </summary>
        /// <value>
        /// Documentation file.
        /// </value>
        [CommandLineAlias("D"), CommandLineSwitch("doc", "Set working Sage X3 Documentation Server")]
        public string TargetDoc
        {
            get { return _strTargetDoc; }
            // Read by XmlDocument.Load in loadTargetDocumentation as a path or URL. When it is
            // non-null, it wins over DocName and DocHost as the source of the definition.
            set { _strTargetDoc = value.Trim(); }
        }

        /// <summary>
        /// Documentation host from config file.
        /// </summary>
        /// <value>
        /// Documentation host.
        /// </value>
        [CommandLineAlias("H"), CommandLineSwitch("host", "Host of working Sage X3 Documentation Server")]
        public string DocHost
        {
            get { return _strDocHost; }
            // Later compared only after getFullHostName has been applied to both sides, so a short
            // name here matches the definition's servername when both resolve to the same full
            // name.
            set { _strDocHost = value.Trim(); }
        }

        /// <summary>
        /// Flag for configure Documentation.
        /// </summary>
        /// <value>
        /// Flag for configure Documentation.
        /// </value>
        [CommandLineSwitch("config", "Flag to config working Sage X3 Documentation Server"), CommandLineAlias("C")]
        public Boolean ConfigFlag { set { configureDocumentation(); } }

        /// <summary>
        /// Flag to publish Documentation configuration on server
        /// </summary>
        /// <value>
        /// Flag to publish Documentation configuration on server.
        /// </value>
        [CommandLineSwitch("publish", "Flag to add solution publish information for Sage X3 Documentation Server"), CommandLineAlias("P")]
        public Boolean PublishFlag { set { publishDocumentation("publish"); } }

        /// <summary>
        /// Flag to unpublish Documentation configuration on server
        /// </summary>
        /// <value>
        /// Flag to unpublish Documentation server.
        /// </value>
        [CommandLineSwitch("unpublish", "Flag to delete solution publish information for Sage X3 Documentation Server"), CommandLineAlias("U")]
        public Boolean UnPublishFlag { set { publishDocumentation("unpublish"); } }

        /// <summary>
        /// Flag to compress Documentation configuration on server
        /// </summary>
        /// <value>
        /// Flag to compress Documentation files.
        /// </value>
        [CommandLineSwitch("compress", "Flag to compress files for Sage X3 Documentation Server"), CommandLineAlias("G")]
        public Boolean Compress { set { compressDocumentation("compress"); } }

        /// <summary>
        /// Flag to expand Documentation configuration on server
        /// </summary>
        /// <value>
        /// Flag to expand Documentation files.
        /// </value>
        [CommandLineSwitch("expand", "Flag to expand files for Sage X3 Documentation Server"), CommandLineAlias("E")]
        public Boolean UnCompress { set { compressDocumentation("expand"); } }

        /// <summary>
        /// Solution Name from config file.
        /// </summary>
        /// <value>
        /// Solution Name.
        /// </value>
        [CommandLineSwitch("solution", "Set working solution"), CommandLineAlias("S")]
        public string SolutionName
        {
            get { return _strSolutionName; }
            // Read only by loadSolutionFromHost, which only publishDocumentation calls; configure,
            // compress and expand ignore it.
            set { _strSolutionName = value.Trim(); }
        }

        #endregion Properties

        #region Methods

        #region Public Methods

        /// <summary>
        /// Inits the Launcher
        /// </summary>
        /// <param name="cmdLine">The command line.</param>
        /// <returns></returns>
        public override int Init(string[] cmdLine)
        {
            // Writes a banner to the module trace, then loads the modules; Init returns 0 whatever
            // initModule returns.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled)
            {
                log.Debug("[cmdLine=\"" + cmdLine + "\"]");
            }

            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
            _cfgConfig.MODULETRACE.info("Sage Documentation Server setup " + DateTime.Now.ToString());
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

            // Creates _moduleSolution, _moduleDoc and _docCtrl, which every action method reads,
            // so this has to run before an action setter fires.
            initModule();

            return 0;
        }

        /// <summary>
        /// Init Documentation Module
        /// </summary>
        /// <returns></returns>
        public bool initModule()
        {
            // Loads and initialises the solution module first and the documentation module second,
            // each through moduleLoad and then moduleInit. Each step runs only when the previous
            // one returned true, so a false at any step leaves the later modules unset.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            bool bresult = false;

            // Guards against loading twice; the flag is stored only after a full attempt, so a
            // failed attempt can be retried by a later call.
            if (!_bmoduleInit)
            {
                try
                {
                    // The same console object is passed to both moduleInit calls.
                    CVirtualConsole conCli = new CVirtualConsole();

                    _moduleSolution = new BeldeLix.Console.Solution.ModuleSolution();
                    bresult = _moduleSolution.moduleLoad();
                    if (bresult)
                    {
                        bresult = _moduleSolution.moduleInit(conCli);
                        if (bresult)
                        {
                            _moduleDoc = new ModuleDocumentation();
                            bresult = _moduleDoc.moduleLoad();
                            if (bresult)
                            {
                                bresult = _moduleDoc.moduleInit(conCli);
                                // _docCtrl is taken even when moduleInit returned false, as long
                                // as moduleLoad succeeded.
                                _docCtrl = _moduleDoc.DocumentationCtrl;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception from either module counts as failure. The logged module name is
                    // always CST_MODULE_NAME, even when the solution module threw.
                    bresult = false;
                    if (log.IsErrorEnabled)
                    {
                        log.Error(string.Format("Could not load module {0}", CST_MODULE_NAME));
                        log.Error(ex);
                    }
                }
                _bmoduleInit = bresult;
            }


            return bresult;
        }

        /// <summary>
        /// Load Solution from Host server.
        /// </summary>
        /// <returns></returns>
        public IAdxSolution loadSolutionFromHost()
        {
            // Resolves SolutionName in the console's local solution list, checks that the same
            // solution exists on its server with the same config path, downloads its solution.xml
            // and returns a solution rebuilt from that file. Connection, list and download
            // failures use code 26, a missing name or local solution 69, a solution missing on the
            // host 21, and a path mismatch 70.
            String strResult = null;

            // The controller's nullOrValue is the emptiness test; only a null result counts as
            // missing.
            if (_docCtrl.nullOrValue(SolutionName) == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution name not provided !");
                }
                _cfgConfig.MODULETRACE.fatal("Solution name not provided !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                // 69 is the code this file uses when required input is missing.
                Config.Exit(69, "Solution name not provided !");
            }

            IAdxSolution adxSol = null;
            // The lookup key is the trimmed switch value, so it has to equal a key of the local
            // list exactly.
            if (_moduleSolution.CAdxSolutionList.Contains(SolutionName))
            {
                if (log.IsInfoEnabled)
                {
                    log.Info("Solution already exist in console. ");
                }
                _cfgConfig.MODULETRACE.info("Solution already exist in console. ");

                adxSol = (IAdxSolution)_moduleSolution.CAdxSolutionList[SolutionName];
            }
            else
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution does not exist in console !");
                }
                _cfgConfig.MODULETRACE.fatal("Solution does not exist in console !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                // A solution must already be registered in the console; this method never adds
                // one.
                Config.Exit(69, "Solution does not exist in console !");
            }

            if (log.IsInfoEnabled)
            {
                log.Info("Loading solution list on target host ! - " + adxSol.Server);
            }
            _cfgConfig.MODULETRACE.info("Loading solution list on target host ! - " + adxSol.Server);

            // The host is the server stored with the local solution, not DocHost, so the solution
            // and the documentation can sit on different hosts.
            Serveur srv = ServeurProvider.getServeur(adxSol.Server, _cfgConfig);

            AdxAdmin adm = new AdxAdmin(srv, _cfgConfig);

            strResult = adm.connect();
            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not connect to host ! - " + srv.getHostName());
                    log.Fatal(strResult);
                }
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + srv.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(26, strResult + "\r\nCould not connect to host ! - " + srv.getHostName());
            }

            CAdxSolutionList adxSolList = null;
            // Fills adxSolList with the host's solutions; the list is read only after the call
            // returned the OK response.
            strResult = adm.getListSolution(out adxSolList);

            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get solution list from host ! - " + adxSol.Server);
                    log.Fatal(strResult);
                }
                _cfgConfig.MODULETRACE.fatal("Could not get solution list from host ! - " + adxSol.Server);
                _cfgConfig.MODULETRACE.fatal(strResult);
                adm.close();

                Config.Exit(26, strResult + "\r\nCould not get solution list from host ! - " + adxSol.Server);
            }

            // The only place that uses code 21: the solution is known locally but absent from the
            // host's list.
            if (!adxSolList.Contains(adxSol.Name))
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution does not exist host ! - " + adxSol.Server + " : " + adxSol.Name);
                }
                _cfgConfig.MODULETRACE.fatal("Solution does not exist host ! - " + adxSol.Server + " : " + adxSol.Name);
                adm.close();

                Config.Exit(21, "Solution does not exist host ! - " + adxSol.Server + " : " + adxSol.Name);
            }

            CAdxSolution curAdxSol = (CAdxSolution)adxSolList[adxSol.Name];
            // Plain string comparison, so case and trailing separators count; a local path ending
            // in a separator against the same path without one gives code 70.
            if (adxSol.ConfigPath != curAdxSol.ConfigPath)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution path mismatch !");
                }
                _cfgConfig.MODULETRACE.fatal("Solution path mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                adm.close();

                Config.Exit(70, "Solution path mismatch !");
            }
            // Copies the host's descriptive fields onto the local object and the local server name
            // onto the host object; curAdxSol.Server is what gets restored after fromXml below.
            adxSol.Comment = curAdxSol.Comment;
            adxSol.Label = curAdxSol.Label;
            adxSol.Type = curAdxSol.Type;
            curAdxSol.Server = adxSol.Server;

            if (log.IsInfoEnabled)
            {
                log.Info("Loading solution on target host ! - " + adxSol.Server);
            }
            _cfgConfig.MODULETRACE.info("Loading solution on target host ! - " + adxSol.Server);

            // The remote path uses the separator of the host's platform, not the local one: a Unix
            // host gives ConfigPath, the Unix separator constant, then solution.xml; any other
            // platform value gives the Windows separator.
            String tmpSolignFileName = adxSol.ConfigPath + ((adm.PlateForm == ConfigCST.CST_UNIX) ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP) + "solution.xml";
            // A random integer names the local temporary copy; for example, 48213 gives the temp
            // directory, PLATFORMSEP, then 48213.xml. The local separator is used because this
            // file lives on this machine.
            String tmpSolignFilePath = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".xml";
            strResult = adm.AdxSadfsqCli.getFile(tmpSolignFileName, tmpSolignFilePath);

            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get solution from host ! - " + adxSol.Server);
                    log.Fatal(strResult);
                }
                _cfgConfig.MODULETRACE.fatal("Could not get solution from host ! - " + adxSol.Server);
                _cfgConfig.MODULETRACE.fatal(strResult);
                adm.close();

                Config.Exit(26, strResult + "\r\nCould not get solution from host ! - " + adxSol.Server);
            }

            XmlDocument adxDefSol = new XmlDocument();
            try
            {
                adxDefSol.Load(tmpSolignFilePath);
            }
            catch (Exception ex)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not load solution file !", ex);
                }
                _cfgConfig.MODULETRACE.fatal("Could not load solution file !");
                _cfgConfig.MODULETRACE.fatal(ex);
                adm.close();

                Config.Exit(26, "Could not load solution file !\r\n" + ex.Message);
            }

            //Delete tmp file
            try
            {
                // A failed delete is traced as an error but does not stop the method, because the
                // XML is already loaded in memory.
                File.Delete(tmpSolignFilePath);
            }
            catch (Exception e)
            {
                _cfgConfig.MODULETRACE.error(e);
            }

            // fromXml returns the object to use. Comment, Label and Server are applied again
            // afterwards so that the host list's comment and label and the local server name hold
            // whatever the file set.
            adxSol = adxSol.fromXml(adxDefSol);
            adxSol.Comment = curAdxSol.Comment;
            adxSol.Label = curAdxSol.Label;
            adxSol.Server = curAdxSol.Server;
            return adxSol;
        }

        /// <summary>
        /// Load Target Documentation.
        /// </summary>
        protected virtual void loadTargetDocumentation()
        {
            // Builds AdxXmlDefTargetDoc from one of three sources, in this order of priority: a
            // definition file in TargetDoc, a saved or new entry from DocName, or a bare entry
            // from DocHost alone. Then it reconciles the switches with the definition: a given
            // name or host must match it, or code 70 follows, and a missing one is filled from it.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            if (log.IsInfoEnabled)
            {
                log.Info("Loading target documentation server : " + TargetDoc);
            }
            _cfgConfig.MODULETRACE.info("Loading target documentation server : " + TargetDoc);

            // A file given here wins even when DocName or DocHost are also set; those are then
            // used only to pick a module and to check for mismatches.
            if (TargetDoc != null)
            {
                XmlDocument tmpXmlDefDoc = new XmlDocument();
                try
                {
                    tmpXmlDefDoc.Load(TargetDoc);
                }
                catch (Exception ex)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target documentation server loading failed !", ex);
                    }
                    _cfgConfig.MODULETRACE.fatal("Target documentation server loading failed !");
                    _cfgConfig.MODULETRACE.fatal(ex);

                    Config.Exit(26, "Target documentation server loading failed !\r\n" + ex.Message);
                }

                XmlNodeList tmpDocList = null;
                Int32 tmpDocCount = 0;
                XmlNode tmpXmlDefDocTarget = null;
                // LocalName ignores any namespace prefix, so the root test uses the element name
                // alone.
                String strDocRoot = tmpXmlDefDoc.DocumentElement.LocalName;
                // Solution and install files hold module elements whose settings are child
                // elements named component.doc.*; documentations files hold entries already in the
                // definition shape.
                if (strDocRoot == "solution" || strDocRoot == "install")
                {
                    // Only modules whose family attribute is exactly DOC count; for example, two
                    // DOC modules and one of another family give a count of 2.
                    tmpDocList = tmpXmlDefDoc.SelectNodes("/" + strDocRoot + "/module[@family='DOC']");
                    tmpDocCount = tmpDocList.Count;
                    tmpXmlDefDocTarget = null;

                    if (tmpDocCount == 0)
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Target documentation loading failed ! no documentation found !");
                        }
                        _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! no documentation found !");

                        Config.Exit(26, "Target documentation loading failed ! no documentation found !");
                    }
                    else if (tmpDocCount == 1)
                    {
                        // With a single DOC module no name is needed to pick it; a different
                        // DocName is still caught by the name check at the end of the method.
                        tmpXmlDefDocTarget = tmpDocList[0];

                        AdxXmlDefTargetDoc = new XmlDocument();
                        // Copies the name and type attributes, maps component.doc.path to
                        // configpath, and maps component.doc.servername, expanded to a full host
                        // name, to servername; label and comment start empty.
                        AdxXmlDefTargetDoc.LoadXml("<documentation name='" + tmpXmlDefDocTarget.Attributes["name"].InnerText + "' type='" + tmpXmlDefDocTarget.Attributes["type"].InnerText + "'>" +
                                                    "<label /><comment /><configpath>" + tmpXmlDefDocTarget.SelectSingleNode("./component.doc.path").InnerText + "</configpath>" +
                                                    "<servername>" + Serveur.getFullHostName(tmpXmlDefDocTarget.SelectSingleNode("./component.doc.servername").InnerText, _cfgConfig) + "</servername></documentation>");

                        XmlDocument newReader = new XmlDocument();
                        // The module node is copied into a document of its own, so fromXml reads
                        // it as a document root apart from the rest of the file.
                        newReader.LoadXml(tmpXmlDefDocTarget.OuterXml);
                        // The component is built from the normalized definition and then loaded
                        // from the module's own XML, so AdxTargetDoc carries the settings found in
                        // the file's module.
                        AdxTargetDoc = new CAdxComponent(AdxXmlDefTargetDoc, _cfgConfig);
                        AdxTargetDoc.fromXml(newReader);
                    }
                    else if (tmpDocCount > 1)
                    {
                        if (DocName != null && DocName.Trim() != "")
                        {
                            // The name is matched exactly against the name attribute; for example,
                            // DocName D2 with modules D1 and D2 selects D2, and D3 selects nothing
                            // and gives code 26.
                            tmpXmlDefDocTarget = tmpXmlDefDoc.SelectSingleNode("/" + strDocRoot + "/module[@family='DOC' and @name='" + DocName.Trim() + "']");
                            if (tmpXmlDefDocTarget == null)
                            {
                                if (log.IsFatalEnabled)
                                {
                                    log.Fatal("Target documentation loading failed ! documentation name " + DocName.Trim() + " not found !");
                                }
                                _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! documentation name " + DocName.Trim() + " found !");

                                Config.Exit(26, "Target documentation loading failed ! documentation name " + DocName.Trim() + " not found !");
                            }

                            AdxXmlDefTargetDoc = new XmlDocument();
                            // Same mapping as in the single-module case, applied to the module
                            // chosen by name.
                            AdxXmlDefTargetDoc.LoadXml("<documentation name='" + tmpXmlDefDocTarget.Attributes["name"].InnerText + "' type='" + tmpXmlDefDocTarget.Attributes["type"].InnerText + "'>" +
                                                        "<label /><comment /><configpath>" + tmpXmlDefDocTarget.SelectSingleNode("./component.doc.path").InnerText + "</configpath>" +
                                                        "<servername>" + Serveur.getFullHostName(tmpXmlDefDocTarget.SelectSingleNode("./component.doc.servername").InnerText, _cfgConfig) + "</servername></documentation>");

                            XmlDocument newReader = new XmlDocument();
                            newReader.LoadXml(tmpXmlDefDocTarget.OuterXml);
                            AdxTargetDoc = new CAdxComponent(AdxXmlDefTargetDoc, _cfgConfig);
                            AdxTargetDoc.fromXml(newReader);
                        }
                        else
                        {
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Target documentation loading failed ! documentation name not provided !");
                            }
                            _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! documentation name not provided !");

                            // Several DOC modules and no name leave no way to choose, so
                            // Config.Exit is called with code 69.
                            Config.Exit(69, "Target documentation loading failed ! documentation name not provided !");
                        }
                    }
                }
                else if (strDocRoot == "documentations")
                {
                    // In this format each documentation element already has configpath and
                    // servername children, so they are copied without renaming.
                    tmpDocList = tmpXmlDefDoc.SelectNodes("/documentations/documentation");
                    tmpDocCount = tmpDocList.Count;

                    if (tmpDocCount == 0)
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Target documentation loading failed ! no documentation found !");
                        }
                        _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! no documentation found !");

                        Config.Exit(26, "Target documentation loading failed ! no documentation found !");
                    }
                    else if (tmpDocCount == 1)
                    {
                        tmpXmlDefDocTarget = tmpDocList[0];

                        AdxXmlDefTargetDoc = new XmlDocument();
                        AdxXmlDefTargetDoc.LoadXml("<documentation name='" + tmpXmlDefDocTarget.Attributes["name"].InnerText + "' type='" + tmpXmlDefDocTarget.Attributes["type"].InnerText + "'>" +
                                                    "<label /><comment /><configpath>" + tmpXmlDefDocTarget.SelectSingleNode("./configpath").InnerText + "</configpath>" +
                                                    "<servername>" + Serveur.getFullHostName(tmpXmlDefDocTarget.SelectSingleNode("./servername").InnerText, _cfgConfig) + "</servername></documentation>");
                        // Only the definition is given to the component; no fromXml call follows,
                        // unlike in the solution and install branch.
                        AdxTargetDoc = new CAdxComponent(AdxXmlDefTargetDoc, _cfgConfig);
                    }
                    else if (tmpDocCount > 1)
                    {
                        if (DocName != null && DocName.Trim() != "")
                        {
                            tmpXmlDefDocTarget = tmpXmlDefDoc.SelectSingleNode("/documentations/documentation[@name='" + DocName.Trim() + "']");
                            if (tmpXmlDefDocTarget == null)
                            {
                                if (log.IsFatalEnabled)
                                {
                                    log.Fatal("Target documentation loading failed ! documentation name " + DocName.Trim() + " not found !");
                                }
                                _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! documentation name " + DocName.Trim() + " found !");

                                Config.Exit(26, "Target documentation loading failed ! documentation name " + DocName.Trim() + " not found !");
                            }

                            AdxXmlDefTargetDoc = new XmlDocument();
                            AdxXmlDefTargetDoc.LoadXml("<documentation name='" + tmpXmlDefDocTarget.Attributes["name"].InnerText + "' type='" + tmpXmlDefDocTarget.Attributes["type"].InnerText + "'>" +
                                                        "<label /><comment /><configpath>" + tmpXmlDefDocTarget.SelectSingleNode("./configpath").InnerText + "</configpath>" +
                                                        "<servername>" + Serveur.getFullHostName(tmpXmlDefDocTarget.SelectSingleNode("./servername").InnerText, _cfgConfig) + "</servername></documentation>");
                            AdxTargetDoc = new CAdxComponent(AdxXmlDefTargetDoc, _cfgConfig);
                        }
                        else
                        {
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Target documentation loading failed ! documentation name not provided !");
                            }
                            _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! documentation name not provided !");

                            Config.Exit(69, "Target documentation loading failed ! documentation name not provided !");
                        }
                    }
                }
                else
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target documentation loading failed ! unknow file format !");
                    }
                    _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! unknow file format !");

                    // Any other root element is rejected with code 26, whatever its content.
                    Config.Exit(26, "Target documentation loading failed ! unknow file format !");
                }

                if (log.IsInfoEnabled)
                {
                    log.Info("Target documentation found !");
                }
                _cfgConfig.MODULETRACE.info("Target documentation found !");

            }
            else if (DocName != null && DocName.Trim() != "")
            {
                _cfgConfig.MODULETRACE.info("Loading target documentationserver : " + DocName);
                // Saved servers are looked up by the trimmed name. A saved entry is used as
                // stored, and DocHost is then only checked against it.
                if (_moduleDoc.getDocumentationServerList().ContainsKey(DocName.Trim()))
                {
                    AdxXmlDefTargetDoc = (XmlDocument)_moduleDoc.getDocumentationServerList()[DocName.Trim()];
                }
                else if (DocHost != null && DocHost.Trim() != "")
                {
                    AdxXmlDefTargetDoc = new XmlDocument();
                    // A name missing from the saved list needs a host to build a new definition,
                    // with a fixed type and an empty configpath that loadDocumentationFromHost
                    // later fills from the host.
                    AdxXmlDefTargetDoc.LoadXml("<documentation name='" + DocName.Trim() + "' type='X3'><label /><comment /><configpath/><servername>" + Serveur.getFullHostName(DocHost, _cfgConfig) + "</servername></documentation>");
                }
                else
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target documentation loading failed ! host not provided !");
                    }
                    _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! host not provided !");

                    Config.Exit(69, "Target documentation loading failed ! host not provided !");
                }
            }
            else if (DocHost != null && DocHost.Trim() != "")
            {
                AdxXmlDefTargetDoc = new XmlDocument();
                // With only a host, the name attribute is empty. The reconciliation below then
                // sets DocName to the empty string, and loadDocumentationFromHost picks the host's
                // only DOC module and writes its name into the definition.
                AdxXmlDefTargetDoc.LoadXml("<documentation name='' type='X3'><label /><comment /><configpath/><servername>" + Serveur.getFullHostName(DocHost, _cfgConfig) + "</servername></documentation>");
            }
            else
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Target documentation loading failed ! name and host not provided !");
                }
                _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! name and host not provided !");

                Config.Exit(69, "Target documentation loading failed ! name and host not provided !");
            }

            // A DocName from the command line must equal the definition's name attribute exactly;
            // for example, DocName D1 with a file whose only DOC module is D2 gives code 70.
            if (DocName != null && DocName.Trim() != "")
            {
                if (AdxXmlDefTargetDoc.DocumentElement.Attributes["name"].InnerText != DocName.Trim())
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target documentation loading failed ! name mismatch !");
                    }
                    _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! name mismatch !");

                    Config.Exit(70, "Target documentation loading failed ! name mismatch !");
                }
            }
            else
            {
                // Without a switch value, DocName takes the definition's name, which
                // loadDocumentationFromHost then uses to select the module on the host.
                DocName = AdxXmlDefTargetDoc.DocumentElement.Attributes["name"].InnerText;
            }

            if (DocHost != null && DocHost.Trim() != "")
            {
                // Both sides go through getFullHostName before the comparison, so a difference
                // only between the short and the full form is not a mismatch.
                if (Serveur.getFullHostName(AdxXmlDefTargetDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig) != Serveur.getFullHostName(DocHost.Trim(), _cfgConfig))
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target documentation loading failed ! host mismatch !");
                    }
                    _cfgConfig.MODULETRACE.fatal("Target documentation loading failed ! host mismatch !");

                    Config.Exit(70, "Target documentation loading failed ! host mismatch !");
                    return;
                }
            }
            else
            {
                // Without a switch value, DocHost takes the definition's servername in its full
                // form.
                DocHost = Serveur.getFullHostName(AdxXmlDefTargetDoc.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
            }
        }

        /// <summary>
        /// Load Documentation from Host server.
        /// </summary>
        /// <returns></returns>
        public IAdxComponent loadDocumentationFromHost()
        {
            // Connects to the host named in the definition, reads its install description and
            // takes the DOC module selected by DocName, or the single one when no name is known.
            // It completes the definition with the module's name, type and path, adds the
            // definition to the documentation server list when its name is new, and returns a
            // component loaded from the module's XML.
            String strTargetHost = AdxXmlDefTargetDoc.DocumentElement.SelectSingleNode("./servername").InnerText;

            Serveur installSrv = ServeurProvider.getServeur(strTargetHost, _cfgConfig);

            AdxAdmin installAdm = new AdxAdmin(installSrv, _cfgConfig);

            String strResult = installAdm.connect();
            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not connect to host ! - " + installAdm.getHostName());
                    log.Fatal(strResult);
                }
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + installSrv.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                installAdm.close();

                Config.Exit(26, strResult + "\r\nCould not connect to host ! - " + installSrv.getHostName());
            }

            XmlDocument adxInstall = null;
            strResult = installAdm.getAdxInstall(out adxInstall);
            // The connection is not needed after this read, so it is closed before the result is
            // checked.
            installAdm.close();
            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get adxinstall from host ! - " + installSrv.getHostName());
                    log.Fatal(strResult);
                }
                _cfgConfig.MODULETRACE.fatal("Could not get adxinstall from host ! - " + installSrv.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);

                Config.Exit(26, strResult + "\r\nCould not get adxinstall from host ! - " + installSrv.getHostName());
            }

            XmlNode xmlAdxCompIns = null;
            if (DocName == null || DocName.Trim() == "")
            {
                // Without a name, several DOC modules on the host are ambiguous and give code 26;
                // zero modules fall through to the null check below.
                if (adxInstall.SelectNodes("/install/module[@family='DOC']").Count > 1)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Could not get component from adxinstall ! multiple documentation components available !");
                    }
                    _cfgConfig.MODULETRACE.fatal("Could not get component from adxinstall ! multiple documentation components available !");
                    installAdm.close();

                    Config.Exit(26, "Could not get component from adxinstall ! multiple documentation components available !");
                }

                xmlAdxCompIns = adxInstall.SelectSingleNode("/install/module[@family='DOC']");
            }
            else
            {
                // With a name, the module is selected by exact name; for example, D1 on a host
                // with D1 and D2.
                xmlAdxCompIns = adxInstall.SelectSingleNode("/install/module[@family='DOC' and @name='" + DocName.Trim() + "']");
            }

            if (xmlAdxCompIns == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Doc Component not found on host ! - " + installSrv.getHostName());
                }
                _cfgConfig.MODULETRACE.fatal("Doc Component not found on host ! - " + installSrv.getHostName());
                installAdm.close();

                Config.Exit(26, "Doc Component not found on host ! - " + installSrv.getHostName());
            }

            if (DocName == null || DocName.Trim() == "")
            {
                // The name is copied only when none was known, so a name from the switch or the
                // file is never replaced.
                AdxXmlDefTargetDoc.DocumentElement.Attributes["name"].InnerText = xmlAdxCompIns.Attributes["name"].InnerText;
            }
            AdxXmlDefTargetDoc.DocumentElement.Attributes["type"].InnerText = xmlAdxCompIns.Attributes["type"].InnerText;
            // configpath always comes from the host and replaces whatever the file or the saved
            // entry held.
            AdxXmlDefTargetDoc.DocumentElement.SelectSingleNode("./configpath").InnerText = xmlAdxCompIns.SelectSingleNode("./component.doc.path").InnerText;
            // Replaces the install node's server name with the name the admin connection uses; the
            // change reaches both the appended copy and the XML given to fromXml below.
            xmlAdxCompIns.SelectSingleNode("./component.doc.servername").InnerText = installAdm.getHostName();

            // Adds the definition under its name only when that name is not yet listed, then saves
            // the list; an existing name is not added again.
            if (!_moduleDoc.getDocumentationServerList().Contains(AdxXmlDefTargetDoc.DocumentElement.Attributes["name"].InnerText))
            {
                _moduleDoc.getDocumentationServerList().Add(AdxXmlDefTargetDoc.DocumentElement.Attributes["name"].InnerText, AdxXmlDefTargetDoc);
                _moduleDoc.saveDocumentations();
            }

            // The install module node is imported deeply and appended only after the save call, so
            // the component definition carries the host's full module settings.
            AdxXmlDefTargetDoc.DocumentElement.AppendChild(AdxXmlDefTargetDoc.ImportNode(xmlAdxCompIns, true));

            CAdxComponent adxDoc = new CAdxComponent(AdxXmlDefTargetDoc, _cfgConfig);
            XmlDocument newDocReader = new XmlDocument();
            newDocReader.LoadXml(xmlAdxCompIns.OuterXml);
            // Returns what fromXml returns, the component loaded from the module's XML with the
            // host's server name.
            return adxDoc.fromXml(newDocReader);
        }

        /// <summary>
        /// Configure Active Documentation
        /// </summary>
        public void configureDocumentation()
        {
            // Resolves the target, reads the live component from its host, lays the definition
            // file's extra settings over it, and runs a DocConfigurator with the config command
            // and no solution.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            _cfgConfig.MODULETRACE.info("Starting Documentation configuration process");

            //Check target file
            loadTargetDocumentation();
            // Covers the case where loadTargetDocumentation leaves no definition.
            if (AdxXmlDefTargetDoc == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Missing Documentation component, Target file is incomplete !");
                }
                _cfgConfig.MODULETRACE.fatal("Missing Documentation component, Target file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(69, "Missing Documentation component, Target file is incomplete !");
            }

            //Load Documentation component
            IAdxComponent adxDoc = loadDocumentationFromHost();

            //Load Documentation Configurator
            if (log.IsInfoEnabled)
            {
                log.Info("Creating Documentation configurator.");
            }
            _cfgConfig.MODULETRACE.info("Creating Documentation configurator.");

            // AdxTargetDoc holds the definition file given with -doc; given by name or host only,
            // there is none to add.
            CAdxComponent adxDocCfg = new CAdxComponent(_cfgConfig);
            // The configuration component starts from the host component's XML, so the host's
            // values are the base for the overlay below.
            adxDocCfg = (CAdxComponent)adxDocCfg.fromXml(adxDoc.toXml());

            if (AdxTargetDoc != null)
            foreach (String extraKey in AdxTargetDoc.dictionnaryKeys())
            {
                // Keys starting with component.doc. keep the host's values; any other key from the
                // definition file is set on the copy. For example, a component.doc.path key is
                // skipped while every other key is carried over.
                if (!extraKey.StartsWith("component.doc."))
                {
                    adxDocCfg[extraKey] = AdxTargetDoc.dictionnaryGet(extraKey);
                }
            }

            DocConfigurator cfgrDoc = new DocConfigurator(adxDocCfg.toXml(), "config", null, _docCtrl, _cfgConfig);
            //Actual work is done here.
            Int32 returnCode = MonitorConfigurator(cfgrDoc);
            // Only a result of exactly 2 counts as success; any other value, lower or higher,
            // gives code 26.
            if (returnCode != 2)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Error during component configuration !");
                }
                _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(26, "Error during component configuration !");
            }

            if (log.IsInfoEnabled)
            {
                log.Info("Documentation configuration succeeded !");
            }
            _cfgConfig.MODULETRACE.info("Documentation configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// Publish Solution Configuration on Active Documentation
        /// </summary>
        public void publishDocumentation(String pstrCommand)
        {
            // Publishes or unpublishes the solution's information on the documentation component,
            // according to the string passed by PublishFlag or UnPublishFlag. Unlike the other
            // actions, it requires the component to be ACTIVE and also loads the solution from its
            // host before running the configurator.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            _cfgConfig.MODULETRACE.info("Starting Documentation publication process");

            //Check target file
            loadTargetDocumentation();
            if (AdxXmlDefTargetDoc == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Missing Documentation component, Target file is incomplete !");
                }
                _cfgConfig.MODULETRACE.fatal("Missing Documentation component, Target file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(69, "Missing Documentation component, Target file is incomplete !");
            }

            //Load Documentation component
            IAdxComponent adxDoc = loadDocumentationFromHost();
            // The status is checked before the solution is loaded; a component in any other status
            // gets code 70.
            if (adxDoc.Status != CAdxComponentStatus.ACTIVE)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Documentation component is not active !");
                }
                _cfgConfig.MODULETRACE.fatal("Documentation component is not active !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(70, "Documentation component is not active !");
            }

            //Load Active solution
            IAdxSolution adxSol = loadSolutionFromHost();

            //Load Documentation Configurator
            if (log.IsInfoEnabled)
            {
                log.Info("Creating Documentation configurator.");
            }
            _cfgConfig.MODULETRACE.info("Creating Documentation configurator.");

            // The command string, publish or unpublish, and the loaded solution together select
            // the configurator's work.
            DocConfigurator cfgrDoc = new DocConfigurator(adxDoc.toXml(), pstrCommand, adxSol, _docCtrl, _cfgConfig);
            //Actual work is done here.
            Int32 returnCode = MonitorConfigurator(cfgrDoc);
            if (returnCode != 2)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Error during component configuration !");
                }
                _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(26, "Error during component configuration !");
            }

            if (log.IsInfoEnabled)
            {
                log.Info("Documentation configuration succeeded !");
            }
            _cfgConfig.MODULETRACE.info("Documentation configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// Compress Active Documentation
        /// </summary>
        public void compressDocumentation(String pstrCommand)
        {
            // Compresses or expands the documentation files, according to the string passed by
            // Compress or UnCompress. The flow matches configureDocumentation, but it passes the
            // command string, lays no definition-file settings over the component and gives no
            // solution.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            _cfgConfig.MODULETRACE.info("Starting Documentation compression process");

            //Check target file
            loadTargetDocumentation();
            if (AdxXmlDefTargetDoc == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Missing Documentation component, Target file is incomplete !");
                }
                _cfgConfig.MODULETRACE.fatal("Missing Documentation component, Target file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(69, "Missing Documentation component, Target file is incomplete !");
            }

            //Load Documentation component
            IAdxComponent adxDoc = loadDocumentationFromHost();

            //Load Documentation Configurator
            if (log.IsInfoEnabled)
            {
                log.Info("Creating Documentation configurator.");
            }
            _cfgConfig.MODULETRACE.info("Creating Documentation configurator.");

            DocConfigurator cfgrDoc = new DocConfigurator(adxDoc.toXml(), pstrCommand, null, _docCtrl, _cfgConfig);
            //Actual work is done here.
            Int32 returnCode = MonitorConfigurator(cfgrDoc);
            if (returnCode != 2)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Error during component configuration !");
                }
                _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(26, "Error during component configuration !");
            }

            if (log.IsInfoEnabled)
            {
                log.Info("Documentation configuration succeeded !");
            }
            _cfgConfig.MODULETRACE.info("Documentation configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        #endregion

        #region Static

        /// <summary>
        /// Entry Point
        /// </summary>
        /// <param name="args"> Arguments to this program.</param>
        public static Int32 Main(string[] args)
        {
            // Installs the module assembly resolver, then runs the launcher through the base
            // class's LauncherMain and returns its result as the process exit code. An exception
            // escaping from these steps prints its message and stack trace to standard error and
            // gives 1.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled)
            {
                log.Debug("[args=\"" + args + "\"]");
            }

            try
            {
                AppDomain currentDomain = AppDomain.CurrentDomain;

                // Attached before the Launcher is created, so that assemblies the runtime cannot
                // find can be loaded from the modules folder while the launcher and its modules
                // start.
                currentDomain.AssemblyResolve += new ResolveEventHandler(MyResolveEventHandler);
                Thread.GetDomain().AssemblyResolve += new ResolveEventHandler(MyResolveEventHandler);

                Launcher server = new Launcher();
                return server.LauncherMain(args);

            }
            catch (Exception e)
            {
                System.Console.Error.WriteLine(e.Message);
                System.Console.Error.WriteLine(e.StackTrace);
                return 1;
            }
        }

        /// <summary>
        /// Launcher assembly resolver.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args">Assembly name requested</param>
        /// <returns>The requested assembly or null</returns>
        public static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            // Looks for the requested assembly in the modules folder under the application base
            // directory. It returns null when no such file exists or loading throws, which leaves
            // the load to fail as usual.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            String mainDir = AppDomain.CurrentDomain.BaseDirectory;
            Assembly result = null;

            // The requested name is a display name such as Some.Lib, Version=x, Culture=neutral;
            // the part before the first comma, Some.Lib, gives the file name Some.Lib.dll.
            string[] arr = args.Name.Split(',');
            String dllFile = mainDir + @"\modules\" + arr[0] + ".dll";

            if (File.Exists(dllFile))
            {
                try
                {
                    // Loads by path; a failure is logged as fatal, and result stays null.
                    result = Assembly.LoadFrom(dllFile);
                }
                catch (Exception e)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal(e.Message, e);
                    }
                }
            }

            return result;
        }

        #endregion

        #endregion Methods
    }
}
