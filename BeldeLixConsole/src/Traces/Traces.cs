/*
 * Declares the leveled logging contract ITrace, its IMonitoredTrace extension that raises
 * TraceWrited for each written message, and the handler delegate for that event.
 */
namespace BeldeLix.Console.Traces
{
	using System;
	using System.Windows.Forms;
	using BeldeLix.Console.Resources;

	public interface ITrace
	{
		int		getLevel();
		void	setLevel(int nLevel);
		bool	log(int nLevel, object strMessage);
		bool	debug(object objMessage);
		bool	info(object objMessage);
		bool	warning(object objMessage);
		bool	error(object objMessage);
		bool	fatal(object objMessage);	
		string	getTraceType();
	}

	public interface IMonitoredTrace : ITrace
	{
		event EventTraceWriteHandler TraceWrited;
	}
	/// <summary>
	/// Handlers receive the raising trace as sender and the written message in TraceWriteEventArgs.
	/// </summary>
	public delegate void EventTraceWriteHandler(object sender,TraceWriteEventArgs arg);
}
