/*
 * Provides the key strings used to look up configuration settings for server, port, folder,
 * solution, language, connection pool and Apache host and port. Most keys are compile-time
 * constants, which C# copies into each caller's code. The two key patterns are static readonly and
 * are read at run time; each needs its {0} slot filled through string.Format.
 */
namespace BeldeLix.Console.Webserver{
    using System;

    public class WebCST {
        public const string CST_STR_IDSERVERPARAM = "sol.srv.hostname";
        public const string CST_STR_IDPORTPARAM = "sol.srv.port";
        public const string CST_STR_IDFOLDERPARAM = "sol.folder";
        public const string CST_STR_IDSOLUTIONPARAM = "solution.id";
        public const string CST_STR_IDALIASPARAM = "pool.alias";
        public const string CST_STR_IDLIBPARAM = "pool.lib";
        public const string CST_STR_IDMAXSIZEPARAM = "pool.maxsize";
        public const string CST_STR_IDINITSIZEPARAM = "pool.initsize";
        public const string CST_STR_IDLANGPARAM = "sol.folder.lang";
        public const string CST_STR_IDAPACHEPORT = "all.apache.apacheport";
        public const string CST_STR_IDAPACHEHOST = "all.apache.apachehost";
        public const string CST_STR_IDAPACHEPUBLICPORT = "all.apache.apachepublicport";
        public const string CST_STR_IDAPACHEPUBLICHOST = "all.apache.apachepublichost";
        /// <summary>
        /// For example, string.Format(CST_MODULE_WEB_ENABLED_KEY, "web") gives
        /// "config.web.module.enabled".
        /// </summary>
        public static readonly string CST_MODULE_WEB_ENABLED_KEY = "config.{0}.module.enabled";
        public static readonly string CST_MODULE_WEB_FORCERESET_ENABLED_KEY = "config.{0}.configuration.resetenabled";
        public const string CST_STR_IDUSERPARAM = "pool.username";
        public const string CST_STR_IDPASSWDPARAM = "pool.password";

        // Methods
        public WebCST() {
        }
    }
}
