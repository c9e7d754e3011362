/*
 * Drives solution setup from the command line: switch properties either store parameters (solution
 * name, main host, database host) or, when set, run an operation at once. Most operations call
 * loadTargetSolution to read the target solution XML and settle names and hosts, then
 * loadSolutionFromHost to fetch the solution as registered on its main host. A host component is
 * merged with target values and handed to a configurator run through MonitorConfigurator. Failures
 * are logged to log4net and MODULETRACE and reported through Config.Exit with one of the code
 * constants. Main hooks assembly resolution to a modules folder before LauncherMain runs.
 */
using System;
using System.IO;
using System.Xml;
using System.Collections;
using System.Reflection;

using log4net;

using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.ModulesCommons;
using ZALTALIA = CompatModule.ZALTALIA;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Solution.Configurators;

namespace BeldeLix.Console.Solution
{
	/// <summary>
	/// Operations write each message twice, once to log4net and once to _cfgConfig.MODULETRACE, and
	/// most of them close a run in the trace with a separator line, whether it succeeded or failed.
	/// </summary>
	public class Launcher : CLauncherBase
	{
        /// <summary>
        /// One static logger for the class; log calls here test the level flag first, so the string
        /// concatenation in the message is skipped when that level is off.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Returned by ConfigName and inserted into the error message that initModule logs when
        /// loading the module throws.
        /// </summary>
        private static readonly string CST_MODULE_NAME = "solution";

        /// <summary>
        /// Codes handed to Config.Exit: connection, configuration and file-saving failures mostly
        /// use ERROR_EXIT, missing input uses NO_INPUT, and rejected or conflicting input uses
        /// BAD_INPUT.
        /// </summary>
        private const int ERROR_EXIT = 26;
        private const int NO_INPUT = 69;
        private const int BAD_INPUT = 70;
        /// <summary>
        /// UNKNOWN_OBJECT is used when the target file parses as XML but yields no solution object;
        /// UNKNOWN_SOLUTION is used when the host does not list the solution name.
        /// </summary>
        private const int UNKNOWN_OBJECT = 19;
        private const int UNKNOWN_SOLUTION = 21;
        /// <summary>
        /// Value of createSolutionFromTarget that means the solution was created; configureSolution
        /// passes any other value to Config.Exit as the code.
        /// </summary>
        private const int CST_SOLUTION_CREATED = 0;
        /// <summary>
        /// MonitorConfigurator results counted as success: configureApplication and
        /// configureDatabase accept only CST_OPERATION_SUCCEEDED, while configureMain and both
        /// import passes also accept CST_OPERATION_SUCCEEDED1.
        /// </summary>
        private const int CST_OPERATION_SUCCEEDED = 2;
        private const int CST_OPERATION_SUCCEEDED1 = 3;
		
		/// <summary>
		/// The name and host fields back the switches below; null means the switch was not given,
		/// which loadTargetSolution, loadSolutionFromHost and the Get*List methods test for.
		/// </summary>
		private string _strSolutionName;
		private string _strSolutionLabel;
		private string _strSolutionComment;
		private string _strSolutionMainHost;
		private string _strSolutionDatabaseHost;
		
        /// <summary>
        /// Created by initModule; its CAdxSolutionList and getSolutionList hold the solutions the
        /// console already knows, and loadSolutionFromHost reads and updates them.
        /// </summary>
        private ModuleSolution _moduleSolution=null;
        /// <summary>
        /// Copied from _moduleSolution after moduleInit; the operations below call it or pass it to
        /// configurators, so initModule has to have run before any of them.
        /// </summary>
        private SolutionCtrl _solutionCTRL = null;
		
        public override string ConfigName
        {
        	get { return CST_MODULE_NAME; }
        }
		
        /// <summary>
        /// True only after moduleLoad and moduleInit both succeeded; it stops initModule from
        /// loading the module again, and a failed attempt leaves it false so a later call retries.
        /// </summary>
        private bool _bmoduleInit;
		
		#region Configuration parameters		
		/// <summary>
		/// Parses a semicolon-separated account string such as
		/// host=srv01;user=adm;port=1234;pass=xyz. It connects to that host and checks that the
		/// account has administrator rights. An empty value, a missing host, a failed connection, a
		/// Unix platform or a failed rights check each end in Config.Exit with ERROR_EXIT. On
		/// success nothing is stored, so the switch only validates the account.
		/// </summary>
		[CommandLineSwitch("accountAdmin", "Testing host account")]
        [CommandLineAlias("i")]
        public virtual string HostAccountTestAdmin
        {
            set
            {
                if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
                if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");

                string strhostaccount = value;
                if (strhostaccount != null && strhostaccount.Trim() != "")
                {
                    string host = "";
                    string user = "";
                    string pwd = "";
                    string port = "";

                    // Split on ';' only, so a value containing ';' is cut at that point; empty
                    // tokens from doubled separators match no prefix and are ignored.
                    string[] strTable = strhostaccount.Trim().Split(';');
                    foreach (string token in strTable)
                    {
                        // Tokens are trimmed and matched by prefix ignoring case, so " HOST=srv01
                        // " yields host srv01; the five-character prefix is cut off, unknown
                        // tokens are ignored and a repeated key keeps its last value.
                        if (token.Trim().StartsWith("host=", true, null))
                            host = token.Trim().Substring(5);
                        else if (token.Trim().StartsWith("user=", true, null))
                            user = token.Trim().Substring(5);
                        else if (token.Trim().StartsWith("port=", true, null))
                            port = token.Trim().Substring(5);
                        else if (token.Trim().StartsWith("pass=", true, null))
                        {
                            pwd = token.Trim().Substring(5);

                            // A password already starting with CRYPT: is kept as given; any other
                            // value goes through AdxServeur.cryptPasswd before it is set on the
                            // server object.
                            if (!pwd.StartsWith("CRYPT:"))
                                pwd = AdxServeur.cryptPasswd(pwd);
                        }
                    }

                    // host starts as an empty string, so this branch is taken only when a host=
                    // token had a non-empty value; user, port and password change the server
                    // object only when they were supplied.
                    if (host != null && host != "")
                    {
                        // The server object comes from ServeurProvider by host name, and the
                        // optional setters below are applied to it before AdxAdmin is built on it.
                        Serveur target = Comm.ServeurProvider.getServeur(host, _cfgConfig);
                        if (user != null && user != "")
                            target.setUser(user);
                        if (port != null && port != "")
                            target.setPort(port);
                        if (pwd != null && pwd != "")
                            target.setPwd(pwd);
 
                        Comm.Client.AdxAdmin adxServeur = new Comm.Client.AdxAdmin(target,_cfgConfig);
                        // Only an exact match with CST_RESPONSE_OK counts as connected; any other
                        // returned text is logged and appended to the exit message.
                        string strResult = adxServeur.connect();
                        if (strResult == Comm.Client.AdxServeur.CST_RESPONSE_OK)
                        {
                            if (log.IsInfoEnabled) log.Info("Success connecting Host");
                            if (log.IsInfoEnabled) log.Info(target);

                            _cfgConfig.MODULETRACE.info("Success connecting Host :" + target);
                            // Rights are verified only when the connection reports a non-Unix
                            // platform; a Unix host is closed and reported with ERROR_EXIT instead
                            // of being checked.
                            if (adxServeur.PlateForm == Resources.Configuration.ConfigCST.CST_UNIX)
                            {
                                adxServeur.close();
                                if (log.IsFatalEnabled) log.Fatal("Could not check Administrator rights on Unix");
                                _cfgConfig.MODULETRACE.fatal("Could not check Administrator rights on Unix");
                                Config.Exit(ERROR_EXIT, "Could not check Administrator rights on Unix");
                            }
                            else
                            {
                                //check if we have the good rights
                                strResult = ModuleCtrl.isUserAdmin(adxServeur.AdxSadfsqCli, _cfgConfig);
                                // isUserAdmin runs over the admin connection's AdxSadfsqCli
                                // channel, so it has to happen before close; its returned text
                                // becomes the exit message when the rights check fails.
                                if (strResult != AdxServeur.CST_RESPONSE_OK)
                                {
                                    adxServeur.close();
                                    if (log.IsFatalEnabled) log.Fatal(strResult);
                                    _cfgConfig.MODULETRACE.fatal(strResult);
                                    Config.Exit(ERROR_EXIT, strResult);
                                }
                            }
                            // Success path: the connection is closed and the setter returns
                            // without changing any launcher field.
                            adxServeur.close();
                            return;
                        }
                        else
                        {
                            if (log.IsFatalEnabled) log.Fatal("Error connecting Host");
                            if (log.IsFatalEnabled) log.Fatal(strResult);
                            _cfgConfig.MODULETRACE.fatal("Error connecting Host\r\n" + strResult);
                            Config.Exit(ERROR_EXIT, "Error connecting Host\r\n" + strResult);
                            return;
                        }
                    }
                    else
                    {
                        if (log.IsFatalEnabled) log.Fatal("Null value for Host is not allowed");
                        _cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
                        Config.Exit(ERROR_EXIT, "Null value for host is not allowed");
                        return;
                    }
                }

                // Reached only when the value is null or blank; the message speaks of the host
                // because no token could be read at all.
                if (log.IsFatalEnabled) log.Fatal("Null value for Host is not allowed");
                _cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
                Config.Exit(ERROR_EXIT, "Null value for host is not allowed");
            }
		}
		
