/*
 * Memory trace that, after storing each written message through the base class, raises TraceWrited
 * with that message so listeners can follow the trace live.
 */
using System;
using System.Windows.Forms;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Traces
{

	public class MonitoredMemoryTrace : MemoryTrace, IMonitoredTrace
	{
		/// <summary>
		/// Constructeur par défaut.
		/// </summary>
		public MonitoredMemoryTrace() : base()
		{
		}

		public event EventTraceWriteHandler TraceWrited;

		protected override bool write(string pstrMessage)
		{
			// The base write runs first, so the message is stored before subscribers are notified;
			// the result is true whatever the base returns.
			base.write(pstrMessage);
			TraceWriteEventArgs vArg = new TraceWriteEventArgs(pstrMessage);
			this.OnTraceWrited(vArg);

			return (true);
		}

		protected virtual void OnTraceWrited(TraceWriteEventArgs e)
		{
			// With no subscribers the event field is null, so nothing is raised.
			if(this.TraceWrited != null)
			{
				this.TraceWrited(this, e);
			}
		}

	}
}
