using System;

namespace BeldeLix.Console.Report
{
	/// <summary>
	/// Description of ReportCST.
	/// </summary>
	public class ReportCST
	{
        /// <summary>
        /// Clé de paramètre "Activation du module"
        /// </summary>
        public static readonly string CST_MODULE_REPORT_ENABLED_KEY = "config.{0}.module.enabled";

        /// <summary>
        /// Clé de paramètre "Réinitialisation du module"
        /// </summary>
        public static readonly string CST_MODULE_REPORT_FORCERESET_ENABLED_KEY = "config.{0}.configuration.resetenabled";

        /// <summary>
        /// Holds only static keys; the {0} placeholder in each key is meant to be filled with a
        /// module name through string.Format before lookup.
        /// </summary>
        public ReportCST()
		{
		}
	}
}
