/*
 * Command-line launcher that points a web server component on a remote host at new settings or at
 * a new list of published solutions. A run first loads the solution module and then the web server
 * module through Init and initModule. Later, assigning one of the write-only flag switches loads
 * an XML request file, or builds a default request, and starts configureWeb or publishWeb. Both of
 * those call loadTargetWeb and then loadWebFromHost, and then hand a request to a WebConfigurator
 * through MonitorConfigurator. All steps share the switch values (WebName, WebHost, TargetWeb,
 * SolutionName) and the target document in AdxXmlDefTargetWeb: loadTargetWeb fills in the values
 * that are missing, and loadWebFromHost adds to the document. Main registers an assembly resolver
 * that looks in a "modules" folder before it hands the arguments to LauncherMain.
 */
using System;
using System.Xml;
using System.IO;
using System.Reflection;
using System.Threading;

using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Solution;
using BeldeLix.Console.Comm;

using log4net;

namespace BeldeLix.Console.Webserver
{
    /// <summary>
    /// Launcher for the "web" module: the properties carrying command-line switch attributes hold
    /// its input, and the flag setters start the actual work as soon as they are assigned.
    /// </summary>
    class Launcher : CLauncherBase
    {
        /// <summary>
        /// set log4net.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Name of the loaded module used as short cut
        /// </summary>
        new private static readonly string CST_MODULE_NAME = "web";

        #region CLauncherBase Members
        /// <summary>
        /// Tells the base launcher which configuration name this launcher uses, here the module
        /// short name "web".
        /// </summary>
        public override string ConfigName
        {
            get
            {
                return CST_MODULE_NAME;
            }
        }
        #endregion

        /// <summary>
        /// Switch values below are stored trimmed by their setters. loadTargetWeb can later fill
        /// WebName and WebHost from the target document when they were not given.
        /// </summary>
        private string _strWebName = null;
        private string _strWebhost = null;
        private string _strTargetWeb = null;

        /// <summary>
        /// Target web server document, rooted at &lt;webserver name=... type='WEB'&gt; with label,
        /// comment, configpath and servername children. loadTargetWeb builds or selects it, and
        /// loadWebFromHost completes it and appends the install's module node.
        /// </summary>
        private XmlDocument _xmlwebTarget = null;

        /// <summary>
        /// Set by initModule. loadTargetWeb and loadWebFromHost read the registered web server list
        /// from _moduleWeb, and configureWeb and publishWeb send requests through _webCtrl. Both
        /// stay null until initModule has run.
        /// </summary>
        private ModuleWebServer _moduleWeb = null;
        private WebCtrl _webCtrl = null;
        /// <summary>
        /// Becomes true only after a fully successful initModule, so a later call does not load the
        /// modules a second time.
        /// </summary>
        private bool _bmoduleInit = false;

        private string _strSolutionName = null;
        /// <summary>
        /// Solution module loaded by initModule. loadSolutionFromHost looks up solutions by name in
        /// its CAdxSolutionList.
        /// </summary>
        private ModuleSolution _moduleSolution = null;
        private SolutionCtrl _solutionCtrl = null;
        private bool _bmoduleSolutionInit = false;

        /// <summary>
        /// Gives the rest of the launcher access to _xmlwebTarget. loadTargetWeb assigns it, and
        /// configureWeb and publishWeb reassign it to what loadWebFromHost returns, which is the
        /// same completed document.
        /// </summary>
        public XmlDocument AdxXmlDefTargetWeb
        {
            get
            {
                return this._xmlwebTarget;
            }
            set
            {
                this._xmlwebTarget = value;
            }
        }


        /// <summary>
        /// Set solution name
        /// </summary>
        [CommandLineSwitchAttribute("solution", "Set working solution")]
        [CommandLineAliasAttribute("S")]
        public string SolutionName
        {
            get
            {
                return _strSolutionName;
            }
            set
            {
                // The value is trimmed before it is stored, so it must not be null. publishWeb
                // also assigns this property, once for each solution in the publish file, before
                // it calls loadSolutionFromHost.
                _strSolutionName = value.Trim();
            }
        }
        /// <summary>
        /// Set Webserver name
        /// </summary>
        [CommandLineAliasAttribute("N")]
        [CommandLineSwitchAttribute("name", "Set working Northwind X3 web name")]
        public string WebName
        {
            get
            {
                return _strWebName;
            }
            set
            {
                // Trimmed name of the web server. If it is left empty, loadTargetWeb copies it
                // from the target document when that document carries a name.
                _strWebName = value.Trim();
            }
        }

        /// <summary>
        /// Set target Webserver configuration
        /// </summary>
        [CommandLineAliasAttribute("W")]
        [CommandLineSwitchAttribute("web", "Set working Northwind X3 web")]
        public string TargetWeb
        {
            get
            {
                return _strTargetWeb;
            }
            set
            {
                // Path of an XML file that describes the target web. loadTargetWeb accepts a file
                // whose root is "solution", "install" or "webservers".
                _strTargetWeb = value.Trim();
            }
        }
        /// <summary>
        /// Set Webserver host
        /// </summary>
        [CommandLineSwitchAttribute("host", "Host of working Northwind X3 web")]
        [CommandLineAliasAttribute("H")]
        public string WebHost
        {
            get
            {
                return _strWebhost;
            }
            set
            {
                // Trimmed host of the web server. loadTargetWeb compares it with the target
                // document's servername, or sets it from that servername when it was not given.
                _strWebhost = value.Trim();
            }
        }
        /// <summary>
        /// set Webserver configuration file
        /// </summary>
        [CommandLineSwitchAttribute("config", "Flag to config working Northwind X3 web")]
        [CommandLineAliasAttribute("C")]
        public string ConfigFlag
        {
            // Write-only: assigning this switch runs the whole configuration at once. WebName,
            // WebHost and TargetWeb therefore have to be set before this value is applied, and
            // initModule must already have set _moduleWeb and _webCtrl.
            set
            {
                // The trimmed value is a path to a request file. An empty value means "keep every
                // current setting" (see the default request below).
                string strCfgFileName = value.Trim();
                XmlDocument xmlwebConfig = null;
                // Any non-empty path must name an existing file holding well-formed XML. A missing
                // file and a file that fails to load produce the same "Could not open file"
                // report.
                if ((strCfgFileName != null) && (strCfgFileName.Trim() != ""))
                {
                    FileInfo fcfg = new FileInfo(strCfgFileName);
                    string strName = fcfg.Name;
                    string strPath = fcfg.DirectoryName;
                    if (fcfg.Exists)
                    {
                        try
                        {
                            xmlwebConfig = new XmlDocument();
                            // With no resolver, Load does not fetch external DTDs or entities that
                            // the file refers to.
                            xmlwebConfig.XmlResolver = null;
                            xmlwebConfig.Load(strCfgFileName);
                        }
                        catch (Exception ex)
                        {
                            // Each failure is reported in three places: to log4net only when fatal
                            // logging is enabled, to the module trace every time, and finally
                            // through Config.Exit with an exit code and the same text.
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Could not open file " + strCfgFileName);
                            }
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                            Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Could not open file " + strCfgFileName);
                        }
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                        Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                    }
                }
                else
                {
                    xmlwebConfig = new XmlDocument();
                    // Default request with an empty data element. configureWeb reads overrides
                    // from /x3webadmin/request/data/<param id>, so with nothing under data every
                    // parameter keeps its value_current.
                    xmlwebConfig.LoadXml("<x3webadmin><request id=\"setconfig\"><data/></request></x3webadmin>");
                }

                // Hands the loaded or default request to configureWeb, which reads only the
                // children of request/data and ignores the request id.
                this.configureWeb(xmlwebConfig);
            }
        }

