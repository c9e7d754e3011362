/*
 * Drives the admin-daemon module through the console's menus in one test. It writes an install
 * file and a stale tmp file under the test host's directory and registers an account for a host
 * that can't be reached. It then starts the console with this module and the report-server module,
 * edits and saves the install file, lists and purges tmp, deletes the unreachable account and adds
 * one for this machine. Every step works on the same form and tree, so the order of steps matters.
 */
extern alias adxadmin;
using System.IO;
using System.Windows.Forms;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using Xunit;

namespace BeldeLix.Console.Tests
{
	/// <summary>The admin-daemon module as the console loads it from its modules folder.</summary>
	public class AdxAdminModuleTests
	{
		/// <summary>
		/// xUnit builds a new instance for each fact, so the test host is set up again before every
		/// test.
		/// </summary>
		public AdxAdminModuleTests() { TestHost.Init(); }

		[Fact]
		public void ListsDaemonsEditsHostFilesBrowsesAndPurgesTmpDeletesAccount()
		{
			Config cfg = Config.getConfig();
			IText txt = RessourceHelper.getText(cfg);
			string install = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			// A minimal install file; the editor step below must find the "edited" marker in it
			// after saving.
			File.WriteAllText(install, "<install/>");
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "tmp"));
			// A file that must show up in the tmp viewer and then be gone after the purge.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "tmp/old.log"), "old");
			ServeurProvider.init(new Launcher.CVirtualConsole());
			// The node for this account appears even though the host can't be reached; it is
			// deleted further down.
			ServeurProvider.setServeur(new Serveur("gone.invalid", "1818", "x", "y", cfg), cfg);
			FrmConsole frm = CoreUi.Start(out adxadmin::BeldeLix.Console.AdxAdmin.ModuleAdxAdmin _, typeof(Report.ModuleReportServer));
			TreeView tree = CoreUi.Find<TreeView>(frm, "tvScope");
			Assert.NotNull(CoreUi.Node(tree.Nodes, "gone.invalid"));
			// Selecting localhost before the menus makes the install and tmp entries act on this
			// machine's files.
			tree.SelectedNode = CoreUi.Node(tree.Nodes, "localhost");

			CoreUi.Menu(frm.Menu, txt.getText("mnuAdxInstallEdit")).PerformClick();
			FileEditorPanel editor = (FileEditorPanel) CoreUi.Pane(frm);
			CoreUi.Find<Control>(editor, "scintillaEditor").Text = "<install><!-- edited --></install>";
			editor.ClickMnuSave(null, null);
			// After the save, the edit entry stays checked while the add entry is not.
			Assert.True(CoreUi.Menu(frm.Menu, txt.getText("mnuAdxInstallEdit")).Checked);
			Assert.False(CoreUi.Menu(frm.Menu, txt.getText("mnuNewAdxAdmin")).Checked);
			Assert.Contains("edited", File.ReadAllText(install));

			CoreUi.Menu(frm.Menu, txt.getText("mnuAdxTmpEdit")).PerformClick();
			DirectoryFileViewer viewer = (DirectoryFileViewer) CoreUi.Pane(frm);
			Assert.NotNull(CoreUi.Find<ListView>(viewer, "listView1").FindItemWithText("old.log"));

			string box = null;
			// The handler must be registered before the click, because the purge shows a modal box
			// that would block; it records the box's text and closes it.
			CoreUi.OnModal("MessageBoxForm", f => { box = CoreUi.Text(f); f.Close(); });
			CoreUi.Menu(frm.Menu, txt.getText("mnuAdxTmpReset")).PerformClick();
			Assert.False(File.Exists(Path.Combine(TestHost.AdxDir, "tmp/old.log")));
			Assert.Equal(txt.getText("msgDelFilesOk"), box);

			tree.SelectedNode = CoreUi.Node(tree.Nodes, "gone.invalid");
			CoreUi.Menu(frm.Menu, txt.getText("mnuSupprAdxAdmin")).PerformClick();
			Assert.Null(CoreUi.Node(tree.Nodes, "gone.invalid"));
			// Deleting the node also removes the account from adxaccounts.xml under the config
			// home.
			Assert.DoesNotContain("gone.invalid", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "adxaccounts.xml")));

			// add: the host asked first, then its account, checked against the host
			string host = System.Environment.MachineName;
			// Both modal handlers are queued before the click: first the host form is filled with
			// this machine's name, then the account form with the test host's credentials.
			CoreUi.OnModal("Form", f => { foreach (Control c in f.Controls) if (c is TextBox) c.Text = host; f.AcceptButton.PerformClick(); });
			CoreUi.OnModal("AdxAccountForm", f => { CoreUi.Find<TextBox>(f, "userTextBox").Text = TestHost.User; CoreUi.Find<TextBox>(f, "pwdTextBox").Text = TestHost.Password; CoreUi.Find<Button>(f, "btOk").PerformClick(); });
			CoreUi.Menu(frm.Menu, txt.getText("mnuNewAdxAdmin")).PerformClick();
			// The new node is named by the full host name that Serveur.getFullHostName gives, not
			// by the short machine name.
			Assert.NotNull(CoreUi.Node(tree.Nodes, Serveur.getFullHostName(host, cfg)));

			// the report servers' branch (position 30, before this module's 70): its menu replaces this module's
			string reportMenu = tree.Nodes[0].Text, adxMenu = tree.Nodes[1].Text;
			// With the report branch selected, this module's menu is gone and the report module's
			// menu is shown.
			tree.SelectedNode = tree.Nodes[0];
			Assert.Null(CoreUi.Menu(frm.Menu, adxMenu));
			Assert.NotNull(CoreUi.Menu(frm.Menu, reportMenu));
		}
	}
}
