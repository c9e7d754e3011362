using System;
using System.Windows.Forms;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Solution.Forms.Components
{
	/// <summary>
	/// Page choosing the source of a folder copy: a solution of the console, or a V13 host (bV130).
	/// </summary>
	public class WizardFrameSolVer : WizardFrameBase
	{
		private RadioButton radioSol = new RadioButton();
		private RadioButton radioV130 = new RadioButton();

		public WizardFrameSolVer(SolutionCtrl psolutionCtrl, Config pConfig) : base(psolutionCtrl, pConfig)
		{
			radioSol.Text = _txtHelper.getText("radSolFromConsole");
			radioV130.Text = _txtHelper.getText("radSolV130");
			radioSol.Location = new System.Drawing.Point(16, 16);
			radioV130.Location = new System.Drawing.Point(16, 48);
			radioSol.Width = radioV130.Width = 430;
			radioSol.Checked = true;
			panel1.Controls.Add(radioSol);
			panel1.Controls.Add(radioV130);
		}

		/// <summary>True when the source is a V13 host.</summary>
		public bool bV130
		{
			get { return radioV130.Checked; }
		}
	}
}