        /// <summary>
        /// set Webserver configuration file (update x3 publication)
        /// </summary>
        [CommandLineAliasAttribute("P")]
        [CommandLineSwitchAttribute("publish", "Flag to update publish information for Northwind X3 web")]
        public string PublishFlag
        {
            // Write-only switch that replaces the published solution list. publishWeb passes the
            // file unchanged to the configurator under the command "setx3world".
            set
            {
                string strCfgFileName = value.Trim();
                XmlDocument xmlwebConfig = null;
                if ((strCfgFileName != null) && (strCfgFileName.Trim() != ""))
                {
                    FileInfo fcfg = new FileInfo(strCfgFileName);
                    string strName = fcfg.Name;
                    string strPath = fcfg.DirectoryName;
                    if (fcfg.Exists)
                    {
                        try
                        {
                            xmlwebConfig = new XmlDocument();
                            xmlwebConfig.XmlResolver = null;
                            xmlwebConfig.Load(strCfgFileName);
                        }
                        catch (Exception ex)
                        {
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Could not open file " + strCfgFileName);
                            }
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                            Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Could not open file " + strCfgFileName);
                        }
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                        Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                    }
                }
                else
                {
                    xmlwebConfig = new XmlDocument();
                    // Default request with empty data, used when the switch value is blank. It
                    // reaches the configurator as it is.
                    xmlwebConfig.LoadXml("<x3webadmin><request id=\"setx3world\"><data/></request></x3webadmin>");
                }

                // The "setx3world" command takes the direct branch in publishWeb: there is no
                // merge with the solutions already published.
                this.publishWeb(xmlwebConfig,"setx3world");
            }
        }


        /// <summary>
        /// set Webserver configuration file (add x3 publication)
        /// </summary>
        [CommandLineAliasAttribute("B")]
        [CommandLineSwitchAttribute("publishAdd", "Flag to update publish information for Northwind X3 web")]
        public string PublishFlagAdd
        {
            // Write-only switch that adds publications. publishWeb merges the file's solutions
            // into the list currently published on the web server, then runs one configurator for
            // each solution in the file.
            set
            {
                string strCfgFileName = value.Trim();
                XmlDocument xmlwebConfig = null;
                if ((strCfgFileName != null) && (strCfgFileName.Trim() != ""))
                {
                    FileInfo fcfg = new FileInfo(strCfgFileName);
                    string strName = fcfg.Name;
                    string strPath = fcfg.DirectoryName;
                    if (fcfg.Exists)
                    {
                        try
                        {
                            xmlwebConfig = new XmlDocument();
                            xmlwebConfig.XmlResolver = null;
                            xmlwebConfig.Load(strCfgFileName);
                        }
                        catch (Exception ex)
                        {
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Could not open file " + strCfgFileName);
                            }
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                            Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Could not open file " + strCfgFileName);
                        }
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                        Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                    }
                }
                else
                {
                    xmlwebConfig = new XmlDocument();
                    // The default request uses the id "setx3world". In the merge, publishWeb reads
                    // only data/solutions, so for example a blank switch value yields zero file
                    // solutions: the current list is copied unchanged and no configurator is
                    // started.
                    xmlwebConfig.LoadXml("<x3webadmin><request id=\"setx3world\"><data/></request></x3webadmin>");
                }

                // "addx3world" selects the merge branch in publishWeb. A file entry that matches a
                // published solution replaces it, and any other file entry is appended.
                this.publishWeb(xmlwebConfig, "addx3world");
            }
        }


        /// <summary>
        /// set Webserver configuration file (delete x3 publication)
        /// </summary>
        [CommandLineSwitchAttribute("publishDel", "Flag to update publish information for Northwind X3 web")]
        [CommandLineAliasAttribute("E")]
        public string PublishFlagDel
        {
            // Write-only switch that removes publications. It goes through the same file loading
            // as the other publish flags, then through the merge in publishWeb.
            set
            {
                string strCfgFileName = value.Trim();
                XmlDocument xmlwebConfig = null;
                if ((strCfgFileName != null) && (strCfgFileName.Trim() != ""))
                {
                    FileInfo fcfg = new FileInfo(strCfgFileName);
                    string strName = fcfg.Name;
                    string strPath = fcfg.DirectoryName;
                    if (fcfg.Exists)
                    {
                        try
                        {
                            xmlwebConfig = new XmlDocument();
                            xmlwebConfig.XmlResolver = null;
                            xmlwebConfig.Load(strCfgFileName);
                        }
                        catch (Exception ex)
                        {
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Could not open file " + strCfgFileName);
                            }
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                            Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Could not open file " + strCfgFileName);
                        }
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strCfgFileName);
                        Config.Exit(0x1A, "Could not open file " + strCfgFileName);
                    }
                }
                else
                {
                    xmlwebConfig = new XmlDocument();
                    // With a blank value the file lists no solutions, so nothing is removed and
                    // publishWeb starts no configurator.
                    xmlwebConfig.LoadXml("<x3webadmin><request id=\"setx3world\"><data/></request></x3webadmin>");
                }
            
                // delx3world goes through the same merge as addx3world, leaving the file's solutions
                // out, before the configurator runs.
                this.publishWeb(xmlwebConfig, "delx3world");
            }
        }
    

        /// <summary>
        /// Launcher core method
        /// </summary>
        /// <param name="cmdLine">command line</param>
        /// <returns>result code</returns>
        public override int Init(string[] cmdLine)
        {
            // Entry hook called by the base launcher. It writes a banner to the module trace and
            // loads the modules; the result code it returns is 0 whatever initModule reports.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled)
            {
                log.Debug("[cmdLine=\"" + cmdLine + "\"]");
            }

            this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
            this._cfgConfig.MODULETRACE.info("Northwind WebServer setup "+DateTime.Now.ToString());
            this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

            // Loads the solution and web server modules before any flag setter can run
            // configureWeb or publishWeb, which depend on _moduleWeb and _webCtrl.
            initModule();
            return 0;
        }

        /// <summary>
        /// Load webserver module 
        /// </summary>
        /// <returns></returns>
        public bool initModule()
        {
            // Loads the modules in a fixed chain (load solution, init solution, load web, init
            // web), and each step runs only if the previous one returned true.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            bool bResult = false;
            // Skipped once a previous call has succeeded, so the modules are not loaded twice.
            if (!this._bmoduleInit)
            {
                try
                {
                    //virtual console for loading
                    IConsole vConsole = new CVirtualConsole();

                    //load console completion
                    this._moduleSolution = new ModuleSolution();
                    // The solution module goes first: loadSolutionFromHost depends on its
                    // CAdxSolutionList.
                    bResult = this._moduleSolution.moduleLoad();

                    //init console completion
                    if (bResult)
                    {
                        bResult = this._moduleSolution.moduleInit(vConsole);

                        if (bResult)
                        {
                            //load webserver
                            this._moduleWeb = new ModuleWebServer();
                            bResult = this._moduleWeb.moduleLoad();
                            if (bResult)
                            {
                                bResult = _moduleWeb.moduleInit(vConsole);
                                // _webCtrl is taken from the module right after moduleInit,
                                // whatever moduleInit returned.
                                _webCtrl = this._moduleWeb.WebCtrl;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception in the chain counts as a failed load. It is logged when error
                    // logging is enabled, and nothing is thrown to the caller.
                    bResult = false;
                    if (log.IsErrorEnabled)
                    {
                        log.Error(String.Format("Could not load module {0}", "webserver"));
                        log.Error(ex);
                    }
                }

                //alimentation du flag indiquant que le module est chargé
                this._bmoduleInit = bResult;
            }

            return bResult;
        }
        /// <summary>
        /// get required solution from solution list witch is in current console config
        /// </summary>
        /// <returns>adxsolution xml document</returns>
        public IAdxSolution loadSolutionFromHost()
        {
            // Builds the full description of the solution named by SolutionName. It looks the name
            // up in the console's list, connects to that solution's server, checks that the server
            // knows the solution under the same config path, downloads solution.xml, and parses it
            // into the returned object.
            string strResult = null;

            // A missing name is reported with exit code 0x45, the code this file also uses when a
            // web name or host is missing.
            if (_webCtrl.nullOrValue(this.SolutionName) == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution name not provided !");
                }
                this._cfgConfig.MODULETRACE.fatal("Solution name not provided !");
                this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(0x45, "Solution name not provided !");
            }

            //search solution name if exists
            IAdxSolution _adxSolution = null;
            // The console's own solution list is checked first. It supplies the server and config
            // path that are used for the remote lookups.
            if (this._moduleSolution.CAdxSolutionList.Contains(this.SolutionName))
            {
                if (log.IsInfoEnabled)
                {
                    log.Info("Solution already exist in console. ");
                }
                this._cfgConfig.MODULETRACE.info("Solution already exist in console. ");
                _adxSolution = (IAdxSolution)this._moduleSolution.CAdxSolutionList[this.SolutionName];
            }
            else
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution does not exist in console !");
                }
                this._cfgConfig.MODULETRACE.fatal("Solution does not exist in console !");
                this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(0x45,"Solution does not exist in console !");
            }

            if (log.IsInfoEnabled)
            {
                log.Info("Loading solution list on target host ! - " + _adxSolution.Server);
            }
            this._cfgConfig.MODULETRACE.info("Loading solution list on target host ! - " + _adxSolution.Server);

            //connect to target host
            Serveur serveur = ServeurProvider.getServeur(_adxSolution.Server, this._cfgConfig);
            AdxAdmin adxAdmin = new AdxAdmin(serveur, this._cfgConfig);
            // Any connect result other than CST_RESPONSE_OK is reported together with the host
            // name and the raw result text.
            strResult = adxAdmin.connect();
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not connect to host ! - " + serveur.getHostName());
                    log.Fatal(strResult);
                }
                this._cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + serveur.getHostName());
                this._cfgConfig.MODULETRACE.fatal(strResult);
                this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(0x1A, strResult + "\r\nCould not connect to host ! - " + serveur.getHostName());
            }

            //get solution list from target host
            CAdxSolutionList serverSolutionList = null;
            // Gets the solutions that the remote host itself knows about, to compare with the
            // console's entry.
            strResult = adxAdmin.getListSolution(out serverSolutionList);
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get solution list from host ! - " + _adxSolution.Server);
                    log.Fatal(strResult);
                }
                this._cfgConfig.MODULETRACE.fatal("Could not get solution list from host ! - " + _adxSolution.Server);
                this._cfgConfig.MODULETRACE.fatal(strResult);
                adxAdmin.close();
                Config.Exit(0x1A, strResult + "\r\nCould not get solution list from host ! - " + _adxSolution.Server);
            }
            // A solution known to the console but absent on its server is reported with exit code
            // 0x15.
            if (!serverSolutionList.Contains(_adxSolution.Name))
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution does not exist host ! - " + _adxSolution.Server + " : " + _adxSolution.Name);
                }
                this._cfgConfig.MODULETRACE.fatal("Solution does not exist host ! - " + _adxSolution.Server + " : " + _adxSolution.Name);
                adxAdmin.close();
                Config.Exit(0x15, "Solution does not exist host ! - " + _adxSolution.Server + " : " + _adxSolution.Name);
            }
            CAdxSolution _serverAdxSolution = (CAdxSolution)serverSolutionList[_adxSolution.Name];

            // The paths are compared as plain strings with ordinal equality. For example,
            // "/app/sol" and "/app/sol/" count as a mismatch even if both name the same folder.
            if (_adxSolution.ConfigPath != _serverAdxSolution.ConfigPath)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution path mismatch !");
                }
                this._cfgConfig.MODULETRACE.fatal("Solution path mismatch !");
                this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                adxAdmin.close();
                Config.Exit(0x46, "Solution path mismatch !");
            }


            //affecting rest of the data
            _adxSolution.Comment = _serverAdxSolution.Comment;
            _adxSolution.Label = _serverAdxSolution.Label;
            _adxSolution.Type = _serverAdxSolution.Type;
            _serverAdxSolution.Server = _adxSolution.Server;

            if (log.IsInfoEnabled)
            {
                log.Info("Loading solution on target host ! - " + _adxSolution.Server);
            }
            this._cfgConfig.MODULETRACE.info("Loading solution on target host ! - " + _adxSolution.Server);



            //get solution file from target host
            String ConfigFile = _adxSolution.ConfigPath + (adxAdmin.PlateForm == ConfigCST.CST_UNIX ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP).ToString() + @"solution.xml";
            // A local temporary name from the temp directory plus a random number. The file only
            // holds the download until it is parsed.
            String strtempFileName = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + @".xml";

            // Copies the remote solution.xml into the temporary file through the admin connection.
            strResult = adxAdmin.AdxSadfsqCli.getFile(ConfigFile, strtempFileName);
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get solution from host ! - " + _adxSolution.Server);
                    log.Fatal(strResult);
                }
                this._cfgConfig.MODULETRACE.fatal("Could not get solution from host ! - " + _adxSolution.Server);
                this._cfgConfig.MODULETRACE.fatal(strResult);
                adxAdmin.close();
                Config.Exit(0x1A, strResult + "\r\nCould not get solution from host ! - " + _adxSolution.Server);
            }

            XmlDocument _XmlDocsolution = new XmlDocument();
            // External DTDs and entities are not fetched while the downloaded solution file is
            // parsed.
            _XmlDocsolution.XmlResolver = null;
            try
            {
                _XmlDocsolution.Load(strtempFileName);
            }
            catch (Exception ex)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not load solution file !", ex);
                }
                this._cfgConfig.MODULETRACE.fatal("Could not load solution file !");
                this._cfgConfig.MODULETRACE.fatal(ex);
                adxAdmin.close();
                Config.Exit(0x1A, "Could not load solution file !\r\n" + ex.Message);
            }

            try
            {
                // The temporary file is removed once it has been parsed. A failed delete is only
                // traced and does not stop the method.
                System.IO.File.Delete(strtempFileName);
            }
            catch (Exception ex)
            {
                this._cfgConfig.MODULETRACE.error(ex);
            }

            // fromXml returns the object that is used from here on. Comment, Label and Server are
            // set again afterwards, so the server list's texts and the console's host name win
            // over the file's contents.
            _adxSolution = _adxSolution.fromXml(_XmlDocsolution);
            _adxSolution.Comment = _serverAdxSolution.Comment;
            _adxSolution.Label = _serverAdxSolution.Label;
            _adxSolution.Server = _serverAdxSolution.Server;

            return _adxSolution;
        }

        /// <summary>
        /// load web nodes from target host
        /// </summary>
        protected virtual void loadTargetWeb()
        {
            // Settles which web server to work on, from one of four sources in this order: the
            // TargetWeb file; WebName found in the registered web server list; WebName and WebHost
            // together; WebHost alone. Afterwards it checks the resulting document against the
            // given name and host, or fills in whichever of them is missing.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsInfoEnabled)
            {
                log.Info("Loading target webserver : " + this.TargetWeb);
            }
            this._cfgConfig.MODULETRACE.info("Loading target webserver : " + this.TargetWeb);

            // Load web from specific solution descriptor
            if (this.TargetWeb != null)
            {
                // External resources are not resolved while the TargetWeb file is loaded.
                XmlDocument xmlTargetWeb = new XmlDocument();
                xmlTargetWeb.XmlResolver = null;
                try
                {
                    xmlTargetWeb.Load(this.TargetWeb);

                }
                catch (Exception ex)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target web loading failed !", ex);
                    }
                    this._cfgConfig.MODULETRACE.fatal("Target web loading failed !");
                    this._cfgConfig.MODULETRACE.fatal(ex);
                    Config.Exit(0x1A, "Target web loading failed !\r\n" + ex.Message);
                }
                // The root element's local name decides how the file is read: "solution" and
                // "install" list modules, while "webservers" lists webserver entries.
                string strRoot = xmlTargetWeb.DocumentElement.LocalName;

                XmlNodeList _xmlnlweb = null;
                int ncWeb = 0;
                XmlNode xmlWeb = null;

                #region from solution
                if ((strRoot == "solution") || (strRoot == "install"))
                {
                    // Only module elements directly under the root with family 'WEB' count as web
                    // components.
                    _xmlnlweb = xmlTargetWeb.SelectNodes("/" + strRoot + "/module[@family='WEB']");
                    ncWeb = _xmlnlweb.Count;
                    xmlWeb = null;

                    // A single WEB module is taken whatever WebName says. A given WebName that
                    // differs from its name is rejected later by the name check.
                    if (ncWeb == 0)
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Target web loading failed ! no web found !");
                        }
                        this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! no web found !");
                        Config.Exit(0x1A, "Target web loading failed ! no web found !");
                    }
                    else if (ncWeb == 1)
                    {
                        xmlWeb = _xmlnlweb[0];
                        XmlDocument newTarget = new XmlDocument();
                        // Builds a minimal target document: the module's name, empty label and
                        // comment, configpath from component.web.path, and servername passed
                        // through Serveur.getFullHostName. All three source nodes must be present
                        // in the module.
                        newTarget.LoadXml(@"<webserver name='" + xmlWeb.Attributes["name"].InnerText + @"' type='WEB'>" +
                                          @"<label /><comment /><configpath>" +
                                          xmlWeb.SelectSingleNode("./component.web.path").InnerText +
                                          @"</configpath><servername>" +
                                          Serveur.getFullHostName(xmlWeb.SelectSingleNode("./component.web.servername").InnerText, this._cfgConfig) +
                                          @"</servername></webserver>");
                        this.AdxXmlDefTargetWeb = newTarget;
                    }
                    else if (ncWeb > 1)
                    {
                        //multiple web but a name is given
                        if ((WebName != null) && (WebName.Trim() != ""))
                        {
                            // With several WEB modules, WebName must match one of them by its name
                            // attribute exactly (after trimming), otherwise the run is reported as
                            // failed.
                            xmlWeb = xmlTargetWeb.SelectSingleNode("/" + strRoot + "/module[@family='WEB' and @name='" + WebName.Trim() + "']");
                            if (xmlWeb == null)
                            {
                                if (log.IsFatalEnabled)
                                {
                                    log.Fatal("Target web loading failed ! web name " + WebName.Trim() + " not found !");
                                }
                                this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! web name " + WebName.Trim() + " found !");
                                Config.Exit(0x1A, "Target web loading failed ! web name " + WebName.Trim() + " not found !");
                            }

                            XmlDocument newTarget = new XmlDocument();
                            newTarget.LoadXml(@"<webserver name='" + xmlWeb.Attributes["name"].InnerText + @"' type='WEB'>" +
                                              @"<label /><comment /><configpath>" +
                                              xmlWeb.SelectSingleNode("./component.web.path").InnerText +
                                              @"</configpath><servername>" +
                                              Serveur.getFullHostName(xmlWeb.SelectSingleNode("./component.web.servername").InnerText, this._cfgConfig) +
                                              @"</servername></webserver>");
                            this.AdxXmlDefTargetWeb = newTarget;
                        }
                        //multiple web web name is not given
                        else
                        {
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Target web loading failed ! web name not provided !");
                            }
                            this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! web name not provided !");
                            // Several WEB modules and no name cannot be resolved to one target, so
                            // this is reported with exit code 0x45.
                            Config.Exit(0x45, "Target web loading failed ! web name not provided !");
                        }
                    }

                }
                #endregion

                #region from webserver list
                else if (strRoot == "webservers")
                {
                    // A webs.xml file stores each server under /webservers/webserver, with configpath and
                    // servername children instead of the component.web.* ones.
                    _xmlnlweb = xmlTargetWeb.SelectNodes("/webservers/webserver");
                    ncWeb = _xmlnlweb.Count;

                    if (ncWeb == 0)
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Target web loading failed ! no web found !");
                        }
                        this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! no web found !");
                        Config.Exit(0x1A, "Target web loading failed ! no web found !");
                    }
                    else if (ncWeb == 1)
                    {
                        // Same single-entry rule as for solution files, but configpath and
                        // servername are read from the entry's own children.
                        xmlWeb = _xmlnlweb[0];
                        XmlDocument newTarget = new XmlDocument();
                        newTarget.LoadXml(@"<webserver name='" + xmlWeb.Attributes["name"].InnerText + @"' type='WEB'>" +
                                          @"<label /><comment /><configpath>" +
                                          xmlWeb.SelectSingleNode("./configpath").InnerText +
                                          @"</configpath><servername>" +
                                          Serveur.getFullHostName(xmlWeb.SelectSingleNode("./servername").InnerText, this._cfgConfig) +
                                          @"</servername></webserver>");
                        this.AdxXmlDefTargetWeb = newTarget;
                    }
                    else if (ncWeb > 1)
                    {
                        //multiple web but a name is given
                        if ((WebName != null) && (WebName.Trim() != ""))
                        {
                            // Picks the webserver entry whose name attribute equals the trimmed
                            // WebName.
                            xmlWeb = xmlTargetWeb.SelectSingleNode("/webservers/webserver[@name='" + WebName.Trim() + "']");
                            if (xmlWeb == null)
                            {
                                if (log.IsFatalEnabled)
                                {
                                    log.Fatal("Target web loading failed ! web name " + WebName.Trim() + " not found !");
                                }
                                this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! web name " + WebName.Trim() + " found !");
                                Config.Exit(0x1A, "Target web loading failed ! web name " + WebName.Trim() + " not found !");
                            }

                            XmlDocument newTarget = new XmlDocument();
                            newTarget.LoadXml(@"<webserver name='" + xmlWeb.Attributes["name"].InnerText + @"' type='WEB'>" +
                                              @"<label /><comment /><configpath>" +
                                              xmlWeb.SelectSingleNode("./configpath").InnerText +
                                              @"</configpath><servername>" +
                                              Serveur.getFullHostName(xmlWeb.SelectSingleNode("./servername").InnerText, this._cfgConfig) +
                                              @"</servername></webserver>");
                            this.AdxXmlDefTargetWeb = newTarget;
                        }
                        //multiple web web name is not given
                        else
                        {
                            if (log.IsFatalEnabled)
                            {
                                log.Fatal("Target web loading failed ! web name not provided !");
                            }
                            this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! web name not provided !");
                            Config.Exit(0x45, "Target web loading failed ! web name not provided !");
                        }
                    }

                }
                #endregion
                else
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target web loading failed ! unknow file format !");
                    }
                    // Any other root element name is reported as an unknown file format.
                    this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! unknow file format !");
                    Config.Exit(0x1A, "Target web loading failed ! unknow file format !");
                }

                if (log.IsInfoEnabled)
                {
                    log.Info("Target web found !");
                }
                this._cfgConfig.MODULETRACE.info("Target web found !");
            }
            else if ((WebName != null) && (WebName.Trim() != ""))
            {
                // Without a file, a name found in the web server list selects the stored document.
                // loadWebFromHost adds entries to that list after it first meets a new web server.
                this._cfgConfig.MODULETRACE.info("Loading target webserver : " + this.WebName);

                if (_moduleWeb.getWebServerList().ContainsKey(WebName.Trim()))
                {
                    this.AdxXmlDefTargetWeb = (XmlDocument)_moduleWeb.getWebServerList()[WebName.Trim()];
                }
                else
                {
                    // An unknown name can still be used when a host is given. The configpath is
                    // left empty and loadWebFromHost fills it from the host's install.
                    if ((WebHost != null) && (WebHost.Trim() != ""))
                    {
                        XmlDocument newTarget = new XmlDocument();
                        newTarget.LoadXml(@"<webserver name='" + WebName.Trim() + @"' type='WEB'>" +
                                          "<label /><comment /><configpath/><servername>" +
                                          Serveur.getFullHostName(WebHost, this._cfgConfig) +
                                          "</servername></webserver>");
                        this.AdxXmlDefTargetWeb = newTarget;
                    }
                    else
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Target web loading failed ! host not provided !");
                        }
                        this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! host not provided !");
                        Config.Exit(0x45, "Target web loading failed ! host not provided !");
                    }
                }
            }
            else if ((WebHost != null) && (WebHost.Trim() != ""))
            {
                XmlDocument newTarget = new XmlDocument();
                // With only a host, the name is left empty here; loadWebFromHost takes it from the
                // host's install.
                newTarget.LoadXml(@"<webserver name='' type='WEB'>" +
                                  "<label /><comment /><configpath/><servername>" +
                                  Serveur.getFullHostName(WebHost, this._cfgConfig) +
                                  "</servername></webserver>");
                this.AdxXmlDefTargetWeb = newTarget;
            }
            else
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Target web loading failed ! name and host not provided !");
                }
                this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! name and host not provided !");
                // At least one of TargetWeb, WebName or WebHost has to be given.
                Config.Exit(0x45, "Target web loading failed ! name and host not provided !");
            }

            // check webname and find web server name if not provided
            if ((WebName != null) && (WebName.Trim() != ""))
            {
                // The selected document's name attribute must equal the trimmed WebName exactly.
                // For example, a file with one WEB module named "a" together with WebName "b" is
                // reported as a name mismatch (exit code 0x46).
                if (AdxXmlDefTargetWeb.DocumentElement.Attributes["name"].InnerText != WebName.Trim())
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target web loading failed ! name mismatch !");
                    }
                    this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! name mismatch !");
                    Config.Exit(0x46, "Target web loading failed ! name mismatch !");
                }
            }
            else
            {
                // Without a given name, the document's name becomes WebName. An empty name is
                // accepted only when a host was given, because loadWebFromHost then takes the name
                // from the install.
                if ((AdxXmlDefTargetWeb.DocumentElement.Attributes["name"] != null) && (AdxXmlDefTargetWeb.DocumentElement.Attributes["name"].InnerText.Trim() != ""))
                {
                    WebName = AdxXmlDefTargetWeb.DocumentElement.Attributes["name"].InnerText.Trim();
                }
                else if ((WebHost == null) || (WebHost.Trim() == ""))
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target web loading failed ! no name given !");
                    }
                    this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! no name given !");
                    Config.Exit(0x46, "Target web loading failed ! no name given !");
                }
            }

            // check host server and find see if it is provided
            if ((WebHost != null) && (WebHost.Trim() != ""))
            {
                // Both sides go through Serveur.getFullHostName, so the document's servername and
                // the given host are compared in the same form.
                if (Serveur.getFullHostName(AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./servername").InnerText, this._cfgConfig) != Serveur.getFullHostName(WebHost.Trim(), this._cfgConfig))
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target web loading failed ! host mismatch !");
                    }
                    this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! host mismatch !");
                    Config.Exit(0x46, "Target web loading failed ! host mismatch !");
                }
            }
            else
            {
                if ((AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./servername") != null)  && (AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./servername").InnerText.Trim() != ""))
                {
                    // Without a given host, WebHost is taken from the document's servername in its
                    // full host form. A document with no servername or an empty one is reported.
                    WebHost = Serveur.getFullHostName(AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./servername").InnerText,this._cfgConfig);
                }
                else
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Target web loading failed ! no host given !");
                    }
                    this._cfgConfig.MODULETRACE.fatal("Target web loading failed ! no host given !");
                    Config.Exit(0x46, "Target web loading failed ! no host given !");
                }
            }
        }

        /// <summary>
        /// get required webserver's xml configuration from web server list which is in console config
        /// </summary>
        /// <returns>webserver xml document</returns>
        public XmlDocument loadWebFromHost()
        {
            // Completes the target document from the host's install description: it picks the WEB
            // module, fills an empty name and an empty configpath, registers new web servers in
            // the module's list, and appends the module node. loadTargetWeb must run first,
            // because the host is read from the document's servername.
            string strResult = null;

            // Loaf server configuration from host
            string strHost = AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./servername").InnerText;
            Serveur serveur = ServeurProvider.getServeur(strHost, this._cfgConfig);
            AdxAdmin adxAdmin = new AdxAdmin(serveur, this._cfgConfig);
            // The connection is needed only to read the install description. It is closed right
            // after getAdxInstall, whatever that call returns.
            strResult = adxAdmin.connect();
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not connect to host ! - " + adxAdmin.getHostName());
                    log.Fatal(strResult);
                }
                this._cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + serveur.getHostName());
                this._cfgConfig.MODULETRACE.fatal(strResult);
                this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                adxAdmin.close();
                Config.Exit(0x1A, strResult + "\r\nCould not connect to host ! - " + serveur.getHostName());
            }

            XmlDocument serverInstall = null;
            strResult = adxAdmin.getAdxInstall(out serverInstall);
            adxAdmin.close();
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get adxinstall from host ! - " + serveur.getHostName());
                    log.Fatal(strResult);
                }
                this._cfgConfig.MODULETRACE.fatal("Could not get adxinstall from host ! - " + serveur.getHostName());
                this._cfgConfig.MODULETRACE.fatal(strResult);
                Config.Exit(0x1A, strResult + "\r\nCould not get adxinstall from host ! - " + serveur.getHostName());
            }

            XmlNode xmlWeb = null;
            // Without a name the install must hold at most one WEB module. With none, xmlWeb stays
            // null and is reported below as a missing component.
            if ((WebName == null) || (WebName.Trim() == ""))
            {
                if (serverInstall.SelectNodes("/install/module[@family='WEB']").Count > 1)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Could not get component from adxinstall ! multiple web components available !");
                    }
                    this._cfgConfig.MODULETRACE.fatal("Could not get component from adxinstall ! multiple web components available !");
                    adxAdmin.close();
                    Config.Exit(0x1A, "Could not get component from adxinstall ! multiple web components available !");
                }
                xmlWeb = serverInstall.SelectSingleNode("/install/module[@family='WEB']");
            }
            else
            {
                // With a name, the module is matched on family and on the trimmed name.
                xmlWeb = serverInstall.SelectSingleNode("/install/module[@family='WEB' and @name='"+WebName.Trim()+"']");
            }


            if (xmlWeb == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Web Component not found on host ! - " + serveur.getHostName());
                }
                this._cfgConfig.MODULETRACE.fatal("Web Component not found on host ! - " + serveur.getHostName());
                adxAdmin.close();
                Config.Exit(0x1A, "Web Component not found on host ! - " + serveur.getHostName());
            }
            if ((WebName == null) || (WebName.Trim() == ""))
            {
                // Only the document's name attribute is set here; the WebName property stays
                // empty.
                AdxXmlDefTargetWeb.DocumentElement.Attributes["name"].InnerText = xmlWeb.Attributes["name"].InnerText;
            }
            // The document built from a name and host, or from a host alone, carries an empty
            // configpath, which is filled from the module's component.web.path.
            if ((AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./configpath").InnerText == null) || (AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./configpath").InnerText.Trim() == ""))
            {
                AdxXmlDefTargetWeb.DocumentElement.SelectSingleNode("./configpath").InnerText = xmlWeb.SelectSingleNode("./component.web.path").InnerText;
            }

            // A web server not yet in the module's list is added under its name and the list is
            // saved, so a later run can select it by WebName alone.
            if (!_moduleWeb.getWebServerList().Contains(AdxXmlDefTargetWeb.DocumentElement.Attributes["name"].InnerText))
            {
                _moduleWeb.getWebServerList().Add(AdxXmlDefTargetWeb.DocumentElement.Attributes["name"].InnerText, AdxXmlDefTargetWeb);
                _moduleWeb.saveWebs();
            }

            // The install's module node is imported, since it belongs to another document. Once
            // appended, XPath such as //component.web.servername, used by publishWeb, finds it
            // inside the target document.
            AdxXmlDefTargetWeb.DocumentElement.AppendChild(AdxXmlDefTargetWeb.ImportNode(xmlWeb, true));
            return AdxXmlDefTargetWeb;
        }

        /// <summary>
        /// Configure webserver (w/ parameter from xml  configuration file)
        /// </summary>
        public void configureWeb(XmlDocument pXmlConfig)
        {
            // Builds a "setconfig" request that holds every current parameter of the web component
            // except the install status, with values from pXmlConfig replacing current ones. It
            // then runs the configurator and reports a failure unless the result is 2 or 3.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            this._cfgConfig.MODULETRACE.info("Starting X3 Web Server configuration process");

            

            // The order matters: loadWebFromHost reads the servername that loadTargetWeb puts into
            // AdxXmlDefTargetWeb.
            loadTargetWeb();

            this.AdxXmlDefTargetWeb = loadWebFromHost();
            this._cfgConfig.MODULETRACE.info("Loading Config");
            // Asks the web control for the component's current parameter values, which come back
            // under /x3webadmin/reply/data/params/param.
            XmlDocument xmlValueFromComponent = this._webCtrl.getXmlValueFromComponent(AdxXmlDefTargetWeb);

            XmlDocument xmlwebConfig = new XmlDocument();
            // A fresh request is built instead of sending pXmlConfig, so parameters missing from
            // the file still go out with their current values.
            xmlwebConfig.LoadXml("<x3webadmin><request id=\"setconfig\"><data/></request></x3webadmin>");
            XmlNodeList xmlListParam = xmlValueFromComponent.SelectNodes("/x3webadmin/reply/data" + "/params/param");
            foreach (XmlNode xmlParam in xmlListParam)
            {
                // The install status parameter is never sent back in the request.
                if (xmlParam.Attributes["id"].InnerText != "component.web.installstatus")
                {
                    // The parameter id becomes the element name, so each id must be a valid XML
                    // name or CreateElement throws.
                    XmlElement xmlNewValue = xmlwebConfig.CreateElement(xmlParam.Attributes["id"].InnerText);
                    xmlNewValue.InnerText = xmlParam.SelectSingleNode("./value_current").InnerText;
                    // The override is looked up by element name under request/data. For example, a
                    // parameter "p" with value_current 1 and a file holding <p>2</p> is sent as 2,
                    // while parameters absent from the file keep their current values. File
                    // elements that match no parameter are ignored.
                    XmlNode ifConfigValue = pXmlConfig.SelectSingleNode("/x3webadmin/request/data/" + xmlNewValue.LocalName);
                    if (ifConfigValue != null)
                    {
                        xmlNewValue.InnerText = ifConfigValue.InnerText;
                    }
                    xmlwebConfig.SelectSingleNode("/x3webadmin/request/data").AppendChild(xmlNewValue);
                }
            }
            if (log.IsInfoEnabled)
            {
                log.Info("Creating X3 Web Server Configurator.");
            }
            this._cfgConfig.MODULETRACE.info("Creating X3 Web Configurator.");
            // The configurator gets the completed target, the "setconfig" command, the merged
            // request and no solution.
            BeldeLix.Console.Webserver.Configurators.WebConfigurator _adxWebConfig = new BeldeLix.Console.Webserver.Configurators.WebConfigurator(AdxXmlDefTargetWeb, "setconfig", xmlwebConfig, null, this._webCtrl, this._cfgConfig);
            int ncResult = MonitorConfigurator(_adxWebConfig);
            // Only the results 2 and 3 are taken as success. Any other value from
            // MonitorConfigurator is reported as a configuration error.
            if ((ncResult != 2) && (ncResult != 3))
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Error during component configuration !");
                }
                this._cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(0x1A, "Error during component configuration !");
            }

            if (log.IsInfoEnabled)
            {
                log.Info("X3 Web Server configuration succeeded !");
            }
            this._cfgConfig.MODULETRACE.info("X3 Web Server configuration succeeded !");
            this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }


        /// <summary>
        /// Publish solutions on webserver (w/ parameter from xml  configuration file)
        /// </summary>
        public void publishWeb(XmlDocument pXmlConfig, String pstrCommand)
        {
            // Publishes solutions on the target web server. "setx3world" sends pXmlConfig as it
            // is. Any other command merges the file's solutions into the list currently published,
            // then runs one configurator for each solution in the file.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            this._cfgConfig.MODULETRACE.info("Starting X3 Web Server publish process");

            // Same order as in configureWeb: the target has to be chosen before its install
            // description can be fetched.
            loadTargetWeb();

            this.AdxXmlDefTargetWeb = loadWebFromHost();

      
            if (log.IsInfoEnabled)
            {
                log.Info("Creating X3 Web Server Configurator.");
            }
            this._cfgConfig.MODULETRACE.info("Creating X3 Web Configurator.");

            if (pstrCommand == "setx3world")
            {
                // The replace path sends no solution object to the configurator: the file's
                // request is applied as it is.
                BeldeLix.Console.Webserver.Configurators.WebConfigurator _adxWebConfig = new BeldeLix.Console.Webserver.Configurators.WebConfigurator(AdxXmlDefTargetWeb, pstrCommand, pXmlConfig, null, this._webCtrl, this._cfgConfig);
                int ncResult = MonitorConfigurator(_adxWebConfig);
                if ((ncResult != 2) && (ncResult != 3))
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Error during component configuration !");
                    }
                    this._cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                    this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                    Config.Exit(0x1A, "Error during component configuration !");
                }
            }
            else
            {
                //get published solution list from web server
                Serveur httpdxmlServer = ServeurProvider.getServeur(AdxXmlDefTargetWeb.SelectSingleNode("//component.web.servername").InnerText, this._cfgConfig);
                SadFsq httpdxml = new SadFsq(httpdxmlServer,this._cfgConfig);
                string strResult = httpdxml.connect();
                if (strResult != AdxServeur.CST_RESPONSE_OK)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Could not reach host !");
                    }
                    this._cfgConfig.MODULETRACE.fatal("Could not reach host !");
                    this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                    Config.Exit(0x1b, "Could not reach host !");
                }

                XmlDocument xmlResponse1 = null;
                XmlDocument xmlPublish = new XmlDocument();
                // Reads the current publication ("getx3world") into xmlResponse1. The connection
                // is needed only for this request and is closed at once.
                this._webCtrl.AdxAdminRequest(this.AdxXmlDefTargetWeb, httpdxml, this._webCtrl.getXmlRequest(this.AdxXmlDefTargetWeb, "getx3world"), out xmlResponse1);
                httpdxml.close();

                // Empty setx3world request; both merge loops below write the resulting solution
                // list into it.
                xmlPublish.LoadXml("<x3webadmin>"+
                                        "<request id='setx3world'>"+
                                        "<data>"+
                                        "<solutions/>"+
                                        "</data>"+
                                        "</request>"+
                                        "</x3webadmin>");

                // Each solution already published is kept; when the file holds an entry for the
                // same solution id and application server host, that solution is imported in
                // place of the current one (a removal leaves it out).
                XmlNodeList xmlListCurrent = xmlResponse1.SelectNodes("/x3webadmin/reply/data/solutions/solution");
                // Each published solution is keyed by its id plus the host id of its connexion
                // with applisrv='yes'. Every current solution must have such a connexion with a
                // host id, or the lookup below yields null.
                foreach (XmlNode xmlCurrentSol in xmlListCurrent)
                {
                    String strSolNam = xmlCurrentSol.Attributes["id"].InnerText;
                    String strConPro = xmlCurrentSol.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText;

                    // File entries are matched on the same pair of keys: solution id, and host id
                    // of the applisrv connexion.
                    XmlNode xmlPublishSol = pXmlConfig.SelectSingleNode("/x3webadmin/request/data/solutions/solution[@id='" + strSolNam + "'][connexions/connexion[@applisrv='yes']/host/@id='" + strConPro + "']");

                    if (xmlPublishSol != null)
                    {
                        // A match in the file replaces the current entry, except for "delx3world",
                        // where the entry is dropped.
                        if (pstrCommand != "delx3world") xmlPublish.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(xmlPublish.ImportNode(xmlPublishSol,true));
                    }
                    else
                    {
                        // Solutions that the file does not mention are carried over as they are.
                        xmlPublish.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(xmlPublish.ImportNode(xmlCurrentSol, true));
                    }
                }
                // Second pass: file solutions that are not yet in the merged list are appended,
                // except when deleting.
                XmlNodeList xmlListNew = pXmlConfig.SelectNodes("/x3webadmin/request/data/solutions/solution");
                foreach (XmlNode xmlNewSol in xmlListNew)
                {
                    String strSolNam = xmlNewSol.Attributes["id"].InnerText;
                    String strConPro = xmlNewSol.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText;

                    // The lookup tests the same id and host pair inside the merged list. For
                    // example, with S published on host h1 and the file holding S on host h2, the
                    // first pass keeps S/h1 and this pass appends S/h2, so both end up published.
                    XmlNode xmlPublishSol = xmlPublish.SelectSingleNode("/x3webadmin/request/data/solutions/solution[@id='" + strSolNam + "']/connexions/connexion[@applisrv='yes']/host[@id='" + strConPro + "']");

                    if (xmlPublishSol == null && pstrCommand != "delx3world")
                    {
                        xmlPublish.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(xmlPublish.ImportNode(xmlNewSol, true));
                    }
                }

                // Third pass: one configurator run for each solution in the file, deletions
                // included. Each run gets the whole merged request.
                xmlListNew = pXmlConfig.SelectNodes("/x3webadmin/request/data/solutions/solution");
                foreach (XmlNode xmlNewSol in xmlListNew)
                {
                    // Overwrites SolutionName with the file's solution id, so each id has to exist
                    // in the console's solution list for loadSolutionFromHost.
                    this.SolutionName = xmlNewSol.Attributes["id"].InnerText;

                    // loadSolutionFromHost is evaluated for each solution before its configurator
                    // is built, so the configurator receives that solution's full description from
                    // its own host.
                    BeldeLix.Console.Webserver.Configurators.WebConfigurator _adxWebConfig = new BeldeLix.Console.Webserver.Configurators.WebConfigurator(AdxXmlDefTargetWeb, pstrCommand, xmlPublish, loadSolutionFromHost(), this._webCtrl, this._cfgConfig);
                    int ncResult = MonitorConfigurator(_adxWebConfig);
                    // As in configureWeb, results other than 2 or 3 are reported as a
                    // configuration error, and later solutions depend on this one succeeding.
                    if ((ncResult != 2) && (ncResult != 3))
                    {
                        if (log.IsFatalEnabled)
                        {
                            log.Fatal("Error during component configuration !");
                        }
                        this._cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                        this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                        Config.Exit(0x1A, "Error during component configuration !");
                    }
                }

            }

            if (log.IsInfoEnabled)
            {
                log.Info("X3 Web Server publish succeeded !");
            }
            this._cfgConfig.MODULETRACE.info("X3 Web Server publish succeeded !");
            this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }
   

        /// <summary>
        /// Web server console launcher entry point
        /// </summary>
        /// <param name="args">command line</param>
        /// <returns>result code</returns>
        public static int Main(string[] args)
        {
            // Process entry point. It installs the assembly resolver before the launcher is
            // created, then returns the code from LauncherMain, or 1 if anything throws.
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
                AppDomain myCurDomain = AppDomain.CurrentDomain;
                // Registered before any module type is used, so assemblies that normal probing
                // cannot find can still come from the modules folder.
                myCurDomain.AssemblyResolve += new ResolveEventHandler(MyResolveEventHandler);//For Current App Domain
                Thread.GetDomain().AssemblyResolve += new ResolveEventHandler(MyResolveEventHandler);//For Other App Domain

                // LauncherMain lives in the base launcher and receives the raw arguments.
                Launcher launcher = new Launcher();
                return launcher.LauncherMain(args);
            }
            catch (Exception ex)
            {
                // Any exception ends up here: its message and stack trace go to standard error and
                // the process result is 1.
                System.Console.Error.WriteLine(ex.Message);
                System.Console.Error.WriteLine(ex.StackTrace);
                return 1;
            }
        }

        /// <summary>
        /// Resolves an assembly by looking for "&lt;simple name&gt;.dll" in the "modules" folder
        /// under the application base directory. It returns null when there is no such file or when
        /// loading it fails, so other handlers or the default failure can follow.
        /// </summary>
        public static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            //Called when a dll or exe return a message cannot loadfrom (*.resources.dll for example)

            //Get App base directory
            string dirBase = AppDomain.CurrentDomain.BaseDirectory; 

            //Create return var if return message is resource
            Assembly myAssemblyResource = null;

            //Treatement of dll / exe call 
            string[] tArgs = args.Name.Split(',');//Extract assembly Name

            //special processing to load Resources files
            string tDir = dirBase + @"\modules\" + tArgs[0] + @".dll"; //Create path
            // Only an existing file is loaded. Otherwise null is returned and this handler does
            // not resolve the request.
            if (File.Exists(tDir))
            {
                
                try
                {

                    // LoadFrom loads the module assembly from its file path. A failure is logged
                    // as fatal and the handler returns null.
                    myAssemblyResource = Assembly.LoadFrom(tDir); //Load assembly from new path
                }
                catch (Exception ex)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal(ex.Message, ex);
                    }
                }
            }
            //return assembly
            return myAssemblyResource;
        }
    }
}
