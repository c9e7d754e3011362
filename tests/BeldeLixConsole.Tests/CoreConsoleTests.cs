using System.Windows.Forms;
using BeldeLix.Console.Components;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class CoreConsoleTests
	{
		public CoreConsoleTests() { TestHost.Init(); }

		[Fact]
		public void StartListsModulesAndQuitsFromMenu()
		{
			FrmConsole frm = new FrmConsole();
			frm.Show();
			Assert.Equal("No module found", CoreUi.Find<ListView>(frm, "lvHome").Items[0].Text);
			CoreUi.Menu(frm.Menu, ConsoleMainMenuButtons.QUIT).PerformClick();
			Assert.True(frm.IsDisposed);
		}

		[Fact]
		public void AboutVersionAndModulesPanelSplitSingle()
		{
			Assert.Equal("1.6.0", Config.getConfig().getConsoleVersion());
			FrmConsole frm = new FrmConsole();
			frm.Show();
			ComboBox chooser = CoreUi.Find<ComboBox>(frm, "cbModules");
			Assert.False(chooser.Visible);
			CoreUi.Menu(frm.Menu, ConsoleMainMenuButtons.MODULE_NOSPLIT).PerformClick();
			Assert.True(chooser.Visible && CoreUi.Menu(frm.Menu, ConsoleMainMenuButtons.MODULE_NOSPLIT).Checked);
			CoreUi.Menu(frm.Menu, ConsoleMainMenuButtons.MODULE_SPLIT).PerformClick();
			Assert.False(chooser.Visible);
			frm.Close();
		}
	}
}
