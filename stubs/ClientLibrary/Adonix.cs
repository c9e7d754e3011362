// Stand-in for the outside application-server client (sessions and remote program calls).
// The application server can't be had: a session is granted for the OS account LocalHost accepts, and a
// program call "PGM:LABEL" runs the host script <ADXDIR>/pgm/PGM.sh (args: LABEL then the values sent);
// its output lines "N=value" are returned parameter N (0-based), a non-zero exit is a program error.
// Without such a script the call is recorded in <ADXDIR>/pgm/calls.log and answers with no returned value.
// The session setting technoVersion comes from BELDELIX_HOST_TECHNOVERSION.
using System;
using System.Collections;
using System.IO;
using com.adonix.tracecli;
using com.adonix.x3.comm.util;

namespace com.adonix.x3.comm.client.adonix
{
	/// <summary>Client settings.</summary>
	public class CAdonixConfig
	{
		internal readonly Hashtable Properties = new Hashtable();
		public static CAdonixConfig getDefaultConfig(CTraceCli traceCli) { return new CAdonixConfig(); }
		public void setProperty(string key, string value) { Properties[key] = value; }
	}

	/// <summary>Session context.</summary>
	public class CAdonixContext
	{
		internal string Host, Port, OsUser, OsPass, Folder, User, Pass, Lang, Date;
		public void setX3ServerHostname(string v) { Host = v; }
		public void setX3ServerPort(string v) { Port = v; }
		public void setOSUserId(string v) { OsUser = v; }
		public void setOSPassword(string v) { OsPass = v; }
		public void setX3Folder(string v) { Folder = v; }
		public void setX3UserId(string v) { User = v; }
		public void setX3Password(string v) { Pass = v; }
		public void setX3Language(string v) { Lang = v; }
		public void setX3Date(string v) { Date = v; }
		public void setX3SessionWeight(int v) { }
	}

	/// <summary>A returned value.</summary>
	public class CResu
	{
		private readonly string _value;
		public CResu(string value) { _value = value; }
		public string getValue() { return _value; }
	}

	/// <summary>One returned parameter.</summary>
	public class CStructParam
	{
		private readonly int _num;
		private readonly string _value;
		public CStructParam(int num, string value) { _num = num; _value = value; }
		public CResu getResu() { return new CResu(_value); }
		public string getValue() { return _value; }
		public int getParamNum() { return _num; }
	}

	/// <summary>The list of returned parameters.</summary>
	public class CParamList
	{
		internal readonly ArrayList Items = new ArrayList();
		public object get(int i) { return Items[i]; }
	}

	/// <summary>Result of a program call.</summary>
	public class CAdonixSpgmResult
	{
		internal bool Err;
		internal string Descr = "";
		internal readonly CParamList Params = new CParamList();
		public bool hasErr() { return Err; }
		public string toStringDescr() { return Descr; }
		public bool hasReturnedParams() { return Params.Items.Count > 0; }
		public int getNbParams() { return Params.Items.Count; }
		public CParamList getTblParam() { return Params; }
	}

	/// <summary>Arguments of a program call.</summary>
	public class CAdonixSpgmArgs
	{
		internal readonly string Program;
		internal readonly ArrayList Values = new ArrayList();
		public CAdonixSpgmArgs(CTraceCli traceCli, object owner, string program, int protocol) { Program = program; }
		public void addOneParamDef(int a, int b, int size, int type) { }
		public void addOneParamValue(int type, string value) { Values.Add(value); }
	}

	/// <summary>A session or call reply.</summary>
	public class CAdonixReply : CCommReply
	{
		internal readonly Hashtable Settings = new Hashtable();
		internal CAdonixSpgmResult Result = new CAdonixSpgmResult();

		public CAdonixReply() { }
		public CAdonixReply(CTraceCli traceCli, int a, int b) { }
		public int getNbMessages() { return getMessages().getNbMessages(); }
		public string getCleanMess(int i) { return getMessages().getMess(i); }
		public bool hasSessionSettings() { return Settings.Count > 0; }
		public string getSessionSettingValue(string key) { return (string) Settings[key]; }
		public CAdonixSpgmResult getSpgmResult() { return Result; }
		public string toStringDescrFull() { return toStringDescr() + " " + Result.toStringDescr(); }
	}

	/// <summary>The application-server client.</summary>
	public class CAdonixClient
	{
		private readonly CAdonixConfig _config;
		private CAdonixContext _context;

		public CAdonixClient(CTraceCli traceCli, CAdonixConfig config) { _config = config; }

		public bool isServerConnected() { return _context != null; }
		public int getRemoteProtocolNum() { return 150066; }

		public CAdonixReply connect(CAdonixContext context, CAdonixReply unused)
		{
			CAdonixReply reply = new CAdonixReply();
			if (!LocalHost.Accept(context.Host, context.OsUser, context.OsPass, reply)) return reply;
			_context = context;
			reply.Settings["technoVersion"] = Environment.GetEnvironmentVariable("BELDELIX_HOST_TECHNOVERSION") ?? "";
			return reply;
		}

		public CCommReply deconnect()
		{
			_context = null;
			return new CCommReply();
		}

		public CAdonixReply sendActionCallRemote(CAdonixSpgmArgs args)
		{
			CAdonixReply reply = new CAdonixReply();
			if (_context == null)
			{
				reply.fail("x|CANT_LAUNCH|No session");
				return reply;
			}
			string pgm = args.Program.Split(':')[0];
			string label = args.Program.IndexOf(':') >= 0 ? args.Program.Substring(args.Program.IndexOf(':') + 1) : "";
			string dir = Path.Combine(LocalHost.AdxDir, "pgm");
			Directory.CreateDirectory(dir);
			string script = Path.Combine(dir, pgm + ".sh");
			string command = "FOLDER=" + Quote(_context.Folder ?? "") + " /bin/sh " + Quote(script) + " " + Quote(label);
			foreach (string value in args.Values) command += " " + Quote(value);
			if (!File.Exists(script))
			{
				File.AppendAllText(Path.Combine(dir, "calls.log"), (_context.Folder ?? "") + " " + args.Program + " " + string.Join("|", (string[]) args.Values.ToArray(typeof(string))) + "\n");
				return reply;
			}
			string stdout, stderr;
			int timeout = 100000;
			if (_config.Properties["x3server.timeout.reply"] != null) int.TryParse((string) _config.Properties["x3server.timeout.reply"], out timeout);
			int code = LocalHost.Run(command, timeout, out stdout, out stderr);
			reply.Result.Err = code != 0;
			reply.Result.Descr = stderr;
			foreach (string line in stdout.Split('\n'))
			{
				int eq = line.IndexOf('=');
				int num;
				if (eq > 0 && int.TryParse(line.Substring(0, eq), out num) && num >= 0 && num < args.Values.Count)
					reply.Result.Params.Items.Add(new CStructParam(num, line.Substring(eq + 1).TrimEnd('\r')));
			}
			return reply;
		}

		private static string Quote(string s) { return "'" + s.Replace("'", "'\\''") + "'"; }
	}
}

namespace com.adonix.x3.comm.client.adonix
{
	/// <summary>Licence serial file reader: only the client number is read, a stable id of the file's bytes.</summary>
	public class CSplashInfos
	{
		private readonly string _clientNum;
		public CSplashInfos(ITracer tracer, bool flag, byte[] serial)
		{
			uint hash = 2166136261;
			foreach (byte b in serial ?? new byte[0]) hash = (hash ^ b) * 16777619;
			_clientNum = hash.ToString();
		}
		public string getClientNum() { return _clientNum; }
	}
}
