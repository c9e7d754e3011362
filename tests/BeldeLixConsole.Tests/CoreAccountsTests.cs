using System.IO;
using System.Windows.Forms;
using BeldeLix.Console.AdxScreens;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Components;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class CoreAccountsTests
	{
		public CoreAccountsTests() { TestHost.Init(); }

		/// <summary>
		/// Returns null when no row shows pHost; callers read ImageIndex directly, so they rely on
		/// the row being present.
		/// </summary>
		private static ListViewItem row(ListView pList, string pHost)
		{
			foreach (ListViewItem item in pList.Items) if (item.Text == pHost) return item;
			return null;
		}

		[Fact]
		public void ImportCheckEditDeleteSaveExport()
		{
			Config cfg = Config.getConfig();
			CVirtualConsole console = new CVirtualConsole();
			ServeurProvider.init(console);
			string import = Path.Combine(TestHost.Root, "import.xml");
			// The imported passwords are plain text without the CRYPT: prefix, and loadFile is
			// expected to accept them.
			File.WriteAllText(import, "<accounts><adxd><server>127.0.0.1</server><port>1818</port><user>" + TestHost.User
				+ "</user><passwd>bad</passwd></adxd><adxd><server>nohost.invalid</server><port>1818</port><user>x</user><passwd>y</passwd></adxd></accounts>");
			Assert.True(ServeurProvider.loadFile(import, cfg));

			AdxAdminsPanel panel = new AdxAdminsPanel(console, cfg);
			Form host = new Form();
			host.Controls.Add(panel);
			host.Show();
			panel.launch();
			ListView list = (ListView) panel.ResultPane.Controls[0];
			// WaitFor pumps messages for at most 30 seconds and returns quietly on timeout, so the
			// asserts below are what make a timeout fail.
			CoreUi.WaitFor(() => row(list, "nohost.invalid").ImageIndex == (int) StatusImage.STA_KO && row(list, "127.0.0.1").ImageIndex == (int) StatusImage.STA_EXCLAM);
			Assert.Equal((int) StatusImage.STA_KO, row(list, "nohost.invalid").ImageIndex);
			Assert.Equal((int) StatusImage.STA_EXCLAM, row(list, "127.0.0.1").ImageIndex);

			// the account dialog: the right password, then OK (it closes only when the host accepts it)
			CoreUi.OnModal("AdxAccountForm", f => { CoreUi.Find<TextBox>(f, "pwdTextBox").Text = TestHost.Password; CoreUi.Find<Button>(f, "btOk").PerformClick(); });
			panel.editItem(row(list, "127.0.0.1"));
			CoreUi.WaitFor(() => row(list, "127.0.0.1").ImageIndex == (int) StatusImage.STA_OK);
			Assert.Equal((int) StatusImage.STA_OK, row(list, "127.0.0.1").ImageIndex);

			panel.delItem(row(list, "nohost.invalid"));
			panel.saveAdxAdminsAccounts();
			string saved = File.ReadAllText(Path.Combine(Config.CONFIGHOME, "adxaccounts.xml"));
			Assert.Contains("<server>127.0.0.1</server>", saved);
			Assert.DoesNotContain("nohost.invalid", saved);
			string export = Path.Combine(TestHost.Root, "export.xml");
			Assert.True(ServeurProvider.saveFile(export, cfg));
			// The export writes passwords crypted even though they were imported in clear.
			Assert.Contains("<passwd>CRYPT:", File.ReadAllText(export));
			Assert.True(panel.release());
			host.Close();
		}
	}
}
