/*
 * Console trace that prefixes each message with the current time and this trace's name.
 */
using System;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Traces
{
	public class NamedConsoleTrace : ConsoleTrace
	{
		private string _strName;
		public NamedConsoleTrace(string pstrName)
		{
			_strName = pstrName;
		}
		
		protected override bool log (string pstrMessage)
		{ 
			// The instance held in Config.GLOBALTRACE writes only its own line.
			if (this.Equals(Config.GLOBALTRACE))
			{
				return write( DateTime.Now.ToString() + " - " +_strName + " : " + pstrMessage);
			}
			else
			{
				// Other named traces pass the raw message to globalLog first, then write their own
				// line, e.g. "<time> - Db : started".
				globalLog(pstrMessage);
				return write( DateTime.Now.ToString() + " - " +_strName + " : " + pstrMessage);
			}
		}
	}
}
