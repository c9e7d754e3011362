/*
 * Drives the Solution module's runtimes and folders panels end to end, against a host directory
 * tree under TestHost.AdxDir that the constructor and OpenFolders fill with copied helper
 * programs, scripts and edited install XML. Each test starts a console, seeds a solution, loads a
 * result pane and selects a row, then clicks buttons or invokes private handlers by name through
 * reflection. Dialogs are answered by callbacks registered with CoreUi.OnModal before the click
 * that opens them, so registration order matters. Results are checked on files the host programs
 * write and on whether a runtime listener greets on its port.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Windows.Forms;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Solution;
using BeldeLix.Console.Solution.Forms.Components;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	/// <summary>Runtimes and folders panels of the Solution module; the host and its solution as in SolutionTests.</summary>
	public class SolutionPanelsTests : IDisposable
	{
		/// <summary>
		/// Two separate free ports let RUN2 listen while RUN1 still owns the first; _rt is RUN1's
		/// runtime folder in the host tree.
		/// </summary>
		private readonly string _port = SolutionLauncherTests.FreePort(), _port2 = SolutionLauncherTests.FreePort(), _rt = Path.Combine(TestHost.AdxDir, "RUN1");

		public SolutionPanelsTests()
		{
			// The object is discarded, so only its constructor's effects on the shared host tree
			// are wanted here.
			new SolutionTests();
			string insts = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			// Each ">1801<" text value becomes this instance's port, and the service login and
			// password elements are inserted right after the runtime port element.
			File.WriteAllText(insts, File.ReadAllText(insts).Replace(">1801<", ">" + _port + "<").Replace("</runtime.adxd.adxport>", "</runtime.adxd.adxport>"
				+ "<runtime.login.adxserviceusr>" + TestHost.User + "</runtime.login.adxserviceusr><runtime.login.adxservicepwd>" + TestHost.Password + "</runtime.login.adxservicepwd>"));
			// the runtime as its configuration leaves it: listener and session lister in bin, the start script in tmp, .profile
			foreach (string d in new[] { "bin", "ebin", "tmp" }) Directory.CreateDirectory(Path.Combine(_rt, d));
			// The true flag overwrites copies left by an earlier test in the same host tree.
			foreach (string t in new[] { "adxd", "psadx" }) File.Copy(Path.Combine(TestHost.Out, "hostbin", t), Path.Combine(_rt, "bin", t), true);
			// The start script runs the copied listener in the background on _port, which is the
			// port Listening probes in the start, stop and restart test.
			File.WriteAllText(Path.Combine(_rt, "tmp/startadxd"), _rt + "/bin/adxd -s " + _port + " &\n");
			// ADXDIR and ORACLE_SID are what later tests look for: the environment editor must
			// show "ADXDIR=", and the password change must pass SID1 to adxora.
			File.WriteAllText(Path.Combine(_rt, ".profile"), "ADXDIR=" + _rt + "; ORACLE_SID=SID1; export ADXDIR ORACLE_SID\n");
			// Waiting makes sure the copied programs and the start script are executable before
			// any test runs them.
			Process.Start("chmod", "-R 755 " + _rt + "/bin " + _rt + "/tmp").WaitForExit();
		}

		public void Dispose()
		{
			// Kills every process whose command line ends in "adxd.exe -s" and one of the two
			// ports; stderr is discarded so that an empty pid list, when nothing runs, does not
			// print kill's usage message.
			Process.Start("/bin/sh", "-c \"kill $(ps -eo pid,args | grep -E 'adxd.exe -s (" + _port + "|" + _port2 + ")$' | grep -v grep | awk '{print $1}') 2>/dev/null\"").WaitForExit();
		}

		/// <summary>
		/// True only when a connection is accepted and a first byte arrives within 5 seconds;
		/// ReadByte gives -1 on a closed stream, so a socket that connects but sends nothing counts
		/// as not listening, and refused or timed-out connections are caught as false.
		/// </summary>
		private static bool Listening(string pPort)
		{
			// the runtime listener greets each connection (a killed one may still let the system connect)
			try { using (TcpClient c = new TcpClient()) { c.Connect(IPAddress.Loopback, int.Parse(pPort)); c.ReceiveTimeout = 5000; return c.GetStream().ReadByte() >= 0; } }
			catch (SocketException) { return false; }
			catch (IOException) { return false; }
		}

		/// <summary>The runtimes panel of a seeded solution, its runtime row selected and activated.</summary>
		private Control OpenRuntimes(out FrmConsole frm, out ModuleSolution mod, string pName)
		{
			// Order matters: the solution must load into the scope pane before its runtimes pane
			// is built, or the list has no rows to select.
			frm = CoreUi.Start(out mod);
			IAdxSolution sol = SolutionTests.Seed(mod, pName, true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadRuntimesResultPane(sol);
			ListView list = CoreUi.Find<ListView>(frm, "lvRuntimes");
			// The seeded solution has one runtime, so row 0 is RUN1.
			list.Items[0].Selected = true;
			// The list sits inside nested containers; the walk climbs parents until the panel
			// type, whose private handlers the tests call.
			Control pane = list.Parent;
			while (pane.GetType().Name != "SolutionRuntimesPanel") pane = pane.Parent;
			// Raising the activation handler with a null sender does what a double-click on the
			// selected row would, so the panel's actions then apply to that row.
			Call(pane, "lvRuntimes_ItemActivate", null, EventArgs.Empty);
			return pane;
		}

		private static void Call(object pOn, string pMethod, params object[] pArgs)
		{
			// Public and non-public instance methods are both found; an overloaded name throws
			// AmbiguousMatchException, and exceptions from the handler arrive wrapped in
			// TargetInvocationException.
			pOn.GetType().GetMethod(pMethod, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).Invoke(pOn, pArgs);
		}

		/// <summary>Clicks the runtimes toolbar button of index pIndex (0 start, 1 stop, 2 restart, 4 users); message boxes are answered Yes.</summary>
		private static void Tool(Control pPane, int pIndex)
		{
			// The click arguments must carry the actual button object, since the handler tells
			// buttons apart by the one in its event args.
			ToolBar bar = CoreUi.Find<ToolBar>(pPane, "toolBar1");
			// The handler runs synchronously inside the using scope, so every message box it opens
			// is answered before the scope ends.
			using (new Tests.Answers()) Call(pPane, "toolBar1_ButtonClick", bar, new ToolBarButtonClickEventArgs(bar.Buttons[pIndex]));
		}

		[Fact]
		public void RuntimeStartsStopsAndRestarts()
		{
			FrmConsole frm;
			ModuleSolution mod;
			Control pane = OpenRuntimes(out frm, out mod, "RST1");
			// Start, then wait for the greeting; the assertion after each wait repeats the probe
			// so that a wait that gave up still fails the test.
			Tool(pane, 0);
			CoreUi.WaitFor(() => Listening(_port));
			Assert.True(Listening(_port));
			Tool(pane, 1);
			CoreUi.WaitFor(() => !Listening(_port));
			Assert.False(Listening(_port));
			// Restart must bring back the listener that the stop button just took down.
			Tool(pane, 2);
			CoreUi.WaitFor(() => Listening(_port));
			Assert.True(Listening(_port));
			frm.Close();
		}

		[Fact]
		public void UsersDialogListsTheRuntimeSessions()
		{
			// Two session lines whose port fields differ: if _port is 40000 the second reads
			// 140000, so a suffix match would count two sessions, while the dialog must report "
			// 1" and list ADMIN.
			File.WriteAllText(Path.Combine(_rt, "tmp/sessions"), _port + ":p4242 ADMIN SEED ENG 05:10\n1" + _port + ":p7 OTHER SEED ENG 05:11\n");
			FrmConsole frm;
			ModuleSolution mod;
			Control pane = OpenRuntimes(out frm, out mod, "USR1");
			string count = null, user = null;
			// Registered before the click: the callback reads the session count and the third
			// column (index 2) of the first row, then closes the dialog so the click returns.
			CoreUi.OnModal("Frm_Sessions", f => { count = CoreUi.Find<TextBox>(f, "textBox1").Text; user = CoreUi.Find<ListView>(f, "listView1").Items[0].SubItems[2].Text; f.Close(); });
			Tool(pane, 4);
			Assert.EndsWith(" 1", count);
			Assert.Equal("ADMIN", user);
			frm.Close();
		}

		[Fact]
		public void EnvironmentFileIsEditedAndSaved()
		{
			FrmConsole frm;
			ModuleSolution mod;
			OpenRuntimes(out frm, out mod, "ENV1");
			// The menu action opens RUN1's .profile in the editor, which displays it with CRLF
			// line ends.
			SolutionTests.Action(frm, "mnuEditEnv");
			Control editor = CoreUi.Find<Control>(frm, "scintillaEditor");
			Assert.Contains("ADXDIR=", editor.Text);
			// The text is appended with CRLF, yet the file must end in "LANG=C\n": saving turns
			// CRLF into LF for the host.
			editor.Text += "LANG=C\r\n";
			SolutionTests.Action(frm, "btnSave");
			Assert.EndsWith("LANG=C\n", File.ReadAllText(Path.Combine(_rt, ".profile")));
			frm.Close();
		}

		[Fact]
		public void MissingAdcrapLocalIsCopiedFromTheStandardOneAndEdited()
		{
			// Only the standard adcrap file exists in ebin; adcrap.local is absent when the edit
			// starts.
			File.WriteAllText(Path.Combine(_rt, "ebin/adcrap.std"), "# standard\n");
			FrmConsole frm;
			ModuleSolution mod;
			OpenRuntimes(out frm, out mod, "CRP1");
			// The console asks whether to create the local file from the standard one; Yes makes
			// the editor open a copy of adcrap.std.
			CoreUi.OnModal("MessageBoxForm", m => m.DialogResult = DialogResult.Yes);
			SolutionTests.Action(frm, "mnuEditAdCrap");
			Control editor = CoreUi.Find<Control>(frm, "scintillaEditor");
			Assert.Contains("# standard", editor.Text);
			editor.Text = "# local\r\n";
			SolutionTests.Action(frm, "btnSave");
			// The replaced text lands in adcrap.local with LF endings, not in adcrap.std.
			Assert.Equal("# local\n", File.ReadAllText(Path.Combine(_rt, "ebin/adcrap.local")));
			frm.Close();
		}

		[Fact]
		public void TmpFolderIsBrowsedAndAFileSaved()
		{
			File.WriteAllText(Path.Combine(_rt, "tmp/adxd.log"), "started\n");
			FrmConsole frm;
			ModuleSolution mod;
			OpenRuntimes(out frm, out mod, "TMP1");
			string box = null;
			// Any message box records its text; the following assertion requires that browsing tmp
			// raised none.
			CoreUi.OnModal("MessageBoxForm", m => { box = CoreUi.Text(m); m.Close(); });
			SolutionTests.Action(frm, "mnuEditTmpDir");
			Assert.Null(box);
			ListView list = CoreUi.Find<ListView>(frm, "listView1");
			// Selecting only the adxd.log row loads that file into the editor, shown with CRLF.
			foreach (ListViewItem item in list.Items) item.Selected = item.Text == "adxd.log";
			Control editor = CoreUi.Find<Control>(frm, "scintillaEditor");
			Assert.Equal("started\r\n", editor.Text);
			// A key press is raised on the editor before its text is replaced, as typing would,
			// and the save then writes the new text.
			typeof(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(editor, new object[] { new KeyPressEventArgs('x') });
			editor.Text = "seen\r\n";
			SolutionTests.Action(frm, "btnSave");
			Assert.Equal("seen\n", File.ReadAllText(Path.Combine(_rt, "tmp/adxd.log")));
			frm.Close();
		}

		[Fact]
		public void TestRuntimeIsAddedConfiguredAndUnconfigured()
		{
			// RUN2 gets its own runtime tree with valfil, psadx and adcrap, and the database
			// client goes under ora/bin in the host tree.
			string rt2 = Path.Combine(TestHost.AdxDir, "RUN2");
			foreach (string d in new[] { "bin", "ebin", "tmp" }) Directory.CreateDirectory(Path.Combine(rt2, d));
			foreach (string t in new[] { "adxd", "psadx", "valfil" }) File.Copy(Path.Combine(TestHost.Out, "hostbin", t), Path.Combine(rt2, "bin", t), true);
			File.Copy(Path.Combine(TestHost.Out, "hostbin/adcrap"), Path.Combine(rt2, "ebin/adcrap"), true);
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "ora/bin"));
			File.Copy(Path.Combine(TestHost.Out, "hostbin/sqlplus"), Path.Combine(TestHost.AdxDir, "ora/bin/sqlplus"), true);
			Process.Start("chmod", "-R 755 " + rt2 + " " + TestHost.AdxDir + "/ora").WaitForExit();
			string insts = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			// RUN1's module element is cut from its opening tag to the first "</module>" after it;
			// 9 is the length of "</module>", so the closing tag is kept.
			string run1 = File.ReadAllText(insts);
			run1 = run1.Substring(run1.IndexOf("<module name=\"RUN1\""));
			run1 = run1.Substring(0, run1.IndexOf("</module>") + 9);
			// The application gets its main folder path and the database its home, which
			// configuring RUN2 reads.
			File.WriteAllText(insts, File.ReadAllText(insts)
				.Replace("<component.application.installstatus>", "<application.folders.flddirmain>" + TestHost.AdxDir + "/APP1/X3</application.folders.flddirmain><component.application.installstatus>")
				.Replace("<database.software.dbver>", "<database.software.dbhome>" + TestHost.AdxDir + "/ora</database.software.dbhome><database.software.dbver>"));
			FrmConsole frm;
			ModuleSolution mod;
			// The panel is opened before RUN2 is written into the install file, so the solution
			// starts with RUN1 alone.
			OpenRuntimes(out frm, out mod, "ADD1");
			// the TEST runtime RUN2 installed on the host, not in the solution yet
			File.WriteAllText(insts, File.ReadAllText(insts).Replace("</install>", run1.Replace("RUN1", "RUN2").Replace("\"MAIN\"", "\"TEST\"").Replace(">" + _port + "<", ">" + _port2 + "<")
				.Replace("<runtime.adxd.adxport>", "<runtime.adxd.adxlan>ENG</runtime.adxd.adxlan><runtime.odbc.dbhome>" + TestHost.AdxDir + "/ora</runtime.odbc.dbhome><runtime.odbc.dblink/>"
				+ "<runtime.adxd.adxserialpath>" + TestHost.AdxDir + "/serial</runtime.adxd.adxserialpath><runtime.adxd.adxport>") + "</install>"));
			CoreUi.Install("RUN2");
			// Adding the runtime picks up RUN2 from the install file, giving the list two rows.
			SolutionTests.Action(frm, "mnuAddRuntime");
			ListView list = CoreUi.Find<ListView>(frm, "lvRuntimes");
			Assert.Equal(2, list.Items.Count);
			foreach (ListViewItem item in list.Items) item.Selected = item.Text == "RUN2";
			Control pane = list.Parent;
			while (pane.GetType().Name != "SolutionRuntimesPanel") pane = pane.Parent;
			// Activating RUN2 makes the configure and delete handlers act on it rather than RUN1.
			Call(pane, "lvRuntimes_ItemActivate", null, EventArgs.Empty);
			// Registered before the configure click: the confirmation is answered Yes and the
			// progress trace is captured.
			Func<string> trace = SolutionTests.AnswerThenProgress(DialogResult.Yes);
			Call(pane, "ConfigRuntime_Click", null, EventArgs.Empty);
			// A non-null trace shows the progress dialog ran; configuration must write RUN2's
			// start script and start its listener on the second port.
			Assert.NotNull(trace());
			Assert.True(File.Exists(Path.Combine(rt2, "tmp/startadxd")), trace());
			Assert.True(Listening(_port2));
			// The list is looked up again because the panel may rebuild it after configuration.
			list = CoreUi.Find<ListView>(frm, "lvRuntimes");
			foreach (ListViewItem item in list.Items) item.Selected = item.Text == "RUN2";
			Call(pane, "lvRuntimes_ItemActivate", null, EventArgs.Empty);
			Func<string> drop = null;
			// The second handler pair is only registered inside the first box's callback, so it
			// catches the dialogs that follow the confirmation, not the confirmation itself.
			CoreUi.OnModal("MessageBoxForm", m => { m.DialogResult = DialogResult.Yes; drop = SolutionTests.AnswerThenProgress(DialogResult.Yes); });
			Call(pane, "DeleteRuntime_Click", null, EventArgs.Empty);
			// "[End]" in the trace marks a finished removal, after which the second port must be
			// free.
			Assert.Contains("[End]", drop());
			Assert.False(Listening(_port2));
			frm.Close();
		}

		/// <summary>Fills the next input dialog (Frm_Saisie) with pValue and confirms it; then pNext.</summary>
		private static void Input(string pValue, Action pNext)
		{
			// pNext runs before OK is clicked, so handlers for whatever the OK click opens are in
			// place in time; nesting Input calls answers successive input dialogs in order.
			CoreUi.OnModal("Frm_Saisie", f => { CoreUi.Find<TextBox>(f, "tbValeur").Text = pValue; pNext(); CoreUi.Find<Button>(f, "btOk").PerformClick(); });
		}

		[Fact]
		public void FolderPasswordIsChanged()
		{
			FrmConsole frm = CoreUi.Start(out ModuleSolution mod);
			IAdxSolution sol = SolutionTests.Seed(mod, "PWD1", true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadFoldersResultPane(sol);
			foreach (ListViewItem item in CoreUi.Find<ListView>(frm, "listView1").Items) item.Selected = item.Text == "DEMO";
			Func<string> trace = null;
			// Three inputs in turn: current password, new password, its confirmation; the last one
			// also readies the confirmation answer and progress trace.
			Input("oldpw", () => Input("newpw", () => Input("newpw", () => trace = SolutionTests.AnswerThenProgress(DialogResult.Yes))));
			SolutionTests.Button(frm, "btnPassFld");
			Assert.NotNull(trace());
			// The database log records the steps: a login check with the old password, the alter
			// user statement, then adxora with the SID from .profile and the new password.
			string log = File.ReadAllText(Path.Combine(TestHost.AdxDir, "tmp/database.log"));
			Assert.Contains("-S -L DEMO/oldpw", log);
			Assert.Contains("alter user DEMO identified by newpw", log);
			Assert.Contains("adxora -b SID1 -u DEMO -p newpw DEMO", log);
			// the database now holds DEMO's password: the old one is refused
			Assert.Contains("ORA-01017", OldPasswordRefused(frm, "DEMO", "oldpw"));
			frm.Close();
		}

		/// <summary>The user asks to change pFolder's password and gives pOld as the current one, which is refused: the message (errPwdCheck first).</summary>
		private static string OldPasswordRefused(FrmConsole pConsole, string pFolder, string pOld)
		{
			foreach (ListViewItem item in CoreUi.Find<ListView>(pConsole, "listView1").Items) item.Selected = item.Text == pFolder;
			string refused = null;
			// After the old password is entered, the refusal message is recorded, and any further
			// input dialog is closed unanswered so the change stops there.
			Input(pOld, () => { CoreUi.OnModal("MessageBoxForm", m => { refused = CoreUi.Text(m); m.Close(); }); CoreUi.OnModal("Frm_Saisie", f => f.Close()); });
			SolutionTests.Button(pConsole, "btnPassFld");
			// The message must begin with the localized errPwdCheck text; the whole message is
			// returned so callers can check the database error that follows it.
			Assert.StartsWith(BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig()).getText("errPwdCheck"), refused);
			return refused;
		}

		/// <summary>Answers the next message boxes in turn, then closes the progress dialog at its end; the progress trace.</summary>
		private static Func<string> Answers(params DialogResult[] pAnswers)
		{
			// A single answer ends the chain with an answer that also captures the progress trace.
			if (pAnswers.Length == 1) return SolutionTests.AnswerThenProgress(pAnswers[0]);
			Func<string> trace = null;
			// Each box registers the handler for the next only when it appears; with (Yes, No, OK)
			// the first box gets Yes, the second No, and the third OK plus the trace.
			CoreUi.OnModal("MessageBoxForm", m => { m.DialogResult = pAnswers[0]; trace = Answers(pAnswers.Skip(1).ToArray()); });
			// The trace is read lazily, giving null if the chain never reached its last box.
			return () => trace == null ? null : trace();
		}

		/// <summary>A folder's parameter files: folder parameters (PARAM.ini), its mother folder ROOT and language (APL.ini).</summary>
		private static void Ini(string pFolder)
		{
			// Fixed folder parameter contents, identical for every folder the tests create.
			File.WriteAllText(Path.Combine(pFolder, "PARAM.ini"), "ADS\nDOSSIER\n4\n\n#\nADA\n#\nADE\n#\n");
			// APL.ini makes ROOT the mother folder and ENG the language.
			File.WriteAllText(Path.Combine(pFolder, "APL.ini"), "[APL]\nadxmother(0) = \"ROOT\"\nadxlan = \"ENG\"\n");
		}

		private static string Host(string pPath)
		{
			return File.ReadAllText(Path.Combine(TestHost.AdxDir, pPath));
		}

		/// <summary>Runs a command on the stand-in host (this machine) as its admin daemon does.</summary>
		private static void Sh(string pCommand)
		{
			// The command is wrapped in double quotes for sh -c, so it must not contain double
			// quotes itself.
			ProcessStartInfo psi = new ProcessStartInfo("/bin/sh", "-c \"" + pCommand + "\"");
			psi.UseShellExecute = false;
			// Environment variables can only be set with UseShellExecute false; ADXDIR lets the
			// host programs find the host tree.
			psi.EnvironmentVariables["ADXDIR"] = TestHost.AdxDir;
			Process.Start(psi).WaitForExit();
		}

		/// <summary>
		/// The folders panel of a seeded solution whose application APP1 is configured (mother folder ROOT, runtime .profile
		/// with the database client, the application server's folder program) and whose folder DEMO holds the tables ABANK and
		/// ACCES; DEMO selected.
		/// </summary>
		private static FrmConsole OpenFolders(string pName, out IAdxSolution sol, out ModuleSolution mod)
		{
			string insts = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), ora = Path.Combine(TestHost.AdxDir, "ora"), app = Path.Combine(TestHost.AdxDir, "APP1");
			// The install file gets the runtime's database home, the application's main folder
			// ROOT, legislation FRA and active status, and the database home and listener port.
			File.WriteAllText(insts, File.ReadAllText(insts).Replace("<runtime.adxd.adxport>", "<runtime.odbc.dbhome>" + ora + "</runtime.odbc.dbhome><runtime.adxd.adxport>")
				.Replace("<component.application.installstatus>idle", "<application.folders.flddirmain>" + app + "/ROOT</application.folders.flddirmain><application.folders.fldlegislation>FRA"
				+ "</application.folders.fldlegislation><component.application.installstatus>active")
				.Replace("<database.software.dbver>", "<database.software.dbhome>" + ora + "</database.software.dbhome><database.software.oraport>1521</database.software.oraport><database.software.dbver>"));
			// Each helper program is copied from hostbin by file name to its host path, whose
			// directory is created first.
			foreach (string t in new[] { "ora/bin/sqlplus", "ora/bin/impdp", "ora/bin/expdp", "RUN1/bin/valfil", "RUN1/ebin/adcrap" })
			{
				Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(TestHost.AdxDir, t)));
				File.Copy(Path.Combine(TestHost.Out, "hostbin", Path.GetFileName(t)), Path.Combine(TestHost.AdxDir, t), true);
			}
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "pgm"));
			File.Copy(Path.Combine(TestHost.Out, "hostbin/pgm/AINSTCONS.sh"), Path.Combine(TestHost.AdxDir, "pgm/AINSTCONS.sh"), true);
			Process.Start("chmod", "-R 755 " + ora + " " + TestHost.AdxDir + "/RUN1").WaitForExit();
			// The runtime .profile also exports the database client's home for the scripts that
			// source it.
			File.AppendAllText(Path.Combine(TestHost.AdxDir, "RUN1/.profile"), "ORACLE_HOME=" + ora + "; export ORACLE_HOME\n");
			// the mother folder's folder tables: 4 header lines, the number of fields, then name, type, -, dimension
			Directory.CreateDirectory(Path.Combine(app, "ROOT/FIL"));
			foreach (string t in new[] { "ADOSSIER", "ADOSACT", "ADOSDIM" }) File.WriteAllText(Path.Combine(app, "ROOT/FIL/" + t + ".srf"), t + "\n1\n1\n1\n1\nDOSSIER\t4\t0\t1\t\n");
			FrmConsole frm = CoreUi.Start(out mod);
			sol = SolutionTests.Seed(mod, pName, true);
			string fil = Path.Combine(app, "DEMO/FIL");
			Directory.CreateDirectory(fil);
			Ini(Path.Combine(app, "DEMO"));
			// DEMO's tables loaded by valfil from FIL (ACCES's sequence moved on to 7), the folder made by the application server
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "tmp/database.sequences"), "DEMO.SEQ_ACCES*7\n");
			foreach (string t in new[] { "ABANK", "ACCES" })
				foreach (string ext in new[] { ".fde", ".srf", ".dat" }) File.WriteAllText(Path.Combine(fil, t + ext), t + (ext == ".dat" ? " rows\n" : ext + "\n"));
			// From APP1/DEMO/FIL, "../../.." is the host directory; valfil loads both tables into
			// DEMO, then AINSTCONS, with FOLDER=ROOT, creates the folder.
			Sh("cd " + fil + " && for t in ABANK ACCES; do ../../../RUN1/bin/valfil -s DEMO $t; done; FOLDER=ROOT sh ../../../pgm/AINSTCONS.sh INIT_CONSOLE DEMO");
			// The solution loads only after DEMO exists, so the folders list includes it.
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadFoldersResultPane(sol);
			foreach (ListViewItem item in CoreUi.Find<ListView>(frm, "listView1").Items) item.Selected = item.Text == "DEMO";
			return frm;
		}

		[Fact]
		public void FolderIsExportedWithItsRowsAndSequences()
		{
			FrmConsole frm = OpenFolders("EXP1", out IAdxSolution sol, out _);
			Func<string> trace = null;
			// Answers Yes, then No, then OK to the three boxes the export raises, keeping the last
			// one's progress trace.
			Input("SVGX", () => trace = Answers(DialogResult.Yes, DialogResult.No, DialogResult.OK));
			SolutionTests.Button(frm, "btnExportFld");
			Assert.DoesNotContain("ERROR", trace());
			// The export goes to the folder's SVGX directory under the solution's configuration
			// path.
			string svg = Path.Combine(sol.ConfigPath, "DEMO/SVGX/");
			Assert.Equal("ABANK rows\n", File.ReadAllText(svg + "ABANK.dat"));
			// The preset 7 comes back as ACCES's exported sequence.
			Assert.Equal("7\n", File.ReadAllText(svg + "ACCES.seq"));
			// a table valfil loaded has its sequence
			Assert.Equal("1\n", File.ReadAllText(svg + "ABANK.seq"));
			Assert.True(File.Exists(svg + "ACCES.srf"));
			frm.Close();
		}

		private static object Member(object pOn, string pName)
		{
			// Fields are searched from the actual type up through base types; the walk only stops
			// on a match, so the name must exist somewhere in the chain.
			for (Type t = pOn.GetType(); ; t = t.BaseType)
			{
				FieldInfo f = t.GetField(pName, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
				if (f != null) return f.GetValue(pOn);
			}
		}

		[Fact]
		public void FolderIsImportedWithItsHistory()
		{
			FrmConsole frm = OpenFolders("IMP2", out IAdxSolution sol, out _);
			// Two saves, NEWF and HNEWF, each with both tables, sequence 42 and the parameter
			// files; HNEWF serves as the history folder.
			foreach (string fld in new[] { "NEWF", "HNEWF" })
			{
				string svg = Path.Combine(sol.ConfigPath, fld, "SVG");
				Directory.CreateDirectory(svg);
				foreach (string t in new[] { "ABANK", "ACCES" })
				{
					foreach (string ext in new[] { ".dat", ".fde", ".srf" }) File.WriteAllText(Path.Combine(svg, t + ext), t + ext);
					File.WriteAllText(Path.Combine(svg, t + ".seq"), "42\n");
				}
				Ini(Path.Combine(sol.ConfigPath, fld));
			}
			Func<string> trace = null;
			// The import form's private fields are filled directly; the trace handler must be
			// registered before the accept button starts the import.
			CoreUi.OnModal("Frm_ImpFold", f =>
			{
				((TextBox) Member(f, "tbFolder")).Text = "NEWF";
				((TextBox) Member(f, "tbSvg")).Text = "SVG";
				((TextBox) Member(f, "tbHisto")).Text = "HNEWF";
				((WizardFrameTypImp) Member(f, "frameImp")).comboBox33.Text = "ROOT";
				trace = SolutionTests.OnProgressEnd();
				f.AcceptButton.PerformClick();
			});
			SolutionTests.Button(frm, "btnImportFld");
			Assert.EndsWith("[End]", trace().TrimEnd());
			// The imported rows land in tmp/tables under the folder-qualified table name with the
			// .dat file's content.
			Assert.Equal("ABANK.dat", File.ReadAllText(Path.Combine(TestHost.AdxDir, "tmp/tables/NEWF.ABANK.dat")));
			// the history folder, imported by the second (/VIEW) run, has the folder as its origin
			Assert.Contains("adcrap -p -r ROOT -o NEWF -d 400 -i 220 HNEWF HNEWF", Host("tmp/database.log"));
			// The .seq value 42 becomes the history folder's ACCES sequence.
			Assert.Contains("HNEWF.SEQ_ACCES*42", Host("tmp/database.sequences"));
			// the application server made the folder: the panel, shown again, lists it
			Assert.Contains(CoreUi.Find<ListView>(frm, "listView1").Items.Cast<ListViewItem>(), i => i.Text == "NEWF");
			// the folder creation tool gave its user a password: another one is refused
			OldPasswordRefused(frm, "NEWF", "oldpw");
			frm.Close();
		}

		[Fact]
		public void FolderIsDuplicatedUnderAnAllowedName()
		{
			FrmConsole frm = OpenFolders("DUP1", out IAdxSolution sol, out _);
			string refused = null;
			// PARAM is refused as a folder name, with the name prefixed to the localized
			// errFolderNameValid message.
			Input("PARAM", () => CoreUi.OnModal("MessageBoxForm", m => { refused = CoreUi.Text(m); m.Close(); }));
			SolutionTests.Button(frm, "btnDupliFld");
			Assert.Equal("PARAM : " + BeldeLix.Console.Resources.RessourceHelper.getText(Config.getConfig()).getText("errFolderNameValid"), refused);
			Func<string> trace = null;
			// For COPYF the confirmation is answered Yes, and only then is the import wizard
			// handler registered; it readies the trace before clicking button2.
			Input("COPYF", () => CoreUi.OnModal("MessageBoxForm", m => { m.DialogResult = DialogResult.Yes; CoreUi.OnModal("ImportWizard", w => { trace = SolutionTests.OnProgressEnd(); CoreUi.Find<Button>(w, "button2").PerformClick(); }); }));
			SolutionTests.Button(frm, "btnDupliFld");
			Assert.EndsWith("[End]", trace().TrimEnd());
			// The duplicate gets its own FIL tree under the solution's configuration path.
			Assert.True(File.Exists(Path.Combine(sol.ConfigPath, "COPYF/FIL/ABANK.fde")));
			// Oracle 11: the rows go through the database's own export and import
			Assert.Contains("remap_schema=DEMO:COPYF", Host("tmp/database.log"));
			// The copy carries DEMO's ACCES sequence value 7 to COPYF.
			Assert.Contains("COPYF.SEQ_ACCES*7", Host("tmp/database.sequences"));
			frm.Close();
		}

		private static void Pick(object pFrame, string pRow)
		{
			// Every other row is deselected, so only pRow stays selected.
			foreach (ListViewItem item in ((ListView) Member(pFrame, "listView1")).Items) item.Selected = item.Text == pRow;
		}

		[Fact]
		public void FolderIsCopiedFromAnotherSolution()
		{
			FrmConsole frm = OpenFolders("CPS1", out IAdxSolution src, out ModuleSolution mod);
			// the destination CPD1: this host's application APP2 (mother folder ROOT), with the same runtime and database
			string insts = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), app2 = Path.Combine(TestHost.AdxDir, "APP2"), xml = File.ReadAllText(insts);
			string app1 = xml.Substring(xml.IndexOf("<module name=\"APP1\""));
			File.WriteAllText(insts, xml.Replace("</install>", app1.Substring(0, app1.IndexOf("</module>") + 9).Replace("APP1", "APP2") + "</install>"));
			Directory.CreateDirectory(Path.Combine(app2, "ROOT/FIL"));
			// APP2's mother folder gets the same folder tables as the source solution's ROOT.
			foreach (string f in Directory.GetFiles(Path.Combine(src.ConfigPath, "ROOT/FIL"))) File.Copy(f, Path.Combine(app2, "ROOT/FIL", Path.GetFileName(f)), true);
			File.WriteAllText(Path.Combine(app2, "FOLDERS.xml"), "<INFOFOLDERS><ACTUAL><FOLDER ID=\"ROOT\"><LANGS>ENG</LANGS></FOLDER></ACTUAL></INFOFOLDERS>");
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "RUN1/adxvolumes"), "VOLUMES\nA:" + src.ConfigPath + "\n");
			Config cfg = Config.getConfig();
			Assert.True(mod.SolutionCtrl.loadAdxInstall(out CAdxInstall inst, ServeurProvider.getServeur("localhost", cfg)));
			CAdxSolution dst = new CAdxSolution("CPD1", cfg);
			dst.Type = "X3";
			dst.Server = "localhost";
			dst.ConfigPath = app2;
			// Every component except APP1 is made active and added, so CPD1 holds APP2, the
			// runtime and the database.
			foreach (IAdxComponent c in inst.Components) if (c.Name != "APP1") { c.Status = CAdxComponentStatus.ACTIVE; dst.Components.Add(c); }
			dst.ComponentDatabase.dictionnaryAdd("component.database.manualconf", "False");
			Assert.True(mod.SolutionCtrl.saveSolution(dst, false, cfg));
			// The solution is added to the module's list and the scope pane rebuilt so that CPD1
			// can be loaded.
			mod.getSolutionList().Add("CPD1", dst);
			((SolutionScopePane) mod.ModuleScopePane).createElements();
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(dst));
			mod.SolutionCtrl.loadFoldersResultPane(dst);
			// Every 300 ms the timer answers Yes to one open modal message box, covering boxes the
			// wizard raises between Next clicks; it runs only while the wizard is driven.
			Timer yes = new Timer();
			yes.Interval = 300;
			yes.Tick += delegate { foreach (Form f in Application.OpenForms) if (f.Modal && f.GetType().Name == "MessageBoxForm") { f.DialogResult = DialogResult.Yes; return; } };
			Func<string> trace = null;
			CoreUi.OnModal("DistantFolderWizard", w =>
			{
				// a solution of the console, its folder DEMO, no history, saved in SVG, renamed CPY
				Button next = CoreUi.Find<Button>(w, "button2");
				yes.Start();
				next.PerformClick();
				Pick(Member(w, "wizardFrame2"), "CPS1");
				next.PerformClick();
				Pick(Member(w, "wizardFrame3"), "DEMO");
				next.PerformClick();
				// This page is passed unchanged, leaving its default choice (no history, per the
				// comment above).
				next.PerformClick();
				((WizardFrameTypExp) Member(w, "wizardFrame5")).textBox3.Text = "SVG";
				next.PerformClick();
				WizardFrameTypImp imp = (WizardFrameTypImp) Member(w, "wizardFrame7");
				// The checkbox enables renaming, and textBox9 gives the target name CPY.
				imp.checkBox9.Checked = true;
				imp.textBox9.Text = "CPY";
				imp.comboBox33.Text = "ROOT";
				next.PerformClick();
				yes.Stop();
				trace = SolutionTests.OnProgressEnd();
			});
			SolutionTests.Button(frm, "btnImpDistFld");
			Assert.EndsWith("[End]", trace().TrimEnd());
			// The copied folder CPY is created under APP2, and its ABANK rows match DEMO's dump.
			Assert.True(File.Exists(Path.Combine(app2, "CPY/FIL/ABANK.srf")));
			Assert.Equal("ABANK rows\n", Host("tmp/tables/CPY.ABANK.dat"));
			frm.Close();
		}
	}
}
