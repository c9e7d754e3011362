/*
 * Abstract base for console launchers. LauncherMain loads the configuration named by ConfigName
 * and initializes the server provider. It then runs Init, Parse and Run in that order, stopping at
 * the first nonzero code, and always ends with the engine cleanup. Parse gives the process command
 * line and this instance to a Parser; the properties carry CommandLineSwitch and alias attributes
 * that name their options. The three account setters share one "key=value;..." format and the
 * loaded _cfgConfig. With that input they store a server entry, test a connection, or test a
 * connection plus administrator rights, calling Config.Exit with code 26 on failure.
 * MonitorConfigurator launches a configurator and reduces its progress XML to one severity code.
 */
using System;
using System.Reflection;
using System.Text.RegularExpressions;
using Microsoft.Win32;

using log4net;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using System.Xml;

using System.Diagnostics;
using BeldeLix.Console.AdxComponents;

namespace BeldeLix.Console.Launcher {
  public abstract class CLauncherBaseOldPasBon {

    #region "Constantes de classe"

    /// <summary>
    /// Status strings that MonitorConfigurator matches against each step's status text; the switch
    /// compares them exactly and case-sensitively.
    /// </summary>
    public const string CST_STR_STATE_RUN  = "run";
    public const string CST_STR_STATE_OK   = "ok";
    public const string CST_STR_STATE_KO   = "ko";
    public const string CST_STR_STATE_WAIT = "wait";
    public const string CST_STR_STATE_WARN = "warn";

    /// <summary>
    /// The launchers' exit codes that this class names: CST_EXIT_KO_ is their failure code, 26 as in CLauncherBase.
    /// </summary>
    private static class e_Exit {
      public const int CST_EXIT_KO_ = 26;
    }

    #endregion


    #region "Variables d'instance"

    /// <summary>
    /// Holds the raw value of the target option as given; nothing in this class turns it into
    /// _adxsolTarget.
    /// </summary>
    private string _strTargetSolution;
    private CAdxSolution _adxsolTarget;

    /// <summary>
    /// Set by LauncherMain before Init, Parse and Run; the account setters and MonitorConfigurator
    /// read it, so they depend on that order.
    /// </summary>
    protected Config _cfgConfig;

    #endregion

    #region "Proprietes d'instance"

    /// <summary>
    /// Name each subclass supplies; LauncherMain passes it to Config.getConfig.
    /// </summary>
    public abstract string ConfigName {
      get;
    }

    public CAdxSolution AdxSolTargetSolution {
      get {
        return _adxsolTarget;
      }
      set {
        _adxsolTarget=value;
      }
    }

    [CommandLineAlias("T"), CommandLineSwitch("target", "Set target solution")]
    public string TargetSolution {
      get {
        return _strTargetSolution; 
      }
      set {
        _strTargetSolution=value;
      }
    }

