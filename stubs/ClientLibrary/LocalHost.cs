// Stand-in host for the outside client library: this machine plays the remote admin daemon.
// BELDELIX_HOST_ADXDIR names the local folder that is the daemon's ADXDIR (default $HOME/.brightleaf/adxhost);
// BELDELIX_HOST_USER / BELDELIX_HOST_PASSWORD give the one account it accepts (default Administrateur / adxadmin).
// Only loopback names and this machine's names are served; any other host answers as an unreachable server.
// The port of a runtime of this host (runtime.adxd.adxport of a RUNTIME module in inst/adxinstalls.xml) answers
// only while its listener (the adxd stand-in, stubs/HostTools) runs; every other port is the admin daemon's.
// The host's system files (/etc/...) read as this machine's, but what is written to them is kept in ADXDIR/.host/etc.
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Xml;
using com.adonix.util.encoder;
using com.adonix.x3.comm.util;

namespace com.adonix.x3.comm.client
{
	/// <summary>This machine seen as the remote host.</summary>
	public static class LocalHost
	{
		public static string AdxDir
		{
			get
			{
				string dir = Environment.GetEnvironmentVariable("BELDELIX_HOST_ADXDIR");
				if (string.IsNullOrEmpty(dir))
					dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".brightleaf/adxhost");
				dir = Path.GetFullPath(dir).TrimEnd('/');
				Directory.CreateDirectory(Path.Combine(dir, "tmp"));
				Directory.CreateDirectory(Path.Combine(dir, "inst"));
				return dir;
			}
		}

		public static string User
		{
			get { return Environment.GetEnvironmentVariable("BELDELIX_HOST_USER") ?? "Administrateur"; }
		}

		public static string Password
		{
			get { return Environment.GetEnvironmentVariable("BELDELIX_HOST_PASSWORD") ?? "adxadmin"; }
		}

		/// <summary>True for loopback names and addresses and this machine's own names.</summary>
		public static bool IsThisMachine(string host)
		{
			if (string.IsNullOrEmpty(host)) return false;
			string h = host.Trim().ToLowerInvariant();
			if (h == "localhost" || h == "::1" || h.StartsWith("127.") || h.StartsWith("localhost.")) return true;
			string name = Dns.GetHostName().ToLowerInvariant();
			return h == name || h == Environment.MachineName.ToLowerInvariant() || h.StartsWith(name + ".");
		}

		/// <summary>Checks host and account; fills the reply with the daemon's refusal when they don't fit.</summary>
		public static bool Accept(string host, string user, string password, CCommReply reply)
		{
			if (!IsThisMachine(host))
			{
				reply.fail("x|CANT_OPEN|Unknown=" + host);
				return false;
			}
			if (user != User || CCrypton.X3DecryptPrefixedString(password) != Password)
			{
				reply.fail("x|CANT_LAUNCH|Bad login=" + user);
				return false;
			}
			return true;
		}

		/// <summary>The local path of a remote file: a system file (/etc/...) is its copy in ADXDIR/.host, made on first use.</summary>
		public static string HostPath(string path)
		{
			if (path == null || !path.StartsWith("/etc/")) return path;
			string kept = AdxDir + "/.host" + path;
			if (!File.Exists(kept) && File.Exists(path))
			{
				Directory.CreateDirectory(Path.GetDirectoryName(kept));
				File.Copy(path, kept);
			}
			return kept;
		}

		/// <summary>False for the port of a runtime of this host whose listener (the adxd stand-in) is not started.</summary>
		public static bool Answers(string port)
		{
			string file = Path.Combine(AdxDir, "inst/adxinstalls.xml");
			if (string.IsNullOrEmpty(port) || !File.Exists(file)) return true;
			XmlDocument doc = new XmlDocument();
			try { doc.Load(file); } catch (XmlException) { return true; }
			bool runtimePort = false;
			foreach (XmlNode node in doc.SelectNodes("//module[@family='RUNTIME']/runtime.adxd.adxport"))
				runtimePort |= node.InnerText.Trim() == port.Trim();
			if (!runtimePort) return true;
			// the listener greets each connection; one killed but not yet gone still lets the system connect, and greets none
			try
			{
				using (TcpClient client = new TcpClient())
				{
					client.Connect(IPAddress.Loopback, int.Parse(port));
					client.ReceiveTimeout = 5000;
					return client.GetStream().ReadByte() >= 0;
				}
			}
			catch (SocketException) { return false; }
			catch (IOException) { return false; }
		}

		/// <summary>Runs a command with /bin/sh (as sh -c would, the command text kept in a file) and waits for it.</summary>
		public static int Run(string command, int timeoutMs, out string stdout, out string stderr)
		{
			string file = Path.GetTempFileName();
			File.WriteAllText(file, command + "\n");
			try { return Run(file, command, timeoutMs, out stdout, out stderr); }
			finally { File.Delete(file); }
		}

		private static int Run(string file, string command, int timeoutMs, out string stdout, out string stderr)
		{
			ProcessStartInfo psi = new ProcessStartInfo("/bin/sh", "\"" + file + "\"");
			psi.UseShellExecute = false;
			psi.RedirectStandardOutput = true;
			psi.RedirectStandardError = true;
			psi.RedirectStandardInput = true;
			psi.WorkingDirectory = AdxDir;
			psi.EnvironmentVariables["ADXDIR"] = AdxDir;
			// The host-side tool stand-ins (hostbin/) come first on the PATH; BELDELIX_STUBS names their folder
			// (the output folder that holds this assembly, unless set).
			string stubs = Environment.GetEnvironmentVariable("BELDELIX_STUBS") ?? Path.GetDirectoryName(typeof(LocalHost).Assembly.Location);
			psi.EnvironmentVariables["BELDELIX_STUBS"] = stubs;
			psi.EnvironmentVariables["PATH"] = Path.Combine(stubs, "hostbin") + ":" + Environment.GetEnvironmentVariable("PATH");
			if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("SHELL"))) psi.EnvironmentVariables["SHELL"] = "/bin/sh";
			using (Process p = Process.Start(psi))
			{
				p.StandardInput.Close();
				System.Threading.Tasks.Task<string> err = p.StandardError.ReadToEndAsync();
				string outText = p.StandardOutput.ReadToEnd();
				if (!p.WaitForExit(timeoutMs > 0 ? timeoutMs : int.MaxValue))
				{
					try { p.Kill(); } catch (InvalidOperationException) { }
					stdout = outText;
					stderr = "timeout";
					return -1;
				}
				p.WaitForExit();
				stdout = outText;
				stderr = err.Result;
				return p.ExitCode;
			}
		}
	}
}
