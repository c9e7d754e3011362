// Stand-in for the runtime listener (adxd) of a runtime on its host; this machine is the host.
// The adxd script (out/hostbin/adxd, copied into <runtime path>/bin) runs it as `adxd -s <port>` with ADXDIR the
// runtime's path: it listens on the loopback port until killed and greets each connection with a line feed, which
// is what the host's admin client sees of a started runtime (a runtime whose port does not greet is stopped);
// meanwhile, as the application server, it keeps its application's FOLDERS.xml (AppServer.Keep). `adxd -p ...`
// runs the application server's folder programs (AppServer.Program).
using System;
using System.Net;
using System.Net.Sockets;

namespace BeldeLix.Stubs.HostTools
{
	static class Program
	{
		static int Main(string[] args)
		{
			if (args.Length > 2 && args[0] == "-p") return AppServer.Program(args);
			int port = Array.IndexOf(args, "-s") >= 0 && Array.IndexOf(args, "-s") + 1 < args.Length ? int.Parse(args[Array.IndexOf(args, "-s") + 1]) : 0;
			if (port <= 0)
			{
				Console.Error.WriteLine("adxd: usage: adxd -s <port>");
				return 1;
			}
			TcpListener listener = new TcpListener(IPAddress.Loopback, port);
			listener.Start();
			string runtime = Environment.GetEnvironmentVariable("ADXDIR");
			if (!string.IsNullOrEmpty(runtime)) new System.Threading.Thread(() => AppServer.Keep(runtime)) { IsBackground = true }.Start();
			while (true)
			{
				using (TcpClient client = listener.AcceptTcpClient()) client.GetStream().WriteByte((byte) '\n');
			}
		}
	}
}
