/*
 * Holds configuration key templates, three of them with a {0} placeholder for the caller to fill,
 * and the default dictionary file name for this module.
 */
using System;
namespace BeldeLix.Console.Exalead {
	public class ExaleadCST {
		public static readonly string CST_MODULE_EXALEAD_ENABLED_KEY = "config.{0}.module.enabled";
		public static readonly string CST_MODULE_DICTIONARY_EXALEAD_KEY = "config.{0}.resources.dictionary.exalead";
		public static readonly string CST_DEFAULT_DICTIONARY_EXALEAD_FILE = "exalead_dict.xml";
        public static readonly string CST_MODULE_EXALEAD_FORCERESET_ENABLED_KEY = "config.{0}.configuration.resetenabled";
    }
}