		/// <summary>
		/// Plain value switch. Operation switches read it at the moment they run, so its value is
		/// seen only by operations run after it was set; loadTargetSolution fills it from the
		/// target file when it is still empty.
		/// </summary>
		[CommandLineAlias("S")]
        [CommandLineSwitch("solution", "Set working solution")]
        public string SolutionName
        {
            set { _strSolutionName = value; }
            get { return _strSolutionName; }
		}
		
		/// <summary>
		/// Main host. When set, loadTargetSolution forces it onto the target solution and its
		/// application and main runtime components; otherwise it is derived from them.
		/// GetApacheDirList reads it directly.
		/// </summary>
		[CommandLineAlias("H")]
        [CommandLineSwitch("host", "Main host of working solution")]
        public string SolutionMainHost
        {
            set { _strSolutionMainHost = value; }
            get { return _strSolutionMainHost; }
		}
		
		/// <summary>
		/// Database host. It overrides the database component's ServerName in loadTargetSolution
		/// and is the connection target of the SQL and Oracle list switches.
		/// </summary>
		[CommandLineAlias("B")]
        [CommandLineSwitch("dbhost", "Database host of working solution")]
        public string SolutionDatabaseHost
        {
            set { _strSolutionDatabaseHost = value; }
            get { return _strSolutionDatabaseHost; }
		}
		
		/// <summary>
		/// Write-only: the integer is the configuration type passed straight to configureDatabase,
		/// which accepts only 1 to 3.
		/// </summary>
		[CommandLineAlias("D")]
        [CommandLineSwitch("database", "Flag to configure database")]
        public int DatabaseFlag
        {
            set { configureDatabase(value); }
		}
		
		/// <summary>
		/// Write-only flag switches: the assigned bool is ignored, so giving the switch at all,
		/// even with false, runs the operation.
		/// </summary>
		[CommandLineAlias("A")]
        [CommandLineSwitch("application", "Flag to configure application")]
        public bool ApplicationFlag
        {
            set { configureApplication(); }
		}
		
		/// <summary>
		/// Creates the solution on its host from the target file through configureSolution; unlike
		/// the other operations it does not read the solution back from the host.
		/// </summary>
		[CommandLineAlias("C")]
		[CommandLineSwitch("create", "Flag to create the solution from scratch")]
        public bool CreateFlag
        {
            set { configureSolution(); }
		}
		
		/// <summary>
		/// Runs configureMain, which proceeds whatever the main runtime's current status is.
		/// </summary>
		[CommandLineAlias("M")]
        [CommandLineSwitch("main", "Flag to configure main runtime")]
        public bool MainFlag
        {
            set { configureMain(); }
		}
		
		/// <summary>
		/// Parses a semicolon-separated folder import description, fills in defaults and runs
		/// importDossier. String keys are folder, histo, svg, data, index, x3user, x3pwd, dosref
		/// and doscop; nodata, usegrp, nosuperv, modetest and delsvg are flags. A null or blank
		/// value ends with ERROR_EXIT before anything is loaded.
		/// </summary>
		[CommandLineAlias("F")]
        [CommandLineSwitch("folder", "Folder import")]
        public virtual string FolderImport
        {
            set
            {
                if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
                if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");

                string strfolderimport = value;
                if (strfolderimport != null && strfolderimport.Trim() != "")
                {
                    // Defaults used when a key is absent; data and index are replaced below
                    // according to the application version before the tokens are read, so explicit
                    // data= and index= values still win.
                    string foldername = "DEMOFRA";
                    string foldernameHisto = "";
                    string foldernameSVG = "SVG";
                    string foldernameDATA = "400";
                    string foldernameIDX = "200";
                    bool bfoldernameGRP = false;
                    string foldernameX3User = "ADMIN";
                    string foldernameX3Pwd = "";
                    string foldernameDosCop = "";
                    string foldernameDosRef = "";
                    bool bnoData = false;
                    bool bNoSuperV = false;
                    bool bMODETEST = false;
                    bool bDELSVG = false;

                    string[] strTable = strfolderimport.Trim().Split(';');

                    // Both loads run here only to learn the application version; importDossier
                    // loads the target and the host solution again on its own.
                    loadTargetSolution();
                    IAdxSolution adxSolution = loadSolutionFromHost();

                    // Versions beginning with V14, 14, V15, 15 or V5 keep 400 and 200; any other,
                    // for example V12 or V7, switches the defaults to 1100 and 500. The test is a
                    // case-sensitive prefix match, so v15 takes the second branch and V50 the
                    // first.
                    if (adxSolution.ComponentApplication.Version.StartsWith("V14")
                        || adxSolution.ComponentApplication.Version.StartsWith("14")
                        || adxSolution.ComponentApplication.Version.StartsWith("V15")
                        || adxSolution.ComponentApplication.Version.StartsWith("15")
                        || adxSolution.ComponentApplication.Version.StartsWith("V5"))
                    {
                        foldernameDATA = "400";
                        foldernameIDX = "200";
                    }
                    else
                    {
                        foldernameDATA = "1100";
                        foldernameIDX = "500";
                    }

                    // A flag is true only when the whole trimmed token equals key=1 ignoring case,
                    // so nodata=1 gives true while nodata=yes or nodata=true give false. A string
                    // key takes everything after its prefix, which may be empty, so folder= clears
                    // the default folder name.
                    foreach (string token in strTable)
                    {
                        if (token.Trim().StartsWith("folder=", true, null))
                            foldername = token.Trim().Substring(7);
                        else if (token.Trim().StartsWith("histo=", true, null))
                            foldernameHisto = token.Trim().Substring(6);
                        else if (token.Trim().StartsWith("svg=", true, null))
                            foldernameSVG = token.Trim().Substring(4);
                        else if (token.Trim().StartsWith("data=", true, null))
                            foldernameDATA = token.Trim().Substring(5);
                        else if (token.Trim().StartsWith("index=", true, null))
                            foldernameIDX = token.Trim().Substring(6);
                        else if (token.Trim().StartsWith("x3user=", true, null))
                            foldernameX3User = token.Trim().Substring(7);
                        else if (token.Trim().StartsWith("x3pwd=", true, null))
                            foldernameX3Pwd = token.Trim().Substring(6);
                        else if (token.Trim().StartsWith("dosref=", true, null))
                            foldernameDosRef = token.Trim().Substring(7);
                        else if (token.Trim().StartsWith("doscop=", true, null))
                            foldernameDosCop = token.Trim().Substring(7);
                        else if (token.Trim().StartsWith("nodata=", true, null))
                            bnoData = string.Compare(token.Trim(),"nodata=1",true)==0;
                        else if (token.Trim().StartsWith("usegrp=", true, null))
                            bfoldernameGRP = string.Compare(token.Trim(),"usegrp=1",true)==0;
                        else if (token.Trim().StartsWith("nosuperv=", true, null))
                            bNoSuperV = string.Compare(token.Trim(),"nosuperv=1",true)==0;
                        else if (token.Trim().StartsWith("modetest=", true, null))
                            bMODETEST = string.Compare(token.Trim(),"modetest=1",true)==0;
                        else if (token.Trim().StartsWith("delsvg=", true, null))
                            bDELSVG = string.Compare(token.Trim(),"delsvg=1",true)==0;                       
                    }

                    // All fourteen values go to importDossier in its parameter order, dosref
                    // before doscop; empty strings are forwarded as they are.
                    importDossier(foldername, foldernameHisto, foldernameSVG, foldernameDATA, foldernameIDX, 
                        bfoldernameGRP, foldernameX3User, foldernameX3Pwd, foldernameDosRef, foldernameDosCop, 
                        bnoData, bNoSuperV, bMODETEST, bDELSVG);
                    return;
                }

                if (log.IsFatalEnabled) log.Fatal("Null value for folder is not allowed");
                _cfgConfig.MODULETRACE.fatal("Null value for folder is not allowed");
                Config.Exit(ERROR_EXIT, "Null value for folder is not allowed");
            }
		}
		
		/// <summary>
		/// The value is a local file path; GetApacheDirList rewrites that file with the Apache
		/// directories found on the main host given by -H.
		/// </summary>
		[CommandLineSwitch("ApacheDirList", "Dir list of installed Apache Servers")]
        public virtual string ApacheDirList
        {
            set
            {
                GetApacheDirList(value);
            }
		}
		
		/// <summary>
		/// This switch and the next two connect to the database host given by -B and rewrite the
		/// file named by the value with what the controller returns.
		/// </summary>
		[CommandLineSwitch("SQLInstanceList", "Retrieve list of running SQLServer Instance")]
        public virtual string SQLInstanceList
        {
            set
            {
                GetSQLInstanceList(value);
            }
		}
		
		[CommandLineSwitch("SQLClientPathList", "Retrieve list of installed SQLServer client software")]
        public virtual string SQLClientPathList
        {
            set
            {
                GetSQLClientPathList(value);
            }
		}
		
		[CommandLineSwitch("OraHomeList", "Retrieve list of installed Oracle client software")]
        public virtual string OraHomeList
        {
            set
            {
                GetOraHomeList(value);
            }
		}
		
		/// <summary>
		/// These three bool switches ignore their value and each run one check of the target file's
		/// database component through DatabaseConfigurator; no host solution is loaded.
		/// </summary>
		[CommandLineSwitch("VerifSQLNet", "Verification of file SQLNET.ora")]
        public virtual bool VerifSQLNet
        {
            set
            {
                DoVerifSQLNet();
            }
		}
		
