using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Windows.Forms;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Solution;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	/// <summary>Runtimes and folders panels of the Solution module; the host and its solution as in SolutionTests.</summary>
	public class SolutionPanelsTests : IDisposable
	{
		private readonly string _port, _rt = Path.Combine(TestHost.AdxDir, "RUN1");

		public SolutionPanelsTests()
		{
			new SolutionTests();
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start(); _port = ((IPEndPoint) l.LocalEndpoint).Port.ToString(); l.Stop();
			string insts = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			File.WriteAllText(insts, File.ReadAllText(insts).Replace(">1801<", ">" + _port + "<").Replace("</runtime.adxd.adxport>", "</runtime.adxd.adxport>"
				+ "<runtime.login.adxserviceusr>" + TestHost.User + "</runtime.login.adxserviceusr><runtime.login.adxservicepwd>" + TestHost.Password + "</runtime.login.adxservicepwd>"));
			// the runtime as its configuration leaves it: listener and session lister in bin, the start script in tmp, .profile
			foreach (string d in new[] { "bin", "ebin", "tmp" }) Directory.CreateDirectory(Path.Combine(_rt, d));
			foreach (string t in new[] { "adxd", "psadx" }) File.Copy(Path.Combine(TestHost.Out, "hostbin", t), Path.Combine(_rt, "bin", t), true);
			File.WriteAllText(Path.Combine(_rt, "tmp/startadxd"), _rt + "/bin/adxd -s " + _port + " &\n");
			File.WriteAllText(Path.Combine(_rt, ".profile"), "ADXDIR=" + _rt + "; export ADXDIR\n");
			Process.Start("chmod", "-R 755 " + _rt + "/bin " + _rt + "/tmp").WaitForExit();
		}

		public void Dispose()
		{
			Process.Start("/bin/sh", "-c \"kill $(ps -eo pid,args | grep -E 'adxd.exe -s (" + _port + "|" + (int.Parse(_port) + 1) + ")$' | grep -v grep | awk '{print $1}') 2>/dev/null\"").WaitForExit();
		}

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
			frm = SolutionTests.Start(out mod);
			IAdxSolution sol = SolutionTests.Seed(mod, pName, true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadRuntimesResultPane(sol);
			ListView list = CoreUi.Find<ListView>(frm, "lvRuntimes");
			list.Items[0].Selected = true;
			Control pane = list.Parent;
			while (pane.GetType().Name != "SolutionRuntimesPanel") pane = pane.Parent;
			Call(pane, "lvRuntimes_ItemActivate", null, EventArgs.Empty);
			return pane;
		}

		private static void Call(object pOn, string pMethod, params object[] pArgs)
		{
			pOn.GetType().GetMethod(pMethod, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).Invoke(pOn, pArgs);
		}

		/// <summary>Clicks the runtimes toolbar button of index pIndex (0 start, 1 stop, 2 restart, 4 users); message boxes are closed.</summary>
		private static void Tool(Control pPane, int pIndex)
		{
			ToolBar bar = CoreUi.Find<ToolBar>(pPane, "toolBar1");
			Timer boxes = new Timer();
			boxes.Interval = 300;
			boxes.Tick += delegate { foreach (Form f in Application.OpenForms) if (f.Modal && f.GetType().Name == "MessageBoxForm") { f.DialogResult = DialogResult.Yes; return; } };
			boxes.Start();
			Call(pPane, "toolBar1_ButtonClick", bar, new ToolBarButtonClickEventArgs(bar.Buttons[pIndex]));
			boxes.Stop();
		}

		[Fact]
		public void RuntimeStartsStopsAndRestarts()
		{
			FrmConsole frm;
			ModuleSolution mod;
			Control pane = OpenRuntimes(out frm, out mod, "RST1");
			Tool(pane, 0);
			CoreUi.WaitFor(() => Listening(_port));
			Assert.True(Listening(_port));
			Tool(pane, 1);
			CoreUi.WaitFor(() => !Listening(_port));
			Assert.False(Listening(_port));
			Tool(pane, 2);
			CoreUi.WaitFor(() => Listening(_port));
			Assert.True(Listening(_port));
			frm.Close();
		}

		[Fact]
		public void UsersDialogListsTheRuntimeSessions()
		{
			File.WriteAllText(Path.Combine(_rt, "tmp/sessions"), _port + ":p4242 ADMIN SEED ENG 05:10\n1" + _port + ":p7 OTHER SEED ENG 05:11\n");
			FrmConsole frm;
			ModuleSolution mod;
			Control pane = OpenRuntimes(out frm, out mod, "USR1");
			string count = null, user = null;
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
			SolutionTests.Action(frm, "mnuEditEnv");
			Control editor = CoreUi.Find<Control>(frm, "scintillaEditor");
			Assert.Contains("ADXDIR=", editor.Text);
			editor.Text += "LANG=C\r\n";
			SolutionTests.Action(frm, "btnSave");
			Assert.EndsWith("LANG=C\n", File.ReadAllText(Path.Combine(_rt, ".profile")));
			frm.Close();
		}

		[Fact]
		public void MissingAdcrapLocalIsCopiedFromTheStandardOneAndEdited()
		{
			File.WriteAllText(Path.Combine(_rt, "ebin/adcrap.std"), "# standard\n");
			FrmConsole frm;
			ModuleSolution mod;
			OpenRuntimes(out frm, out mod, "CRP1");
			CoreUi.OnModal("MessageBoxForm", m => m.DialogResult = DialogResult.Yes);
			SolutionTests.Action(frm, "mnuEditAdCrap");
			Control editor = CoreUi.Find<Control>(frm, "scintillaEditor");
			Assert.Contains("# standard", editor.Text);
			editor.Text = "# local\r\n";
			SolutionTests.Action(frm, "btnSave");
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
			CoreUi.OnModal("MessageBoxForm", m => { box = SolutionTests.Text(m); m.Close(); });
			SolutionTests.Action(frm, "mnuEditTmpDir");
			Assert.Null(box);
			ListView list = CoreUi.Find<ListView>(frm, "listView1");
			foreach (ListViewItem item in list.Items) item.Selected = item.Text == "adxd.log";
			Control editor = CoreUi.Find<Control>(frm, "scintillaEditor");
			Assert.Equal("started\r\n", editor.Text);
			typeof(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(editor, new object[] { new KeyPressEventArgs('x') });
			editor.Text = "seen\r\n";
			SolutionTests.Action(frm, "btnSave");
			Assert.Equal("seen\n", File.ReadAllText(Path.Combine(_rt, "tmp/adxd.log")));
			frm.Close();
		}

		[Fact]
		public void TestRuntimeIsAddedConfiguredAndUnconfigured()
		{
			string rt2 = Path.Combine(TestHost.AdxDir, "RUN2"), port2 = (int.Parse(_port) + 1).ToString();
			foreach (string d in new[] { "bin", "ebin", "tmp" }) Directory.CreateDirectory(Path.Combine(rt2, d));
			foreach (string t in new[] { "adxd", "psadx", "valfil" }) File.Copy(Path.Combine(TestHost.Out, "hostbin", t), Path.Combine(rt2, "bin", t), true);
			File.Copy(Path.Combine(TestHost.Out, "hostbin/adcrap"), Path.Combine(rt2, "ebin/adcrap"), true);
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "ora/bin"));
			File.Copy(Path.Combine(TestHost.Out, "hostbin/sqlplus"), Path.Combine(TestHost.AdxDir, "ora/bin/sqlplus"), true);
			Process.Start("chmod", "-R 755 " + rt2 + " " + TestHost.AdxDir + "/ora").WaitForExit();
			string insts = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			string run1 = File.ReadAllText(insts);
			run1 = run1.Substring(run1.IndexOf("<module name=\"RUN1\""));
			run1 = run1.Substring(0, run1.IndexOf("</module>") + 9);
			File.WriteAllText(insts, File.ReadAllText(insts).Replace("</install>", run1.Replace("RUN1", "RUN2").Replace("\"MAIN\"", "\"TEST\"").Replace(">" + _port + "<", ">" + port2 + "<")
				.Replace("<runtime.adxd.adxport>", "<runtime.adxd.adxlan>ENG</runtime.adxd.adxlan><runtime.odbc.dbhome>" + TestHost.AdxDir + "/ora</runtime.odbc.dbhome><runtime.odbc.dblink/>"
				+ "<runtime.adxd.adxserialpath>" + TestHost.AdxDir + "/serial</runtime.adxd.adxserialpath><runtime.adxd.adxport>") + "</install>")
				.Replace("<component.application.installstatus>", "<application.folders.flddirmain>" + TestHost.AdxDir + "/APP1/X3</application.folders.flddirmain><component.application.installstatus>")
				.Replace("<database.software.dbver>", "<database.software.dbhome>" + TestHost.AdxDir + "/ora</database.software.dbhome><database.software.dbver>"));
			FrmConsole frm;
			ModuleSolution mod;
			OpenRuntimes(out frm, out mod, "ADD1");
			CoreUi.OnModal("AdxFrmInstallation", f => { SolutionTests.Login(f); SolutionTests.Pick(f, "RUN2"); });
			SolutionTests.Action(frm, "mnuAddRuntime");
			ListView list = CoreUi.Find<ListView>(frm, "lvRuntimes");
			Assert.Equal(2, list.Items.Count);
			foreach (ListViewItem item in list.Items) item.Selected = item.Text == "RUN2";
			Control pane = list.Parent;
			while (pane.GetType().Name != "SolutionRuntimesPanel") pane = pane.Parent;
			Call(pane, "lvRuntimes_ItemActivate", null, EventArgs.Empty);
			Func<string> trace = SolutionTests.AnswerThenProgress(DialogResult.Yes);
			Call(pane, "ConfigRuntime_Click", null, EventArgs.Empty);
			Assert.NotNull(trace());
			Assert.True(File.Exists(Path.Combine(rt2, "tmp/startadxd")), trace());
			Assert.True(Listening(port2));
			list = CoreUi.Find<ListView>(frm, "lvRuntimes");
			foreach (ListViewItem item in list.Items) item.Selected = item.Text == "RUN2";
			Call(pane, "lvRuntimes_ItemActivate", null, EventArgs.Empty);
			Func<string> drop = null;
			CoreUi.OnModal("MessageBoxForm", m => { m.DialogResult = DialogResult.Yes; drop = SolutionTests.AnswerThenProgress(DialogResult.Yes); });
			Call(pane, "DeleteRuntime_Click", null, EventArgs.Empty);
			Assert.Contains("[End]", drop());
			Assert.False(Listening(port2));
			frm.Close();
		}

		/// <summary>Fills the next input dialog (Frm_Saisie) with pValue and confirms it; then pNext.</summary>
		private static void Input(string pValue, Action pNext)
		{
			CoreUi.OnModal("Frm_Saisie", f => { CoreUi.Find<TextBox>(f, "tbValeur").Text = pValue; pNext(); CoreUi.Find<Button>(f, "btOk").PerformClick(); });
		}

		[Fact]
		public void FolderPasswordIsChanged()
		{
			FrmConsole frm = SolutionTests.Start(out ModuleSolution mod);
			IAdxSolution sol = SolutionTests.Seed(mod, "PWD1", true);
			Assert.True(((SolutionScopePane) mod.ModuleScopePane).loadSolution(sol));
			mod.SolutionCtrl.loadFoldersResultPane(sol);
			foreach (ListViewItem item in CoreUi.Find<ListView>(frm, "listView1").Items) item.Selected = item.Text == "DEMO";
			Func<string> trace = null;
			Input("oldpw", () => Input("newpw", () => Input("newpw", () => trace = SolutionTests.AnswerThenProgress(DialogResult.Yes))));
			SolutionTests.Button(frm, "btnPassFld");
			Assert.NotNull(trace());
			string log = File.ReadAllText(Path.Combine(TestHost.AdxDir, "tmp/database.log"));
			Assert.Contains("-S -L DEMO/oldpw", log);
			Assert.Contains("alter user DEMO identified by newpw", log);
			Assert.Contains("adxora -b SID1 -u DEMO -p newpw DEMO", log);
			frm.Close();
		}
	}
}