    /// <summary>
    /// Write-only option: parses a value such as "host=srv1;user=adm;port=1818;pass=secret" and
    /// connects to that host. It then checks administrator rights, which it refuses to do on Unix.
    /// </summary>
    [CommandLineAlias("i"), CommandLineSwitch("accountAdmin", "Testing host account")]
    public virtual string HostAccountTestAdmin  {
      set {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        // The regex masks everything after "pass=" up to the next semicolon, so
        // "host=a;pass=x;user=b" is logged as "host=a;pass=***;user=b".
        if (log.IsDebugEnabled) log.Debug("[value=\""+Regex.Replace(value ?? "", "pass=[^;]*", "pass=***", RegexOptions.IgnoreCase)+"\"]");

        if (value!=null && value.Trim()!="") {
          string hostName="";
          string userName="";
          string pwdName="";
          string portNum="";
          string pairs=value.Trim();
          // Each segment is trimmed and matched by key prefix, ignoring case; Substring(5) drops
          // the five-character key. Unknown keys and empty segments are skipped, and a repeated
          // key keeps its last value.
          string[] paramList = pairs.Split(';');
          foreach (string pair in paramList) {
            if (pair.Trim().StartsWith("host=", true, null)) {
              hostName=pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("user=", true, null)) {
              userName=pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("port=", true, null)) {
              portNum = pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("pass=", true, null)) {
              pwdName=pair.Trim().Substring(5);
              // A password already starting with "CRYPT:" (case-sensitive) is kept as is; any
              // other is passed through AdxServeur.cryptPasswd first.
              if (!pwdName.StartsWith("CRYPT:")) {
                pwdName=AdxServeur.cryptPasswd(pwdName);
              }
              continue;
            }
          }
          // hostName starts as "" and is only ever assigned a substring, so this test amounts to
          // "host= was given with a non-empty value".
          if (hostName!=null && hostName!="") {
            // Gets the provider's entry for the host; only the user, port and password given
            // non-empty override its fields.
            Serveur serveur=ServeurProvider.getServeur(hostName,_cfgConfig);
            if (userName!=null && userName!="") {
              serveur.setUser(userName);
            }
            if (portNum!=null && portNum!="") {
              serveur.setPort(portNum);
            }
            if (pwdName!=null && pwdName!="") {
              serveur.setPwd(pwdName);
            } 
            
            AdxAdmin adxadmin=new AdxAdmin(serveur,_cfgConfig);
            string result = adxadmin.connect();
            // Success is equality with the OK response string; any other text is treated as the
            // error message.
            if (result==AdxServeur.CST_RESPONSE_OK) {
              if (log.IsInfoEnabled) log.Info("Success connecting Host");
              if (log.IsInfoEnabled) log.Info(serveur);
              _cfgConfig.MODULETRACE.info("Success connecting Host :"+serveur);

              // On a Unix platform no rights check is attempted: the connection is closed first
              // and Config.Exit gets the failure code.
              if (adxadmin.PlateForm==ConfigCST.CST_UNIX) {
                adxadmin.close();
                if (log.IsFatalEnabled) log.Fatal("Could not check Administrator rights on Unix");
                _cfgConfig.MODULETRACE.fatal("Could not check Administrator rights on Unix");
                Config.Exit(e_Exit.CST_EXIT_KO_,"Could not check Administrator rights on Unix");
              } else {
                // On other platforms the rights check runs over the open connection's client; any
                // result other than OK closes it and is passed to Config.Exit as the message.
                result= ModuleCtrl.isUserAdmin(adxadmin.AdxSadfsqCli,_cfgConfig);
                if (result!=AdxServeur.CST_RESPONSE_OK) {
                  adxadmin.close();
                  if (log.IsFatalEnabled) log.Fatal(result);
                  _cfgConfig.MODULETRACE.fatal(result);
                  Config.Exit(e_Exit.CST_EXIT_KO_,result);
                }
              }
              // On success the connection is closed here before returning.
              adxadmin.close();
              return;
            } else {
              if (log.IsFatalEnabled) log.Fatal("Error connecting Host");
              if (log.IsFatalEnabled) log.Fatal(result);
              _cfgConfig.MODULETRACE.fatal("Error connecting Host\r\n"+result);
              Config.Exit(e_Exit.CST_EXIT_KO_,"Error connecting Host\r\n"+result); 
              return;
            }
          } 
          // Reached when the value had content but no non-empty host= segment.
          if (log.IsFatalEnabled) log.Fatal("Null value for Host is not allowed");
          _cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
          Config.Exit(e_Exit.CST_EXIT_KO_,"Null value for host is not allowed"); 
          return; 
        } 
        // Reached when the value is null, empty or only whitespace.
        if (log.IsFatalEnabled) log.Fatal("Null value for Host is not allowed");
        _cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
        Config.Exit(e_Exit.CST_EXIT_KO_,"Null value for host is not allowed");
      }
    }

    /// <summary>
    /// Same format and parsing as accountAdmin, but it only checks that a connection can be made,
    /// without any rights check.
    /// </summary>
    [CommandLineAlias("k"), CommandLineSwitch("accountTest", "Testing host account")]
    public virtual string HostAccountTest  {
      set {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        if (log.IsDebugEnabled) log.Debug("[value=\""+Regex.Replace(value ?? "", "pass=[^;]*", "pass=***", RegexOptions.IgnoreCase)+"\"]");

        if (value!=null && value.Trim()!="") {
          string hostName="";
          string userName="";
          string pwdName="";
          string portNum="";
          string pairs=value.Trim();
          string[] paramList = pairs.Split(';');
          foreach (string pair in paramList) {
            if (pair.Trim().StartsWith("host=", true, null)) {
              hostName=pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("user=", true, null)) {
              userName=pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("port=", true, null)) {
              portNum = pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("pass=", true, null)) {
              pwdName=pair.Trim().Substring(5);
              if (!pwdName.StartsWith("CRYPT:")) {
                pwdName=AdxServeur.cryptPasswd(pwdName);
              }
              continue;
            }
          }
          if (hostName!=null && hostName!="") {
            Serveur serveur=ServeurProvider.getServeur(hostName,_cfgConfig);
            if (userName!=null && userName!="") {
              serveur.setUser(userName);
            }
            if (portNum!=null && portNum!="") {
              serveur.setPort(portNum);
            }
            if (pwdName!=null && pwdName!="") {
              serveur.setPwd(pwdName);
            } 
            AdxAdmin adxadmin=new AdxAdmin(serveur,_cfgConfig);
            string result = adxadmin.connect();
            // Closed before the result is examined, so both the success and failure paths release
            // the connection.
            adxadmin.close();
            if (result==AdxServeur.CST_RESPONSE_OK) {
              if (log.IsInfoEnabled) log.Info("Success connecting Host");
              if (log.IsInfoEnabled) log.Info(serveur);
              _cfgConfig.MODULETRACE.info("Success connecting Host :"+serveur);
              return;
            } else {
              if (log.IsFatalEnabled) log.Fatal("Error connecting Host");
              if (log.IsFatalEnabled) log.Fatal(result);
              _cfgConfig.MODULETRACE.fatal("Error connecting Host\r\n"+result);
              Config.Exit(e_Exit.CST_EXIT_KO_,"Error connecting Host\r\n"+result); 
              return;
            }
          } 
          if (log.IsFatalEnabled) log.Fatal("Null value for Host is not allowed");
          _cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
          Config.Exit(e_Exit.CST_EXIT_KO_,"Null value for host is not allowed"); 
          return; 
        } 
        if (log.IsFatalEnabled) log.Fatal("Null value for Host is not allowed");
        _cfgConfig.MODULETRACE.fatal("Null value for host is not allowed");
        Config.Exit(e_Exit.CST_EXIT_KO_,"Null value for host is not allowed"); 
      }
    }