		[CommandLineSwitch("VerifORADba", "Verification of DBA Rights")]
        public virtual bool VerifORADba
        {
            set
            {
                DoVerifORADba();
            }
		}
		
		[CommandLineSwitch("VerifOraDBS", "Verification of Dbs directory")]
        public virtual bool VerifOraDBS
        {
            set
            {
                DoVerifOraDBS();
            }
		}
		
		/// <summary>
		/// The value is the port number that DoVerifPort checks for availability on the main
		/// runtime's server.
		/// </summary>
		[CommandLineSwitch("VerifPort", "Verification of sa user")]
        public virtual int VerifPort
        {
            set
            {
                DoVerifPort(value);
            }
		}
		
		[CommandLineSwitch("VerifSA", "Verification of sa user")]
        public virtual bool VerifSA
        {
            set
            {
                DoVerifSA();
            }
		}
		#endregion Parameters
		
        /// <summary>
        /// Writes a banner to the module trace and loads the module; it returns 0 whatever
        /// initModule reports, so a failed load shows up only in the log4net error output.
        /// </summary>
        public override int Init(string[] cmdLine)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[cmdLine=\"" + cmdLine + "\"]");

            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
            _cfgConfig.MODULETRACE.info("Contoso Solution setup " + DateTime.Now.ToString());
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

            initModule();

            return 0;
        }
		
        /// <summary>
        /// Loads and initialises ModuleSolution once, against a new CVirtualConsole, and captures
        /// its SolutionCtrl; exceptions are logged and turned into a false result. When the module
        /// is already initialised nothing is redone and boperation keeps its initial false, which
        /// is what is returned.
        /// </summary>
        public bool initModule()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            bool boperation = false;
            if (!_bmoduleInit)
            {
                try
                {
                    CVirtualConsole virtualConsole = new CVirtualConsole();
                    _moduleSolution = new ModuleSolution();

					// moduleInit is attempted only when moduleLoad succeeded; _solutionCTRL is
					// copied even when moduleInit returns false, but _bmoduleInit then stays
					// false.
					boperation = _moduleSolution.moduleLoad();
					if(boperation)
					{
	                    boperation = _moduleSolution.moduleInit(virtualConsole);
	                    
                        _solutionCTRL = _moduleSolution.SolutionCtrl;
					}

                }
                catch(Exception moduleInitException)
                {
                    // An exception from load or init leaves any objects created so far in place;
                    // only the flag records the failure.
                    boperation = false;
                    if (log.IsErrorEnabled) log.Error(string.Format("Could not load module {0}",CST_MODULE_NAME));
                    if (log.IsErrorEnabled) log.Error(moduleInitException);
                }
                _bmoduleInit = boperation;
            }

