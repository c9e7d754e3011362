/*
 * Builds a dialog with one radio button per choice passed in, stacked 28 pixels apart, and sizes
 * the buttons and the window from the count. getValue turns the checked button back into a number
 * counted from 1.
 */
using System;
using System.Windows.Forms;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;

namespace BeldeLix.Console.Solution.Forms
{
	/// <summary>
	/// Asks which database configuration to run: one choice a line; getValue gives its number (1 for the first).
	/// </summary>
	public class Frm_AskDatabase : Form
	{
		private RadioButton[] _radios;

		public Frm_AskDatabase(string[] pstrChoices, Config pConfig)
		{
			IText txt = RessourceHelper.getText(pConfig);
			Text = txt.getText("titDatabaseConfiguration");
			_radios = new RadioButton[pstrChoices.Length];
			for (int i = 0; i < pstrChoices.Length; i++)
			{
				_radios[i] = new RadioButton();
				_radios[i].Text = pstrChoices[i];
				_radios[i].SetBounds(16, 16 + i * 28, 360, 24);
				Controls.Add(_radios[i]);
			}
			_radios[pstrChoices.Length - 1].Checked = true;
			Button btnOk = new Button();
			btnOk.Text = txt.getText("btnOk");
			btnOk.DialogResult = DialogResult.OK;
			// Buttons sit below the last radio: with three choices they are at y 108, and the
			// window is 64 + 84 = 148 pixels high.
			btnOk.SetBounds(200, 24 + pstrChoices.Length * 28, 80, 24);
			Button btnCancel = new Button();
			btnCancel.Text = txt.getText("btnCancel");
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.SetBounds(290, 24 + pstrChoices.Length * 28, 80, 24);
			Controls.Add(btnOk);
			Controls.Add(btnCancel);
			AcceptButton = btnOk;
			CancelButton = btnCancel;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new System.Drawing.Size(390, 64 + pstrChoices.Length * 28);
		}

		/// <summary>Number of the choice made, from 1.</summary>
		public int getValue()
		{
			// The radios share one parent, so at most one is checked. If the second one is checked
			// this returns 2, and 0 comes back only if none is checked.
			for (int i = 0; i < _radios.Length; i++)
				if (_radios[i].Checked)
					return i + 1;
			return 0;
		}
	}
}
