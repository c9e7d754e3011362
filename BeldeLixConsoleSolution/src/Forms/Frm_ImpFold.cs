/*
 * Import dialog with a top panel holding the folder, save folder and history folder fields (upper
 * case) plus a no-data box. The import page of WizardFrameTypImp fills the middle, and OK and
 * Cancel sit at the bottom. OK closes the dialog only once the folder and save folder are filled
 * in. The Str and B properties then read the entries back for the caller: folder names come back
 * trimmed, and the page's fields are passed through as typed.
 */
using System;
using System.Windows.Forms;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Solution.Forms.Components;

namespace BeldeLix.Console.Solution.Forms
{
	/// <summary>
	/// Asks what the folder import needs: the folder, its save folder, a history folder, and the
	/// import page (sizes, file groups, account, reference and copy folders).
	/// </summary>
	public class Frm_ImpFold : Form
	{
		private IText _txtHelper;
		private TextBox tbFolder = new TextBox();
		private TextBox tbSvg = new TextBox();
		private TextBox tbHisto = new TextBox();
		private CheckBox cbNoData = new CheckBox();
		private WizardFrameTypImp frameImp;

		public Frm_ImpFold(IAdxSolution padxSol, SolutionCtrl psolutionCtrl, IConsole pConsole, Config pConfig)
		{
			_txtHelper = RessourceHelper.getText(pConfig);
			Text = _txtHelper.getText("titImpDossiers");
			tbFolder.CharacterCasing = tbSvg.CharacterCasing = tbHisto.CharacterCasing = CharacterCasing.Upper;
			Panel top = new Panel();
			top.Dock = DockStyle.Top;
			top.Height = 120;
			addRow(top, 8, _txtHelper.getText("lblFolderImport"), tbFolder);
			addRow(top, 34, _txtHelper.getText("lblFolderSvg"), tbSvg);
			addRow(top, 60, _txtHelper.getText("lblFolderHisto"), tbHisto);
			cbNoData.Text = _txtHelper.getText("chkNoData");
			addRow(top, 86, "", cbNoData);
			// The solution is both the page's destination and, on the next lines, its source. The
			// source setter reads the destination's database type, so it must follow construction,
			// and file groups are offered only for SQLSERVER.
			frameImp = new WizardFrameTypImp(padxSol, psolutionCtrl, pConfig);
			frameImp.Dock = DockStyle.Fill;
			frameImp.AdxSolSrc = padxSol;
			// Renaming is turned off here, and since the box is disabled, its handler cannot
			// enable the new name field again.
			frameImp.checkBox9.Enabled = false;
			frameImp.textBox9.Enabled = false;
			Panel panelButtons = new Panel();
			panelButtons.Dock = DockStyle.Bottom;
			panelButtons.Height = 40;
			Button btnOk = new Button();
			btnOk.Text = _txtHelper.getText("btnOk");
			btnOk.SetBounds(300, 8, 80, 24);
			// OK has no DialogResult of its own; btnOk_Click sets it only after the check, so the
			// dialog stays open when a name is missing.
			btnOk.Click += new EventHandler(btnOk_Click);
			Button btnCancel = new Button();
			btnCancel.Text = _txtHelper.getText("btnCancel");
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.SetBounds(390, 8, 80, 24);
			panelButtons.Controls.AddRange(new Control[] { btnOk, btnCancel });
			Controls.Add(frameImp);
			Controls.Add(top);
			Controls.Add(panelButtons);
			AcceptButton = btnOk;
			CancelButton = btnCancel;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new System.Drawing.Size(480, 440);
		}

		private static void addRow(Panel p, int y, string pstrLabel, Control pField)
		{
			Label lbl = new Label();
			lbl.Text = pstrLabel;
			lbl.SetBounds(16, y + 3, 180, 20);
			pField.SetBounds(200, y, 250, 20);
			p.Controls.Add(lbl);
			p.Controls.Add(pField);
		}

		/// <summary>The folder and its save folder are needed.</summary>
		private void btnOk_Click(object sender, EventArgs e)
		{
			// Trim makes a name made only of spaces count as empty; the history folder may stay
			// blank.
			if (tbFolder.Text.Trim() == "" || tbSvg.Text.Trim() == "")
			{
				MessageBox.Show(_txtHelper.getText("errFolderNameRequire"), Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			DialogResult = DialogResult.OK;
		}

		public bool BNoData { get { return cbNoData.Checked; } }
		public string StrHisto { get { return tbHisto.Text.Trim(); } }
		public string StrFldImport { get { return tbFolder.Text.Trim(); } }
		public string StrFldSvg { get { return tbSvg.Text.Trim(); } }
		public string StrImpV130 { get { return "False"; } }
		public string StrSizDat { get { return frameImp.textBox1.Text; } }
		public string StrSizIdx { get { return frameImp.textBox2.Text; } }
		/// <summary>
		/// File groups map to "2" when checked and to "1" otherwise.
		/// </summary>
		public string StrSqlOtherFileGrp { get { return frameImp.checkBox1.Checked ? "2" : "1"; } }
		public string StrAdxUser { get { return frameImp.textBox5.Text; } }
		public string StrAdxPwd { get { return frameImp.textBox4.Text; } }
		public string StrDosRef { get { return frameImp.comboBox33.Text; } }
		public string StrDosCop { get { return frameImp.comboBox43.Text; } }
	}
}
