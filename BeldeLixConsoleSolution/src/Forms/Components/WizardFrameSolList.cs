/*
 * Fills a single-selection details list with each solution the module solution holds. Each row
 * shows the name, label and server, with the icon of the solution's product type. SelectedSol
 * hands back the row chosen.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Solution.Forms.Components
{
	/// <summary>
	/// Page listing the solutions of the console: name, label, server.
	/// </summary>
	public class WizardFrameSolList : WizardFrameBase
	{
		private ListView listView1 = new ListView();

		public WizardFrameSolList(SolutionCtrl psolutionCtrl, Config pConfig) : base(psolutionCtrl, pConfig)
		{
			listView1.Dock = DockStyle.Fill;
			listView1.View = View.Details;
			listView1.FullRowSelect = true;
			listView1.MultiSelect = false;
			listView1.HideSelection = false;
			// Each solution's icon is added to this list, and the index that Images.Add returns is
			// given to its row, so rows and icons stay paired in loop order.
			listView1.SmallImageList = new ImageList();
			listView1.Columns.Add(_txtHelper.getText("hdrName"), 120, HorizontalAlignment.Left);
			listView1.Columns.Add(_txtHelper.getText("hdrLabel"), 200, HorizontalAlignment.Left);
			listView1.Columns.Add(_txtHelper.getText("hdrServer"), 120, HorizontalAlignment.Left);
			panel1.Controls.Add(listView1);
			foreach (IAdxSolution sol in _solutionCtrl.ModuleSolution.getSolutionList().Values)
			{
				int imgIndex = listView1.SmallImageList.Images.Add(ModuleCtrl.getProductIcon(sol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
				ListViewItem item = new ListViewItem(new string[] { sol.Name, sol.Label, sol.Server }, imgIndex);
				// The Tag keeps the solution so SelectedSol can return it without a lookup.
				item.Tag = sol;
				listView1.Items.Add(item);
			}
		}

		/// <summary>The solution chosen, or null.</summary>
		public IAdxSolution SelectedSol
		{
			get { return listView1.SelectedItems.Count > 0 ? (IAdxSolution) listView1.SelectedItems[0].Tag : null; }
		}
	}
}
