/*
 * Holds shared string constants: configuration key templates containing a {0} placeholder, plus
 * default file names.
 */
using System;
namespace BeldeLix.Console.BusObj
{
	public class BusObjCST
	{
		public BusObjCST()
		{
		}
		/// <summary>
		/// The {0} slot is filled with a value, for example via string.Format, to build each key.
		/// </summary>
		public static readonly string CST_MODULE_BUSOBJ_ENABLED_KEY ="config.{0}.module.enabled";
		public static readonly string CST_MODULE_DICTIONARY_BUSOBJ_KEY ="config.{0}.resources.dictionary.busobj";
		public static readonly string CST_DEFAULT_DICTIONARY_BUSOBJ_FILE ="bo_dict.xml";
		public static readonly string CST_MODULE_BUSOBJ_FORCERESET_ENABLED_KEY ="config.{0}.configuration.resetenabled";
		public static readonly string CST_PUBLISH_FILENAME ="boworld.xml";
	}
}
