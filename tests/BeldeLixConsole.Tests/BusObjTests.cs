/*
 * Tests the BusObj module's server list, configuration, publication and licence-key steps against
 * files under the test host's directory. The constructor runs before every fact and writes the
 * same files each time. These are an install file with server BO1 (idle) and application SOL1, an
 * empty boworld.xml, SOL1's solution.xml, httpd.conf and FOLDERS.xml. It also hands the solution
 * list to ModuleCtrl, removes the saved server list and admin password, and starts the console.
 * Each fact adds BO1 through the scope pane, then drives the console's menus. Answers blocks
 * collect the step results and message captions shown while they are open.
 */
using System.IO;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.BusObj;
using BeldeLix.Console.BusObj.Configurators;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class BusObjTests
	{
		/// <summary>
		/// Both paths are rebuilt under AdxDir and rewritten by the constructor, so the facts don't
		/// depend on each other's leftovers.
		/// </summary>
		private static readonly string BoPath = Path.Combine(TestHost.AdxDir, "BO1");
		private static readonly string SolPath = Path.Combine(TestHost.AdxDir, "SOL1");
		private readonly FrmConsole _console;
		private readonly ModuleBusObj _module;

		public BusObjTests()
		{
			TestHost.Init();
			Config cfg = Config.getConfig();
			ServeurProvider.init(new CVirtualConsole());
			Directory.CreateDirectory(BoPath);
			Directory.CreateDirectory(SolPath);
			// BO1 starts idle with an empty admin password; the publishing facts switch it to
			// active first.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install><module name=\"BO1\" type=\"BOXI\" family=\"BUSOBJ\">"
				+ "<component.busobj.servername>localhost</component.busobj.servername><component.busobj.path>" + BoPath + "</component.busobj.path>"
				+ "<component.busobj.installstatus>idle</component.busobj.installstatus><busobj.login.adminpwd></busobj.login.adminpwd></module>"
				+ "<module name=\"SOL1\" type=\"X3\" family=\"APPLICATION\"><component.application.installstatus>active</component.application.installstatus></module></install>");
			File.WriteAllText(Path.Combine(BoPath, "boworld.xml"), "<boworld><data><solutions/></data></boworld>");
			// SOL1's label Demo, main folder DEMO (last part of flddirmain) and main runtime port
			// 1818 are the values the other facts look for.
			File.WriteAllText(Path.Combine(SolPath, "solution.xml"), "<solution name=\"SOL1\" type=\"X3\"><label>Demo</label><servername>localhost</servername><configpath>" + SolPath + "</configpath>"
				+ "<module name=\"SOL1\" type=\"X3\" family=\"APPLICATION\"><component.application.servername>localhost</component.application.servername>"
				+ "<component.application.installstatus>active</component.application.installstatus><application.http.hostnamepublic>localhost</application.http.hostnamepublic><application.http.portpublic>80</application.http.portpublic>"
				+ "<component.application.version>V150</component.application.version><component.application.path>" + SolPath + "</component.application.path><application.folders.fldlegislation>FRA</application.folders.fldlegislation>"
				+ "<application.folders.flddirmain>" + SolPath + "/folders/DEMO</application.folders.flddirmain><application.http.apachedir>" + SolPath + "/apache</application.http.apachedir></module>"
				+ "<module name=\"RT1\" type=\"MAIN\" family=\"RUNTIME\"><component.runtime.servername>localhost</component.runtime.servername><component.runtime.installstatus>active</component.runtime.installstatus><runtime.adxd.adxport>1818</runtime.adxd.adxport></module>"
				+ "<module name=\"DB1\" type=\"SQLSERVER\" family=\"DATABASE\"><component.database.servername>localhost</component.database.servername><component.database.installstatus>active</component.database.installstatus>"
				+ "<component.database.platform>UNIX</component.database.platform><component.database.manualconf>False</component.database.manualconf><database.adonix.sqlbase>x3</database.adonix.sqlbase></module></solution>");
			Directory.CreateDirectory(Path.Combine(SolPath, "apache/conf"));
			File.WriteAllText(Path.Combine(SolPath, "apache/conf/httpd.conf"), "Listen 8080\n");
			// FOLDERS.xml lists DEMO with languages ENG;FRA and a DEFLIC block with SESPRI 10 and
			// SESSEC 2.
			File.WriteAllText(Path.Combine(SolPath, "FOLDERS.xml"), "<INFOFOLDERS><ACTUAL><FOLDER ID=\"DEMO\"><LANGS>ENG;FRA</LANGS></FOLDER></ACTUAL><DEFLIC><SESPRI>10</SESPRI><SESSEC>2</SESSEC></DEFLIC></INFOFOLDERS>");
			XmlDocument lst = new XmlDocument();
			// The solution is wrapped in a solutions element so CAdxSolutionList reads a list of
			// one.
			lst.LoadXml("<solutions>" + File.ReadAllText(Path.Combine(SolPath, "solution.xml")) + "</solutions>");
			CAdxSolutionList sols = new CAdxSolutionList(lst, cfg);
			// The module takes its solution list from this delegate, so it sees only SOL1.
			ModuleCtrl.getSolutionListDelegate = () => sols;
			// Removing the server list and the stored password makes every fact start with no
			// server and no password set.
			File.Delete(Path.Combine(Config.CONFIGHOME, "busobjs.xml"));
			File.Delete(Path.Combine(TestHost.AdxDir, "busobj-cms/Administrator.pwd"));
			_console = CoreUi.Start(out _module);
		}

		private BusObjScopePane Pane { get { return (BusObjScopePane) _module.ModuleScopePane; } }

		/// <summary>
		/// Installs BO1, adds it through the pane, then opens its node and returns the node's XML
		/// document.
		/// </summary>
		private XmlDocument Add()
		{
			CoreUi.Install("BO1");
			Pane.NewBusObj(null, null);
			return Click("BO1");
		}

		/// <summary>Selects the tree node whose text starts with pText and double-clicks it.</summary>
		private XmlDocument Click(string pText, bool pOpen = true)
		{
			// Finds the node by text prefix, so "BO1" matches the server's node whatever follows
			// its name.
			TreeNode node = CoreUi.Node(CoreUi.Find<TreeView>(_console, "tvScope").Nodes, pText);
			node.TreeView.SelectedNode = node;
			// Opening runs the element's double-click handling; without it the node's children are
			// not built.
			if (pOpen) ((IModuleScopeElement) node.Tag).moduleScopeElementDoubleClick();
			return (XmlDocument) ((IModuleScopeElement) node.Tag).Tag;
		}

		[Fact]
		public void AddDeleteRefreshKeepTheServerList()
		{
			Add();
			string list = File.ReadAllText(Path.Combine(Config.CONFIGHOME, "busobjs.xml"));
			Assert.Contains("<configpath>" + BoPath + "</configpath>", list);
			// A refresh must keep exactly one element: the server list is not doubled.
			Assert.Single(Pane.Elements);
			Pane.RefreshBusObj(null, null);
			Assert.Single(Pane.Elements);
			// The node is selected without opening, because deleting acts on the selected server.
			Click("BO1", false);
			Pane.DelBusObj(null, null);
			Assert.Empty(Pane.Elements);
			Assert.DoesNotContain("BO1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "busobjs.xml")));
		}
	
		/// <summary>Clicks the entry of the console's menus whose text is pText.</summary>
		private void Act(string pText)
		{
			CoreUi.Menu(_console.Menu, pText).PerformClick();
		}

		/// <summary>
		/// A published world: SOL1 with nb="12", a database link and runtime port 1818, plus one
		/// data warehouse DW1.
		/// </summary>
		private const string Published = "<boworld><data><solutions><solution id=\"SOL1\" host=\"localhost\" path=\"x\" nb=\"12\"><solutionbis><solutionbi id=\"SOL1\">"
			+ "<host>localhost</host><path>x</path><database><name>x3</name><type>SQLSERVER</type><dblink>SOL1_LOCALHOST</dblink></database><runtime><port>1818</port></runtime>"
			+ "</solutionbi></solutionbis><datawarehouses><datawarehouse id=\"DW1\" host=\"localhost\"/></datawarehouses></solution></solutions></data></boworld>";

		[Fact]
		public void OpeningAServerListsItsSolutionsAndDataWarehouses()
		{
			File.WriteAllText(Path.Combine(BoPath, "boworld.xml"), Published);
			Add();
			IModuleScopeElement server = Pane.Elements[0];
			// Solution nodes read "<label> [ID : <id>]": the label Demo from solution.xml and the
			// id SOL1.
			Assert.Equal("Demo [ID : SOL1]", server.Childs[0].ElementText);
			Assert.Equal("[ID : DW1]", server.Childs[0].Childs[0].ElementText);
		}

		[Fact]
		public void ConfigureChangesTheAdministratorPasswordUnconfigureWaitsForUnpublishing()
		{
			Add();
			Control grid = CoreUi.Find<Control>(_console, "adxComposant1");
			((BeldeLix.Console.CommonControls.ObdelixComposant) grid).setValue("busobj.login.adminpwd", AdxServeur.cryptPasswd("bo-admin-1"));
			using (Answers a = new Answers()) { Act("Configure"); Assert.Contains("Server configuration=Success", a.Steps); }
			// The password file gets the clear value, while the install file gets the crypted one
			// and the status active.
			Assert.Equal("bo-admin-1", File.ReadAllText(Path.Combine(TestHost.AdxDir, "busobj-cms/Administrator.pwd")));
			string install = File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"));
			Assert.Contains("<component.busobj.installstatus>active</component.busobj.installstatus>", install);
			Assert.Contains(AdxServeur.cryptPasswd("bo-admin-1"), install);

			File.WriteAllText(Path.Combine(BoPath, "boworld.xml"), Published);
			// Once a solution is published, Unconfigure is refused until force reset is turned on
			// in the Business_Objects config.
			using (Answers a = new Answers()) { Act("Unconfigure"); Assert.Equal(new[] { "Configuration refused" }, a.Captions.ToArray()); }
			Config bo = Config.getConfig("Business_Objects");
			bo.addValue(bo.getModuleParameter(BusObjCST.CST_MODULE_BUSOBJ_FORCERESET_ENABLED_KEY), "true");
			using (Answers a = new Answers()) { Act("Unconfigure"); Assert.Contains("Server unconfiguration=Success", a.Steps); }
			Assert.Contains("<component.busobj.installstatus>idle</component.busobj.installstatus>", File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")));
		}
	
		[Fact]
		public void ConfigureFailsWhenTheServerRefusesTheCurrentPassword()
		{
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "busobj-cms"));
			// A password set by another party is already stored, so the change must fail and leave
			// it untouched.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "busobj-cms/Administrator.pwd"), "set-elsewhere");
			Add();
			((BeldeLix.Console.CommonControls.ObdelixComposant) CoreUi.Find<Control>(_console, "adxComposant1")).setValue("busobj.login.adminpwd", AdxServeur.cryptPasswd("bo-admin-2"));
			using (Answers a = new Answers()) { Act("Configure"); Assert.Contains("Server configuration=Error", a.Steps); }
			Assert.Equal("set-elsewhere", File.ReadAllText(Path.Combine(TestHost.AdxDir, "busobj-cms/Administrator.pwd")));
			Assert.Contains(">idle<", File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")));
		}

		[Fact]
		public void PublishRunsItsStepsAndIsTakenBackWhenTheDatabaseLinkFails()
		{
			string install = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			// The server is set to active before it is added, as the publishing facts require.
			File.WriteAllText(install, File.ReadAllText(install).Replace(">idle<", ">active<"));
			Add();
			Act("Publications");
			// Picks the first solution in the list and presses the first button of the form's
			// second control.
			CoreUi.OnModal("FrmLstSol", f =>
			{
				((ListView) f.Controls[0]).Items[0].Selected = true;
				((Button) f.Controls[1].Controls[0]).PerformClick();
			});
			CoreUi.OnModal("X3AccountForm", f =>
			{
				CoreUi.Find<TextBox>(f, "pwdTextBox").Text = "x3pwd";
				CoreUi.Find<Button>(f, "btOk").PerformClick();
			});
			// the first question answered No, the rest as a user does
			Answers seen = null;
			// The Answers made inside the handler only begin collecting at the first message box.
			CoreUi.OnModal("MessageBoxForm", m => { m.DialogResult = DialogResult.No; seen = new Answers(); });
			Act("Add a solution to publish");
			// the database link (ODBC source, Oracle home) is made in a Windows registry: a Unix host has none, so the
			// publication is taken back
			Assert.Contains("Publication of the solution=Success", seen.Steps);
			Assert.Contains("Database link of the BI solution=Error", seen.Steps);
			// Waits for the taken-back publication to be written out before checking that SOL1 and
			// the BUSOBJ module are gone.
			CoreUi.WaitFor(() => !File.ReadAllText(Path.Combine(BoPath, "boworld.xml")).Contains("SOL1"));
			Assert.DoesNotContain("SOL1", File.ReadAllText(Path.Combine(BoPath, "boworld.xml")));
			Assert.DoesNotContain("BUSOBJ", File.ReadAllText(Path.Combine(SolPath, "solution.xml")));
		}
	
		[Fact]
		public void UnpublishTakesTheSolutionBackAndTheServerRefusesTheDebugModeLicenceKey()
		{
			string install = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			File.WriteAllText(install, File.ReadAllText(install).Replace(">idle<", ">active<"));
			// SOL2 stays published: its 10 sessions need a licence key once SOL1 is taken back
			File.WriteAllText(Path.Combine(BoPath, "boworld.xml"), Published.Replace("path=\"x\"", "path=\"" + SolPath + "\"").Replace("</solutions>", "<solution id=\"SOL2\" host=\"localhost\" path=\"y\" nb=\"10\">"
				+ "<solutionbis><solutionbi id=\"SOL2\"><host>localhost</host><path>y</path></solutionbi></solutionbis></solution></solutions>"));
			string sol = Path.Combine(SolPath, "solution.xml");
			// A BUSOBJ module in solution.xml marks SOL1 as published there; the fact expects it
			// removed.
			File.WriteAllText(sol, File.ReadAllText(sol).Replace("</solution>", "<module name=\"BO1\" type=\"BOXI\" family=\"BUSOBJ\">"
				+ "<component.busobj.servername>localhost</component.busobj.servername></module></solution>"));
			Add();
			Act("Publications");
			ListView list = CoreUi.Find<ListView>(_console, "listView1");
			// Unpublishing acts on the selected row of the publications list.
			list.Items[0].Selected = true;
			// debug mode (/debug, config.Business_Objects.debug) takes the code's built-in keys when licensekeys.xml is missing
			Config.getConfig("Business_Objects").BDEBUG = true;
			Answers seen = new Answers();
			Act("Unpublish the solution");
			// Disposing before the asserts stops Answers from collecting anything further.
			seen.Dispose();
			Config.getConfig("Business_Objects").BDEBUG = false;
			Assert.Contains("Licence keys=Warning", seen.Steps);
			// The licence-key command's failure lands in scriptlicensekey.log, and the step ends
			// as a warning rather than an error.
			Assert.StartsWith("License key command failed", File.ReadAllText(Path.Combine(TestHost.AdxDir, "tmp/scriptlicensekey.log")));
			Assert.Equal("", File.ReadAllText(Path.Combine(TestHost.AdxDir, "busobj-cms/licensekeys")));
			Assert.DoesNotContain("SOL1", File.ReadAllText(Path.Combine(BoPath, "boworld.xml")));
			Assert.DoesNotContain("BUSOBJ", File.ReadAllText(sol));
		}
	
		[Fact]
		public void BiarImportStepReadsTheTraceOfTheApplicationServerProgram()
		{
			string pgm = Path.Combine(TestHost.AdxDir, "pgm/PATCHABI.sh");
			Directory.CreateDirectory(Path.GetDirectoryName(pgm));
			// Copies the program script into pgm/ under the application server directory so the
			// step can run it.
			File.Copy(Path.Combine(TestHost.Out, "hostbin/PATCHABI.sh"), pgm, true);
			XmlDocument module = new XmlDocument();
			module.LoadXml("<module name=\"BO1\" type=\"BOXI\" family=\"BUSOBJ\"><component.busobj.servername>localhost</component.busobj.servername></module>");
			IAdxSolution sol = (IAdxSolution) ModuleCtrl.getSolutionListDelegate()["SOL1"];
			// Values as the configurator takes them: folder DEMO, account ADMIN and its password,
			// language ENG, host and runtime port 1818, then this machine's account.
			string[] cli = { "DEMO", "ADMIN", "x3pwd", "ENG", "localhost", "1818", TestHost.User, TestHost.Password };
			// With the program in place the step answers "ok", and the biar file begins with the
			// folder name and a space.
			Assert.Equal("ok", new BusObjConfigurator(module, "publish", sol, null, cli, Pane.BusObjCtrl, Config.getConfig()).pubSolInitSup());
			Assert.StartsWith("DEMO ", File.ReadAllText(Path.Combine(TestHost.AdxDir, "busobj-cms/biar")));
			File.Delete(pgm);
			// With the program removed, the same step answers "ko".
			Assert.Equal("ko", new BusObjConfigurator(module, "publish", sol, null, cli, Pane.BusObjCtrl, Config.getConfig()).pubSolInitSup());
		}
	}
}
