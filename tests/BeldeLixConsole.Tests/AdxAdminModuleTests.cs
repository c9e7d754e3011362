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
		public AdxAdminModuleTests() { TestHost.Init(); }

		private static TreeNode node(TreeNodeCollection pNodes, string pText)
		{
			foreach (TreeNode n in pNodes)
			{
				if (n.Text == pText) return n;
				TreeNode found = node(n.Nodes, pText);
				if (found != null) return found;
			}
			return null;
		}

		private static MenuItem menu(Menu pMenu, string pText)
		{
			foreach (MenuItem item in pMenu.MenuItems)
			{
				if (item.Text == pText) return item;
				MenuItem found = menu(item, pText);
				if (found != null) return found;
			}
			return null;
		}

		private static T pane<T>(Form pConsole) where T : Control
		{
			foreach (Control c in CoreUi.Find<Panel>(pConsole, "panWork").Controls)
			{
				if (c is T) return (T) c;
			}
			return null;
		}

		[Fact]
		public void ListsDaemonsEditsHostFilesBrowsesAndPurgesTmpDeletesAccount()
		{
			Config cfg = Config.getConfig();
			IText txt = RessourceHelper.getText(cfg);
			string modules = Path.Combine(Config.DEFAULTCONFIGHOME, "modules");
			Directory.CreateDirectory(modules);
			foreach (string dll in new[] { "BeldeLixConsoleAdxAdmin.dll", "BeldeLixConsoleReport.dll" })
				File.Copy(Path.Combine(TestHost.Out, "modules", dll), Path.Combine(modules, dll), true);
			string install = Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml");
			File.WriteAllText(install, "<install/>");
			Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "tmp"));
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "tmp/old.log"), "old");
			FrmConsole frm = null;
			try
			{
				ServeurProvider.init(new Launcher.CVirtualConsole());
				ServeurProvider.setServeur(new Serveur("localhost", "1818", TestHost.User, AdxServeur.cryptPasswd(TestHost.Password), cfg), cfg);
				ServeurProvider.setServeur(new Serveur("gone.invalid", "1818", "x", "y", cfg), cfg);
				frm = new FrmConsole();
				frm.Show();
				TreeView tree = CoreUi.Find<TreeView>(frm, "tvScope");
				Assert.NotNull(node(tree.Nodes, "gone.invalid"));
				tree.SelectedNode = node(tree.Nodes, "localhost");

				menu(frm.Menu, txt.getText("mnuAdxInstallEdit")).PerformClick();
				FileEditorPanel editor = pane<FileEditorPanel>(frm);
				CoreUi.Find<Control>(editor, "scintillaEditor").Text = "<install><!-- edited --></install>";
				editor.ClickMnuSave(null, null);
				Assert.True(menu(frm.Menu, txt.getText("mnuAdxInstallEdit")).Checked);
				Assert.False(menu(frm.Menu, txt.getText("mnuNewAdxAdmin")).Checked);
				Assert.Contains("edited", File.ReadAllText(install));

				menu(frm.Menu, txt.getText("mnuAdxTmpEdit")).PerformClick();
				DirectoryFileViewer viewer = pane<DirectoryFileViewer>(frm);
				Assert.NotNull(CoreUi.Find<ListView>(viewer, "listView1").FindItemWithText("old.log"));

				string box = null;
				CoreUi.OnModal("MessageBoxForm", f => { box = SolutionTests.Text(f); f.Close(); });
				menu(frm.Menu, txt.getText("mnuAdxTmpReset")).PerformClick();
				Assert.False(File.Exists(Path.Combine(TestHost.AdxDir, "tmp/old.log")));
				Assert.Equal(txt.getText("msgDelFilesOk"), box);

				tree.SelectedNode = node(tree.Nodes, "gone.invalid");
				menu(frm.Menu, txt.getText("mnuSupprAdxAdmin")).PerformClick();
				Assert.Null(node(tree.Nodes, "gone.invalid"));
				Assert.DoesNotContain("gone.invalid", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "adxaccounts.xml")));

				// add: the host asked first, then its account, checked against the host
				string host = System.Environment.MachineName;
				CoreUi.OnModal("Form", f => { foreach (Control c in f.Controls) if (c is TextBox) c.Text = host; f.AcceptButton.PerformClick(); });
				CoreUi.OnModal("AdxAccountForm", f => { CoreUi.Find<TextBox>(f, "userTextBox").Text = TestHost.User; CoreUi.Find<TextBox>(f, "pwdTextBox").Text = TestHost.Password; CoreUi.Find<Button>(f, "btOk").PerformClick(); });
				menu(frm.Menu, txt.getText("mnuNewAdxAdmin")).PerformClick();
				Assert.NotNull(node(tree.Nodes, Serveur.getFullHostName(host, cfg)));

				// the report servers' branch (position 30, before this module's 70): its menu replaces this module's
				string reportMenu = tree.Nodes[0].Text, adxMenu = tree.Nodes[1].Text;
				tree.SelectedNode = tree.Nodes[0];
				Assert.Null(menu(frm.Menu, adxMenu));
				Assert.NotNull(menu(frm.Menu, reportMenu));
			}
			finally
			{
				if (frm != null) frm.Close();
				foreach (string dll in Directory.GetFiles(modules, "*.dll")) File.Delete(dll);
			}
		}
	}
}
