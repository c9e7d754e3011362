#region using

using System;
using System.Drawing;
using System.Windows.Forms;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons.ResultPanes;

#endregion

namespace BeldeLix.Console.Solution.ResultPanes
{
	/// <summary>
	/// Base of the solution panels: the solution shown, the module, its scope pane and controler.
	/// </summary>
	public class SolutionPanelBase : ResultPanelBase
	{
		#region Attributs

		/// <summary>Solution shown by the panel.</summary>
		protected IAdxSolution _adxSolution = null;

		/// <summary>Module solution.</summary>
		protected ModuleSolution _modSolution = null;

		/// <summary>Module solution (as IModule).</summary>
		protected IModule _module = null;

		/// <summary>Scope pane.</summary>
		protected SolutionScopePane _solutionScopePane = null;

		/// <summary>Controler solution.</summary>
		protected SolutionCtrl _solutionCtrl = null;

		#endregion

		/// <summary>Constructeur pour le designer</summary>
		public SolutionPanelBase() : base()
		{}

		/// <summary>
		/// Constructeur
		/// </summary>
		/// <param name="pmodSolution">Module solution</param>
		/// <param name="padxSol">Solution</param>
		/// <param name="pConfig">config</param>
		public SolutionPanelBase(ModuleSolution pmodSolution, IAdxSolution padxSol, Config pConfig) : base(pmodSolution, pConfig)
		{
			_adxSolution = padxSol;
			_modSolution = pmodSolution;
			_module = pmodSolution;
			_solutionScopePane = (SolutionScopePane)pmodSolution.ModuleScopePane;
			_solutionCtrl = _solutionScopePane.SolutionCtrl;

			label1.Text = _adxSolution.Name;
			label2.Text = _adxSolution.Label;

			_solutionCtrl.updateModuleMenuAndToolBar(ScreenType);
		}

		/// <summary>
		/// Derived panels override this to give their own screen type; it selects the menu and
		/// toolbar state in the constructor and in release().
		/// </summary>
		protected virtual SolutionScreenType ScreenType
		{ get { return SolutionScreenType.SOLUTION; } }

		/// <summary>
		/// Appeler par IExtendControlResult /moduleResult pour la destruction du module
		/// </summary>
		public override bool release()
		{
			if (_bHasModif)
			{
				if (MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"),
					this._txtHelper.getText("titConfirmAsk"),
					MessageBoxButtons.YesNo,
					MessageBoxIcon.Question) == DialogResult.Yes)
					return true;
				_solutionCtrl.updateModuleMenuAndToolBar(ScreenType);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Reloads the solutions and the tree, and reopens the pushed view.
		/// </summary>
		protected void refreshSolution()
		{
			_solutionScopePane.RefreshSolution(this, EventArgs.Empty);
		}
	}
}
