/*
 * Drives the console's documentation module end to end against files in a local host folder. Each
 * test seeds the install list, the solution definitions, the console's documentation list and an
 * HTTP server configuration. It then starts the console form, clicks module and pane toolbar
 * buttons, and asserts on the files those actions rewrite. xUnit runs the constructor before every
 * test, so each test gets a fresh host setup and a solution-list delegate that rereads
 * inst/listsolutions.xml after Seed has rewritten it. The last test runs the separate launcher
 * executable instead of the form and checks its exit codes.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Documentation;
using BeldeLix.Console.Documentation.ResultPanes;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class DocumentationTests
	{
		private readonly Config _cfg;
		private FrmConsole _frm;
		private ModuleDocumentation _mod;
		private Answers _answers;
		/// <summary>
		/// The folders of the documentation component, of the HTTP server and of the DOCSOL
		/// solution, all under the host's AdxDir.
		/// </summary>
		private static readonly string Doc = Path.Combine(TestHost.AdxDir, "doc1"), Apache = Path.Combine(TestHost.AdxDir, "apache1"), Sol = Path.Combine(TestHost.AdxDir, "docsol");
		/// <summary>
		/// The install list is read again on every access, so assertions see what the last action
		/// wrote to it.
		/// </summary>
		private static string Installs { get { return File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")); } }
		/// <summary>
		/// This lists the solutions the documentation is published to. Seed fills it only when
		/// pPublished is true, and the configure test empties it so that unconfiguration can go
		/// ahead.
		/// </summary>
		private static string Pubs { get { return Path.Combine(Doc, "solutions.xml"); } }

		public DocumentationTests()
		{
			TestHost.Init();
			_cfg = Config.getConfig();
			// The delegate is static and ExaleadTests replaces it too, so each instance sets it
			// again. It loads the file on every call, so later writes by Seed or by a test are
			// picked up.
			ModuleCtrl.getSolutionListDelegate = delegate
			{
				XmlDocument d = new XmlDocument();
				d.Load(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml"));
				return new CAdxSolutionList(d, _cfg);
			};
		}

		/// <summary>Documentation component DOC1 (language FRA, with the help tools) on the host, HTTP server
		/// folder with a Listen line; solution DOCSOL on the host (holding DOC1 when published).</summary>
		private static void Seed(string pPlatform, bool pExpanded, string pApache, bool pPublished)
		{
			string fra = Path.Combine(Doc, "FRA");
			// The language folder gets the two help tool executables from the test output's
			// hostbin folder, next to the help project written below.
			Directory.CreateDirectory(fra);
			foreach (string tool in new[] { "hhc.exe", "hh.exe" })
				File.Copy(Path.Combine(TestHost.Out, "hostbin", tool), Path.Combine(fra, tool), true);
			File.WriteAllText(Path.Combine(fra, "index.htm"), "<html/>");
			// This is a minimal help project: its output is help.chm and its [FILES] section lists
			// only index.htm. The compress test appends a second entry to it.
			File.WriteAllText(Path.Combine(fra, "help.hhp"), "[OPTIONS]\r\nCompiled file=help.chm\r\n\r\n[FILES]\r\nindex.htm\r\n");
			Directory.CreateDirectory(Path.Combine(Apache, "conf"));
			// The Listen 8088 line matches the port in the client web URL of the module below. The
			// configure test checks that unconfiguring leaves this line in place.
			File.WriteAllText(Path.Combine(Apache, "conf/httpd.conf"), "ServerRoot \"" + Apache + "\"\nListen 8088\n");
			// pExpanded is concatenated as the text True or False, which is the form the compress
			// test asserts in the install list.
			string module = "<module name=\"DOC1\" type=\"X3\" family=\"DOC\"><component.doc.path>" + Doc + "</component.doc.path>"
				+ "<component.doc.servername>localhost</component.doc.servername><component.doc.installstatus>idle</component.doc.installstatus>"
				+ "<component.doc.platform>" + pPlatform + "</component.doc.platform><doc.files.apachedir>" + pApache + "</doc.files.apachedir>"
				+ "<doc.files.language>FRA</doc.files.language><doc.files.chm>help.chm</doc.files.chm><doc.files.clientuse>html</doc.files.clientuse>"
				+ "<doc.files.accesspath>" + Doc + "</doc.files.accesspath><doc.files.clientwebaccessurl>http://localhost:8088/AdxDoc_DOC1</doc.files.clientwebaccessurl>"
				+ "<doc.files.bexpanded>" + pExpanded + "</doc.files.bexpanded></module>";
			// The install list holds DOC1 alone, with status idle. The publication test rewrites
			// it to make the component active.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>" + module + "</install>");
			string def = "<solution name=\"DOCSOL\" type=\"X3\"><label>Demo</label><servername>localhost</servername><configpath>" + Sol + "</configpath>";
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml"), "<solutions>" + def + "</solution></solutions>");
			Directory.CreateDirectory(Sol);
			// When published, the solution's own file carries the same DOC1 module; otherwise it
			// holds only the solution header.
			File.WriteAllText(Path.Combine(Sol, "solution.xml"), def + (pPublished ? module : "") + "</solution>");
			File.WriteAllText(Pubs, pPublished ? "<solutions>" + def + "</solution></solutions>" : "<solutions/>");
			Directory.CreateDirectory(Config.CONFIGHOME);
			// The console's documentation list already holds DOC1, so Open can double-click it
			// without an add step. The add test and the launcher test overwrite it with an empty
			// list.
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml"), "<documentations><documentation name=\"DOC1\" type=\"X3\"><label/><comment/><configpath>"
				+ Doc + "</configpath><servername>localhost</servername></documentation></documentations>");
		}

		/// <summary>The console with the module; its dialogs answered as a user does (Answers) until the test ends.</summary>
		private void Start() { _frm = CoreUi.Start(out _mod); _answers = new Answers(); }

		/// <summary>Module toolbar: 0 add, 1 delete; with a server selected 3 parameters, 4 publications.</summary>
		private void Module(int pIndex) { _mod.ModuleToolBar[pIndex].Click(); }

		/// <summary>The action of the result pane with this text.</summary>
		private void Action(string pTextId) { CoreUi.Pane(_frm).ActionToolBar.First(b => b.Text == RessourceText(pTextId)).Click(); }

		private string RessourceText(string pId) { return BeldeLix.Console.Resources.RessourceHelper.getText(_cfg).getText(pId); }

		/// <summary>
		/// This double-clicks the first scope element, which is DOC1 in every seed, so that the
		/// pane actions below have a result pane to act on.
		/// </summary>
		private void Open() { ((CModuleScopeElement) _mod.DocumentationScopePane.Elements[0]).moduleScopeElementDoubleClick(); }

		/// <summary>
		/// The test starts from an empty documentation list. Adding writes DOC1 into the list,
		/// fills the parameter control from the install list, and shows DOCSOL as the only child
		/// because Seed published it. Refresh keeps one element, and deleting the selected server
		/// removes it from both the file and the tree.
		/// </summary>
		[Fact]
		public void AddFromTheHostOpenRefreshAndDelete()
		{
			Seed("UNIX", false, "", true);
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml"), "<documentations/>");
			Start();
			CoreUi.Install("DOC1");
			Module(0);
			Assert.Contains("<documentation name=\"DOC1\" type=\"X3\">", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml")));
			Assert.Equal("help.chm", CoreUi.Find<ObdelixComposant>(_frm, "adxComposant1").getValue("doc.files.chm"));
			Assert.Equal("Demo [ID : DOCSOL]", _mod.DocumentationScopePane.Elements[0].Childs.Single().ElementText);
			// The refresh handler is called directly with a null sender and null event args, not
			// through a click.
			_mod.DocumentationScopePane.RefreshDoc(null, null);
			Assert.Single(_mod.DocumentationScopePane.Elements);
			CoreUi.Select(_mod.DocumentationScopePane, "DOC1");
			Module(1);
			Assert.DoesNotContain("DOC1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml")));
			Assert.Empty(_mod.DocumentationScopePane.Elements);
		}

		/// <summary>
		/// Seeded with the HTTP server folder and with DOCSOL published, so both configuration and
		/// the refused unconfiguration can be checked.
		/// </summary>
		[Fact]
		public void ConfigureAddsTheAliasAndPortUnconfigureWaitsForNoPublication()
		{
			Seed("UNIX", false, Apache, true);
			Start();
			Open();
			Action("btnConfigDocumentation");
			string conf = File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf"));
			Assert.Contains("Alias /AdxDoc_DOC1 \"" + Doc + "\"", conf);
			Assert.Contains("<component.doc.installstatus>active<", Installs);
			// Spaces and newlines are stripped from the solution file first, so only the written
			// URL is compared and not its formatting.
			Assert.Contains("<doc.files.clientwebaccessurl>http://localhost:8088/AdxDoc_DOC1<", File.ReadAllText(Path.Combine(Sol, "solution.xml")).Replace("\n", "").Replace(" ", ""));
			// The first unconfigure runs while solutions.xml still lists DOCSOL. The last dialog
			// caption is the abort title, and the Alias line stays in the HTTP configuration.
			Action("btnDeconfDocumentation");
			Assert.Equal(RessourceText("titConfAbort"), _answers.Captions.Last());
			Assert.Contains("Alias /AdxDoc_DOC1", File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf")));
			// With no publication left, the second attempt removes every AdxDoc_DOC1 line but
			// keeps Listen, and it returns the install status to idle.
			File.WriteAllText(Pubs, "<solutions/>");
			Action("btnDeconfDocumentation");
			Assert.DoesNotContain("AdxDoc_DOC1", File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf")));
			Assert.Contains("Listen 8088", File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf")));
			Assert.Contains("<component.doc.installstatus>idle<", Installs);
		}

		[Fact]
		public void CompressCompilesTheHelpExpandUnpacksIt()
		{
			// Seeded for the WIN32 platform, already expanded and unpublished.
			Seed(ConfigCST.CST_WIN32, true, "", false);
			string fra = Path.Combine(Doc, "FRA");
			// help.hhp already ends with a line break, so this adds missing.htm as a second
			// [FILES] entry. While that page is absent, compressing produces no help.chm.
			File.AppendAllText(Path.Combine(fra, "help.hhp"), "missing.htm\r\n");
			Start();
			Open();
			Action("btnDocCompress");
			Assert.False(File.Exists(Path.Combine(fra, "help.chm")));
			File.WriteAllText(Path.Combine(fra, "missing.htm"), "<html/>");
			Action("btnDocCompress");
			Assert.True(File.Exists(Path.Combine(fra, "help.chm")));
			// index.htm is removed so that the expand step has to bring it back. The expanded flag
			// still reads True in the install list afterwards.
			File.Delete(Path.Combine(fra, "index.htm"));
			Action("btnDocExpand");
			Assert.True(File.Exists(Path.Combine(fra, "index.htm")));
			Assert.Contains("<doc.files.bexpanded>True<", Installs);
		}

		/// <summary>
		/// A shell script named as the browser is put first on PATH. Every start appends its
		/// arguments to a log as one line, so the client test must pass the local index page under
		/// FRA, and the web test the same page under the client web URL.
		/// </summary>
		[Fact]
		public void ClientAndWebTestsAskTheLanguageThenStartTheBrowser()
		{
			Seed("UNIX", false, "", false);
			string bin = Path.Combine(TestHost.Root, "browser"), log = Path.Combine(bin, "started");
			Directory.CreateDirectory(bin);
			File.WriteAllText(Path.Combine(bin, "IEXPLORE.EXE"), "#!/bin/sh\necho \"$@\" >> '" + log + "'\n");
			// The script is made executable, and the test waits for chmod to finish before any
			// action can start the script.
			Process.Start("chmod", "+x '" + Path.Combine(bin, "IEXPLORE.EXE") + "'").WaitForExit();
			string path = Environment.GetEnvironmentVariable("PATH");
			// The colon is the Unix PATH separator. The finally block restores the old value even
			// when an assertion fails.
			Environment.SetEnvironmentVariable("PATH", bin + ":" + path);
			try
			{
				Start();
				Open();
				Action("btnDocClientTest");
				Action("btnDocWebTest");
				// The script may run after the action has returned, so the test polls until both
				// log lines exist before comparing them.
				CoreUi.WaitFor(() => File.Exists(log) && File.ReadAllLines(log).Length == 2);
				Assert.Equal(new[] { Doc + "/FRA/index.htm", "http://localhost:8088/AdxDoc_DOC1/FRA/index.htm" }, File.ReadAllLines(log));
			}
			finally { Environment.SetEnvironmentVariable("PATH", path); }
		}

		/// <summary>
		/// The component starts idle and unpublished, so the first request for publications must be
		/// refused before the panel can appear.
		/// </summary>
		[Fact]
		public void PublishAndUnpublishASolution()
		{
			Seed("UNIX", false, "", false);
			Start();
			Open();
			Module(4);
			// With the component idle, the publications button only shows a dialog, and its
			// caption is the load message.
			Assert.Equal(RessourceText("msgLoadDocPubs"), _answers.Captions[0]);
			// Turning the install status active and opening the server again makes the same button
			// show the publications panel.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), Installs.Replace(">idle<", ">active<"));
			Open();
			Module(4);
			Assert.IsType<DocumentationPublicationsPanel>(CoreUi.Pane(_frm));
			Action("btnAddPublish");
			Assert.Contains("name=\"DOCSOL\"", File.ReadAllText(Pubs));
			Assert.Contains("family=\"DOC\"", File.ReadAllText(Path.Combine(Sol, "solution.xml")));
			ListView list = CoreUi.Find<ListView>((Control) CoreUi.Pane(_frm), "listView1");
			// Reading Handle creates the list's native control before an item is selected in it.
			list.Handle.ToString();
			list.Items[0].Selected = true;
			Action("btnUnpublish");
			Assert.DoesNotContain("DOCSOL", File.ReadAllText(Pubs));
			Assert.DoesNotContain("family=\"DOC\"", File.ReadAllText(Path.Combine(Sol, "solution.xml")));
		}

		/// <summary>
		/// Starts the launcher under mono, with the host connection string after -a followed by the
		/// given options, and returns the launcher's exit code.
		/// </summary>
		private static int Launch(string pArgs)
		{
			ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(TestHost.Out, "BeldeLixConsoleDocumentationLauncher.exe") + "\" -a \"host=localhost;user="
				+ TestHost.User + ";pass=" + TestHost.Password + "\" " + pArgs);
			psi.UseShellExecute = false;
			psi.RedirectStandardError = true;
			// Standard error is read to the end before waiting, so the child cannot block on a
			// full pipe while the test waits for it to exit.
			using (Process p = Process.Start(psi)) { p.StandardError.ReadToEnd(); p.WaitForExit(); return p.ExitCode; }
		}

		[Fact]
		public void LauncherConfiguresPublishesExpandsAndCompresses()
		{
			Seed("UNIX", false, "", false);
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml"), "<documentations/>");
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml")));
			// With an empty documentation list and neither -N nor -D, configuring exits with 69.
			Assert.Equal(69, Launch("-C"));
			string two = Path.Combine(TestHost.Root, "twodocs.xml");
			// Substring(9) drops the leading <install> tag, leaving the DOC1 module and
			// </install>; renaming gives the same module as DOC2. Replacing </install> with that
			// text yields <install>, the DOC1 module, the DOC2 module, then </install>.
			File.WriteAllText(two, Installs.Replace("</install>", Installs.Substring(9).Replace("DOC1", "DOC2")));
			// -D with the two-module file and -N DOC1 succeeds. Configuring with -H localhost
			// alone then succeeds as well, and leaves DOC1 active and in the console's list.
			Assert.Equal(0, Launch("-D \"" + two + "\" -N DOC1 -C"));
			Assert.Equal(0, Launch("-H localhost -C"));
			Assert.Contains("<component.doc.installstatus>active<", Installs);
			Assert.Contains("<documentation name=\"DOC1\"", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml")));
			// Naming a server other than the component's host gives 70, and -P without -S gives
			// 69.
			Assert.Equal(70, Launch("-N DOC1 -H otherhost -C"));
			Assert.Equal(69, Launch("-N DOC1 -P"));
			// Publishing and unpublishing DOCSOL are checked through the documentation's own
			// solutions.xml.
			Assert.Equal(0, Launch("-N DOC1 -S DOCSOL -P"));
			Assert.Contains("name=\"DOCSOL\"", File.ReadAllText(Pubs));
			Assert.Equal(0, Launch("-N DOC1 -S DOCSOL -U"));
			Assert.DoesNotContain("DOCSOL", File.ReadAllText(Pubs));
			// Only the exit code of -G is checked. -E is checked by deleting index.htm and finding
			// it again afterwards.
			Assert.Equal(0, Launch("-N DOC1 -G"));
			File.Delete(Path.Combine(Doc, "FRA/index.htm"));
			Assert.Equal(0, Launch("-N DOC1 -E"));
			Assert.True(File.Exists(Path.Combine(Doc, "FRA/index.htm")));
		}
	}
}
