/*
 * Resolves the resources a module needs from its Config: trace outputs, text helpers, the temp
 * directory, images, icons, help files and fixed resource paths. Each lookup reads module-scoped
 * keys through getModuleParameter and builds paths by joining parts with Config.PLATFORMSEP. When
 * a key is missing, a type is unknown or loading throws, most methods do not raise an error.
 * Instead they report the problem and fall back to the global trace, the global text helper, a
 * default directory, or null for images, icons and help. The text, temp, image, icon and help
 * methods write to pConfig.MODULETRACE without a null check, so that trace must already be set on
 * the config.
 */
using System;


using log4net;
using System.Reflection;

using System.IO;

using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using System.Drawing;


namespace BeldeLix.Console.Resources
{
    /// <summary>
    /// Les classes Hélper communes
    /// </summary>
    public class RessourceHelper
    {
        /// <summary>
        /// Static log4net logger named after this class. Every call below is guarded by the
        /// matching IsXxxEnabled check, so message strings are only built when that level is
        /// active.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Private constructor: every member is static, so the class cannot be instantiated from
        /// outside.
        /// </summary>
        private RessourceHelper() {
            if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
        }

        /// <summary>
        /// La Trace globale
        /// </summary>
        /// <returns>La trace globale</returns>
        public static ITrace getGlobalTrace()
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            // Every fallback path in this class that gives up on a module-specific trace ends by
            // returning this shared global trace.
            return Config.GLOBALTRACE;
        }

