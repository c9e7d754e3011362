/*
 * Drives the console's web server module against the server folder websrv1 under TestHost.AdxDir
 * and the host's adxinstalls.xml. The constructor removes the server's state folder, writes WEB1
 * as idle, deletes the local web server list, starts the console and creates the Answers object
 * that handles its dialogs. Tests add WEB1 through the scope pane and reach private pane handlers
 * by reflection with Click and ToolClick. Results are then checked in the admin state files of the
 * server folder and in adxinstalls.xml. SeedSolution swaps the module's solution list for one
 * holding SOL1, PublishSol1 sends a setx3world request straight through the controller, and Launch
 * runs the separate launcher executable.
 */
using System.IO;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Webserver;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class WebserverTests
	{
		private readonly FrmConsole _console;
		private readonly ModuleWebServer _module;
		/// <summary>
		/// The text given at creation becomes the public host name in the publications test. The
		/// pools test sets Typed before each edit.
		/// </summary>
		private readonly Answers _answers;
		private readonly string _path = Path.Combine(TestHost.AdxDir, "websrv1");

		public WebserverTests()
		{
			TestHost.Init();
			CoreUi.Component("websrv1");
			// Removes state files left by an earlier test, so State reads only what this test
			// wrote.
			if (Directory.Exists(Path.Combine(_path, "TOOLS/ADXADMIN/state"))) Directory.Delete(Path.Combine(_path, "TOOLS/ADXADMIN/state"), true);
			WriteInstalls("idle");
			// Deletes the local web server list, so the scope pane starts with no servers.
			File.Delete(Path.Combine(Config.CONFIGHOME, ModuleWebServer.CST_WEB_FILENAME));
			// the console with the module; its dialogs answered as a user does until the test ends
			_console = CoreUi.Start(out _module);
			_answers = new Answers("pub.example");
		}

		private void WriteInstalls(string pStatus)
		{
			// The install file holds WEB1 alone, with pStatus (idle or active) as its install
			// status.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install><module name=\"WEB1\" type=\"APACHE\" family=\"WEB\">"
				+ "<component.web.servername>localhost</component.web.servername><component.web.path>" + _path + "</component.web.path>"
				+ "<component.web.version>V15</component.web.version><component.web.installstatus>" + pStatus + "</component.web.installstatus></module></install>");
		}

		/// <summary>A configured WEB1 and a solution SOL1 (application and runtime, two folders) that the solution list holds.</summary>
		private void SeedSolution()
		{
			WriteInstalls("active");
			string sol = Path.Combine(TestHost.AdxDir, "SOL1");
			Directory.CreateDirectory(sol);
			string def = "<solution name=\"SOL1\" type=\"X3\"><label/><comment/><servername>localhost</servername><configpath>" + sol + "</configpath>";
			// APP1 carries the alias x3sol1 and port 8124, and RUN1 carries port 17000. The
			// publications test expects port 17000 in the published connection.
			File.WriteAllText(Path.Combine(sol, "solution.xml"), def + "<module name=\"APP1\" type=\"X3\" family=\"APPLICATION\"><component.application.servername>localhost"
				+ "</component.application.servername><component.application.installstatus>active</component.application.installstatus><component.application.platform>UNIX"
				+ "</component.application.platform><component.application.path>" + sol + "</component.application.path><application.http.alias>x3sol1</application.http.alias>"
				+ "<application.http.port>8124</application.http.port></module><module name=\"RUN1\" type=\"MAIN\" family=\"RUNTIME\"><component.runtime.servername>localhost"
				+ "</component.runtime.servername><component.runtime.installstatus>active</component.runtime.installstatus><runtime.adxd.adxport>17000</runtime.adxd.adxport></module></solution>");
			File.WriteAllText(Path.Combine(sol, "FOLDERS.xml"), "<INFOFOLDERS versolsup=\"V6\"><ACTUAL><FOLDER ID=\"SOL1\"><LANGS>ENG</LANGS></FOLDER><FOLDER ID=\"DEMO\"><LANGS>ENG</LANGS></FOLDER></ACTUAL></INFOFOLDERS>");
			XmlDocument xdef = new XmlDocument();
			xdef.LoadXml("<solutions>" + def + "</solution></solutions>");
			CAdxSolutionList list = new CAdxSolutionList(xdef, Config.getConfig());
			// From here on, the controller's solution-list delegate returns this one-solution
			// list.
			ModulesCommons.ModuleCtrl.getSolutionListDelegate = () => list;
		}

		/// <summary>SOL1 (folder DEMO, its application server) published on WEB1, as the component's admin script keeps it.</summary>
		private void PublishSol1()
		{
			XmlDocument web = new XmlDocument(), reply;
			web.LoadXml("<module name=\"WEB1\" family=\"WEB\"><component.web.path>" + _path + "</component.web.path></module>");
			// The controller builds the setx3world request. Its data is replaced by SOL1 with
			// folder DEMO and one connection to localhost:17000 marked as application server.
			XmlDocument req = _module.WebCtrl.getXmlRequest(web, "setx3world");
			req.SelectSingleNode("//data").InnerXml = "<solutions><solution id=\"SOL1\" product=\"ADX\"><dossiers><dossier id=\"DEMO\"/></dossiers><connexions><connexion id=\"c\""
				+ " user=\"\" pass=\"\" applisrv=\"yes\"><host id=\"localhost\"/><port id=\"17000\"/></connexion></connexions><http/></solution></solutions>";
			// The reply is not read; the tests check the state files instead.
			_module.WebCtrl.AdxAdminRequest(web, new SadFsq(ServeurProvider.getServeur("localhost", Config.getConfig()), Config.getConfig()), req, out reply);
		}

		private XmlDocument State(string pName)
		{
			XmlDocument doc = new XmlDocument();
			// Throws when the state file does not exist.
			doc.Load(Path.Combine(_path, "TOOLS/ADXADMIN/state/" + pName + ".xml"));
			return doc;
		}

		/// <summary>Adds WEB1 through the install picker, as the "new web server" button does; it opens on its configuration pane.</summary>
		private void AddWeb1() { AddWeb("WEB1"); }

		private void AddWeb(string pName)
		{
			CoreUi.Install(pName);
			_module.WebScopePane.NewWebServer(null, null);
		}

		/// <summary>Shows the tab of the list and selects its row pIndex.</summary>
		private static void Pick(ListView pList, int pIndex)
		{
			// Walks up the parents to the list's TabPage and selects that tab before the row, as a
			// user would.
			Control page = pList;
			while (!(page is TabPage)) page = page.Parent;
			((TabControl)page.Parent).SelectedTab = (TabPage)page;
			pList.Items[pIndex].Selected = true;
		}

		private static void Click(Control pPane, string pMethod)
		{
			// The handler is found by name and called with a null sender and empty arguments.
			pPane.GetType().GetMethod(pMethod, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public)
				.Invoke(pPane, new object[] { null, System.EventArgs.Empty });
		}

		private string InstallValue(string pKey)
		{
			XmlDocument inst = new XmlDocument();
			inst.Load(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"));
			// Throws when WEB1 or the key is missing from the install file.
			return inst.SelectSingleNode("//module[@name='WEB1']/" + pKey).InnerText;
		}

		[Fact]
		public void ConfigureSendsTheGridAndUnconfigureResets()
		{
			AddWeb1();
			Control pane = (Control)CoreUi.Pane(_console);
			CommonControls.ObdelixComposant grid = CoreUi.Find<CommonControls.ObdelixComposant>(pane, "obdelixComposant1");
			// The grid opens with port 8124.
			Assert.Equal("8124", grid.getValue("all.apache.apacheport"));
			grid.setValue("all.apache.apacheport", "8200");
			CoreUi.Edited(grid, "all.apache.apacheport");
			Click(pane, "configure_ButtonClick");
			// Configuring sets WEB1 active and writes the new port both to adxinstalls.xml and to
			// the server's config.xml state file.
			Assert.Equal("active", InstallValue("component.web.installstatus"));
			Assert.Equal("8200", InstallValue("web.http.port"));
			Assert.Contains("8200", File.ReadAllText(Path.Combine(_path, "TOOLS/ADXADMIN/state/config.xml")));
			Assert.False(CoreUi.Modified(pane)); // leaving asks nothing

			Click((Control)CoreUi.Pane(_console), "unconfigure_ButtonClick");
			Assert.Equal("idle", InstallValue("component.web.installstatus"));
			// Unconfiguring sets WEB1 back to idle and removes config.xml.
			Assert.False(File.Exists(Path.Combine(_path, "TOOLS/ADXADMIN/state/config.xml")));
		}

		/// <summary>Clicks button pIndex of the pane's toolbar pBar (its ButtonClick handler is pHandler).</summary>
		private static void ToolClick(Control pPane, string pBar, int pIndex, string pHandler)
		{
			ToolBar bar = CoreUi.Find<ToolBar>(pPane, pBar);
			// Builds the ButtonClick arguments for button pIndex of the named toolbar and calls
			// the handler with the toolbar as sender.
			pPane.GetType().GetMethod(pHandler, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
				.Invoke(pPane, new object[] { bar, new ToolBarButtonClickEventArgs(bar.Buttons[pIndex]) });
		}

		[Fact]
		public void ServicesStartStopAndRestart()
		{
			AddWeb1();
			_module.WebCtrl.loadServicesResultPane((XmlDocument)_module.WebScopePane.Elements[0].Tag);
			Control pane = (Control)CoreUi.Pane(_console);
			ListView list = CoreUi.Find<ListView>(pane, "listView1");
			Assert.Equal("apache", list.Items[0].SubItems[1].Text);
			Assert.Equal("Stopped", list.Items[0].SubItems[2].Text);
			// Buttons 0 and 2 leave the service started and button 1 stops it; the row is
			// reselected before each click.
			foreach (int button in new int[] { 0, 2, 1 })
			{
				list.Items[0].Selected = true;
				ToolClick(pane, "toolBar1", button, "ToolBar1ButtonClick");
				Assert.Equal(button == 1 ? "Stopped" : "Started", list.Items[0].SubItems[2].Text);
			}
		}

		[Fact]
		public void PublicationsAddEditPublishAndUnpublish()
		{
			SeedSolution();
			AddWeb1();
			_module.WebCtrl.loadFoldersResultPane((XmlDocument)_module.WebScopePane.Elements[0].Tag);
			Control pane = (Control)CoreUi.Pane(_console);
			Click(pane, "ButtonAdd_Click");
			// Adding publishes SOL1 with a connection built from the runtime's host and port
			// 17000. solution.xml also gains a WEB module.
			Assert.NotNull(State("x3world").SelectSingleNode("//solution[@id='SOL1']/connexions/connexion[host/@id='localhost'][port/@id='17000']"));
			Assert.Contains("family=\"WEB\"", File.ReadAllText(Path.Combine(TestHost.AdxDir, "SOL1/solution.xml")));

			ListView hosts = CoreUi.Find<ListView>(pane, "listView3"), http = CoreUi.Find<ListView>(pane, "listView4");
			// Activates the first host row, then the http row of hostnamepublic, whose value comes
			// from the Answers text.
			Pick(hosts, 0);
			Click(pane, "listview3_itemactivate");
			Pick(http, http.Items.IndexOf(System.Linq.Enumerable.First(System.Linq.Enumerable.Cast<ListViewItem>(http.Items), r => r.SubItems[1].Text == "hostnamepublic")));
			Click(pane, "listview4_itemactivate");
			Click(pane, "ButtonPublish_Click");
			XmlNode published = State("x3world").SelectSingleNode("//solution[@id='SOL1']");
			Assert.Equal("pub.example", published.SelectSingleNode("http/@hostnamepublic").Value);
			// The published user is stored encrypted and decrypts to the service user.
			Assert.Equal(TestHost.User, AdxServeur.decryptPasswd(published.SelectSingleNode("connexions/connexion/@user").Value));

			CoreUi.Find<ListView>(pane, "listView1").Items[0].Selected = true;
			// Deleting the first published row empties x3world and removes the WEB module from
			// solution.xml.
			Click(pane, "ButtonDel_Click");
			Assert.Null(State("x3world").SelectSingleNode("//solution"));
			Assert.DoesNotContain("family=\"WEB\"", File.ReadAllText(Path.Combine(TestHost.AdxDir, "SOL1/solution.xml")));
		}

		[Fact]
		public void PoolsAddEditPublishStartLockStopAndDelete()
		{
			SeedSolution();
			AddWeb1();
			XmlDocument web = (XmlDocument)_module.WebScopePane.Elements[0].Tag;
			PublishSol1();
			web.DocumentElement.RemoveChild(web.DocumentElement.SelectSingleNode("getx3world"));
			_module.WebCtrl.loadWebServicesResultPane(web);
			Control pane = (Control)CoreUi.Pane(_console);
			TreeView tree = CoreUi.Find<TreeView>(pane, "treeView1");
			// The third-level node is selected, under which the new pool entry is added.
			tree.SelectedNode = tree.Nodes[0].Nodes[0].Nodes[0];
			Click(pane, "ButtonAdd_Click");
			CommonControls.ObdelixComposant grid = CoreUi.Find<CommonControls.ObdelixComposant>(pane, "obdelixComposant1");
			// For each of alias, lang and user, Typed is set to the upper-case id, the row is
			// selected and the grid's private item-activate handler is called.
			foreach (string id in new string[] { "alias", "lang", "user" })
			{
				_answers.Typed = id.ToUpper();
				ListView rows = CoreUi.Find<ListView>(grid, "lvParams");
				foreach (ListViewItem row in rows.Items) row.Selected = (string)row.Tag == id;
				grid.GetType().GetMethod("listview1_itemactivate", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(grid, new object[] { rows, System.EventArgs.Empty });
			}
			Click(pane, "ButtonPublish_Click");
			Assert.Equal("1", State("pools").SelectSingleNode("//entries[alias='ALIAS'][lang='LANG'][user='USER']/@state").Value);

			tree = CoreUi.Find<TreeView>(pane, "treeView1");
			tree.SelectedNode = tree.Nodes[0].Nodes[0].Nodes[0].Nodes[0];
			// Buttons 0, 3, 0 and 1 in turn must leave the entry's state at 11, 6, 11 and 1.
			foreach (int button in new int[] { 0, 3, 0, 1 })
			{
				ToolClick(pane, "toolBar1", button, "ToolBar1ButtonClick");
				Assert.Equal(button == 0 ? "11" : button == 3 ? "6" : "1", State("pools").SelectSingleNode("//entries/@state").Value);
			}
			// Delete takes effect in the pools state file only with the publish that follows.
			Click(pane, "ButtonDel_Click");
			Click(pane, "ButtonPublish_Click");
			Assert.Null(State("pools").SelectSingleNode("//entries"));
		}

		private static int Launch(string pArgs)
		{
			// Runs the launcher with mono; -a passes host, user and password as one argument.
			System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo("mono", "\"" + Path.Combine(TestHost.Out, "BeldeLixConsoleWebserverLauncher.exe")
				+ "\" -a \"host=localhost;user=" + TestHost.User + ";pass=" + TestHost.Password + "\" " + pArgs);
			psi.UseShellExecute = false;
			psi.RedirectStandardError = true;
			// Standard error is read to its end before waiting, so the child cannot block on a
			// full pipe.
			using (System.Diagnostics.Process p = System.Diagnostics.Process.Start(psi)) { p.StandardError.ReadToEnd(); p.WaitForExit(); return p.ExitCode; }
		}

		[Fact]
		public void LauncherConfiguresAndPublishes()
		{
			string cfg = Path.Combine(TestHost.Root, "setconfig.xml"), pub = Path.Combine(TestHost.Root, "publish.xml");
			File.WriteAllText(cfg, "<x3webadmin><request id=\"setconfig\"><data><all.apache.apacheport>8300</all.apache.apacheport></data></request></x3webadmin>");
			File.WriteAllText(pub, "<x3webadmin><request id=\"setx3world\"><data><solutions><solution id=\"SOL1\" product=\"ADX\"/></solutions></data></request></x3webadmin>");
			// With a name and host, the configuration request sets WEB1 active with port 8300.
			Assert.Equal(0, Launch("-N WEB1 -H localhost -C \"" + cfg + "\""));
			Assert.Equal("active", InstallValue("component.web.installstatus"));
			Assert.Equal("8300", InstallValue("web.http.port"));
			// Also succeeds with only the host given.
			Assert.Equal(0, Launch("-H localhost -C \"" + cfg + "\""));
			// Publishes with the local web server list given by -W.
			Assert.Equal(0, Launch("-W \"" + _module.CST_WEB_FILE + "\" -P \"" + pub + "\""));
			Assert.NotNull(State("x3world").SelectSingleNode("//solution[@id='SOL1']"));

			// Only -C given: expected exit code 0x45.
			Assert.Equal(0x45, Launch("-C \"" + cfg + "\""));
			// A name absent from the list file: expected exit code 0x46.
			Assert.Equal(0x46, Launch("-N OTHER -W \"" + _module.CST_WEB_FILE + "\" -C \"" + cfg + "\""));
			// A configuration file that does not exist: expected exit code 0x1A.
			Assert.Equal(0x1A, Launch("-N WEB1 -H localhost -C \"" + cfg + ".missing\""));
		}

		[Fact]
		public void OpeningAServerLocksItAndListsItsPublishedSolutions()
		{
			SeedSolution();
			string web2 = Path.Combine(TestHost.AdxDir, "websrv2");
			Directory.CreateDirectory(Path.Combine(web2, "TOOLS/ADXADMIN"));
			// WEB2 gets WEB1's admin script, so the console can open it too.
			File.Copy(Path.Combine(_path, "TOOLS/ADXADMIN/adxadmin.sh"), Path.Combine(web2, "TOOLS/ADXADMIN/adxadmin.sh"), true);
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")).Replace("</install>",
				"<module name=\"WEB2\" type=\"APACHE\" family=\"WEB\"><component.web.servername>localhost</component.web.servername><component.web.path>" + web2
				+ "</component.web.path><component.web.version>V15</component.web.version></module></install>"));
			PublishSol1();

			AddWeb("WEB1");
			IModuleScopeElement sol = _module.WebScopePane.Elements[0].Childs[0];
			// Opening WEB1 lists the published SOL1 and its folder DEMO under it.
			Assert.Equal("[ID:SOL1]", sol.ElementText);
			Assert.Equal("DEMO", sol.Childs[0].ElementText);
			Assert.True(File.Exists(Path.Combine(_path, "lock.lck")));
			AddWeb("WEB2");
			// Opening WEB2 moves the lock file from WEB1 to WEB2.
			Assert.True(File.Exists(Path.Combine(web2, "lock.lck")));
			Assert.False(File.Exists(Path.Combine(_path, "lock.lck")));
		}

		[Fact]
		public void UnconfigureIsRefusedWhileSolutionsArePublishedUnlessResetIsEnabled()
		{
			SeedSolution();
			PublishSol1();
			AddWeb1();
			// Refused while SOL1 is published: WEB1 stays active.
			Click((Control)CoreUi.Pane(_console), "unconfigure_ButtonClick");
			Assert.Equal("active", InstallValue("component.web.installstatus"));
			Config cfg = Config.getConfig("Web");
			string key = cfg.getModuleParameter(WebCST.CST_MODULE_WEB_FORCERESET_ENABLED_KEY);
			cfg.SetValue(key, "true");
			Click((Control)CoreUi.Pane(_console), "unconfigure_ButtonClick");
			// The setting is restored before the assertion, so a failing assertion cannot leave
			// reset enabled for later tests.
			cfg.SetValue(key, "false");
			Assert.Equal("idle", InstallValue("component.web.installstatus"));
		}

		[Fact]
		public void AddOpenDeleteAndRefreshWebServers()
		{
			AddWeb1();
			XmlDocument webs = new XmlDocument();
			webs.Load(_module.CST_WEB_FILE);
			// The local web server list records WEB1's folder as its configpath.
			Assert.Equal(_path, webs.SelectSingleNode("/webservers/webserver[@name='WEB1']/configpath").InnerText);
			Assert.True(File.Exists(Path.Combine(_path, "lock.lck")));
			Assert.IsType<Webserver.ResultPanes.WebServerPanel>(CoreUi.Pane(_console));

			_module.WebScopePane.RefreshWebServer(null, null);
			// After the refresh, WEB1 is still the only element.
			Assert.Single(_module.WebScopePane.Elements);
			CoreUi.Select(_module.WebScopePane, "WEB1");
			_module.WebScopePane.DelWebServer(null, null);
			webs.Load(_module.CST_WEB_FILE);
			// Deleting WEB1 leaves the webservers element with no children.
			Assert.Equal(0, webs.DocumentElement.ChildNodes.Count);
		}
	}
}
