/*
 * Provides the base launcher for console commands. LauncherMain loads the configuration named by
 * the subclass and initializes the server provider. It then runs Init, Parse and Run in that
 * order, stops at the first nonzero result, and calls the engine cleanup after them. Parse feeds
 * the process command line to a parser that can set the switch-attributed properties, whose
 * setters parse host account strings and either store the account or test a connection.
 * MonitorConfigurator launches a configurator, forwards its trace messages and folds the step
 * statuses of its progress XML into one return code.
 */
#region

using System;
using System.Linq.Expressions;
using System.Reflection;
using System.Xml;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using BeldeLix.Console.AdxComponents;

#endregion

namespace BeldeLix.Console.Launcher
{
	public abstract class CLauncherBase
	{
		/// <summary>
		/// Loaded in LauncherMain from ConfigName and null before that, so the account setters,
		/// Parse's error path and MonitorConfigurator depend on LauncherMain having set it first.
		/// </summary>
		protected Config _cfgConfig;

		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);


		/// <summary>
		/// Name passed to Config.getConfig in LauncherMain to select this launcher's configuration.
		/// </summary>
		public abstract string ConfigName { get; }
		/// <summary>
		/// Status strings that MonitorConfigurator matches against each step's status text in the
		/// progress XML.
		/// </summary>
		public const string CST_STR_STATE_RUN  = "run";
		public const string CST_STR_STATE_OK   = "ok";
		public const string CST_STR_STATE_KO   = "ko";
		public const string CST_STR_STATE_WAIT = "wait";
		public const string CST_STR_STATE_WARN = "warn";

		private string _strTargetSolution;
		private CAdxSolution _adxsolTarget;
		
		public CAdxSolution AdxSolTargetSolution
		{
			get { return _adxsolTarget; }
			set { _adxsolTarget = value; }
		}

		/// <summary>
		/// Set from the "target" switch or its "T" alias when Parse runs.
		/// </summary>
		[CommandLineSwitch("target", "Set target solution")]
		[CommandLineAlias("T")]
		public string TargetSolution
		{
			get { return _strTargetSolution; }
			set { _strTargetSolution = value; }
		}

