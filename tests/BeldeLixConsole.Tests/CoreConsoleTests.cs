/*
 * Drives the main console window. Started with no module assemblies, the home list shows No module
 * found and QUIT disposes the form. Started with two modules, the split and no-split menu entries
 * show and hide the module chooser. Choosing a module puts its first menu second on the menu bar,
 * in place of the one chosen before.
 */
using System.Linq;
using System.Windows.Forms;
using BeldeLix.Console.Components;
using BeldeLix.Console.Modules;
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
			// Start copies both module assemblies into the modules folder; the returned report
			// module itself is not needed here.
			FrmConsole frm = CoreUi.Start(out Report.ModuleReportServer _, typeof(Webserver.ModuleWebServer));
			IModule[] modules = CoreUi.Find<ListView>(frm, "lvHome").Items.Cast<ListViewItem>().Select(i => (IModule) i.Tag).ToArray();
			ComboBox chooser = CoreUi.Find<ComboBox>(frm, "cbModules");
			Assert.False(chooser.Visible);
			CoreUi.Menu(frm.Menu, ConsoleMainMenuButtons.MODULE_NOSPLIT).PerformClick();
			Assert.True(chooser.Visible && CoreUi.Menu(frm.Menu, ConsoleMainMenuButtons.MODULE_NOSPLIT).Checked);
			// the module chosen brings its menu onto the bar, in place of the one chosen before
			IModule module = null, former = null;
			// Two modules are loaded, so after the loop former holds the module chosen before the
			// last one.
			for (int i = chooser.Items.Count - 1; i >= 0; i--)
			{
				former = module;
				chooser.SelectedIndex = i;
				module = modules.First(m => m.ModuleText == chooser.Text);
				// Index 1 is where the chosen module's first menu appears on the bar.
				Assert.Equal(module.ModuleMenu[0].Text, frm.Menu.MenuItems[1].Text);
			}
			Assert.Null(CoreUi.Menu(frm.Menu, former.ModuleMenu[0].Text));
			CoreUi.Menu(frm.Menu, ConsoleMainMenuButtons.MODULE_SPLIT).PerformClick();
			Assert.False(chooser.Visible);
			CoreUi.Close();
		}
	}
}
