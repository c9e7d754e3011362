using System;
using System.Windows.Forms;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.Solution.Forms.Components
{
	/// <summary>
	/// Base of the wizard pages: a page body (panel1) and the solution controler, config, texts
	/// and traces the pages use.
	/// </summary>
	public class WizardFrameBase : UserControl
	{
		protected SolutionCtrl _solutionCtrl;
		protected Config _cfgConfig;
		protected IText _txtHelper;
		protected ITrace _traceHelper;
		protected Panel panel1;

		public WizardFrameBase()
		{
			this.panel1 = new Panel();
			this.panel1.Dock = DockStyle.Fill;
			this.Controls.Add(this.panel1);
			this.Size = new System.Drawing.Size(474, 281);
		}

		public WizardFrameBase(SolutionCtrl psolutionCtrl, Config pConfig) : this()
		{
			_solutionCtrl = psolutionCtrl;
			_cfgConfig = pConfig;
			_txtHelper = RessourceHelper.getText(pConfig);
			_traceHelper = pConfig.MODULETRACE;
		}

		/// <summary>Adds a label and its field on the row y of the page.</summary>
		protected void addRow(int y, string pstrLabel, Control pField)
		{
			Label lbl = new Label();
			lbl.Text = pstrLabel;
			lbl.Location = new System.Drawing.Point(16, y + 3);
			lbl.Size = new System.Drawing.Size(180, 20);
			pField.Location = new System.Drawing.Point(200, y);
			pField.Width = 250;
			panel1.Controls.Add(lbl);
			panel1.Controls.Add(pField);
		}
	}
}
