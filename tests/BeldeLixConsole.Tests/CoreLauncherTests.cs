/*
 * CoreLauncher gives the test assembly a Main, so it can run as a small launcher process over the
 * global config. The test first parses -T, -a and /debug in process and checks that the account
 * lands in ServeurProvider with a crypted password. It then runs the assembly under mono with -k:
 * a good account exits 0, and a wrong password exits 26.
 */
using System.Diagnostics;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	/// <summary>The launcher base as the launchers use it; this test assembly is also its tiny launcher process.</summary>
	public class CoreLauncher : CLauncherBase
	{
		public override string ConfigName { get { return "global"; } }

		public CoreLauncher() { _cfgConfig = Config.getConfig(); }

		public static int Main(string[] args) { TestHost.Init(); return new CoreLauncher().LauncherMain(args); }
	}

	public class CoreLauncherTests
	{
		public CoreLauncherTests() { TestHost.Init(); }

		private static int launch(string pArgs)
		{
			// The assembly path is quoted so that a path with spaces stays one argument to mono.
			ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + typeof(CoreLauncher).Assembly.Location + "\" " + pArgs);
			psi.UseShellExecute = false;
			psi.RedirectStandardError = true;
			// Standard error is drained before WaitForExit, since a full redirected pipe would
			// block the child and the wait.
			using (Process p = Process.Start(psi)) { p.StandardError.ReadToEnd(); p.WaitForExit(); return p.ExitCode; }
		}

		[Fact]
		public void ParsesSwitchesAndTestsTheAccount()
		{
			ServeurProvider.init(new CVirtualConsole());
			string account = "\"host=localhost;user=" + TestHost.User + ";pass=" + TestHost.Password + "\"";
			CoreLauncher launcher = new CoreLauncher();
			// The parsed string starts with a program name, as a command line does.
			new Parser("launcher.exe -T SOL1 -a " + account + " /debug", launcher).Parse();
			Assert.Equal("SOL1", launcher.TargetSolution);
			Serveur srv = ServeurProvider.getServeur("localhost", Config.getConfig());
			Assert.Equal(TestHost.User, srv.getUser());
			Assert.Equal(TestHost.Password, AdxServeur.decryptPasswd(srv.getPwd()));

			Assert.Equal(0, launch("-k " + account));
			// The -k:value form with the account attached after a colon is accepted as well as -k
			// value.
			Assert.Equal(26, launch("-k:\"host=localhost;user=" + TestHost.User + ";pass=wrong\""));
		}
	}
}
