// Stand-in for the outside sadfsq client (remote files and commands): the files are this machine's (its system
// files /etc/... as kept by LocalHost.HostPath), commands run with /bin/sh -c. Host and account are checked as LocalHost says.
using System;
using System.IO;
using System.Text;
using com.adonix.tracecli;
using com.adonix.x3.comm.util;

namespace com.adonix.x3.comm.client.sadfsq
{
	/// <summary>A file on the host.</summary>
	public class CSadFsqFile
	{
		private readonly string _path;
		public CSadFsqFile(string path) { _path = LocalHost.HostPath(path); }
		public string getPath() { return _path; }
	}

	/// <summary>A sadfsq reply, with the daemon's numeric error when there is one.</summary>
	public class CSadfsqReply : CCommReply
	{
		private int _sadfsqErr = -1;
		public bool hasSadfsqErr() { return _sadfsqErr >= 0; }
		public int getSadfsqErr() { return _sadfsqErr; }
	}

	/// <summary>Connection settings.</summary>
	public class CSadfsqConfig
	{
		internal string Host, Port, User, Pass;
		private int _timeOutReply = 100000;

		public CSadfsqConfig(CTraceCli traceCli) { }
		public void setTraceOn(string on) { }
		public void setTraceLevel(string level) { }
		public void setTraceName(string name) { }
		public void setHost(string host) { Host = host; }
		public void setPort(string port) { Port = port; }
		public void setOsUser(string user) { User = user; }
		public void setOsPass(string pass) { Pass = pass; }
		public void setConfigProtocolNum(int num) { }
		public void setRemoteProtocolNum(string num) { }
		public void setTimeOutSequence(int ms) { }
		public void setTimeOutReply(int ms) { _timeOutReply = ms; }
		public void setBufferSize(int size) { }
		public int getTimeOutReply() { return _timeOutReply; }
	}

	/// <summary>The client: each ask* call checks the account, then works on this machine.</summary>
	public class CSadfsqClient
	{
		private readonly CSadfsqConfig _config;
		private bool _connected;

		public CSadfsqClient(CTraceCli traceCli, CSadfsqConfig config) { _config = config; }

		public CSadfsqConfig getSadfsqConfig() { return _config; }
		public bool isServerConnected() { return _connected; }
		public void end() { _connected = false; }
		public string toStringDescr() { return "CSadfsqClient " + _config.Host + ":" + _config.Port; }
		public string toString() { return toStringDescr(); }

		public CCommReply connect()
		{
			CSadfsqReply reply = new CSadfsqReply();
			_connected = Accepted(reply);
			return reply;
		}

		public CCommReply deconnect()
		{
			_connected = false;
			return new CSadfsqReply();
		}

		private bool Accepted(CSadfsqReply reply)
		{
			return LocalHost.Accept(_config.Host, _config.User, _config.Pass, reply);
		}

		private delegate void FileWork(CSadfsqReply reply);

		private CCommReply Do(string path, FileWork work)
		{
			CSadfsqReply reply = new CSadfsqReply();
			if (!Accepted(reply)) return reply;
			try
			{
				work(reply);
			}
			catch (FileNotFoundException) { reply.fail(path); }
			catch (DirectoryNotFoundException) { reply.fail(path); }
			catch (Exception e) { reply.fail(e.Message); }
			return reply;
		}

		public CCommReply askPutFile(CSadFsqFile remote, string text, string encoding)
		{
			return Do(remote.getPath(), r => File.WriteAllBytes(remote.getPath(), Encoding.GetEncoding(encoding).GetBytes(text ?? "")));
		}

		public CCommReply askPutFile(CSadFsqFile remote, byte[] content)
		{
			return Do(remote.getPath(), r => File.WriteAllBytes(remote.getPath(), content ?? new byte[0]));
		}

		/// <summary>Copies the local file to the remote path.</summary>
		public CCommReply askPutFile(string remote, string local)
		{
			return Do(local, r => File.Copy(local, LocalHost.HostPath(remote), true));
		}

		public CCommReply askGetFile(CSadFsqFile remote, string local)
		{
			return Do(remote.getPath(), r => File.Copy(remote.getPath(), local, true));
		}

		public CCommReply askGetFile(CSadFsqFile remote)
		{
			return Do(remote.getPath(), r => r.setValue(File.ReadAllBytes(remote.getPath())));
		}

		public CCommReply askDelFile(CSadFsqFile remote)
		{
			return Do(remote.getPath(), r =>
			{
				if (!File.Exists(remote.getPath())) throw new FileNotFoundException();
				File.Delete(remote.getPath());
			});
		}

		public CCommReply askGetSize(string remote)
		{
			return Do(remote, r => r.setValue(new FileInfo(LocalHost.HostPath(remote)).Length.ToString()));
		}

		/// <summary>Runs the command and waits for it; any text on stderr makes the reply fail.</summary>
		public CCommReply askForkProcess(string command)
		{
			return Do(command, r =>
			{
				string stdout, stderr;
				LocalHost.Run(command, _config.getTimeOutReply(), out stdout, out stderr);
				r.setValue(stdout);
				if (stderr.Trim() != "") r.fail(stderr.Trim());
			});
		}
	}
}
