/*
 * Shows which solutions a Java server publishes and lets the user add, change or remove
 * publications. launch obtains a getx3world reply, either the copy cached under the server
 * document's getx3world node or a fresh AdxAdmin request, and turns each solution in it into a row
 * of the top list whose Tag is an XML solution node. Selecting a row fills three detail tabs
 * (folders, connections, http attributes) from that node, and check changes or edits there write
 * straight back into it. The add, apply and unpublish actions each rebuild a setx3world request
 * from the rows' Tag nodes, keep only checked folders, encrypt users and run it in a progress
 * dialog. Afterwards they drop the cached getx3world, reload the server and refresh. The
 * bItemCheckOk flag mutes the folder check handler while lists are filled by code.
 */
using System;
using System.Collections;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;
using log4net;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.ModulesCommons.Forms;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.JavaServer.Configurators;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.JavaServer.ResultPanes {
	/// <summary>
	/// Panel for the publications screen; relies on the base class for _txtHelper, _cfgConfig,
	/// _javaserverCtrl, _javaserverScopePane, _xmlJavaServer, _bHasModif and the refresh handler.
	/// </summary>
	internal class JavaServerFoldersPanel : JavaServerPanelBase {
		#region logger
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		#endregion

		#region Variables privées
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.ColumnHeader columnHeader9;
		private System.Windows.Forms.ColumnHeader columnHeader8;
		private System.Windows.Forms.ColumnHeader columnHeader7;
		/// <summary>
		/// Lists the attributes of the selected solution's http node; Tag of each row is the
		/// XmlAttribute itself, so edits write into the solution node.
		/// </summary>
		private System.Windows.Forms.ListView listView4;
		private System.Windows.Forms.Panel panel6;
		private System.Windows.Forms.ColumnHeader column4;
		private System.Windows.Forms.ColumnHeader column3;
		private System.Windows.Forms.ColumnHeader column2;
		private System.Windows.Forms.ColumnHeader column1;
		private System.Windows.Forms.ColumnHeader columnHeader6;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		/// <summary>
		/// Lists the connexion nodes of the selected solution; Tag of each row is the connexion
		/// node.
		/// </summary>
		private System.Windows.Forms.ListView listView3;
		private System.Windows.Forms.Panel panel5;
		private System.Windows.Forms.Panel panel4;
		/// <summary>
		/// Folders of the selected solution with check boxes; Tag of each row is the dossier node
		/// whose coche attribute mirrors the check state.
		/// </summary>
		private System.Windows.Forms.ListView listView2;
		private System.Windows.Forms.Panel panel3;
		/// <summary>
		/// One row per published solution; Tag holds the solution XmlNode that every other list and
		/// every action reads from.
		/// </summary>
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.Splitter splitter1;
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Icons are added in the constructor in a fixed order (positions 0 to 12), and launch
		/// appends one product icon per local solution after them, so code that tests an ImageIndex
		/// depends on that order.
		/// </summary>
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.TabPage tabOdbc;
		private System.Windows.Forms.TabPage tabAdxSrv;
		private System.Windows.Forms.TabPage tabDossiers;
		private System.Windows.Forms.TabControl tabControl1;
		#endregion

		#region propriétés
		//--------------------------------------------------------------------
		// ScreenType
		//--------------------------------------------------------------------
		protected override JavaServerScreenType ScreenType {
			get {                
				if (log.IsInfoEnabled) {
					log.Info(MethodBase.GetCurrentMethod().Name);
				}
				
				// Identifies this panel to the base class as the publications screen.
				return JavaServerScreenType.PUBLICATIONS;
			}
		}
		#endregion

		#region Constructeur
		/// <summary>
		/// Pairs a display text with an arbitrary value; ToString returns the text so a list or
		/// combo control shows StrText while the caller keeps ObjValue.
		/// </summary>
		public class OptionItem {
			#region propriétés
			public string StrText {
				set { _strText = value; }
				get { return _strText; }
			}

			public object ObjValue {
				set { _objValue = value; }
				get { return _objValue; }
			}

			public override string ToString() {
				return StrText;
			}
			#endregion

			string _strText;
			object _objValue;
			public OptionItem(string pstrText, object pobjValue) {
				_strText = pstrText;
				_objValue = pobjValue;
			}
		}

		/// <summary>
		/// While false, ItemCheckChanged ignores events, so check states set while filling
		/// listView2 do not rewrite coche attributes or flag a modification.
		/// </summary>
		private bool bItemCheckOk = true;
		/// <summary>
		/// Localizes the controls and fills the icon list after the designer has built them; the
		/// tabs stay disabled until a solution row is selected.
		/// </summary>
		public JavaServerFoldersPanel(ModuleJavaServer pmodJavaServer, XmlDocument pxmlJavaServer, Config pConfig) : base(pmodJavaServer, pxmlJavaServer, pConfig) {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			if (log.IsDebugEnabled) {
				log.Debug("[pmodJavaServer=\"" + pmodJavaServer + "\",pxmlJavaServer=\"" + pxmlJavaServer + "\",pConfig=\"" + pConfig + "\"]");
			}

			//
			// Requis pour la prise en charge du Concepteur Windows Forms
			//
			InitializeComponent();

			// label3 and icoSol are not built by InitializeComponent here, so they come from the
			// base panel.
			label3.Text = _txtHelper.getText("tbcPublications");
			icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub32.ico", _cfgConfig)).ToBitmap();
			column1.Text = _txtHelper.getText("hdrIdSolution");
			column2.Text = _txtHelper.getText("hdrLabelSolution");
			column3.Text = _txtHelper.getText("hdrPublishFolders");
			column4.Text = _txtHelper.getText("hdrLocked");
			columnHeader1.Text = _txtHelper.getText("hdrNameLocal");
			columnHeader2.Text = _txtHelper.getText("hdrPortLocal");
			columnHeader3.Text = _txtHelper.getText("hdrNamePublic");
			columnHeader4.Text = _txtHelper.getText("hdrPortPublic");
			columnHeader5.Text = _txtHelper.getText("hdrUser");
			columnHeader6.Text = _txtHelper.getText("hdrPwd");
			// RFC de contrôle des paramètres HTTP retournés par nginx par rapport attendus (retournés par AdxAdmin)
			columnHeader7.Text = _txtHelper.getText("hdrAttributes");
			columnHeader8.Text = _txtHelper.getText("hdrId");
			columnHeader9.Text = _txtHelper.getText("hdrValue");

			tabDossiers.Text = _txtHelper.getText("tbcPubFolders");
			tabAdxSrv.Text = _txtHelper.getText("tbcSrvSolution");
			tabOdbc.Text = _txtHelper.getText("tbcSrvPubWeb");
			label4.Text = _txtHelper.getText("lblPublishInfo");

            // The order of these Add calls fixes the indices used elsewhere: 1 and 2 for folders,
            // 3 to 5 for connections, 6, 7 and 9 for the tabs, 12 for locked http attributes.
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "main16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "test16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "lstfld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "2servers16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "odbc16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report16.ico", _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "verrou16.ico", _cfgConfig));

            // 6, 7 and 9 are the list-of-folders, two-servers and publication icons added above.
            tabDossiers.ImageIndex = 6;
            tabAdxSrv.ImageIndex = 7;
            tabOdbc.ImageIndex = 9;

            tabDossiers.Enabled = false;
            tabAdxSrv.Enabled = false;
            tabOdbc.Enabled = false;
            listView2.Enabled = false;
            listView3.Enabled = false;
            listView4.Enabled = false;
		}

		/// <summary>
		/// Designer-only constructor: no base arguments, no localization and no icons are loaded.
		/// </summary>
		public JavaServerFoldersPanel() {
			//
			// Requis pour la prise en charge du Concepteur Windows Forms
			//
			InitializeComponent();
		}
		#endregion

		#region Code généré par le Concepteur Windows Forms
		/// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.listView1 = new System.Windows.Forms.ListView();
			this.column1 = new System.Windows.Forms.ColumnHeader();
			this.column2 = new System.Windows.Forms.ColumnHeader();
			this.column3 = new System.Windows.Forms.ColumnHeader();
			this.column4 = new System.Windows.Forms.ColumnHeader();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.splitter1 = new System.Windows.Forms.Splitter();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tabDossiers = new System.Windows.Forms.TabPage();
			this.panel3 = new System.Windows.Forms.Panel();
			this.listView2 = new System.Windows.Forms.ListView();
			this.panel4 = new System.Windows.Forms.Panel();
			this.label4 = new System.Windows.Forms.Label();
			this.tabAdxSrv = new System.Windows.Forms.TabPage();
			this.panel5 = new System.Windows.Forms.Panel();
			this.listView3 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
			this.tabOdbc = new System.Windows.Forms.TabPage();
			this.panel6 = new System.Windows.Forms.Panel();
			this.listView4 = new System.Windows.Forms.ListView();
			this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader8 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader9 = new System.Windows.Forms.ColumnHeader();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.tabControl1.SuspendLayout();
			this.tabDossiers.SuspendLayout();
			this.panel3.SuspendLayout();
			this.panel4.SuspendLayout();
			this.tabAdxSrv.SuspendLayout();
			this.panel5.SuspendLayout();
			this.tabOdbc.SuspendLayout();
			this.panel6.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.tabControl1);
			this.panel2.Controls.Add(this.splitter1);
			this.panel2.Controls.Add(this.listView1);
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.column1,
            this.column2,
            this.column3,
            this.column4});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Top;
			this.listView1.FullRowSelect = true;
			this.listView1.GridLines = true;
			this.listView1.HideSelection = false;
			this.listView1.Location = new System.Drawing.Point(3, 3);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(574, 193);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 0;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.ListView1SelectedIndexChanged);
			// 
			// column1
			// 
			this.column1.Width = 158;
			// 
			// column2
			// 
			this.column2.Width = 187;
			// 
			// column3
			// 
			this.column3.Width = 168;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// splitter1
			// 
			this.splitter1.Dock = System.Windows.Forms.DockStyle.Top;
			this.splitter1.Location = new System.Drawing.Point(3, 196);
			this.splitter1.Name = "splitter1";
			this.splitter1.Size = new System.Drawing.Size(574, 3);
			this.splitter1.TabIndex = 1;
			this.splitter1.TabStop = false;
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add(this.tabDossiers);
			this.tabControl1.Controls.Add(this.tabAdxSrv);
			this.tabControl1.Controls.Add(this.tabOdbc);
			this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tabControl1.ImageList = this.imageList1;
			this.tabControl1.Location = new System.Drawing.Point(3, 199);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(574, 230);
			this.tabControl1.TabIndex = 2;
			// 
			// tabDossiers
			// 
			this.tabDossiers.Controls.Add(this.panel3);
			this.tabDossiers.Location = new System.Drawing.Point(4, 23);
			this.tabDossiers.Name = "tabDossiers";
			this.tabDossiers.Size = new System.Drawing.Size(566, 203);
			this.tabDossiers.TabIndex = 0;
			this.tabDossiers.Text = "tabPage1";
			// 
			// panel3
			// 
			this.panel3.Controls.Add(this.listView2);
			this.panel3.Controls.Add(this.panel4);
			this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel3.Location = new System.Drawing.Point(0, 0);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(566, 203);
			this.panel3.TabIndex = 0;
			// 
			// listView2
			// 
			this.listView2.CheckBoxes = true;
			this.listView2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView2.FullRowSelect = true;
			this.listView2.Location = new System.Drawing.Point(0, 0);
			this.listView2.MultiSelect = false;
			this.listView2.Name = "listView2";
			this.listView2.Size = new System.Drawing.Size(566, 155);
			this.listView2.SmallImageList = this.imageList1;
			this.listView2.TabIndex = 1;
			this.listView2.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.ItemCheckChanged);
			this.listView2.View = System.Windows.Forms.View.List;
			// 
			// panel4
			// 
			this.panel4.Controls.Add(this.label4);
			this.panel4.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel4.Location = new System.Drawing.Point(0, 155);
			this.panel4.Name = "panel4";
			this.panel4.Size = new System.Drawing.Size(566, 48);
			this.panel4.TabIndex = 0;
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(9, 9);
			this.label4.Name = "label4";
            this.label4.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label4.Size = new System.Drawing.Size(554, 29);
			this.label4.TabIndex = 0;
			this.label4.Text = "label4";
			// 
			// tabAdxSrv
			// 
			this.tabAdxSrv.Controls.Add(this.panel5);
			this.tabAdxSrv.Location = new System.Drawing.Point(4, 23);
			this.tabAdxSrv.Name = "tabAdxSrv";
			this.tabAdxSrv.Size = new System.Drawing.Size(566, 203);
			this.tabAdxSrv.TabIndex = 1;
			this.tabAdxSrv.Text = "tabPage2";
			// 
			// panel5
			// 
			this.panel5.Controls.Add(this.listView3);
			this.panel5.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel5.Location = new System.Drawing.Point(0, 0);
			this.panel5.Name = "panel5";
			this.panel5.Size = new System.Drawing.Size(566, 203);
			this.panel5.TabIndex = 0;
			// 
			// listView3
			// 
			this.listView3.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader5,
            this.columnHeader6});
			this.listView3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView3.FullRowSelect = true;
			this.listView3.GridLines = true;
			this.listView3.Location = new System.Drawing.Point(0, 0);
			this.listView3.MultiSelect = false;
			this.listView3.Name = "listView3";
			this.listView3.Size = new System.Drawing.Size(566, 203);
			this.listView3.SmallImageList = this.imageList1;
			this.listView3.ItemActivate += new System.EventHandler(this.listview3_itemactivate);
			this.listView3.TabIndex = 0;
			this.listView3.View = System.Windows.Forms.View.Details;
			// 
			// columnHeader1
			// 
			this.columnHeader1.Width = 148;
			// 
			// columnHeader3
			// 
			this.columnHeader3.Width = 131;
			// 
			// columnHeader5
			// 
			this.columnHeader5.Width = 145;
			// 
			// columnHeader6
			// 
			this.columnHeader6.Width = 174;
			// 
			// tabOdbc
			// 
			this.tabOdbc.Controls.Add(this.panel6);
			this.tabOdbc.Location = new System.Drawing.Point(4, 23);
			this.tabOdbc.Name = "tabOdbc";
			this.tabOdbc.Size = new System.Drawing.Size(566, 203);
			this.tabOdbc.TabIndex = 2;
			this.tabOdbc.Text = "tabPage3";
			// 
			// panel6
			// 
			this.panel6.Controls.Add(this.listView4);
			this.panel6.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel6.Location = new System.Drawing.Point(0, 0);
			this.panel6.Name = "panel6";
			this.panel6.Size = new System.Drawing.Size(566, 203);
			this.panel6.TabIndex = 0;
			// 
			// listView4
			// 
			this.listView4.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader7,
            this.columnHeader8,
            this.columnHeader9});
			this.listView4.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView4.FullRowSelect = true;
			this.listView4.GridLines = true;
			this.listView4.Location = new System.Drawing.Point(0, 0);
			this.listView4.MultiSelect = false;
			this.listView4.Name = "listView4";
			this.listView4.Size = new System.Drawing.Size(566, 203);
			this.listView4.TabIndex = 0;
			this.listView4.SmallImageList = this.imageList1;
			this.listView4.ItemActivate += new System.EventHandler(this.listview4_itemactivate);
			this.listView4.View = System.Windows.Forms.View.Details;
			// 
			// columnHeader7
			// 
			this.columnHeader7.Width = 182;
			// 
			// columnHeader8
			// 
			this.columnHeader8.Width = 95;
			// 
			// columnHeader9
			// 
			this.columnHeader9.Width = 467;
			// 
			// JavaServerFoldersPanel
			// 
			this.Name = "JavaServerFoldersPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.tabControl1.ResumeLayout(false);
			this.tabDossiers.ResumeLayout(false);
			this.panel3.ResumeLayout(false);
			this.panel4.ResumeLayout(false);
			this.tabAdxSrv.ResumeLayout(false);
			this.panel5.ResumeLayout(false);
			this.tabOdbc.ResumeLayout(false);
			this.panel6.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
		#region Construction des menus et de la toolbar
		/// <summary>
		/// Builds the context menu; add, delete and apply share their handlers with the toolbar
		/// buttons, so both routes run the same code.
		/// </summary>
		protected override void constructActionMenu() {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			// addpublish
            CMenuEntry _miAdd = new CMenuEntry(_txtHelper.getText("tipAddPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig));
			_miAdd.Clicked += new EventHandler(ButtonAdd_Click);
			// delpublish
            CMenuEntry _miDel = new CMenuEntry(_txtHelper.getText("tipDelPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig));
			_miDel.Clicked += new EventHandler(ButtonDel_Click);
			// applypublish
            CMenuEntry _miAppli = new CMenuEntry(_txtHelper.getText("tipApplyPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig));
			_miAppli.Clicked += new EventHandler(ButtonPublish_Click);
			CMenuEntry _sep = new CMenuEntry();
			_sep.Separator = true;
            CMenuEntry _miHelp = new CMenuEntry(_txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpJavaServer));
            CMenuEntry _miRefresh = new CMenuEntry(_txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.refresh_ButtonClick));

			// Array order is the order shown, with the separator between the publication actions
			// and refresh/help.
			_actionMenu = new CMenuEntry[] {_miAdd, _miDel, _miAppli, _sep, _miRefresh, _miHelp };
		}

		/// <summary>
		/// Builds the toolbar in the same order as the action menu.
		/// </summary>
		protected override void contructActionToolBar() {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			// Ajouter une nouvelle solution
            CToolBarButton etAdd = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig));
			etAdd.Clicked += new EventHandler(ButtonAdd_Click);
			etAdd.ToolTipText = _txtHelper.getText("tipAddPublish");
			etAdd.Text = _txtHelper.getText("btnAddPublish");
			// Supprimer la solution sélectionnée
            CToolBarButton etDel = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig));
			etDel.Clicked += new EventHandler(ButtonDel_Click);
			etDel.ToolTipText = _txtHelper.getText("tipDelPublish");
			etDel.Text = _txtHelper.getText("btnUnpublish");
			// Appliquer les publications
            CToolBarButton etAppli = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig));
			etAppli.Clicked += new EventHandler(ButtonPublish_Click);
			etAppli.ToolTipText = _txtHelper.getText("tipApplyPublish");
			etAppli.Text = _txtHelper.getText("btnPublish");

			CToolBarButton etSep = new CToolBarButton();
			etSep.Separator = true;
			// RAFRAICHIR
            CToolBarButton etRefresh = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.refresh_ButtonClick));
			etRefresh.ToolTipText = _txtHelper.getText("tipRefreshScreen");
			// AIDE
            CToolBarButton etHelp = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpJavaServer));
			etHelp.ToolTipText = _txtHelper.getText("tipHelp");

			_actionToolBar = new CToolBarButton[] { etAdd, etDel, etAppli, etSep, etRefresh, etHelp };
		}
		#endregion
		#region Charger une panel à partir d'un fichier XML
		//--------------------------------------------------------------------
		// LOAD
		//--------------------------------------------------------------------
		public override bool load() {
			// Clears every list and disables the detail tabs before anything is loaded, so no
			// stale solution remains visible if the check below fails.
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			// Raz des informations de la fenêtre
			listView1.Items.Clear();
			listView2.Items.Clear();
			listView3.Items.Clear();
			listView4.Items.Clear();
			tabDossiers.Enabled = false;
			tabAdxSrv.Enabled = false;
			tabOdbc.Enabled = false;
			listView2.Enabled = false;
			listView3.Enabled = false;
			listView4.Enabled = false;
			// A fresh load starts with no pending modification.
			_bHasModif = false;
			XmlDocument _xmlComp = new XmlDocument();
			// The module node is copied into its own document so fromXml sees it as the root; with
			// no module child, SelectSingleNode returns null and OuterXml throws
			// NullReferenceException.
			_xmlComp.LoadXml(_xmlJavaServer.DocumentElement.SelectSingleNode("./module").OuterXml);
			IAdxComponent _adxcpJavaServer = CAdxComponentFactory.getAdxComponentFromType("SERVERJAVA", true, _cfgConfig).fromXml(_xmlComp);
            // An inactive Java server still gets base.load() run, but the user is told to
            // configure it first and the method reports false.
            if (_adxcpJavaServer.Status != CAdxComponentStatus.ACTIVE)
            {
                base.load();
				MessageBox.Show(_txtHelper.getText("msgJavaServerNeedConfig"), _txtHelper.getText("msgLoadJavaServerPubs"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			} else {
				return base.load();
			}
		}
		//--------------------------------------------------------------------
		// Lancer une action
		//--------------------------------------------------------------------
		public override void launch() {
			// Connects to the server, reads the getx3world data and fills listView1; nothing
			// happens when chargeServeur returns false.
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			// On test la connexion avec test	
			Serveur _srv = ServeurProvider.getServeur(_xmlJavaServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
			if (_javaserverCtrl.chargeServeur(_srv, _cfgConfig)) {
				SadFsq _sadFsq = new SadFsq(_srv, _cfgConfig);
				// Any answer other than CST_RESPONSE_OK stops here after showing the reply text to
				// the user.
				string sResult = _sadFsq.connect();
				if (sResult != AdxServeur.CST_RESPONSE_OK) {
					_javaserverScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + sResult,
						_txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					return ;
				}
				// Wait alert stays up while solutions are read; it is closed after the result is
				// handled.
				_javaserverScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgRecupPub"));

                // A cached getx3world copy is preferred over a new AdxAdmin request; the cached
                // x3webadmin element is imported as the root of a new document so the absolute
                // XPath below works on both paths.
                XmlDocument _xmlResult = null;
                // RFC de contrôle des paramètres HTTP retournés par nginx par rapport attendus (retournés par AdxAdmin)
                // Le getx3world est sauvegardé au niveau des tâches FSQ lors de la sérialisation, on le recopie ici
                if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") != null)
                {
                    _xmlResult = new XmlDocument();
                    _xmlResult.AppendChild(_xmlResult.ImportNode(_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world/x3webadmin"), true));
                    sResult = "OK";
                }
                else
                {
                    sResult = _javaserverCtrl.AdxAdminRequest(_xmlJavaServer, _sadFsq, _javaserverCtrl.getXmlRequest(_xmlJavaServer, "getx3world"), out _xmlResult);
                }
				// The fresh reply is cached before the solution loop, so coche marks that the loop
				// later adds to _xmlResult nodes do not reach the cached copy.
				if (sResult == "OK") {

					// RFC de contrôle des paramètres HTTP retournés par nginx par rapport attendus (retournés par AdxAdmin)
					//Serialisation à conserver du fichier getx3world
					if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") == null)
					{
						//Export dans le fichier temporaire
						XmlNode _xmlNodeGetx3World = _xmlJavaServer.CreateElement("getx3world");
						_xmlNodeGetx3World.AppendChild(_xmlJavaServer.ImportNode(_xmlResult.DocumentElement, true));
						_xmlJavaServer.DocumentElement.AppendChild(_xmlNodeGetx3World);
					}

					XmlNodeList _nlSolutions = _xmlResult.SelectNodes("/x3webadmin/reply/data/solutions/solution");
					// Local solution list used to decide whether each published solution is known
					// on this console.
					CAdxSolutionList _lstSol = ModuleCtrl.getSolutionListDelegate();
					if (_nlSolutions.Count > 0) {
						foreach (XmlNode _xmlNodeSol_Get in _nlSolutions) {
							string _strIdSol_Get = _xmlNodeSol_Get.Attributes["id"].InnerText;
							// récupération de la connexion applisrv en priorité pour l'hostname, en cas d'erreur récupération du serveur d'installation pour compatibilité migration java server
							string _strHostSol_Get = null;
							try {
								// Host of the applisrv connection is preferred; when that path is
								// missing the Attributes access throws and the solution's
								// servername is used instead.
								_strHostSol_Get = Serveur.getFullHostName(_xmlNodeSol_Get.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText, _cfgConfig);
							} catch (Exception) {
								_traceHelper.warning("Java server x3world migration detected !");
								_strHostSol_Get = Serveur.getFullHostName(_xmlNodeSol_Get.SelectSingleNode("./servername").InnerText, _cfgConfig);
							}
							// Defaults for a row: empty reference host and label, error column
							// "no", image 0; image 0 later marks the row as not local.
							string _strHostSol_Ref = "";
							string _strItem_Coche = "";
							string _strItem_Label = "";
							string _strItem_Erreur = _txtHelper.getText("motNo");
							int ImageIndex = 0;
							ListViewItem _lvit = null;

							_javaserverScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgRecupPub"));

							// The reference host stays empty when the solution id is not in the
							// local list, so the comparison below fails for it.
							if (_lstSol.Contains(_strIdSol_Get)) {
								_strHostSol_Ref = Serveur.getFullHostName(((IAdxSolution)_lstSol[_strIdSol_Get]).Server, _cfgConfig);
							}
							// Three outcomes follow: hosts match and the local node builds (normal
							// row), hosts match but building fails (red row), or no match (gray
							// row).
							if (_strHostSol_Ref == _strHostSol_Get) {
								// La solution existe ai l'emplacement d'installation standard
								try {
									// Ajoute l'entête de la solution avec ses dossiers
									IAdxSolution _sol_Ref = (IAdxSolution)_lstSol[_xmlNodeSol_Get.Attributes["id"].InnerText];
									// A null result is turned into an exception so it takes the
									// same red-row path as any other failure.
									XmlDocument _xmlDocSol_New = _javaserverCtrl.createNewNodeSolution2(_xmlJavaServer, _sol_Ref);
									if (_xmlDocSol_New == null) {
										throw new ApplicationException();
									}

									// On réaffiche les dossiers l'état coché.
									XmlNodeList _xmlNodeListDossier = _xmlNodeSol_Get.SelectNodes("./dossiers/dossier");
									foreach (XmlNode _xmlNodeDossier in _xmlNodeListDossier) {
										// Folders published on the server are checked in the
										// locally built node; for fetched folders SEED and DEMO
										// where only SEED exists locally, SEED gets coche="yes"
										// and the column reads " SEED".
										if (_xmlDocSol_New.SelectSingleNode("/solution/dossiers/dossier[@id='" + _xmlNodeDossier.Attributes["id"].InnerText + "']") != null) {
											_xmlDocSol_New.SelectSingleNode("/solution/dossiers/dossier[@id='" + _xmlNodeDossier.Attributes["id"].InnerText + "']").Attributes["coche"].InnerText = "yes";
											_strItem_Coche += " " + _xmlNodeDossier.Attributes["id"].InnerText;
										}
									}

									//-- Pass des mots de passe ainsi que des identifiants du getx3world vers le future setx3world.
									XmlNodeList _xmlNodeListConnexion = _xmlNodeSol_Get.SelectNodes("./connexions/connexion");
									// Credentials from the fetched connexions are carried into the
									// local node for connexions with the same id and the same full
									// host name, so an alias of the same machine still matches.
									foreach (XmlNode _xmlNodeConnexion in _xmlNodeListConnexion) {
										string _strConnId_Get = _xmlNodeConnexion.Attributes["id"].InnerText;
                                        XmlNodeList _xmlNodeListDest = _xmlDocSol_New.SelectNodes("/solution/connexions/connexion[@id='" + _strConnId_Get + "']");
										foreach (XmlNode _xmlNodeDest in _xmlNodeListDest) {
											string _strHostRef = _xmlNodeDest.SelectSingleNode("./host").Attributes["id"].InnerText;
											string _strHostDest = _xmlNodeConnexion.SelectSingleNode("./host").Attributes["id"].InnerText;
											if (Serveur.getFullHostName(_strHostRef, _cfgConfig) == Serveur.getFullHostName(_strHostDest, _cfgConfig)) {
												// The fetched user is stored decrypted and the
												// password copied as is; the request builders
												// encrypt users again before sending.
												_xmlNodeDest.Attributes["user"].InnerText = AdxServeur.decryptPasswd(_xmlNodeConnexion.Attributes["user"].InnerText);
												_xmlNodeDest.Attributes["pass"].InnerText = _xmlNodeConnexion.Attributes["pass"].InnerText;
											}
										}
									}

									// Ajoute le label de la solution
									_strItem_Label = _sol_Ref.Label;
									// Images.Add returns the new image's index, which is at least
									// 13 here, so a local row never has index 0.
									ImageIndex = imageList1.Images.Add((Image)ModuleCtrl.getProductIcon(_sol_Ref.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
									_lvit = new ListViewItem(new string[] {
											_strIdSol_Get,
											_strItem_Label,
											_strItem_Coche,
											_strItem_Erreur
										}, ImageIndex);
									// The row keeps the locally built document's root, not the
									// fetched node, so later edits go into that document.
									_lvit.Tag = _xmlDocSol_New.DocumentElement;
								} catch (Exception) {
									// Pré-coche tous les dossiers
									XmlNodeList _xmlNodeListDossiers = _xmlNodeSol_Get.SelectNodes("./dossiers/dossier");
									foreach (XmlNode _xmlNodeDossiers in _xmlNodeListDossiers) {
										_strItem_Coche += " " + _xmlNodeDossiers.Attributes["id"].InnerText;
										XmlAttribute _xmlAttrDossier_Coche = _xmlResult.CreateAttribute("coche");
										_xmlAttrDossier_Coche.InnerText = "yes";
										_xmlNodeDossiers.Attributes.Append(_xmlAttrDossier_Coche);
									}
									// On ajoute la couleur de fond et de couleur de warning relative à la récupération des informations
									ImageIndex = imageList1.Images.Add((Image)ModuleCtrl.getProductIcon(_xmlNodeSol_Get.Attributes["product"].InnerText, true, _cfgConfig).ToBitmap(), Color.Transparent);
									_lvit = new ListViewItem(new string[] {
											_strIdSol_Get,
											_strItem_Label,
											_strItem_Coche,
											_strItem_Erreur
										}, ImageIndex);
									// Red background flags a solution whose local data could not
									// be rebuilt; its label column stays empty.
									_lvit.BackColor = Color.Red;
									_lvit.ForeColor = Color.White;
									_lvit.Tag = _xmlNodeSol_Get;
								}
							} else {
								// Pré-coche tous les dossiers
								XmlNodeList _xmlNodeListDossiers = _xmlNodeSol_Get.SelectNodes("./dossiers/dossier");
								foreach (XmlNode _xmlNodeDossiers in _xmlNodeListDossiers) {
									_strItem_Coche += " " + _xmlNodeDossiers.Attributes["id"].InnerText;
									XmlAttribute _xmlAttrDossier_Coche = _xmlResult.CreateAttribute("coche");
									_xmlAttrDossier_Coche.InnerText = "yes";
									_xmlNodeDossiers.Attributes.Append(_xmlAttrDossier_Coche);
								}
								// Solutions not installed on the matching host get "yes" in the
								// error column and keep image 0, which leaves their tabs disabled
								// and excludes them from unpublishing.
								_strItem_Erreur = _txtHelper.getText("motYes");
								_lvit = new ListViewItem(new string[] {
										_strIdSol_Get,
										_strItem_Label,
										_strItem_Coche,
										_strItem_Erreur
									}, ImageIndex);
								_lvit.ForeColor = SystemColors.GrayText;
								_lvit.Tag = _xmlNodeSol_Get;
							}
							// Exactly one row is added per solution node in the reply.
							listView1.Items.Add(_lvit);
						}
					}

				} else {
					_javaserverScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errLoadPubs") + "\r\n" + sResult, _txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				// Reached on both the success and error paths, so the alert is closed and the
				// connection released in either case.
				_javaserverScopePane.Console.FastDialog.closeAlert();
				_sadFsq.close();

			} 
			
		}

		/// <summary>
		/// Fills the three detail tabs from the selected row's Tag node; the lists are filled even
		/// for a non-local row, but stay disabled for it.
		/// </summary>
		private void afficheSelectedSol(ListViewItem pItemSelected) {
			// on couper l'event itemcheck du listview
			bItemCheckOk = false;
			//vidage des listsview
			listView2.Items.Clear();
			listView3.Items.Clear();
			listView4.Items.Clear();
			// On "raz"
			tabDossiers.Enabled = false;
			tabAdxSrv.Enabled = false;
			tabOdbc.Enabled = false;
			listView2.Enabled = false;
			listView3.Enabled = false;
			listView4.Enabled = false;

			XmlNode _xmlNodeSol = (XmlNode)pItemSelected.Tag;
			string _strSolId = _xmlNodeSol.Attributes["id"].InnerText;
			// Image 0 is only given to rows of solutions not found on their installation host.
			if (pItemSelected.ImageIndex != 0) {
				// Affichage des dossiers publiable
				tabDossiers.Enabled = true;
				tabAdxSrv.Enabled = true;
				tabOdbc.Enabled = true;
				listView2.Enabled = true;
				listView3.Enabled = true;
				listView4.Enabled = true;
			}

			//Remplir listView2
			//dossiers
			XmlNodeList _xmlNodeListDossiers = _xmlNodeSol.SelectNodes("./dossiers/dossier");
			// Items are collected first and added in one AddRange between BeginUpdate and
			// EndUpdate to avoid redrawing per item.
			ArrayList _arls = new ArrayList();
			// On cache les update du listView
			listView2.BeginUpdate();
			foreach (XmlNode _xmlNodeDossier in _xmlNodeListDossiers) {
				// Image 1 for a plain folder, 2 for an archive folder, labelled like "ARC (SEED)"
				// with the archiveof value in brackets.
				int _iImgIndex = 1;
				string _sItemLabel = _xmlNodeDossier.Attributes["id"].InnerText;
				if (_xmlNodeDossier.Attributes["archiveof"] != null) {
					_iImgIndex = 2;
					_sItemLabel += " (" + _xmlNodeDossier.Attributes["archiveof"].InnerText + ")";
				}
				ListViewItem _lvItem = new ListViewItem(_sItemLabel, _iImgIndex);
				_lvItem.Tag = _xmlNodeDossier;
				// Each folder node is expected to carry a coche attribute; launch adds one to
				// fetched nodes.
				if (_xmlNodeDossier.Attributes["coche"].InnerText == "yes") {
					_lvItem.Checked = true;
				}
				_arls.Add(_lvItem);
			}
			// AddRange is skipped for a solution without folders.
			if (_arls.Count > 0) {
				listView2.Items.AddRange((ListViewItem[])_arls.ToArray(typeof(ListViewItem)));
			}
			// On révéle les update du listView
			listView2.EndUpdate();

			// Remplir listView3
			// Connexions
			XmlNode _xmlNodePortLocal = _xmlNodeSol.SelectSingleNode("./connexions/connexion[@applisrv='yes']/port");
			string _strPortHostLocal = _xmlNodePortLocal != null ? _xmlNodePortLocal.Attributes["id"].InnerText : null;
			XmlNodeList _xmlNodeListConnexion = _xmlNodeSol.SelectNodes("./connexions/connexion");
			foreach (XmlNode _xmlNodeConnexion in _xmlNodeListConnexion) {
				// Image 3 marks the applisrv connexion; another connexion gets 4 when it shares
				// that port (e.g. both 1801) and 5 otherwise, and with no applisrv port every
				// other connexion gets 5.
				int _iImgIndex = 3;
				string _strHost = _xmlNodeConnexion.SelectSingleNode("./host").Attributes["id"].InnerText;
				string _strPort = _xmlNodeConnexion.SelectSingleNode("./port").Attributes["id"].InnerText;
				string _strUser = _xmlNodeConnexion.Attributes["user"].InnerText;
				string _strPass = _xmlNodeConnexion.Attributes["pass"].InnerText;
				Boolean _bApplisr = _xmlNodeConnexion.Attributes["applisrv"] != null;

				// Calcul de l'image d'index relatif à une connexion non appli
				if (!_bApplisr) {
					if(_strPort == _strPortHostLocal){
						_iImgIndex = 4;	
					}else{
						_iImgIndex = 5;
					}
				}
				ListViewItem _lvItem = new ListViewItem(new string[] { _strHost, _strPort, _strUser, _strPass }, _iImgIndex);
				_lvItem.Tag = _xmlNodeConnexion;
				listView3.Items.Add(_lvItem);
			}

			// Remplir le ListView4 avec les paramètres ODBC
			XmlNode _xmlNodeODBC = _xmlNodeSol.SelectSingleNode("./http");
			foreach (XmlAttribute _xmlAttrODBC in _xmlNodeODBC.Attributes) {
                ListViewItem _lvItem = new ListViewItem(new string[] { _txtHelper.getText(_xmlAttrODBC.Name), _xmlAttrODBC.Name, _xmlAttrODBC.InnerText });
                // Only hostnamepublic and portpublicof are editable in listview4_itemactivate;
                // every other attribute is shown locked and grayed.
                if (_xmlAttrODBC.Name != "hostnamepublic" && _xmlAttrODBC.Name != "portpublicof")
                {
                    _lvItem.ImageIndex = 12;
                    _lvItem.ForeColor = Color.DimGray;
                }
                // RFC de contrôle des paramètres HTTP retournés par nginx par rapport attendus (retournés par AdxAdmin)
                // Traduction du portpublicof
                if (_xmlAttrODBC.Name == "portpublicof")
                {
                    _lvItem = new ListViewItem(new string[] { _txtHelper.getText("portpubliconf"), _xmlAttrODBC.Name, _xmlAttrODBC.InnerText });
                }
				_lvItem.Tag = _xmlAttrODBC;
				listView4.Items.Add(_lvItem);
			}
			// Check events are honoured again only after all programmatic Checked assignments are
			// done.
			this.bItemCheckOk = true;
		}

		/// <summary>
		/// Also fires when the selection is cleared, in which case the panes stay empty and
		/// disabled.
		/// </summary>
		private void ListView1SelectedIndexChanged(object sender, System.EventArgs e) {
			// on couper l'event itemcheck du listview
			bItemCheckOk = false;
			// Raz des informations de la fenêtre
			listView2.Items.Clear();
			listView3.Items.Clear();
			listView4.Items.Clear();
			// On "raz"
			tabDossiers.Enabled = false;
			tabAdxSrv.Enabled = false;
			tabOdbc.Enabled = false;
			listView2.Enabled = false;
			listView3.Enabled = false;
			listView4.Enabled = false;
			// With MultiSelect off at most one row is selected, so the first selected item is the
			// selection.
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 0) {
				afficheSelectedSol(listView1.SelectedItems[0]);
			}
			bItemCheckOk = true;
		}

		/// <summary>
		/// ItemCheck fires before the state changes, so e.NewValue, not the item's Checked, gives
		/// the new state.
		/// </summary>
		protected virtual void ItemCheckChanged(object sender, ItemCheckEventArgs e){
			if(this.bItemCheckOk){
				// On modifie l'attribut cocher en fonction de l'etat
				ListViewItem _lvItem = listView2.Items[e.Index];		
				XmlNode _xmlNodeDoss = (XmlNode)_lvItem.Tag;
				// The change goes into the dossier node shared with the listView1 row, so the next
				// publish request sees it.
				_bHasModif = true;	
				if(e.NewValue == CheckState.Checked){
					_xmlNodeDoss.Attributes["coche"].InnerText = "yes";
				}else{
					_xmlNodeDoss.Attributes["coche"].InnerText = "no";
				}
			}
		}

		#endregion
		/// <summary>
		/// Lets the user pick a solution and publishes it together with all rows already listed,
		/// using the addx3world command.
		/// </summary>
		protected virtual void ButtonAdd_Click(object sender, EventArgs e) {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			FrmLstSol _frm = new FrmLstSol(ModuleCtrl.getSolutionListDelegate(), _cfgConfig);
			if (_frm.ShowDialog() == DialogResult.OK) {
				IAdxSolution _ds_Ref = _frm.SelectedSol;
				XmlDocument _xmlDocPubli = null;
				// On test si la solution est déjà publié
				ListViewItem _solPubliExist = null;
				// Duplicates are detected by matching column 0 (the solution id) to the chosen
				// solution's Name; a match only warns and nothing is sent.
				foreach (ListViewItem _lv in listView1.Items) {
					if (_lv.SubItems[0].Text == _ds_Ref.Name) {
						_solPubliExist = _lv;
                        MessageBox.Show(_txtHelper.getText("msgAlreadyPublishedSol"), _txtHelper.getText("titPublication"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        break;
					}
				}
				string sHostPhysique = null;
				Serveur _srvWeb;
				XmlNode _xmlNodeItem;
				string sPortPhysique;
				XmlNodeList _nodesConnexion;
				if (null == _solPubliExist) {
					XmlDocument _xmlDocGetX3World = new XmlDocument();
					_xmlDocGetX3World.LoadXml("<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");
					// On rajoute toutes les balise solutions dans la commande web
					foreach (ListViewItem _lvItem in listView1.Items){
						_xmlNodeItem = (XmlNode)_lvItem.Tag;
						
						// si on publish une solution de type A, il faut mettre à jour le user et le pass
						_nodesConnexion = _xmlNodeItem.SelectNodes("./connexions/connexion");
						foreach(XmlNode _nodeConnexion in _nodesConnexion) {	 
							// Credentials are asked only for local rows (image index above 0)
							// whose connexion user is empty.
							if(_lvItem.ImageIndex>0){
								sHostPhysique = _nodeConnexion.SelectSingleNode("./host").Attributes["id"].InnerText;
								sPortPhysique = _nodeConnexion.SelectSingleNode("./port").Attributes["id"].InnerText;
	
								if(_nodeConnexion.Attributes["user"].InnerText==""){						
									_srvWeb = new Serveur(sHostPhysique, sPortPhysique, "", "", _cfgConfig);
									// The prompt repeats until a user is entered; a cancelled
									// prompt aborts the whole action before anything is sent.
									while(_srvWeb.getUser()==""){			
										if(!_javaserverCtrl.chargeServeur(_srvWeb, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig)) {
											return;
										}
										// Entered credentials are written into the row's Tag node,
										// so they stay for later requests.
										_nodeConnexion.Attributes["user"].InnerText = _srvWeb.getUser();
										_nodeConnexion.Attributes["pass"].InnerText = _srvWeb.getPwd();
									}
								}
							}
						}
						
						// ImportNode makes a deep copy, so the folder filtering and user
						// encryption below change only the request, not the rows' nodes.
						XmlNode _xmlNodeSolution = _xmlDocGetX3World.ImportNode(_xmlNodeItem, true);
						_xmlDocGetX3World.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(_xmlNodeSolution);
					}


					// Ajout de la nouvelle solution à installer sur le serveur pub
					_xmlDocPubli = _javaserverCtrl.createNewNodeSolution(_xmlJavaServer, _ds_Ref);
					// When the new solution node cannot be built nothing is sent and the screen is
					// left as is.
					if (_xmlDocPubli != null) {
						// Création du node solution pour la requête web
						XmlNode _xmlNodeSolution = _xmlDocGetX3World.ImportNode(_xmlDocPubli.DocumentElement, true);
						_xmlDocGetX3World.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(_xmlNodeSolution);

						// Suppression des node dossier non coché
						XmlNodeList _nlDossier = _xmlDocGetX3World.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
						foreach (XmlNode _xmlNodeDossier in _nlDossier) {
							// Checked folders lose their coche attribute and unchecked ones are
							// removed; with SEED checked and DEMO not, the request keeps SEED
							// alone.
							if (_xmlNodeDossier.Attributes["coche"].InnerText == "yes") {
								_xmlNodeDossier.Attributes.Remove(_xmlNodeDossier.Attributes["coche"]);
							} else {
								_xmlNodeDossier.ParentNode.RemoveChild(_xmlNodeDossier);
							}
						}

						// si on publish une solution de type A, il faut mettre à jour le user et le pass
						_nodesConnexion = _xmlNodeSolution.SelectNodes("./connexions/connexion");
						// Connexions of the new solution are prompted for regardless of image
						// index, since it has no row yet.
						foreach(XmlNode _nodeConnexion in _nodesConnexion) {	 
							sHostPhysique = _nodeConnexion.SelectSingleNode("./host").Attributes["id"].InnerText;
							sPortPhysique = _nodeConnexion.SelectSingleNode("./port").Attributes["id"].InnerText;
	
							if(_nodeConnexion.Attributes["user"].InnerText==""){						
								_srvWeb = new Serveur(sHostPhysique, sPortPhysique, "", "", _cfgConfig);
								while(_srvWeb.getUser()==""){			
									if(!_javaserverCtrl.chargeServeur(_srvWeb, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig)) {
										return;
									}
									// This user is encrypted here. The loop that encrypts every
									// user below leaves it as it is, since cryptPasswd skips a
									// value that is already encrypted.
									_nodeConnexion.Attributes["user"].InnerText = AdxServeur.cryptPasswd(_srvWeb.getUser());
									_nodeConnexion.Attributes["pass"].InnerText = _srvWeb.getPwd();
								}
							}
						}
						
						// Cryptage des users
						XmlNodeList _xmlNodeListPassDest = _xmlDocGetX3World.SelectNodes("/x3webadmin/request/data/solutions/solution/connexions/connexion");
						foreach (XmlNode _xmlNodeDest in _xmlNodeListPassDest) {
							_xmlNodeDest.Attributes["user"].InnerText = AdxServeur.cryptPasswd(_xmlNodeDest.Attributes["user"].InnerText);
						}
	
						// Appel du dialogue progress pour lancement de la commande WEB
						JavaServerConfigurator _javaserverConf = new JavaServerConfigurator(_xmlJavaServer,"addx3world",_xmlDocGetX3World, _ds_Ref, _javaserverCtrl, _cfgConfig);
						AdxFrmProgress _adxfrmProgress = new AdxFrmProgress(_javaserverConf, _cfgConfig);
						_adxfrmProgress.StrTitre = _txtHelper.getText("tipPublish");
						_adxfrmProgress.ShowDialog();
						// On met la trace du dialog progress
						if(_traceHelper != Config.GLOBALTRACE){
							_traceHelper.info("------------------------------------------------------------------\r\n"+_adxfrmProgress.StrTrace);
						}
						// Suppression du getx3world du JavaServer
						if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") != null) {
							_xmlJavaServer.DocumentElement.RemoveChild(_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world"));
						}
						_javaserverScopePane.loadJavaServer(_xmlJavaServer);
						refresh_ButtonClick(null, null);
						// Sélectionne la solution venant d'être publié
						foreach (ListViewItem _lvSel in listView1.Items) {
							XmlNode _xmlNodeSel = (XmlNode)_lvSel.Tag;
							string _strIdSol_Get = _xmlNodeSel.Attributes["id"].InnerText;
							if (_strIdSol_Get == _ds_Ref.Name) {
								afficheSelectedSol(_lvSel);
								_lvSel.Selected = true;
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Sends the current state of every row (folder checks, credentials, edited http values) as
		/// a setx3world request.
		/// </summary>
		protected virtual void ButtonPublish_Click(object sender, EventArgs e) {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			

			//Construction du document
			XmlDocument _xmlDocGetX3World = new XmlDocument();
			_xmlDocGetX3World.LoadXml("<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");

			foreach (ListViewItem _lvItem in listView1.Items){
				XmlNode _xmlNodeItem = (XmlNode)_lvItem.Tag;
									
				// si on publish une solution de type A, il faut mettre à jour le user et le pass
				XmlNodeList _nodesConnexion = _xmlNodeItem.SelectNodes("./connexions/connexion");
				foreach(XmlNode _nodeConnexion in _nodesConnexion) {	 
					// Same credential prompt as when adding: local rows with an empty user only,
					// and cancelling aborts before sending.
					if(_lvItem.ImageIndex>0){
						string sHostPhysique = _nodeConnexion.SelectSingleNode("./host").Attributes["id"].InnerText;
						string sPortPhysique = _nodeConnexion.SelectSingleNode("./port").Attributes["id"].InnerText;

						if(_nodeConnexion.Attributes["user"].InnerText==""){						
							Serveur _srvWeb = new Serveur(sHostPhysique, sPortPhysique, "", "", _cfgConfig);
							while(_srvWeb.getUser()==""){			
								if(!_javaserverCtrl.chargeServeur(_srvWeb, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig)) {
									return;
								}
								_nodeConnexion.Attributes["user"].InnerText = _srvWeb.getUser();
								_nodeConnexion.Attributes["pass"].InnerText = _srvWeb.getPwd();
							}
						}
					}
				}

				XmlNode _xmlNodeSolution = _xmlDocGetX3World.ImportNode(_xmlNodeItem, true);
				_xmlDocGetX3World.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(_xmlNodeSolution);
			}

			// On publish les dossiers spécifiques à true
			XmlNodeList _nlDossier = _xmlDocGetX3World.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
			foreach (XmlNode _xmlNodeDossier in _nlDossier) {
				if (_xmlNodeDossier.Attributes["coche"].InnerText == "yes") {
					_xmlNodeDossier.Attributes.Remove(_xmlNodeDossier.Attributes["coche"]);
				} else {
					_xmlNodeDossier.ParentNode.RemoveChild(_xmlNodeDossier);
				}
			}
			
			// Cryptage du user des connexions
			XmlNodeList _xmlNodeListPassConnexion = _xmlDocGetX3World.SelectNodes("/x3webadmin/request/data/solutions/solution/connexions/connexion");
			foreach (XmlNode _xmlNodeConnexion in _xmlNodeListPassConnexion) {
				_xmlNodeConnexion.Attributes["user"].InnerText = AdxServeur.cryptPasswd(_xmlNodeConnexion.Attributes["user"].InnerText);
			}

			// Appel du dialogue progress pour lancement de la commande
			// Pas de solution sélectionnée (dernier paramètre)
			JavaServerConfigurator _javaserverConf = new JavaServerConfigurator(_xmlJavaServer,"setx3world",_xmlDocGetX3World, null, _javaserverCtrl, _cfgConfig);
			AdxFrmProgress _adxfrmProgress = new AdxFrmProgress(_javaserverConf, _cfgConfig);
			_adxfrmProgress.StrTitre = _txtHelper.getText("tipApplyPublish");
			_adxfrmProgress.ShowDialog();
			// On met la trace du dialog progress
			if(_traceHelper != Config.GLOBALTRACE){
				_traceHelper.info("------------------------------------------------------------------\r\n"+_adxfrmProgress.StrTrace);
			}
			// Suppression du getx3world du JavaServer
			if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") != null) {
				_xmlJavaServer.DocumentElement.RemoveChild(_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world"));
			}
			_javaserverScopePane.loadJavaServer(_xmlJavaServer);
			refresh_ButtonClick(null, null);
		}
		/// <summary>
		/// Unpublishes the selected solution by sending every other row's solution with the
		/// delx3world command.
		/// </summary>
		protected virtual void ButtonDel_Click(object sender, EventArgs e) {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			// Only rows whose error column reads "no" can be unpublished; gray rows of non-local
			// solutions are refused silently.
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 0
				&& listView1.SelectedItems[0].SubItems[3].Text == _txtHelper.getText("motNo")
				) {				
				//Construction du document
				XmlDocument _xmlDocGetX3World = new XmlDocument();
				_xmlDocGetX3World.LoadXml("<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");

				foreach (ListViewItem _lvItem in listView1.Items){
					// The selected row is left out, so the resulting request lists all
					// publications except the one being removed.
					if(_lvItem!=listView1.SelectedItems[0]){
						XmlNode _xmlNodeItem = (XmlNode)_lvItem.Tag;

						// si on publish une solution de type A, il faut mettre à jour le user et le pass
						XmlNodeList _nodesConnexion = _xmlNodeItem.SelectNodes("./connexions/connexion");
						foreach(XmlNode _nodeConnexion in _nodesConnexion) {	 
							if(_lvItem.ImageIndex>0){
								string sHostPhysique = _nodeConnexion.SelectSingleNode("./host").Attributes["id"].InnerText;
								string sPortPhysique = _nodeConnexion.SelectSingleNode("./port").Attributes["id"].InnerText;

								if(_nodeConnexion.Attributes["user"].InnerText==""){						
									Serveur _srvWeb = new Serveur(sHostPhysique, sPortPhysique, "", "", _cfgConfig);
									while(_srvWeb.getUser()==""){			
										if(!_javaserverCtrl.chargeServeur(_srvWeb, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig)) {
											return;
										}
										_nodeConnexion.Attributes["user"].InnerText = _srvWeb.getUser();
										_nodeConnexion.Attributes["pass"].InnerText = _srvWeb.getPwd();
									}
								}
							}
						}

						XmlNode _xmlNodeSolution = _xmlDocGetX3World.ImportNode(_xmlNodeItem, true);
						_xmlDocGetX3World.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(_xmlNodeSolution);
					}
				}
			
				// On publish les dossiers spécifiques à true
				XmlNodeList _nlDossier = _xmlDocGetX3World.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
				foreach (XmlNode _xmlNodeDossier in _nlDossier) {
					if (_xmlNodeDossier.Attributes["coche"].InnerText == "yes") {
						_xmlNodeDossier.Attributes.Remove(_xmlNodeDossier.Attributes["coche"]);
					} else {
						_xmlNodeDossier.ParentNode.RemoveChild(_xmlNodeDossier);
					}
				}
			
				// Cryptage du user des connexions
				XmlNodeList _xmlNodeListPassConnexion = _xmlDocGetX3World.SelectNodes("/x3webadmin/request/data/solutions/solution/connexions/connexion");
				foreach (XmlNode _xmlNodeConnexion in _xmlNodeListPassConnexion) {
					_xmlNodeConnexion.Attributes["user"].InnerText = AdxServeur.cryptPasswd(_xmlNodeConnexion.Attributes["user"].InnerText);
				}
				
				XmlNode _xmlNodeItem_Sel = ((XmlNode)listView1.SelectedItems[0].Tag);
				// la récupere à partir de la liste des solutions pour framework compatible
				IAdxSolution _solA = (IAdxSolution)ModuleCtrl.getSolutionListDelegate()[_xmlNodeItem_Sel.Attributes["id"].InnerText];
				// Confirmation comes after any credential prompts; answering anything but Yes
				// sends nothing.
				if(DialogResult.Yes != MessageBox.Show(_txtHelper.getText("msgUnpubAsk") + _txtHelper.getText("motYes") + " / " + _txtHelper.getText("motNo") + " ?", _txtHelper.getText("titUnpubSol"), MessageBoxButtons.YesNo, MessageBoxIcon.Question)){
					return;
				}

				// Appel du dialogue progress pour lancement de la commande
				JavaServerConfigurator _javaserverConf = new JavaServerConfigurator(_xmlJavaServer,"delx3world",_xmlDocGetX3World, _solA, _javaserverCtrl, _cfgConfig);
				AdxFrmProgress _adxfrmProgress = new AdxFrmProgress(_javaserverConf, _cfgConfig);
				_adxfrmProgress.StrTitre = _txtHelper.getText("tipUnpublish");
				_adxfrmProgress.ShowDialog();
				// On met la trace du dialog progress
				if(_traceHelper != Config.GLOBALTRACE){
					_traceHelper.info("------------------------------------------------------------------\r\n"+_adxfrmProgress.StrTrace);
				}
				// Suppression du getx3world du JavaServer
				if (_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world") != null) {
					_xmlJavaServer.DocumentElement.RemoveChild(_xmlJavaServer.DocumentElement.SelectSingleNode("./getx3world"));
				}
				_javaserverScopePane.loadJavaServer(_xmlJavaServer);
				refresh_ButtonClick(null, null);
			}
			
		}

		/// <summary>
		/// Double-clicking a connexion asks for its credentials, prefilled with the current user
		/// and an empty password, and stores them in the connexion node and the row.
		/// </summary>
		protected virtual void listview3_itemactivate(object sender, EventArgs e) {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			if(listView3.SelectedItems != null && listView3.SelectedItems.Count > 0){
				
				XmlNode _xmlNodeConnexion = (XmlNode)listView3.SelectedItems[0].Tag;
				string _strServeurName = listView3.SelectedItems[0].SubItems[0].Text;
				Serveur _serveur = ServeurProvider.getServeur(_strServeurName, _cfgConfig);
				_serveur.setUser(listView3.SelectedItems[0].SubItems[2].Text);
				_serveur.setPwd("");
				// The port shown in the row overrides whatever port the provider's server has.
				_serveur.setPort(listView3.SelectedItems[0].SubItems[1].Text);
				if(_javaserverCtrl.chargeServeur(_serveur, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig)) {
					_xmlNodeConnexion.Attributes["user"].InnerText = _serveur.getUser();
					_xmlNodeConnexion.Attributes["pass"].InnerText = _serveur.getPwd();
					// Actualise le screen
					listView3.SelectedItems[0].SubItems[2].Text = _serveur.getUser();
					listView3.SelectedItems[0].SubItems[3].Text = _serveur.getPwd();
					// Only a confirmed prompt marks the panel modified; a cancelled one changes
					// nothing.
					_bHasModif = true;
				}
			}
		}
		/// <summary>
		/// Opens an input dialog for hostnamepublic or portpublicof and writes the result into the
		/// http attribute and the row; other attributes only show a locked message.
		/// </summary>
		protected virtual void listview4_itemactivate(object sender, EventArgs e) {
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			if(listView4.SelectedItems != null && listView4.SelectedItems.Count > 0){
				if(listView4.SelectedItems[0].SubItems[1].Text == "hostnamepublic"){
					// Pour Hostname
					XmlAttribute _xmlAttrHostname = (XmlAttribute)listView4.SelectedItems[0].Tag;
					string _strLabel = _txtHelper.getText("lblhostnamepublic");
					string _strInfo = _txtHelper.getText("ckbhostnamepublic");
					XmlDocument _xmlDocParam = new XmlDocument();
                    _xmlDocParam.LoadXml("<param id=\"hostnamepublic\"><label></label><info></info><value_current>" + _xmlAttrHostname.InnerText + "</value_current><value_init>" + _xmlAttrHostname.InnerText + "</value_init></param>");
					// Label and info are stored under an element named after the configured
					// language code in lower case, which is how Frm_Saisie is given localized
					// texts.
					XmlNode _xmlNodeLabel = _xmlDocParam.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					_xmlNodeLabel.InnerText = _strLabel;
					_xmlDocParam.SelectSingleNode("/param/label").AppendChild(_xmlNodeLabel);
					XmlNode _xmlNodeInfo = _xmlDocParam.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					_xmlNodeInfo.InnerText = _strInfo;
					_xmlDocParam.SelectSingleNode("/param/info").AppendChild(_xmlNodeInfo);
					XmlDocument _xmlDocDatatype = new XmlDocument();
					_xmlDocDatatype.LoadXml("<datatype id=\"server\"><type>A</type><format>K:250X</format></datatype>");

					Frm_Saisie _frmSaisie = new Frm_Saisie(_xmlDocParam.DocumentElement, _xmlDocDatatype.DocumentElement, "hostnamepublic", _cfgConfig);
					if(_frmSaisie.ShowDialog() == DialogResult.OK){
						_xmlAttrHostname.InnerText = _frmSaisie.StrValue;
						listView4.SelectedItems[0].SubItems[2].Text = _xmlAttrHostname.InnerText;
						_bHasModif = true;
					}
				} else if(listView4.SelectedItems[0].SubItems[1].Text == "portpublicof"){
					// Pour portpublicof
					XmlAttribute _xmlAttrPort = (XmlAttribute)listView4.SelectedItems[0].Tag;
					string _strLabel = _txtHelper.getText("lblportpublicof");
					string _strInfo = _txtHelper.getText("ckbportpublicof");
					XmlDocument _xmlDocParam = new XmlDocument();
                    _xmlDocParam.LoadXml("<param id=\"portpublicof\"><label></label><info></info><value_current>" + _xmlAttrPort.InnerText + "</value_current><value_init>" + _xmlAttrPort.InnerText + "</value_init></param>");
					XmlNode _xmlNodeLabel = _xmlDocParam.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					_xmlNodeLabel.InnerText = _strLabel;
					_xmlDocParam.SelectSingleNode("/param/label").AppendChild(_xmlNodeLabel);
					XmlNode _xmlNodeInfo = _xmlDocParam.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					_xmlNodeInfo.InnerText = _strInfo;
					_xmlDocParam.SelectSingleNode("/param/info").AppendChild(_xmlNodeInfo);
					XmlDocument _xmlDocDatatype = new XmlDocument();
					// Port input is limited to the range 1024 to 65535 by the datatype's min and
					// max.
					_xmlDocDatatype.LoadXml("<datatype id=\"portnumber\"><type>L</type><min>1024</min><max>65535</max><format>N:6#</format><like>[0-9]</like></datatype>");

					Frm_Saisie _frmSaisie = new Frm_Saisie(_xmlDocParam.DocumentElement, _xmlDocDatatype.DocumentElement, "portpublicof", _cfgConfig);
					if(_frmSaisie.ShowDialog() == DialogResult.OK){
						// The attribute is the row's Tag, so the new value goes straight into the
						// solution node used by the next publish.
						_xmlAttrPort.InnerText = _frmSaisie.StrValue;
						listView4.SelectedItems[0].SubItems[2].Text = _xmlAttrPort.InnerText;
						_bHasModif = true;
					}
				}else{
					// On affiche une message box pour notifier les parametres non accessible
					MessageBox.Show(_txtHelper.getText("msgLockedParam"));
				}
			}
		}

		/// <summary>
		/// Accepts any solution: returns true whatever the argument.
		/// </summary>
		public bool verifSolution(IAdxSolution pAdxSol){
			return true;
		}

		public void HelpJavaServer(object sender, EventArgs e){
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			// On affiche l'aide
            BeldeLix.Console.Resources.Help.HelpObject _hpHelp = (BeldeLix.Console.Resources.Help.HelpObject)RessourceHelper.getResource(BeldeLix.Console.Resources.ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			// When the help resource cannot be obtained nothing is shown; a new Button serves as
			// the help's parent control.
			if (_hpHelp != null) {
				_hpHelp.ShowHelpTopic(new Button(), "CONSOLE/SRVJAVA.htm");
			}
		}
	}
}
