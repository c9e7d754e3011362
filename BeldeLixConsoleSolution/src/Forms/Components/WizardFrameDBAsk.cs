using System;
using System.Windows.Forms;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Solution.Forms.Components
{
	/// <summary>
	/// Page asking whether the database is a component of a host (radioBaseNorm) or is described by hand.
	/// </summary>
	public class WizardFrameDBAsk : WizardFrameBase
	{
		public RadioButton radioBaseNorm = new RadioButton();
		public RadioButton radioBaseManual = new RadioButton();

		public WizardFrameDBAsk(SolutionCtrl psolutionCtrl, Config pConfig) : base(psolutionCtrl, pConfig)
		{
			radioBaseNorm.Text = _txtHelper.getText("radDBFromHost");
			radioBaseManual.Text = _txtHelper.getText("radDBManual");
			radioBaseNorm.Location = new System.Drawing.Point(16, 16);
			radioBaseManual.Location = new System.Drawing.Point(16, 48);
			radioBaseNorm.Width = radioBaseManual.Width = 430;
			radioBaseNorm.Checked = true;
			panel1.Controls.Add(radioBaseNorm);
			panel1.Controls.Add(radioBaseManual);
		}
	}
}
