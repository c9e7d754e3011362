using System;
using System.IO;
using System.Collections;
using System.Windows.Forms;

using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Traces
{
	/// <summary>
	/// Basic trace file destination.
	/// </summary>
	public class FileTrace : Trace, IDisposable
	{
		/// <summary>
		/// One lock shared by every FileTrace, so opening, closing, writing and the registry are
		/// serialized across all files.
		/// </summary>
		private static readonly object    lockObj        = new object();
		/// <summary>
		/// Registry of open traces keyed by absolute path, so each file has at most one writer in
		/// this process.
		/// </summary>
		private static Hashtable tblFileTrace = new Hashtable();

		protected string		_strFilename;
		protected StreamWriter	_strmTrace;

		protected FileTrace()
		{
		}

		/// <summary>
		/// Private constructor.
		/// </summary>
		/// <param name="pstrFilename">FileName of the trace</param>
		private FileTrace(string pstrFilename)
		{
			_strFilename = pstrFilename;
			openTrace();
		}

		/// <summary>
		/// Closes the stream; a later write on this instance fails until openTrace is called again.
		/// </summary>
		public void Dispose()
		{
			closeTrace();
		}

		/// <summary>
		///  Return the type of the trace (File).
		/// </summary>
		public override string getTraceType()
		{
			return "file";
		}

		public string getFileFullName()
		{
			return _strFilename;
		}

		public StreamWriter getOutputStream()
		{
			return _strmTrace;
		}

		/// <summary>
		/// Opens the trace file.
		/// </summary>
		public void openTrace()
		{
			lock(lockObj)
			{
				if(_strmTrace == null)
				{
					FileTrace owner = (FileTrace) tblFileTrace[_strFilename];
					if(owner != null && owner != this)
					{
						owner.openTrace();
						_strmTrace = owner._strmTrace;
					}
					else
					{
						_strmTrace = File.AppendText(_strFilename);
						_strmTrace.AutoFlush = true;
					}
				}
			}
		}

		/// <summary>
		/// Closes the trace file.
		/// </summary>
		public void closeTrace()
		{
			lock(lockObj)
			{
				if(_strmTrace != null)
				{
					try
					{
						if(tblFileTrace[_strFilename] == null || tblFileTrace[_strFilename] == this)
						{
							_strmTrace.Flush();
							_strmTrace.Close();
						}
					}
					catch(Exception e)
					{
						if(!Equals(Config.GLOBALTRACE))
						{
							Config.GLOBALTRACE.error(e);
						}
					}
					_strmTrace = null;
				}
			}
		}

		/// <summary>
		/// Writes in the FileTrace output stream.
		/// </summary>
		protected override bool write(string pstrMessage)
		{
			lock(lockObj)
			{
				try
				{
					_strmTrace.WriteLine(pstrMessage);
				}
				catch(Exception e)
				{
					if(!Equals(Config.GLOBALTRACE))
					{
						Config.GLOBALTRACE.error(e);
					}
				}
			}

			return (true);
		}

		/// <summary>
		/// Resolves the name to an absolute path first, so "a.tra" and ".\a.tra" from the same
		/// working directory share one instance and one stream.
		/// </summary>
		public static FileTrace getTrace(string pstrFileName)
		{
			FileTrace monTrace=null;
			FileInfo finfo	= new FileInfo(pstrFileName);
			string strFullFileName = finfo.FullName;

			lock(lockObj)
			{
				if (tblFileTrace.ContainsKey(strFullFileName)==false)
				{
					monTrace=new FileTrace(strFullFileName);	
					tblFileTrace.Add(strFullFileName,monTrace);
				}
				else
				{
					monTrace=(FileTrace) tblFileTrace[strFullFileName];	
				}

			}
			return monTrace;

		}
	}

	/// <summary>
	/// Represents a file trace with a name. And 1 file trace has one or more
	/// named trace on it.
	/// </summary>
	public class NamedFileTrace : FileTrace
	{
		/// <summary>
		/// These hide the base class's lock and registry; the base lock is still taken inside
		/// write.
		/// </summary>
		private static readonly object    lockObj        = new object();
		private static Hashtable tblFileTrace = new Hashtable();

		private string	_strName;

		/// <summary>
		/// Private constructor.
		/// </summary>
		/// <param name="pstrFileName">FileName of the trace</param>
		/// <param name="pstrName">Name of the trace</param>
		private NamedFileTrace(string pstrFileName,string pstrName)
		{
			_strName = pstrName;

			// Resolves to the base FileTrace.getTrace and reuses its registered stream.
			FileTrace ftrace = getTrace(pstrFileName);

			_strFilename	= ftrace.getFileFullName();
			_strmTrace		= ftrace.getOutputStream();   
		}

		/// <summary>
		/// Writes a log message in the trace file.
		/// </summary>
		/// <param name="pstrMessage">message that would be traced</param>
		protected override bool log(string pstrMessage)
		{
			if(Equals(Config.GLOBALTRACE))
			{
				return (write(DateTime.Now.ToString()+" - "+_strName+" : "+pstrMessage));
			}
			else
			{
				globalLog(pstrMessage);
				return (write(DateTime.Now.ToString()+" - "+_strName+" : "+pstrMessage));
			}
		}


		/// <summary>
		/// Keyed by "name:fullpath", e.g. "Setup:C:\t\g.tra", so the same name on two files gives
		/// two instances.
		/// </summary>
		public static NamedFileTrace getTrace(string pstrFileName,string pstrName)
		{
			NamedFileTrace monTrace=null;
			FileInfo finfo	= new FileInfo(pstrFileName);
			string	strID;

			string strFullFileName = finfo.FullName;
			
			lock(lockObj)
			{	
				strID=pstrName+":"+strFullFileName;
				if (tblFileTrace.ContainsKey(strID)==false)
				{
					monTrace=new NamedFileTrace(strFullFileName,pstrName);	
					tblFileTrace.Add(strID,monTrace);

				}
				else
				{
					monTrace=(NamedFileTrace) tblFileTrace[strID];	
				}
			}
			return monTrace;

		}


	}
}
