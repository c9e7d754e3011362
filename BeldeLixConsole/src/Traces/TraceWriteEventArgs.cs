/*
 * Carries the message of one trace write to TraceWrited handlers; it cannot be changed after
 * construction.
 */
namespace BeldeLix.Console.Traces
{
	using System;

	public class TraceWriteEventArgs : EventArgs
	{
		private string strMessage;

		public TraceWriteEventArgs(string pstrMessage)
		{
			strMessage = pstrMessage;
		}
        	
		public string StrMessage
		{
			get{ return strMessage; }
		}
	}
}
