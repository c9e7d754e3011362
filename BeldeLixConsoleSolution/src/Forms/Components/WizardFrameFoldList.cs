/*
 * Shows a Details-mode list of folders inside a wizard panel, with seven localized columns and two
 * 16-pixel icons in the list's image list. Each Load method clears the list, and in WinForms that
 * also removes the columns, so loadTable must run right after every Clear to put the same column
 * headers back before rows are added. The solution controller fills the folder rows, either from a
 * solution object or from an XML document, while the two placeholder loaders show a single message
 * row instead. SelectedFolder and SelectedFolderHisto then read the chosen row, mapping between
 * its first and second column text.
 */
namespace BeldeLix.Console.Solution.Forms.Components {
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Windows.Forms;
	using BeldeLix.Console.Traces;
	using BeldeLix.Console.Resources.Texts;
	using System.ComponentModel;
	using BeldeLix.Console.Resources.Configuration;
	using System.Xml;
	using BeldeLix.Console.AdxComponents;
	using BeldeLix.Console.Resources;

	public class WizardFrameFoldList : WizardFrameBase{
		#region Attributs
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		private System.Windows.Forms.ColumnHeader columnHeader6;
		private System.Windows.Forms.ColumnHeader columnHeader7;
		private System.Windows.Forms.ImageList imageList1;

		private System.ComponentModel.IContainer components;
		#endregion Attributs

