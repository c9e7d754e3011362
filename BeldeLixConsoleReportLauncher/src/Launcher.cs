/*
 * Sets up a report server from the command line: it loads a solution module and a report-server
 * module, works out which report server to act on, reads that server's install description from
 * its host, and then runs a configurator that either applies configuration values or changes the
 * set of published solutions. The -S, -N, -R and -H switches only store trimmed strings. The -C,
 * -P, -B and -E setters do all their work inside the setter, so they see only the values stored
 * before they run. Those action setters also rely on _reportCtrl and _moduleReport, which
 * initModule fills. Each action shares state through AdxXmlDefTargetReport, ReportName, ReportHost
 * and SolutionName, which later steps read and overwrite. Main hooks assembly resolution to a
 * modules folder before it builds the launcher.
 */
using System;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Security.Principal;
using System.Threading;
using System.Xml;

using log4net;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Report;
using BeldeLix.Console.Report.Configurators;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Solution;

namespace BeldeLix.Console.Report
{
    /// <summary>
    /// _cfgConfig, used for the module trace and for every host lookup, is not declared here, so it
    /// comes from CLauncherBase, as do LauncherMain and MonitorConfigurator.
    /// </summary>
    class Launcher : CLauncherBase
    {
        /// <summary>
        /// The logger is named after the declaring type, which reflection finds, so this line
        /// carries no type name.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Returned by ConfigName and used in the message logged when initModule fails.
        /// </summary>
        private static readonly string CST_MODULE_NAME = "report";
        /// <summary>
        /// Holds the -N value. loadTargetReport also writes it, taking the name from the resolved
        /// definition when -N was not given.
        /// </summary>
        private string _strReportName = null;
        /// <summary>
        /// Holds the -H value. loadTargetReport fills it from the definition's servername when -H
        /// was not given.
        /// </summary>
        private string _strReporthost = null;
        /// <summary>
        /// Path to the XML file given with -R. When it is null, loadTargetReport builds the target
        /// from -N and -H instead.
        /// </summary>
        private string _strTargetReport = null;
        /// <summary>
        /// The target definition: a reportserver root with name and type attributes and label,
        /// comment, configpath and servername children. loadTargetReport creates it and
        /// loadReportFromHost completes it.
        /// </summary>
        private XmlDocument _xmlreportTarget = null;
        /// <summary>
        /// Report-server module and its controller. Both stay null until initModule reaches that
        /// stage.
        /// </summary>
        private ModuleReportServer _moduleReport = null;
        private ReportCtrl _reportCtrl = null;
        /// <summary>
        /// Set from the outcome of the last attempt, so a failed initialisation is tried again on
        /// the next call.
        /// </summary>
        private bool _bmoduleInit = false;
        /// <summary>
        /// Set by -S and overwritten by publishReport for each solution it handles.
        /// loadSolutionFromHost reads it.
        /// </summary>
        private string _strSolutionName = null;
        /// <summary>
        /// Solution module loaded first in initModule. Its CAdxSolutionList is the console's list
        /// of known solutions that loadSolutionFromHost checks.
        /// </summary>
        private ModuleSolution _moduleSolution = null;
        private SolutionCtrl _solutionCtrl = null;
        private bool _bmoduleSolutionInit = false;

        #region CLI
        /// <summary>
        /// Writes a start banner to the module trace, then loads the modules. It returns 0 whatever
        /// initModule reports.
        /// </summary>
        public override int Init(string[] cmdLine)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }
            if (log.IsDebugEnabled) { log.Debug("[cmdLine=\"" + cmdLine + "\"]"); }
            // TRACE
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
            // The banner line carries the current local time from DateTime.Now.
            _cfgConfig.MODULETRACE.info("Contoso Report Server setup " + System.DateTime.Now.ToString());
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

            // The boolean result of initModule is not read here.
            this.initModule();

