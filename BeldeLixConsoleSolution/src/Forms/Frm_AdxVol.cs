/*
 * Dialog showing an editable text box over a bar with OK and Cancel buttons. The caller sets
 * AdxVolumeText before showing the dialog and reads it back when it closes with OK.
 */
using System;
using System.Windows.Forms;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;

namespace BeldeLix.Console.Solution.Forms
{
	/// <summary>
	/// Edits the text of a runtime's adxvolumes file.
	/// </summary>
	public class Frm_AdxVol : Form
	{
		private TextBox textBox1 = new TextBox();

		public Frm_AdxVol(IAdxSolution padxSol, SolutionCtrl psolutionCtrl, Config pConfig)
		{
			IText txt = RessourceHelper.getText(pConfig);
			Text = txt.getText("titDlgAdxvolumes") + " - " + padxSol.Name;
			textBox1.Multiline = true;
			textBox1.ScrollBars = ScrollBars.Both;
			// No wrapping and both scroll bars keep each line of the file on one screen line.
			textBox1.WordWrap = false;
			textBox1.Dock = DockStyle.Fill;
			Panel panelButtons = new Panel();
			panelButtons.Dock = DockStyle.Bottom;
			panelButtons.Height = 40;
			Button btnOk = new Button();
			btnOk.Text = txt.getText("btnOk");
			btnOk.DialogResult = DialogResult.OK;
			btnOk.SetBounds(300, 8, 80, 24);
			Button btnCancel = new Button();
			btnCancel.Text = txt.getText("btnCancel");
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.SetBounds(390, 8, 80, 24);
			panelButtons.Controls.AddRange(new Control[] { btnOk, btnCancel });
			// The text box is added before the button panel, so the panel docks to the bottom
			// first and the box fills only the space above it.
			Controls.Add(textBox1);
			Controls.Add(panelButtons);
			CancelButton = btnCancel;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new System.Drawing.Size(480, 300);
		}

		/// <summary>Text of the adxvolumes file.</summary>
		public string AdxVolumeText
		{
			get { return textBox1.Text; }
			set { textBox1.Text = value; }
		}
	}
}
