/*
 * Drives the console's solution module against a host folder under TestHost.AdxDir. Each test
 * starts the console with CoreUi.Start, works its panes, wizards and menu actions, and answers
 * modal dialogs through handlers that CoreUi.OnModal registers before the step that opens them.
 * The constructor rewrites the local solutions.xml and the host's listsolutions.xml and
 * adxinstalls.xml, so every test begins with empty lists and the three modules APP1, RUN1 and DB1.
 * Seed and OpenMain use that install file to save a solution on the host and, on request, in the
 * local list. Action and Button find menu entries and toolbar buttons by their resource text,
 * while OnProgressEnd and AnswerThenProgress close long-running progress dialogs and hand back
 * their trace.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Solution;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class SolutionTests
	{
		private readonly Config _cfg;
		/// <summary>
		/// The host's install folder, which TestHost's static constructor creates;
		/// listsolutions.xml and adxinstalls.xml are written here.
		/// </summary>
		private static readonly string Inst = Path.Combine(TestHost.AdxDir, "inst");

		public SolutionTests()
		{
			// This must come before Config.getConfig. It closes the console and answers of an
			// earlier test, and its first use sets HOME before Config reads it.
			TestHost.Init();
			_cfg = Config.getConfig();
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), "<solutions/>");
			File.WriteAllText(Path.Combine(Inst, "listsolutions.xml"), "<solutions/>");
			// Of the three modules, only DB1 is written active. Its extra elements give the
			// database version, the SID SID1 and the script folder that the database tests read
			// back.
			File.WriteAllText(Path.Combine(Inst, "adxinstalls.xml"), "<install>"
				+ Module("APP1", "X3", "APPLICATION", "application", "", "idle")
				+ Module("RUN1", "MAIN", "RUNTIME", "runtime", "<runtime.adxd.adxport>1801</runtime.adxd.adxport>", "idle")
				+ Module("DB1", "ORACLE", "DATABASE", "database", "<database.software.dbver>11</database.software.dbver><database.adonix.orasid>SID1</database.adonix.orasid>"
					+ "<database.adonix.oradirscr>" + Path.Combine(TestHost.AdxDir, "DB1/scripts") + "</database.adonix.oradirscr>", "active")
				+ "</install>");
		}

		/// <summary>
		/// Builds one module element of adxinstalls.xml and creates the module's folder under
		/// AdxDir. f is the lower-case tag used in the component.&lt;f&gt;.* names, and more is raw
		/// XML added inside the module. For example, Module("APP1", "X3", "APPLICATION",
		/// "application", "", "idle") yields component.application.path set to AdxDir/APP1 and
		/// installstatus idle. Values are concatenated without escaping, so they must already be
		/// valid XML text.
		/// </summary>
		private static string Module(string name, string type, string family, string f, string more, string status)
		{
			string path = Path.Combine(TestHost.AdxDir, name);
			Directory.CreateDirectory(path);
			return "<module name=\"" + name + "\" type=\"" + type + "\" family=\"" + family + "\"><component." + f + ".servername>localhost</component." + f
				+ ".servername><component." + f + ".path>" + path + "</component." + f + ".path><component." + f + ".version>V150</component." + f
				+ ".version><component." + f + ".platform>UNIX</component." + f + ".platform><component." + f + ".installstatus>" + status + "</component." + f
				+ ".installstatus>" + more + "</module>";
		}

		[Fact]
		public void ModuleLoadsAndListsTheSolutionsOfSolutionsXml()
		{
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), "<solutions><solution name=\"S1\" type=\"X3\"><label>First</label><comment/>"
				+ "<servername>localhost</servername><configpath>/x</configpath></solution></solutions>");
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			// A scope element's text is the label followed by "[ID : name]", so label First and
			// name S1 give "First [ID : S1]".
			Assert.Equal("First [ID : S1]", mod.ModuleScopePane.Elements[0].ElementText);
			// an unreadable file is kept aside, so a later save of the empty list loses nothing
			string file = Path.Combine(Config.CONFIGHOME, "solutions.xml");
			// Truncated XML that cannot be parsed.
			File.WriteAllText(file, "<solutions><solution");
			// Registered before loadSolutions, because the error box it shows is modal and would
			// otherwise block the call.
			CoreUi.OnModal("MessageBoxForm", m => m.Close());
			mod.loadSolutions();
			Assert.Equal("<solutions><solution", File.ReadAllText(file + ".bak"));
			frm.Close();
		}
		/// <summary>Runs the new solution wizard through its steps and names the solution pName; the text of a refusal, if any.</summary>
		private string NewSolution(ModuleSolution mod, string pName)
		{
			string refused = null;
			Timer refusal = null;
			// The handler follows the wizard's order: login, pick the application and the runtime,
			// go on with button2, login again, pick the database, type the name, and finish with
			// button2.
			CoreUi.OnModal("NewSolutionWizard", f =>
			{
				CoreUi.Login(f);
				CoreUi.Pick(f, "APP1");
				CoreUi.Pick(f, "RUN1");
				CoreUi.Find<Button>(f, "button2").PerformClick();
				CoreUi.Login(f);
				CoreUi.Pick(f, "DB1");
				f.Controls.Find("txtName", true)[0].Text = pName;
				// The message-box answer is registered only before the last click, so only a box
				// raised by that final step records its text in refused.
				refusal = CoreUi.OnModal("MessageBoxForm", m => { refused = CoreUi.Text(m); m.Close(); });
				CoreUi.Find<Button>(f, "button2").PerformClick();
				// A refused name leaves the wizard open, so the wizard is closed here to let the
				// modal call below return.
				if (refused != null) f.Close();
			});
			((SolutionScopePane) mod.ModuleScopePane).NewSolution(null, EventArgs.Empty);
			// Stops the message-box answer registered in the last step, whether or not a box came.
			if (refusal != null) refusal.Stop();
			return refused;
		}

		[Fact]
		public void NewSolutionWizardWritesTheSolutionOnTheHostAndInTheList()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			// Null means no refusal: the wizard accepted SOL_1 and wrote it.
			Assert.Null(NewSolution(mod, "SOL_1"));
			XmlDocument list = new XmlDocument();
			list.Load(Path.Combine(Inst, "listsolutions.xml"));
			Assert.NotNull(list.SelectSingleNode("//solution[@name='SOL_1']"));
			// solution.xml is written in the application module's folder.
			Assert.True(File.Exists(Path.Combine(TestHost.AdxDir, "APP1/solution.xml")));
			Assert.True(mod.getSolutionList().Contains("SOL_1"));
			Assert.Contains("SOL_1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml")));
			frm.Close();
		}

		[Fact]
		public void NewSolutionNameOutsideTheRuleIsRefused()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			// The hyphen breaks the naming rule, and the refusal text quotes the 20-character
			// limit.
			Assert.Contains("20 characters", NewSolution(mod, "bad-name"));
			Assert.False(mod.getSolutionList().Contains("bad-name"));
			frm.Close();
		}
		/// <summary>A solution of the host's components saved on the host (solution.xml, listsolutions.xml) and in the local list.</summary>
		internal static IAdxSolution Seed(ModuleSolution mod, string pName, bool pbLocal)
		{
			Config cfg = Config.getConfig();
			CAdxInstall inst;
			// Reads adxinstalls.xml through the localhost server; it returns false on failure.
			// Every component read is then added to the solution as ACTIVE, whatever its install
			// status.
			Assert.True(mod.SolutionCtrl.loadAdxInstall(out inst, ServeurProvider.getServeur("localhost", cfg)));
			CAdxSolution sol = new CAdxSolution(pName, cfg);
			sol.Type = "X3";
			sol.Server = "localhost";
			sol.Label = "Label " + pName;
			sol.ConfigPath = Path.Combine(TestHost.AdxDir, "APP1");
			foreach (IAdxComponent c in inst.Components) { c.Status = CAdxComponentStatus.ACTIVE; sol.Components.Add(c); }
			sol.ComponentDatabase.dictionnaryAdd("component.database.manualconf", "False");
			Assert.True(mod.SolutionCtrl.saveSolution(sol, false, cfg));
			// Two folders, where DEMO's MOTH1 names ROOT; the tree test expects ROOT as the first
			// child of the application.
			File.WriteAllText(Path.Combine(sol.ConfigPath, "FOLDERS.xml"), "<INFOFOLDERS><ACTUAL><FOLDER ID=\"ROOT\"><VERSION/><RELEASE/><PATCH/><UPDATE/>"
				+ "<LANGS>ENG</LANGS></FOLDER><FOLDER ID=\"DEMO\" MOTH1=\"ROOT\"><VERSION/><RELEASE/><PATCH/><UPDATE/><LANGS>ENG</LANGS></FOLDER></ACTUAL></INFOFOLDERS>");
			// Only with pbLocal is the solution also added to the module's list. That list is
			// saved to solutions.xml and the scope elements are rebuilt, so Elements shows the new
			// entry.
			if (pbLocal)
			{
				mod.getSolutionList().Add(pName, sol);
				mod.saveSolutions();
				((SolutionScopePane) mod.ModuleScopePane).createElements();
			}
			return sol;
		}

		/// <summary>Clicks the action (result pane) menu entry of the text pTextId.</summary>
		internal static void Action(FrmConsole frm, string pTextId)
		{
			// The entry is looked up by resource id, then matched on the text the console shows.
			string text = BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig()).getText(pTextId);
			MenuItem item = CoreUi.Menu(frm.Menu, text);
			// Fails clearly when no menu entry carries that text, instead of throwing on a null.
			Assert.NotNull(item);
			item.PerformClick();
		}

		[Fact]
		public void ImportDeleteAndRefreshTheLocalList()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			// Saved on the host only, so the import has something to pick that the local list
			// lacks.
			Seed(mod, "IMP1", false);
			SolutionScopePane scope = (SolutionScopePane) mod.ModuleScopePane;
			// Lets the install picker that ImportSolution opens choose IMP1.
			CoreUi.Install("IMP1");
			scope.ImportSolution(null, EventArgs.Empty);
			Assert.True(mod.getSolutionList().Contains("IMP1"));
			Assert.Contains("IMP1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml")));
			// DelSolution acts on SelectedElement. IMP1 is the only local entry, so it is
			// Elements[0].
			scope.SelectedElement = scope.Elements[0];
			scope.DelSolution(null, EventArgs.Empty);
			Assert.False(mod.getSolutionList().Contains("IMP1"));
			// A solution with an empty label.
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), "<solutions><solution name=\"R1\" type=\"X3\"><label/><comment/>"
				+ "<servername>localhost</servername><configpath>/x</configpath></solution></solutions>");
			scope.RefreshSolution(null, EventArgs.Empty);
			// With no label, the text is only the "[ID : R1]" part.
			Assert.Equal("[ID : R1]", scope.Elements[0].ElementText);
			// HelpSolution only has to run without throwing.
			scope.HelpSolution(null, EventArgs.Empty);
			frm.Close();
		}

		[Fact]
		public void OpenedSolutionShowsItsTreeAndEditsItsDescription()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = Seed(mod, "TREE1", true);
			SolutionScopePane scope = (SolutionScopePane) mod.ModuleScopePane;
			// loadSolution builds the tree under the solution's element: children in the order
			// database, application, runtime.
			Assert.True(scope.loadSolution(sol));
			IModuleScopeElement[] childs = scope.Elements[0].Childs;
			Assert.EndsWith("DB1", childs[0].ElementText);
			Assert.EndsWith("APP1", childs[1].ElementText);
			Assert.Equal("ROOT", childs[1].Childs[0].ElementText);
			// The runtime's text ends with its port 1801 in parentheses, taken from
			// runtime.adxd.adxport.
			Assert.EndsWith("RUN1 (1801)", childs[2].ElementText);
			// The editor pane shows the text of solution.xml. The edited text is written back by
			// btnSave.
			mod.SolutionCtrl.loadSolEditorResultPane(sol);
			Control editor = frm.Controls.Find("scintillaEditor", true)[0];
			Assert.Contains("TREE1", editor.Text);
			editor.Text = editor.Text.Replace("Label TREE1", "Edited");
			Action(frm, "btnSave");
			Assert.Contains("Edited", File.ReadAllText(Path.Combine(sol.ConfigPath, "solution.xml")));
			frm.Close();
		}
		/// <summary>Closes the progress dialog once its configurators ended (and its closing message, if any); the progress trace.</summary>
		internal static Func<string> OnProgressEnd()
		{
			string trace = null;
			// When the configurators end, the progress dialog's btCancel button takes this close
			// text; that is how the tick below detects the end.
			string close = BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig()).getText("btnClose");
			Timer timer = CoreUi.NewTimer();
			// Polls every 300 ms.
			timer.Interval = 300;
			timer.Tick += delegate
			{
				// A snapshot, because closing a form changes OpenForms while it is being
				// enumerated.
				foreach (Form f in new System.Collections.ArrayList(Application.OpenForms))
				{
					// Any modal message box is answered OK first, and the tick returns, so the
					// progress check waits for a later tick.
					if (f.Modal && f.GetType().Name == "MessageBoxForm") { f.DialogResult = DialogResult.OK; return; }
				}
				foreach (Form f in new System.Collections.ArrayList(Application.OpenForms))
				{
					// The dialog has ended when btCancel shows the close text. The timer then
					// stops, the trace is kept and the dialog closes with Cancel.
					if (f is AdxFrmProgress && CoreUi.Find<Button>(f, "btCancel").Text == close)
					{
						timer.Stop();
						trace = ((AdxFrmProgress) f).StrTrace;
						f.DialogResult = DialogResult.Cancel;
					}
				}
			};
			timer.Start();
			// The closure reads trace only when called; it is null until the dialog has closed.
			// Callers pass it as the failure message of an assertion.
			return () => trace;
		}

		/// <summary>
		/// Seeds the solution locally and sets the database status. It saves again so solution.xml
		/// carries that status, loads the scope tree, then shows the main result pane.
		/// </summary>
		private static FrmConsole OpenMain(out ModuleSolution mod, out IAdxSolution sol, string pName, CAdxComponentStatus pDbStatus)
		{
			FrmConsole frm = CoreUi.Start(out mod);
			sol = Seed(mod, pName, true);
			sol.ComponentDatabase.Status = pDbStatus;
			Assert.True(mod.SolutionCtrl.saveSolution(sol, false, Config.getConfig()));
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadSolutionResultPane(sol);
			return frm;
		}

		[Fact]
		public void MainPanelShowsSavesAndConfiguresTheDatabase()
		{
			ModuleSolution mod;
			IAdxSolution sol;
			string insts = Path.Combine(Inst, "adxinstalls.xml");
			// Writes the database as idle in the install file, to match the IDLE status given to
			// OpenMain.
			File.WriteAllText(insts, File.ReadAllText(insts).Replace("<component.database.installstatus>active", "<component.database.installstatus>idle"));
			FrmConsole frm = OpenMain(out mod, out sol, "MAIN1", CAdxComponentStatus.IDLE);
			ObdelixComposant db = CoreUi.Find<ObdelixComposant>(frm, "adxCompDatabase");
			// The grid shows the install file's values: SID1 for the database and 1801 for the
			// runtime port.
			Assert.Equal("SID1", db.getValue("database.adonix.orasid"));
			Assert.Equal("1801", CoreUi.Find<ObdelixComposant>(frm, "adxCompMainRuntime").getValue("runtime.adxd.adxport"));
			db.setValue("database.software.dbhome", "/opt/oracle");
			// the SYS password typed in its row: the input is masked, the value kept in its CRYPT: form
			foreach (ListViewItem item in CoreUi.Find<ListView>(db, "lvParams").Items) item.Selected = (string) item.Tag == "database.software.orainternalpwd";
			char mask = '\0';
			// Records the dialog box's PasswordChar before typing and confirming.
			CoreUi.OnModal("Frm_Saisie", f => { TextBox box = CoreUi.Find<TextBox>(f, "tbValeur"); mask = box.PasswordChar; box.Text = "syspw"; CoreUi.Find<Button>(f, "btOk").PerformClick(); });
			// Calls the grid's private item-activate handler, as a double click on the row would.
			typeof(ObdelixComposant).GetMethod("listview1_itemactivate", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(db, new object[] { null, EventArgs.Empty });
			Assert.NotEqual('\0', mask);
			// This value is set already in the form that cryptPasswd gives.
			db.setValue("database.software.sqlsystempwd", AdxServeur.cryptPasswd("systempw"));
			Action(frm, "btnSaveSolution");
			// Saving writes the new home to adxinstalls.xml and to solution.xml, while the typed
			// password never appears there in plain text.
			Assert.Contains("/opt/oracle", File.ReadAllText(Path.Combine(Inst, "adxinstalls.xml")));
			Assert.DoesNotContain("syspw", File.ReadAllText(Path.Combine(Inst, "adxinstalls.xml")));
			Assert.Contains("/opt/oracle", File.ReadAllText(Path.Combine(sol.ConfigPath, "solution.xml")));

			// Checks the dialog's first control, a radio button, and confirms.
			CoreUi.OnModal("Frm_AskDatabase", f => { ((RadioButton) f.Controls[0]).Checked = true; f.DialogResult = DialogResult.OK; });
			// Started before btnData, so the progress dialog it opens is closed when it ends.
			Func<string> trace = OnProgressEnd();
			Action(frm, "btnData");
			string script = File.ReadAllText(Path.Combine(TestHost.AdxDir, "DB1/scripts/create_db.sql"));
			Assert.True(script.Contains("create database SID1"), trace());
			// The generated script carries the typed SYS password in plain text in its connect
			// line.
			Assert.Contains("SYS/syspw AS SYSDBA", script);
			// The shell script sets ORACLE_HOME from the dbhome value saved above.
			Assert.Contains("ORACLE_HOME=/opt/oracle;", File.ReadAllText(Path.Combine(TestHost.AdxDir, "DB1/scripts/create_db.sh")));
			frm.Close();
		}
		/// <summary>Answers pAnswer to the next message box, then closes the progress dialog at its end; the progress trace.</summary>
		internal static Func<string> AnswerThenProgress(DialogResult pAnswer)
		{
			Func<string> trace = null;
			// OnProgressEnd starts only after this box has its answer; started earlier, its timer
			// could answer the same box with OK instead of pAnswer.
			CoreUi.OnModal("MessageBoxForm", m => { m.DialogResult = pAnswer; trace = OnProgressEnd(); });
			// Null until the message box has appeared.
			return () => trace == null ? null : trace();
		}

		[Fact]
		public void MainPanelConfiguresTheApplicationWithItsMainRuntimeAndHttpThenUnconfiguresIt()
		{
			ModuleSolution mod;
			IAdxSolution sol;
			FrmConsole frm = ConfigureMain(out mod, out sol);
			// The psadx tool from the build's hostbin folder is copied into the runtime's bin and
			// made executable for the unconfigure step.
			File.Copy(Path.Combine(TestHost.Out, "hostbin", "psadx"), Path.Combine(TestHost.AdxDir, "RUN1/bin/psadx"), true);
			System.Diagnostics.Process.Start("chmod", "755 " + Path.Combine(TestHost.AdxDir, "RUN1/bin/psadx")).WaitForExit();
			// Yes confirms btnDeconf, whose progress dialog is then closed at its end.
			Func<string> trace = AnswerThenProgress(DialogResult.Yes);
			Action(frm, "btnDeconf");
			// "[End]" in the trace shows that the progress reached its last step.
			Assert.Contains("[End]", trace());
			// Unconfiguring also removes the solution from the local list.
			Assert.False(mod.getSolutionList().Contains(sol.Name));
			frm.Close();
		}
		private FrmConsole ConfigureMain(out ModuleSolution mod, out IAdxSolution sol)
		{
			string insts = Path.Combine(Inst, "adxinstalls.xml");
			// Inserts the database home, port, sizes and counts before the dbver element, by
			// replacing its opening tag with the new elements followed by that tag again.
			File.WriteAllText(insts, File.ReadAllText(insts).Replace("<database.software.dbver>", "<database.software.dbsver>2</database.software.dbsver><database.software.dbhome>" + Path.Combine(TestHost.AdxDir, "oracle") + "</database.software.dbhome>"
				+ "<database.software.oraport>1521</database.software.oraport><database.adonix.orasizsys>500</database.adonix.orasizsys>"
				+ "<database.adonix.orasiztmp>200</database.adonix.orasiztmp><database.adonix.orasizundo>200</database.adonix.orasizundo>"
				+ "<database.adonix.oraundotimret>900</database.adonix.oraundotimret><database.adonix.oranbprocess>200</database.adonix.oranbprocess>"
				+ "<database.adonix.oranbfiles>200</database.adonix.oranbfiles><database.software.dbver>"));
			FrmConsole frm = OpenMain(out mod, out sol, "APPC1", CAdxComponentStatus.ACTIVE);
			// Each tool comes from out/hostbin by file name. It is copied to its path under
			// AdxDir, whose folder is created first, and made executable.
			foreach (string t in new[] { "oracle/bin/sqlplus", "RUN1/bin/adxd", "RUN1/bin/valfil", "RUN1/ebin/adcrap" })
			{
				Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(TestHost.AdxDir, t)));
				File.Copy(Path.Combine(TestHost.Out, "hostbin", Path.GetFileName(t)), Path.Combine(TestHost.AdxDir, t), true);
				System.Diagnostics.Process.Start("chmod", "755 " + Path.Combine(TestHost.AdxDir, t)).WaitForExit();
			}
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "RUN1/tmp"));
			string seed = Path.Combine(TestHost.AdxDir, "APP1/folders/X3");
			// "../../X3_PUB" resolves against APP1/folders/X3, so that folder is created as
			// APP1/X3_PUB.
			foreach (string d in new[] { "FIL", "FILPLAT", "FILPLATSYS", "../../X3_PUB" }) Directory.CreateDirectory(Path.Combine(seed, d));
			foreach (string ext in new[] { ".dat", ".fde", ".ora" }) File.WriteAllText(Path.Combine(seed, "FILPLAT/ABANK" + ext), "ABANK");
			foreach (string t in new[] { "ADOSSIER", "ADOSACT", "ADOSDIM" })
			{
				// a folder table description: 4 header lines, the number of fields, then name, type, -, dimension
				File.WriteAllText(Path.Combine(seed, "FILPLATSYS/" + t + ".srf"), t);
				// With the layout the comment above gives, the field count is 1, and the one field
				// is DOSSIER with dimension 1.
				File.WriteAllText(Path.Combine(seed, "FILPLATSYS/" + t + ".ora"), t + "\n1\n1\n1\n1\nDOSSIER\t4\t0\t1\t\n");
			}
			ObdelixComposant main = CoreUi.Find<ObdelixComposant>(frm, "adxCompMainRuntime");
			main.setValue("runtime.login.adxserviceusr", TestHost.User);
			// The service password is stored in the form that cryptPasswd gives.
			main.setValue("runtime.login.adxservicepwd", AdxServeur.cryptPasswd(TestHost.Password));
			ObdelixComposant app = CoreUi.Find<ObdelixComposant>(frm, "adxCompApplication");
			app.setValue("application.http.apachedir", Path.Combine(TestHost.AdxDir, "apache"));
			app.setValue("application.http.hostnamepublic", "localhost");
			app.setValue("application.http.portpublic", "80");
			app.setValue("application.folders.flddirmain", Path.Combine(TestHost.AdxDir, "APP1/folders/X3"));
			Func<string> trace = AnswerThenProgress(DialogResult.Yes);
			Action(frm, "btnAppli");
			// Configuring the application switches its install status to active.
			Assert.Equal("active", CoreUi.Find<ObdelixComposant>(frm, "adxCompApplication").getValue("component.application.installstatus"));
			Assert.Contains("[End]", trace());
			// btnConfHttp asks nothing first, so the progress watcher starts at once.
			trace = OnProgressEnd();
			Action(frm, "btnConfHttp");
			Assert.Contains("[End]", trace());
			// the runtime daemon stopped as the runtime stop does (found with ps, kill -9)
			System.Diagnostics.Process.Start("sh", "-c \"kill -9 $(ps -eo pid,args | grep '[a]dxd.exe -s 1801' | awk '{print $1}')\"").WaitForExit();
			return frm;
		}
		[Fact]
		public void PropertiesPanelSavesLabelAndCommentOnTheHostAndLocally()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = Seed(mod, "PROP1", true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadPropertiesResultPane(sol);
			frm.Controls.Find("txtLabel", true)[0].Text = "New label";
			frm.Controls.Find("txtComment", true)[0].Text = "Some comment";
			// Closes the message box that the save shows.
			CoreUi.OnModal("MessageBoxForm", m => m.Close());
			Action(frm, "btnSave");
			// Label and comment go to the host's listsolutions.xml, and the label also goes to the
			// local solutions.xml.
			string list = File.ReadAllText(Path.Combine(Inst, "listsolutions.xml"));
			Assert.Contains("New label", list);
			Assert.Contains("Some comment", list);
			Assert.Contains("New label", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml")));
			frm.Close();
		}

		[Fact]
		public void LinkedServersPanelListsTheOtherComponentsWithTheirVersions()
		{
			CoreUi.Component("LWEB1", "WEB");
			string insts = Path.Combine(Inst, "adxinstalls.xml");
			// Adds the LWEB1 module as active to the install file.
			File.WriteAllText(insts, File.ReadAllText(insts).Replace("</install>", Module("LWEB1", "APACHE", "WEB", "web", "", "active") + "</install>"));
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = Seed(mod, "LINK1", true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadLinkedResultPane(sol);
			ListView list = CoreUi.Find<ListView>(frm, "listView1");
			// The solution's own modules are not listed, so LWEB1 is the first row.
			Assert.Equal("LWEB1", list.Items[0].Text);
			// The version column fills asynchronously. The wait lasts until it is neither empty
			// nor the running text, after which "???" would mean no version was read.
			CoreUi.WaitFor(() => list.Items[0].SubItems[4].Text != "" && list.Items[0].SubItems[4].Text != BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig()).getText("lblRunning"));
			Assert.NotEqual("???", list.Items[0].SubItems[4].Text);
			frm.Close();
		}
		[Fact]
		public void SqlScriptsPanelListsViewsEditsAndSavesTheScripts()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = Seed(mod, "SCR1", true);
			string scr = Path.Combine(TestHost.AdxDir, "DB1/scripts"), tra = Path.Combine(TestHost.AdxDir, "DB1/traces");
			Directory.CreateDirectory(scr);
			Directory.CreateDirectory(tra);
			File.WriteAllText(Path.Combine(scr, "create_db.sql"), "select 1\n\nfrom dual;");
			File.WriteAllText(Path.Combine(tra, "create_db.log"), "done");
			// Points the traces folder at tra, so the pane lists the .sql file and the .log file.
			sol.ComponentDatabase.dictionnaryAdd("database.adonix.dbdirtra", tra);
			Assert.True(mod.SolutionCtrl.saveSolution(sol, false, Config.getConfig()));
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadScriptsResultPane(sol);
			ListView list = CoreUi.Find<ListView>(frm, "listView1");
			Assert.Equal(2, list.Items.Count);
			// Selecting the .sql row loads it into the editor.
			foreach (ListViewItem item in list.Items) item.Selected = item.Text == "create_db.sql";
			Control editor = CoreUi.Find<Control>(frm, "scintillaEditor");
			// line endings become CRLF and the blank line stays
			Assert.Equal("select 1\r\n\r\nfrom dual;", editor.Text);
			// the user types in the editor
			typeof(Control).GetMethod("OnKeyPress", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(editor, new object[] { new KeyPressEventArgs('2') });
			editor.Text = "select 2 from dual;";
			Action(frm, "btnSave");
			// The file holds exactly the editor's text.
			Assert.Equal("select 2 from dual;", File.ReadAllText(Path.Combine(scr, "create_db.sql")));
			frm.Close();
		}

		[Fact]
		public void FoldersPanelListsTheFoldersAndRefusesAnImportWithoutFolderName()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = Seed(mod, "FLD1", true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadFoldersResultPane(sol);
			ListView list = CoreUi.Find<ListView>(frm, "listView1");
			Assert.Contains(list.Items.Cast<ListViewItem>(), i => i.Text == "ROOT");
			string refused = null;
			// The import form's accept button is pressed with no folder name. The nested answer
			// records the refusal text, then the form is closed.
			CoreUi.OnModal("Frm_ImpFold", f =>
			{
				CoreUi.OnModal("MessageBoxForm", m => { refused = CoreUi.Text(m); m.Close(); });
				f.AcceptButton.PerformClick();
				f.Close();
			});
			Action(frm, "btnImport");
			Assert.Equal("The folder name is required.", refused);
			frm.Close();
		}

		[Fact]
		public void RuntimesPanelListsTheRuntimesWithStateAndVersion()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = Seed(mod, "RUNS1", true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadRuntimesResultPane(sol);
			ListView list = CoreUi.Find<ListView>(frm, "lvRuntimes");
			Assert.Equal("RUN1", list.Items[0].Text);
			BeldeLix.Console.Resources.Texts.IText texts = BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig());
			// The version column fills asynchronously; the wait lasts until it no longer shows the
			// running text.
			CoreUi.WaitFor(() => list.Items[0].SubItems[7].Text != texts.getText("lblRunning"));
			// its listener is not started: a refused port is a stopped runtime, of no known version
			Assert.Equal(texts.getText("lblStateStop"), list.Items[0].SubItems[4].Text);
			Assert.Equal("???", list.Items[0].SubItems[7].Text);
			frm.Close();
		}
		/// <summary>Clicks the result pane's toolbar button of the text pTextId.</summary>
		internal static void Button(FrmConsole frm, string pTextId)
		{
			string text = BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig()).getText(pTextId);
			// Each result pane is found through its panel1 child, whose parent is the pane. The
			// first toolbar button whose text matches is clicked.
			foreach (Control c in frm.Controls.Find("panel1", true))
			{
				IModuleResultPane pane = c.Parent as IModuleResultPane;
				if (pane == null) continue;
				foreach (IToolBarButton b in pane.ActionToolBar)
					if (b.Text == text) { b.Click(); return; }
			}
			// No pane had the button: fails with the text id.
			Assert.True(false, pTextId);
		}

		[Fact]
		public void RuntimesPanelEditsTheRuntimeVolumes()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = Seed(mod, "VOL1", true);
			string vol = Path.Combine(TestHost.AdxDir, "RUN1/adxvolumes");
			// The volumes file is written with LF line endings.
			File.WriteAllText(vol, "VOLUMES\nA:/data/a\n");
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadRuntimesResultPane(sol);
			// The dialog shows the lines with CRLF. A third line is added before confirming.
			CoreUi.OnModal("Frm_AdxVol", f =>
			{
				TextBox box = (TextBox) f.Controls[0];
				Assert.Equal("VOLUMES\r\nA:/data/a\r\n", box.Text);
				box.Text = box.Text + "B:/data/b\r\n";
				f.DialogResult = DialogResult.OK;
			});
			Button(frm, "btnEditAdxVolume");
			// The edited text is saved with LF endings again.
			Assert.Equal("VOLUMES\nA:/data/a\nB:/data/b\n", File.ReadAllText(vol));
			frm.Close();
		}
	}
}
