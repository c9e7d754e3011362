using System;
using System.Windows.Forms;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Solution.Forms.Components
{
	/// <summary>
	/// Page giving the name, label and comment of a solution (new solution wizard, properties panel).
	/// </summary>
	public class WizardFrameNewSol : WizardFrameBase
	{
		public TextBox txtName = new TextBox();
		public TextBox txtLabel = new TextBox();
		public TextBox txtComment = new TextBox();

		/// <summary>Existing solution: its name, label and comment.</summary>
		public WizardFrameNewSol(string pstrName, string pstrLabel, string pstrComment, SolutionCtrl psolutionCtrl, Config pConfig)
			: base(psolutionCtrl, pConfig)
		{
			init();
			txtName.Text = pstrName;
			txtLabel.Text = pstrLabel;
			txtComment.Text = pstrComment;
		}

		/// <summary>New solution on an application: its name, and a label made of the application's infos.</summary>
		public WizardFrameNewSol(string pstrName, string pstrAppInfos, SolutionCtrl psolutionCtrl, Config pConfig)
			: base(psolutionCtrl, pConfig)
		{
			init();
			txtName.Text = pstrName;
			txtLabel.Text = pstrAppInfos;
		}

		private void init()
		{
			txtName.Name = "txtName";
			txtLabel.Name = "txtLabel";
			txtComment.Name = "txtComment";
			txtName.MaxLength = 20;
			txtName.CharacterCasing = CharacterCasing.Upper;
			txtComment.Multiline = true;
			txtComment.Height = 80;
			addRow(16, _txtHelper.getText("lblSolutionName"), txtName);
			addRow(48, _txtHelper.getText("lblSolutionLabel"), txtLabel);
			addRow(80, _txtHelper.getText("lblSolutionComment"), txtComment);
		}
	}
}
