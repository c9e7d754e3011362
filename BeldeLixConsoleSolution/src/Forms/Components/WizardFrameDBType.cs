/*
 * Lays out a page for describing a database by hand, one labelled row per field through addRow,
 * with rows 28 pixels apart. The type list drives the version list through its change handler. The
 * platform list starts on the platform passed in when that platform is one of its values.
 */
using System;
using System.Windows.Forms;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Solution.Forms.Components
{
	/// <summary>
	/// Page describing a database by hand: server, type, platform, version, software and data paths.
	/// </summary>
	public class WizardFrameDBType : WizardFrameBase
	{
		public TextBox tbServer = new TextBox();
		public ComboBox cbTypeDB = new ComboBox();
		public ComboBox cbTypeOS = new ComboBox();
		public ComboBox cbDBVer = new ComboBox();
		public TextBox tbSGBD = new TextBox();
		public TextBox tbDatabase = new TextBox();

		/// <summary>
		/// The application version and the current platform give the proposed values.
		/// </summary>
		public WizardFrameDBType(string pstrAppVersion, string pstrPlatform, SolutionCtrl psolutionCtrl, Config pConfig)
			: base(psolutionCtrl, pConfig)
		{
			cbTypeDB.DropDownStyle = cbTypeOS.DropDownStyle = cbDBVer.DropDownStyle = ComboBoxStyle.DropDownList;
			cbTypeDB.Items.AddRange(new object[] { "ORACLE", "SQLSERVER" });
			cbTypeOS.Items.AddRange(new object[] { ConfigCST.CST_UNIX, ConfigCST.CST_WIN32, ConfigCST.CST_WIN64 });
			// The handler is attached before SelectedIndex is set, so that assignment already
			// fills the versions: ORACLE gives 9i to 11g, with 11g selected as the last item.
			cbTypeDB.SelectedIndexChanged += new EventHandler(cbTypeDB_SelectedIndexChanged);
			cbTypeDB.SelectedIndex = 0;
			cbTypeOS.SelectedItem = pstrPlatform;
			// Setting SelectedItem to an unlisted platform leaves the index at -1, so the first
			// platform is used instead.
			if (cbTypeOS.SelectedIndex < 0)
				cbTypeOS.SelectedIndex = 0;
			addRow(16, _txtHelper.getText("lblServerName"), tbServer);
			addRow(44, _txtHelper.getText("lblDBType"), cbTypeDB);
			addRow(72, _txtHelper.getText("lblDBPlatform"), cbTypeOS);
			addRow(100, _txtHelper.getText("lblDBVersion"), cbDBVer);
			addRow(128, _txtHelper.getText("lblSGBDPath"), tbSGBD);
			addRow(156, _txtHelper.getText("lblDataBaseFilesPath"), tbDatabase);
		}

		private void cbTypeDB_SelectedIndexChanged(object sender, EventArgs e)
		{
			cbDBVer.Items.Clear();
			if (cbTypeDB.Text == "ORACLE")
				cbDBVer.Items.AddRange(new object[] { "9i", "10g", "11gR1", "11g" });
			else
				cbDBVer.Items.AddRange(new object[] { "2000", "2005", "2008" });
			cbDBVer.SelectedIndex = cbDBVer.Items.Count - 1;
		}
	}
}