    /// <summary>
    /// Same format and parsing, but nothing connects: the built entry is handed to
    /// ServeurProvider.setServeur. A missing host or an empty value only logs a warning, with no
    /// exit.
    /// </summary>
    [CommandLineAlias("a"), CommandLineSwitch("account", "Adding host account")]
    public virtual string HostAccount {
      set {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        if (log.IsDebugEnabled) log.Debug("[value=\""+Regex.Replace(value ?? "", "pass=[^;]*", "pass=***", RegexOptions.IgnoreCase)+"\"]");

        if (value!=null && value.Trim()!="") {
          string hostName="";
          string userName="";
          string pwdName="";
          string portNum="";
          string pairs=value.Trim();
          string[] paramList = pairs.Split(';');
          foreach (string pair in paramList) {
            if (pair.Trim().StartsWith("host=", true, null)) {
              hostName=pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("user=", true, null)) {
              userName=pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("port=", true, null)) {
              portNum = pair.Trim().Substring(5);
              continue;
            }
            if (pair.Trim().StartsWith("pass=", true, null)) {
              pwdName=pair.Trim().Substring(5);
              if (!pwdName.StartsWith("CRYPT:")) {
                pwdName=AdxServeur.cryptPasswd(pwdName);
              }
              continue;
            }
          }
          if (hostName!=null && hostName!="") {
            Serveur serveur=ServeurProvider.getServeur(hostName,_cfgConfig);
            if (userName!=null && userName!="") {
              serveur.setUser(userName);
            }
            if (portNum!=null && portNum!="") {
              serveur.setPort(portNum);
            }
            if (pwdName!=null && pwdName!="") {
              serveur.setPwd(pwdName);
            } 
            ServeurProvider.setServeur(serveur,_cfgConfig);
            return;
          } 
          // The value is masked the same way before logging, since it may contain the password.
          if (log.IsWarnEnabled) log.Warn("Host not set in value "+Regex.Replace(value.Trim(), "pass=[^;]*", "pass=***", RegexOptions.IgnoreCase));
        } else {
          if (log.IsWarnEnabled) log.Warn("Cancel null value for host");
        }
      }
    }

    #endregion

    #region "Méthodes d'instance"

    /// <summary>
    /// Static, so one logger, named after this base class, serves every subclass.
    /// </summary>
    private static readonly ILog log=LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

    protected CLauncherBaseOldPasBon() {
    }

