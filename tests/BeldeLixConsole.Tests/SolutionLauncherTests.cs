using System.Diagnostics;
using System.IO;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class SolutionLauncherTests
	{
		private static readonly string Inst = Path.Combine(TestHost.AdxDir, "inst");
		private readonly string _account = "\"host=localhost;user=" + TestHost.User + ";port=1818;pass=" + TestHost.Password + "\"";

		public SolutionLauncherTests()
		{
			TestHost.Init();
			File.WriteAllText(Path.Combine(Inst, "listsolutions.xml"), "<solutions/>");
			File.WriteAllText(Path.Combine(Inst, "adxinstalls.xml"), "<install>" + Module("LAPP", "APPLICATION", "application", "X3")
				+ Module("LRUN", "RUNTIME", "runtime", "MAIN") + Module("LDB", "DATABASE", "database", "ORACLE") + "</install>");
		}

		private static string Module(string name, string family, string f, string type)
		{
			string path = Path.Combine(TestHost.AdxDir, name);
			Directory.CreateDirectory(path);
			return "<module name=\"" + name + "\" type=\"" + type + "\" family=\"" + family + "\"><component." + f + ".servername>localhost</component." + f
				+ ".servername><component." + f + ".path>" + path + "</component." + f + ".path><component." + f + ".version>V150</component." + f
				+ ".version><component." + f + ".installstatus>idle</component." + f + ".installstatus></module>";
		}

		/// <summary>The solution launcher run as a user runs it; its exit code.</summary>
		private static int Launch(string pArgs)
		{
			ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(TestHost.Out, "BeldeLixConsoleSolutionLauncher.exe") + "\" " + pArgs);
			psi.UseShellExecute = false;
			psi.RedirectStandardError = true;
			psi.RedirectStandardOutput = true;
			psi.EnvironmentVariables["MONO_IOMAP"] = "all";
			using (Process p = Process.Start(psi)) { p.StandardOutput.ReadToEnd(); p.StandardError.ReadToEnd(); p.WaitForExit(); return p.ExitCode; }
		}

		private static string Target(string pName, string pAppName)
		{
			string file = Path.Combine(TestHost.Root, pName + ".xml");
			File.WriteAllText(file, "<solution name=\"" + pName + "\" type=\"X3\"><label>" + pName + "</label><comment/><servername>localhost</servername><configpath>"
				+ Path.Combine(TestHost.AdxDir, pAppName) + "</configpath><module name=\"" + pAppName + "\" type=\"X3\" family=\"APPLICATION\"><component.application.servername>localhost"
				+ "</component.application.servername></module><module name=\"LRUN\" type=\"MAIN\" family=\"RUNTIME\"><component.runtime.servername>localhost</component.runtime.servername>"
				+ "</module><module name=\"LDB\" type=\"ORACLE\" family=\"DATABASE\"><component.database.servername>localhost</component.database.servername></module></solution>");
			return file;
		}

		[Fact]
		public void AccountChecks()
		{
			Assert.Equal(0, Launch("-k " + _account));
			Assert.Equal(26, Launch("-k \"host=localhost;user=" + TestHost.User + ";pass=wrong\""));
		}

		[Fact]
		public void CreatesTheSolutionOnTheHostFromATargetFile()
		{
			Assert.Equal(0, Launch("-a " + _account + " -T \"" + Target("LSOL", "LAPP") + "\" -C"));
			Assert.Contains("LSOL", File.ReadAllText(Path.Combine(Inst, "listsolutions.xml")));
			Assert.True(File.Exists(Path.Combine(TestHost.AdxDir, "LAPP/solution.xml")));
		}

		[Fact]
		public void HarmlessMistakesGiveTheirExitCodes()
		{
			Assert.Equal(19, Launch("-a " + _account + " -T \"" + Target("LBAD", "NOAPP") + "\" -C"));
			Assert.Equal(70, Launch("-a " + _account + " -T \"" + Target("LSOL2", "LAPP") + "\" -D 9"));
		}

		[Fact]
		public void PickListsAndChecksAnswerForThisHost()
		{
			string hosts = "-a " + _account + " -H localhost -B localhost ";
			Assert.Equal(0, Launch(hosts + "--ApacheDirList \"" + Path.Combine(TestHost.Root, "apache.txt") + "\""));
			// a Unix host has no registry to list the Oracle homes from
			Assert.Equal(26, Launch(hosts + "--OraHomeList \"" + Path.Combine(TestHost.Root, "ora.txt") + "\""));
			Assert.Equal(0, Launch("-a " + _account + " -T \"" + Target("LCHK", "LAPP") + "\" --VerifPort 1802"));
		}
	}
}
