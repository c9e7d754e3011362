/*
 * Exercises the console's search server module against a local host folder. The constructor clears
 * the instance folders, writes an install list with a MASTER instance EXA1 and a SEARCH instance
 * EXS1, empties the console's server list, and points the solution list at the single solution
 * SOL1. Each test lays out data folders with Installed, starts the console, and adds EXA1 through
 * Added. It then calls pane handlers or runs an ExaleadConfigurator for a command such as config,
 * unconfig, publish or folder_publish. Results are read from the install list through Status, from
 * the configurator's progress document through Steps, and from files in the data and services
 * folders. Dispose restores the previous solution-list delegate after every test.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Exalead;
using BeldeLix.Console.Exalead.Configurators;
using BeldeLix.Console.Exalead.ResultPanes;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class ExaleadTests : IDisposable
	{
		/// <summary>
		/// Field initializers run before the constructor body, so this captures the delegate as it
		/// was before this instance replaces it.
		/// </summary>
		private readonly getSolutionList _solutions = ModuleCtrl.getSolutionListDelegate;
		private static readonly string Exa = Path.Combine(TestHost.AdxDir, "EXA1");
		private static readonly string Data = Path.Combine(Exa, "data");
		private static readonly string Services = Path.Combine(TestHost.AdxDir, "services");

		public ExaleadTests()
		{
			TestHost.Init();
			// Instance, services and solution folders are deleted so that no test sees files left
			// by an earlier one.
			foreach (string d in new[] { Exa, Services, Path.Combine(TestHost.AdxDir, "EXS1"), Path.Combine(TestHost.AdxDir, "SOL1") })
				if (Directory.Exists(d)) Directory.Delete(d, true);
			// The tools folder is created empty. The first-configuration test depends on
			// license.txt being absent from it.
			Directory.CreateDirectory(Path.Combine(Exa, "tools"));
			// By default both instances are active; tests that need another status rewrite this
			// file.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>" + Module("EXA1", "MASTER", "active") + Module("EXS1", "SEARCH", "active") + "</install>");
			Directory.CreateDirectory(Config.CONFIGHOME);
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "exaleads.xml"), "<exaleads/>");
			// Each call builds a new list from an inline document. SOL1's config path is
			// AdxDir/SOL1, which only the publish test creates.
			ModuleCtrl.getSolutionListDelegate = () => new CAdxSolutionList(Xml("<solutions><solution name=\"SOL1\" type=\"X3\"><label>Sol</label><comment/><servername>localhost</servername><configpath>"
				+ Path.Combine(TestHost.AdxDir, "SOL1") + "</configpath></solution></solutions>"), Config.getConfig());
		}

		/// <summary>The solution list the console had before (the Solution module's) is given back.</summary>
		public void Dispose() { ModuleCtrl.getSolutionListDelegate = _solutions; }

		/// <summary>
		/// Builds one install-list module entry for the instance folder AdxDir/name. Its data and
		/// tools folders are subfolders of that folder, and its tool path points at the test
		/// output. The entry sets base port 15000, two slices, and an admin password stored through
		/// cryptPasswd.
		/// </summary>
		private static string Module(string name, string type, string status)
		{
			string dir = Path.Combine(TestHost.AdxDir, name);
			return "<module name=\"" + name + "\" type=\"" + type + "\" family=\"EXALEAD\"><component.exalead.name>" + name + "</component.exalead.name><component.exalead.servername>localhost</component.exalead.servername>"
				+ "<component.exalead.path>" + dir + "</component.exalead.path><component.exalead.installstatus>" + status + "</component.exalead.installstatus><component.exalead.version>V6R2013</component.exalead.version>"
				+ "<exalead.files.datapath>" + dir + "/data</exalead.files.datapath><exalead.files.toolpath>" + dir + "/tools</exalead.files.toolpath>"
				+ "<exalead.tools.path>" + Path.Combine(TestHost.Out, "hostbin/exalead/tools") + "</exalead.tools.path><exalead.tools.serialpath/><exalead.tools.baseport>15000</exalead.tools.baseport>"
				+ "<exalead.tools.slices>2</exalead.tools.slices><exalead.login.adminpwd>" + AdxServeur.cryptPasswd("adm") + "</exalead.login.adminpwd>"
				+ "<exalead.login.serviceusr>LocalSystem</exalead.login.serviceusr><exalead.login.servicepwd/></module>";
		}

		private static XmlDocument Xml(string s) { XmlDocument d = new XmlDocument(); d.LoadXml(s); return d; }

		/// <summary>The instance's data folder as the install script lays it out (its skeleton, the instance name).</summary>
		private static void Installed(string name)
		{
			string dir = Path.Combine(TestHost.AdxDir, name, "data");
			Directory.CreateDirectory(dir);
			// The trailing /. makes cp copy the skeleton's contents, hidden entries included, into
			// dir instead of nesting a data folder inside it.
			Process.Start("cp", "-R " + Path.Combine(TestHost.Out, "hostbin/exalead/data") + "/. " + dir).WaitForExit();
			// This overwrites the skeleton's instance file with one naming this instance.
			File.WriteAllText(Path.Combine(dir, "config/instance"), "instance=" + name + "\n");
			Directory.CreateDirectory(Path.Combine(dir, "javabin"));
		}

		private static string Status(string name)
		{
			XmlDocument inst = new XmlDocument();
			inst.Load(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"));
			// The module must be in the install list; otherwise SelectSingleNode returns null and
			// reading InnerText throws.
			return inst.SelectSingleNode("//module[@name='" + name + "']/component.exalead.installstatus").InnerText;
		}

		/// <summary>The server as added from the host's list, with its module read from the host.</summary>
		private static XmlDocument Added(ModuleExalead mod)
		{
			// The steps run in order: EXA1 is added from the host's list, its module is loaded,
			// and it is selected before the menu is built, so later pane handlers see a selected,
			// loaded server.
			CoreUi.Install("EXA1");
			mod.ExaleadScopePane.NewExalead(null, null);
			// The new server is the first scope element, and its XML document is kept in Tag.
			XmlDocument srv = (XmlDocument) mod.ExaleadScopePane.Elements[0].Tag;
			Assert.True(mod.ExaleadScopePane.loadExaleadServer(srv));
			CoreUi.Select(mod.ExaleadScopePane, "EXA1");
			mod.ExaleadScopePane.initMenu();
			return srv;
		}

		private static ExaleadConfigurator Run(ModuleExalead mod, XmlDocument srv, string cmd, IAdxSolution sol)
		{
			// The module node is copied into a new document, so the configurator works on its own
			// copy and not on srv. sol is null for commands that take no solution.
			ExaleadConfigurator cfg = new ExaleadConfigurator(Xml(srv.SelectSingleNode("//module").OuterXml), cmd, sol, null, mod.ExaleadCtrl, Config.getConfig("Exalead"));
			cfg.LaunchConfigurator();
			return cfg;
		}

		private static string[] Steps(ExaleadConfigurator cfg)
		{
			ArrayList l = new ArrayList();
			// The texts of all status nodes are returned in document order, one per configuration
			// step.
			foreach (XmlNode n in cfg.XmlProgress.SelectNodes("//status")) l.Add(n.InnerText);
			return (string[]) l.ToArray(typeof(string));
		}

		/// <summary>
		/// The data folder lists one solution and runtimes.xml one EXS1 runtime, so the added
		/// server shows two children.
		/// </summary>
		[Fact]
		public void AddOpenRefreshAndDeleteASearchServer()
		{
			Installed("EXA1");
			File.WriteAllText(Path.Combine(Data, "solutions.xml"), "<solutions><solution name=\"SOL1\" type=\"X3\"><label>Sol</label><comment/><servername>localhost</servername><configpath>/s</configpath></solution></solutions>");
			File.WriteAllText(Path.Combine(Data, "runtimes.xml"), "<runtimes>" + Module("EXS1", "SEARCH", "active") + "</runtimes>");
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			XmlDocument srv = Added(mod);
			Assert.Contains("name=\"EXA1\"", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "exaleads.xml")));
			Assert.Equal(2, mod.ExaleadScopePane.Elements[0].Childs.Length);
			// a runtimes file without entries leaves the publication
			File.WriteAllText(Path.Combine(Data, "runtimes.xml"), "<runtimes/>");
			Assert.True(mod.ExaleadScopePane.loadExaleadServer(srv));
			Assert.Single(mod.ExaleadScopePane.Elements[0].Childs);
			mod.ExaleadScopePane.RefreshExalead(null, null);
			// Refresh leaves a single server in the tree, and deleting the selected server removes
			// it from exaleads.xml.
			Assert.Equal(1, mod.ExaleadScopePane.Elements.Length);
			CoreUi.Select(mod.ExaleadScopePane, "EXA1");
			mod.ExaleadScopePane.DelExalead(null, null);
			Assert.DoesNotContain("EXA1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "exaleads.xml")));
			frm.Close();
		}

		/// <summary>
		/// The parameter control shows the base port written by Module. Unconfiguring reports four
		/// ok steps, sets the status to idle and empties the data folder.
		/// </summary>
		[Fact]
		public void ParametersPaneShowsTheDictionaryAndUnconfigureEmptiesTheInstance()
		{
			Installed("EXA1");
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			XmlDocument srv = Added(mod);
			mod.ExaleadCtrl.loadExaleadServerResultPane(srv);
			Assert.Equal("15000", CoreUi.Find<BeldeLix.Console.CommonControls.ObdelixComposant>(frm, "adxComposant1").getValue("exalead.tools.baseport"));
			ExaleadConfigurator cfg = Run(mod, srv, "unconfig", null);
			Assert.Equal(new[] { "ok", "ok", "ok", "ok" }, Steps(cfg));
			Assert.Equal("idle", Status("EXA1"));
			Assert.Empty(Directory.GetFileSystemEntries(Data));
			frm.Close();
		}

		[Fact]
		public void FirstConfigurationStopsAtTheLicenseStep()
		{
			// The data folder exists but is empty, and the status is idle, so configuration has to
			// install the instance.
			Directory.CreateDirectory(Data);
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>" + Module("EXA1", "MASTER", "idle") + "</install>");
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			XmlDocument srv = Added(mod);
			ExaleadConfigurator cfg = Run(mod, srv, "config", null);
			// Without tools/license.txt the first of nine steps fails and the other eight stay at
			// wait. The trace names the expected license path.
			Assert.Equal(new[] { "ko", "wait", "wait", "wait", "wait", "wait", "wait", "wait", "wait" }, Steps(cfg));
			Assert.Contains("License file not found - " + Path.Combine(Exa, "tools/license.txt"), ((BeldeLix.Console.Traces.MemoryTrace) cfg.ConfiguratorTrace).getTraceContent());
			// a license file is refused by the install script whatever it holds (here nothing)
			File.WriteAllText(Path.Combine(Exa, "tools/license.txt"), "");
			cfg = Run(mod, srv, "config", null);
			Assert.Equal(new[] { "ko", "wait", "wait", "wait", "wait", "wait", "wait", "wait", "wait" }, Steps(cfg));
			// Even with a license file present, the same step pattern results, with an
			// installation failure in the trace; nothing is written to data and the status stays
			// idle.
			Assert.Contains("The search engine's installation failed.", ((BeldeLix.Console.Traces.MemoryTrace) cfg.ConfiguratorTrace).getTraceContent());
			Assert.Empty(Directory.GetFileSystemEntries(Data));
			Assert.Equal("idle", Status("EXA1"));
			frm.Close();
		}

		[Fact]
		public void UpdateReinstallsTheRunningInstanceAndActivatesIt()
		{
			Installed("EXA1");
			// Status update with a laid-out instance makes config reinstall it.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>" + Module("EXA1", "MASTER", "update") + "</install>");
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			ExaleadConfigurator cfg = Run(mod, Added(mod), "config", null);
			// The trace is passed as the assertion message, so a failing run prints what the
			// configurator logged.
			Assert.True(string.Join(",", Steps(cfg)) == "ok,ok,ok,ok,ok,ok,ok,ok,ok", ((BeldeLix.Console.Traces.MemoryTrace) cfg.ConfiguratorTrace).getTraceContent());
			Assert.Equal("active", Status("EXA1"));
			Assert.True(File.Exists(Path.Combine(Services, "Exalead CloudView - EXA1")));
			// The slices file carries the two slices set in the module entry.
			Assert.Equal("2", File.ReadAllText(Path.Combine(Data, "config/slices")).Trim());
			XmlDocument security = new XmlDocument();
			security.Load(Path.Combine(Data, "config/ProductSecurity.xml"));
			// Only the length of the stored password attribute is checked, not its value.
			Assert.Equal(64, security.DocumentElement.GetAttribute("password").Length);
			Assert.True(File.Exists(Path.Combine(Data, "run/gct")));
			frm.Close();
		}

		[Fact]
		public void SearchApplicationSettingsAreWrittenIntoTheInstanceConfiguration()
		{
			Installed("EXA1");
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			// configSpe is called directly, without LaunchConfigurator, and returns the text ok on
			// success.
			ExaleadConfigurator cfg = new ExaleadConfigurator(Xml(Added(mod).SelectSingleNode("//module").OuterXml), "config", (IAdxSolution) null, null, mod.ExaleadCtrl, Config.getConfig("Exalead"));
			Assert.True(cfg.configSpe() == "ok", ((BeldeLix.Console.Traces.MemoryTrace) cfg.ConfiguratorTrace).getTraceContent());
			Assert.True(File.Exists(Path.Combine(Data, "javabin/sage.jar")));
			Assert.True(File.Exists(Path.Combine(Data, "SageSearchUI/war-directory/WEB-INF/web.xml")));
			// With base port 15000 in the module, the search UI's Instal.xml is expected to hold
			// gateway port 15011.
			Assert.Contains("<gatewayPort>15011</gatewayPort>", File.ReadAllText(Path.Combine(Data, "SageSearchUI/war-directory/WEB-INF/Instal.xml")));
			Assert.Contains("JavaAnalyzer", File.ReadAllText(Path.Combine(Data, "config/Deployment.xml")));
			frm.Close();
		}

		/// <summary>
		/// The runtimes panel's click handlers are protected. This subclass exposes them so the
		/// test can call them without buttons.
		/// </summary>
		private class RunPanel : ExaleadRuntimesPanel
		{
			public RunPanel(ModuleExalead m, XmlDocument x) : base(m, x, Config.getConfig("Exalead")) { }
			public void Add() { addRuntime_Click(null, null); }
			public void Configure() { ConfigRuntime_Click(null, null); }
			public void Delete() { DeleteRuntime_Click(null, null); }
		}

		[Fact]
		public void RuntimesPaneAddsConfiguresStartsStopsAndDeletesARuntime()
		{
			Installed("EXA1");
			Installed("EXS1");
			// EXS1 gets its own data folder and starts idle, so configuring the runtime has to
			// turn it active.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>" + Module("EXA1", "MASTER", "active") + Module("EXS1", "SEARCH", "idle") + "</install>");
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			RunPanel panel = new RunPanel(mod, Added(mod));
			frm.setModulePanel(panel);
			CoreUi.Install("EXS1");
			panel.Add();
			ListView list = CoreUi.Find<ListView>(panel, "lvRuntimes");
			// Column 6 of the runtime row shows its install status.
			Assert.Equal("idle", list.Items[0].SubItems[6].Text);

			list.Items[0].Selected = true;
			// OnItemActivate is protected. Invoking it raises ItemActivate for the selected item,
			// as a double-click would.
			MethodInfo activate = typeof(ListView).GetMethod("OnItemActivate", BindingFlags.NonPublic | BindingFlags.Instance);
			activate.Invoke(list, new object[] { EventArgs.Empty });
			CoreUi.Find<BeldeLix.Console.CommonControls.ObdelixComposant>(panel, "adxCompRuntime").setValue("exalead.tools.baseport", "16000");
			// The confirmation message box shown by Configure is answered Yes.
			CoreUi.OnModal("MessageBoxForm", f => f.DialogResult = DialogResult.Yes);
			panel.Configure();
			// The edited port reaches the runtime's entry in the master's runtimes.xml, and EXS1
			// becomes active in the install list.
			Assert.Contains("<exalead.tools.baseport>16000</exalead.tools.baseport>", File.ReadAllText(Path.Combine(Data, "runtimes.xml")));
			Assert.Equal("active", Status("EXS1"));

			list = CoreUi.Find<ListView>(panel, "lvRuntimes");
			// Column 2 of the runtime row shows its base port.
			Assert.Equal("16000", list.Items[0].SubItems[2].Text);
			// Starting the runtime's service creates its entry in the services folder, and
			// stopping it removes the entry.
			Assert.True(panel.startService(null, list.Items[0]));
			Assert.True(File.Exists(Path.Combine(Services, "Exalead CloudView - EXS1")));
			Assert.True(panel.stopService(null, list.Items[0]));
			Assert.False(File.Exists(Path.Combine(Services, "Exalead CloudView - EXS1")));

			list.Items[0].Selected = true;
			activate.Invoke(list, new object[] { EventArgs.Empty });
			CoreUi.OnModal("MessageBoxForm", f => f.DialogResult = DialogResult.Yes);
			// After a second Yes, deleting drops EXS1 from runtimes.xml and returns its status to
			// idle.
			panel.Delete();
			Assert.DoesNotContain("EXS1", File.ReadAllText(Path.Combine(Data, "runtimes.xml")));
			Assert.Equal("idle", Status("EXS1"));
			frm.Close();
		}

		[Fact]
		public void ServicesPaneListsStartsAndStopsTheHostServices()
		{
			Installed("EXA1");
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			XmlDocument srv = Added(mod);
			ExaleadServicesPanel panel = new ExaleadServicesPanel(mod, srv, Config.getConfig("Exalead"));
			frm.setModulePanel(panel);
			Assert.True(panel.startSvc("Exalead CloudView - EXA1"));
			// load and then launch fill the list; its first row is the service started above.
			panel.load();
			panel.launch();
			Assert.Equal("Exalead CloudView - EXA1", CoreUi.Find<ListView>(panel, "listView1").Items[0].Text);
			Assert.True(panel.stopSvc("Exalead CloudView - EXA1"));
			Assert.False(File.Exists(Path.Combine(Services, "Exalead CloudView - EXA1")));
			frm.Close();
		}

		[Fact]
		public void PublishAppliesFolderFlagsAndUnpublishesASolution()
		{
			Installed("EXA1");
			string sol = Path.Combine(TestHost.AdxDir, "SOL1");
			Directory.CreateDirectory(sol);
			// The solution's folder tree has ROOT and a child F1, both in ENG.
			File.WriteAllText(Path.Combine(sol, "FOLDERS.xml"), "<INFOFOLDERS><ACTUAL><FOLDER ID=\"ROOT\"><LANGS>ENG</LANGS></FOLDER><FOLDER ID=\"F1\" MOTH1=\"ROOT\"><LANGS>ENG</LANGS></FOLDER></ACTUAL></INFOFOLDERS>");
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "pgm"));
			// The script from the test output is placed in the host's pgm folder before
			// publishing.
			File.Copy(Path.Combine(TestHost.Out, "hostbin/exalead/pgm/PATCHASR.sh"), Path.Combine(TestHost.AdxDir, "pgm/PATCHASR.sh"), true);
			FrmConsole frm = CoreUi.Start(out ModuleExalead mod);
			XmlDocument srv = Added(mod);
			// The published solution is the one from the solution list, while desc is a separate
			// description saved beforehand with the same server and path.
			IAdxSolution solution = (IAdxSolution) ModuleCtrl.getSolutionListDelegate()["SOL1"];
			CAdxSolution desc = new CAdxSolution("SOL1", Config.getConfig());
			desc.Server = "localhost";
			desc.ConfigPath = sol;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, mod.ExaleadCtrl.SaveSolutionXmlAndJson(desc, Config.getConfig()));
			ExaleadConfigurator pub = Run(mod, srv, "publish", solution);
			Assert.Equal(new[] { "ok" }, Steps(pub));
			Assert.Contains("SOL1", File.ReadAllText(Path.Combine(Data, "solutions.xml")));
			Assert.Contains("EXALEAD", File.ReadAllText(Path.Combine(sol, "solution.xml")));

			SortedList folders = new SortedList(), accounts = new SortedList();
			// Folder flags and accounts are both keyed by the same solution. The flags mark F1 for
			// publication, and the account list holds ROOT, the host user and password, ENG and
			// 1801 in that order.
			folders.Add(solution, Xml("<dossiers><dossier id=\"F1\" racine=\"NO\" publiasear=\"YES\" publiasearorig=\"NO\"/></dossiers>"));
			accounts.Add(solution, new ArrayList { "ROOT", TestHost.User, TestHost.Password, "ENG", "1801" });
			// This constructor overload takes the two lists instead of a single solution.
			ExaleadConfigurator flags = new ExaleadConfigurator(Xml(srv.SelectSingleNode("//module").OuterXml), "folder_publish", folders, accounts, mod.ExaleadCtrl, Config.getConfig("Exalead"));
			flags.LaunchConfigurator();
			Assert.Equal(new[] { "ok" }, Steps(flags));
			// The F1 flag is written into FOLDERS.xml as a PUBLIASEAR element set to YES.
			Assert.Contains("<PUBLIASEAR>YES</PUBLIASEAR>", File.ReadAllText(Path.Combine(sol, "FOLDERS.xml")));

			// Unpublishing reports one ok step and removes SOL1 from the data folder's
			// solutions.xml.
			Assert.Equal(new[] { "ok" }, Steps(Run(mod, srv, "unpublish", solution)));
			Assert.DoesNotContain("SOL1", File.ReadAllText(Path.Combine(Data, "solutions.xml")));
			frm.Close();
		}
	}
}
