/*
 * Shows a modal dialog that lists solutions as sorted rows (name, label, server, each with a
 * product icon) and returns the row the user picks. The constructor builds the list and the button
 * panel, then fills the rows through chargeSolutions, which a derived form may override. Each row
 * keeps its solution in Tag, and SelectedSol reads it from there. OK or a double click closes the
 * dialog with OK only when a row is selected. A null list gives an empty dialog.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;

namespace BeldeLix.Console.ModulesCommons.Forms
{
	/// <summary>
	/// Picks one solution of a list (the console's solutions).
	/// </summary>
	public class FrmLstSol : Form
	{
		protected Config _cfgConfig;
		protected IText _txtHelper;
		protected ListView listView1;
		private Button btnOk;
		private Button btnCancel;

		public FrmLstSol(CAdxSolutionList plstSols, Config pConfig)
		{
			_cfgConfig = pConfig;
			_txtHelper = RessourceHelper.getText(pConfig);

			listView1 = new ListView();
			listView1.Dock = DockStyle.Fill;
			listView1.View = View.Details;
			listView1.FullRowSelect = true;
			listView1.MultiSelect = false;
			// With HideSelection off, the chosen row stays highlighted while focus is on the
			// buttons.
			listView1.HideSelection = false;
			listView1.Sorting = SortOrder.Ascending;
			// chargeSolutions fills this list, one image per solution, and uses the index that Add
			// returns as the row's image index.
			listView1.SmallImageList = new ImageList();
			listView1.Columns.Add(_txtHelper.getText("hdrName"), 120, HorizontalAlignment.Left);
			listView1.Columns.Add(_txtHelper.getText("hdrLabel"), 200, HorizontalAlignment.Left);
			listView1.Columns.Add(_txtHelper.getText("hdrServer"), 120, HorizontalAlignment.Left);
			// A double click goes through the OK handler, so it also needs a selected row.
			listView1.DoubleClick += new EventHandler(btnOk_Click);

			Panel panelButtons = new Panel();
			panelButtons.Dock = DockStyle.Bottom;
			panelButtons.Height = 40;
			btnOk = new Button();
			btnOk.SetBounds(270, 8, 80, 24);
			btnOk.Text = _txtHelper.getText("btnOk");
			btnOk.Click += new EventHandler(btnOk_Click);
			btnCancel = new Button();
			btnCancel.SetBounds(360, 8, 80, 24);
			btnCancel.Text = _txtHelper.getText("btnCancel");
			// This DialogResult closes the modal form as Cancel without a handler, and
			// CancelButton below maps Escape to the same button.
			btnCancel.DialogResult = DialogResult.Cancel;
			panelButtons.Controls.AddRange(new Control[] { btnOk, btnCancel });

			Text = _txtHelper.getText("titSolutionChoice");
			ClientSize = new Size(460, 300);
			StartPosition = FormStartPosition.CenterParent;
			CancelButton = btnCancel;
			Controls.Add(listView1);
			Controls.Add(panelButtons);

			// A null solution list becomes an empty collection, so chargeSolutions always gets
			// something it can enumerate.
			chargeSolutions(plstSols == null ? (ICollection) new ArrayList() : plstSols.Values);
		}

		/// <summary>
		/// The solution chosen.
		/// </summary>
		public IAdxSolution SelectedSol
		{
			get { return listView1.SelectedItems.Count > 0 ? (IAdxSolution) listView1.SelectedItems[0].Tag : null; }
		}

		/// <summary>
		/// One row a solution: name, label, server.
		/// </summary>
		protected virtual void chargeSolutions(ICollection pLstSol)
		{
			foreach (IAdxSolution sol in pLstSol)
			{
				int imgIndex = listView1.SmallImageList.Images.Add(ModuleCtrl.getProductIcon(sol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
				ListViewItem item = new ListViewItem(new string[] { sol.Name, sol.Label, sol.Server }, imgIndex);
				item.Tag = sol;
				listView1.Items.Add(item);
			}
			// Rows are sorted ascending by their first column, the solution name.
			listView1.Sort();
		}

		private void btnOk_Click(object sender, EventArgs e)
		{
			if (SelectedSol != null)
			{
				// Setting DialogResult closes the modal form. With no selected row the click does
				// nothing and the dialog stays open.
				DialogResult = DialogResult.OK;
			}
		}
	}
}