    // -------------------------------------------------------
    // Try to load the configurator. Different methods of 
    // reading fichier progress and setting the right return
    // are possible.
    // -------------------------------------------------------
    public virtual int MonitorConfigurator(IAdxConfigurator padxConfigurator) {

      // Launch the configurator program
      padxConfigurator.LaunchConfigurator();
      // Severity ranking: wait 0, run 1, ok 2, warn 3, ko 4, any other status 5. The result is the
      // maximum over all steps, so steps ok, warn, run give 3, and no steps give 0.
      int _return=0;
      // Whatever the error case, what must be done is the same.
      // The return code is the higher level error.
      if (padxConfigurator.XmlProgress==null) {
        // A null progress document is logged to both the logger and the module trace before
        // Config.Exit is called with the failure code.
        if (log.IsFatalEnabled) log.Fatal("Could not load XMLProgress file !");
        _cfgConfig.MODULETRACE.fatal("Could not load XMLProgress file !");
        _cfgConfig.MODULETRACE.info("---------------------------------------------------------------------");
        Config.Exit(e_Exit.CST_EXIT_KO_,"Could not load XMLProgress file !");
      }

      // Loop over Progress Xml to search for error
      XmlNodeList xmlSteps=padxConfigurator.XmlProgress.SelectNodes("/progress/step");
      // Only "step" elements directly under the root "progress" element are examined.
      foreach (XmlNode xmlStep in xmlSteps) {
        // Each step is expected to have "task" and "status" children; a missing one makes
        // SelectSingleNode return null.
        string strTask    = xmlStep.SelectSingleNode("./task").InnerText;
        string strStatus  = xmlStep.SelectSingleNode("./status").InnerText;
        switch (strStatus) {
          case CST_STR_STATE_WAIT: _return=Math.Max(_return,0); break;
          case CST_STR_STATE_OK:   _return=Math.Max(_return,2); break;
          case CST_STR_STATE_KO:   _return=Math.Max(_return,4); break;
          case CST_STR_STATE_WARN: _return=Math.Max(_return,3); break;
          case CST_STR_STATE_RUN:  _return=Math.Max(_return,1); break;
          default:                 _return=Math.Max(_return,5); break;
        }
      }

      return _return;
    }
    #region entry points

    /// <summary>
    /// Default does nothing and returns 0; a nonzero return from an override stops LauncherMain
    /// before Parse.
    /// </summary>
    public virtual int Init(string[] cmdLine)  {
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      if (log.IsDebugEnabled) log.Debug("[cmdLine=\""+cmdLine+"\"]");

      return 0;
    }

    /// <summary>
    /// Default returns 0; LauncherMain returns whatever an override gives here.
    /// </summary>
    public virtual int Run(string[] cmdLine)  {
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      if (log.IsDebugEnabled) log.Debug("[cmdLine=\""+cmdLine+"\"]");

      return 0;
    }

    public virtual int Parse(string[] cmdLine) {
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      if (log.IsDebugEnabled) log.Debug("[cmdLine=\""+cmdLine+"\"]");

      try {

        if (log.IsInfoEnabled) log.Info("Calling command line Parser");
        // This mask also stops at quotes and whitespace, because the full process command line may
        // quote arguments.
        if (log.IsDebugEnabled) log.Debug("[cmdLine=\""+Regex.Replace(Environment.CommandLine ?? "", "pass=[^;\"\\s]*", "pass=***", RegexOptions.IgnoreCase)+"\"]");

        // Parses Environment.CommandLine rather than the cmdLine argument, with this instance as
        // the target.
        Parser parser=new Parser(Environment.CommandLine,this);
        parser.Parse();

      } catch (Exception e) {

        // Any exception from parsing is logged and becomes return code 1, which makes LauncherMain
        // skip Run.
        if (log.IsFatalEnabled) log.Fatal(MethodBase.GetCurrentMethod().Name,e);
        _cfgConfig.MODULETRACE.fatal(e);
                
        return 1;
      }

      if (log.IsInfoEnabled) log.Info("Command line parsing finished");

      return 0;
    }

    #endregion

    #endregion

    #region "Proprietes abstraites de classe"

    #endregion

    #region "Méthodes abstraites de classe"

    #region "LauncherMain"

    /// <summary>
    /// Drives the whole launch: configuration, server provider, then Init, Parse and Run, then
    /// engine cleanup.
    /// </summary>
    public virtual int LauncherMain(string[] args) {
      int returnCode=0;

      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      if (log.IsDebugEnabled) log.Debug("[args=\""+args+"\"]");
      
      // ---- Config ----

      if (log.IsInfoEnabled) log.Info("Initialization of the main module console");
      // Must come first, because the account setters invoked during Parse use _cfgConfig.
      _cfgConfig=Config.getConfig(ConfigName);

      // ---- SERVEUR ----

      if (log.IsInfoEnabled) log.Info("Initialization of the Serveur Provider");
      // Initialized before parsing, since the account setters call ServeurProvider.
      ServeurProvider.init(new CVirtualConsole());

      if (log.IsInfoEnabled) log.Info("Calling parameters and launcher inits");
      returnCode=Init(args);

      if (log.IsInfoEnabled) log.Info("Calling parameters parsing E.P.");
      // Each stage runs only when the previous one returned 0; the first nonzero code is returned.
      if (returnCode==0) {
        returnCode=Parse(args);
        if (returnCode==0) {
          if (log.IsInfoEnabled) log.Info("Calling parameters running E.P.");
          returnCode=Run(args);
        }
      }

      if (log.IsInfoEnabled) log.Info("Calling sadfsq engine cleanup");
      // Runs whatever the return code, though not if an exception escapes an earlier step.
      SadFsq.CleanUpSadfsqEngine();

      return returnCode;
    }

    #endregion LauncherMain

    #endregion

  }
}
