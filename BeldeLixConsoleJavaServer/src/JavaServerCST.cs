/*
 * Holds two configuration key templates, each with a {0} slot to fill, for example through
 * string.Format.
 */
using System;

namespace BeldeLix.Console.JavaServer
{
    public class JavaServerCST
    {

        public static readonly string CST_MODULE_JAVASERVER_ENABLED_KEY = "config.{0}.module.enabled";
        public static readonly string CST_MODULE_JAVASERVER_FORCERESET_ENABLED_KEY = "config.{0}.configuration.resetenabled";

    }
}
