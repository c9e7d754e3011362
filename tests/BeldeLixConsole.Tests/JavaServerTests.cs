/*
 * Tests the console's Java server module against a local host folder. Seed writes the install list
 * with one SERVERJAVA component per name at a given version and status, and the console's server
 * list. It also writes solution SOL1 with its application and runtime modules and two folders, and
 * optionally a state file marking SOL1 as published on one server. Each test starts the console,
 * opens a server by double-clicking it in the scope pane, and drives the module toolbar and the
 * result pane's action toolbar by index. It asserts on the install list, state files, the solution
 * file and lock files, and reads refusals from the dialog captions collected by Answers.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.JavaServer;
using BeldeLix.Console.JavaServer.ResultPanes;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class JavaServerTests
	{
		private readonly Config _cfg;
		private FrmConsole _frm;
		private ModuleJavaServer _mod;
		private JavaServerScopePane _pane;
		private Answers _answers;
		private static string Sol { get { return Path.Combine(TestHost.AdxDir, "SOL1"); } }

		public JavaServerTests()
		{
			TestHost.Init();
			_cfg = Config.getConfig();
			// The delegate is set per instance and rereads inst/listsolutions.xml on each call, so
			// it follows what Seed writes.
			ModuleCtrl.getSolutionListDelegate = delegate
			{
				XmlDocument d = new XmlDocument();
				d.Load(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml"));
				return new CAdxSolutionList(d, _cfg);
			};
		}

		/// <summary>Java server components on the host, listed by the console; solution SOL1 on the host, published on pPublished.</summary>
		private void Seed(string pVersion, string pStatus, string pPublished, params string[] pNames)
		{
			string mods = "", list = "";
			foreach (string name in pNames)
			{
				string path = CoreUi.Component(name);
				// Each component gets a state folder, where the config and x3world state files are
				// kept.
				Directory.CreateDirectory(Path.Combine(path, "TOOLS/ADXADMIN/state"));
				mods += "<module name=\"" + name + "\" type=\"JAVA\" family=\"SERVERJAVA\"><component.serverjava.path>" + path + "</component.serverjava.path>"
					+ "<component.serverjava.servername>localhost</component.serverjava.servername><component.serverjava.installstatus>" + pStatus
					+ "</component.serverjava.installstatus><component.serverjava.version>" + pVersion + "</component.serverjava.version></module>";
				list += "<javaserver name=\"" + name + "\" type=\"SERVERJAVA\"><label/><comment/><configpath>" + path + "</configpath><servername>localhost</servername></javaserver>";
			}
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>" + mods + "</install>");
			Directory.CreateDirectory(Path.GetDirectoryName(ListFile));
			File.WriteAllText(ListFile, "<javaservers>" + list + "</javaservers>");
			string def = "<solution name=\"SOL1\" type=\"X3\"><label>Demo</label><servername>localhost</servername><configpath>" + Sol + "</configpath>";
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml"), "<solutions>" + def + "</solution></solutions>");
			Directory.CreateDirectory(Sol);
			// Besides its header, the solution file holds an active application module (HTTP alias
			// SOL1, port 8080) and an active runtime module (port 1818).
			File.WriteAllText(Path.Combine(Sol, "solution.xml"), def + "<module name=\"SOL1\" type=\"X3\" family=\"APPLICATION\"><component.application.installstatus>active</component.application.installstatus>"
				+ "<component.application.platform>UNIX</component.application.platform><component.application.path>" + Sol + "</component.application.path>"
				+ "<component.application.servername>localhost</component.application.servername><application.http.alias>SOL1</application.http.alias><application.http.port>8080</application.http.port></module>"
				+ "<module name=\"SOL1\" type=\"MAIN\" family=\"RUNTIME\"><component.runtime.installstatus>active</component.runtime.installstatus>"
				+ "<component.runtime.servername>localhost</component.runtime.servername><runtime.adxd.adxport>1818</runtime.adxd.adxport></module></solution>");
			// Two folders, SEED first and DEMO second. The folders test relies on SEED being the
			// first list item.
			File.WriteAllText(Path.Combine(Sol, "FOLDERS.xml"), "<INFOFOLDERS><ACTUAL><FOLDER ID=\"SEED\"><LANGS>ENG</LANGS></FOLDER><FOLDER ID=\"DEMO\"><LANGS>ENG</LANGS></FOLDER></ACTUAL></INFOFOLDERS>");
			// pPublished names the server whose x3world state file already lists SOL1, which makes
			// that server count as publishing it.
			if (pPublished != null)
				File.WriteAllText(State(pPublished, "x3world"), "<x3world><solutions>" + def + "</solution></solutions></x3world>");
		}

		private static string ListFile { get { return Path.Combine(Config.CONFIGHOME, "serverjavas.xml"); } }
		/// <summary>
		/// A component's state file, such as config or x3world, under its TOOLS/ADXADMIN/state
		/// folder.
		/// </summary>
		private static string State(string pName, string pFile) { return Path.Combine(TestHost.AdxDir, pName, "TOOLS/ADXADMIN/state/" + pFile + ".xml"); }
		/// <summary>
		/// A server counts as locked when the lock file exists in its folder under AdxDir.
		/// </summary>
		private static bool Locked(string pName) { return File.Exists(Path.Combine(TestHost.AdxDir, pName, ConfigCST.CST_LOCK_FILENAME)); }
		private static string Installs { get { return File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")); } }

		private string Text(string pId) { return RessourceHelper.getText(_cfg).getText(pId); }

		/// <summary>The console with the module; its dialogs answered as a user does (Answers, typing pub.example) until the test ends.</summary>
		private void Start()
		{
			_frm = CoreUi.Start(out _mod);
			_pane = (JavaServerScopePane) _mod.ModuleScopePane;
			_answers = new Answers("pub.example");
		}

		private IModuleResultPane Pane { get { return CoreUi.Pane(_frm); } }

		/// <summary>The user double-clicks the server in the tree.</summary>
		private void Open(string pName)
		{
			((CModuleScopeElement) _pane.Elements.First(e => ((XmlDocument) e.Tag).DocumentElement.GetAttribute("name") == pName)).moduleScopeElementDoubleClick();
		}

		/// <summary>Module toolbar: 0 add, 1 delete; with a server selected 3 parameters, 4 services, 5 publications.</summary>
		private void Module(int pIndex) { ((CToolBarButton) _mod.ModuleToolBar[pIndex]).Click(); }

		/// <summary>
		/// Clicks a button of the current result pane's action toolbar by position.
		/// </summary>
		private void Action(int pIndex) { ((CToolBarButton) Pane.ActionToolBar[pIndex]).Click(); }

		private T Find<T>(string pName) where T : Control { return CoreUi.Find<T>((Control) Pane, pName); }

		private static void Activate(ListView pList, int pItem)
		{
			pList.Items[pItem].Selected = true;
			// OnItemActivate is protected; invoking it through reflection raises ItemActivate for
			// the selected item, as a double-click would.
			typeof(ListView).GetMethod("OnItemActivate", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(pList, new object[] { EventArgs.Empty });
		}

		/// <summary>
		/// The test starts from an empty server list. Adding writes JVADD to it and shows the
		/// server panel. Refresh keeps one element, and deleting removes the server from the file
		/// and the tree.
		/// </summary>
		[Fact]
		public void AddFromTheHostRefreshAndDelete()
		{
			Seed("JAV.109", "idle", null, "JVADD");
			File.WriteAllText(ListFile, "<javaservers/>");
			Start();
			CoreUi.Install("JVADD");
			Module(0);
			Assert.Contains("<javaserver name=\"JVADD\" type=\"SERVERJAVA\">", File.ReadAllText(ListFile));
			Assert.IsType<JavaServerPanel>(Pane);
			_pane.RefreshJavaServer(null, null);
			Assert.Single(_pane.Elements);
			Module(1);
			Assert.DoesNotContain("JVADD", File.ReadAllText(ListFile));
			Assert.Empty(_pane.Elements);
		}

		/// <summary>
		/// Opening a server creates its lock, and opening another releases the first. Unloading the
		/// module releases the last lock.
		/// </summary>
		[Fact]
		public void SelectingLocksTheServerShowsItsSolutionsAndVersionAndUnlocksThePrevious()
		{
			Seed("JAV.109", "idle", "JVA", "JVA", "JVB");
			Start();
			Open("JVA");
			Assert.True(Locked("JVA"));
			Assert.Equal("JAV.109", Find<Label>("label2").Text);
			Assert.Equal("Demo - [ID:SOL1]", _pane.Elements[0].Childs.Single().ElementText);
			Open("JVB");
			Assert.False(Locked("JVA"));
			Assert.True(Locked("JVB"));
			_mod.moduleUnload();
			Assert.False(Locked("JVB"));
		}

		[Fact]
		public void ConfigureSetsTheHostPortsAndThePublishedSolutionsThenUnconfigureIsRefusedWhilePublishing()
		{
			Seed("JAV.109", "idle", "JVC", "JVC");
			Start();
			Open("JVC");
			Find<ObdelixComposant>("adxComposant1").setValue("all.srvjava.adxdport", "1900");
			// After the value is set, the field is reported as edited; configuring then writes
			// 1900 as the host port.
			CoreUi.Edited(Find<ObdelixComposant>("adxComposant1"), "all.srvjava.adxdport");
			Action(0);
			Assert.Contains("<component.serverjava.installstatus>active</", Installs);
			Assert.Contains("<all.host.port>1900</all.host.port>", Installs);
			Assert.Contains("<all.host.httpport>28880</all.host.httpport>", Installs);
			Assert.Contains("family=\"SERVERJAVA\"", File.ReadAllText(Path.Combine(Sol, "solution.xml")));
			// The pane reports no pending change after configuring.
			Assert.False(CoreUi.Modified(Pane)); // leaving asks nothing
			// Unconfiguring is refused because JVC still lists SOL1 in its x3world state: the
			// status stays active and the config state file remains.
			Action(1);
			Assert.Contains("<component.serverjava.installstatus>active</", Installs);
			Assert.True(File.Exists(State("JVC", "config")));
		}

		[Fact]
		public void UnconfigureResetsTheComponent()
		{
			// The component is active with a config state file and publishes nothing, so
			// unconfiguring can go ahead.
			Seed("JAV.109", "active", null, "JVD");
			File.WriteAllText(State("JVD", "config"), "<config><all.srvjava.adxdport>1901</all.srvjava.adxdport></config>");
			Start();
			Open("JVD");
			Action(1);
			Assert.Contains("<component.serverjava.installstatus>idle</", Installs);
			Assert.False(File.Exists(State("JVD", "config")));
		}

		[Fact]
		public void ServicesListStartAndStop()
		{
			Seed("JAV.109", "active", null, "JVE");
			Start();
			Open("JVE");
			Module(4);
			// Each call reloads the pane and relaunches it before reading the state column of the
			// first service row.
			Func<string> state = () => { Pane.load(); Pane.launch(); return Find<ListView>("listView1").Items[0].SubItems[2].Text; };
			Assert.Equal(Text("lblStateStop"), state());
			// Pane is typed as the interface, so startSvc and stopSvc are found on its runtime
			// type through reflection.
			Pane.GetType().GetMethod("startSvc").Invoke(Pane, new object[] { "javasrv" });
			Assert.Equal(Text("lblStateStart"), state());
			Pane.GetType().GetMethod("stopSvc").Invoke(Pane, new object[] { "javasrv" });
			Assert.Equal(Text("lblStateStop"), state());
		}

		/// <summary>
		/// Version JAV.109 gives the publications panel: action 0 publishes SOL1 into x3world and
		/// the solution file, and action 1 unpublishes the selected row.
		/// </summary>
		[Fact]
		public void PublicationsBelow110PublishAndUnpublish()
		{
			Seed("JAV.109", "active", null, "JVF");
			Start();
			Open("JVF");
			Module(5);
			Assert.Equal("JavaServerPublicationsPanel", Pane.GetType().Name);
			Action(0);
			Assert.Contains("name=\"SOL1\"", File.ReadAllText(State("JVF", "x3world")));
			Assert.Contains("family=\"SERVERJAVA\"", File.ReadAllText(Path.Combine(Sol, "solution.xml")));
			Find<ListView>("listView1").Items[0].Selected = true;
			Action(1);
			Assert.DoesNotContain("SOL1", File.ReadAllText(State("JVF", "x3world")));
			Assert.DoesNotContain("SERVERJAVA", File.ReadAllText(Path.Combine(Sol, "solution.xml")));
		}

		/// <summary>
		/// Version JAV.110 gives the folders panel instead. After publishing, the test selects the
		/// solution, checks its first folder, sets the login and the public host name, and applies
		/// them with action 2.
		/// </summary>
		[Fact]
		public void FoldersFrom110PublishThenApplyFoldersLoginAndPublicHost()
		{
			Seed("JAV.110", "active", null, "JVG");
			Start();
			Open("JVG");
			Module(5);
			Assert.Equal("JavaServerFoldersPanel", Pane.GetType().Name);
			Action(0);
			Find<ListView>("listView1").Items[0].Selected = true;
			// Checking only the first folder, SEED, is why exactly one dossier is expected in
			// x3world.
			Find<ListView>("listView2").Items[0].Checked = true;
			Find<TabControl>("tabControl1").SelectedIndex = 1;
			// Activating the login row on the second tab puts the host user into its column 2.
			Activate(Find<ListView>("listView3"), 0);
			Assert.Equal(TestHost.User, Find<ListView>("listView3").Items[0].SubItems[2].Text);
			Find<TabControl>("tabControl1").SelectedIndex = 2;
			ListView http = Find<ListView>("listView4");
			// The row is found by its property name in column 1, not by position.
			ListViewItem host = http.Items.Cast<ListViewItem>().First(i => i.SubItems[1].Text == "hostnamepublic");
			Activate(http, host.Index);
			Assert.Equal("pub.example", host.SubItems[2].Text);
			Action(2);
			XmlDocument world = new XmlDocument();
			world.Load(State("JVG", "x3world"));
			Assert.Equal("SEED", world.SelectSingleNode("//solution[@id='SOL1']/dossiers/dossier/@id").Value);
			Assert.Single(world.SelectNodes("//dossier"));
			// The user is stored encrypted in x3world and must decrypt back to the host user.
			Assert.Equal(TestHost.User, AdxServeur.decryptPasswd(world.SelectSingleNode("//connexion/@user").Value));
			Assert.Equal("pub.example", world.SelectSingleNode("//http/@hostnamepublic").Value);
		}

		[Fact]
		public void PublicationsOfAnUnconfiguredServerAreRefused()
		{
			// The idle server is not configured, so the publications button must not open a pane.
			Seed("JAV.109", "idle", null, "JVH");
			Start();
			Open("JVH");
			Module(5);
			// A null pane means no result pane was shown, and the load message appears among the
			// captions.
			Assert.Null(Pane);
			Assert.Contains(Text("msgLoadJavaServerPubs"), _answers.Captions);
		}

		[Fact]
		public void AServerLockedByAnotherConsoleIsNotOpened()
		{
			Seed("JAV.109", "idle", null, "JVI");
			// A lock file written by another console makes opening the server fail with the lock
			// message, and no pane is shown.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "JVI", ConfigCST.CST_LOCK_FILENAME), "otherhost/someone/1");
			Start();
			Open("JVI");
			Assert.Null(Pane);
			Assert.Contains(Text("msgCommandLaunchLock"), _answers.Captions);
		}
	}
}
