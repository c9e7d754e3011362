using System;
using System.Windows.Forms;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Solution.Forms.Components
{
	/// <summary>
	/// Page of the folder import: data and index sizes, file groups (SQL Server), the folder's
	/// account, a new folder name, and the reference and copy folders.
	/// </summary>
	public class WizardFrameTypImp : WizardFrameBase
	{
		public TextBox textBox1 = new TextBox();
		public TextBox textBox2 = new TextBox();
		public CheckBox checkBox1 = new CheckBox();
		public TextBox textBox5 = new TextBox();
		public TextBox textBox4 = new TextBox();
		public CheckBox checkBox9 = new CheckBox();
		public TextBox textBox9 = new TextBox();
		public ComboBox comboBox33 = new ComboBox();
		public ComboBox comboBox43 = new ComboBox();

		private IAdxSolution _AdxSolDest;
		private IAdxSolution _AdxSolSrc;

		/// <summary>Source solution of the folder; file groups are only for a SQL Server destination.</summary>
		public IAdxSolution AdxSolSrc
		{
			get { return _AdxSolSrc; }
			set
			{
				_AdxSolSrc = value;
				checkBox1.Enabled = _AdxSolDest.ComponentDatabase.Type == "SQLSERVER";
			}
		}

		public WizardFrameTypImp(IAdxSolution padxSolDest, SolutionCtrl psolutionCtrl, Config pConfig) : base(psolutionCtrl, pConfig)
		{
			_AdxSolDest = padxSolDest;
			textBox4.PasswordChar = '*';
			textBox9.CharacterCasing = CharacterCasing.Upper;
			checkBox1.Text = _txtHelper.getText("chkSqlFileGroups");
			checkBox9.Text = _txtHelper.getText("chkRenameFolder");
			checkBox9.CheckedChanged += new EventHandler(checkBox9_CheckedChanged);
			addRow(8, _txtHelper.getText("lblSizeData"), textBox1);
			addRow(34, _txtHelper.getText("lblSizeIndex"), textBox2);
			addRow(60, "", checkBox1);
			addRow(86, _txtHelper.getText("lblAdxUser"), textBox5);
			addRow(112, _txtHelper.getText("lblAdxPwd"), textBox4);
			addRow(138, _txtHelper.getText("lblFolderRef"), comboBox33);
			addRow(164, _txtHelper.getText("lblFolderCopy"), comboBox43);
			addRow(190, "", checkBox9);
			addRow(216, _txtHelper.getText("lblNewFolderName"), textBox9);
			textBox5.Text = "admin";
		}

		private void checkBox9_CheckedChanged(object sender, EventArgs e)
		{
			textBox9.Enabled = checkBox9.Checked;
		}
	}
}
