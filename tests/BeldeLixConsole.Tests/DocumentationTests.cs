using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Documentation;
using BeldeLix.Console.Documentation.ResultPanes;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class DocumentationTests
	{
		private readonly Config _cfg;
		private readonly TestConsole _host = new TestConsole();
		private ModuleDocumentation _mod;
		private readonly ArrayList _captions = new ArrayList();
		private static readonly string Doc = Path.Combine(TestHost.AdxDir, "doc1"), Apache = Path.Combine(TestHost.AdxDir, "apache1"), Sol = Path.Combine(TestHost.AdxDir, "docsol");
		private static string Installs { get { return File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")); } }
		private static string Pubs { get { return Path.Combine(Doc, "solutions.xml"); } }

		public DocumentationTests()
		{
			TestHost.Init();
			_cfg = Config.getConfig();
			ServeurProvider.init(new CVirtualConsole());
			ServeurProvider.setServeur(new Serveur("localhost", "1818", TestHost.User, TestHost.Password, _cfg), _cfg);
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
			Directory.CreateDirectory(fra);
			foreach (string tool in new[] { "hhc.exe", "hh.exe" })
				File.Copy(Path.Combine(TestHost.Out, "hostbin", tool), Path.Combine(fra, tool), true);
			File.WriteAllText(Path.Combine(fra, "index.htm"), "<html/>");
			File.WriteAllText(Path.Combine(fra, "help.hhp"), "[OPTIONS]\r\nCompiled file=help.chm\r\n\r\n[FILES]\r\nindex.htm\r\n");
			Directory.CreateDirectory(Path.Combine(Apache, "conf"));
			File.WriteAllText(Path.Combine(Apache, "conf/httpd.conf"), "ServerRoot \"" + Apache + "\"\nListen 8088\n");
			string module = "<module name=\"DOC1\" type=\"X3\" family=\"DOC\"><component.doc.path>" + Doc + "</component.doc.path>"
				+ "<component.doc.servername>localhost</component.doc.servername><component.doc.installstatus>idle</component.doc.installstatus>"
				+ "<component.doc.platform>" + pPlatform + "</component.doc.platform><doc.files.apachedir>" + pApache + "</doc.files.apachedir>"
				+ "<doc.files.language>FRA</doc.files.language><doc.files.chm>help.chm</doc.files.chm><doc.files.clientuse>html</doc.files.clientuse>"
				+ "<doc.files.accesspath>" + Doc + "</doc.files.accesspath><doc.files.clientwebaccessurl>http://localhost:8088/AdxDoc_DOC1</doc.files.clientwebaccessurl>"
				+ "<doc.files.bexpanded>" + pExpanded + "</doc.files.bexpanded></module>";
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>" + module + "</install>");
			string def = "<solution name=\"DOCSOL\" type=\"X3\"><label>Demo</label><servername>localhost</servername><configpath>" + Sol + "</configpath>";
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml"), "<solutions>" + def + "</solution></solutions>");
			Directory.CreateDirectory(Sol);
			File.WriteAllText(Path.Combine(Sol, "solution.xml"), def + (pPublished ? module : "") + "</solution>");
			File.WriteAllText(Pubs, pPublished ? "<solutions>" + def + "</solution></solutions>" : "<solutions/>");
			Directory.CreateDirectory(Config.CONFIGHOME);
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml"), "<documentations><documentation name=\"DOC1\" type=\"X3\"><label/><comment/><configpath>"
				+ Doc + "</configpath><servername>localhost</servername></documentation></documentations>");
		}

		private void Start()
		{
			_mod = new ModuleDocumentation();
			_mod.moduleLoad();
			_mod.moduleInit(_host);
			_mod.DocumentationScopePane.scopePaneInit(_host);
		}

		/// <summary>Module toolbar: 0 add, 1 delete; with a server selected 3 parameters, 4 publications.</summary>
		private void Module(int pIndex) { _mod.ModuleToolBar[pIndex].Click(); }

		/// <summary>The action of the result pane with this text.</summary>
		private void Action(string pTextId) { _host.Pane.ActionToolBar.First(b => b.Text == RessourceText(pTextId)).Click(); }

		private string RessourceText(string pId) { return BeldeLix.Console.Resources.RessourceHelper.getText(_cfg).getText(pId); }

		private void Open() { ((CModuleScopeElement) _mod.DocumentationScopePane.Elements[0]).moduleScopeElementDoubleClick(); }

		/// <summary>Says yes to every message box (keeping its title) and closes a finished progress dialog.</summary>
		private Timer AnswerAll()
		{
			Timer timer = new Timer();
			timer.Interval = 200;
			timer.Tick += delegate
			{
				Form[] forms = Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray();
				Form box = forms.LastOrDefault(f => f.GetType().Name == "MessageBoxForm");
				if (box == null) return;
				_captions.Add(box.Text);
				box.DialogResult = DialogResult.Yes;
				foreach (Form f in forms.OfType<AdxFrmProgress>()) f.DialogResult = DialogResult.Cancel;
			};
			timer.Start();
			return timer;
		}

		[Fact]
		public void AddFromTheHostOpenRefreshAndDelete()
		{
			Seed("UNIX", false, "", true);
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml"), "<documentations/>");
			Start();
			CoreUi.OnModal("AdxFrmInstallation", f =>
			{
				CoreUi.Find<TextBox>(f, "textBox1").Text = "localhost";
				CoreUi.Find<TextBox>(f, "textBox3").Text = TestHost.User;
				CoreUi.Find<TextBox>(f, "textBox4").Text = TestHost.Password;
				CoreUi.Find<Button>(f, "button2").PerformClick();
				CoreUi.Find<ListView>(f, "listView1").Items[0].Selected = true;
				CoreUi.Find<Button>(f, "button2").PerformClick();
			});
			Module(0);
			Assert.Contains("<documentation name=\"DOC1\" type=\"X3\">", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml")));
			Assert.Equal("help.chm", CoreUi.Find<ObdelixComposant>((Control) _host.Pane, "adxComposant1").getValue("doc.files.chm"));
			Assert.Equal("Demo [ID : DOCSOL]", _mod.DocumentationScopePane.Elements[0].Childs.Single().ElementText);
			_mod.DocumentationScopePane.RefreshDoc(null, null);
			Assert.Single(_mod.DocumentationScopePane.Elements);
			Module(1);
			Assert.DoesNotContain("DOC1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml")));
			Assert.Empty(_mod.DocumentationScopePane.Elements);
		}

		[Fact]
		public void ConfigureAddsTheAliasAndPortUnconfigureWaitsForNoPublication()
		{
			Seed("UNIX", false, Apache, true);
			Start();
			Open();
			Timer answers = AnswerAll();
			Action("btnConfigDocumentation");
			string conf = File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf"));
			Assert.Contains("Alias /AdxDoc_DOC1 \"" + Doc + "\"", conf);
			Assert.Contains("<component.doc.installstatus>active<", Installs);
			Assert.Contains("<doc.files.clientwebaccessurl>http://localhost:8088/AdxDoc_DOC1<", File.ReadAllText(Path.Combine(Sol, "solution.xml")).Replace("\n", "").Replace(" ", ""));
			Action("btnDeconfDocumentation");
			Assert.Equal(RessourceText("titConfAbort"), _captions[_captions.Count - 1]);
			Assert.Contains("Alias /AdxDoc_DOC1", File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf")));
			File.WriteAllText(Pubs, "<solutions/>");
			Action("btnDeconfDocumentation");
			answers.Stop();
			Assert.DoesNotContain("AdxDoc_DOC1", File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf")));
			Assert.Contains("Listen 8088", File.ReadAllText(Path.Combine(Apache, "conf/httpd.conf")));
			Assert.Contains("<component.doc.installstatus>idle<", Installs);
		}

		[Fact]
		public void CompressCompilesTheHelpExpandUnpacksIt()
		{
			Seed(ConfigCST.CST_WIN32, true, "", false);
			string fra = Path.Combine(Doc, "FRA");
			File.AppendAllText(Path.Combine(fra, "help.hhp"), "missing.htm\r\n");
			Start();
			Open();
			Timer answers = AnswerAll();
			Action("btnDocCompress");
			Assert.False(File.Exists(Path.Combine(fra, "help.chm")));
			File.WriteAllText(Path.Combine(fra, "missing.htm"), "<html/>");
			Action("btnDocCompress");
			Assert.True(File.Exists(Path.Combine(fra, "help.chm")));
			File.Delete(Path.Combine(fra, "index.htm"));
			Action("btnDocExpand");
			answers.Stop();
			Assert.True(File.Exists(Path.Combine(fra, "index.htm")));
			Assert.Contains("<doc.files.bexpanded>True<", Installs);
		}

		[Fact]
		public void ClientAndWebTestsAskTheLanguageThenStartTheBrowser()
		{
			Seed("UNIX", false, "", false);
			string bin = Path.Combine(TestHost.Root, "browser"), log = Path.Combine(bin, "started");
			Directory.CreateDirectory(bin);
			File.WriteAllText(Path.Combine(bin, "IEXPLORE.EXE"), "#!/bin/sh\necho \"$@\" >> '" + log + "'\n");
			Process.Start("chmod", "+x '" + Path.Combine(bin, "IEXPLORE.EXE") + "'").WaitForExit();
			string path = Environment.GetEnvironmentVariable("PATH");
			Environment.SetEnvironmentVariable("PATH", bin + ":" + path);
			try
			{
				Start();
				Open();
				foreach (string test in new[] { "btnDocClientTest", "btnDocWebTest" })
				{
					CoreUi.OnModal("FrmLangAsk", f => { CoreUi.Find<ComboBox>(f, "comboBox1").SelectedIndex = 0; f.DialogResult = DialogResult.OK; });
					Action(test);
				}
				CoreUi.WaitFor(() => File.Exists(log) && File.ReadAllLines(log).Length == 2);
				Assert.Equal(new[] { Doc + "/FRA/index.htm", "http://localhost:8088/AdxDoc_DOC1/FRA/index.htm" }, File.ReadAllLines(log));
			}
			finally { Environment.SetEnvironmentVariable("PATH", path); }
		}

		[Fact]
		public void PublishAndUnpublishASolution()
		{
			Seed("UNIX", false, "", false);
			Start();
			Open();
			Timer answers = AnswerAll();
			Module(4);
			Assert.Equal(RessourceText("msgLoadDocPubs"), _captions[0]);
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), Installs.Replace(">idle<", ">active<"));
			Open();
			Module(4);
			Assert.IsType<DocumentationPublicationsPanel>(_host.Pane);
			CoreUi.OnModal("FrmLstSol", f => { f.Controls.OfType<ListView>().First().Items[0].Selected = true; f.DialogResult = DialogResult.OK; });
			Action("btnAddPublish");
			Assert.Contains("name=\"DOCSOL\"", File.ReadAllText(Pubs));
			Assert.Contains("family=\"DOC\"", File.ReadAllText(Path.Combine(Sol, "solution.xml")));
			ListView list = CoreUi.Find<ListView>((Control) _host.Pane, "listView1");
			list.Handle.ToString();
			list.Items[0].Selected = true;
			Action("btnUnpublish");
			answers.Stop();
			Assert.DoesNotContain("DOCSOL", File.ReadAllText(Pubs));
			Assert.DoesNotContain("family=\"DOC\"", File.ReadAllText(Path.Combine(Sol, "solution.xml")));
		}

		private static int Launch(string pArgs)
		{
			ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(TestHost.Out, "BeldeLixConsoleDocumentationLauncher.exe") + "\" -a \"host=localhost;user="
				+ TestHost.User + ";pass=" + TestHost.Password + "\" " + pArgs);
			psi.UseShellExecute = false;
			psi.RedirectStandardError = true;
			using (Process p = Process.Start(psi)) { p.StandardError.ReadToEnd(); p.WaitForExit(); return p.ExitCode; }
		}

		[Fact]
		public void LauncherConfiguresPublishesExpandsAndCompresses()
		{
			Seed("UNIX", false, "", false);
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml"), "<documentations/>");
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml")));
			Assert.Equal(69, Launch("-C"));
			string two = Path.Combine(TestHost.Root, "twodocs.xml");
			File.WriteAllText(two, Installs.Replace("</install>", Installs.Substring(9).Replace("DOC1", "DOC2")));
			Assert.Equal(0, Launch("-D \"" + two + "\" -N DOC1 -C"));
			Assert.Equal(0, Launch("-H localhost -C"));
			Assert.Contains("<component.doc.installstatus>active<", Installs);
			Assert.Contains("<documentation name=\"DOC1\"", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "documentations.xml")));
			Assert.Equal(70, Launch("-N DOC1 -H otherhost -C"));
			Assert.Equal(69, Launch("-N DOC1 -P"));
			Assert.Equal(0, Launch("-N DOC1 -S DOCSOL -P"));
			Assert.Contains("name=\"DOCSOL\"", File.ReadAllText(Pubs));
			Assert.Equal(0, Launch("-N DOC1 -S DOCSOL -U"));
			Assert.DoesNotContain("DOCSOL", File.ReadAllText(Pubs));
			Assert.Equal(0, Launch("-N DOC1 -G"));
			File.Delete(Path.Combine(Doc, "FRA/index.htm"));
			Assert.Equal(0, Launch("-N DOC1 -E"));
			Assert.True(File.Exists(Path.Combine(Doc, "FRA/index.htm")));
		}
	}
}
