/*
 * Runs the solution launcher executable as a separate process against a host whose install file
 * holds two application, two runtime and two database modules. Each test checks the exit codes and
 * the files the launcher leaves: the solution list, solution.xml, FOLDERS.xml and the database
 * log. Target writes a solution file that names one application module plus LRUN and LDB, and most
 * launches read it through -T. Before the tests that need them, Seed copies tool files from
 * out/hostbin into host folders. The main runtime LRUN uses a port chosen once per run by
 * FreePort, and the configuration test stops the daemon left on that port in a finally block.
 */
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Xml;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class SolutionLauncherTests
	{
		private static readonly string Inst = Path.Combine(TestHost.AdxDir, "inst");
		/// <summary>
		/// Because the field is static, the port is chosen once when the class is first used and is
		/// shared by every test. It goes into LRUN's adxport and into the services file.
		/// </summary>
		private static readonly string Port = FreePort();
		/// <summary>
		/// This account names the daemon port 1818; the wrong-password account in AccountChecks
		/// names none.
		/// </summary>
		private readonly string _account = "\"host=localhost;user=" + TestHost.User + ";port=1818;pass=" + TestHost.Password + "\"";

		public SolutionLauncherTests()
		{
			TestHost.Init();
			// Every test starts with an empty solution list and a freshly written install file,
			// and Module creates each module's folder.
			File.WriteAllText(Path.Combine(Inst, "listsolutions.xml"), "<solutions/>");
			File.WriteAllText(Path.Combine(Inst, "adxinstalls.xml"), "<install>" + Module("LAPP", "APPLICATION", "application", "X3", "<application.folders.flddirmain>"
				+ Path.Combine(TestHost.AdxDir, "LAPP/X3") + "</application.folders.flddirmain>") + Module("LRUN", "RUNTIME", "runtime", "MAIN", "<runtime.adxd.adxport>" + Port
				+ "</runtime.adxd.adxport>") + Module("LTEST", "RUNTIME", "runtime", "TEST", "<runtime.adxd.adxport>1803</runtime.adxd.adxport>")
				+ Module("LDB", "DATABASE", "database", "ORACLE", "") + Module("LAPP2", "APPLICATION", "application", "X3", "") + Module("LDB2", "DATABASE", "database", "ORACLE", "") + "</install>");
		}

		internal static string FreePort()
		{
			// Port 0 makes the system assign a free loopback port. The listener is stopped at once
			// so that the launched runtime can bind that port.
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			string port = ((IPEndPoint) l.LocalEndpoint).Port.ToString();
			l.Stop();
			return port;
		}

		/// <summary>Host tool stand-ins (out/hostbin) copied into a folder of the host, made if missing.</summary>
		private static void Seed(string pDir, params string[] pTools)
		{
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, pDir));
			foreach (string t in pTools)
			{
				File.Copy(Path.Combine(TestHost.Out, "hostbin", t), Path.Combine(TestHost.AdxDir, pDir, t), true);
				// chmod 755 makes the copied file executable, and waiting for it ensures the mode
				// is set before any launch runs the tool.
				Process.Start("chmod", "755 " + Path.Combine(TestHost.AdxDir, pDir, t)).WaitForExit();
			}
		}

		private static string Module(string name, string family, string f, string type, string more)
		{
			string path = Path.Combine(TestHost.AdxDir, name);
			Directory.CreateDirectory(path);
			// f is the lower-case family used in element names, so LRUN gets
			// component.runtime.path. more is appended raw after installstatus, and every module
			// starts idle on the UNIX platform at version V150.
			return "<module name=\"" + name + "\" type=\"" + type + "\" family=\"" + family + "\"><component." + f + ".servername>localhost</component." + f
				+ ".servername><component." + f + ".path>" + path + "</component." + f + ".path><component." + f + ".version>V150</component." + f
				+ ".version><component." + f + ".platform>UNIX</component." + f + ".platform><component." + f + ".installstatus>idle</component." + f + ".installstatus>" + more + "</module>";
		}

		/// <summary>The solution launcher run as a user runs it; its exit code.</summary>
		private static int Launch(string pArgs)
		{
			ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(TestHost.Out, "BeldeLixConsoleSolutionLauncher.exe") + "\" " + pArgs);
			psi.UseShellExecute = false;
			psi.RedirectStandardError = true;
			psi.RedirectStandardOutput = true;
			psi.EnvironmentVariables["MONO_IOMAP"] = "all";
			// Both streams are read to the end and discarded before waiting for exit; only the
			// exit code is returned.
			using (Process p = Process.Start(psi)) { p.StandardOutput.ReadToEnd(); p.StandardError.ReadToEnd(); p.WaitForExit(); return p.ExitCode; }
		}

		private static string Target(string pName, string pAppName)
		{
			// The configuration path is AdxDir joined with pAppName, so Target("LBAD", "NOAPP")
			// points at an application the install file does not list. The Oracle home and the
			// scripts folder also lie under AdxDir.
			string file = Path.Combine(TestHost.Root, pName + ".xml"), ora = Path.Combine(TestHost.AdxDir, "oracle"), scr = Path.Combine(TestHost.AdxDir, "LDB/scripts");
			File.WriteAllText(file, "<solution name=\"" + pName + "\" type=\"X3\"><label>" + pName + "</label><comment/><servername>localhost</servername><configpath>"
				+ Path.Combine(TestHost.AdxDir, pAppName) + "</configpath><module name=\"" + pAppName + "\" type=\"X3\" family=\"APPLICATION\"><component.application.servername>localhost"
				+ "</component.application.servername></module><module name=\"LRUN\" type=\"MAIN\" family=\"RUNTIME\"><component.runtime.servername>localhost</component.runtime.servername>"
				+ "<runtime.login.adxserviceusr>" + TestHost.User + "</runtime.login.adxserviceusr><runtime.login.adxservicepwd>" + TestHost.Password + "</runtime.login.adxservicepwd><runtime.odbc.dbhome>"
				+ ora + "</runtime.odbc.dbhome></module><module name=\"LDB\" type=\"ORACLE\" family=\"DATABASE\"><component.database.servername>localhost</component.database.servername>"
				+ "<database.software.dbhome>" + ora + "</database.software.dbhome><database.adonix.orasid>LSID</database.adonix.orasid><database.software.dbver>11</database.software.dbver>"
				+ "<database.software.orainternalpwd>syspw</database.software.orainternalpwd><database.software.sqlsystempwd>systempw</database.software.sqlsystempwd><database.adonix.oradirscr>"
				+ scr + "</database.adonix.oradirscr><database.adonix.dbdirtra>" + scr + "</database.adonix.dbdirtra><database.adonix.sqlinstance>I1</database.adonix.sqlinstance>"
				+ "<database.software.sqlinternalpwd>sapw</database.software.sqlinternalpwd></module></solution>");
			return file;
		}

		[Fact]
		public void AccountChecks()
		{
			Assert.Equal(0, Launch("-k " + _account));
			// A valid account gives 0; the wrong password gives 26.
			Assert.Equal(26, Launch("-k \"host=localhost;user=" + TestHost.User + ";pass=wrong\""));
		}

		[Fact]
		public void CreatesTheSolutionOnTheHostFromATargetFile()
		{
			// -C with a target file adds LSOL to the solution list and writes solution.xml into
			// LAPP's folder, which is its configuration path.
			Assert.Equal(0, Launch("-a " + _account + " -T \"" + Target("LSOL", "LAPP") + "\" -C"));
			Assert.Contains("LSOL", File.ReadAllText(Path.Combine(Inst, "listsolutions.xml")));
			Assert.True(File.Exists(Path.Combine(TestHost.AdxDir, "LAPP/solution.xml")));
		}

		[Fact]
		public void HarmlessMistakesGiveTheirExitCodes()
		{
			// NOAPP is not an installed application, which gives 19. LSOL2 with -D 9 gives 70, and
			// LNONE with -D 1 gives 21.
			Assert.Equal(19, Launch("-a " + _account + " -T \"" + Target("LBAD", "NOAPP") + "\" -C"));
			Assert.Equal(70, Launch("-a " + _account + " -T \"" + Target("LSOL2", "LAPP") + "\" -D 9"));
			Assert.Equal(21, Launch("-a " + _account + " -T \"" + Target("LNONE", "LAPP") + "\" -D 1"));
			// the pick list of SQL Server instances without the database host
			Assert.Equal(69, Launch("-a " + _account + " --SQLInstanceList \"" + Path.Combine(TestHost.Root, "sql.txt") + "\""));
		}

		[Fact]
		public void PickListsAndChecksAnswerForThisHost()
		{
			// Both -H and -B name localhost here.
			string hosts = "-a " + _account + " -H localhost -B localhost ";
			Assert.Equal(0, Launch(hosts + "--ApacheDirList \"" + Path.Combine(TestHost.Root, "apache.txt") + "\""));
			// a Unix host has no registry to list the Oracle homes from
			Assert.Equal(26, Launch(hosts + "--OraHomeList \"" + Path.Combine(TestHost.Root, "ora.txt") + "\""));
			// the host's services file: another service's port, and the main runtime's own line
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, ".host/etc"));
			// Checking 1804, the other service's port, fails with 26, and checking Port, LRUN's
			// own line, succeeds. Checking 1803, LTEST's adxport in the install file, also fails.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, ".host/etc/services"), "other\t\t1804/tcp\nLRUN    " + Port + "/tcp    #Solution\n");
			Assert.Equal(26, Launch("-a " + _account + " -T \"" + Target("LCHK", "LAPP") + "\" --VerifPort 1804"));
			Assert.Equal(0, Launch("-a " + _account + " -T \"" + Target("LCHK", "LAPP") + "\" --VerifPort " + Port));
			// the port of another runtime of the host
			Assert.Equal(26, Launch("-a " + _account + " -T \"" + Target("LCHK", "LAPP") + "\" --VerifPort 1803"));
		}

		[Fact]
		public void DatabaseChecksAnswerWhatTheyFindOnThisHost()
		{
			string sol = "-a " + _account + " -T \"" + Target("LCHK3", "LAPP") + "\" ";
			// sqlplus goes into the bin folder of the Oracle home that Target names as dbhome.
			Seed("oracle/bin", "sqlplus");
			// no sqlnet.ora, SYSDBA login through sqlplus, dbs folder written; SQL Server's osql is not on a Unix host
			Assert.Equal(0, Launch(sol + "--VerifSQLNet --VerifORADba --VerifOraDBS"));
			Assert.Equal(26, Launch(sol + "--VerifSA"));
			// Called with no tools, Seed only creates the network/admin folder that will hold
			// sqlnet.ora.
			Seed("oracle/network/admin");
			string sqlnet = Path.Combine(TestHost.AdxDir, "oracle/network/admin/sqlnet.ora");
			File.WriteAllText(sqlnet, "SQLNET.AUTHENTICATION_SERVICES = (NTS)\n");
			// The exit code is kept in a variable before sqlnet.ora is deleted, so a failed
			// assertion still leaves no sqlnet.ora behind for other tests.
			int code = Launch(sol + "--VerifSQLNet");
			File.Delete(sqlnet);
			Assert.Equal(26, code);
		}

		[Fact]
		public void ConfiguresDatabaseMainRuntimeApplicationAndImportsAFolder()
		{
			string sol = "-a " + _account + " -T \"" + Target("LCONF", "LAPP") + "\" ", app = Path.Combine(TestHost.AdxDir, "LAPP");
			Seed("oracle/bin", "sqlplus");
			Seed("LRUN/bin", "adxd", "valfil");
			Seed("LRUN/ebin", "adcrap");
			// Called with no tools, Seed only creates each folder.
			foreach (string d in new[] { "LRUN/tmp", "LAPP/X3_PUB", "LAPP/X3/FIL", "LAPP/X3/FILPLAT", "LAPP/X3/FILPLATSYS", "LAPP/DEMO/SVG" }) Seed(d);
			// ABANK's .dat, .fde and .ora files in FILPLAT each hold the text ABANK.
			foreach (string ext in new[] { ".dat", ".fde", ".ora" }) File.WriteAllText(Path.Combine(app, "X3/FILPLAT/ABANK" + ext), "ABANK");
			foreach (string t in new[] { "ADOSSIER", "ADOSACT", "ADOSDIM" })
			{
				// a folder table description: 4 header lines, the number of fields, then name, type, -, dimension
				File.WriteAllText(Path.Combine(app, "X3/FILPLATSYS/" + t + ".srf"), t);
				File.WriteAllText(Path.Combine(app, "X3/FILPLATSYS/" + t + ".ora"), t + "\n1\n1\n1\n1\nDOSSIER\t4\t0\t1\t\n");
			}
			// Each save file of ABANK and ACCES holds 42 on one line.
			foreach (string ext in new[] { ".dat", ".fde", ".srf", ".seq" })
				foreach (string t in new[] { "/ABANK", "/ACCES" }) File.WriteAllText(Path.Combine(app, "DEMO/SVG" + t + ext), "42\n");
			File.WriteAllText(Path.Combine(app, "DEMO/PARAM.ini"), "ADS\nDOSSIER\n4\n\n#\nADA\n#\nADE\n#\n");
			// APL.ini names X3 as DEMO's mother folder, which FOLDERS.xml must later show as
			// MOTH1.
			File.WriteAllText(Path.Combine(app, "DEMO/APL.ini"), "[APL]\nadxmother(0) = \"X3\"\nadxlan = \"ENG\"\n");
			Seed("pgm");
			File.Copy(Path.Combine(TestHost.Out, "hostbin/pgm/AINSTCONS.sh"), Path.Combine(TestHost.AdxDir, "pgm/AINSTCONS.sh"), true);
			// This copy of the target has a different SYS password; it is used after the database
			// exists, to check that the wrong password is refused.
			string wrongSys = Target("LWRONG", "LAPP");
			File.WriteAllText(wrongSys, File.ReadAllText(wrongSys).Replace(">syspw<", ">wrongpw<"));
			try
			{
				// The steps run in order: -C creates the solution and -D 3 the database, then the
				// second solution is set up, then -M configures the main runtime and -A the
				// application. After -A no module in solution.xml is still idle.
				Assert.Equal(0, Launch(sol + "-C"));
				Assert.Equal(0, Launch(sol + "-D 3"));
				// the database now has its SYS password: another one is refused
				Assert.Equal(26, Launch("-a " + _account + " -T \"" + wrongSys + "\" --VerifORADba"));
				// a second solution's database on this host, with its own SYS and SYSTEM passwords; the first database's users keep theirs (the folder import logs on as SYSTEM)
				string second = Target("LCONF2", "LAPP2");
				// Replace acts on every occurrence, so LDB becomes LDB2 both in the module name
				// and in the scripts path, and LSID becomes LSID2.
				File.WriteAllText(second, File.ReadAllText(second).Replace("LDB", "LDB2").Replace("LSID", "LSID2").Replace(">syspw<", ">sys2pw<").Replace(">systempw<", ">system2pw<"));
				Assert.Equal(0, Launch("-a " + _account + " -T \"" + second + "\" -C"));
				Assert.Equal(0, Launch("-a " + _account + " -T \"" + second + "\" -D 3"));
				Assert.Equal(0, Launch(sol + "-M"));
				Assert.Equal(0, Launch(sol + "-A"));
				Assert.DoesNotContain("installstatus>idle", File.ReadAllText(Path.Combine(app, "solution.xml")));
				// The folder import names DEMO as the folder, the test account as the user and X3
				// as the reference folder.
				string folder = sol + "-F \"folder=DEMO;x3user=" + TestHost.User + ";x3pwd=" + TestHost.Password + ";dosref=X3\"";
				Assert.Equal(0, Launch(folder));
				string log = File.ReadAllText(Path.Combine(TestHost.AdxDir, "tmp/database.log"));
				// The newline keeps this check from also matching the line for LSID2.
				Assert.Contains("create database LSID\n", log);
				Assert.Contains("create database LSID2", log);
				Assert.Contains("valfil -s DEMO ABANK", log);
				// the application server lists the folder under the main folder, with its publication copy
				XmlDocument folders = new XmlDocument();
				folders.Load(Path.Combine(app, "FOLDERS.xml"));
				Assert.NotNull(folders.SelectSingleNode("//FOLDER[@ID='DEMO' and @MOTH1='X3']"));
				// The import lists DEMO under X3 in FOLDERS.xml and creates the publication folder
				// X3_PUB/DEMO.
				Assert.True(Directory.Exists(Path.Combine(app, "X3_PUB/DEMO")));
				// the save is left whole: it imports again
				Assert.Equal(0, Launch(folder));
			}
			finally
			{
				// This runs even when an assertion fails. It kills any process whose arguments end
				// in adxd.exe -s followed by the test's port, so the runtime daemon started by the
				// launches does not keep running; errors from kill are discarded.
				Process.Start("/bin/sh", "-c \"kill $(ps -eo pid,args | grep -E 'adxd.exe -s " + Port + "$' | grep -v grep | awk '{print $1}') 2>/dev/null\"").WaitForExit();
			}
		}
	}
}