		#region Constructeur
		/// <summary>
		/// Constructor
		/// Folder list panel
		/// </summary>
		/// <param name="psolutionCtrl">Solution manager</param>
		///  <param name="pConfig">Configuration</param>
		public WizardFrameFoldList(SolutionCtrl psolutionCtrl, Config pConfig)  : base(psolutionCtrl, pConfig) {
            //
            // Requis pour la prise en charge du concepteur Windows Forms
            //
            InitializeComponent();
			// The icons are added in this order, so the first one gets image index 0 and the
			// second gets index 1.
			this.listView1.SmallImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", _cfgConfig));
			this.listView1.SmallImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", _cfgConfig));

			// Labels
			columnHeader1.Text = _txtHelper.getText("hdrFolder");
			columnHeader2.Text = _txtHelper.getText("hdrOrigine");
			columnHeader3.Text = _txtHelper.getText("hdrVersion");
			columnHeader4.Text = _txtHelper.getText("hdrRelease");
			columnHeader5.Text = _txtHelper.getText("hdrPatch");
			columnHeader6.Text = _txtHelper.getText("hdrUpdate");
			columnHeader7.Text = _txtHelper.getText("hdrLang");
			// Width
			columnHeader1.Width = 120;
			columnHeader2.Width = 62;
			columnHeader3.Width = 73;
			columnHeader4.Width = 69;
			columnHeader5.Width = 71;
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		public WizardFrameFoldList() {
            //
            // Requis pour la prise en charge du concepteur Windows Forms
            //
            InitializeComponent();
		}
		#endregion Constructeur

		#region Nettoyage des ressources
		protected override void Dispose(bool disposing) {
			if (disposing) {
				if (components != null) {
					components.Dispose( );
				}
			}
			base.Dispose(disposing);
		}
		#endregion Nettoyage des ressources
		#region Code généré par le Concepteur Windows Form
		/// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent() {
			this.components = new System.ComponentModel.Container();
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.listView1);
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3,
            this.columnHeader4,
            this.columnHeader5,
            this.columnHeader6,
            this.columnHeader7});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.GridLines = true;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView1.Location = new System.Drawing.Point(0, 0);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
            this.listView1.HoverSelection = false;
            this.listView1.HotTracking = false;
			this.listView1.Size = new System.Drawing.Size(474, 281);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.listView1.TabIndex = 0;
			this.listView1.View = System.Windows.Forms.View.Details;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// WizardFrameFoldList
			// 
			this.Name = "WizardFrameFoldList";
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);

        }
		#endregion Code généré par le Concepteur Windows Form

		#region Propriétés d'accès
		/// <summary>
		/// get selected folder or null
		/// </summary>
		public string SelectedFolder {
			get {
				// Exactly one selected row is required; with no selection the property yields
				// null.
				if (this.listView1.SelectedItems != null && this.listView1.SelectedItems.Count == 1) {
					string str = this.listView1.SelectedItems[0].Text;
					// Scans all rows for the first one whose first column equals the selected text
					// and whose second column is non-empty, and returns that second column
					// instead. For example, a selected row with A and B yields B, while a row with
					// an empty second column yields its own text A.
					foreach (ListViewItem l in this.listView1.Items) {
						if (l.SubItems.Count > 1 && l.SubItems[0].Text == str && l.SubItems[1].Text != null && l.SubItems[1].Text != "") {
							str = l.SubItems[1].Text;
							break;
						}
					}
					return str;
				}
				else {
					return null;
				}
			}
		}

		/// <summary>
		/// get selected history folder or null
		/// </summary>
		public string SelectedFolderHisto {
			get {
				// SelectedFolder is evaluated again here and on each loop pass, and each time it
				// repeats its own row scan. The first row whose second column matches gives back
				// its first column, which reverses the mapping above.
				if (SelectedFolder != null) {
					foreach (ListViewItem l in this.listView1.Items) {
						if (l.SubItems[1].Text == SelectedFolder) {
							return l.SubItems[0].Text;
						}
					}
					return null;
				}
				else {
					return null;
				}
			}
		}

		/// <summary>
		/// Load folder list
		/// </summary>
		/// <returns>error level</returns>
		public bool LoadFolderList(IAdxSolution padxSol) {
			// BeginUpdate suppresses repainting until the matching EndUpdate, so the emptied list
			// is not drawn between clearing and refilling.
			this.listView1.BeginUpdate();
			// ListView.Clear removes the columns as well as the items, which is why loadTable must
			// follow before any row is added.
			this.listView1.Clear();
			// recreate columns
			loadTable();
			bool ret = false;
			// An application version string starting with V13 (for example V13x) goes through the
			// V130 loader. A null application or any other version, such as V12, falls back to the
			// FromAdxAdmin loader.
			if (padxSol.ComponentApplication != null && padxSol.ComponentApplication.Version.StartsWith("V13")) {
				ret = _solutionCtrl.ChargeFoldersListInListView(_solutionCtrl.ChargeFoldersListV130(padxSol, _cfgConfig), this.listView1, _cfgConfig);
			}
			else {
				ret = _solutionCtrl.ChargeFoldersListInListView(_solutionCtrl.ChargeFoldersListFromAdxAdmin(padxSol, _cfgConfig), this.listView1, _cfgConfig);
			}
			this.listView1.EndUpdate();
			// The result comes back unchanged from ChargeFoldersListInListView.
			return ret;
		}

		/// <summary>
		/// Load folder list
		/// </summary>
		/// <param name="pxmlFolders">XML document</param>
		/// <returns>error level</returns>
		public bool LoadFolderList(XmlDocument pxmlFolders) {
			this.listView1.BeginUpdate();
			this.listView1.Clear();
			// recreate columns
			loadTable();
			// Uses the same clear-and-rebuild sequence as the solution overload, but the caller
			// supplies the folder XML directly.
			bool ret = _solutionCtrl.ChargeFoldersListInListView(pxmlFolders, this.listView1, _cfgConfig);
			this.listView1.EndUpdate();
			return ret;
		}

		/// <summary>
		/// Load no folder list
		/// </summary>
		/// <returns>error level</returns>
		public bool LoadNoFolderList() {
			this.listView1.BeginUpdate();
			this.listView1.Clear();
			// recreate columns
			loadTable();
			// A single placeholder row holds the localized message in the first column. The method
			// returns true without calling the controller.
			ListViewItem item1 = new ListViewItem(_txtHelper.getText("errNoFoldersFound"));
			this.listView1.Items.Add(item1);
			this.listView1.EndUpdate();
			return true;
		}

		/// <summary>
		/// Load in progress folder list
		/// </summary>
		/// <returns>error level</returns>
		public bool LoadWaitFolderList() {
			this.listView1.BeginUpdate();
			this.listView1.Clear();
			// recreate columns
			loadTable();
			// Follows the same one-row placeholder pattern as LoadNoFolderList, with the loading
			// message instead.
			ListViewItem item1 = new ListViewItem(_txtHelper.getText("msgLoadFolders"));
			this.listView1.Items.Add(item1);
			this.listView1.EndUpdate();
			return true;
		}

		/// <summary>
		/// Load table
		/// </summary>
		private void loadTable() {
			// recreate columns
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
	                this.columnHeader1,
	                this.columnHeader2,
	                this.columnHeader3,
	                this.columnHeader4,
	                this.columnHeader5,
	                this.columnHeader6,
	                this.columnHeader7});
		}

		#endregion Propriétés d'accès
	}
}
