/*
 * Creates traces from a case-insensitive type name, "console", "memory" or "file", and throws
 * ArgumentOutOfRangeException for any other name.
 */
using System;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Traces
{
	public class TraceFactory
	{
		private TraceFactory()
		{
		}

		public static ITrace getTrace(string pstrType)
		{
			ITrace trace=null;
			// A null type throws NullReferenceException at ToLower.
			switch(pstrType.ToLower())
			{
				case "console":
					trace =  new ConsoleTrace();
					break;
				case "memory":
					trace = new MemoryTrace();
					break;
				case "file":
					// A file trace needs a file name, which only the two-argument overload takes.
					throw new ArgumentOutOfRangeException();
				default:
					throw new ArgumentOutOfRangeException();
			}
			return trace;
		}

		public static ITrace getTrace(string pstrType,Object pobjParam1)
		{
			ITrace trace=null;
			switch(pstrType.ToLower())
			{
				case "console":
					trace =  new ConsoleTrace();
					break;
				case "memory":
					trace =  new MemoryTrace();
					break;
				case "file":
					// The parameter must be a string path; other types throw InvalidCastException.
					// Equal full paths return the same shared FileTrace.
					trace= FileTrace.getTrace((string)pobjParam1);			
					break;
				default:
					throw new ArgumentOutOfRangeException();
			}
			return trace;
		}

	}
}
