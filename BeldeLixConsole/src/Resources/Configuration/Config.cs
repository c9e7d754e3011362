/*
 * Keeps named sets of string settings, each built by merging up to four XML files into one sorted
 * key/value table whose keys are the dotted element paths of the files' text-bearing elements. The
 * static constructor runs first: it reads the command line for a debug switch, picks the platform,
 * the user's config home and the install folder, and creates a first global trace. getConfig
 * builds each named set once under a lock and caches it by lower-cased name, and any non-default
 * request first builds the default set, because that set installs the global trace and the global
 * text helper that every other set reads. The instance constructor finds or generates a file,
 * loads the files with later ones overriding earlier ones, fills in and migrates keys, sets up
 * traces and debug mode. saveConfig writes a set's own keys back as nested XML, and Exit ends the
 * process with a coded message.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Threading;
using System.Xml;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Texts;
using log4net;
using log4net.Config;

namespace BeldeLix.Console.Resources.Configuration
{
    /// <summary>
    /// Config.
    /// </summary>
    public class Config : IDisposable
    {

        /// <summary>
        /// Exit code of a launcher whose target or configuration file can't be read.
        /// </summary>
        public const int CST_ERR_CONFIG = 0x1A;

        /// <summary>
        /// Name of config
        /// </summary>
        public readonly string CONFIGNAME;

        /// <summary>
        /// config (self reference)
        /// </summary>
        public readonly Config CONFIG;

        /// <summary>
        /// PRNG.
        /// </summary>
        public static readonly Random RANDOM_GENERATOR = new Random();

        /// <summary>
        /// Localisation of user's configuration.
        /// </summary>
        public static readonly string HOME;

        /// <summary>
        /// Localisation of software's configuration. <br />
        /// It must be writable.
        /// </summary>
        public static readonly string CONFIGHOME;

        /// <summary>
        /// Localisation of default software's configuration. <br />
        /// It can be read-only.
        /// </summary>
        public static readonly string DEFAULTCONFIGHOME;

        /// <summary>
        /// Location of global config file when local exist.
        /// </summary>
        private static readonly string GLOBALCONFIGFILE;

        /// <summary>
        /// Location of default global config file.
        /// </summary>
        private static readonly string DEFAULTGLOBALCONFIGFILE;

        /// <summary>
        /// Location of working config file.
        /// </summary>
        public readonly string CONFIGFILE;

        /// <summary>
        /// Location of default config file. 
        /// </summary>
        private readonly string DEFAULTCONFIGFILE;

        /// <summary>
        /// Filename of working config file.
        /// </summary>
        public readonly string CONFIGFILENAME ;

        /// <summary>
        /// Current OS.
        /// </summary>
        public static readonly string PLATFORM;

        /// <summary>
        /// Current platform type (x86/x64).
        /// </summary>
        public static readonly string PLATFORMTYPE;

        /// <summary>
        /// Current file separator.
        /// </summary>
        public static readonly string PLATFORMSEP;

        /// <summary>
        /// Default directory to store traces when not configured. <br />
        /// Used for global trace.
        /// </summary>
        public static string DEFAULTGLOBALTRACEDIRECTORY = null;

        /// <summary>
        /// Default type of trace when not configured. <br />
        /// Used for global trace.
        /// </summary>
        public static string DEFAULTGLOBALTRACETYPE = "file";

        /// <summary>
        /// Default filename to store traces when not configured. <br />
        /// Used for global trace.
        /// </summary>
        public static string DEFAULTGLOBALTRACEFILENAME = null;

        /// <summary>
        /// Default location to store traces when not configured. <br />
        /// Used for global trace.
        /// </summary>
        public static string DEFAULTGLOBALTRACEFILE = null;

        /// <summary>
        /// Current working trace object.
        /// </summary>
        public static ITrace GLOBALTRACE = null ;

        /// <summary>
        /// Current working text helper.
        /// </summary>
        public static IText GLOBALTEXTHELPER = null ;

        /// <summary>
        /// Module trace.
        /// </summary>
        public readonly ITrace MODULETRACE ;

        /// <summary>
        /// Lock object (used by threads).
        /// </summary>
        private static readonly object lockObj = new object();

        /// <summary>
        /// Table of configs.
        /// </summary>
        private static Hashtable tblConfig = new Hashtable();

        /// <summary>
        /// Table of parameters.
        /// </summary>
        private SortedList tblParams = new SortedList();

        /// <summary>
        /// Current config debug mode.
        /// </summary>
        public static readonly bool GDEBUG = false;

        /// <summary>
        /// Current config debug mode.
        /// </summary>
        public bool BDEBUG = false;

        /// <summary>
        /// Default local for texthelper.
        /// </summary>
        static private string strLang = null; 

        /// <summary>
        /// Log4net: log
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Fixes value of config to the ones in private value in config if specified.
        /// </summary>
        /// <param name="pstrDirParameter">Directory name</param>
        /// <param name="pstrDefaultParameter">Default directory name</param>
        private void addDirInConfigIfExistWithDefault(string pstrDirParameter, string pstrDefaultParameter)
        {
            // If the key is absent the default is stored; if present, the directory it names is
            // checked on disk and replaced by the default when missing, with two warnings on the
            // global trace. The default itself is neither checked nor created here. Every key name
            // goes through getModuleParameter, so a {0} in the template becomes this set's name.
            if (!containsKey(getModuleParameter(pstrDirParameter)))
            {
                addValue(getModuleParameter(pstrDirParameter), pstrDefaultParameter);
            }
            else
            {
                string strNameDir = getValue(getModuleParameter(pstrDirParameter));

                // Directory.Exists also returns false for a null or empty path, so an empty value
                // read from a file falls back to the default too.
                if (!Directory.Exists(strNameDir))
                {
                    GLOBALTRACE.warning("Directory " + strNameDir + " from parameter " + pstrDirParameter + " in config " + CONFIGNAME + " does not exists !");
                    GLOBALTRACE.warning("Using default value " + pstrDefaultParameter + " !");
                    addValue(getModuleParameter(pstrDirParameter),
                                   pstrDefaultParameter);
                }
            }
        }

        /// <summary>
        /// Constructor by default. <br />
        /// only used by getConfig(string).
        /// </summary>
        /// <param name="pstrNameConfig">Name of config to generate</param>
        /// <seealso cref="getConfig(string)"/>
        private Config(string pstrNameConfig)
        {
            // Builds one set in a fixed order: choose file names, make sure at least one candidate
            // file exists, seed path keys, load the four files, fill in defaults and migrate old
            // keys (default set only), set up the trace, decide debug mode, and for the default
            // set install the global text helper. Later steps read keys written by earlier ones,
            // for example the debug check reads what the file loads stored, so reordering steps
            // changes which value wins.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrNameConfig=\"" + pstrNameConfig + "\"]");
            }

            this.CONFIG = this;

            this.CONFIGNAME = pstrNameConfig;

            // These platform keys go in before any file is loaded, so a file holding the same keys
            // overwrites them.
            if (GDEBUG)
            {
                addValue(ConfigCST.CST_PLATFORM_KEY, PLATFORM);
                addValue(ConfigCST.CST_PLATFORMSEP_KEY, PLATFORMSEP);
                addValue(ConfigCST.CST_HOME_KEY, HOME);
                addValue(ConfigCST.CST_GDEBUG_KEY, GDEBUG.ToString());
            }

            // The default set uses the shared file name, so its CONFIGFILE and DEFAULTCONFIGFILE
            // are the same paths as GLOBALCONFIGFILE and DEFAULTGLOBALCONFIGFILE.
            if (ConfigCST.CST_DEFAULT_CONFIG.Equals(this.CONFIGNAME))
            {
                this.CONFIGFILENAME = ConfigCST.CST_DEFAULT_CONFIG_FILENAME;
            }
            else
            {
                // Any other set reads a file named after itself, for example set "net" reads
                // "net.xml"; getConfig passes the name in lower case.
                this.CONFIGFILENAME = this.CONFIGNAME + ".xml";
            }

            // Determining config files
            if (log.IsInfoEnabled)
            {
                log.Info(string.Format(@"Fixing config file name for {0} : {1}", this.CONFIGNAME, this.CONFIGFILENAME));
            }

            // The working file sits in the writable per-user home, the default file next to the
            // executable, both joined with the platform separator.
            this.CONFIGFILE = CONFIGHOME + PLATFORMSEP + this.CONFIGFILENAME;
            this.DEFAULTCONFIGFILE = DEFAULTCONFIGHOME + PLATFORMSEP + this.CONFIGFILENAME;

            if (log.IsInfoEnabled)
            {
                log.Info(@"Searching config file ...");
            }

            if (log.IsDebugEnabled)
            {
                log.Debug(string.Format(@"testing file {0} ...", this.CONFIGFILE));
            }

            // Candidates are checked from most specific to most general: working file, default
            // file, global file, default global file. Finding any one ends the search; only when
            // all four are missing is a starting file generated.
            if (!File.Exists(this.CONFIGFILE))
            {
                if (log.IsWarnEnabled)
                {
                    log.Warn(string.Format(@"Config file {0} doesn't exist ...", this.CONFIGFILE));
                }

                if (log.IsDebugEnabled)
                {
                    log.Debug(string.Format(@"testing file {0} ...", this.DEFAULTCONFIGFILE));
                }

                if (!File.Exists(DEFAULTCONFIGFILE))
                {
                    if (log.IsWarnEnabled)
                    {
                        log.Warn(string.Format(@"Config file {0} doesn't exist ...", this.DEFAULTCONFIGFILE));
                    }

                    if (log.IsDebugEnabled)
                    {
                        log.Debug(string.Format(@"testing file {0} ...", GLOBALCONFIGFILE));
                    }

                    if (!File.Exists(GLOBALCONFIGFILE))
                    {
                        if (log.IsWarnEnabled)
                        {                    
                            log.Warn(string.Format(@"Config file {0} doesn't exist ...", GLOBALCONFIGFILE));
                        }

                        if (log.IsDebugEnabled)
                        {
                            log.Debug(string.Format(@"testing file {0} ...", DEFAULTGLOBALCONFIGFILE));
                        }

                        if (!File.Exists(DEFAULTGLOBALCONFIGFILE))
                        {
                            if (log.IsWarnEnabled)
                            {
                                log.Warn(string.Format(@"Config file {0} doesn't exist ...", DEFAULTGLOBALCONFIGFILE));
                            }

                            // The generated document holds one section named after this set, so
                            // its values load as keys under config and this name. It is written to
                            // GLOBALCONFIGFILE, not to this set's own file.
                            try
                            {
                                XmlDocument xmlConfig = new XmlDocument();
                                // The current culture's two-letter language code picks a
                                // three-letter language value, and any language not listed stays
                                // "Eng". For example a culture whose code is "fr" gives "Fra", one
                                // whose code is "ja" gives "Eng".
                                string pstrLanguages = "Eng";

                                switch (System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName)
                                {
                                    case "fr":
                                        pstrLanguages = "Fra";
                                        break;
                                    case "it":
                                        pstrLanguages = "Ita";
                                        break;
                                    case "es":
                                        pstrLanguages = "Spa";
                                        break;
                                    case "pt":
                                        pstrLanguages = "Por";
                                        break;
                                    case "de":
                                        pstrLanguages = "Ger";
                                        break;
                                    case "ru":
                                        pstrLanguages = "Rus";
                                        break;
                                    case "pl":
                                        pstrLanguages = "Pol";
                                        break;
                                    case "zh":
                                        pstrLanguages = "Chi";
                                        break;
                                }

                                // The section element is named by CONFIGNAME, so the name must be
                                // a valid XML element name, or LoadXml below throws and the catch
                                // ends the process.
                                System.Text.StringBuilder strXMLString = new System.Text.StringBuilder();
                                strXMLString.Append(@"<config>");
                                strXMLString.Append(@"<").Append(this.CONFIGNAME).Append(@">");
                                strXMLString.Append(@"<resources><language><lang>");

                                strXMLString.Append(pstrLanguages);

                                strXMLString.Append(@"</lang></language></resources>");

                                // These starting values, 100000, 7200000, 1818 and
                                // "Administrateur", are the same ones the migration block below
                                // uses as fallbacks; keeping both places in step keeps generated
                                // and filled-in settings alike.
                                strXMLString.Append(@"<comm><timeout>");
                                strXMLString.Append(@"<short>");
                                strXMLString.Append(@"100000");
                                strXMLString.Append(@"</short>");
                                strXMLString.Append(@"<long>");
                                strXMLString.Append(@"7200000");
                                strXMLString.Append(@"</long>");
                                strXMLString.Append(@"</timeout></comm>");
                                strXMLString.Append(@"<adxd>");
                                strXMLString.Append(@"<port>");
                                strXMLString.Append(@"1818");
                                strXMLString.Append(@"</port>");
                                strXMLString.Append(@"<user>");
                                strXMLString.Append(@"Administrateur");
                                strXMLString.Append(@"</user>");
                                strXMLString.Append(@"</adxd>");
                                strXMLString.Append(@"</").Append(this.CONFIGNAME).Append(@">");
                                strXMLString.Append(@"</config>");

                                // The string is parsed before anything touches the disk, so a bad
                                // element name fails before the file is created.
                                xmlConfig.LoadXml(strXMLString.ToString());

                                //Saving file.

                                FileInfo fileLocation = new FileInfo(GLOBALCONFIGFILE);

                                // CreateDirectory builds the whole config home path and does
                                // nothing when it already exists, so a fresh account with no
                                // config folder still gets the file written.
                                Directory.CreateDirectory(fileLocation.DirectoryName);

                                // The writer emits a standalone XML declaration and indented
                                // output; Close flushes the file to disk.
                                XmlTextWriter xtw = new XmlTextWriter(GLOBALCONFIGFILE, System.Text.Encoding.UTF8);
                                xtw.Formatting = System.Xml.Formatting.Indented;
                                xtw.WriteStartDocument(true);
                                xmlConfig.WriteTo(xtw);
                                xtw.Close();
                            }
                            catch (Exception)
                            {
                                // Any failure while building or writing the starting file is
                                // logged to both log4net and the current global trace, then the
                                // process ends with code 20.
                                log.Fatal(String.Format(@"Config file {0} not found and no default files found !", this.CONFIGFILENAME));
                                GLOBALTRACE.fatal(String.Format(@"Config file {0} not found and no default files found !", this.CONFIGFILENAME));
                                Exit(20);
                            }
                        }
                    }
                }
            }

            // From here at least one candidate existed or was just written, yet each load below
            // still tolerates a missing or unreadable file.
            if (log.IsInfoEnabled)
            {
                log.Info(@"Config file found !");
            }

            // set all config params with declared build config
            // names must match names for CST_MODULE_* in ConfigCST.
            // decalred config folders first.
            addValue(ConfigCST.CST_CONFIG_HOME_KEY, CONFIGHOME);
            // The two home folders go under plain keys and the file locations under keys formatted
            // with this set's name; all are set before the files load, so a file holding the same
            // key overrides them.
            addValue(ConfigCST.CST_DEFAULT_CONFIG_HOME_KEY, DEFAULTCONFIGHOME);

            // other parameters
            addValue(getModuleParameter(ConfigCST.CST_MODULE_CONFIG_FILE_KEY), this.CONFIGFILE);
            // The default file name key always gets the shared default file name, whichever set
            // this is.
            addValue(getModuleParameter(ConfigCST.CST_MODULE_DEFAULT_CONFIGFILE_KEY), this.DEFAULTCONFIGFILE);
            addValue(getModuleParameter(ConfigCST.CST_MODULE_CONFIG_FILENAME_KEY), this.CONFIGFILENAME);
            addValue(getModuleParameter(ConfigCST.CST_MODULE_DEFAULT_CONFIG_FILENAME_KEY), ConfigCST.CST_DEFAULT_CONFIG_FILENAME);

            // loading parameters for a given config from file.
            // loading global config into table.
            loadConfigFile(DEFAULTGLOBALCONFIGFILE, true);
            // Load order decides precedence: addValue overwrites, so a key in the working file
            // beats the same key in the default file, which beats the global file, which beats the
            // default global file. Passing true keeps earlier values and turns a missing or
            // unreadable file into a logged error instead of an exit. For the default set the same
            // two files are each read twice, ending with the global file's values as before.
            loadConfigFile(GLOBALCONFIGFILE, true);
            loadConfigFile(DEFAULTCONFIGFILE, true);
            loadConfigFile(CONFIGFILE, true);

            // Only the default set fills in shared defaults and migrates obsolete keys; other sets
            // keep what their files hold apart from the language taken over further down.
            if (ConfigCST.CST_DEFAULT_CONFIG.Equals(this.CONFIGNAME))
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(@"Configuring global config ...");
                }

                // Temp and trace directories default to folders under the writable config home.
                addDirInConfigIfExistWithDefault(ConfigCST.CST_MODULE_TEMP_DIRECTORY_KEY, CONFIGHOME + PLATFORMSEP + ConfigCST.CST_DEFAULT_TEMP_DIRECTORY);

                addDirInConfigIfExistWithDefault(ConfigCST.CST_MODULE_TRACE_DIRECTORY_KEY, CONFIGHOME + PLATFORMSEP + ConfigCST.CST_DEFAULT_TRACE_DIRECTORY);

                // Trace type and trace file name only get defaults when absent; unlike the
                // directories, an existing value is kept without any check.
                if (!containsKey(getModuleParameter(ConfigCST.CST_MODULE_TRACE_TYPE_KEY)))
                {
                    addValue(getModuleParameter(ConfigCST.CST_MODULE_TRACE_TYPE_KEY), ConfigCST.CST_DEFAULT_TRACE_TYPE);
                }

                if (!containsKey(getModuleParameter(ConfigCST.CST_MODULE_TRACE_FILENAME_KEY)))
                {
                    addValue(getModuleParameter(ConfigCST.CST_MODULE_TRACE_FILENAME_KEY), ConfigCST.CST_DEFAULT_TRACE_FILENAME);
                }

                // set Directories globally.
                // config home is already set.

                // default and real locations
                string realResourcesHomeDirectory = DEFAULTCONFIGHOME + PLATFORMSEP + ConfigCST.CST_DEFAULT_RESOURCES_DIRECTORY;

                // The resources folder defaults to the install folder, and the language folder to
                // a subfolder of that default, not of any resources folder a file configured.
                addDirInConfigIfExistWithDefault(ConfigCST.CST_MODULE_RESOURCES_DIRECTORY_KEY, realResourcesHomeDirectory);

                addDirInConfigIfExistWithDefault(ConfigCST.CST_MODULE_RESOURCES_LANG_DIRECTORY_KEY, realResourcesHomeDirectory + PLATFORMSEP + ConfigCST.CST_DEFAULT_LANG_DIRECTORY);

                // The language type is always overwritten with "xmlfile", whatever the files
                // contain.
                addValue(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_TYPE_KEY), "xmlfile");

                // fix obsolete values if found !
                // fixed protocol for comm AKA lornetro.xml !
                delValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_OLD_PROTOCOL_KEY));

                // delValue ignores absent keys, so these removals do nothing on files without the
                // obsolete entries.
                delValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_OLD_SEQ_KEY));

                // old debug key
                delValue(getModuleParameter(ConfigCST.CST_OLD_CONFIG_DEBUG_KEY));

                // pratical fix, intef.lang is now wrong.
                // the correct name is resources.language.lang !
                if (!containsKey(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)))
                {
                    // Each migration below follows one rule: when the new key is missing, copy the
                    // old key's value over and delete the old key, or else store a built-in
                    // default. If both keys exist, the new one wins and the old one stays in the
                    // table.
                    if (containsKey(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_INTEF_LANG_KEY)))
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY), getValue(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_INTEF_LANG_KEY)));
                        delValue(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_INTEF_LANG_KEY));
                    }
                    else
                    {
                        // CST_DEFAULT_LANG is used here, not the culture-based value a generated
                        // file would hold.
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY), ConfigCST.CST_DEFAULT_LANG);
                    }
                }

                // pratical fix, comm.timeout.sequence.reply.reply is now wrong and duplicate with the upper. 
                // the correct name is comm.timeout.short !
                if (!containsKey(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)))
                {
                    if (containsKey(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_OLD_REPLY_KEY)))
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY), getValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_OLD_REPLY_KEY)));
                        delValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_OLD_REPLY_KEY));
                    }
                    else
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY), "100000");
                    }
                }

                // pratical fix, comm.timeout.sequence.reply.notreply is now wrong and duplicate with the upper.
                // the correct name is comm.timeout.long !
                if (!containsKey(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)))
                {
                    if (containsKey(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_OLD_LONG_KEY)))
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY), getValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_OLD_LONG_KEY)));
                        delValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_OLD_LONG_KEY));
                    }
                    else
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY), "7200000");
                    }
                }

                // Port and user follow the same rule; for example a file with only the old port
                // key set to 2000 ends with the new port key at "2000" and no old port key.
                if (!containsKey(getModuleParameter(ConfigCST.CST_MODULE_ADXD_PORT)))
                {
                    if (containsKey(getModuleParameter(ConfigCST.CST_MODULE_OLD_ADXD_PORT)))
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_ADXD_PORT), getValue(getModuleParameter(ConfigCST.CST_MODULE_OLD_ADXD_PORT)));
                        delValue(getModuleParameter(ConfigCST.CST_MODULE_OLD_ADXD_PORT));
                    }
                    else
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_ADXD_PORT), "1818");
                    }
                }

                if (!containsKey(getModuleParameter(ConfigCST.CST_MODULE_ADXD_USER)))
                {
                    if (containsKey(getModuleParameter(ConfigCST.CST_MODULE_OLD_ADXD_USER)))
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_ADXD_USER), getValue(getModuleParameter(ConfigCST.CST_MODULE_OLD_ADXD_USER)));
                        delValue(getModuleParameter(ConfigCST.CST_MODULE_OLD_ADXD_USER));
                    }
                    else
                    {
                        addValue(getModuleParameter(ConfigCST.CST_MODULE_ADXD_USER), "Administrateur");
                    }
                }
            }
            else
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(String.Format(@"Fixing parameter lang for config {0} from global config", this.CONFIGNAME));
                }
                // A non-default set always takes the language of the global text helper,
                // overriding any language its own files gave. GLOBALTEXTHELPER is assigned by the
                // default set's constructor, which getConfig runs first.
                addValue(getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY), GLOBALTEXTHELPER.getLang());
            }

            if (log.IsInfoEnabled)
            {
                log.Info(@"Configuring trace for config ...");
            }


            // MODULETRACE is readonly, so it gets its value either from RessourceHelper or, on any
            // exception, from the global trace, with the fallback announced on both log4net and
            // that trace.
            try
            {
                this.MODULETRACE = RessourceHelper.getModuleTrace(this);
            }
            catch (Exception e)
            {
                if (log.IsErrorEnabled)
                {
                    log.Error(String.Format(@"Could not get trace for config ""{0}""", pstrNameConfig), e);
                }

                if (log.IsInfoEnabled)
                {
                    log.Info(String.Format(@"Using global trace for config ""{0}""", pstrNameConfig));
                }

                GLOBALTRACE.info(String.Format(@"Using global trace for config ""{0}""", pstrNameConfig));

                // use global as default.
                this.MODULETRACE = GLOBALTRACE;
            }

            // Only the default set replaces the global trace, with its own module trace; until
            // then the trace made by the static constructor is the global one.
            if (ConfigCST.CST_DEFAULT_CONFIG.Equals(this.CONFIGNAME))
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(@"Fixing global trace ...");
                }

                // setGlobalTrace also records the trace type and, for a file trace, its directory,
                // file name and full path in the DEFAULTGLOBALTRACE statics that the debug block
                // below copies into the table.
                setGlobalTrace(this.MODULETRACE);

                if (GDEBUG)
                {
                    if (log.IsInfoEnabled)
                    {
                        log.Info(@"Debug mode on, fixing trace level ...");
                    }

                    // Here the trace is both module and global trace; the debug block further down
                    // sets the same level again.
                    this.MODULETRACE.setLevel(Trace.CSTDEBUGLEVEL);
                }
            }

            // fix trace storage infos
            if (GDEBUG)
            {
                // In debug mode the actual trace type replaces the configured one in the table, so
                // a dump or save shows where output really goes.
                addValue(getModuleParameter(ConfigCST.CST_MODULE_TRACE_TYPE_KEY), this.MODULETRACE.getTraceType());
            }

            if (this.MODULETRACE.getTraceType() == "file" && GDEBUG)
            {
                if (log.IsDebugEnabled)
                {
                    log.DebugFormat("Refresh trace config ...");
                }

                // The type string "file" is what allows the cast to FileTrace, as in
                // setGlobalTrace; FileInfo then splits the trace's full file name into folder,
                // name and full path for the three keys.
                FileInfo traceLocation = new FileInfo(((FileTrace)this.MODULETRACE).getFileFullName());
                addValue(getModuleParameter(ConfigCST.CST_MODULE_TRACE_DIRECTORY_KEY), traceLocation.DirectoryName);
                addValue(getModuleParameter(ConfigCST.CST_MODULE_TRACE_FILENAME_KEY), traceLocation.Name);
                addValue(getModuleParameter(ConfigCST.CST_MODULE_TRACE_FILE_KEY), traceLocation.FullName);
            }

            if (GDEBUG)
            {
                // These record the global trace location in every set's table, under names
                // formatted with this set's name. For a global trace whose type isn't "file" the
                // three location values are still null and are stored as null.
                addValue(getModuleParameter(ConfigCST.CST_GLOBAL_TRACE_DIRECTORY_KEY), DEFAULTGLOBALTRACEDIRECTORY);
                addValue(getModuleParameter(ConfigCST.CST_GLOBAL_TRACE_TYPE_KEY), DEFAULTGLOBALTRACETYPE);
                addValue(getModuleParameter(ConfigCST.CST_GLOBAL_TRACE_FILENAME_KEY), DEFAULTGLOBALTRACEFILENAME);
                addValue(getModuleParameter(ConfigCST.CST_GLOBAL_TRACE_FILE_KEY), DEFAULTGLOBALTRACEFILE);
            }

            if (log.IsDebugEnabled)
            {
                log.DebugFormat("Checking debug in config ...");
            }

            // If not in debug mode by cli with Console.vbs
            if (!GDEBUG)
            {
                // Config has debug
                if (containsKey(getModuleParameter(ConfigCST.CST_BDEBUG_KEY)))
                {
                    // Without the command-line switch, the set's own debug key decides: "true",
                    // "on" or "1", compared without regard to case, turn debug on; any other value
                    // or a missing key leaves BDEBUG false.
                    if (log.IsInfoEnabled)
                    {
                        log.Info(@"Config contains debug information, checking ...");
                    }

                    // For example a value of "ON" matches the second test, while "yes" matches
                    // none and leaves debug off.
                    if (string.Compare(getValue(getModuleParameter(ConfigCST.CST_BDEBUG_KEY)), "true", true) == 0
                         || string.Compare(getValue(getModuleParameter(ConfigCST.CST_BDEBUG_KEY)), "on", true) == 0
                         || string.Compare(getValue(getModuleParameter(ConfigCST.CST_BDEBUG_KEY)), "1", true) == 0)
                    {
                        if (log.IsInfoEnabled)
                        {
                            log.Info(@"Config debug on");
                        }

                        this.BDEBUG = true;
                        if (log.IsInfoEnabled)
                        {
                            log.Info(@"Fixing config trace level");
                        }
                        // The debug level is set on this set's trace only; for the default set
                        // that trace is also the global one.
                        this.MODULETRACE.setLevel(Trace.CSTDEBUGLEVEL);
                        this.MODULETRACE.debug(string.Format("Config {0} set debug on", this.CONFIGNAME));
                    }
                }
            }
            else
            // if debug mode forced by Console.vbs
            {
                // The command-line switch forces debug on for every set, whatever its debug key
                // holds.
                this.BDEBUG = true;
                if (log.IsInfoEnabled)
                {
                    log.Info(@"Fixing config trace level");
                }
                this.MODULETRACE.setLevel(Trace.CSTDEBUGLEVEL);
                this.MODULETRACE.debug(string.Format("Config {0} set debug on", this.CONFIGNAME));
            }

            // set keys
            addValue(getModuleParameter(ConfigCST.CST_BDEBUG_KEY), this.BDEBUG.ToString());

            // The debug key written just above now holds Boolean.ToString output, "True" or
            // "False", so a value of "on" or "1" reads back as "True"; the case-insensitive test
            // still accepts that on the next run if the set is saved.
            if (log.IsDebugEnabled)
            {
                log.DebugFormat("Checking global Text helper ...");
            }

            // Only the default set builds the text helper; without one the process ends with code
            // 58, because every later set reads GLOBALTEXTHELPER in its constructor.
            if (ConfigCST.CST_DEFAULT_CONFIG.Equals(this.CONFIGNAME))
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(@"Configuring global Text helper ...");
                }

                IText textHelper = RessourceHelper.getText(this);

                if (textHelper == null)
                {
                    log.Fatal(String.Format(@"Could not load TextHelper config ""{0}""", this.CONFIGNAME));
                    GLOBALTRACE.fatal(String.Format(@"Could not load TextHelper config ""{0}""", this.CONFIGNAME));
                    Exit(58);
                }

                if (log.IsInfoEnabled)
                {
                    log.Info(@"Fixing global Text helper ...");
                }

                setGlobalTextHelper(textHelper);

                // The startup banner goes to the global trace, which by now is this set's own
                // trace, and includes the informational version of the executing assembly.
                GLOBALTRACE.info(textHelper.getText("frmConsole"));
                GLOBALTRACE.info(textHelper.getText("lblVersion") + " - " + getConsoleVersion());
                GLOBALTRACE.info(textHelper.getText("lblCopyright"));
                GLOBALTRACE.info(textHelper.getText("lblCopyright2"));
            }

            if (log.IsInfoEnabled)
            {
                log.Info(String.Format(@"Loaded config ""{0}""", this.CONFIGNAME));
            }
            // The dump writes every key to this set's trace, but only when log4net debug logging
            // is on.
            dumpConfig();
        }


        /// <summary>
        /// Returns the Console version.
        /// </summary>
        /// <returns>Console version</returns>
        public string getConsoleVersion()
        {
                // Scans the executing assembly's attributes for
                // AssemblyInformationalVersionAttribute by exact type and returns its text; when
                // the assembly declares none, the empty string comes back.
                System.Reflection.Assembly curr =
                System.Reflection.Assembly.GetExecutingAssembly();

                object[] aattributes = curr.GetCustomAttributes(true);

                string informationalVersion = "";
                foreach (object attribute in aattributes)
                {
                    if (attribute.GetType() == typeof(System.Reflection.AssemblyInformationalVersionAttribute))
                    {
                        informationalVersion = ((System.Reflection.AssemblyInformationalVersionAttribute)attribute).InformationalVersion;
                    }
                }
                return informationalVersion;
        }


        /// <summary>
        /// Config's static constructor (immition).
        /// </summary>
        static Config()
        {

            // configure log4net
            log4net.Config.XmlConfigurator.ConfigureAndWatch(new FileInfo(@"log4net.xml"));

            // Runs once, before any other use of the class and so before any instance constructor:
            // it fixes the platform, the config homes and both global file paths, and creates the
            // first global trace. log4net was configured just above from log4net.xml, resolved
            // against the working directory and watched, so edits to that file apply while the
            // process runs.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            // Platform Type
            if (IntPtr.Size == 4)
            {
                // IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one, so this names the
                // bitness of the process, not of the operating system.
                PLATFORMTYPE = "x86";
            }
            else
            {
                PLATFORMTYPE = "x64";
            }

            // Determine CLI options
            string[] tblArgs = System.Environment.GetCommandLineArgs();

            // GetCommandLineArgs puts the program path first, which is why arguments ending in
            // "console.exe" are not reported. "/debug" and "-debug" match in any case and set
            // GDEBUG; any other argument is only warned about, and echoed on the console only when
            // an earlier argument already turned debug on. For "-x /DEBUG" the "-x" warning goes
            // to the log alone, then debug is set.
            foreach (string arg in tblArgs)
            {
                switch (arg.ToLower())
                {
                    case "/debug":
                    case "-debug":
                        if (log.IsInfoEnabled)
                        {
                            log.Info("Debug mode found");
                        }
                        GDEBUG = true;
                        if (log.IsDebugEnabled)
                        {
                            log.Debug("Debug mode fixed");
                            log.DebugFormat("GDEBUG={0}", GDEBUG);
                        }
                        continue;
                }

                // Process
                if (!arg.ToLower().EndsWith("console.exe"))
                {
                   if (log.IsWarnEnabled)
                    {
                        log.WarnFormat(@"Warning: Unsupported option ""{0}""", arg);
                    }

                    if (GDEBUG)
                    {
                        System.Console.WriteLine(String.Format(@"Warning: Unsupported option ""{0}""", arg));
                    }
                }

            }

            // Determining Platform
            switch (System.Environment.OSVersion.Platform)
            {
                // PlatformID.Unix and the value 128 both select Unix paths; every other value,
                // Win32NT and MacOSX included, takes the Windows branch.
                case PlatformID.Unix:
                case (PlatformID)128:
                    if (log.IsInfoEnabled)
                    {
                        log.Info("Running on Unix");
                    }

                    if (GDEBUG)
                    {
                        System.Console.WriteLine("Running on Unix");
                    }

                    PLATFORM = ConfigCST.CST_UNIX;
                    PLATFORMSEP = ConfigCST.CST_UNIX_SEP;
                    break;
                default:
                    if (log.IsInfoEnabled)
                    {
                        log.Info("Running on Windows");
                    }

                    if (GDEBUG)
                    {
                        System.Console.WriteLine("Running on Windows");
                    }

                    PLATFORM = ConfigCST.CST_WIN32;
                    PLATFORMSEP = ConfigCST.CST_WIN32_SEP;
                    break;
            }


            // determining locations
            Assembly myAssembl = Assembly.GetExecutingAssembly();
            // DEFAULTCONFIGHOME becomes the folder holding the executing assembly, read from its
            // Location.
            FileInfo myAssemble_file_info = new FileInfo(myAssembl.Location);

            if (log.IsDebugEnabled)
            {
                log.Debug("Determining HOME");
            }
            // On Unix the home variable is used with a hidden lower-case folder, on Windows the
            // application-data variable with capitalised folders. An unset variable yields null,
            // which concatenates as an empty string, so the path then starts at the separator.
            if (string.Compare(PLATFORM, ConfigCST.CST_UNIX, true) == 0)
            {
                HOME = System.Environment.GetEnvironmentVariable(ConfigCST.CST_UNIX_HOME);
                CONFIGHOME = HOME + PLATFORMSEP + ".brightleaf" + PLATFORMSEP + "console";
            }
            else
            {
                HOME = System.Environment.GetEnvironmentVariable(ConfigCST.CST_WIN32_APPDATA);
                CONFIGHOME = HOME + PLATFORMSEP + "Brightleaf" + PLATFORMSEP + "Console";
            }
            DEFAULTCONFIGHOME = myAssemble_file_info.DirectoryName;

            if (log.IsDebugEnabled)
            {
                log.DebugFormat(@"HOME={0}", HOME);
                log.DebugFormat(@"CONFIGHOME={0}", CONFIGHOME);
                log.DebugFormat(@"DEFAULTCONFIGHOME={0}", DEFAULTCONFIGHOME);
            }

            // Determining global config files
            GLOBALCONFIGFILE = CONFIGHOME + PLATFORMSEP + ConfigCST.CST_DEFAULT_CONFIG_FILENAME;
            // Both global files use the shared default file name, one in each of the two homes.
            DEFAULTGLOBALCONFIGFILE = DEFAULTCONFIGHOME + PLATFORMSEP + ConfigCST.CST_DEFAULT_CONFIG_FILENAME;

            if (log.IsDebugEnabled)
            {
                log.DebugFormat(@"GLOBALCONFIGFILE={0}", GLOBALCONFIGFILE);
                log.DebugFormat(@"DEFAULTGLOBALCONFIGFILE={0}", DEFAULTGLOBALCONFIGFILE);
            }

            // loading default tracing
            if (log.IsInfoEnabled)
            {
                log.Info("Configuring GLOBAL Trace");
            }

            // This first trace is the one the instance constructor and its fatal paths use until
            // the default set calls setGlobalTrace.
            GLOBALTRACE = TraceFactory.getTrace("console");

            if (log.IsInfoEnabled)
            {
                log.Info("Config inits finished with success.");
            }
        }

        /// <summary>
        /// Loads and append config from file by default.
        /// </summary>
        /// <param name="pstrFileName">Filename to load</param>
        /// <seealso cref="loadConfigFile(string, bool)"/>
        private void loadConfigFile(string pstrFileName)
        {
            // This overload loads in replace mode: the table is cleared first, and a file that
            // can't be loaded ends the process with code 27.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrFileName=\"" + pstrFileName + "\"]");
            }

            loadConfigFile(pstrFileName, false);
        }

        /// <summary>
        /// Saves config to file.
        /// </summary>
        /// <returns>success</returns>
        public bool saveConfig()
        {
            // Rebuilds an XML document from this set's keys and writes it to CONFIGFILE, creating
            // its folder if needed. Only keys that start with "config.", the set name and a dot,
            // all in lower case, are written, and keys ending in ".default" are left out; every
            // other key stays out. Any failure is logged to log4net and the module trace and the
            // method returns false.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }


            bool bRetour = true;
            // For set "net" the prefix is "config.net."; StartsWith compares case as well, so a
            // key stored with upper-case letters in those two parts is not written.
            string strPrefix = ("config." + this.CONFIGNAME + ".").ToLower();

            try
            {

                XmlDocument xmlConfig = new XmlDocument();

                xmlConfig.LoadXml(@"<config>" + "<" + this.CONFIGNAME.ToLower() + "/>" + @"</config>");

                // xmlInit is the section element named after the set; every key is written beneath
                // it.
                XmlNode xmlInit = xmlConfig.DocumentElement.FirstChild;

                ICollection strKeys = this.getkeys();

                // parse all keys
                foreach (string strKey in strKeys)
                {
                    if (strKey.StartsWith(strPrefix) && !strKey.EndsWith(".default"))
                    {
                        XmlNode xmlParam = xmlInit;

                        string[] strTBLKey = strKey.Split('.');

                        // Parts from index 2 on are the path below the section:
                        // "config.net.comm.timeout.short" walks or creates comm, then timeout,
                        // then short. Existing nodes are reused, so keys sharing a prefix end up
                        // in one subtree.
                        for (int i = 2; i < strTBLKey.Length; i++)
                        {
                                // select node
                                if (xmlParam.SelectSingleNode(@"./" + strTBLKey[i]) != null)
                                {
                                    xmlParam = xmlParam.SelectSingleNode(@"./" + strTBLKey[i]);
                                }
                                else
                                // create node
                                {
                                    XmlNode xmlParamChild = xmlConfig.CreateElement(strTBLKey[i]);

                                    // Text is only set on a newly created last element; if that
                                    // element already exists, its text is left as it is.
                                    if (i == strTBLKey.Length - 1)
                                    {
                                        xmlParamChild.InnerText = getValue(strKey);
                                    }

                                    xmlParam.AppendChild(xmlParamChild);
                                    xmlParam = xmlParamChild;
                                }
                        }
                    }
                }

                // Save file.
                Directory.CreateDirectory(new FileInfo(this.CONFIGFILE).DirectoryName);
                // The writer emits a standalone declaration and indented output, replacing any
                // existing file at that path.
                XmlTextWriter xtw = new XmlTextWriter(this.CONFIGFILE, System.Text.Encoding.UTF8);
                xtw.Formatting = System.Xml.Formatting.Indented;
                xtw.WriteStartDocument(true);
                xmlConfig.WriteTo(xtw);
                xtw.Close();
            }
            catch (Exception e)
            {
                if (log.IsErrorEnabled)
                {
                    log.Error(String.Format(@"Could not save config file ""{0}""", this.CONFIGFILE), e);
                }

                MODULETRACE.error(String.Format(@"Could not save config file ""{0}""", this.CONFIGFILE));
                MODULETRACE.error(e);

                bRetour = false;
            }

            return bRetour;
        }

        /// <summary>
        /// loads config from file by specifying overwrite by filename.
        /// </summary>
        /// <param name="pstrFileName">Filename to load</param>
        /// <param name="bAppend">Append</param>
        private void loadConfigFile(string pstrFileName, bool bAppend)
        {
            // Each element whose first child is text becomes one key, named by the element path
            // from the root joined with dots, with its InnerText as value. For
            // "<config><net><comm><timeout><short>100000</short>" the key is
            // "config.net.comm.timeout.short" and the value "100000". addValue overwrites, so in
            // append mode the file is layered over what the table already holds.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrFileName=\"" + pstrFileName + "\"" + ", bAppend=\"" + bAppend + "\"]");
            }

            // Without append the table is emptied first, which also drops the keys seeded before
            // loading.
            if (!bAppend)
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(String.Format(@"Loading configuration file ""{0}"" in config ""{1}"" ...", pstrFileName, this.CONFIGNAME));
                }
                tblParams.Clear();
            }
            else
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(String.Format(@"Appending configuration file ""{0}"" in config ""{1}"" ...", pstrFileName, this.CONFIGNAME));
                }
            }

            try
            {
                // Load config file
                XmlDocument xmlConfig = new XmlDocument();
                // A null XmlResolver stops Load from resolving external resources such as DTDs or
                // external entities.
                xmlConfig.XmlResolver = null;

                if (log.IsDebugEnabled)
                {
                    log.Debug(String.Format(@"Loading xml config file {0} ...", pstrFileName));
                }

                xmlConfig.Load(pstrFileName);

                // parsing file
                if (log.IsDebugEnabled)
                {
                    log.Debug(@"Selecting all nodes ...");
                }

                XmlNodeList nodes = xmlConfig.SelectNodes(@"//*");

                foreach (XmlNode node in nodes)
                {
                    // Elements without children are skipped, so an empty element such as "<lang/>"
                    // adds no key. An element whose first child is text counts even when child
                    // elements follow, and its InnerText then joins the text of all of them.
                    if (node.FirstChild is XmlText)
                    {
                        XmlNode tmpnode = node.ParentNode;

                        string pstrKey = node.Name;

                        // The walk stops at the document node, whose ParentNode is null, so the
                        // root element's name becomes the first part of the key.
                        while (tmpnode.ParentNode != null)
                        {
                            pstrKey = tmpnode.Name + "." + pstrKey;
                            tmpnode = tmpnode.ParentNode;
                        }

                        string pstrValue = node.InnerText;

                        addValue(pstrKey, pstrValue);
                    }
                }
            }
            catch (Exception e)
            {
                if (log.IsErrorEnabled)
                {
                    log.Error(String.Format(@"Could not load config file ""{0}""", pstrFileName), e);
                }

                // In append mode a load failure is only logged; in replace mode it ends the
                // process with code 27.
                if (!bAppend)
                {
                    log.Fatal(String.Format(@"Could not load config file ""{0}""", pstrFileName));
                    GLOBALTRACE.fatal(String.Format(@"Could not load config file ""{0}""", pstrFileName));
                    Exit(27);
                }
            }
        }

        /// <summary>
        /// Exit Console and dump error code on console.
        /// </summary>
        /// <param name="pnExitCode">Error code of Console</param>
        public static void Exit(int pnExitCode)
        {
            // Sets the process exit code, writes the message kept for that code in
            // CST_SADFSQ_ERROR_LIST to standard error and ends the process with Environment.Exit,
            // which doesn't return. The code is used directly as the lookup into that list, so it
            // needs an entry there.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pnExitCode=\"" + pnExitCode + "\"]");
            }

            System.Environment.ExitCode = pnExitCode;
            System.Console.Error.WriteLine(ConfigCST.CST_SADFSQ_ERROR_LIST[pnExitCode]);
            System.Environment.Exit(System.Environment.ExitCode);
        }

        /// <summary>
        /// Exit Console and dump error code and message on console.
        /// </summary>
        /// <param name="pnExitCode">Error code of Console</param>
        /// <param name="pstrMessage">Error message</param>
        public static void Exit(int pnExitCode, string pstrMessage)
        {
            // Behaves like Exit(int), with the given message written on the line after the coded
            // one.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pnExitCode=\"" + pnExitCode + "\"]");
            }

            System.Environment.ExitCode = pnExitCode;
            System.Console.Error.WriteLine(ConfigCST.CST_SADFSQ_ERROR_LIST[pnExitCode] + "\r\n" + pstrMessage);
            System.Environment.Exit(System.Environment.ExitCode);
        }

        /// <summary>
        /// Return keys from parameters table.
        /// </summary>
        /// <returns>Keys's list</returns>
        public ICollection getkeys()
        {
            // The keys come from the parameter table in its sorted order; saveConfig walks this
            // collection to decide what to write.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            return this.tblParams.Keys;
        }

        /// <summary>
        /// Dumps parameters to trace as debug.
        /// </summary>
        private void dumpConfig()
        {
            // Output goes to the module trace but is gated on log4net's debug level, not on the
            // trace's own level.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            // dump all config parameters
            if (log.IsDebugEnabled)
            {
                foreach (string strKey in this.tblParams.Keys)
                {
                    this.MODULETRACE.debug(string.Format("{0}={1}", strKey, this.tblParams[strKey]));
                }
            }
        }

        /// <summary>
        /// Verify if a key is setted.
        /// </summary>
        /// <param name="pstrKey">Key to check</param>
        /// <returns>key setted</returns>
        public bool containsKey(string pstrKey)
        {
            // Lookups match the stored key exactly, case included; a null key makes SortedList
            // throw ArgumentNullException.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            
            bool bRetour = tblParams.ContainsKey(pstrKey);

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrKey=\"" + pstrKey + "\"],configname=" + this.CONFIGNAME + ",containsKey=" + bRetour);
            }

            return bRetour;
        }

        /// <summary>
        /// Returns the value of a key
        /// </summary>
        /// <param name="pstrKey">Key to get</param>
        /// <returns>Value of key</returns>
        public string getValue(string pstrKey)
        {
            // A missing key gives null rather than an error, so callers that need a real value
            // test containsKey first, as the constructor does.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            string strRetour = (string)tblParams[pstrKey];

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrKey=\"" + pstrKey + "\"],configname=" + this.CONFIGNAME + ",getValue=" + strRetour);
            }

            return strRetour;
        }

        /// <summary>
        /// Sets value of a key.
        /// </summary>
        /// <param name="pstrKey">Key to set</param>
        /// <param name="pstrValue">value to set</param>
        public void SetValue(string pstrKey, string pstrValue)
        {
            // Public setter that only adds its own logging around addValue, with the same
            // insert-or-overwrite result.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrKey=\"" + pstrKey + "\",pstrValue=\"" + pstrValue + "\"],configname=" + this.CONFIGNAME);
            }

            addValue(pstrKey, pstrValue);
        }

        /// <summary>
        /// Adds value to a key. Sets new value if key already exists.
        /// </summary>
        /// <param name="pstrKey">Key to set</param>
        /// <param name="pstrValue">Value to set</param>
        public void addValue(string pstrKey, string pstrValue)
        {
            // Inserts a new key or overwrites an existing one; the old value is only read for the
            // debug log. Null values are stored as given.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrKey=\"" + pstrKey + "\",pstrValue=\"" + pstrValue + "\"],configname=" + this.CONFIGNAME);
            }

            if (!containsKey(pstrKey))
            {
                this.tblParams.Add(pstrKey, pstrValue);

                if (log.IsDebugEnabled)
                {
                    log.Debug("Value Appended : [pstrKey=\"" + pstrKey + "\",pstrValue=\"" + pstrValue + "\"],configname=" + this.CONFIGNAME);
                }
            }
            else
            {
                string strOldValue = (string)tblParams[pstrKey];

                tblParams[pstrKey] = pstrValue;

                if (log.IsDebugEnabled)
                {
                    log.Debug("Value Updated : [pstrKey=\"" + pstrKey + "\",strOldValue=\"" + strOldValue + "\",pstrValue=\"" + pstrValue + "\"],configname=" + this.CONFIGNAME);
                }
            }
        }

        /// <summary>
        /// Deletes a key.
        /// </summary>
        /// <param name="pstrKey">Key to delete</param>
        public void delValue(string pstrKey)
        {
            // Removing a key that isn't there does nothing, which lets the constructor drop
            // obsolete keys without checking first.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrKey=\"" + pstrKey + "\"],configname=" + this.CONFIGNAME);
            }


            if (containsKey(pstrKey))
            {
                tblParams.Remove(pstrKey);

                if (log.IsDebugEnabled)
                {
                    log.Debug("key removed : [pstrKey=\"" + pstrKey + "\"],configname=" + this.CONFIGNAME);
                }
            }
        }

        /// <summary>
        /// Formats string with actual config name.
        /// </summary>
        /// <param name="pstrParameter">Variable name to format</param>
        /// <returns>Variable formated</returns>
        public string getModuleParameter(string pstrParameter)
        {
            // Fills {0} in a key template with this set's name through string.Format. For example
            // the template "a.{0}.b" in set "net" gives "a.net.b"; a template without placeholders
            // comes back unchanged, while one holding {1} or an unmatched brace makes Format throw
            // FormatException.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            string strRetour = string.Format(pstrParameter, this.CONFIGNAME);
            return strRetour;
        }

        /// <summary>
        /// Sets global trace parameters.
        /// </summary>        
        /// <param name="pTrace">trace to set as global</param>
        private static void setGlobalTrace(ITrace pTrace)
        {
            // Records the trace type; for a "file" trace it also records the folder, file name and
            // full path of the FileTrace's file, then makes the trace global. For any other type
            // the three location statics keep their earlier values.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pTrace=\"" + pTrace + "\"]");
            }

            DEFAULTGLOBALTRACETYPE = pTrace.getTraceType();

            if (pTrace.getTraceType() == "file")
            {
                FileInfo traceLocation = new FileInfo(((FileTrace)pTrace).getFileFullName());
                DEFAULTGLOBALTRACEDIRECTORY = traceLocation.DirectoryName;
                DEFAULTGLOBALTRACEFILENAME = traceLocation.Name;
                DEFAULTGLOBALTRACEFILE = traceLocation.FullName;

                if (log.IsDebugEnabled)
                {
                    log.DebugFormat(@"DEFAULTGLOBALTRACEDIRECTORY={0}", DEFAULTGLOBALTRACEDIRECTORY);
                    log.DebugFormat(@"DEFAULTGLOBALTRACEFILENAME={0}", DEFAULTGLOBALTRACEFILENAME);
                    log.DebugFormat(@"DEFAULTGLOBALTRACEFILE={0}", DEFAULTGLOBALTRACEFILE);
                }
            }
            GLOBALTRACE = pTrace;
        }

        /// <summary>
        /// Sets global TextHelper.
        /// </summary>
        /// <param name="pTexts">text object</param>
        private static void setGlobalTextHelper(IText pTexts)
        {
            // Also caches the helper's language in strLang, so the helper must not be null; the
            // constructor checks for null before calling this.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pTexts=\"" + pTexts + "\"]");
            }

            GLOBALTEXTHELPER = pTexts;
            strLang = GLOBALTEXTHELPER.getLang();
        }

        /// <summary>
        /// Return general config.
        /// </summary>
        /// <returns>Config object</returns>
        public static Config getConfig()
        {
            // Shortcut for the default set, which getConfig(string) builds on first use and caches
            // afterwards.
            return getConfig(ConfigCST.CST_DEFAULT_CONFIG);
        }

        /// <summary>
        /// Returns config keys.
        /// </summary>
        /// <returns>List of keys</returns>
        public static ICollection getConfigKeys()
        {
            // Returns the lower-cased names of the sets built so far, read from the cache without
            // taking the lock.
            return tblConfig.Keys;
        }

        /// <summary>
        /// Returns a config object by name of config and not the filename.
        /// </summary>
        /// <param name="pstrNameConfig">Name of config to get</param>
        /// <returns>Config object</returns>
        public static Config getConfig(string pstrNameConfig)
        {
            // Builds each set once and hands back the same instance afterwards; names that differ
            // only in case share one instance, because the cache key is lower-cased. A null name
            // throws ArgumentNullException before anything else happens.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                log.Debug("[pstrNameConfig=\"" + pstrNameConfig + "\"]");
            }

            if (pstrNameConfig == null)
            {
                throw new ArgumentNullException();
            }

            // A non-default request first makes sure the default set exists, because any other
            // set's constructor reads GLOBALTEXTHELPER, which only the default set's constructor
            // assigns. This test compares the name as given, before lower-casing.
            if (!pstrNameConfig.Equals(ConfigCST.CST_DEFAULT_CONFIG))
            {
                if (log.IsDebugEnabled)
                {
                    log.Debug(@"verify and configure global");
                }
                getConfig();
            }

            Config objRetour = null;

            string strConfigName = pstrNameConfig.ToLower();

            if (GDEBUG)
            {
                GLOBALTRACE.debug(string.Format(@"Ask for config ""{0}""", strConfigName));
            }

            // The check and the insert share one lock, so two threads asking for the same new name
            // build it only once; the whole constructor, file loads included, runs inside the
            // lock. If the constructor calls Exit, the process ends before the insert.
            lock (lockObj)
            {
                if (!tblConfig.Contains(strConfigName.ToLower()))
                {
                    if (log.IsInfoEnabled)
                    {
                        log.InfoFormat("New config {0}", strConfigName);
                    }
                    objRetour = new Config(strConfigName);
                    tblConfig.Add(strConfigName.ToLower(), objRetour);
                }
                else
                {
                    objRetour = (Config)tblConfig[strConfigName.ToLower()];
                }
            } // lock

            if (GDEBUG)
            {
                GLOBALTRACE.debug(string.Format(@"Get ""{0}"" for ""{1}"" config", objRetour.ToString() + "(" + objRetour.GetHashCode() + ")", strConfigName));
            }

            return objRetour;
        }

        /// <summary>
        /// IDispose implemantation.
        /// </summary>
        public void Dispose()
        {
        }

    }
}
