/*
 * Trace that prints each message as one line on standard output.
 */
using System;

namespace BeldeLix.Console.Traces
{
	public class ConsoleTrace : Trace
	{
		public ConsoleTrace()
		{
		}
		
		protected override bool write (string pstrMessage)
		{
			System.Console.WriteLine(pstrMessage);
			// Success is reported without any check on the output.
			return true;
		}
		
		public override string getTraceType()
		{
			return "console";
		}
	}
}
