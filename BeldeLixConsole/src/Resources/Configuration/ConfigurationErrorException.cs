/*
 * Serializable configuration error derived from ApplicationException, carrying no message or inner
 * exception of its own.
 */
using System;

namespace BeldeLix.Console.Resources.Configuration
{
	#region Configuration Exception
	
	/// <summary>
	/// Exception de configuration
	/// </summary>
	[Serializable()]
	
	public class ConfigurationErrorException : ApplicationException 
	{
		public ConfigurationErrorException() 
		{}
	}
	#endregion
}
