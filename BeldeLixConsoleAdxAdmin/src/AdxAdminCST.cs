/*
 * Holds one format string for a module-enabled configuration key, with a {0} slot to fill.
 */
using System;

namespace BeldeLix.Console.AdxAdmin
{
	/// <summary>
	/// Constantes application.
	/// </summary>
	public class AdxAdminCST
	{
		public static readonly string CST_MODULE_ADXADMIN_ENABLED_KEY = "config.{0}.module.enabled";
	}
}
