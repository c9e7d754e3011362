// Stand-in for the outside adxwhat client (host facts): ADXDIR is LocalHost's folder, other names come from
// this machine's environment; the Windows-only names answer empty. A runtime port whose listener is not started
// refuses the connection, answered as a server it can't open (CANT_OPEN; see LocalHost.Answers).
using System;
using com.adonix.tracecli;
using com.adonix.x3.comm.util;

namespace com.adonix.x3.comm.client.adxwhat
{
	/// <summary>Connection settings.</summary>
	public class CAdxwhatConfig
	{
		internal string Host, Port, User, Pass;

		public CAdxwhatConfig(CTraceCli traceCli) { }
		public void setTraceOn(string on) { }
		public void setTraceLevel(string level) { }
		public void setTraceName(string name) { }
		public void setHost(string host) { Host = host; }
		public void setPort(string port) { Port = port; }
		public void setOsUser(string user) { User = user; }
		public void setOsPass(string pass) { Pass = pass; }
		public void setTimeOutSequence(int ms) { }
		public void setTimeOutReply(int ms) { }
	}

	/// <summary>The client.</summary>
	public class CAdxwhatClient
	{
		private readonly CAdxwhatConfig _config;

		public CAdxwhatClient(CTraceCli traceCli, CAdxwhatConfig config) { _config = config; }
		public void end() { }

		public CCommReply askAdxWhat(string name)
		{
			CCommReply reply = new CCommReply();
			if (!LocalHost.Accept(_config.Host, _config.User, _config.Pass, reply)) return reply;
			if (!LocalHost.Answers(_config.Port))
			{
				reply.fail("x|CANT_OPEN|Connection refused=" + _config.Host + ":" + _config.Port);
				return reply;
			}
			if (name == "ADXDIR") reply.setValue(LocalHost.AdxDir);
			else if (name == "PROCESSOR_ARCHITEW6432" || name == "WINDIR") reply.setValue("");
			else reply.setValue(Environment.GetEnvironmentVariable(name) ?? "");
			return reply;
		}
	}
}