		[CommandLineSwitch("accountTest", "Testing host account")]
		[CommandLineAlias("k")]
		public virtual string HostAccountTest {
			// Parses a semicolon-separated account such as "host=srv1;user=adm;port=1895;pass=x".
			// Key prefixes match case-insensitively, a repeated key keeps its last value, and
			// unknown keys are ignored. With that input srv is "srv1", usr is "adm", port is
			// "1895" and pwd is the result of cryptPasswd("x").
			set {
				if (log.IsInfoEnabled) 
					log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled)
					log.Debug("[value=\"" + System.Text.RegularExpressions.Regex.Replace(value ?? "", "(?i)pass=[^;]*", "pass=***") + "\"]");

				if ((value != null) && (value.Trim() != "")){
					string srv="";
					string usr="";
					string pwd ="";
					string port="";

					/// extract host, user, pass values
					string[] teststr = System.Text.RegularExpressions.Regex.Split(value.Trim(), ";");
					for(int i=0; i<teststr.Length; i++)
					{
						if (teststr[i].Trim().StartsWith("host=", true, null)) srv = teststr[i].Trim().Substring(5);
						if (teststr[i].Trim().StartsWith("user=", true, null)) usr = teststr[i].Trim().Substring(5);
						if (teststr[i].Trim().StartsWith("port=", true, null)) port = teststr[i].Trim().Substring(5);
						if (teststr[i].Trim().StartsWith("pass=", true, null)) {
							pwd = teststr[i].Trim().Substring(5);
							// A value that already starts with CRYPT: (a case-sensitive check) is
							// kept as given, so an encrypted password is not passed through
							// cryptPasswd a second time.
							if(!pwd.StartsWith("CRYPT:"))
								pwd = AdxServeur.cryptPasswd(pwd);
						}
					}
					/// create and store host account
					if ((srv != null) && (srv != "")){
						// Fields left empty in the value are not set, so the server's existing
						// user, port or password stay as they were.
						var serveur = ServeurProvider.getServeur(srv, this._cfgConfig);
						if ((usr != null) && (usr != "")) serveur.setUser(usr);
						if ((port != null) && (port != "")) serveur.setPort(port);
						if ((pwd != null) && (pwd != "")) serveur.setPwd(pwd);
						
						// Opens a connection only to test the account and closes it at once;
						// unlike HostAccount, this setter never stores the server.
						Comm.Client.AdxAdmin adxadmfunc = new Comm.Client.AdxAdmin(serveur, this._cfgConfig );
						string response = adxadmfunc.connect();
						adxadmfunc.close();

						if (response == AdxServeur.CST_RESPONSE_OK) {
							if (log.IsInfoEnabled) {
								log.Info("Success connecting Host");
								log.Info(serveur);
							}
							_cfgConfig.MODULETRACE.info("Success connecting Host :" + serveur);
						} else {
							if (log.IsFatalEnabled) {
								log.Fatal("Error connecting Host");
								log.Fatal(response);
							}
							_cfgConfig.MODULETRACE.fatal("Error connecting Host\r\n" + response);
							// Any response other than CST_RESPONSE_OK is passed to Config.Exit
							// with code 26, the same code used for a missing host.
							Config.Exit(26, "Error connecting Host\r\n" + response);
						}
					} else {
						if (log.IsFatalEnabled)
							log.Fatal("Null value for Host is not allowed");
						_cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
						Config.Exit(26, "Null value for host is not allowed");
					}
				} else {
					// A null, empty or whitespace-only value is handled the same way as a value
					// with no host.
					if (log.IsFatalEnabled)
						log.Fatal("Null value for Host is not allowed");
					_cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
					Config.Exit(26, "Null value for host is not allowed");
				}
			}
		}

		[CommandLineAlias("a")]
		[CommandLineSwitch("account", "Adding host account")]
		public virtual string HostAccount {
			// Parses the value the same way as HostAccountTest but saves the account through
			// ServeurProvider.setServeur without testing it. A missing host or an empty value only
			// logs a warning, and parsing continues.
			set {
				if (log.IsInfoEnabled) 
					log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
				if (log.IsDebugEnabled)
					log.Debug("[value=\"" + System.Text.RegularExpressions.Regex.Replace(value ?? "", "(?i)pass=[^;]*", "pass=***") + "\"]");

				if ((value != null) && (value.Trim() != "")){
					string srv="";
					string usr="";
					string pwd ="";
					string port="";
					
					/// extract host, user, pass values
					string[] teststr = System.Text.RegularExpressions.Regex.Split(value.Trim(), ";");
					for(int i=0; i<teststr.Length; i++)
					{
						if (teststr[i].Trim().StartsWith("host=", true, null)) srv = teststr[i].Trim().Substring(5);
						if (teststr[i].Trim().StartsWith("user=", true, null)) usr = teststr[i].Trim().Substring(5);
						if (teststr[i].Trim().StartsWith("port=", true, null)) port = teststr[i].Trim().Substring(5);
						if (teststr[i].Trim().StartsWith("pass=", true, null)) {
							pwd = teststr[i].Trim().Substring(5);
							if(!pwd.StartsWith("CRYPT:"))
								pwd = AdxServeur.cryptPasswd(pwd);
						}
					}
					/// create and store host account
					if ((srv != null) && (srv != "")){
						var serveur = ServeurProvider.getServeur(srv, this._cfgConfig);
						if ((usr != null) && (usr != "")) serveur.setUser(usr);
						if ((port != null) && (port != "")) serveur.setPort(port);
						if ((pwd != null) && (pwd != "")) serveur.setPwd(pwd);
						
						ServeurProvider.setServeur(serveur, this._cfgConfig);
						
					} else {
						if (log.IsWarnEnabled) {
							log.Warn("Host not set in value " + System.Text.RegularExpressions.Regex.Replace(value.Trim(), "(?i)pass=[^;]*", "pass=***"));
						}
					}
				} else {
					if (log.IsWarnEnabled) {
						log.Warn("Cancel null value for host");
					}
				}
			}
		}

		

		#region Monitoring trace sender event 
		/// <summary>
		/// Listen(delegate) trace writer sender
		/// update global and local logger
		/// </summary>
		private void monitorConfigurationTrace(object sender, TraceWriteEventArgs arg)
		{
			//trace the DLL  trace transmit in Exe trace without duplication if in same logger output
			if (_cfgConfig.MODULETRACE != Config.GLOBALTRACE) {
				_cfgConfig.MODULETRACE.info(arg.StrMessage);
			}
		}
		#endregion

		public virtual int MonitorConfigurator(IAdxConfigurator padxConfigurator)
		{
			// Subscribing before LaunchConfigurator lets trace messages written during the launch
			// reach the module trace.
			padxConfigurator.ConfiguratorTrace.TraceWrited += this.monitorConfigurationTrace;
			padxConfigurator.LaunchConfigurator();

			#region exit on erreur for progress xml tank analysis
			// A null progress document is reported and passed to Config.Exit with code 26 before
			// any step is read.
			if (padxConfigurator.XmlProgress == null) {
				if (log.IsFatalEnabled) {
					log.Fatal("Could not load XMLProgress file !");
				}

				this._cfgConfig.MODULETRACE.fatal("Could not load XMLProgress file !");
				this._cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
				Config.Exit(26, "Could not load XMLProgress file !");
			}
			#endregion

			/// analyse et restitue un code d'erreur
			int coderetour = 0;
			// Each step raises the code to the larger of its current value and the ERROR_CODE of
			// its status, so the numerically highest code among all steps is returned. An
			// unrecognized status maps to ERROR, and a document with no step nodes returns 0.
			XmlNodeList xmllist = padxConfigurator.XmlProgress.SelectNodes("/progress/step");

			foreach (XmlNode xmletape in xmllist) {
				string stacheid = xmletape.SelectSingleNode("./task").InnerText;
				string stacheval = xmletape.SelectSingleNode("./status").InnerText;
				switch (stacheval) {
					case CST_STR_STATE_WAIT:
						coderetour = Math.Max(coderetour, (int)ERROR_CODE.WAIT);
						break;
					case CST_STR_STATE_OK:
						coderetour = Math.Max(coderetour, (int)ERROR_CODE.SUCCESS);
						break;
					case CST_STR_STATE_KO:
						coderetour = Math.Max(coderetour, (int)ERROR_CODE.FAILURE);
						break;
					case CST_STR_STATE_WARN:
						coderetour = Math.Max(coderetour, (int)ERROR_CODE.WARNING);
						break;
					case CST_STR_STATE_RUN:
						coderetour = Math.Max(coderetour, (int)ERROR_CODE.WORK);
						break;

					default:
						coderetour = Math.Max(coderetour, (int)ERROR_CODE.ERROR);
						break;
				}
			}

			return coderetour;
		}


		/// <summary>
		/// The base hook only logs and returns 0; an override that returns nonzero makes
		/// LauncherMain skip Parse and Run.
		/// </summary>
		public virtual int Init(string[] cmdLine)
		{
			if (log.IsInfoEnabled) 
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[cmdLine=\"" + cmdLine + "\"]");

			return 0;
		}


		/// <summary>
		/// The base hook returns 0; LauncherMain calls it only when Init and Parse both returned 0.
		/// </summary>
		public virtual int Run(string[] cmdLine)
		{
			if (log.IsInfoEnabled) 
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[cmdLine=\"" + cmdLine + "\"]");

			return 0;
		}

		public virtual int Parse(string[] cmdLine)
		{
			if (log.IsInfoEnabled) 
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[cmdLine=\"" + cmdLine + "\"]");

			try {
				if (log.IsInfoEnabled) {
					log.Info("Calling command line Parser");
				}
				if (log.IsDebugEnabled) {
					log.Debug("[cmdLine=\"" + System.Text.RegularExpressions.Regex.Replace(Environment.CommandLine ?? "", "(?i)pass=[^;\"\\s]*", "pass=***") + "\"]");
				}

                // Uses Environment.CommandLine rather than cmdLine, with this instance as the
                // target whose CommandLineSwitch properties the parser can set.
                Parser theParser = new Parser(Environment.CommandLine, this);
                theParser.Parse();

			} catch (Exception e) {
				if (log.IsFatalEnabled) {
					log.Fatal(System.Reflection.MethodBase.GetCurrentMethod().Name, e);
				}
				this._cfgConfig.MODULETRACE.fatal(e);
				return 1;
			}
			if (log.IsInfoEnabled) {
				log.Info("Command line parsing finished");
			}
			return 0;
		}

		public virtual int LauncherMain(string[] args)
		{
			int retour = 0;
			
			if (log.IsInfoEnabled) 
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[args=\"" + args + "\"]");

			/// INITIALISATIONS globals
			if (log.IsInfoEnabled)
				log.Info("Initialization of the main module console");
			// The configuration must be loaded before Parse, because the property setters it
			// triggers read _cfgConfig.
			_cfgConfig = Config.getConfig(this.ConfigName);
			if (log.IsInfoEnabled) {
				log.Info("Initialization of the Serveur Provider");
			}
			// The provider is initialized before Parse because the account setters call
			// ServeurProvider.
			ServeurProvider.init(new CVirtualConsole());
			if (log.IsInfoEnabled) {
				log.Info("Calling parameters and launcher inits");
			}
			retour = Init(args);
			if (log.IsInfoEnabled) {
				log.Info("Calling parameters parsing E.P.");
			}
			// Each stage runs only if the previous one returned 0, and the last code obtained
			// becomes the method's result.
			if (retour == 0) {
				retour = Parse(args);	

				if (retour == 0 ) {
					if (log.IsInfoEnabled) {
						log.Info("Calling parameters running E.P.");
					}
					retour = Run(args);
				}
			}

			/// FIN du module principal
			if (log.IsInfoEnabled){
				log.Info("Calling sadfsq engine cleanup");
			}
			// Cleanup runs whatever code the stages returned.
			SadFsq.CleanUpSadfsqEngine();

			return retour;
		}
	}
}
