using System;
using com.adonix.tracecli;

namespace BeldeLix.Console.Comm.Client
{
	/// <summary>
	/// dummy Tracer to get some statistic on SimpleClient with threadtemplate stat profile keyword
	/// </summary>
	public sealed class CTracerDummy11:ITracer 
	{				
		/// <summary>
		/// singleton implementation
		/// </summary>
		static private CTracerDummy11 _instance = null;

		/// <summary>
		/// singleton implementation
		/// </summary>
		private CTracerDummy11()
		{
		}

		/// <summary>
		/// singleton implementation
		/// </summary>
		public static CTracerDummy11 getInstance()
		{
			// The lock makes the lazy creation give one instance across threads.
			lock(_lock)
			{
				if (_instance == null) _instance = new CTracerDummy11();
				return _instance;
			}
		}

		#region O11 Ac
		/// <summary>
		/// to support threadtemplate no lockat initializatoin
		/// </summary>
		private static readonly System.Object _lock = new System.Object();
		/// <summary>
		/// Nothing in this class sets pTimer or pTimerOn, so getDuration returns 0.0 here.
		/// </summary>
		private double pTimer = 0.0;
		private bool pTimerOn = false;

		/// <summary>
		/// Retourne la durée écoulée. Retourne -1 si le chronomètre est en fonctionnement.
		/// </summary>
		/// <returns>Durée écoulée en ms </returns>
		public double getDuration()
		{
				// Returns -1 while the timer is marked running, else the stored duration.
				if (!pTimerOn)
					return pTimer;
				else
					return -1;
		}
		#endregion

		#region Nao11 Ac
		/// <summary>
		/// not implemented 
		/// </summary>
		public int getLevel()
		{
			// Only getDuration and isTraceCallsOn work; every other member throws, so a caller
			// must never reach level, buffer, timer, filter or trace calls on this tracer.
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public bool isTraceBufferOn()
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// always on
		/// </summary>
		public bool isTraceCallsOn()
		{
			// Always true, so callers that check this flag proceed into trace calls, which throw.
			return true;
		}

		/// <summary>
		/// not implemented 
		/// </summary>
		public bool isTraceDebugOn()
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public bool isTraceParametersOn()
		{
			throw new Exception("The method or operation is not implemented.");
		}

		/// <summary>
		/// not implemented 
		/// </summary>
		public CTraceBuffer popTraceBuffer()
		{
			throw new Exception("The method or operation is not implemented.");
		}

		/// <summary>
		/// not implemented 
		/// </summary>
		public void pushTraceBuffer(CTraceBuffer ctb)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public double startTimer()
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public double stopTimer()
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(java.lang.StringBuffer sb)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(String str)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, java.lang.StringBuffer sb, Exception t)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, java.lang.StringBuffer sb)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, String str)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, CTraceBuffer ctb, Exception t)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, Exception t)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, int i, String str)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, int i, java.lang.StringBuffer sb)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, String str, Exception t)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public void trace(Object obj, int i, CTraceBuffer ctb)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public bool traceLevelFilter(int i)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		/// <summary>
		/// not implemented 
		/// </summary>
		public bool traceModuleFilter(String str)
		{
			throw new Exception("The method or operation is not implemented.");
		}
		#endregion
	} //CTracerDummy
}