        /// <summary>
        /// Créé la Trace du module à partir de sa configuration
        /// </summary>
        /// <param name="pConfig">La configuration</param>
        /// <returns>La trace du module</returns>
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static ITrace getModuleTrace(Config pConfig)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }

            if (log.IsDebugEnabled)
            {
                // This runs before the null check, so a null config is still logged; concatenating
                // null yields an empty string here.
                log.Debug("[pConfig=\"" + pConfig + "\"]");
            }

            if (pConfig == null)
            {               
                throw new ArgumentNullException("config");
            }

            // An already configured module trace short-circuits everything below, and none of the
            // trace keys are read. The trace built further down is returned without being stored
            // on pConfig, so a later call rebuilds it unless MODULETRACE has been set.
            if (pConfig.MODULETRACE != null)
            {
                if (log.IsInfoEnabled)
                {
                    log.InfoFormat("Trace for module {0} already configured !",pConfig.CONFIGNAME);
                }

                return pConfig.MODULETRACE;
            }

            if (log.IsInfoEnabled)
            {
                log.InfoFormat("Configuring Trace for module {0}", pConfig.CONFIGNAME);
            }

            // The trace type key is module-scoped via getModuleParameter. If it is absent, the
            // final else branch logs the gap and returns the global trace.
            if (pConfig.containsKey(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TRACE_TYPE_KEY)))
            {
                String lstrTraceType=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TRACE_TYPE_KEY));

                // The comparison ignores case, so "Console" or "CONSOLE" also select the console
                // trace. A null value compares below any string and falls through to the
                // wrong-type branch.
                if (String.Compare(lstrTraceType, "console", true)==0)
                {
                    return TraceFactory.getTrace("console");
                }
                else if (String.Compare(lstrTraceType, "file", true)==0)
                {
                    String lstrTraceDir;

                    // The directory key is optional. Without it the trace goes under
                    // Config.DEFAULTGLOBALTRACEDIRECTORY.
                    if(pConfig.containsKey(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TRACE_DIRECTORY_KEY)))
                    {
                        lstrTraceDir=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TRACE_DIRECTORY_KEY));
                    }
                    else
                    {
                        if (log.IsDebugEnabled)
                        {
                            log.Debug(string.Format("Using Config.DEFAULTGLOBALTRACEDIRECTORY trace for config \"{0}\"",pConfig.CONFIGNAME));
                        }

                        lstrTraceDir=Config.DEFAULTGLOBALTRACEDIRECTORY;
                    }

                    // The directory is created on demand. If creation throws (bad path, no
                    // rights), the method reports the failure and returns the global trace without
                    // trying to open the file.
                    if (!Directory.Exists(lstrTraceDir))
                    {
                        try
                        {
                            if (log.IsInfoEnabled)
                            {
                                log.Info(string.Format("Creating trace directory {1} for config \"{0}\"", pConfig.CONFIGNAME, lstrTraceDir));
                            }

                            Directory.CreateDirectory(lstrTraceDir);  
                        }
                        catch (Exception e)
                        {
                            if (log.IsErrorEnabled)
                            {
                                log.Error(string.Format("Could not create trace directory {1} for config \"{0}\"", pConfig.CONFIGNAME, lstrTraceDir),e);
                            }

                            if (log.IsInfoEnabled)
                            {
                                log.Info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));
                            }

                            // The failure is written to the global trace itself, because no module
                            // trace exists yet at this point.
                            Config.GLOBALTRACE.error(string.Format("Could not create trace directory \"{0}\" for config \"{1}\"", lstrTraceDir,pConfig.CONFIGNAME));
                            Config.GLOBALTRACE.error(e);
                            Config.GLOBALTRACE.info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));

                            return getGlobalTrace();
                        }
                    }

                    String lstrTraceFile;

                    // The file name key is optional and defaults to
                    // ConfigCST.CST_DEFAULT_TRACE_FILENAME.
                    if(pConfig.containsKey(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TRACE_FILENAME_KEY)))
                    {
                        lstrTraceFile=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TRACE_FILENAME_KEY));
                    }
                    else
                    {
                        if (log.IsDebugEnabled)
                        {
                            log.Debug(string.Format("Using ConfigCST.CST_DEFAULT_TRACE_FILENAME trace for config \"{0}\"", pConfig.CONFIGNAME));
                        }

                        lstrTraceFile=ConfigCST.CST_DEFAULT_TRACE_FILENAME;
                    }

                    // Plain string joining: a directory "logs", separator "/" and file "mod.log"
                    // give "logs/mod.log". A directory value that already ends with the separator
                    // produces a doubled separator.
                    String lstrTraceFilePath= lstrTraceDir + Config.PLATFORMSEP + lstrTraceFile;

                    try
                    {
                        if (log.IsInfoEnabled)
                        {
                            log.Info(string.Format("Creating trace file {1} for config \"{0}\"", pConfig.CONFIGNAME, lstrTraceFilePath));
                        }

                        // The factory may throw while opening the file. The catch below only
                        // reports the error, and control then falls through to the global-trace
                        // fallback.
                        return TraceFactory.getTrace("file", lstrTraceFilePath);
                    }
                    catch (Exception e)
                    {
                        if (log.IsErrorEnabled)
                        {
                            log.Error(string.Format("Could not create trace directory {1} for config \"{0}\"", pConfig.CONFIGNAME, lstrTraceDir),e);
                        }

                        Config.GLOBALTRACE.error(string.Format("Could not create trace file \"{0}\" for config \"{1}\"", lstrTraceFilePath, pConfig.CONFIGNAME));
                        Config.GLOBALTRACE.error(e);
                    }

                    // Reached only when the file trace could not be created, because success
                    // returns from inside the try.
                    if (log.IsInfoEnabled)
                    {
                        log.Info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));
                    }

                    Config.GLOBALTRACE.info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));

                    return getGlobalTrace();
                }
                else
                {
                    // Any type other than console or file is reported as an error against
                    // CONFIGFILENAME, and the global trace is used.
                    if (log.IsWarnEnabled)
                    {
                        log.WarnFormat("Trace for module {0} not configured, wrong type key for trace in config ",pConfig.CONFIGNAME);
                    }
                    
                    if (log.IsInfoEnabled)
                    {
                        log.Info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));
                    }

                    Config.GLOBALTRACE.error(string.Format("Wrong trace type \"{0}\" in config \"{1}\"", lstrTraceType, pConfig.CONFIGFILENAME));
                    Config.GLOBALTRACE.info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));

                    return getGlobalTrace();
                }
            }
            else
            {
                // A missing type key is not treated as an error: the global trace only gets a
                // debug line before it is returned.
                if (log.IsWarnEnabled)
                {
                    log.WarnFormat("Trace for module {0} not configured, no type key for trace in config ",pConfig.CONFIGNAME);
                }

                if (log.IsInfoEnabled)
                {
                    log.Info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));
                }

                Config.GLOBALTRACE.debug(string.Format("Trace for config \"{0}\" not configured",pConfig.CONFIGNAME));
                Config.GLOBALTRACE.info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));

                return getGlobalTrace();
            }
        }

        /// <summary>
        /// Retourne une Trace donnée du module représenté par la configuration passée en paramètre
        /// </summary>
        /// <param name="pstrName">Le nom de la trace</param>
        /// <param name="pConfig">La configuration</param>
        /// <returns>La trace voulue</returns>
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static ITrace getTrace(string pstrName, Config pConfig)
        {
            // Both arguments are required. The name selects one named trace among several a module
            // may declare.
            if (pstrName == null)
            {
                throw new ArgumentNullException("name");
            }

            if (pConfig == null)
            {               
                throw new ArgumentNullException("config");
            }

            // Builds the key stem for this named trace. With a module prefix "m.", a trace
            // category "trace" and the name "sql", the stem would be "m.trace.sql", and the TYPE,
            // FILE, FILENAME and DIRECTORY suffixes are appended to it. Unlike getModuleTrace,
            // this method neither consults MODULETRACE nor creates missing directories.
            String lstrKeyPrefix = pConfig.getModuleParameter(ConfigCST.CST_MODULE_CONFIG_PREFIX) + ConfigCST.CST_CATEGORY_TRACE + "." + pstrName;

            if (pConfig.containsKey(lstrKeyPrefix + ConfigCST.CST_CATEGORY_TYPE))
            {
                String lstrTraceType=pConfig.getValue(lstrKeyPrefix + ConfigCST.CST_CATEGORY_TYPE);

                // The type test ignores case, as in getModuleTrace.
                if (String.Compare(lstrTraceType, "console", true)==0)
                {
                    return TraceFactory.getTrace("console");
                }
                else if (String.Compare(lstrTraceType, "file", true)==0)
                {
                    String lstrTraceFilePath;

                    // A FILE key holds a complete path and takes precedence over the FILENAME and
                    // DIRECTORY pair.
                    if(pConfig.containsKey(lstrKeyPrefix + ConfigCST.CST_CATEGORY_FILE))
                    {
                        try
                        {
                            return TraceFactory.getTrace("file",pConfig.getValue(lstrKeyPrefix + ConfigCST.CST_CATEGORY_FILE));
                        }
                        catch(Exception e)
                        {
                            Config.GLOBALTRACE.error(string.Format("Could not create trace file \"{0}\" for \"{1}\" in config \"{2}\"", pConfig.getValue(lstrKeyPrefix + ConfigCST.CST_CATEGORY_FILE), pstrName,pConfig.CONFIGNAME));
                            Config.GLOBALTRACE.error(e);
                        }

                        // Reached only after the factory threw for the configured FILE path.
                        Config.GLOBALTRACE.info(string.Format("Using global trace for \"{1}\" in config \"{0}\"", pConfig.CONFIGNAME,pstrName));

                        return getGlobalTrace();
                    }
                    else if(pConfig.containsKey(lstrKeyPrefix + ConfigCST.CST_CATEGORY_FILENAME))
                    {
                        lstrTraceFilePath="";

                        if(pConfig.containsKey(lstrKeyPrefix + ConfigCST.CST_CATEGORY_DIRECTORY))
                        {
                            lstrTraceFilePath=pConfig.getValue(lstrKeyPrefix + ConfigCST.CST_CATEGORY_DIRECTORY) + Config.PLATFORMSEP + pConfig.getValue(lstrKeyPrefix + ConfigCST.CST_CATEGORY_FILENAME);
                        }
                        else
                        {
                            // The module trace directory is read here without a containsKey check.
                            // Unlike getModuleTrace, this does not fall back to
                            // DEFAULTGLOBALTRACEDIRECTORY.
                            lstrTraceFilePath=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TRACE_DIRECTORY_KEY)) + Config.PLATFORMSEP + pConfig.getValue(lstrKeyPrefix + ConfigCST.CST_CATEGORY_FILENAME);
                        }

                        try
                        {
                            return TraceFactory.getTrace("file",lstrTraceFilePath);
                        }
                        catch(Exception e)
                        {
                            Config.GLOBALTRACE.error(string.Format("Could not create trace file \"{0}\" for \"{1}\" in config \"{2}\"", lstrTraceFilePath, pstrName,pConfig.CONFIGNAME));
                            Config.GLOBALTRACE.error(e);
                        }

                        // Reached only when the factory threw for the combined directory and file
                        // name path.
                        Config.GLOBALTRACE.info(string.Format("Using global trace for \"{1}\" in config \"{0}\"", pConfig.CONFIGNAME,pstrName));

                        return getGlobalTrace();
                    }
                    else
                    {
                        // A file trace with neither FILE nor FILENAME cannot be opened. This is
                        // reported as an error and the global trace is returned.
                        Config.GLOBALTRACE.error(string.Format("Filename not configured for trace \"{1}\" in config \"{0}\"",pConfig.CONFIGFILENAME,pstrName));
                        Config.GLOBALTRACE.info(string.Format("Using global trace for \"{1}\" in config \"{0}\"", pConfig.CONFIGNAME, pstrName));

                        return getGlobalTrace();
                
                    }
                }
                else
                {
                    // Unknown trace type: a warning goes to log4net, an error naming the bad value
                    // goes to the global trace, and the global trace is returned.
                    if (log.IsWarnEnabled)
                    {
                        log.WarnFormat("Trace for module {0} not configured, wrong type key for trace {1} in config ", pConfig.CONFIGNAME, lstrKeyPrefix);
                    }

                    if (log.IsInfoEnabled)
                    {
                        log.Info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));
                    }

                    Config.GLOBALTRACE.error(string.Format("Wrong trace type \"{0}\" for trace \"{2}\" in config \"{1}\"", lstrTraceType, pConfig.CONFIGFILENAME,pstrName));
                    Config.GLOBALTRACE.info(string.Format("Using global trace for \"{1}\" in config \"{0}\"", pConfig.CONFIGNAME,pstrName));

                    return getGlobalTrace();
                }
            }
            else
            {
                // No type key for this named trace: only a warning goes to the global trace, which
                // is then returned in its place.
                if (log.IsWarnEnabled)
                {
                    log.WarnFormat("Trace for module {0} not configured, no type key for trace {1} in config ",pConfig.CONFIGNAME, lstrKeyPrefix);
                }

                if (log.IsInfoEnabled)
                {
                    log.Info(string.Format("Using global trace for config \"{0}\"", pConfig.CONFIGNAME));
                }

                Config.GLOBALTRACE.warning(string.Format("Trace \"{1}\" for config \"{0}\" not configured", pConfig.CONFIGNAME, pstrName));
                Config.GLOBALTRACE.info(string.Format("Using global trace for \"{1}\" in config \"{0}\"", pConfig.CONFIGNAME, pstrName));

                return getGlobalTrace();
            }
        }

        /// <summary>
        /// La TextHelper globale
        /// </summary>
        /// <returns>La text helper globale</returns>
        public static IText getGlobalTextHelper()
        {
            // Shared text helper used whenever a module-specific one cannot be loaded.
            return Config.GLOBALTEXTHELPER;
        }

        /// <summary>
        /// La Text helper associée à une langue
        /// </summary>
        /// <param name="pstrLang">La langue</param>
        /// <param name="pConfig">La configuration</param>
        /// <returns>La text helper correspondante</returns>
        /// @see BeldeLix.Console.Resources.Texts.IText
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static IText getText(String pstrLang, Config pConfig)
        {
            if (pstrLang == null)
            {               
                throw new ArgumentNullException("lang");
            }

            if (pConfig == null)
            {
                throw new ArgumentNullException("config");
            }

            // The language resource type is read without a containsKey check. Only "xmlfile", in
            // any case, loads a file; any other value, null included, leads to the global text
            // helper.
            String lstrLangType=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_TYPE_KEY));

            if (String.Compare(lstrLangType, "xmlfile", true)==0)
            {
                String lstrLangDir=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_DIRECTORY_KEY));
                // One XML file per language: directory "lang" and language "fr" give
                // "lang/fr.xml".
                String lstrLangFilePath=lstrLangDir + Config.PLATFORMSEP + pstrLang + ".xml";

                try
                {
                    return TextFactory.getTextHelper("xmlfile", lstrLangFilePath);
                }
                catch(Exception e)
                {
                    // Load failures go to the module trace, which therefore must be non-null, and
                    // control falls through to the global text helper.
                    pConfig.MODULETRACE.error(string.Format("Could not load TextHelper file \"{0}\" in config \"{1}\"", lstrLangFilePath,pConfig.CONFIGNAME));
                    pConfig.MODULETRACE.error(e);
                }

                pConfig.MODULETRACE.info(string.Format("Using global TextHelper in config \"{0}\"",pConfig.CONFIGNAME));

                return getGlobalTextHelper();
            }
            else
            {
                // An unsupported type is only reported when Config.GDEBUG is on; otherwise the
                // fallback to the global helper is silent.
                if (Config.GDEBUG)
                {
                    pConfig.MODULETRACE.debug(string.Format("Wrong TextHelper type \"{0}\" in config \"{1}\"",lstrLangType, pConfig.CONFIGFILENAME));
                }

                if (Config.GDEBUG)
                {
                    pConfig.MODULETRACE.debug(string.Format("Using global TextHelper in config \"{0}\"",pConfig.CONFIGNAME));
                }

                return getGlobalTextHelper();
            }
        }

        /// <summary>
        /// La Text helper associée à la langue indiquée dans la configuration
        /// </summary>
        /// <param name="pConfig">La configuration</param>
        /// <returns>La text helper correspondante</returns>
        /// @see BeldeLix.Console.Resources.Texts.IText
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static IText getText(Config pConfig)
        {
            if (pConfig == null)
            {
                throw new ArgumentNullException("config");
            }

            // The language code comes from the module's lang key, and the two-argument overload
            // does the loading. If no value is returned, the error is reported and the global
            // helper is used.
            String lstrLang=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY));

            if (lstrLang!=null)
            {
                return getText(lstrLang, pConfig);
            }
            else
            {
                pConfig.MODULETRACE.error(string.Format("Parameter Lang not configured in config \"{0}\"",pConfig.CONFIGFILENAME));
                pConfig.MODULETRACE.info(string.Format("Using global TextHelper in config \"{0}\"",pConfig.CONFIGNAME));

                return getGlobalTextHelper();
            }

        }

        /// <summary>
        /// Retourne le répertoire temporaire indiqué dans la configuration
        /// </summary>
        /// <param name="pConfig">La configuration</param>
        /// <returns>Le chemin vers le répertoire temporaire</returns>
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static String getTempDirectory(Config pConfig)
        {
            // The temp directory key is module-scoped. When present, its directory is created if
            // it does not exist yet.
            if (pConfig.containsKey(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TEMP_DIRECTORY_KEY)))
            {
                String lstrTempDir=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_TEMP_DIRECTORY_KEY));

                try
                {
                    // The configured string is returned unchanged afterwards, not the normalised
                    // full path of the DirectoryInfo.
                    DirectoryInfo ldir= new DirectoryInfo(lstrTempDir);

                    if (!ldir.Exists)
                    {
                        ldir.Create();
                    }
                }
                catch(Exception e)
                {
                    pConfig.MODULETRACE.error(string.Format("Could not get temp directory info for module \"{0}\"", pConfig.CONFIGNAME));
                    pConfig.MODULETRACE.error(e);

                    // When the module's own directory cannot be checked or created, a non-default
                    // config retries with the default config. For the default config itself, the
                    // exception is rethrown to the caller.
                    if (pConfig.CONFIGNAME != ConfigCST.CST_DEFAULT_CONFIG)
                    {
                        if (Config.GDEBUG)
                        {
                            pConfig.MODULETRACE.debug(string.Format("Using global temp directory for module \"{0}\"",pConfig.CONFIGNAME));
                        }

                        // The recursion stops after one level as long as getConfig returns a
                        // config named CST_DEFAULT_CONFIG, because that config skips this branch
                        // and either returns or throws.
                        return getTempDirectory(Config.getConfig(ConfigCST.CST_DEFAULT_CONFIG));
                    }

                    throw e;
                }

                return lstrTempDir;
            }
            else
            {
                if (Config.GDEBUG)
                {
                    pConfig.MODULETRACE.debug(string.Format("Using global temp directory for module \"{0}\"",pConfig.CONFIGNAME));
                }

                // A missing temp directory key defers entirely to the default config. The
                // directory there is created if needed, just as for a module. The default
                // config itself falls back to the system temp path.
                if (pConfig.CONFIGNAME != ConfigCST.CST_DEFAULT_CONFIG)
                {
                    return getTempDirectory(Config.getConfig(ConfigCST.CST_DEFAULT_CONFIG));
                }

                return Path.GetTempPath();
            }
        }

        /// <summary>
        /// Retourne la ressource voulue du module représenté par la configuration passée en paramètre
        /// </summary>
        /// <param name="presType">Le type de ressource</param>
        /// <param name="pstrName">Le nom de la ressource</param>
        /// <param name="pConfig">La configuration</param>
        /// <returns>La ressource voulue</returns>
        /// @see BeldeLix.Console.Resources.Configuration.Config
        /// @see BeldeLix.Console.Resources.ResourceTypes
        public static Object getResource(ResourceTypes presType, string pstrName, Config pConfig)
        {
            if (pstrName == null)
            {
                throw new ArgumentNullException("name");
            }

            if (pConfig == null)
            {
                throw new ArgumentNullException("config");
            }

            // Generic entry point that dispatches on the resource type and returns the result as
            // Object for the caller to cast. For TEXTHELPER the name is used as the language code.
            // ICON, IMAGE and HELP may return null when loading fails. Any other enum value throws
            // ArgumentOutOfRangeException.
            switch (presType)
            {
            case ResourceTypes.ICON:
                return getIcon(pstrName, pConfig);
            case ResourceTypes.IMAGE:
                return getImage(pstrName, pConfig);
            case ResourceTypes.TRACE:
                return getTrace(pstrName, pConfig);
            case ResourceTypes.TEXTHELPER:
                return getText(pstrName, pConfig);
            case ResourceTypes.HELP:
                return getHelp(pstrName, pConfig);
            default:
                throw new ArgumentOutOfRangeException("type");
            }
        }

        /// <summary>
        /// Retourne le répertoire par défaut des ressources
        /// </summary>
        /// <returns>Le chemin vers le répertoire des ressources</returns>
        public static String getDefaultResourcesDirectory()
        {
            // Path only: the resources folder under Config.DEFAULTCONFIGHOME, with no existence
            // check. Image and icon lookups use it as their default base.
            String lstrChemin=Config.DEFAULTCONFIGHOME+Config.PLATFORMSEP+ConfigCST.CST_DEFAULT_RESOURCES_DIRECTORY;
            return lstrChemin;
        }

        /// <summary>
        /// Retourne le chemin d'accès à la dll SciLexer de Scintilla
        /// </summary>
        /// <param name="pConfig">La configuration</param>
        /// <returns>Le chemin vers la dll(SciLexer.dll)</returns>
        public static String getSciLexerDllPath(Config pConfig)
        {
            // The DLL sits in a per-platform folder under the Scintilla directory of the default
            // resources. For a PLATFORMTYPE of "x64", the path ends in "bin_x64" followed by
            // "SciLexer.dll". The configuration argument plays no part in building it.
            String lstrChemin=getDefaultResourcesDirectory()+Config.PLATFORMSEP+ConfigCST.CST_SCILEXER_DIR
                                    +Config.PLATFORMSEP+ "bin_"+Config.PLATFORMTYPE+Config.PLATFORMSEP+"SciLexer.dll";

            return  lstrChemin;   
        }

        /// <summary>
        /// Retourne l'image voulue du module représenté par la configuration passée en paramètre
        /// </summary>
        /// <param name="pstrName">Le nom de l'image</param>
        /// <param name="pConfig">La configuration</param>
        /// <returns>L'image voulue</returns>
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static Bitmap getImage(string pstrName, Config pConfig)
        {
            if (pstrName == null)
            {
                throw new ArgumentNullException("name");
            }

            if (pConfig == null)
            {
                throw new ArgumentNullException("config");
            }

            // Stays null if loading fails, so callers of getImage must handle a null bitmap.
            Bitmap image = null;

            String lstrImageDir = "";
            String lstrImageChemin = "";

            if (Config.GDEBUG)
            {
                pConfig.MODULETRACE.debug(string.Format("Getting image resource \"{0}\"",pstrName));
            }

            // The module may set its own images directory. Otherwise the default images folder
            // under the default resources directory is used.
            if (pConfig.containsKey(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_IMAGES_DIRECTORY_KEY)))
            {
                lstrImageDir=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_IMAGES_DIRECTORY_KEY));
            }
            else
            {
                lstrImageDir=getDefaultResourcesDirectory()+Config.PLATFORMSEP + ConfigCST.CST_DEFAULT_IMAGES_DIRECTORY;

                if (Config.GDEBUG)
                {
                    pConfig.MODULETRACE.debug(string.Format("Images resource directory not configured, using default \"{0}\"", lstrImageDir));
                }
            }

            // The name is appended as given, so it must include the file extension and may contain
            // subfolders.
            lstrImageChemin=lstrImageDir+Config.PLATFORMSEP+pstrName;

            try
            {
                // The Bitmap constructor reads the file at once. A missing or unreadable file
                // throws, and the catch below logs it and leaves the result null.
                image = new Bitmap(lstrImageChemin);
            }
            catch(Exception e)
            {
                pConfig.MODULETRACE.error(string.Format("Could not load image resource \"{0}\"",lstrImageChemin));
                pConfig.MODULETRACE.error(e);
            }

            return image;
        }

        /// <summary>
        /// Retourne l'icone voulue du module représenté par la configuration passée en paramètre
        /// </summary>
        /// <param name="pstrName">Le nom de l'icone</param>
        /// <param name="pConfig">La configuration</param>
        /// <returns>L'icone voulue</returns>
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static Icon getIcon(string pstrName, Config pConfig)
        {
            if (pstrName == null)
            {
                throw new ArgumentNullException("name");
            }

            if (pConfig == null)
            {
                throw new ArgumentNullException("config");
            }

            // Stays null only if both the requested icon and the fallback icon fail to load.
            Icon icone = null;

            String lstrIconsDir = "";
            String lstrIconFile = "";

            if (Config.GDEBUG)
            {
                pConfig.MODULETRACE.debug(string.Format("Getting icon resource \"{0}\"",pstrName));
            }

            // Directory resolution mirrors getImage, using the icons key and the default icons
            // folder.
            if (pConfig.containsKey(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_ICONS_DIRECTORY_KEY)))
            {
                lstrIconsDir=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_ICONS_DIRECTORY_KEY));
            }
            else
            {
                lstrIconsDir=getDefaultResourcesDirectory()+Config.PLATFORMSEP + ConfigCST.CST_DEFAULT_ICONS_DIRECTORY;

                if (Config.GDEBUG)
                {
                    pConfig.MODULETRACE.debug(string.Format("Icons resource directory not configured, using default \"{0}\"",lstrIconsDir));
                }
            }

            lstrIconFile=lstrIconsDir+Config.PLATFORMSEP+pstrName;

            try
            {
                // The Icon constructor reads the file immediately, so a missing or invalid file
                // throws here.
                icone = new Icon(lstrIconFile);
            }
            catch(Exception e)
            {
                pConfig.MODULETRACE.error(string.Format("Could not load icon resource \"{0}\"",lstrIconFile));
                pConfig.MODULETRACE.error(e);

                // Second attempt: a fixed fallback icon file in the same icons directory. If that
                // also fails, the error is logged and null is returned.
                lstrIconFile=lstrIconsDir+Config.PLATFORMSEP+ "unknow32.ico";

                try
                {
                    icone = new Icon(lstrIconFile);
                }
                catch(Exception e2)
                {
                    pConfig.MODULETRACE.error(string.Format("Could not load icon resource \"{0}\"",lstrIconFile));
                    pConfig.MODULETRACE.error(e2);
                }
            }

            return icone;
        }


        /// <summary>
        /// Retourne le fichier d'aide voulue du module représenté par la configuration passée en paramètre
        /// </summary>
        /// <param name="pstrName">Le nom du fichier d'aide</param>
        /// <param name="pConfig">La configuration</param>
        /// <returns>Le fichier d'aide voulu</returns>
        /// @see BeldeLix.Console.Resources.Configuration.Config
        public static HelpObject getHelp(string pstrName, Config pConfig)
        {
            if (pstrName == null)
            {
                throw new ArgumentNullException("name");
            }

            if (pConfig == null)
            {
                throw new ArgumentNullException("config");
            }

            HelpObject help=null;

            String lstrHelpFile = "";

            // The help base directory comes from the module key. Its default sits directly under
            // DEFAULTCONFIGHOME, not under the resources directory used for images and icons.
            if (pConfig.containsKey(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_HELP_DIRECTORY_KEY)))
            {
                lstrHelpFile=pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_HELP_DIRECTORY_KEY));
            }
            else
            {
                lstrHelpFile=Config.DEFAULTCONFIGHOME+Config.PLATFORMSEP+ConfigCST.CST_DEFAULT_HELP_DIRECTORY;
            }

            // Help files are split by language. Base "help", language "fr" and name "index.html"
            // give "help/fr/index.html". The language key is read without a containsKey check.
            lstrHelpFile+=Config.PLATFORMSEP+pConfig.getValue(pConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY))+
                        Config.PLATFORMSEP+pstrName;

            try
            {
                // HelpObject receives both the path and the config. Any exception it throws is
                // logged, and null is returned.
                help = new HelpObject(lstrHelpFile, pConfig);
            }
            catch(Exception e)
            {
                pConfig.MODULETRACE.error(string.Format("Could not get file info for \"{0}\"", pstrName));
                pConfig.MODULETRACE.error(e);
            }

            return help;
        }
    }
}
