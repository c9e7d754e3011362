/*
 * Drives the settings panel's global tab, whose Tag is a DataTable of key and value rows. Changing
 * the port row and saving writes 1819 to config.xml and keeps the config home constant. A later
 * change confirmed away by Cancel leaves the file as it was. A refresh keeps the same number of
 * rows even with an extra key that has no config. prefix.
 */
using System.Data;
using System.IO;
using System.Windows.Forms;
using BeldeLix.Console.AdxScreens;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class CoreSettingsTests
	{
		public CoreSettingsTests() { TestHost.Init(); }

		/// <summary>
		/// Column 0 holds the full key and column 1 its value; only the adxd port row changes.
		/// </summary>
		private static void setPort(DataTable pTable, string pValue)
		{
			foreach (DataRow row in pTable.Rows)
				if ((string) row[0] == "config.global.adxd.port") row[1] = pValue;
		}

		[Fact]
		public void SaveWritesTheChangedValueAndCancelLeavesTheFile()
		{
			Config cfg = Config.getConfig();
			AdxConfigPanel panel = new AdxConfigPanel(new CVirtualConsole(), cfg);
			((IModuleResultPane) panel).load();
			TabControl tabs = CoreUi.Find<TabControl>(panel, "tabControl1");
			tabs.SelectedTab = tabs.TabPages["global"];
			DataTable keys = (DataTable) tabs.SelectedTab.Tag;
			string file = Path.Combine(Config.CONFIGHOME, "config.xml");

			setPort(keys, "1819");
			// The menu handler is called directly, with no sender or event arguments.
			panel.ClickMnuSave(null, null);
			Assert.Contains("<port>1819</port>", File.ReadAllText(file));
			// constants are not in the grid: saving must keep them (the accounts file lives there)
			Assert.Equal(Config.CONFIGHOME, cfg.getValue(ConfigCST.CST_CONFIG_HOME_KEY));

			setPort(keys, "1900");
			// The Yes answer is armed before Cancel opens its confirmation box.
			CoreUi.OnModal("MessageBoxForm", f => f.DialogResult = DialogResult.Yes);
			panel.ClickMnuCancel(null, null);
			Assert.Contains("<port>1819</port>", File.ReadAllText(file));

			// a refresh of the default configuration reloads every key it showed, one without its prefix too
			cfg.SetValue("console.width", "800");
			panel = new AdxConfigPanel(new CVirtualConsole(), cfg);
			((IModuleResultPane) panel).load();
			tabs = CoreUi.Find<TabControl>(panel, "tabControl1");
			tabs.SelectedTab = tabs.TabPages["global"];
			keys = (DataTable) tabs.SelectedTab.Tag;
			int rows = keys.Rows.Count;
			setPort(keys, "1900");
			CoreUi.OnModal("MessageBoxForm", f => f.DialogResult = DialogResult.Yes);
			panel.ClickMnuRefresh(null, null);
			cfg.delValue("console.width");
			// The refresh must reload exactly the rows the tab showed before it.
			Assert.Equal(rows, keys.Rows.Count);
		}
	}
}
