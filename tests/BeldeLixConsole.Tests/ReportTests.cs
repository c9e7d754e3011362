/*
 * Drives the report-server module of a running console through its panes and through handlers
 * invoked by reflection, and also runs the report launcher executable. The tests check the install
 * file, the report-server list, lock files and the state files under R1's TOOLS/ADXADMIN/state
 * folder. The constructor rebuilds the shared fixtures for every test. It clears R1's state and
 * lock, then writes an install file with only R1, in idle status, and a solution RSOL with
 * application, runtime and database modules and two folders. It also writes a solution list, which
 * the controller reads through a replaced static delegate. It then starts the console with the
 * module and an Answers object that replies to its dialogs, recording their captions in Captions
 * and supplying Typed where input is asked. The helpers read files from disk on every call, so
 * each assertion sees what the last action wrote.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Report;
using BeldeLix.Console.Report.ResultPanes;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	/// <summary>
	/// Every test gets a new instance, so the constructor's resets run each time and no state, lock
	/// or report-server list carries over from an earlier test.
	/// </summary>
	public class ReportTests
	{
		private readonly FrmConsole _console;
		private readonly Answers _answers;
		private readonly string _path = Path.Combine(TestHost.AdxDir, "R1");
		private readonly string _sol = Path.Combine(TestHost.AdxDir, "RSOL");
		private readonly ModuleReportServer _module;

		public ReportTests()
		{
			TestHost.Init();
			CoreUi.Component("R1");
			// The state folder is deleted recursively, so services, publications and configuration
			// written by an earlier test are gone.
			if (Directory.Exists(Path.Combine(_path, "TOOLS/ADXADMIN/state"))) Directory.Delete(Path.Combine(_path, "TOOLS/ADXADMIN/state"), true);
			File.Delete(Path.Combine(_path, "lock.lck"));
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install><module name=\"R1\" type=\"V6\" family=\"REPORT\">"
				+ "<component.report.servername>localhost</component.report.servername><component.report.path>" + _path + "</component.report.path>"
				+ "<component.report.version>V7</component.report.version><component.report.installstatus>idle</component.report.installstatus></module></install>");
			Directory.CreateDirectory(_sol);
			File.WriteAllText(Path.Combine(_sol, "solution.xml"), "<solution name=\"RSOL\" type=\"X3\"><servername>localhost</servername><configpath>" + _sol + "</configpath>"
				+ "<module name=\"A\" type=\"X3\" family=\"APPLICATION\"><component.application.installstatus>active</component.application.installstatus></module>"
				+ "<module name=\"M\" type=\"MAIN\" family=\"RUNTIME\"><component.runtime.servername>localhost</component.runtime.servername><runtime.adxd.adxport>1818</runtime.adxd.adxport></module>"
				+ "<module name=\"D\" type=\"ORACLE\" family=\"DATABASE\"><component.database.servername>localhost</component.database.servername>"
				+ "<database.adonix.orasid>SID1</database.adonix.orasid><database.software.oraport>1521</database.software.oraport></module></solution>");
			File.WriteAllText(Path.Combine(_sol, "FOLDERS.xml"), "<INFOFOLDERS><ACTUAL><FOLDER ID=\"X3\"/><FOLDER ID=\"DEMO\"/></ACTUAL></INFOFOLDERS>");
			string sols = "<solutions><solution name=\"RSOL\" type=\"X3\"><label>Sol</label><servername>localhost</servername><configpath>" + _sol + "</configpath></solution></solutions>";
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml"), sols);
			XmlDocument xmlSols = new XmlDocument();
			xmlSols.LoadXml(sols);
			CAdxSolutionList lstSols = new CAdxSolutionList(xmlSols, Config.getConfig());
			// The static delegate is replaced so that the controller's solution list is the RSOL
			// list built here.
			ModuleCtrl.getSolutionListDelegate = () => lstSols;
			// Removing the stored report-server file makes AddR1 start from an empty list.
			File.Delete(Path.Combine(Config.CONFIGHOME, ModuleReportServer.CST_REPORT_FILENAME));
			// the console with the module; its dialogs answered as a user does until the test ends
			_console = CoreUi.Start(out _module);
			_answers = new Answers();
		}

		/// <summary>Adds R1 through the install picker ("new report server"); it opens on its configuration pane.</summary>
		private void AddR1()
		{
			CoreUi.Install("R1");
			// The handler is called directly, with null sender and arguments, as a menu action
			// would call it.
			_module.ReportScopePane.NewReportServer(null, null);
		}

		private static void Click(Control pPane, string pMethod)
		{
			// GetMethod looks only at non-public instance methods with that exact name. A wrong
			// name returns null and Invoke then throws, so a renamed handler fails the test. The
			// arguments imitate an event call with a null sender.
			pPane.GetType().GetMethod(pMethod, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(pPane, new object[] { null, EventArgs.Empty });
		}

		/// <summary>The solutions published on R1 (as another console would leave them); the open server drops its cached copy.</summary>
		private void Publications(string pSolutions)
		{
			File.WriteAllText(Path.Combine(_path, "TOOLS/ADXADMIN/state/adxsols.xml"), "<adxsols><solutions>" + pSolutions + "</solutions></adxsols>");
			// Only R1 has been added, so the first scope element is R1, and its Tag holds R1's
			// server document.
			XmlElement srv = ((XmlDocument) _module.ReportScopePane.Elements[0].Tag).DocumentElement;
			// The cached getadxsols reply exists only after a load, which is why it is checked for
			// null.
			if (srv["getadxsols"] != null) srv.RemoveChild(srv["getadxsols"]);
		}

		/// <summary>Selects a row as a click does (the list of a tab not shown yet gets its window first).</summary>
		private static void Select(ListView pList, int pIndex)
		{
			IntPtr handle = pList.Handle;
			pList.Items[pIndex].Selected = true;
		}

		private XmlElement Module()
		{
			XmlDocument inst = new XmlDocument();
			// The install file is loaded again on each call, so the element reflects what was
			// saved last; the result is null when R1 is absent.
			inst.Load(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"));
			return (XmlElement) inst.SelectSingleNode("//module[@name='R1']");
		}

		[Fact]
		public void AddOpenRefreshAndDeleteReportServers()
		{
			// This published solution has an application-server connection on localhost, so the
			// load done by AddR1 can list it.
			Directory.CreateDirectory(Path.Combine(_path, "TOOLS/ADXADMIN/state"));
			File.WriteAllText(Path.Combine(_path, "TOOLS/ADXADMIN/state/adxsols.xml"), "<adxsols><solutions><solution id=\"RSOL\"><connexions>"
				+ "<connexion id=\"M\" applisrv=\"yes\"><host id=\"localhost\"/></connexion></connexions><dossiers><dossier id=\"X3\"/></dossiers></solution></solutions></adxsols>");
			AddR1();
			// The child text joins the label from listsolutions.xml with the solution id: label
			// Sol and id RSOL give "Sol - [ID:RSOL]".
			Assert.Equal("Sol - [ID:RSOL]", ((CModuleScopeElement) _module.ReportScopePane.Elements[0]).Childs[0].ElementText);
			XmlDocument reports = new XmlDocument();
			reports.Load(_module.CST_REPORT_FILE);
			// Adding R1 stores its install path as configpath in the report-server file and locks
			// R1.
			Assert.Equal(_path, reports.SelectSingleNode("/reportservers/reportserver[@name='R1']/configpath").InnerText);
			Assert.True(File.Exists(Path.Combine(_path, "lock.lck")));
			Assert.IsType<ReportServerPanel>(CoreUi.Pane(_console));
			// a solution without an application-server connection can't be listed, and the loading says so
			Publications("<solution id=\"RSOL\"><dossiers><dossier id=\"X3\"/></dossiers></solution>");
			// With the cached reply dropped, reloading reads the publication that has no
			// connexions, and the load shows the errCommandLaunch caption.
			_module.ReportScopePane.loadReportServer((XmlDocument) _module.ReportScopePane.Elements[0].Tag);
			Assert.Contains(RessourceText("errCommandLaunch"), _answers.Captions);

			_module.ReportScopePane.RefreshReportServer(null, null);
			// Refreshing keeps R1 as the only element; deleting it afterwards leaves the
			// report-server file with no children.
			Assert.Single(_module.ReportScopePane.Elements);
			CoreUi.Select(_module.ReportScopePane, "R1");
			_module.ReportScopePane.DelReportServer(null, null);
			reports.Load(_module.CST_REPORT_FILE);
			Assert.Equal(0, reports.DocumentElement.ChildNodes.Count);
		}

		[Fact]
		public void ALockThatCannotBeReleasedIsReleasedAtTheNextSwitch()
		{
			string path2 = CoreUi.Component("R2");
			File.Delete(Path.Combine(path2, "lock.lck"));
			// R2 is appended by replacing the closing install tag, so the install file lists R1
			// and then R2.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")).Replace("</install>",
				"<module name=\"R2\" type=\"V6\" family=\"REPORT\"><component.report.servername>localhost</component.report.servername><component.report.path>" + path2
				+ "</component.report.path><component.report.version>V7</component.report.version><component.report.installstatus>idle</component.report.installstatus></module></install>"));
			AddR1();
			CoreUi.Install("R2");
			_module.ReportScopePane.NewReportServer(null, null);
			// Opening R2 released R1's lock.
			Assert.False(File.Exists(Path.Combine(_path, "lock.lck")));
			// The double-click handler is invoked through reflection with the R1 element, as
			// opening R1 from the scope pane would call it.
			MethodInfo open = _module.ReportScopePane.GetType().GetMethod("elem_DoubleClicked", BindingFlags.Instance | BindingFlags.NonPublic);
			// R1 is found by the name attribute of its server document, not by its position.
			IModuleScopeElement r1 = _module.ReportScopePane.Elements.First(e => ((XmlDocument) e.Tag).DocumentElement.GetAttribute("name") == "R1");

			// another console holds R2 now: R2's lock can't be released, so R1 is not locked
			File.WriteAllText(Path.Combine(path2, "lock.lck"), "other");
			open.Invoke(_module.ReportScopePane, new object[] { r1 });
			Assert.False(File.Exists(Path.Combine(_path, "lock.lck")));
			// once it is released, the next switch locks R1
			File.Delete(Path.Combine(path2, "lock.lck"));
			open.Invoke(_module.ReportScopePane, new object[] { r1 });
			Assert.True(File.Exists(Path.Combine(_path, "lock.lck")));
		}

		[Fact]
		public void ConfigureThenUnconfigureOnlyOnceNothingIsPublished()
		{
			AddR1();
			ReportServerPanel pane = (ReportServerPanel) CoreUi.Pane(_console);
			// Marking printport as edited gives the configure handler a modified pane; after
			// configuring, the pane reports no modification.
			CoreUi.Edited(CoreUi.Find<CommonControls.ObdelixComposant>(pane, "adxComposant1"), "report.service.printport");
			Click(pane, "configure_ButtonClick");
			Assert.False(CoreUi.Modified(pane)); // leaving asks nothing
			// Configuration makes R1 active and writes a printport of 1890 into its install
			// module.
			Assert.Equal("active", Module()["component.report.installstatus"].InnerText);
			Assert.Equal("1890", Module()["report.service.printport"].InnerText);

			// While RSOL is still published, unconfiguring is refused with the titDeconfAbort
			// caption and R1 stays active. Once the publication list is empty, unconfiguring
			// succeeds, sets R1 back to idle and removes config.xml.
			Publications("<solution id=\"RSOL\"/>");
			Click(pane, "unconfigure_ButtonClick");
			Assert.Contains(RessourceText("titDeconfAbort"), _answers.Captions);
			Assert.Equal("active", Module()["component.report.installstatus"].InnerText);

			Publications("");
			Click(pane, "unconfigure_ButtonClick");
			Assert.Equal("idle", Module()["component.report.installstatus"].InnerText);
			Assert.False(File.Exists(Path.Combine(_path, "TOOLS/ADXADMIN/state/config.xml")));
		}

		private XmlElement State(string pName, string pXPath)
		{
			XmlDocument doc = new XmlDocument();
			doc.Load(Path.Combine(_path, "TOOLS/ADXADMIN/state/" + pName + ".xml"));
			return (XmlElement) doc.DocumentElement.SelectSingleNode(pXPath);
		}

		[Fact]
		public void ServicesListStartWithArgumentsRestartAndStop()
		{
			AddR1();
			// Loading the services pane fills listView1; the second column of its first row names
			// printsrv.
			_module.ReportCtrl.loadServicesResultPane((XmlDocument) _module.ReportScopePane.Elements[0].Tag);
			ReportServerServicesPanel pane = (ReportServerServicesPanel) CoreUi.Pane(_console);
			ListView list = CoreUi.Find<ListView>(pane, "listView1");
			Assert.Equal("printsrv", list.Items[0].SubItems[1].Text);
			// The next argument prompt is answered with "-trace 2", which startSvcArgs stores as
			// the service's params.
			_answers.Typed = "-trace 2";
			Assert.True(pane.startSvcArgs("printsrv"));
			Assert.Equal("-trace 2", State("services", "service[@id='printsrv']").GetAttribute("params"));

			list.Items[0].Selected = true;
			ToolBar bar = CoreUi.Find<ToolBar>(pane, "toolBar1");
			// The toolbar handler is invoked for the fourth button with the first row selected.
			// Afterwards printsrv runs with empty params, so that button starts it again without
			// the earlier arguments.
			pane.GetType().GetMethod("ToolBar1ButtonClick", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
				.Invoke(pane, new object[] { bar, new ToolBarButtonClickEventArgs(bar.Buttons[3]) });
			Assert.Equal("run", State("services", "service[@id='printsrv']").GetAttribute("status"));
			Assert.Equal("", State("services", "service[@id='printsrv']").GetAttribute("params"));
			// stopSvc leaves status stop in services.xml.
			Assert.True(pane.stopSvc("printsrv"));
			Assert.Equal("stop", State("services", "service[@id='printsrv']").GetAttribute("status"));
		}

		[Fact]
		public void PublicationsAddEditPublishAndDelete()
		{
			// Replacing ">idle<" with ">active<" marks R1 as configured before the pane opens;
			// R1's installstatus is the only idle value in the file.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")).Replace(">idle<", ">active<"));
			AddR1();
			_module.ReportCtrl.loadFoldersResultPane((XmlDocument) _module.ReportScopePane.Elements[0].Tag);
			ReportServerFoldersPanel pane = (ReportServerFoldersPanel) CoreUi.Pane(_console);
			// Adding publishes RSOL on R1 and registers a REPORT module in RSOL's solution.xml.
			Click(pane, "ButtonAdd_Click");
			Assert.Equal("RSOL", State("adxsols", "solutions/solution").GetAttribute("id"));
			Assert.Contains("family=\"REPORT\"", File.ReadAllText(Path.Combine(_sol, "solution.xml")));

			// The checked item of listView2 and the rows selected in listView4 and listView3 feed
			// the two item-activate handlers. The prompt is answered with OraDriver, which
			// publishing then stores as the odbc driver.
			CoreUi.Find<ListView>(pane, "listView2").Items[0].Checked = true;
			Select(CoreUi.Find<ListView>(pane, "listView4"), 8);
			Select(CoreUi.Find<ListView>(pane, "listView3"), 0);
			_answers.Typed = "OraDriver";
			Click(pane, "listview4_itemactivate");
			Click(pane, "listview3_itemactivate");
			Click(pane, "ButtonPublish_Click");
			// Publishing writes the odbc driver, the test account as the connection user and the
			// X3 folder under RSOL.
			Assert.Equal("OraDriver", State("adxsols", "solutions/solution/odbc").GetAttribute("driver"));
			Assert.Equal(TestHost.User, State("adxsols", "solutions/solution/connexions/connexion").GetAttribute("user"));
			Assert.NotNull(State("adxsols", "solutions/solution/dossiers/dossier[@id='X3']"));

			CoreUi.Find<ListView>(pane, "listView1").Items[0].Selected = true;
			// Deleting the selected publication removes RSOL from adxsols.xml and removes the
			// REPORT module from solution.xml.
			Click(pane, "ButtonDel_Click");
			Assert.Null(State("adxsols", "solutions/solution"));
			Assert.DoesNotContain("family=\"REPORT\"", File.ReadAllText(Path.Combine(_sol, "solution.xml")));
		}

		private static int Launch(string pArgs)
		{
			// The launcher runs under mono as a separate process; MONO_IOMAP=all makes mono
			// resolve file paths without regard to case.
			ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(TestHost.Out, "BeldeLixConsoleReportLauncher.exe") + "\" " + pArgs);
			psi.UseShellExecute = false;
			psi.RedirectStandardError = true;
			psi.EnvironmentVariables["MONO_IOMAP"] = "all";
			// stderr is read to the end before WaitForExit so that a full pipe cannot block the
			// child; only the exit code is returned.
			using (Process p = Process.Start(psi)) { p.StandardError.ReadToEnd(); p.WaitForExit(); return p.ExitCode; }
		}

		[Fact]
		public void LauncherConfiguresAndPublishes()
		{
			string account = "-a \"host=localhost;user=" + TestHost.User + ";pass=" + TestHost.Password + "\" ";
			// Configuring by name and host succeeds and writes printport 1890 into R1's module.
			Assert.Equal(0, Launch(account + "-N R1 -H localhost -C \"\""));
			Assert.Equal("1890", Module()["report.service.printport"].InnerText);
			// with a host alone, the name is the host's report server's
			Assert.Equal(0, Launch(account + "-H localhost -C \"\""));

			string pub = Path.Combine(TestHost.Root, "rpub.xml");
			File.WriteAllText(pub, "<x3webadmin><request id=\"setadxsols\"><data><solutions><solution id=\"RSOL\"><dossiers><dossier id=\"X3\"/></dossiers>"
				+ "<connexions><connexion id=\"M\" user=\"\" pass=\"\" applisrv=\"yes\"><host id=\"localhost\"/><port id=\"1818\"/></connexion></connexions></solution></solutions></data></request></x3webadmin>");
			// The solution list is copied into the configuration home for the publishing runs and
			// deleted at the end of the test.
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml")));
			// The existing OLD publication shows that -B adds RSOL after it instead of replacing
			// the list, and that -E then removes only RSOL.
			File.WriteAllText(Path.Combine(_path, "TOOLS/ADXADMIN/state/adxsols.xml"), "<adxsols><solutions><solution id=\"OLD\"/></solutions></adxsols>");
			Assert.Equal(0, Launch("-N R1 -B \"" + pub + "\""));
			Assert.Equal("OLD", State("adxsols", "solutions/solution[1]").GetAttribute("id"));
			Assert.NotNull(State("adxsols", "solutions/solution[2][@id='RSOL']"));
			Assert.Contains("family=\"REPORT\"", File.ReadAllText(Path.Combine(_sol, "solution.xml")));
			Assert.Equal(0, Launch("-N R1 -E \"" + pub + "\""));
			Assert.Equal("OLD", State("adxsols", "solutions/solution").GetAttribute("id"));
			Assert.Null(State("adxsols", "solutions/solution[2]"));
			Assert.DoesNotContain("family=\"REPORT\"", File.ReadAllText(Path.Combine(_sol, "solution.xml")));
			// With the report-server file and -P, no solution remains published on R1.
			Assert.Equal(0, Launch("-R \"" + _module.CST_REPORT_FILE + "\" -P \"\""));
			Assert.Null(State("adxsols", "solutions/solution"));
			File.Delete(Path.Combine(Config.CONFIGHOME, "solutions.xml"));
		}

		[Fact]
		public void LauncherMistakesEndWithTheirCodes()
		{
			string pub = Path.Combine(TestHost.Root, "rnosol.xml");
			File.WriteAllText(pub, "<x3webadmin><request id=\"setadxsols\"><data><solutions><solution id=\"NOSOL\"/></solutions></data></request></x3webadmin>");
			// The expected codes are 69 for -C with neither a name nor a host, the configuration
			// error code for an unknown configuration file, 70 for R2, which is not in the install
			// file, and 69 for publishing NOSOL, which is not in the solution list.
			Assert.Equal(69, Launch("-C \"\""));
			Assert.Equal(Config.CST_ERR_CONFIG, Launch("-N R1 -H localhost -C nosuchfile.xml"));
			Assert.Equal(70, Launch("-N R2 -R \"" + Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml") + "\" -C \"\""));
			Assert.Equal(69, Launch("-a \"host=localhost;user=" + TestHost.User + ";pass=" + TestHost.Password + "\" -N R1 -H localhost -B \"" + pub + "\""));
			// None of these runs configured R1, so its module has no printport.
			Assert.Null(Module()["report.service.printport"]);
		}

		private static string RessourceText(string pId)
		{
			// Captions are compared with the resource text of that id, read with the global
			// configuration.
			return BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig()).getText(pId);
		}
	}
}