            return 0;
        }

        /// <summary>
        /// Loads and initialises the solution module and then the report module, one after the
        /// other. Each step runs only when the step before it returned true, so the first false
        /// value skips the rest and becomes the result. Any exception along the way becomes false,
        /// and its details are logged under the module name.
        /// </summary>
        public bool initModule()
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            bool bResult = false;
            if (!_bmoduleInit)
            {
                try
                {
                    // A single virtual console is handed to both module inits.
                    CVirtualConsole vConsole = new CVirtualConsole();

                    // Load Solution Module
                    _moduleSolution = new ModuleSolution();
                    // The solution module is loaded before the report module, so a solution-module
                    // failure leaves _moduleReport and _reportCtrl null.
                    bResult = _moduleSolution.moduleLoad();

                    if (bResult)
                    {
                        // Init Solution module
                        bResult = _moduleSolution.moduleInit(vConsole);

                        if (bResult)
                        {
                            // Get Report Module
                            _moduleReport = new ModuleReportServer();
                            bResult = _moduleReport.moduleLoad();

                            if (bResult)
                            {
                                // Init Report module
                                bResult = _moduleReport.moduleInit(vConsole);
                                // The controller is read right after moduleInit, whatever that
                                // call returned.
                                _reportCtrl = _moduleReport.ReportCtrl;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    bResult = false;
                    if (log.IsErrorEnabled)
                    {
                        log.Error(String.Format("Could not load module {0}", CST_MODULE_NAME));
                        log.Error(ex);
                    }
                }

                // Only a true result marks the launcher as initialised; a false one leaves the
                // flag clear for a retry.
                _bmoduleInit = bResult;
            }

            return bResult;
        }

        #region LOCAL] string SolutionName
        /// <summary>
        /// -S / solution. The setter trims the argument. publishReport also assigns it once for
        /// each solution id.
        /// </summary>
        [CommandLineSwitch("solution", "Set working solution")]
        [CommandLineAlias("S")]
        public string SolutionName
        {
            get { return _strSolutionName; }
            set { _strSolutionName = value.Trim(); }
        }
        #endregion

        #region LOCAL] string ReportName
        /// <summary>
        /// -N / name. It selects one report server when a file lists several, or looks one up in
        /// the report module's saved list.
        /// </summary>
        [CommandLineAlias("N")]
        [CommandLineSwitch("name", "Set working Contoso X3 Report Server name")]
        public string ReportName
        {
            get { return _strReportName; }
            set { _strReportName = value.Trim(); }
        }
        #endregion

        #region LOCAL] string SetTargetReport
        /// <summary>
        /// -R / report. Path to a file whose root element (solution, install or reportservers)
        /// decides how loadTargetReport reads it.
        /// </summary>
        [CommandLineAlias("R")]
        [CommandLineSwitch("report", "Set working Contoso X3 Report Server")]
        public string TargetReport
        {
            get { return _strTargetReport; }
            set { _strTargetReport = value.Trim(); }
        }
        #endregion

        #region LOCAL] string SetTargetReporthost
        /// <summary>
        /// -H / host. When it is set, loadTargetReport requires the definition's server to match
        /// it, comparing both after getFullHostName.
        /// </summary>
        [CommandLineSwitch("host", "Host of working Contoso X3 Report Server")]
        [CommandLineAlias("H")]
        public string ReportHost
        {
            get { return _strReporthost; }
            set { _strReporthost = value.Trim(); }
        }
        #endregion

        #region LOCAL] string ConfigFlag
        /// <summary>
        /// -C / config. Write-only switch that runs configureReport at once. Its argument names a
        /// setconfig request file whose /x3webadmin/request/data children override current
        /// parameter values by element name.
        /// </summary>
        [CommandLineSwitch("config", "Flag to config working Contoso X3 Report Server")]
        [CommandLineAlias("C")]
        public string ConfigFlag
        {
            set
            {
                // The argument is trimmed before the emptiness test, so an argument of only spaces
                // counts as empty.
                string strConfigFileName = value.Trim();
                XmlDocument xmlConfig = null;

                if ((strConfigFileName != null) && (strConfigFileName.Trim() != ""))
                {
                    // FileInfo serves here only for the existence test below.
                    System.IO.FileInfo fiConfigFile = new System.IO.FileInfo(strConfigFileName);
                    String strPwd = fiConfigFile.Name;
                    String strTargetPath = fiConfigFile.DirectoryName;

                    // A missing file and one that fails to parse as XML both lead to Config.Exit
                    // with CST_ERR_CONFIG and the same message.
                    if (fiConfigFile.Exists)
                    {
                        try
                        {
                            xmlConfig = new XmlDocument();
                            xmlConfig.Load(strConfigFileName);
                        }
                        catch (Exception)
                        {
                            if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                            // TRACE
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                            Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                        Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                    }
                }
                else
                {
                    // With an empty argument the request carries an empty data element. Every
                    // override lookup in configureReport then misses, and each parameter is sent
                    // with its current value.
                    xmlConfig = new XmlDocument();
                    xmlConfig.LoadXml("<x3webadmin><request id=\"setconfig\"><data/></request></x3webadmin>");
                }

                // The whole configuration flow runs inside the property setter.
                configureReport(xmlConfig);
            }
        }
        #endregion

        #region LOCAL] string PublishFlag
        [CommandLineAlias("P")]
        [CommandLineSwitch("publishSet", "Flag to update publish information for Contoso X3 Report Server")]
        public string PublishFlagSet
        {
            // Same file handling as -C, but an empty argument sends an empty setadxsols request;
            // the command sent is setadxsols, which replaces the published solution set.
            set
            {
                string strConfigFileName = value.Trim();
                XmlDocument xmlPublish = null;

                if ((strConfigFileName != null) && (strConfigFileName.Trim() != ""))
                {
                    System.IO.FileInfo fiPublishFile = new System.IO.FileInfo(strConfigFileName);
                    String strPwd = fiPublishFile.Name;
                    String strTargetPath = fiPublishFile.DirectoryName;

                    if (fiPublishFile.Exists)
                    {
                        try
                        {
                            xmlPublish = new XmlDocument();
                            xmlPublish.Load(strConfigFileName);
                        }
                        catch (Exception)
                        {
                            if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                            // TRACE
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                            Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                        Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                    }
                }
                else
                {
                    xmlPublish = new XmlDocument();
                    xmlPublish.LoadXml("<x3webadmin><request id=\"setadxsols\"><data/></request></x3webadmin>");
                }

                // For setadxsols the loaded document is passed on unchanged, and publishReport
                // sends it as it is.
                publishReport(xmlPublish, "setadxsols");
            }
        }
        #endregion

        #region LOCAL] string PublishFlag
        /// <summary>
        /// -B / publishAdd. The file's /x3webadmin/request/data/solutions/solution entries are
        /// merged into the host's published set. Entries with an id already published replace those
        /// entries, and new ids are appended.
        /// </summary>
        [CommandLineAlias("B")]
        [CommandLineSwitch("publishAdd", "Flag to update publish information for Contoso X3 Report Server")]
        public string PublishFlagAdd
        {
            set
            {
                string strConfigFileName = value.Trim();
                XmlDocument xmlPublish = null;

                // Same file handling as -C: a missing or unparsable file goes to Config.Exit with
                // CST_ERR_CONFIG.
                if ((strConfigFileName != null) && (strConfigFileName.Trim() != ""))
                {
                    System.IO.FileInfo fiPublishFile = new System.IO.FileInfo(strConfigFileName);
                    String strPwd = fiPublishFile.Name;
                    String strTargetPath = fiPublishFile.DirectoryName;

                    if (fiPublishFile.Exists)
                    {
                        try
                        {
                            xmlPublish = new XmlDocument();
                            xmlPublish.Load(strConfigFileName);
                        }
                        catch (Exception)
                        {
                            if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                            // TRACE
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                            Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                        Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                    }
                }
                else
                {
                    // The default request has no solutions element. With an empty argument the
                    // merge in publishReport therefore keeps the host's set unchanged and runs no
                    // configurator at all.
                    xmlPublish = new XmlDocument();
                    xmlPublish.LoadXml("<x3webadmin><request id=\"setx3world\"><data/></request></x3webadmin>");
                }

                // The command string passed here, and not the request id inside the document,
                // decides the add flow in publishReport.
                publishReport(xmlPublish, "addadxsols");
            }
        }
        #endregion
        
        #region LOCAL] string PublishFlag
        /// <summary>
        /// -E / publishDel. Published solutions whose id appears in the file are left out of the
        /// merged set; the rest are kept.
        /// </summary>
        [CommandLineSwitch("publishDel", "Flag to update publish information for Contoso X3 Report Server")]
        [CommandLineAlias("E")]
        public string PublishFlagDel
        {
            set
            {
                string strConfigFileName = value.Trim();
                XmlDocument xmlPublish = null;

                if ((strConfigFileName != null) && (strConfigFileName.Trim() != ""))
                {
                    System.IO.FileInfo fiPublishFile = new System.IO.FileInfo(strConfigFileName);
                    String strPwd = fiPublishFile.Name;
                    String strTargetPath = fiPublishFile.DirectoryName;

                    if (fiPublishFile.Exists)
                    {
                        try
                        {
                            xmlPublish = new XmlDocument();
                            xmlPublish.Load(strConfigFileName);
                        }
                        catch (Exception)
                        {
                            if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                            // TRACE
                            _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                            Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Could not open file " + strConfigFileName); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Could not open file " + strConfigFileName);
                        Config.Exit(Config.CST_ERR_CONFIG, "Could not open file " + strConfigFileName);
                    }
                }
                else
                {
                    // As with -B, an empty argument yields no solution entries, so nothing is
                    // removed and no configurator runs.
                    xmlPublish = new XmlDocument();
                    xmlPublish.LoadXml("<x3webadmin><request id=\"setx3world\"><data/></request></x3webadmin>");
                }

                // The command string passed here selects the delete branch of the merge.
                publishReport(xmlPublish, "deladxsols");
            }
        }
        #endregion
        #endregion

        /// <summary>
        /// Gives the base class the module name "report".
        /// </summary>
        public override string ConfigName
        {
            get { return CST_MODULE_NAME; }
        }

        /// <summary>
        /// Shared target definition. configureReport and publishReport replace it with the result
        /// of loadReportFromHost, which returns this same document.
        /// </summary>
        public XmlDocument AdxXmlDefTargetReport
        {
            get { return _xmlreportTarget; }
            set { _xmlreportTarget = value; }
        }

        #region Protected Methods
        #region IAdxSolution loadSolutionFromHost()
        /// <summary>
        /// Resolves SolutionName to a full solution object. The name must already be in the console
        /// list and must also exist on that solution's host with the same config path. The method
        /// then downloads solution.xml from that path, rebuilds the solution from it, and copies
        /// comment, label and server from the host's list entry. Checks fail through Config.Exit
        /// with code 69 (no name or unknown to the console), 21 (not on the host), 70 (path
        /// mismatch) or CST_ERR_CONFIG (connection, listing, download or parse errors).
        /// </summary>
        public IAdxSolution loadSolutionFromHost()
        {
            String strResult = null;

            // Check if target solution is provided
            if (_reportCtrl.nullOrValue(SolutionName) == null)
            {
                if (log.IsFatalEnabled) { log.Fatal("Solution name not provided !"); }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Solution name not provided !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(69, "Solution name not provided !");
            }

            IAdxSolution target = null;
            
            // The console's solution list is keyed by the solution name.
            if (_moduleSolution.CAdxSolutionList.Contains(SolutionName))
            {
                if (log.IsInfoEnabled) { log.Info("Solution already exist in console. "); }
                // TRACE
                _cfgConfig.MODULETRACE.info("Solution already exist in console. ");
                target = (IAdxSolution)_moduleSolution.CAdxSolutionList[SolutionName];
            }
            else
            {
                if (log.IsFatalEnabled) { log.Fatal("Solution does not exist in console !"); }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Solution does not exist in console !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(69, "Solution does not exist in console !");
            }
            
            if (log.IsInfoEnabled) { log.Info("Loading solution list on target host ! - " + target.Server); }
            // TRACE
            _cfgConfig.MODULETRACE.info("Loading solution list on target host ! - " + target.Server);

            // The connection goes to the server recorded for the solution in the console, not to
            // the report server.
            Serveur server = ServeurProvider.getServeur(target.Server, _cfgConfig);
            AdxAdmin serveurAdmin = new AdxAdmin(server, _cfgConfig);

            strResult = serveurAdmin.connect();
            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not connect to host ! - " + server.getHostName());
                    log.Fatal(strResult);
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + server.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(Config.CST_ERR_CONFIG, strResult + "\r\nCould not connect to host ! - " + server.getHostName());
            }

            // Get solution list
            CAdxSolutionList target_solutionlistelement = null;
            // The host's own solution list is fetched so the console entry can be checked against
            // it.
            strResult = serveurAdmin.getListSolution(out target_solutionlistelement);
            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get solution list from host ! - " + target.Server);
                    log.Fatal(strResult);
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Could not get solution list from host ! - " + target.Server);
                _cfgConfig.MODULETRACE.fatal(strResult);
                serveurAdmin.close();
                Config.Exit(Config.CST_ERR_CONFIG, strResult + "\r\nCould not get solution list from host ! - " + target.Server);
            }

            // The solution must be present under the same name on its host.
            if (!target_solutionlistelement.Contains(target.Name))
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution does not exist host ! - " + target.Server + " : " + target.Name);
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Solution does not exist host ! - " + target.Server + " : " + target.Name);
                serveurAdmin.close();
                Config.Exit(21, "Solution does not exist host ! - " + target.Server + " : " + target.Name);
            }
            
            //Verify path
            CAdxSolution hostSolutionElement = (CAdxSolution)target_solutionlistelement[target.Name];
            // Plain ordinal string comparison, so paths that differ only in letter case or in a
            // trailing separator count as a mismatch.
            if (target.ConfigPath != hostSolutionElement.ConfigPath)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Solution path mismatch !");
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Solution path mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                serveurAdmin.close();
                Config.Exit(70, "Solution path mismatch !");
            }

            // Patch solution comment
            target.Comment = hostSolutionElement.Comment;
            // Patch solution label
            target.Label = hostSolutionElement.Label;
            target.Type = hostSolutionElement.Type;

            // The host entry receives the console's server name so it can be copied back after
            // fromXml below.
            hostSolutionElement.Server = target.Server;

            if (log.IsInfoEnabled) { log.Info("Loading solution on target host ! - " + target.Server); }
            //TRACE
            _cfgConfig.MODULETRACE.info("Loading solution on target host ! - " + target.Server);

            // The separator follows the host platform. For example, configpath /x/sol on a Unix
            // host gives /x/sol plus the Unix separator plus solution.xml.
            string strRemoteFile = target.ConfigPath + (serveurAdmin.PlateForm == ConfigCST.CST_UNIX ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP) + "solution.xml";
            string strTempDir = RessourceHelper.getTempDirectory(_cfgConfig);
            // A random number names the local copy so that runs sharing the temp directory do not
            // collide.
            string strLocalFile = strTempDir + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".xml";
            // The file is copied to the local temp path through the admin connection's
            // AdxSadfsqCli.
            strResult = serveurAdmin.AdxSadfsqCli.getFile(strRemoteFile, strLocalFile);
            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) 
                {
                    log.Fatal("Could not get solution from host ! - " + target.Server);
                    log.Fatal(strResult);
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Could not get solution from host ! - " + target.Server);
                _cfgConfig.MODULETRACE.fatal(strResult);
                serveurAdmin.close();
                Config.Exit(Config.CST_ERR_CONFIG, strResult + "\r\nCould not get solution from host ! - " + target.Server);
            }

            XmlDocument xmlSolution = new XmlDocument();
            
            try
            {
                xmlSolution.Load(strLocalFile);
            }
            catch (Exception ex)
            {
                if (log.IsFatalEnabled) { log.Fatal("Could not load solution file !", ex); }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Could not load solution file !");
                _cfgConfig.MODULETRACE.fatal(ex);
                serveurAdmin.close();
                Config.Exit(Config.CST_ERR_CONFIG, "Could not load solution file !\r\n" + ex.Message);
            }

            try
            {
                // The temp copy is removed once it has been parsed. A failed delete is only traced
                // and does not stop the run.
                System.IO.File.Delete(strLocalFile);
            }
            catch (Exception ex)
            {
                _cfgConfig.MODULETRACE.error(ex);
            }

            // The solution object is rebuilt from the downloaded solution.xml.
            target = target.fromXml(xmlSolution);

            // Patch solution comment
            target.Comment = hostSolutionElement.Comment;
            // Patch solution label
            target.Label = hostSolutionElement.Label;
            target.Server = hostSolutionElement.Server;

            return target;
        }
        #endregion

        #region void loadTargetReport()
        /// <summary>
        /// Resolves which report server to act on and leaves its definition in
        /// AdxXmlDefTargetReport. The definition comes from the -R file, from the report module's
        /// saved list by -N, or is built from -N and/or -H with an empty configpath. The method
        /// then reconciles the definition with -N and -H, filling ReportName and ReportHost from it
        /// when they were not given. Any failure to find exactly one server goes to Config.Exit
        /// with code 69, 70 or CST_ERR_CONFIG.
        /// </summary>
        protected virtual void loadTargetReport()
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // TRACE
            if (log.IsInfoEnabled) { log.Info("Loading target reportserver : " + TargetReport); }
            // TRACE
            _cfgConfig.MODULETRACE.info("Loading target reportserver : " + TargetReport);
            // A -R file takes precedence; -N and -H then only select an entry and are checked
            // against it.
            if (TargetReport != null)
            {
                XmlDocument xmlReportTemplate = new XmlDocument();

                try
                {
                    xmlReportTemplate.Load(TargetReport);
                }
                catch (Exception ex)
                {
                    if (log.IsFatalEnabled) { log.Fatal("Target report loading failed !", ex); }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Target report loading failed !");
                    _cfgConfig.MODULETRACE.fatal(ex);
                    Config.Exit(Config.CST_ERR_CONFIG, "Target report loading failed !\r\n" + ex.Message);
                }

                // solution or installfile
                string strfileType = xmlReportTemplate.DocumentElement.LocalName;
                XmlNodeList target_report_elementlist = null;
                Int32 iTargetReportCount = 0;

                XmlNode target_report_element = null;

                // Solution and install files describe report servers as module elements of family
                // REPORT whose path and server name sit in component.report.* children; a
                // "reportservers" file (reports.xml) uses plain configpath and servername children instead.
                if (strfileType == "solution" || strfileType == "install")
                {
                    // The XPath is built from the root name; an install file, for example, gives
                    // /install/module[@family='REPORT'].
                    target_report_elementlist = xmlReportTemplate.SelectNodes("/" + strfileType + "/module[@family='REPORT']");

                    iTargetReportCount = target_report_elementlist.Count;
                    target_report_element = null;

                    // Zero matches fail. One match is taken whatever -N says, and the name check
                    // further down catches a mismatch. Several matches need -N to choose.
                    if (iTargetReportCount == 0)
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! no report found !"); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Target report loading failed ! no report found !");
                        Config.Exit(Config.CST_ERR_CONFIG, "Target report loading failed ! no report found !");
                    }
                    else if (iTargetReportCount == 1)
                    {
                        target_report_element = target_report_elementlist[0];
                        XmlDocument xmlReportServerDef = new XmlDocument();

                        // The definition is built as text, with the module's name attribute, its
                        // component.report.path as configpath and its component.report.servername
                        // run through getFullHostName.
                        xmlReportServerDef.LoadXml(
                            "<reportserver name='" + target_report_element.Attributes["name"].InnerText + "' type='REPORT'><label /><comment /><configpath>"
                            + target_report_element.SelectSingleNode("./component.report.path").InnerText
                            + "</configpath><servername>"
                            + Serveur.getFullHostName(target_report_element.SelectSingleNode("./component.report.servername").InnerText, _cfgConfig)
                            + "</servername></reportserver>");

                        AdxXmlDefTargetReport = xmlReportServerDef;
                    }
                    else if (iTargetReportCount > 1)
                    {
                        if ((ReportName != null) && (ReportName.Trim() != ""))
                        {
                            // Search for report by name
                            target_report_element = xmlReportTemplate.SelectSingleNode("/" + strfileType + "/module[@family='REPORT' and @name='" + ReportName.Trim() + "']");

                            if (target_report_element == null)
                            {
                                if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! report name " + ReportName.Trim() + " not found !"); }
                                // TRACE
                                _cfgConfig.MODULETRACE.fatal("Target report loading failed ! report name " + ReportName.Trim() + " not found !");
                                Config.Exit(Config.CST_ERR_CONFIG, "Target report loading failed ! report name " + ReportName.Trim() + " not found !");
                            }

                            // Same definition layout as the single-match case, built from the
                            // element picked by name.
                            XmlDocument xmlReportServerDef = new XmlDocument();

                            xmlReportServerDef.LoadXml(
                                "<reportserver name='" + target_report_element.Attributes["name"].InnerText + "' type='REPORT'><label /><comment /><configpath>"
                                + target_report_element.SelectSingleNode("./component.report.path").InnerText
                                + "</configpath><servername>"
                                + Serveur.getFullHostName(target_report_element.SelectSingleNode("./component.report.servername").InnerText, _cfgConfig)
                                + "</servername></reportserver>");

                            AdxXmlDefTargetReport = xmlReportServerDef;
                        }
                        else
                        {
                            if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! report name not provided !"); }
                            // TRACE
                            _cfgConfig.MODULETRACE.fatal("Target report loading failed ! report name not provided !");
                            Config.Exit(69, "Target report loading failed ! report name not provided !");
                        }
                    }
                }
                else if (strfileType == "reportservers")
                {
                    // A reportservers file lists reportserver elements directly, each with its own
                    // configpath and servername children.
                    target_report_elementlist = xmlReportTemplate.SelectNodes("/reportservers/reportserver");

                    iTargetReportCount = target_report_elementlist.Count;
                    if (iTargetReportCount == 0)
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! no report found !"); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Target report loading failed ! no report found !");
                        Config.Exit(Config.CST_ERR_CONFIG, "Target report loading failed ! no report found !");
                    }
                    else if (iTargetReportCount == 1)
                    {
                        target_report_element = target_report_elementlist[0];
                        XmlDocument xmlReportServerDef = new XmlDocument();

                        // Same reportserver layout as for solution files, but read from the plain
                        // configpath and servername children.
                        xmlReportServerDef.LoadXml(
                            "<reportserver name='" + target_report_element.Attributes["name"].InnerText + "' type='REPORT'><label /><comment /><configpath>"
                            + target_report_element.SelectSingleNode("./configpath").InnerText
                            + "</configpath><servername>"
                            + Serveur.getFullHostName(target_report_element.SelectSingleNode("./servername").InnerText, _cfgConfig)
                            + "</servername></reportserver>");

                        AdxXmlDefTargetReport = xmlReportServerDef;
                    }
                    else if (iTargetReportCount > 1)
                    {
                        if ((ReportName != null) && (ReportName.Trim() != ""))
                        {
                            // Search for report by name
                            target_report_element = xmlReportTemplate.SelectSingleNode("/reportservers/reportserver[@name='" + ReportName.Trim() + "']");

                            if (target_report_element == null)
                            {
                                if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! report name " + ReportName.Trim() + " not found !"); }
                                // TRACE
                                _cfgConfig.MODULETRACE.fatal("Target report loading failed ! report name " + ReportName.Trim() + " not found !");
                                Config.Exit(Config.CST_ERR_CONFIG, "Target report loading failed ! report name " + ReportName.Trim() + " not found !");
                            }

                            XmlDocument xmlReportServerDef = new XmlDocument();

                            xmlReportServerDef.LoadXml(
                                "<reportserver name='" + target_report_element.Attributes["name"].InnerText + "' type='REPORT'><label /><comment /><configpath>"
                                + target_report_element.SelectSingleNode("./configpath").InnerText
                                + "</configpath><servername>"
                                + Serveur.getFullHostName(target_report_element.SelectSingleNode("./servername").InnerText, _cfgConfig)
                                + "</servername></reportserver>");

                            AdxXmlDefTargetReport = xmlReportServerDef;
                        }
                        else
                        {
                            if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! report name not provided !"); }
                            // TRACE
                            _cfgConfig.MODULETRACE.fatal("Target report loading failed ! report name not provided !");
                            Config.Exit(69, "Target report loading failed ! report name not provided !");
                        }
                    }
                }
                else
                {
                    if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! unknow file format !"); }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Target report loading failed ! unknow file format !");
                    Config.Exit(Config.CST_ERR_CONFIG, "Target report loading failed ! unknow file format !");
                }

                if (log.IsInfoEnabled) { log.Info("Target report found !"); }
                // TRACE
                _cfgConfig.MODULETRACE.info("Target report found !");
            }
            else
            {
                // Without -R, -N is tried against the report module's saved list first, and -H is
                // used only when the name is not found.
                if ((ReportName != null) && (ReportName.Trim() != ""))
                {
                    // TRACE
                    _cfgConfig.MODULETRACE.info("Loading target reportserver : " + ReportName);
                    if (_moduleReport.getReportServerList().ContainsKey(ReportName.Trim()))
                    {
                        // A saved entry is used as the definition; its servername is checked
                        // against -H below.
                        AdxXmlDefTargetReport = (XmlDocument)_moduleReport.getReportServerList()[ReportName.Trim()];
                    }
                    else if ((ReportHost != null) && (ReportHost.Trim() != ""))
                    {
                        // reportserver element
                        XmlDocument xmlReportServerDef = new XmlDocument();
                        // A new server known only by name and host gets an empty configpath, which
                        // loadReportFromHost fills from the host's install description.
                        xmlReportServerDef.LoadXml(
                            "<reportserver name='" + ReportName.Trim() + "' type='REPORT'><label /><comment /><configpath/><servername>"
                             + Serveur.getFullHostName(ReportHost, _cfgConfig)
                             + "</servername></reportserver>");

                        AdxXmlDefTargetReport = xmlReportServerDef;

                    }
                    else
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! host not provided !"); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Target report loading failed ! host not provided !");
                        Config.Exit(69, "Target report loading failed ! host not provided !");
                    }
                }
                else if ((ReportHost != null) && (ReportHost.Trim() != ""))
                {
                    // reportserver element 
                    XmlDocument xmlReportServerDef = new XmlDocument();
                    // With only -H, the name attribute is empty. The name checks below let this
                    // through because a host is set, and loadReportFromHost later copies the name
                    // from the host's single REPORT module.
                    xmlReportServerDef.LoadXml(
                        "<reportserver name='' type='REPORT'><label /><comment /><configpath/><servername>"
                         + Serveur.getFullHostName(ReportHost, _cfgConfig)
                         + "</servername></reportserver>");

                    AdxXmlDefTargetReport = xmlReportServerDef;
                }
                else
                {
                    if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! name and host not provided !"); }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Target report loading failed ! name and host not provided !");
                    Config.Exit(69, "Target report loading failed ! name and host not provided !");
                }
            }

            // If -N was given, the definition must carry exactly that name (exit 70); otherwise a
            // non-empty name in the definition becomes ReportName. With neither, the run exits 70
            // unless a host was given: loadReportFromHost then takes the name from its install.
            if (ReportName != null && ReportName.Trim() != "")
            {
                if (AdxXmlDefTargetReport.DocumentElement.Attributes["name"].InnerText != ReportName.Trim())
                {
                    if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! name mismatch !"); }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Target report loading failed ! name mismatch !");
                    Config.Exit(70, "Target report loading failed ! name mismatch !");
                }
            }
            else if (AdxXmlDefTargetReport.DocumentElement.Attributes["name"] != null && AdxXmlDefTargetReport.DocumentElement.Attributes["name"].InnerText.Trim() != "")
            {
                ReportName = AdxXmlDefTargetReport.DocumentElement.Attributes["name"].InnerText.Trim();
            }
            else if (ReportHost == null || ReportHost.Trim() == "")
            {
                if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! no name given !"); }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Target report loading failed ! no name given !");
                Config.Exit(70, "Target report loading failed ! no name given !");
            }

            // Both sides go through getFullHostName before the string comparison, so the host
            // check compares normalised names.
            if (ReportHost != null && ReportHost.Trim() != "")
            {
                if (Serveur.getFullHostName(AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig) != Serveur.getFullHostName(ReportHost.Trim(), _cfgConfig))
                {
                    if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! host mismatch !"); }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Target report loading failed ! host mismatch !");
                    Config.Exit(70, "Target report loading failed ! host mismatch !");
                }
            }
            else
            {
                if (AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./servername") != null && AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./servername").InnerText.Trim() != "")
                {
                    // With no -H, the host comes from the definition's servername in normalised
                    // form.
                    ReportHost = Serveur.getFullHostName(AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
                }
                else
                {
                    if (log.IsFatalEnabled) { log.Fatal("Target report loading failed ! no host given !"); }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Target report loading failed ! no host given !");
                    Config.Exit(70, "Target report loading failed ! no host given !");
                }
            }
        }
        #endregion

        /// <summary>
        /// Connects to the definition's server, reads its install description and picks the REPORT
        /// module, either the one named by ReportName or the only one present. It fills an empty
        /// name or configpath in the definition from that module and registers the definition in
        /// the report module's list when its name is new. It also appends a deep copy of the module
        /// element to the definition. It returns the same document that AdxXmlDefTargetReport
        /// holds.
        /// </summary>
        public XmlDocument loadReportFromHost()
        {
            String strResult = null;
            // After loadTargetReport this servername is non-empty, because otherwise that method
            // would have gone to Config.Exit.
            string strHostName = AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./servername").InnerText;

            Serveur server = ServeurProvider.getServeur(strHostName, _cfgConfig);
            AdxAdmin serveurAdmin = new AdxAdmin(server, _cfgConfig);

            strResult = serveurAdmin.connect();
            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not connect to host ! - " + serveurAdmin.getHostName());
                    log.Fatal(strResult);
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + server.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                serveurAdmin.close();

                Config.Exit(Config.CST_ERR_CONFIG, strResult + "\r\nCould not connect to host ! - " + server.getHostName());
            }

            // Read target setup
            XmlDocument xmlInstall = null;
            // getAdxInstall fills xmlInstall with the host's install document, whose
            // /install/module elements are searched below.
            strResult = serveurAdmin.getAdxInstall(out xmlInstall);
            // The connection is closed as soon as the install document has been read, since
            // nothing after this needs it.
            serveurAdmin.close();

            if (strResult != AdxAdmin.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Could not get adxinstall from host ! - " + server.getHostName());
                    log.Fatal(strResult);
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Could not get adxinstall from host ! - " + server.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                Config.Exit(Config.CST_ERR_CONFIG, strResult + "\r\nCould not get adxinstall from host ! - " + server.getHostName());
            }

            // Search for module
            XmlNode remote_report_component = null;
            // Without a name, two or more REPORT modules are ambiguous and fail. Exactly one is
            // taken, and none falls through to the not-found check.
            if (ReportName == null || ReportName.Trim() == "")
            {
                if (xmlInstall.SelectNodes("/install/module[@family='REPORT']").Count > 1)
                {
                    if (log.IsFatalEnabled)
                    {
                        log.Fatal("Could not get component from adxinstall ! multiple report components available !");
                    }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Could not get component from adxinstall ! multiple report components available !");
                    serveurAdmin.close();
                    Config.Exit(Config.CST_ERR_CONFIG, "Could not get component from adxinstall ! multiple report components available !");
                }
                
                remote_report_component = xmlInstall.SelectSingleNode("/install/module[@family='REPORT']");
            }
            else
            {
                // With a name, only a REPORT module whose name attribute matches exactly is
                // accepted.
                remote_report_component = xmlInstall.SelectSingleNode("/install/module[@family='REPORT' and @name='" + ReportName.Trim() + "']");
            }

            if (remote_report_component == null)
            {
                if (log.IsFatalEnabled)
                {
                    log.Fatal("Report Component not found on host ! - " + server.getHostName());
                }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Report Component not found on host ! - " + server.getHostName());
                serveurAdmin.close();
                Config.Exit(Config.CST_ERR_CONFIG, "Report Component not found on host ! - " + server.getHostName());
            }

            // Without a name, the definition takes the remote module's.
            if (ReportName == null || ReportName.Trim() == "")
            {
                // Only reached without a name: the definition takes the remote module's name,
                // which later identifies it in the report module's list.
                AdxXmlDefTargetReport.DocumentElement.Attributes["name"].InnerText = remote_report_component.Attributes["name"].InnerText;
            }

            // A config path already present in the definition is kept; only an empty one is filled
            // from the remote module's component path.
            if (AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./configpath").InnerText == null || AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./configpath").InnerText.Trim() == "")
            {
                AdxXmlDefTargetReport.DocumentElement.SelectSingleNode("./configpath").InnerText = remote_report_component.SelectSingleNode("./component.report.path").InnerText;
            }
            
            // The list is keyed by the definition's name, and saveReports runs only when a new
            // entry is added; an existing entry with that name is left in place.
            if (!_moduleReport.getReportServerList().Contains(AdxXmlDefTargetReport.DocumentElement.Attributes["name"].InnerText))
            {
                // Add server to toolkit
                _moduleReport.getReportServerList().Add(AdxXmlDefTargetReport.DocumentElement.Attributes["name"].InnerText, AdxXmlDefTargetReport);
                _moduleReport.saveReports();
            }

            // ImportNode with deep=true copies the remote module and all its component.report.*
            // children into the definition's document. publishReport relies on this when it reads
            // //component.report.servername.
            AdxXmlDefTargetReport.DocumentElement.AppendChild(AdxXmlDefTargetReport.ImportNode(remote_report_component, true));
            
            return AdxXmlDefTargetReport;
        }

        /// <summary>
        /// Configures the target report server. It resolves the target, completes it from the host,
        /// reads the component's current parameters, and builds one setconfig request with every
        /// parameter except the install status. That request goes to a ReportConfigurator, whose
        /// monitored result must be 2 or 3, or the run goes to Config.Exit with CST_ERR_CONFIG.
        /// </summary>
        public void configureReport(XmlDocument pXmlConfig)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // TRACE
            _cfgConfig.MODULETRACE.info("Starting X3 Report Server configuration process");

            // Load target
            loadTargetReport();

            // Load remote configured report
            AdxXmlDefTargetReport = loadReportFromHost();

            //TRACE
            _cfgConfig.MODULETRACE.info("Loading Config");

            // Get default XML Value
            XmlDocument xmlValue = _reportCtrl.getXmlValueFromComponent(AdxXmlDefTargetReport);
            XmlDocument xmlConfigure = new XmlDocument();
            xmlConfigure.LoadXml("<x3webadmin><request id=\"setconfig\"><data/></request></x3webadmin>");

            // Each param gives one request element named after its id. The element holds
            // value_current unless the input has a request/data child with that name. For example,
            // an id a.b with value_current 1 and an input element a.b holding 2 sends a.b=2. Input
            // elements whose names match no param are ignored.
            XmlNodeList xmlValuesList = xmlValue.SelectNodes("/x3webadmin/reply/data/params/param");
            foreach (XmlNode rb_element in xmlValuesList)
            {
                // The install status parameter is never sent back in the request.
                if (rb_element.Attributes["id"].InnerText == "component.report.installstatus")
                {
                    continue;
                }

                XmlNode newElement = xmlConfigure.CreateElement(rb_element.Attributes["id"].InnerText);
                newElement.InnerText = rb_element.SelectSingleNode("./value_current").InnerText;
                XmlNode xmlFeedValue = pXmlConfig.SelectSingleNode("/x3webadmin/request/data/" + newElement.LocalName);
                if (xmlFeedValue != null)
                {
                    newElement.InnerText = xmlFeedValue.InnerText;
                }

                xmlConfigure.SelectSingleNode("/x3webadmin/request/data").AppendChild(newElement);
            }

            //TRACE
            if (log.IsInfoEnabled) { log.Info("Creating X3 Report Server Configurator."); }
            _cfgConfig.MODULETRACE.info("Creating X3 Report Configurator.");

            // setconfig runs without a solution, so null is passed for it.
            ReportConfigurator configurator = new ReportConfigurator(AdxXmlDefTargetReport, "setconfig", xmlConfigure, null, _reportCtrl, _cfgConfig);

            // Only results 2 and 3 count as success here; any other value stops the configuration.
            int iResult = MonitorConfigurator(configurator);

            if (iResult != 2 && iResult != 3)
            {
                if (log.IsFatalEnabled) { log.Fatal("Error during component configuration !"); }
                // TRACE
                _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                Config.Exit(Config.CST_ERR_CONFIG, "Error during component configuration !");
            }

            if (log.IsInfoEnabled) { log.Info("X3 Report Server configuration succeeded !"); }

            // TRACE
            _cfgConfig.MODULETRACE.info("X3 Report Server configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// pstrCommand selects the flow: "setadxsols" sends the whole document in one run, while
        /// add and delete merge it with the host's published set and run one configurator per
        /// solution listed under data/solutions/solution, each with the merged set and each
        /// needing that solution to exist both in the console and on its host.
        /// </summary>
        public void publishReport(XmlDocument pXmlConfig, string pstrCommand)
        {
            // Runs the same target resolution as configureReport before any publish request.
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            // TRACE
            _cfgConfig.MODULETRACE.info("Starting X3 Report Server publish process");

            // Load target
            loadTargetReport();

            // Load remote configured report
            AdxXmlDefTargetReport = loadReportFromHost();

            //TRACE
            if (log.IsInfoEnabled) { log.Info("Creating X3 Report Server Configurator."); }
            _cfgConfig.MODULETRACE.info("Creating X3 Report Configurator.");
            if (pstrCommand == "setadxsols")
            {
                // setadxsols sends the caller's document unchanged as the full published set, with
                // no solution object.
                ReportConfigurator configurator = new ReportConfigurator(AdxXmlDefTargetReport, pstrCommand, pXmlConfig, null, _reportCtrl, _cfgConfig);

                int iResult = MonitorConfigurator(configurator);

                if (iResult != 2 && iResult != 3)
                {
                    if (log.IsFatalEnabled) { log.Fatal("Error during component configuration !"); }
                    // TRACE
                    _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                    _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                    Config.Exit(Config.CST_ERR_CONFIG, "Error during component configuration !");
                }
            }
            else
            {
                // The published set is read from the host and merged: a file entry replaces the
                // published one of the same id or is added (add), or leaves it out (delete).
                SadFsq fsq = new SadFsq(ServeurProvider.getServeur(AdxXmlDefTargetReport.SelectSingleNode("//component.report.servername").InnerText, _cfgConfig), _cfgConfig);
                XmlDocument xmlCurrent = null;
                // A getadxsols request reads the host's currently published solutions into
                // xmlCurrent.
                _reportCtrl.AdxAdminRequest(AdxXmlDefTargetReport, fsq, _reportCtrl.getXmlRequest(AdxXmlDefTargetReport, "getadxsols"), out xmlCurrent);
                // The connection is used for this single read and closed right away.
                fsq.close();
                XmlDocument xmlPublish = new XmlDocument();
                // The merged set is always sent as a setadxsols request, whether the caller asked
                // to add or to delete.
                xmlPublish.LoadXml("<x3webadmin><request id=\"setadxsols\"><data><solutions/></data></request></x3webadmin>");
                XmlNode xmlSolutions = xmlPublish.SelectSingleNode("/x3webadmin/request/data/solutions");
                foreach (XmlNode xmlCurrentSol in xmlCurrent.SelectNodes("/x3webadmin/reply/data/solutions/solution"))
                {
                    XmlNode xmlPublishSol = pXmlConfig.SelectSingleNode("/x3webadmin/request/data/solutions/solution[@id='" + xmlCurrentSol.Attributes["id"].InnerText + "']");
                    // For example, with A and B published and the file holding B' (the same id as
                    // B) and C, add keeps A, puts B' in place of B, and C is appended below,
                    // giving A, B', C. Delete with a file holding B keeps only A.
                    if (xmlPublishSol == null || pstrCommand != "deladxsols") xmlSolutions.AppendChild(xmlPublish.ImportNode(xmlPublishSol ?? xmlCurrentSol, true));
                }
                // The file's entries drive both the merge and the loop of configurator runs, one
                // run per entry.
                XmlNodeList cloudSolutionsList = pXmlConfig.SelectNodes("/x3webadmin/request/data/solutions/solution");
                foreach (XmlNode xmlNewSol in cloudSolutionsList)
                {
                    // Under add, ids that are not yet published are appended after the host's
                    // entries. Under delete, nothing new is added.
                    if (pstrCommand != "deladxsols" && xmlSolutions.SelectSingleNode("solution[@id='" + xmlNewSol.Attributes["id"].InnerText + "']") == null) xmlSolutions.AppendChild(xmlPublish.ImportNode(xmlNewSol, true));
                }
                foreach (XmlNode solution in cloudSolutionsList)
                {
                    // SolutionName is overwritten on each pass, so after the loop it holds the
                    // last id in the file.
                    SolutionName = solution.Attributes["id"].InnerText;

                    // Each pass sends the complete merged set, together with the solution loaded
                    // from its own host. That requires each id to exist both in the console and on
                    // that host, or loadSolutionFromHost goes to Config.Exit.
                    ReportConfigurator configurator = new ReportConfigurator(AdxXmlDefTargetReport, pstrCommand, xmlPublish, loadSolutionFromHost(), _reportCtrl, _cfgConfig);

                    int iResult = MonitorConfigurator(configurator);

                    if (iResult != 2 && iResult != 3)
                    {
                        if (log.IsFatalEnabled) { log.Fatal("Error during component configuration !"); }
                        // TRACE
                        _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                        _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                        Config.Exit(Config.CST_ERR_CONFIG, "Error during component configuration !");
                    }
                }
            }

            if (log.IsInfoEnabled) { log.Info("X3 Report Server publish succeeded !"); }

            // TRACE
            _cfgConfig.MODULETRACE.info("X3 Report Server publish succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        #endregion

        /// <summary>
        /// Entry point. It hooks assembly resolution, creates a launcher and hands the arguments to
        /// LauncherMain from the base class. Any exception that escapes is written to standard
        /// error with its stack trace, and the process returns 1.
        /// </summary>
        public static int Main(string[] args)
        {
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }
            if (log.IsDebugEnabled) { log.Debug("[args=\"" + args + "\"]"); }

            try
            {
                AppDomain currentDomain = AppDomain.CurrentDomain;
                // The handler is in place before the launcher is created, so assemblies that fail
                // normal binding can still be found in the modules folder.
                currentDomain.AssemblyResolve += new ResolveEventHandler(Launcher.MyResolveEventHandler);
                Thread.GetDomain().AssemblyResolve += new ResolveEventHandler(Launcher.MyResolveEventHandler);

                Launcher myLauncher = new Launcher();

                // The value returned by LauncherMain becomes the process exit code.
                return myLauncher.LauncherMain(args);
            }
            catch (Exception ex)
            {
                System.Console.Error.WriteLine(ex.Message);
                System.Console.Error.WriteLine(ex.StackTrace);
                return 1;
            }
        }

        /// <summary>
        /// Resolves an assembly by its simple name from the modules folder under the application
        /// base directory. It returns null when the file is absent or fails to load, which leaves
        /// the bind failure to the runtime.
        /// </summary>
        public static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            //This handler is called only when the common language runtime tries to bind to the assembly and fails.
            if (log.IsInfoEnabled) { log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); }

            string strInstallDir = AppDomain.CurrentDomain.BaseDirectory;
            Assembly MyAssembly = null;

            string strLoadtingAsmlyName = args.Name;

            // The display name has the form Name, Version=..., Culture=..., PublicKeyToken=...;
            // element 0 of the split is the simple name.
            string[] arrLoadtingAsmlyName = strLoadtingAsmlyName.Split(',');

            // Looking for the assembly from install dir
            string strFileName = strInstallDir + @"\modules\" + arrLoadtingAsmlyName[0] + ".dll";

            if (File.Exists(strFileName))
            {
                try
                {
                    // Load the assembly from the specified path. 					
                    MyAssembly = Assembly.LoadFrom(strFileName);
                }
                catch (Exception ex)
                {
                    if (log.IsFatalEnabled)
                    {
                        // A load error is logged and swallowed, so the handler still returns null
                        // for that name.
                        log.Fatal(ex.Message, ex);
                    }
                }
                // Ignore exception if loading fails and return null pointer. 
            }

            // Return the loaded assembly.
            return MyAssembly;
        }
    }
}