            return boperation;
        }		
		
		#region Configuration operations
        /// <summary>
        /// Configures the application component of an existing solution. It requires the component
        /// in the target file, loads the solution from its host and refuses unless the host's
        /// component is still IDLE. It then runs SrvApplication on a merged copy and checks the
        /// result code.
        /// </summary>
        public void configureApplication()
		{
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Application configuration process");

			// The target file must carry an application component because its keys supply the
			// values merged below.
			loadTargetSolution();
            if (base.AdxSolTargetSolution.ComponentApplication == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Application component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Application component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Application component, Target solution file is incomplete !");
			}

			IAdxSolution adxSolution = loadSolutionFromHost();
            // The host's status decides whether configuration may run; an application that is not
            // IDLE ends with BAD_INPUT.
            if (adxSolution.ComponentApplication.Status != CAdxComponentStatus.IDLE)
            {
                if (log.IsFatalEnabled) log.Fatal("Application component already configured !");
                _cfgConfig.MODULETRACE.fatal("Application component already configured !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Application component already configured !");
			}
			
			if (log.IsInfoEnabled) log.Info("Creating Application configurator.");
            _cfgConfig.MODULETRACE.info("Creating Application configurator.");
            CAdxComponent cmpMerged = null;
			
            // The host component is turned into its XML values and rebuilt as a CAdxComponent,
            // whose Type is then set from the host component; the overlay and toXml below work on
            // this rebuilt object.
            XmlDocument xmlvalues = _solutionCTRL.getXmlValueFromComponent(adxSolution.ComponentApplication);
            cmpMerged = (CAdxComponent)_solutionCTRL.getComponentFromXmlValue(xmlvalues);	
			cmpMerged.Type = adxSolution.ComponentApplication.Type;

            // Overlay rule: each target key outside component.application.* replaces the host
            // value, while keys under that prefix keep what the host has. For example, a target
            // application.http.apachedir replaces the host's value, but any target
            // component.application.* key is skipped.
            foreach (string keys in base.AdxSolTargetSolution.ComponentApplication.dictionnaryKeys())
            {
                if (!keys.StartsWith("component.application."))
                    cmpMerged[keys] = base.AdxSolTargetSolution.ComponentApplication.dictionnaryGet(keys);
            }

            // SrvApplication gets the merged application XML, the host's main runtime XML and the
            // single argument /valfil, together with the shared controller and configuration.
            CompatModule.ZALTALIA.SrvApplication cAppli = new CompatModule.ZALTALIA.SrvApplication(adxSolution, cmpMerged.toXml(), adxSolution.ComponentRuntimeMain.toXml(),new string[] {"/valfil"}, _solutionCTRL, _cfgConfig);                

            int nResult = MonitorConfigurator(cAppli);

            // Only CST_OPERATION_SUCCEEDED is accepted here; CST_OPERATION_SUCCEEDED1 is reported
            // as an error for the application.
            if (nResult != CST_OPERATION_SUCCEEDED)
            {
                if (log.IsFatalEnabled) log.Fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Error during component configuration !");
            }

            if (log.IsInfoEnabled) log.Info("Application configuration succeeded !");
            _cfgConfig.MODULETRACE.info("Application configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
		}

        /// <summary>
        /// Configures the database component with the type from the -D switch. The checks mirror
        /// configureApplication; then three passwords are processed, and a manually configured
        /// database is restricted to type 1 with a local script path.
        /// </summary>
        public void configureDatabase(int pnConfigureType)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pnConfigureType=\"" + pnConfigureType + "\"]");

            string strSQLScriptPath = null;

            _cfgConfig.MODULETRACE.info("Starting Database configuration process");

            // Range check first, before any file or host access: 1, 2 and 3 pass, while 0 or 4 end
            // with BAD_INPUT.
            if(pnConfigureType<1 || pnConfigureType> 3)
            {
                if (log.IsFatalEnabled) log.Fatal("Wrong database configuration type ! - " + pnConfigureType);
                _cfgConfig.MODULETRACE.fatal("Wrong database configuration type ! - " + pnConfigureType);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Wrong database configuration type ! - " + pnConfigureType);
            }

            loadTargetSolution();

            // The target file must carry a database component, since its keys are merged below.
            if (base.AdxSolTargetSolution.ComponentDatabase == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database component, Target solution file is incomplete !");
            }

            // As for the application, the host's database component must still be IDLE, otherwise
            // BAD_INPUT.
            IAdxSolution adxSolution = loadSolutionFromHost();
            if (adxSolution.ComponentDatabase.Status != CAdxComponentStatus.IDLE)
            {
                if (log.IsFatalEnabled) log.Fatal("Database component already configured !");
                _cfgConfig.MODULETRACE.fatal("Database component already configured !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Database component already configured !");
            }

            if (log.IsInfoEnabled) log.Info("Creating database configurator.");
            _cfgConfig.MODULETRACE.info("Creating database configurator.");
            CAdxComponent cmpMerged = null;
            
            // Same rebuild-and-overlay as configureApplication, with component.database.* keys
            // kept from the host.
            XmlDocument xmlvalues = _solutionCTRL.getXmlValueFromComponent(adxSolution.ComponentDatabase);
            cmpMerged = (CAdxComponent)_solutionCTRL.getComponentFromXmlValue(xmlvalues);
			cmpMerged.Type = adxSolution.ComponentDatabase.Type;

			foreach(string keys in base.AdxSolTargetSolution.ComponentDatabase.dictionnaryKeys())
			{
                if (!keys.StartsWith("component.database."))
                {
                    // A target sqlinternalpwd, sqlsystempwd or orainternalpwd without the CRYPT:
                    // prefix goes through cryptPasswd; one that already has the prefix is copied
                    // as given, like every other key.
                    if (keys == "database.software.sqlinternalpwd" && !base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet(keys).StartsWith("CRYPT:"))
                        cmpMerged[keys] = AdxServeur.cryptPasswd(base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet(keys));
                    else if (keys == "database.software.sqlsystempwd" && !base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet(keys).StartsWith("CRYPT:"))
                        cmpMerged[keys] = AdxServeur.cryptPasswd(base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet(keys));
                    else if (keys == "database.software.orainternalpwd" && !base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet(keys).StartsWith("CRYPT:"))
                        cmpMerged[keys] = AdxServeur.cryptPasswd(base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet(keys));
                    else
                        cmpMerged[keys] = base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet(keys);
                }
			}

            // A missing manualconf key is filled with bool.FalseString, the text False, so the
            // test below finds a value.
            if (!cmpMerged.dictionnaryContainsKey("component.database.manualconf"))
            {
                cmpMerged["component.database.manualconf"] = bool.FalseString;
            }
            // Compared upper-cased, so True, TRUE and true all mark a manual configuration; any
            // other text, including yes, counts as automatic.
            if (cmpMerged["component.database.manualconf"].ToUpper() == "TRUE")
            {
                if (log.IsInfoEnabled) log.Info("Manual database detectded !");
                _cfgConfig.MODULETRACE.info("Manual database detectded !");

                // A manual database allows only type 1; types 2 and 3 end with BAD_INPUT.
                if (pnConfigureType != 1)
                {
                    if (log.IsFatalEnabled) log.Fatal("Operation not permitted on manually configured database !");
                    _cfgConfig.MODULETRACE.fatal("Operation not permitted on manually configured database !");
                    _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                    Config.Exit(BAD_INPUT, "Operation not permitted on manually configured database !");
                }

                // The script path is read from the target file rather than the merged component
                // and defaults to c:\temp\database; for an automatic database it stays null.
                if (base.AdxSolTargetSolution.ComponentDatabase.dictionnaryContainsKey("component.database.localscriptpath"))
                    strSQLScriptPath = base.AdxSolTargetSolution.ComponentDatabase.dictionnaryGet("component.database.localscriptpath");
                else
                    strSQLScriptPath = "c:\\temp\\database";
            }

            // This constructor takes the host solution, merged XML, type, script path, controller
            // and configuration; the Verif* methods use a shorter one built from the target
            // component alone.
            DatabaseConfigurator cDatabase = new Configurators.DatabaseConfigurator(adxSolution, cmpMerged.toXml(), pnConfigureType, strSQLScriptPath, _solutionCTRL, _cfgConfig);
            int nResult = MonitorConfigurator(cDatabase);
            // Only CST_OPERATION_SUCCEEDED counts as success for the database.
            if (nResult != CST_OPERATION_SUCCEEDED)
            {
                if (log.IsFatalEnabled) log.Fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.fatal("Error during component configuration !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Error during component configuration !");
            }

            if (log.IsInfoEnabled) log.Info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

        }

        /// <summary>
        /// Configures the main runtime: it requires the component in the target file, loads the
        /// host solution, overlays target keys outside component.runtime.* and runs SrvRuntime with
        /// /MAIN.
        /// </summary>
        public void configureMain()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Main Runtime configuration process");

            loadTargetSolution();

            if (base.AdxSolTargetSolution.ComponentRuntimeMain == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Main Runtime component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Main Runtime component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Main Runtime component, Target solution file is incomplete !");
            }

            // Unlike the application and database operations, there is no IDLE check, so this
            // proceeds whatever the runtime's status on the host is.
            IAdxSolution adxSolution = loadSolutionFromHost();

            if (log.IsInfoEnabled) log.Info("Creating runtime configurator.");
            _cfgConfig.MODULETRACE.info("Creating runtime configurator.");
            CAdxComponent cmpMerged = null;

            XmlDocument xmlvalues = _solutionCTRL.getXmlValueFromComponent(adxSolution.ComponentRuntimeMain);
            cmpMerged = (CAdxComponent)_solutionCTRL.getComponentFromXmlValue(xmlvalues);
            cmpMerged.Type = adxSolution.ComponentRuntimeMain.Type;

            foreach (string keys in base.AdxSolTargetSolution.ComponentRuntimeMain.dictionnaryKeys())
            {
                if (!keys.StartsWith("component.runtime."))
                {
                    // The service password is processed only when present, non-blank and not
                    // already prefixed CRYPT:; a null or whitespace value is copied as given, so
                    // an empty password stays empty.
                    if (keys == "runtime.login.adxservicepwd" && base.AdxSolTargetSolution.ComponentRuntimeMain.dictionnaryGet(keys) != null 
                        && base.AdxSolTargetSolution.ComponentRuntimeMain.dictionnaryGet(keys).Trim() != ""
                        && !base.AdxSolTargetSolution.ComponentRuntimeMain.dictionnaryGet(keys).StartsWith("CRYPT:"))
                        cmpMerged[keys] = AdxServeur.cryptPasswd(base.AdxSolTargetSolution.ComponentRuntimeMain.dictionnaryGet(keys));
                    else
                        cmpMerged[keys] = base.AdxSolTargetSolution.ComponentRuntimeMain.dictionnaryGet(keys);
                }
            }

            // SrvRuntime gets only the merged runtime XML and /MAIN, with no application XML.
            CompatModule.ZALTALIA.SrvRuntime cRuntime = new CompatModule.ZALTALIA.SrvRuntime(adxSolution, cmpMerged.toXml(), new string[] { "/MAIN" }, _solutionCTRL, _cfgConfig);
			
			int nResult = MonitorConfigurator(cRuntime);
			// Either success code is accepted for the runtime.
			if(nResult != CST_OPERATION_SUCCEEDED && nResult != CST_OPERATION_SUCCEEDED1)
			{
				if(log.IsFatalEnabled)log.Fatal("Error during component configuration !");
				_cfgConfig.MODULETRACE.fatal("Error during component configuration !");
				_cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Error during component configuration !");
			}
			
			if(log.IsInfoEnabled)log.Info("Main runtime configuration succeeded !");
			_cfgConfig.MODULETRACE.info("Main runtime configuration succeeded !");
			_cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
			
        }
		
        /// <summary>
        /// Imports a folder into a fully configured solution by running SrvApplication with a list
        /// of flags followed by positional values. When a histo name is given, a second run imports
        /// it with /VIEW. Each run must return one of the two success codes.
        /// </summary>
        public void importDossier(string pstrFldName, string pstrFldHistoName, string pstrSvgName, string pstrSizDat, string pstrSizIdx,
            bool pbUseGrp, string pstrAdxUsr, string pstrAdxPwd, string pstrDosRef, string pstrDosCop, bool pbNodata, bool pbNoSuperV
            , bool pbModeTest , bool pbDelSvg )
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Folder import process");

            loadTargetSolution();

            // Loaded again here even when called from FolderImport, so the status check below sees
            // the host state at this point.
            IAdxSolution adxSolution = loadSolutionFromHost();
           
            // Solution must be configured
            if (adxSolution.ComponentRuntimeMain.Status != CAdxComponentStatus.ACTIVE
                || adxSolution.ComponentDatabase.Status != CAdxComponentStatus.ACTIVE
                || adxSolution.ComponentApplication.Status != CAdxComponentStatus.ACTIVE)
            {
                if (log.IsFatalEnabled) log.Fatal("Solution must be configured !");
                _cfgConfig.MODULETRACE.fatal("Solution must be configured !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Solution must be configured !");
            }
            
            if (log.IsInfoEnabled) log.Info("Creating runtime configurator.");
            _cfgConfig.MODULETRACE.info("Creating runtime configurator.");         
            // Argument order matters: optional flags come first, then thirteen positional values.
            ArrayList args = new ArrayList();
            
            // Boolean.Parse accepts only True or False ignoring case and throws on null or any
            // other text, so the host's database component needs a valid manualconf value here.
            if(Boolean.Parse( adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
                args.Add("/M");

            args.Add("/IMPFLD");
            if (pbNodata)
                args.Add("/NOSVGDATA");
            if (pbModeTest)
                args.Add("/MODETEST");
            if(pbNoSuperV)
                args.Add("/NOSUPERV");
            // /HISTO only signals that a history folder follows; the histo name itself is the
            // twelfth positional value.
            if (pstrFldHistoName != null && pstrFldHistoName != "")
                args.Add("/HISTO");
            
            // Worked example with FolderImport defaults, an automatic database, no flags and
            // folder=TEST on a V15 application: /IMPFLD, TEST, SVG, False, 400, 200, 1, ADMIN,
            // empty password, empty dosref, empty doscop, TEST, empty histo, False.
            args.Add(pstrFldName);
            args.Add(pstrSvgName);
            args.Add("False");
            args.Add(pstrSizDat);
            args.Add(pstrSizIdx);
            // The group choice is sent as 2 when usegrp=1 was given and 1 otherwise.
            args.Add(pbUseGrp ? "2" : "1");
            args.Add(pstrAdxUsr);
            args.Add(pstrAdxPwd);
            args.Add(pstrDosRef);
            args.Add(pstrDosCop);
            args.Add(pstrFldName);
            args.Add(pstrFldHistoName);
           
            // bool.ToString gives True or False, the same spelling as the fixed False value above.
            args.Add(pbDelSvg.ToString());
            
            // Only strings, or nulls from null parameters, were added, so the array returned by
            // ToArray can be cast to string[].
            string[] cmdLines = (string[])args.ToArray(typeof(string));

            // Unlike configureApplication, the host's application and runtime XML are passed
            // unchanged; an import merges no target values.
            CompatModule.ZALTALIA.SrvApplication cAppli = new CompatModule.ZALTALIA.SrvApplication(adxSolution, adxSolution.ComponentApplication.toXml(), adxSolution.ComponentRuntimeMain.toXml(),cmdLines, _solutionCTRL, _cfgConfig);

            int nResult = MonitorConfigurator(cAppli);

            // Both success codes are accepted for each import pass.
            if (nResult != CST_OPERATION_SUCCEEDED && nResult != CST_OPERATION_SUCCEEDED1)
            {
                if (log.IsFatalEnabled) log.Fatal("Error during folder import !");
                _cfgConfig.MODULETRACE.fatal("Error during folder import !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Error during folder import !");
            }

            //Import Historique
            if (pstrFldHistoName != null && pstrFldHistoName != "")
            {
                // The same list is reused for the history pass, so it is cleared first; /NOSUPERV
                // and /HISTO are not added on this pass.
                args.Clear();

                if(Boolean.Parse( adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
                    args.Add("/M");

                args.Add("/IMPFLD");
                if (pbNodata)
                    args.Add("/NOSVGDATA");
                if (pbModeTest)
                    args.Add("/MODETEST");

                // After /VIEW the histo name takes the first positional slot, the main folder name
                // stays eleventh and the twelfth is empty, where the first pass had the histo name
                // there.
                args.Add("/VIEW");
                args.Add(pstrFldHistoName);
                args.Add(pstrSvgName);
                args.Add("False");
                args.Add(pstrSizDat);
                args.Add(pstrSizIdx);
                args.Add(pbUseGrp ? "2" : "1");
                args.Add(pstrAdxUsr);
                args.Add(pstrAdxPwd);
                args.Add(pstrDosRef);
                args.Add(pstrDosCop);
                args.Add(pstrFldName);
                args.Add("");

                args.Add(pbDelSvg.ToString());

                cmdLines = (string[])args.ToArray(typeof(string));

                CompatModule.ZALTALIA.SrvApplication cAppliHisto = new CompatModule.ZALTALIA.SrvApplication(adxSolution, adxSolution.ComponentApplication.toXml(), adxSolution.ComponentRuntimeMain.toXml(),cmdLines, _solutionCTRL, _cfgConfig);

                nResult = MonitorConfigurator(cAppliHisto);

                if (nResult != CST_OPERATION_SUCCEEDED && nResult != CST_OPERATION_SUCCEEDED1)
                {
                    if (log.IsFatalEnabled) log.Fatal("Error during folder import !");
                    _cfgConfig.MODULETRACE.fatal("Error during folder import !");
                    _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                    Config.Exit(ERROR_EXIT, "Error during folder import !");
                }
            }

            if (log.IsInfoEnabled) log.Info("Folder import succeeded !");
            _cfgConfig.MODULETRACE.info("Folder import succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        } 

        /// <summary>
        /// Creates the solution on its host straight from the target file; all three components
        /// must be present, and the controller's return code decides the outcome.
        /// </summary>
        public void configureSolution()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Solution creation process");

            loadTargetSolution();

            // Application, database and main runtime must all be in the target file, otherwise
            // NO_INPUT.
            if (base.AdxSolTargetSolution.ComponentRuntimeMain == null || base.AdxSolTargetSolution.ComponentApplication == null || base.AdxSolTargetSolution.ComponentDatabase == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing component, Target solution file is incomplete !");
            }

			// Only CST_SOLUTION_CREATED counts as success; any other value is passed unchanged as
			// the Config.Exit code, so the caller sees the controller's own code.
			int nResult = _solutionCTRL.createSolutionFromTarget(base.AdxSolTargetSolution);
            if (nResult == CST_SOLUTION_CREATED)
            {
                if (log.IsInfoEnabled) log.Info("Solution " + base.AdxSolTargetSolution.Name + " created on host " + base.AdxSolTargetSolution.Server);
                _cfgConfig.MODULETRACE.info("Solution " + base.AdxSolTargetSolution.Name + " created on host " + base.AdxSolTargetSolution.Server);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
                return;
            }
            else
            {
                if (log.IsFatalEnabled) log.Fatal("Solution " + base.AdxSolTargetSolution.Name + " not created on host " + base.AdxSolTargetSolution.Server);
                _cfgConfig.MODULETRACE.fatal("Solution " + base.AdxSolTargetSolution.Name + " not created on host " + base.AdxSolTargetSolution.Server);
                _cfgConfig.MODULETRACE.fatal("---------------------------------------------------------------------");

                Config.Exit(nResult, "Solution " + base.AdxSolTargetSolution.Name + " not created on host " + base.AdxSolTargetSolution.Server);                
            }
        }

        /// <summary>
        /// Checks the target file's database component with verifOraNTS after loadTargetSolution;
        /// no host solution is loaded. DoVerifORADba, DoVerifOraDBS and DoVerifSA follow the same
        /// steps with their own check.
        /// </summary>
        public void DoVerifSQLNet()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Database configuration process");


            //load target solution
            loadTargetSolution();

            if (base.AdxSolTargetSolution.ComponentDatabase == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database component, Target solution file is incomplete !");
            }

            if (log.IsInfoEnabled) log.Info("Creating database configurator.");
            _cfgConfig.MODULETRACE.info("Creating database configurator.");

            // The configurator is built from the target component's XML, with database host and
            // values as loadTargetSolution left them.
            DatabaseConfigurator cDatabase = new Configurators.DatabaseConfigurator(base.AdxSolTargetSolution.ComponentDatabase.toXml(), _solutionCTRL, _cfgConfig);
            string strResult = cDatabase.verifOraNTS();
            // Success is only the exact lowercase text ok; any other result, OK included, is
            // reported as an internal error without its own text.
            if (strResult != "ok")
            {
                if (log.IsFatalEnabled) log.Fatal("Internal error !");
                _cfgConfig.MODULETRACE.fatal("Internal error !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Internal error !");
            }

            if (log.IsInfoEnabled) log.Info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// Same flow as DoVerifSQLNet, calling verifOraDBA.
        /// </summary>
        public void DoVerifORADba()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Database configuration process");


            //load target solution
            loadTargetSolution();
            
            if (base.AdxSolTargetSolution.ComponentDatabase == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database component, Target solution file is incomplete !");
            }

            if (log.IsInfoEnabled) log.Info("Creating database configurator.");
            _cfgConfig.MODULETRACE.info("Creating database configurator.");

            DatabaseConfigurator cDatabase = new Configurators.DatabaseConfigurator(base.AdxSolTargetSolution.ComponentDatabase.toXml(), _solutionCTRL, _cfgConfig);
            string strResult = cDatabase.verifOraDBA();
            if (strResult != "ok")
            {
                if (log.IsFatalEnabled) log.Fatal("Internal error !");
                _cfgConfig.MODULETRACE.fatal("Internal error !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Internal error !");
            }

            if (log.IsInfoEnabled) log.Info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }
        
        /// <summary>
        /// Same flow as DoVerifSQLNet, calling verifOraDBS.
        /// </summary>
        public void DoVerifOraDBS()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Database configuration process");


            //load target solution
            loadTargetSolution();
            
            if (base.AdxSolTargetSolution.ComponentDatabase == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database component, Target solution file is incomplete !");
            }

            if (log.IsInfoEnabled) log.Info("Creating database configurator.");
            _cfgConfig.MODULETRACE.info("Creating database configurator.");

            DatabaseConfigurator cDatabase = new Configurators.DatabaseConfigurator(base.AdxSolTargetSolution.ComponentDatabase.toXml(), _solutionCTRL, _cfgConfig);
            string strResult = cDatabase.verifOraDBS();
            if (strResult != "ok")
            {
                if (log.IsFatalEnabled) log.Fatal("Internal error !");
                _cfgConfig.MODULETRACE.fatal("Internal error !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Internal error !");
            }

            if (log.IsInfoEnabled) log.Info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// Same flow as DoVerifSQLNet, calling verifSA.
        /// </summary>
        public void DoVerifSA()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Database configuration process");


            //load target solution
            loadTargetSolution();
            
            if (base.AdxSolTargetSolution.ComponentDatabase == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database component, Target solution file is incomplete !");
            }

            if (log.IsInfoEnabled) log.Info("Creating database configurator.");
            _cfgConfig.MODULETRACE.info("Creating database configurator.");

            DatabaseConfigurator cDatabase = new Configurators.DatabaseConfigurator(base.AdxSolTargetSolution.ComponentDatabase.toXml(), _solutionCTRL, _cfgConfig);
            string strResult = cDatabase.verifSA();
            if (strResult != "ok")
            {
                if (log.IsFatalEnabled) log.Fatal("Internal error !");
                _cfgConfig.MODULETRACE.fatal("Internal error !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, "Internal error !");
            }

            if (log.IsInfoEnabled) log.Info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("Database configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// Checks that a port is free for the main runtime: the port goes as its decimal text, and
        /// the server object is looked up from the runtime component's ServerName, which
        /// loadTargetSolution filled from -H or the target file.
        /// </summary>
        public void DoVerifPort(int pnPort)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            _cfgConfig.MODULETRACE.info("Starting Database configuration process");


            //load target solution
            loadTargetSolution();

            if (base.AdxSolTargetSolution.ComponentRuntimeMain == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Main Runtime component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Main Runtime component, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Main Runtime component, Target solution file is incomplete !");
            }

            // The controller gets the port text, the runtime component and the server object, and
            // returns CST_RESPONSE_OK or a message that becomes the exit text.
            string strResult = _solutionCTRL.verifRuntimePortAvailable(pnPort.ToString(), base.AdxSolTargetSolution.ComponentRuntimeMain, Comm.ServeurProvider.getServeur(base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName, _cfgConfig));

            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult);
            }

            if (log.IsInfoEnabled) log.Info("Main Runtime configuration succeeded !");
            _cfgConfig.MODULETRACE.info("Main Runtime configuration succeeded !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// Writes the Apache directories of the main host into pstrFileDest as key;value lines. It
        /// reads only -H, not the target file, so SolutionMainHost has to be set before this switch
        /// runs.
        /// </summary>
        public void GetApacheDirList(string pstrFileDest)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            string strResult = null;

            Hashtable lstDirList = new Hashtable();

            _cfgConfig.MODULETRACE.info("Starting Parameter Helper process for parameter application.http.apachedir");

            // A null host stops with NO_INPUT; an empty string passes this test and is handed to
            // getServeur.
            if (SolutionMainHost == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Main host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Main host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Main host of working solution, Target solution file is incomplete !");
            }


            // A SadFsq client is opened directly on the host's server object, without the AdxAdmin
            // connection used elsewhere.
            Serveur target = Comm.ServeurProvider.getServeur(SolutionMainHost, _cfgConfig);
            SadFsq sadfsqCli = new SadFsq(target, _cfgConfig);
            strResult = sadfsqCli.connect();
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not connect to host ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nCould not connect to host ! - " + target.getHostName());
            }
            // ApachedirList fills lstDirList in place and returns a status text; the file is
            // written only when that status is OK.
            strResult = _solutionCTRL.ApachedirList(sadfsqCli, lstDirList, _cfgConfig);
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nan error occurred during the values retrieving ! - " + target.getHostName());
            }

            try
            {
                // The file is deleted first because entries are appended one at a time;
                // File.Delete does not fail when the file is absent. With an empty result the old
                // file is removed and no new one is created.
                File.Delete(pstrFileDest);
                foreach (string key in lstDirList.Keys)
                {
                    // Hashtable order is unspecified, so line order can differ between runs; each
                    // line is key, a semicolon, the value and CRLF.
                    File.AppendAllText(pstrFileDest, key + ";" + lstDirList[key] + "\r\n");
                }
            }
            catch (Exception e)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during result file saving ! ");
                if (log.IsFatalEnabled) log.Fatal(e);
                _cfgConfig.MODULETRACE.fatal("an error occurred during result file saving !");
                _cfgConfig.MODULETRACE.fatal(e);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, e.Message + "\r\naan error occurred during result file saving !");
            }

            if (log.IsInfoEnabled) log.Info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }

        /// <summary>
        /// Same pattern as GetApacheDirList against the database host from -B, writing one instance
        /// name per line in the order the controller added them.
        /// </summary>
        public void GetSQLInstanceList(string pstrFileDest)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            string strResult = null;

            ArrayList lstInstanceList = new ArrayList();

            _cfgConfig.MODULETRACE.info("Starting Parameter Helper process for parameter database.adonix.sqlinstance");

            if (SolutionDatabaseHost == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database host of working solution, Target solution file is incomplete !");
            }


            Serveur target = Comm.ServeurProvider.getServeur(SolutionDatabaseHost, _cfgConfig);
            SadFsq sadfsqCli = new SadFsq(target, _cfgConfig);
            strResult = sadfsqCli.connect();
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not connect to host ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nCould not connect to host ! - " + target.getHostName());
            }
            strResult = _solutionCTRL.SQLInstanceList(sadfsqCli, lstInstanceList, _cfgConfig);
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nan error occurred during the values retrieving ! - " + target.getHostName());
            }

            try
            {
                File.Delete(pstrFileDest);
                foreach (string key in lstInstanceList)
                {
                    File.AppendAllText(pstrFileDest, key + "\r\n");
                }
            }
            catch (Exception e)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during result file saving ! ");
                if (log.IsFatalEnabled) log.Fatal(e);
                _cfgConfig.MODULETRACE.fatal("an error occurred during result file saving !");
                _cfgConfig.MODULETRACE.fatal(e);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, e.Message + "\r\naan error occurred during result file saving !");
            }

            if (log.IsInfoEnabled) log.Info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }
        /// <summary>
        /// Same pattern against the database host, writing key;value lines filled by SqlClientPath.
        /// </summary>
        public void GetSQLClientPathList(string pstrFileDest)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            string strResult = null;

            Hashtable lstClientPath = new Hashtable();

            _cfgConfig.MODULETRACE.info("Starting Parameter Helper process for parameter database.software.dbhome");

            if (SolutionDatabaseHost == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database host of working solution, Target solution file is incomplete !");
            }


            Serveur target = Comm.ServeurProvider.getServeur(SolutionDatabaseHost, _cfgConfig);
            SadFsq sadfsqCli = new SadFsq(target, _cfgConfig);
            strResult = sadfsqCli.connect();
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not connect to host ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nCould not connect to host ! - " + target.getHostName());
            }
            strResult = _solutionCTRL.SqlClientPath(sadfsqCli, lstClientPath, _cfgConfig);
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nan error occurred during the values retrieving ! - " + target.getHostName());
            }

            try
            {
                File.Delete(pstrFileDest);
                foreach (string key in lstClientPath.Keys)
                {
                    File.AppendAllText(pstrFileDest, key + ";" + lstClientPath[key] + "\r\n");
                }
            }
            catch (Exception e)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during result file saving ! ");
                if (log.IsFatalEnabled) log.Fatal(e);
                _cfgConfig.MODULETRACE.fatal("an error occurred during result file saving !");
                _cfgConfig.MODULETRACE.fatal(e);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, e.Message + "\r\naan error occurred during result file saving !");
            }

            if (log.IsInfoEnabled) log.Info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }
        /// <summary>
        /// Same as GetSQLClientPathList, with the table filled by OracleHomeList.
        /// </summary>
        public void GetOraHomeList(string pstrFileDest)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            string strResult = null;

            Hashtable lstClientPath = new Hashtable();

            _cfgConfig.MODULETRACE.info("Starting Parameter Helper process for parameter database.software.dbhome");

            if (SolutionDatabaseHost == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Missing Database host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.fatal("Missing Database host of working solution, Target solution file is incomplete !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Missing Database host of working solution, Target solution file is incomplete !");
            }


            Serveur target = Comm.ServeurProvider.getServeur(SolutionDatabaseHost, _cfgConfig);
            SadFsq sadfsqCli = new SadFsq(target, _cfgConfig);
            strResult = sadfsqCli.connect();
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not connect to host ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nCould not connect to host ! - " + target.getHostName());
            }
            strResult = _solutionCTRL.OracleHomeList(sadfsqCli, lstClientPath, _cfgConfig);
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("an error occurred during the values retrieving ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nan error occurred during the values retrieving ! - " + target.getHostName());
            }

            try
            {
                File.Delete(pstrFileDest);
                foreach (string key in lstClientPath.Keys)
                {
                    File.AppendAllText(pstrFileDest, key + ";" + lstClientPath[key] + "\r\n");
                }
            }
            catch (Exception e)
            {
                if (log.IsFatalEnabled) log.Fatal("an error occurred during result file saving ! ");
                if (log.IsFatalEnabled) log.Fatal(e);
                _cfgConfig.MODULETRACE.fatal("an error occurred during result file saving !");
                _cfgConfig.MODULETRACE.fatal(e);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, e.Message + "\r\naan error occurred during result file saving !");
            }

            if (log.IsInfoEnabled) log.Info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("Parameters retrieving ended with success !");
            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        }
		#endregion Configuration operations
		#region Utility Functions
		
		/// <summary>
		/// Returns the solution as registered on the main host and records it in the console's
		/// solution list. It picks or builds a local object, checks host and config path against
		/// the target, connects with AdxAdmin and confirms the host knows the solution under the
		/// same path. It then saves the console list and downloads and parses solution.xml. Callers
		/// run loadTargetSolution first, which sets SolutionName, SolutionMainHost and
		/// base.AdxSolTargetSolution.
		/// </summary>
		public IAdxSolution loadSolutionFromHost()
		{
			// nullOrValue serves as the emptiness test for names and hosts here and in
			// loadTargetSolution; a null result means no usable value.
			if(_solutionCTRL.nullOrValue(SolutionName) == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Solution name not provided !");
                _cfgConfig.MODULETRACE.fatal("Solution name not provided !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Solution name not provided !");
			}
			
			IAdxSolution createSolution = null;
			
			
			// Three ways to a starting object: the console's existing entry, a new one from the
			// target file when a main host is known, or NO_INPUT.
			if(_moduleSolution.CAdxSolutionList.Contains(SolutionName) == true)
			{
				if(log.IsInfoEnabled)log.Info("Solution already exist in console. ");
				_cfgConfig.MODULETRACE.info("Solution already exist in console. ");

                createSolution = (IAdxSolution)_moduleSolution.CAdxSolutionList[SolutionName];	
				
				// Hosts are compared by full host name, so a short and a fully qualified name for
				// the same machine count as equal.
				if(SolutionMainHost != null && Serveur.getFullHostName(SolutionMainHost, _cfgConfig) != Serveur.getFullHostName(createSolution.Server, _cfgConfig))
                {
                    // On a host mismatch the existing entry is replaced only when the module's
                    // force-import parameter is YES, ON or TRUE in any case; a missing parameter
                    // gives null and counts as off.
                    string strForceImportValue = _cfgConfig.getValue(_cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_SOLUTION_FORCEIMPORT_ENABLED_KEY));
                    if(strForceImportValue!=null)
                        strForceImportValue = strForceImportValue.ToUpper();
                    if (strForceImportValue != "YES" && strForceImportValue != "ON" && strForceImportValue != "TRUE")
                    {
                        if (log.IsFatalEnabled) log.Fatal("Solution hosts mismatch !");
                        _cfgConfig.MODULETRACE.fatal("Solution hosts mismatch !");
                        _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                        Config.Exit(BAD_INPUT, "Solution hosts mismatch !");
                    }
                    else
                    {
                        if (log.IsWarnEnabled) log.Warn("Solution already exists in console !");
                        if (log.IsWarnEnabled) log.Warn("Replacing existing one !");
                        _cfgConfig.MODULETRACE.warning("Solution already exists in console !");
                        _cfgConfig.MODULETRACE.warning("Replacing existing one !");
                        // The replacement carries only the name and the command-line host at this
                        // point; fromXml on the downloaded file supplies the rest further down.
                        createSolution = new CAdxSolution(SolutionName, _cfgConfig);
                        createSolution.Server = SolutionMainHost;
                    }
                }
			}
			else if(SolutionMainHost != null)
			{
                // A solution new to the console is built from the target's definition XML, then
                // given the working name and the main host.
                createSolution = new CAdxSolution(base.AdxSolTargetSolution.toXmlDef(), _cfgConfig);
				createSolution.Name = SolutionName;
				createSolution.Server = SolutionMainHost;
			}
			else
			{
                if (log.IsFatalEnabled) log.Fatal("Solution main host not provided !");
                _cfgConfig.MODULETRACE.fatal("Solution main host not provided !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Solution main host not provided !");
            }

            // Trailing slashes and backslashes are ignored, so /opt/sol/ and /opt/sol match; the
            // check is skipped when either path is null.
            if (createSolution.ConfigPath != null && base.AdxSolTargetSolution != null && base.AdxSolTargetSolution.ConfigPath != null
                && createSolution.ConfigPath.TrimEnd(new char[] {'/','\\'}) != base.AdxSolTargetSolution.ConfigPath.TrimEnd(new char[] { '/', '\\' }))
            {
                if (log.IsFatalEnabled) log.Fatal("Target Solution path mismatch !");
                _cfgConfig.MODULETRACE.fatal("Target Solution path mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Target Solution path mismatch !");
            }
            
            #region Load solution from host
			if(log.IsInfoEnabled)log.Info("Loading solution list on target host ! - " + createSolution.Server);
            _cfgConfig.MODULETRACE.info("Loading solution list on target host ! - " + createSolution.Server);
            
            // The connection goes to SolutionMainHost, while the messages name
            // createSolution.Server.
            Serveur target = Comm.ServeurProvider.getServeur(SolutionMainHost, _cfgConfig);
            Comm.Client.AdxAdmin adxServeur = new Comm.Client.AdxAdmin(target, _cfgConfig);

            string strResult = adxServeur.connect();

            // A failed connection stops with ERROR_EXIT and the connection's own text in front of
            // the message.
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not connect to host ! - " + target.getHostName());
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + target.getHostName());
                _cfgConfig.MODULETRACE.fatal(strResult);
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(ERROR_EXIT, strResult + "\r\nCould not connect to host ! - " + target.getHostName());
            }

            CAdxSolutionList solutionList = null;
            // The status is returned and the host's solutions come back through the out parameter.
            strResult = adxServeur.getListSolution(out solutionList);
            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not get solution list from host ! - " + createSolution.Server);
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("Could not get solution list from host ! - " + createSolution.Server);
                _cfgConfig.MODULETRACE.fatal(strResult);

                adxServeur.close();
                Config.Exit(ERROR_EXIT, strResult + "\r\nCould not get solution list from host ! - " + createSolution.Server);
            }

            // A name the host does not list ends with UNKNOWN_SOLUTION; each failure exit after
            // the list call closes the connection first.
            if (!solutionList.Contains(createSolution.Name))
            {
                if (log.IsFatalEnabled) log.Fatal("Solution does not exist host ! - " + createSolution.Server+" : "+createSolution.Name);
                _cfgConfig.MODULETRACE.fatal("Solution does not exist host ! - "+createSolution.Server + " : " + createSolution.Name);

                adxServeur.close();
                Config.Exit(UNKNOWN_SOLUTION, "Solution does not exist host ! - " + createSolution.Server + " : " + createSolution.Name);
            }

            //check validity first !
            CAdxSolution tempSolution = (CAdxSolution)solutionList[createSolution.Name];
            // The local object's config path must equal the one the host reports, with the same
            // trailing-separator rule as above.
            if (createSolution.ConfigPath.TrimEnd(new char[] { '/', '\\' }) != tempSolution.ConfigPath.TrimEnd(new char[] { '/', '\\' }))
            {
                if (log.IsFatalEnabled) log.Fatal("Solution path mismatch !");
                _cfgConfig.MODULETRACE.fatal("Solution path mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                adxServeur.close();
                Config.Exit(BAD_INPUT, "Solution path mismatch !");
            }
            
            
            //create solution and save !
            createSolution.Comment = tempSolution.Comment;
            // Comment, label and type come from the host's list entry, and that entry takes over
            // the resolved server.
            createSolution.Label = tempSolution.Label;
            createSolution.Type = tempSolution.Type;
            tempSolution.Server = createSolution.Server;
            
            // Remove-then-add replaces an older entry under the same name; saveSolutions is called
            // before solution.xml is fetched, so a failure below comes after the list was saved.
            if (_moduleSolution.getSolutionList().Contains(createSolution.Name))
                _moduleSolution.getSolutionList().Remove(createSolution.Name);
            _moduleSolution.getSolutionList().Add(createSolution.Name, createSolution);
            _moduleSolution.saveSolutions();

            
            if(log.IsInfoEnabled)log.Info("Loading solution on target host ! - " + createSolution.Server);
            _cfgConfig.MODULETRACE.info("Loading solution on target host ! - " + createSolution.Server);
            // The remote file is solution.xml under ConfigPath, joined with the separator of the
            // platform the connection reports for the host.
            string strRemotePath = createSolution.ConfigPath + ((adxServeur.PlateForm == ConfigCST.CST_UNIX) ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP) + "solution.xml";
            // The local copy gets a random number as its name in the temp directory and is deleted
            // once it has been parsed.
            string strLocalPath = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".xml";
            strResult = adxServeur.AdxSadfsqCli.getFile(strRemotePath, strLocalPath); 

            if (strResult != AdxServeur.CST_RESPONSE_OK)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not get solution from host ! - " + createSolution.Server);
                if (log.IsFatalEnabled) log.Fatal(strResult);
                _cfgConfig.MODULETRACE.fatal("Could not get solution from host ! - " + createSolution.Server);
                _cfgConfig.MODULETRACE.fatal(strResult);

                adxServeur.close();
                Config.Exit(ERROR_EXIT, strResult + "\r\nCould not get solution from host ! - " + createSolution.Server);
            }
            
            XmlDocument xmlDocSolution = new XmlDocument();
            try
            {
                // A download that is not valid XML stops with ERROR_EXIT and the parser's message,
                // after closing the connection.
                xmlDocSolution.Load(strLocalPath);
            }
            catch (Exception moduleInitException)
            {
                if (log.IsFatalEnabled) log.Fatal("Could not load solution file !", moduleInitException);
                _cfgConfig.MODULETRACE.fatal("Could not load solution file !");
                _cfgConfig.MODULETRACE.fatal(moduleInitException);

                adxServeur.close();
                Config.Exit(ERROR_EXIT, "Could not load solution file !\r\n" + moduleInitException.Message);
            }
            try
            {
                // A failure to delete the temporary copy is only traced as an error; the load
                // carries on.
                File.Delete(strLocalPath);
            }
            catch(Exception ex){_cfgConfig.MODULETRACE.error(ex);}
            
            #endregion Load solution from host
            
			// fromXml builds the returned object from the downloaded file; comment, label and
			// server are applied again so the result carries the host list's comment and label and
			// the resolved server.
			createSolution = createSolution.fromXml(xmlDocSolution);
			createSolution.Comment = tempSolution.Comment;
			createSolution.Label = tempSolution.Label;
            createSolution.Server=tempSolution.Server;
            
			return createSolution;
        }

        /// <summary>
        /// Reads the target solution file into base.AdxSolTargetSolution and settles the working
        /// name and hosts: command-line values win, missing ones are filled from the file, and
        /// every host the file names must resolve to the same machine. Most operations start here.
        /// </summary>
        protected virtual void loadTargetSolution()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            if (log.IsInfoEnabled) log.Info("Loading target Solution : " + TargetSolution);
            _cfgConfig.MODULETRACE.info("Loading target Solution : " + TargetSolution);

            XmlDocument xmlDocSolution = new XmlDocument();
            try
            {
                // TargetSolution comes from the base launcher; XmlDocument.Load reads it as a path
                // or URI, and any read or parse error becomes ERROR_EXIT with the exception
                // message.
                xmlDocSolution.Load(TargetSolution);
            }
            catch (Exception moduleInitException)
            {
                if (log.IsFatalEnabled) log.Fatal("Target solution loading failed !", moduleInitException);
                _cfgConfig.MODULETRACE.fatal("Target solution loading failed !");
                _cfgConfig.MODULETRACE.fatal(moduleInitException);

                Config.Exit(ERROR_EXIT, "Target solution loading failed !\r\n" + moduleInitException.Message);
            }
            
            CAdxSolution targetSolution = new CAdxSolution(_cfgConfig);
            // A null from fromXml is reported with UNKNOWN_OBJECT, apart from an unreadable file.
            targetSolution = (CAdxSolution)targetSolution.fromXml(xmlDocSolution);

            if (targetSolution == null)
            {
                if (log.IsFatalEnabled) log.Fatal("Target solution loading failed !");
                _cfgConfig.MODULETRACE.fatal("Target solution loading failed !");

                Config.Exit(UNKNOWN_OBJECT, "Target solution loading failed !");				
			}
            // From here on the target object is shared through the base class, and the steps below
            // edit its name and hosts in place.
            base.AdxSolTargetSolution = targetSolution;
			
			// Name precedence: -S wins; otherwise the name inside the target file is adopted into
			// SolutionName, and with neither the run stops with NO_INPUT. The chosen name is then
			// written onto the target object.
			if(_solutionCTRL.nullOrValue(SolutionName) == null)
			{
                if (_solutionCTRL.nullOrValue(base.AdxSolTargetSolution.Name) != null)
                    SolutionName = base.AdxSolTargetSolution.Name;
				else
				{
                    if (log.IsFatalEnabled) log.Fatal("Solution name not provided !");
                    _cfgConfig.MODULETRACE.fatal("Solution name not provided !");
                    _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                    Config.Exit(NO_INPUT, "Solution name not provided !");
				}
			}
			
            base.AdxSolTargetSolution.Name = SolutionName;
            
            if (SolutionName.Trim() != base.AdxSolTargetSolution.Name.Trim())
            {
                if (log.IsFatalEnabled) log.Fatal("Solution name mismatch !");
                _cfgConfig.MODULETRACE.fatal("Solution name mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Solution name mismatch !");				
			}
			
            _cfgConfig.MODULETRACE.info("Checking solution name format");
			// checkSolutionName applies the controller's format rules to the final name, whichever
			// source it came from.
			if(!_solutionCTRL.checkSolutionName(SolutionName, _cfgConfig))
			{
                if (log.IsFatalEnabled) log.Fatal("Solution name check failed !");
                _cfgConfig.MODULETRACE.fatal("Solution name check failed !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Solution name check failed !");			
			}
			
			// Without -H at least one host has to be known: the application server, the main
			// runtime server or the solution's own server.
			if(SolutionMainHost == null)
			{
                if (base.AdxSolTargetSolution.ComponentApplication == null || _solutionCTRL.nullOrValue(base.AdxSolTargetSolution.ComponentApplication.ServerName) == null)
				{
                    if (base.AdxSolTargetSolution.ComponentRuntimeMain == null || _solutionCTRL.nullOrValue(base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName) == null)
					{								
                        if (_solutionCTRL.nullOrValue(base.AdxSolTargetSolution.Server) == null)
						{
                            if (log.IsFatalEnabled) log.Fatal("Solution main host not provided !");
                            _cfgConfig.MODULETRACE.fatal("Solution main host not provided !");
                            _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                            Config.Exit(NO_INPUT, "Solution main host not provided !");
						}					
					}
				}
			}

			// Host precedence without -H: solution server first, then application, then runtime,
			// each later one overwriting. Example: Server a, application b, runtime c gives
			// SolutionMainHost c, and the checks below then reject a and b, so all named hosts
			// have to agree.
			if(SolutionMainHost == null)
			{
                if (_solutionCTRL.nullOrValue(base.AdxSolTargetSolution.Server) != null)
								SolutionMainHost = base.AdxSolTargetSolution.Server;
								
                if (base.AdxSolTargetSolution.ComponentApplication != null && _solutionCTRL.nullOrValue(base.AdxSolTargetSolution.ComponentApplication.ServerName) != null)
								SolutionMainHost = base.AdxSolTargetSolution.ComponentApplication.ServerName;
                if (base.AdxSolTargetSolution.ComponentRuntimeMain != null && _solutionCTRL.nullOrValue(base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName) != null)
								SolutionMainHost = base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName;
			}
			else
			{
                // With -H the command-line host is forced onto the solution and both components,
                // replacing what the file said.
                base.AdxSolTargetSolution.Server = SolutionMainHost;

                if (base.AdxSolTargetSolution.ComponentApplication != null)
                                base.AdxSolTargetSolution.ComponentApplication.ServerName = SolutionMainHost;
                if (base.AdxSolTargetSolution.ComponentRuntimeMain != null)
                                base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName = SolutionMainHost;
			}

            // Hosts the file left null are filled with the resolved host, so those entries match
            // it in the comparisons below.
            if (base.AdxSolTargetSolution.Server == null)
                                base.AdxSolTargetSolution.Server = SolutionMainHost;
                                
            if (base.AdxSolTargetSolution.ComponentApplication != null && base.AdxSolTargetSolution.ComponentApplication.ServerName == null)
                                base.AdxSolTargetSolution.ComponentApplication.ServerName = SolutionMainHost;
            if (base.AdxSolTargetSolution.ComponentRuntimeMain != null && base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName == null)
                                base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName = SolutionMainHost;

            // Each comparison goes through getFullHostName, so different spellings of the same
            // machine pass and a different machine stops with BAD_INPUT.
            if (Serveur.getFullHostName(base.AdxSolTargetSolution.Server, _cfgConfig) != Serveur.getFullHostName(SolutionMainHost, _cfgConfig))
            {
                if (log.IsFatalEnabled) log.Fatal("Solution hosts mismatch !");
                _cfgConfig.MODULETRACE.fatal("Solution hosts mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Solution hosts mismatch !");			
			}

            if (base.AdxSolTargetSolution.ComponentApplication != null && Serveur.getFullHostName(base.AdxSolTargetSolution.ComponentApplication.ServerName, _cfgConfig) != Serveur.getFullHostName(SolutionMainHost, _cfgConfig))
			{
                if (log.IsFatalEnabled) log.Fatal("Solution hosts mismatch !");
                _cfgConfig.MODULETRACE.fatal("Solution hosts mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Solution hosts mismatch !");			
			}

            if (base.AdxSolTargetSolution.ComponentRuntimeMain != null && Serveur.getFullHostName(base.AdxSolTargetSolution.ComponentRuntimeMain.ServerName, _cfgConfig) != Serveur.getFullHostName(SolutionMainHost, _cfgConfig))
			{
                if (log.IsFatalEnabled) log.Fatal("Solution hosts mismatch !");
                _cfgConfig.MODULETRACE.fatal("Solution hosts mismatch !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(BAD_INPUT, "Solution hosts mismatch !");			
			}
			
			
                
            // The database host is not tied to the main host: -B overrides it, otherwise the
            // file's value stays; a database component with no host stops with NO_INPUT.
            if(SolutionDatabaseHost != null && base.AdxSolTargetSolution.ComponentDatabase !=  null)
                base.AdxSolTargetSolution.ComponentDatabase.ServerName = SolutionDatabaseHost;
            
            if (base.AdxSolTargetSolution.ComponentDatabase != null && base.AdxSolTargetSolution.ComponentDatabase.ServerName == null)
			{
                if (log.IsFatalEnabled) log.Fatal("Database host not provided !");
                _cfgConfig.MODULETRACE.fatal("Database host not provided !");
                _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");

                Config.Exit(NO_INPUT, "Database host not provided !");
            }
		}
		#endregion Utility Functions
		#region Bootstrap
        /// <summary>
        /// Entry point: installs the assembly resolver before the Launcher is created, so
        /// assemblies the runtime cannot find on its own can come from the modules folder, then
        /// returns what LauncherMain returns.
        /// </summary>
        public static int Main(string[] args)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[args=\"" + args + "\"]");

            try
            {
                AppDomain currentDomain = AppDomain.CurrentDomain;
                currentDomain.AssemblyResolve += new ResolveEventHandler(MyResolveEventHandler);
                System.Threading.Thread.GetDomain().AssemblyResolve += new ResolveEventHandler(MyResolveEventHandler);

                Launcher xTempo = new Launcher();

                return xTempo.LauncherMain(args);
            }
            catch (Exception e)
            {
                System.Console.Error.WriteLine(e.Message);
                System.Console.Error.WriteLine(e.StackTrace);

                // Any exception escaping LauncherMain is written to standard error with its stack
                // trace and turned into exit code 1.
                return 1;

            }
        }
        /// <summary>
        /// Called by the runtime when an assembly cannot be located; it returns the assembly loaded
        /// from the modules folder under the application base directory, or null.
        /// </summary>
        public static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            string appBase = AppDomain.CurrentDomain.BaseDirectory;
            Assembly assembly = null;

            // The simple name is the part before the first comma of the requested display name; a
            // request for Foo.Bar, Culture=neutral looks for modules\Foo.Bar.dll.
            string[] strTable = args.Name.Split(new char[] { ',' });
            string strAssemblyName = appBase + "\\modules\\" + strTable[0] + ".dll";


            // Only an existing file is loaded; a LoadFrom exception is logged and leaves assembly
            // null.
            if (File.Exists(strAssemblyName))
            {
                try
                {
                    assembly = Assembly.LoadFrom(strAssemblyName);
                }
                catch (Exception e)
                {
                    if (log.IsFatalEnabled) log.Fatal(e.Message, e);
                }

            }
            // Returning null tells the runtime this handler could not resolve the request, so the
            // load fails as it would without the handler.
            return assembly;
        }
		#endregion Bootstrap
	}
}
