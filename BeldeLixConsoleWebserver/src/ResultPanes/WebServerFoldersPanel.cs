/*
 * Lists the solutions a web server publishes and lets the user add, change or withdraw them.
 * load() resets the panel and checks the WEB component. launch() then reads the server's
 * getx3world reply, or its cached copy, merges each solution with the locally known one and gives
 * every listView1 row an XML node as Tag. Selecting a row fills the detail tabs and combo boxes
 * from that node, and the edit handlers write straight back into it. The add, publish and
 * unpublish actions copy all Tag nodes into one setx3world request, filter it, run it through
 * WebConfigurator and reload.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

using log4net;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.Forms;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Webserver.Configurators;
using BeldeLix.Console.Webserver.Components;

namespace BeldeLix.Console.Webserver.ResultPanes
{
	/// <summary>
	/// BeldeLix.Console.Webserver.ResultPanes.WebServerFoldersPanel.
	/// </summary>
	public class WebServerFoldersPanel : WebServerPanelBase
	{
		/// <summary>
		/// One logger is shared by every instance. Each method logs its own name at Info level, and
		/// the main constructor also logs its arguments at Debug level.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Print server choice for the selected solution. Each entry is an OptionItem whose
		/// ObjValue is a printserver node, and changing the choice rewrites the "selected" flags on
		/// those nodes.
		/// </summary>
		private ComboBox comboBox1;
		/// <summary>
		/// Doc server choice, built the same way as comboBox1 but over the solution's doc nodes.
		/// </summary>
		private ComboBox comboBox2;
		private Label label5;
		private Label label6;
		private Panel panel7;
		private Label label4;
		private ColumnHeader columnHeader9;
		private ColumnHeader columnHeader8;
		private ColumnHeader columnHeader7;
		/// <summary>
		/// Shows the attributes of the solution's http node, one row per attribute, each row tagged
		/// with its XmlAttribute.
		/// </summary>
		private ListView listView4;
		private Panel panel6;
		private ColumnHeader column4;
		private ColumnHeader column3;
		private ColumnHeader column2;
		private ColumnHeader column1;
		private ColumnHeader columnHeader6;
		private ColumnHeader columnHeader5;
		private ColumnHeader columnHeader4;
		private ColumnHeader columnHeader3;
		private ColumnHeader columnHeader2;
		private ColumnHeader columnHeader1;
		/// <summary>
		/// Shows the solution's connexions as host, port, user and password rows, each row tagged
		/// with its connexion node.
		/// </summary>
		private ListView listView3;
		private Panel panel5;
		private Panel panel4;
		/// <summary>
		/// Checkbox list of the solution's folders. Each item is tagged with its dossier node,
		/// whose "coche" attribute follows the check box.
		/// </summary>
		private ListView listView2;
		private Panel panel3;
		/// <summary>
		/// Top list of published solutions. Each row's Tag is the solution XmlNode that the detail
		/// tabs show and the publish actions send. The columns are id, label, published folder ids
		/// and the locked word.
		/// </summary>
		private ListView listView1;
		private Splitter splitter1;
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Shared by all four lists and the tab headers. The constructor fills indexes 0 to 12 with
		/// fixed icons, and launch() appends one product icon for each row it builds from a
		/// product.
		/// </summary>
		private ImageList imageList1;
		private TabPage tabOdbc;

		private TabPage tabAdxSrv;
		private TabPage tabDossiers;
		private TabControl tabControl1;
		/// <summary>
		/// False while lists are filled in code, so ItemCheckChanged ignores the check events that
		/// filling raises. Each method that lowers it raises it again at its end.
		/// </summary>
		private bool bItemCheckOk = true;

		#region Constructeurs

		/// <summary>
		/// Builds the controls, applies the localized texts from _txtHelper and loads the icons
		/// through RessourceHelper with _cfgConfig. Every detail tab, list and combo box starts
		/// disabled, and afficheSelectedSol enables them once a row is selected.
		/// </summary>
		public WebServerFoldersPanel(ModuleWebServer pmodWebServer, XmlDocument pxmlWebServer, Config pConfig) : base (pmodWebServer, pxmlWebServer, pConfig)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[pmodWebServer=\"" + pmodWebServer + "\",pxmlWebServer=\"" + pxmlWebServer + "\",pConfig=\"" + pConfig + "\"]"); }

			// The controls are created by this call, so it must come before any text, icon or
			// state is set on them.
			InitializeComponent();

			// label3 and icoSol are not declared in this class, so they come from
			// WebServerPanelBase. They form the panel's title line.
			label3.Text = _txtHelper.getText("tbcPublications");
            icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub32.ico", _cfgConfig)).ToBitmap();

			// Header texts come from resource keys. The keys are fixed here, and the shown words
			// depend on the configured language.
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

			columnHeader7.Text = _txtHelper.getText("hdrAttributes");
			columnHeader8.Text = _txtHelper.getText("hdrId");
			columnHeader9.Text = _txtHelper.getText("hdrValue");

			// These texts replace the "tabPageN" placeholders set in InitializeComponent.
			tabDossiers.Text = _txtHelper.getText("tbcPubFolders");
			tabAdxSrv.Text = _txtHelper.getText("tbcSrvSolution");
			tabOdbc.Text = _txtHelper.getText("tbcSrvPubWeb");

			label4.Text = _txtHelper.getText("lblPublishInfo");
			label5.Text = _txtHelper.getText("lblDefaultSrvReport");
			label6.Text = _txtHelper.getText("lblDefaultDocSrv");

			// The order of these Add calls fixes the image indexes used below. 6, 7 and 9 are the
			// folders, servers and publication tab icons.
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "main16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "test16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "lstfld16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "2servers16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "odbc16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16.ico", _cfgConfig)));
			imageList1.Images.Add(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "verrou16.ico", _cfgConfig)));

			tabDossiers.ImageIndex = 6;
			tabAdxSrv.ImageIndex = 7;
			tabOdbc.ImageIndex = 9;

			// Nothing is editable until a row in listView1 is selected. load() and each new
			// selection return the panel to this state.
			tabDossiers.Enabled = false;
			tabAdxSrv.Enabled = false;
			tabOdbc.Enabled = false;

			listView2.Enabled = false;
			listView3.Enabled = false;
			listView4.Enabled = false;

			comboBox1.Enabled = false;
			comboBox2.Enabled = false;
		}

        /// <summary>
        /// Builds only the controls. No text, icon or disabled state is applied, unlike the
        /// constructor that takes a module, an XML document and a config.
        /// </summary>
        public WebServerFoldersPanel() : base()
		{
			InitializeComponent();
		}

		#endregion

		#region Composants d?inition d?interface

		/// <summary>
		/// Docks listView1 and splitter1 to the top of panel2 and lets tabControl1 fill the rest.
		/// Controls added later dock first, so listView1 sits above the splitter. It also wires the
		/// handlers: selection on listView1, ItemCheck on listView2, ItemActivate on listView3 and
		/// listView4, and SelectedIndexChanged on both combo boxes. panel1 and panel2 come from the
		/// base class and are suspended and resumed with the rest.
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
			this.panel7 = new System.Windows.Forms.Panel();
			this.comboBox1 = new System.Windows.Forms.ComboBox();
			this.comboBox2 = new System.Windows.Forms.ComboBox();
			this.label5 = new System.Windows.Forms.Label();
			this.label6 = new System.Windows.Forms.Label();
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
			this.panel7.SuspendLayout();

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
			listView1.SelectedIndexChanged += new System.EventHandler(this.ListView1SelectedIndexChanged);
			this.listView1.View = System.Windows.Forms.View.Details;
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
            listView2.ItemCheck += new ItemCheckEventHandler(this.ItemCheckChanged);
			this.listView2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView2.FullRowSelect = true;
			this.listView2.Location = new System.Drawing.Point(0, 0);
			this.listView2.MultiSelect = false;
			this.listView2.Name = "listView2";
			this.listView2.Size = new System.Drawing.Size(566, 155);
			this.listView2.SmallImageList = this.imageList1;
			this.listView2.TabIndex = 1;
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
			this.panel5.Controls.Add(this.panel7);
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
            listView3.ItemActivate += new EventHandler(this.listview3_itemactivate);
			this.listView3.Location = new System.Drawing.Point(0, 0);
			this.listView3.MultiSelect = false;
			this.listView3.Name = "listView3";
			this.listView3.Size = new System.Drawing.Size(566, 203);
			this.listView3.SmallImageList = this.imageList1;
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
            listView4.ItemActivate += new EventHandler(this.listview4_itemactivate);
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
			// panel7
			// 
			this.panel7.Controls.Add(this.label6);
			this.panel7.Controls.Add(this.label5);
			this.panel7.Controls.Add(this.comboBox2);
			this.panel7.Controls.Add(this.comboBox1);
			this.panel7.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel7.Location = new System.Drawing.Point(0, 131);
			this.panel7.Name = "panel7";
			this.panel7.Size = new System.Drawing.Size(566, 92);
			this.panel7.TabIndex = 1;
			// 
			// comboBox1
			// 
			this.comboBox1.Anchor = ((System.Windows.Forms.AnchorStyles) (((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.comboBox1.Location = new System.Drawing.Point(231, 13);
            this.comboBox1.Name = "comboBox1";
            comboBox1.SelectedIndexChanged += new System.EventHandler(this.conmbobox1_selectindexchanged);
			this.comboBox1.Size = new System.Drawing.Size(320, 21);
			this.comboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox1.TabIndex = 0;
			// 
			// comboBox2
			// 
			this.comboBox2.Anchor = ((System.Windows.Forms.AnchorStyles) (((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.comboBox2.Location = new System.Drawing.Point(231, 42);
            this.comboBox2.Name = "comboBox2";
            comboBox2.SelectedIndexChanged += new System.EventHandler(this.conmbobox2_selectindexchanged);
			this.comboBox2.Size = new System.Drawing.Size(320, 21);
			this.comboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox2.TabIndex = 1;
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(8, 13);
			this.label5.Name = "label5";
            this.label5.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label5.Size = new System.Drawing.Size(209, 21);
			this.label5.TabIndex = 2;
			this.label5.Text = "label5";
			// 
			// label6
			// 
			this.label6.Location = new System.Drawing.Point(8, 42);
			this.label6.Name = "label6";
            this.label6.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label6.Size = new System.Drawing.Size(207, 42);
			this.label6.TabIndex = 3;
			this.label6.Text = "label6";

			this.Name = "WebServerFoldersPanel";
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
			this.panel7.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		#endregion

		#region Definition de  l?interface Menu et de la barre de bouttons

		/// <summary>
		/// Builds the Action menu. The array order is the order shown, with a separator between the
		/// publish and refresh entries. Add and delete are wired through Clicked, the others
		/// through the constructor's handler argument, and all share the toolbar's handlers.
		/// </summary>
		protected override void constructActionMenu()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

			CMenuEntry menuButtonAdd = new CMenuEntry(_txtHelper.getText("tipAddPublish"), ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig)));
            menuButtonAdd.Clicked += new EventHandler(this.ButtonAdd_Click);
			
			CMenuEntry menubuttoDel = new CMenuEntry(_txtHelper.getText("tipDelPublish"), ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig)));
			menubuttoDel.Clicked += new EventHandler(this.ButtonDel_Click);

			CMenuEntry menubuttonPublish = new CMenuEntry(_txtHelper.getText("tipApplyPublish"), ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig)),

                new EventHandler(this.ButtonPublish_Click));

			CMenuEntry menubuttonBarre = new CMenuEntry();
			menubuttonBarre.Separator = true;

            CMenuEntry menuButtonHelp = new CMenuEntry(_txtHelper.getText("btnHelp"), ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig)),
                    new System.EventHandler(HelpWeb));

            CMenuEntry menuButtonRefresh = new CMenuEntry(_txtHelper.getText("btnRefresh"), ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig)),
                     new System.EventHandler(this.refresh_ButtonClick));

			this._actionMenu = new CMenuEntry[] { menuButtonAdd, menubuttoDel, menubuttonPublish, menubuttonBarre, menuButtonRefresh, menuButtonHelp };
		}

		/// <summary>
		/// Builds the toolbar with the same actions and icons as the menu. Add, delete and publish
		/// show a text and a tooltip, while refresh and help show only a tooltip.
		/// </summary>
		protected override void contructActionToolBar()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

			CToolBarButton buttonAdd = new CToolBarButton(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", _cfgConfig)));
			buttonAdd.Clicked += new EventHandler(this.ButtonAdd_Click);
			buttonAdd.ToolTipText = _txtHelper.getText("tipAddPublish");
			buttonAdd.Text = _txtHelper.getText("btnAddPublish");

			CToolBarButton buttonDel = new CToolBarButton(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", _cfgConfig)));
            buttonDel.Clicked += new EventHandler(this.ButtonDel_Click);
			buttonDel.ToolTipText = _txtHelper.getText("tipDelPublish");
			buttonDel.Text = _txtHelper.getText("btnUnpublish");

			CToolBarButton buttonPublish = new CToolBarButton(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig)));
    		buttonPublish.Clicked += new EventHandler(this.ButtonPublish_Click);
			buttonPublish.ToolTipText = _txtHelper.getText("tipApplyPublish");
			buttonPublish.Text = _txtHelper.getText("btnPublish");

			// A button built with no icon and with Separator set only draws the gap between
			// publish and refresh.
			CToolBarButton buttonDistrib = new CToolBarButton();
			buttonDistrib.Separator = true;

            CToolBarButton buttonRefresh = new CToolBarButton(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig)),
                     new System.EventHandler(this.refresh_ButtonClick));
            buttonRefresh.ToolTipText = _txtHelper.getText("tipRefreshScreen");

            CToolBarButton buttonHelp = new CToolBarButton(((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig)),
                new System.EventHandler(HelpWeb));
            buttonHelp.ToolTipText = _txtHelper.getText("tipHelp");

            this._actionToolBar = new CToolBarButton[] { buttonAdd, buttonDel, buttonPublish, buttonDistrib, buttonRefresh, buttonHelp };
		}

		#endregion

		#region Accesseurs

		/// <summary>
		/// Tells the base class which web server screen this panel is. Here it is always FOLDERS.
		/// </summary>
		protected override WebServerScreenType ScreenType
		{
			get
			{
				if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

				return WebServerScreenType.FOLDERS;
			}
		}

		#endregion
	
		#region Evenements

		/// <summary>
		/// Clears all four lists and disables the detail controls before loading, so no row or
		/// detail from an earlier load stays on screen. The result is base.load()'s result, or
		/// false when the WEB component is not active.
		/// </summary>
		public override Boolean load()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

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

			comboBox1.Enabled = false;
			comboBox2.Enabled = false;
			
			// The lists are rebuilt here, so any earlier edit is dropped and the modification flag
			// starts clear.
			_bHasModif = false;

			XmlDocument xmlCompDoc = new XmlDocument();
			// The module element is copied into its own document before the WEB component parses
			// it.
			xmlCompDoc.LoadXml(_xmlWebServer.DocumentElement.SelectSingleNode("./module").OuterXml);
			// The factory builds the WEB component from its type name, and fromXml fills it from
			// the copied module element. Only its Status is used here.
			IAdxComponent compPubli = CAdxComponentFactory.getAdxComponentFromType("WEB", true, _cfgConfig).fromXml(xmlCompDoc);

			// When the WEB component is not fully initialised, the base still loads but this
			// returns false after an error box.
			if(compPubli.Status != CAdxComponentStatus.ACTIVE)
			{
				base.load();
				MessageBox.Show(_txtHelper.getText("msgWebNeedConfig"), _txtHelper.getText("titPublication"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			return base.load();
		}

		/// <summary>
		/// Reads the publication set from the web server and fills listView1. It works only when
		/// the server loads and connects; otherwise it shows the error and returns with the list
		/// empty.
		/// </summary>
		public override void launch()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

			// The server to administer is named by the module's component.web.servername element.
			// If chargeServeur does not accept it, the rest of launch is skipped.
			Serveur srvWebAdm = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);
			if(_webCtrl.chargeServeur(srvWebAdm, _cfgConfig))
			{
                // sadFsq carries the admin requests of this launch. It is closed at the end of the
                // block once the server has accepted the connect.
                SadFsq sadFsq = new SadFsq(srvWebAdm, _cfgConfig);

                // connect returns the server's response text. Anything other than CST_RESPONSE_OK
                // sets the status line, shows the text in an error box and ends launch with
                // listView1 empty.
                String strResponse = sadFsq.connect();
				if(strResponse != AdxServeur.CST_RESPONSE_OK)
				{
					_webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strResponse, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK,MessageBoxIcon.Error);
					return;
				}

				// The wait alert stays up while the reply is read and the rows are built.
				// closeAlert at the end of the block removes it.
				_webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgRecupPub"));

				XmlDocument xmlResult = null;
				// A getx3world reply cached in _xmlWebServer is reused instead of querying the
				// server again. The publish actions remove that cache.
				if(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") != null)
				{
					xmlResult = new XmlDocument();
					// The cached x3webadmin element is imported into a fresh document, so
					// xmlResult has the same root as a live reply and the XPath queries below work
					// on both.
					xmlResult.AppendChild(xmlResult.ImportNode(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world/x3webadmin"), true));
					strResponse = "OK";
				}
				else 
				{
                    // AdxAdminRequest sends the getx3world request built by getXmlRequest and
                    // fills xmlResult. Its return value is compared with "OK" below.
                    strResponse = _webCtrl.AdxAdminRequest(_xmlWebServer, sadFsq, _webCtrl.getXmlRequest(_xmlWebServer, "getx3world"), out xmlResult);
				}

				if(strResponse == "OK")
				{
					
					// The first successful reply is cached under getx3world for later launches.
					if(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") == null)
					{
						// ImportNode copies the reply into _xmlWebServer. The cache and xmlResult
						// are separate trees, so the "coche" attributes added to xmlResult nodes
						// below never reach the cache.
						XmlNode nodeAdmx = _xmlWebServer.CreateElement("getx3world");
						nodeAdmx.AppendChild(_xmlWebServer.ImportNode(xmlResult.DocumentElement, true));
						_xmlWebServer.DocumentElement.AppendChild(nodeAdmx);
					}

					// One row is built per solution node. A reply with no solution leaves
					// listView1 empty.
					XmlNodeList lstPublishSols = xmlResult.SelectNodes("/x3webadmin/reply/data/solutions/solution");

					// Locally known solutions, looked up by the id of each published solution.
					CAdxSolutionList lstSol = ModuleCtrl.getSolutionListDelegate();

					if(lstPublishSols.Count > 0)
					{
						foreach(XmlNode nodePublishSol in lstPublishSols)
						{
							// The id is both the lookup key in lstSol and the first column's text,
							// which ButtonAdd_Click compares with a solution Name.
							string strSolName = nodePublishSol.Attributes["id"].InnerText;

							string hostnameAdx = null;

							try
							{
								// hostnameAdx stays null if the solution has no applisrv connexion
								// or the name lookup fails.
								hostnameAdx = Serveur.getFullHostName(nodePublishSol.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText, _cfgConfig);
							}
							catch(Exception) {}
							
							string strServerName = "";
							string strLabel = "";
							string strFolders = "";
							// Default locked word. Only the branch for solutions not matched
							// locally switches it to motYes, and ButtonDel_Click refuses any row
							// not reading motNo.
							string strChecked = _txtHelper.getText("motNo");
							int iIcon = 0;
							ListViewItem lvwItem = null;

							// The wait alert is raised again for each solution while its row is
							// built.
							_webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgRecupPub"));

							if(lstSol.Contains(strSolName))
							{
								strServerName = Serveur.getFullHostName(((IAdxSolution)lstSol[strSolName]).Server, _cfgConfig);
							}
							// The server data is merged into a locally known solution only when
							// that solution runs on the same host as the publication's applisrv
							// connexion. A solution not known locally keeps strServerName empty,
							// and a failed lookup leaves hostnameAdx null. Either case takes the
							// else branch: a gray, locked row built from the server data, with
							// image 0.
							if(strServerName == hostnameAdx)
							{
								//la solution appelante est défini sur le server, recupération dans la solution sinon on utilise la solution récupéré.
								try
								{
									// The local solution is taken from lstSol by the same id as
									// strSolName.
									IAdxSolution sol = (IAdxSolution)lstSol[nodePublishSol.Attributes["id"].InnerText];
									// createNewNodeSolution builds a new solution document from
									// the local solution. The folders, credentials, http values,
									// print server and doc server below are filled into this
									// document from the server's reply.
									XmlDocument xmlSolution = _webCtrl.createNewNodeSolution(_xmlWebServer, sol);
									if(xmlSolution == null)
									{
										// A null document is turned into an exception, so the
										// catch below builds the red row from server data instead.
										throw new ApplicationException();
									}

									XmlNodeList lstDirs = nodePublishSol.SelectNodes("./dossiers/dossier");

									foreach(XmlNode nodeDir in lstDirs)
									{
										// Folders published on the server become checked in the
										// freshly built local solution. The published ids are also
										// collected, space separated, for the third column. For
										// example, folders A and B give " A B".
										if(xmlSolution.SelectSingleNode("/solution/dossiers/dossier[@id='" + nodeDir.Attributes["id"].InnerText + "']") != null)
										{
											xmlSolution.SelectSingleNode("/solution/dossiers/dossier[@id='" + nodeDir.Attributes["id"].InnerText + "']").Attributes["coche"].InnerText = "yes";
											strFolders = strFolders + " " + nodeDir.Attributes["id"].InnerText;
										}
									}

									// Connexions are matched first by id and then, below, by full
									// host name.
									XmlNodeList lstServers = nodePublishSol.SelectNodes("./connexions/connexion");
									
									foreach(XmlNode nodeServer in lstServers)
									{
										string strConnectId = nodeServer.Attributes["id"].InnerText;
										
										XmlNodeList lstPublish = xmlSolution.SelectNodes("/solution/connexions/connexion[@id='" + strConnectId + "']");
										
										foreach(XmlNode nodeSubPublish in lstPublish)
										{
											string strHostNameAdx = nodeSubPublish.SelectSingleNode("./host").Attributes["id"].InnerText;
											string strHostNameWeb = nodeServer.SelectSingleNode("./host").Attributes["id"].InnerText;
								
											// Host names are compared in full form so that a short
											// name and a qualified name of the same host match.
											// Only then are the published user and password copied
											// over.
											if(Serveur.getFullHostName(strHostNameAdx, _cfgConfig) == Serveur.getFullHostName(strHostNameWeb, _cfgConfig))
											{
												nodeSubPublish.Attributes["user"].InnerText = AdxServeur.decryptPasswd(nodeServer.Attributes["user"].InnerText);
												nodeSubPublish.Attributes["pass"].InnerText = nodeServer.Attributes["pass"].InnerText;
											}
										}
									}

									// The public port and host name published on the server
									// override the locally built values. A reply without an http
									// node throws here and leads to the red row.
									xmlSolution.SelectSingleNode("/solution/http").Attributes["portpublicof"].InnerText = nodePublishSol.SelectSingleNode("./http").Attributes["portpublicof"].InnerText;
									xmlSolution.SelectSingleNode("/solution/http").Attributes["hostnamepublic"].InnerText = nodePublishSol.SelectSingleNode("./http").Attributes["hostnamepublic"].InnerText;

									//printserver
									try
									{
										// A local printserver node is marked selected when
										// portpublicof, portnum and hostnamepublic equal the
										// published ones and the published hostname is empty or
										// both hostnames resolve to the same full name. Any
										// exception in this block is swallowed, so matching stops
										// there and the row is still built.
										Boolean bpsFound = false;
										XmlNodeList lstPrintServers = xmlSolution.SelectNodes("/solution/printserver");
										// Only the published solution's first printserver node is
										// compared.
										XmlNode nodePublSrv = nodePublishSol.SelectSingleNode("./printserver");
										foreach(XmlNode nodeSrv in lstPrintServers)
										{
											if((nodeSrv.Attributes["portpublicof"].InnerText == nodePublSrv.Attributes["portpublicof"].InnerText) && (nodeSrv.Attributes["portnum"].InnerText == nodePublSrv.Attributes["portnum"].InnerText) && (nodeSrv.Attributes["hostnamepublic"].InnerText == nodePublSrv.Attributes["hostnamepublic"].InnerText))
											{
												if((nodePublSrv.Attributes["hostname"].InnerText == "") || (Serveur.getFullHostName(nodeSrv.Attributes["hostname"].InnerText, _cfgConfig) == Serveur.getFullHostName(nodePublSrv.Attributes["hostname"].InnerText, _cfgConfig)))
												{
													nodeSrv.Attributes["selected"].InnerText = "yes";
													bpsFound = true;
												}
											}
										}
										if(!bpsFound)
										{
											xmlSolution.SelectSingleNode("./printserver").Attributes["selected"].InnerText = "yes";
										}
									} catch(Exception) {}

									//doc
									try
									{
										// A local doc node is marked selected when both url and
										// urlpublic equal those of the published doc. As with
										// print servers, any failure in this block is ignored and
										// the row is still built.
										Boolean bDocFound = false;
										XmlNodeList lstDocrootServers = xmlSolution.SelectNodes("/solution/doc");
										// Only the published solution's first doc node is
										// compared.
										XmlNode strRootDocSrv = nodePublishSol.SelectSingleNode("./doc");
										foreach(XmlNode nodeRootDoc in lstDocrootServers)
										{
											if((nodeRootDoc.Attributes["url"].InnerText == strRootDocSrv.Attributes["url"].InnerText) && (nodeRootDoc.Attributes["urlpublic"].InnerText == strRootDocSrv.Attributes["urlpublic"].InnerText))
											{
												nodeRootDoc.Attributes["selected"].InnerText = "yes";
												bDocFound = true;
											}
										}
										if(!bDocFound)
										{
											xmlSolution.SelectSingleNode("./doc").Attributes["selected"].InnerText = "yes";
										}
									} catch(Exception) {}
									
									// Only this branch fills the label. The other two branches
									// leave the second column empty.
									strLabel = sol.Label;

									// Images.Add returns the new image's index, which becomes the
									// row's icon.
									iIcon = imageList1.Images.Add(ModuleCtrl.getProductIcon(sol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
									
									string[] tbArgs = { strSolName, strLabel, strFolders, strChecked };
									lvwItem = new ListViewItem(tbArgs, iIcon);
									// The Tag is the fresh local document's root, so edits in the
									// detail tabs change this document and not the server reply.
									lvwItem.Tag = xmlSolution.DocumentElement;
								} 
								catch(Exception) // solution plus dispo, solution périmée, on utilise la récupère du serveur
								{
									//récupération dossiers
									foreach(XmlNode nodeDir in nodePublishSol.SelectNodes("./dossiers/dossier"))
									{
										//sauvegarde dans chaine
										strFolders = strFolders + " " + nodeDir.Attributes["id"].InnerText;
										//on coche tous les dossiers
										XmlAttribute nodeAttribute_1 = xmlResult.CreateAttribute("coche");
										// Every published folder gets coche="yes", so it shows
										// checked and passes the folder filter of the publish
										// actions.
										nodeAttribute_1.InnerText = "yes";
										nodeDir.Attributes.Append(nodeAttribute_1);
									}					

									// Product icons are appended after the fixed icons loaded in
									// the constructor, so each row gets a new image index at or
									// beyond the fixed set.
									iIcon = imageList1.Images.Add(ModuleCtrl.getProductIcon(nodePublishSol.Attributes["product"].InnerText, true, _cfgConfig).ToBitmap(), Color.Transparent);
									string[] tbArgs = { strSolName, strLabel, strFolders, strChecked };
									lvwItem = new ListViewItem(tbArgs, iIcon);
									// Red on white marks a row whose local data could not be used.
									// Its Tag is the server's solution node inside xmlResult.
									lvwItem.BackColor = Color.Red;
									lvwItem.ForeColor = Color.White;
									lvwItem.Tag = nodePublishSol;
								}
							}
							else
							{
								//récupération dossiers
								foreach(XmlNode nodeDir in nodePublishSol.SelectNodes("./dossiers/dossier"))
								{
									//sauvegarde dans chaine
									strFolders = strFolders + " " + nodeDir.Attributes["id"].InnerText;
									//on coche tous les dossiers
									XmlAttribute nodeAttribute_1 = xmlResult.CreateAttribute("coche");
									// The same marking as in the red-row branch, so every folder
									// of a locked row is also kept by the publish actions.
									nodeAttribute_1.InnerText = "yes";
									nodeDir.Attributes.Append(nodeAttribute_1);
								}

								// motYes marks the row locked, so ButtonDel_Click will not
								// unpublish it. The gray text sets it apart from editable rows.
								strChecked = _txtHelper.getText("motYes");
								string[] tbArgs = { strSolName, strLabel, strFolders, strChecked };
								lvwItem = new ListViewItem(tbArgs, iIcon);
								lvwItem.ForeColor = SystemColors.GrayText;
								lvwItem.Tag = nodePublishSol;
							}
							listView1.Items.Add(lvwItem);
						}
					}
				}
				else
				{
					// On a failed reply the alert is closed before the error box and the list
					// stays empty. closeAlert is called again just below.
					this._webScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errLoadPubs") + "\r\n" + strResponse, _txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK,MessageBoxIcon.Error);
				}

				this._webScopePane.Console.FastDialog.closeAlert();
				sadFsq.close();
			}
		}

		#endregion

		/// <summary>
		/// Rebuilds the three detail tabs and both combo boxes from the XML node in the item's Tag.
		/// The tabs stay disabled when the item shows the APPLIINOSTALL image, so that row can be
		/// viewed but not edited.
		/// </summary>
		private void afficheSelectedSol(ListViewItem pItemSelected)
		{
			// Setting lvwItem.Checked while filling listView2 raises ItemCheck. The flag makes
			// ItemCheckChanged ignore those events, so filling the list neither rewrites "coche"
			// nor sets _bHasModif. It must be true again before the method returns.
			bItemCheckOk = false;
			comboBox1.BeginUpdate();
			comboBox2.BeginUpdate();
			listView2.Items.Clear();
			listView3.Items.Clear();
			listView4.Items.Clear();
			comboBox1.Items.Clear();
			comboBox2.Items.Clear();
			tabDossiers.Enabled = false;
			tabAdxSrv.Enabled = false;
			tabOdbc.Enabled = false;
			listView2.Enabled = false;
			listView3.Enabled = false;
			listView4.Enabled = false;
			comboBox1.Enabled = false;
			comboBox2.Enabled = false;
			comboBox1.EndUpdate();
			comboBox2.EndUpdate();
			
			// The Tag is either a local solution root or a server solution node. Both have the
			// same child layout, which the queries below rely on.
			XmlNode node = (XmlNode)pItemSelected.Tag;
			string strSolName = node.Attributes["id"].InnerText;
			if(pItemSelected.ImageIndex != (int)TabPanesImages.APPLIINOSTALL)
			{
				tabDossiers.Enabled = true;
				tabAdxSrv.Enabled = true;
				tabOdbc.Enabled = true;

				listView2.Enabled = true;
				listView3.Enabled = true;
				listView4.Enabled = true;

				comboBox1.Enabled = true;
				comboBox2.Enabled = true;
			}
			
			XmlNodeList nodeDirs = node.SelectNodes("./dossiers/dossier");
			ArrayList lstItems = new ArrayList();

			this.listView2.BeginUpdate();
			foreach(XmlNode nodeDir in nodeDirs)
			{
			    // Index 1 is fld16.ico in the constructor's Add order. Archived folders use
			    // FOLDERARCHIVE instead.
			    int iIcon = 1;
				string strValue = nodeDir.Attributes["id"].InnerText;
				if(nodeDir.Attributes["archiveof"] != null)
				{
					iIcon = (int)TabPanesImages.FOLDERARCHIVE;
					// An archive folder reads "id (archiveof)". For example, folder "B" with
					// archiveof "A" shows "B (A)".
					strValue = strValue + " (" + nodeDir.Attributes["archiveof"].InnerText + ")";
				}
				ListViewItem lvwItem = new ListViewItem(strValue, iIcon);
				// The Tag lets ItemCheckChanged write the check state back into this dossier node.
				lvwItem.Tag = nodeDir;
				// Every dossier shown must carry "coche". Without it, this line throws.
				if(nodeDir.Attributes["coche"].InnerText == "yes")
				{
					lvwItem.Checked = true;
				}
				lstItems.Add(lvwItem);
			}
			
			if(lstItems.Count > 0)
			{
				// The items are added in one AddRange inside BeginUpdate and EndUpdate, so the
				// list redraws once.
				listView2.Items.AddRange((ListViewItem[])lstItems.ToArray(typeof(ListViewItem)));
			}
			this.listView2.EndUpdate();

			this.listView3.BeginUpdate();
			// portNum stays null when the solution has no applisrv connexion. Its port is used to tell
			// the two proxy icons apart.
			XmlNode nodeAppliPort = node.SelectSingleNode("./connexions/connexion[@applisrv='yes']/port");
			string portNum = (nodeAppliPort != null) ? nodeAppliPort.Attributes["id"].InnerText : null;
			XmlNodeList nodeServers = node.SelectNodes("./connexions/connexion");
			foreach(XmlNode nodeServer in nodeServers)
			{
				int iIcon = (int)TabPanesImages.SERVER;
				string strServer = nodeServer.SelectSingleNode("./host").Attributes["id"].InnerText;
				string strPort = nodeServer.SelectSingleNode("./port").Attributes["id"].InnerText;
				string strUser = nodeServer.Attributes["user"].InnerText;
				string strPwd = nodeServer.Attributes["pass"].InnerText;
				// Connexions without "applisrv" are proxies. A proxy sharing the application
				// server's port gets SPROXYSERVER, and any other proxy gets PROXYSERVER.
				Boolean bNoAppliServeur = (nodeServer.Attributes["applisrv"] == null);
				if(bNoAppliServeur)
				{
					if(strPort == portNum)
					{
						iIcon =  (int)TabPanesImages.SPROXYSERVER;
					}
					else
					{
						iIcon =  (int)TabPanesImages.PROXYSERVER;
					}
				}
				// The order matches listView3's columns: host, port, user, password.
				// listview3_itemactivate reads the host, port and user back by these positions.
				string[] tbArgs = { strServer, strPort, strUser, strPwd };
				ListViewItem lvwItem = new ListViewItem(tbArgs, iIcon);
				lvwItem.Tag = nodeServer;
				listView3.Items.Add(lvwItem);
			}
			this.listView3.EndUpdate();

			this.listView4.BeginUpdate();
			// Every attribute of the http node becomes one row. A solution without an http node
			// throws here.
			foreach(XmlAttribute nodeAttribute in node.SelectSingleNode("./http").Attributes)
			{
				// The first column is the attribute name looked up as a text key. The second keeps
				// the raw name, which listview4_itemactivate tests.
				string[] tbArgs = { _txtHelper.getText(nodeAttribute.Name), nodeAttribute.Name, nodeAttribute.InnerText };
				ListViewItem lvwItem = new ListViewItem(tbArgs);
				// Only hostnamepublic and portpublicof can be edited. Every other http attribute
				// is shown locked and dimmed, and listview4_itemactivate refuses it.
				if((nodeAttribute.Name != "hostnamepublic") && (nodeAttribute.Name != "portpublicof") )
				{
					lvwItem.ImageIndex = (int)TabPanesImages.LOCKED;
					lvwItem.ForeColor = Color.DimGray;
				}
				if(nodeAttribute.Name == "portpublicof")
				{
					// The portpublicof row is rebuilt with the "portpubliconf" label text. The
					// attribute name stays in the second column, where the edit handler looks for
					// it.
					string[] argtbArgs = { _txtHelper.getText("portpubliconf"), nodeAttribute.Name, nodeAttribute.InnerText };
					lvwItem = new ListViewItem(argtbArgs);
				}
				// Tagging the XmlAttribute itself lets listview4_itemactivate change the value in
				// place.
				lvwItem.Tag = nodeAttribute;
				listView4.Items.Add(lvwItem);
			}
			this.listView4.EndUpdate();
			comboBox1.BeginUpdate();
			comboBox2.BeginUpdate();
			XmlNodeList nodeDocs = node.SelectNodes("./doc");
			lstItems = new ArrayList();
			OptionItem itemChecked = null;
			foreach(XmlNode nodeDoc in nodeDocs)
			{
				// The text is filled just below. ToString returns it, so it is what the combo box
				// shows.
				OptionItem itemOption = new OptionItem("", nodeDoc);

				// An empty url gives an empty entry. An "id", when present, is shown as a "[ID:x]
				// " prefix.
				if(nodeDoc.Attributes["url"].InnerText == "")
				{
					itemOption.StrText = "";
				}
				else if (nodeDoc.Attributes["id"] != null)
				{
					// For example, id "2" and url "docroot" show "[ID:2] docroot".
					itemOption.StrText = "[ID:" + nodeDoc.Attributes["id"].InnerText + "] " + nodeDoc.Attributes["url"].InnerText;
				}
				else
				{
					itemOption.StrText = "" + nodeDoc.Attributes["url"].InnerText + "";
				}
				lstItems.Add(itemOption);
				// If several doc nodes read "yes", the last one in document order is preselected.
				if((nodeDoc.Attributes["selected"] != null) && (nodeDoc.Attributes["selected"].InnerText == "yes"))
				{
					itemChecked = itemOption;
				}
			}
			if(lstItems.Count > 0)
			{
				comboBox2.Items.AddRange(lstItems.ToArray());
				// The entry marked selected="yes" is preselected, otherwise the first entry.
				// Assigning it raises conmbobox2_selectindexchanged, which rewrites the "selected"
				// flags.
				if(itemChecked != null)
				{
					comboBox2.SelectedItem = itemChecked;
				}
				else
				{
					comboBox2.SelectedIndex = 0;
				}
			}

			
			XmlNodeList nodePSs = node.SelectNodes("./printserver");
			lstItems = new ArrayList();
			itemChecked = null;
			foreach(XmlNode nodePS in nodePSs)
			{
				OptionItem itemOption = new OptionItem("", nodePS);
				if(nodePS.Attributes["hostname"].InnerText == "")
				{
					itemOption.StrText = "";
				}
				else if (nodePS.Attributes["id"] != null)
				{
					itemOption.StrText = "[ID:" + nodePS.Attributes["id"].InnerText + "] " + nodePS.Attributes["hostname"].InnerText + ":" + nodePS.Attributes["portnum"].InnerText;
				}
				else
				{
					// For example, hostname "prt" and portnum "1890" show "prt:1890", and with id
					// "2" they show "[ID:2] prt:1890".
					itemOption.StrText = nodePS.Attributes["hostname"].InnerText + ":" + nodePS.Attributes["portnum"].InnerText;
				}
				lstItems.Add(itemOption);
				if((nodePS.Attributes["selected"] != null) && (nodePS.Attributes["selected"].InnerText == "yes"))
				{
					itemChecked = itemOption;
				}
			}
			if(lstItems.Count > 0)
			{
				comboBox1.Items.AddRange(lstItems.ToArray());
				if(itemChecked != null)
				{
					// The same preselection applies to print servers, through
					// conmbobox1_selectindexchanged.
					comboBox1.SelectedItem = itemChecked;
				}
				else
				{
					comboBox1.SelectedIndex = 0;
				}
			}

			
			comboBox1.EndUpdate();
			comboBox2.EndUpdate();
			bItemCheckOk = true;
		}
		/// <summary>
		/// Raised on each selection change, including the deselection that comes before a new row
		/// is selected. The panel is therefore first emptied and then refilled only when a row is
		/// selected.
		/// </summary>
		private void ListView1SelectedIndexChanged(object sender, EventArgs e)
		{
			// Same guard as in afficheSelectedSol. The flag is lowered here as well, because
			// clearing listView2 can also raise check events.
			bItemCheckOk = false;
			comboBox1.BeginUpdate();
			comboBox2.BeginUpdate();
			listView2.Items.Clear();
			listView3.Items.Clear();
			listView4.Items.Clear();
			comboBox1.Items.Clear();
			comboBox2.Items.Clear();
			tabDossiers.Enabled = false;
			tabAdxSrv.Enabled = false;
			tabOdbc.Enabled = false;
			listView2.Enabled = false;
			listView3.Enabled = false;
			listView4.Enabled = false;
			comboBox1.Enabled = false;
			comboBox2.Enabled = false;
			comboBox1.EndUpdate();
			comboBox2.EndUpdate();

			// With no row selected, the detail area stays empty and disabled.
			if(listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
			{
				afficheSelectedSol(listView1.SelectedItems[0]);
			}
			bItemCheckOk = true;
		}

		#region Boutons action

		/// <summary>
		/// Lets the user pick a local solution and publishes it together with every solution
		/// already listed. Nothing is sent when the solution is already listed, when a credential
		/// prompt is cancelled or when no solution document can be built.
		/// </summary>
		protected virtual void ButtonAdd_Click(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			
			// FrmLstSol lists the local solutions. Its SelectedSol is read only after OK.
			FrmLstSol frmDim = new FrmLstSol(ModuleCtrl.getSolutionListDelegate(), _cfgConfig);
			if (frmDim.ShowDialog() == DialogResult.OK)
			{
				// The chosen solution is published only if no listView1 row already has its id in
				// the first column.
				IAdxSolution publishSol = (IAdxSolution)frmDim.SelectedSol;
				
				ListViewItem lvwItem = null;
				foreach (ListViewItem lvwItemTmp in listView1.Items)
				{
					if(lvwItemTmp.SubItems[0].Text == publishSol.Name)
					{
						lvwItem = lvwItemTmp;
						MessageBox.Show(_txtHelper.getText("msgAlreadyPublishedSol"),_txtHelper.getText("titPublication"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
						break;
					}
				}

				// Node publication solution
				if(lvwItem == null)
				{
					XmlDocument xmlResult = new XmlDocument();
					// The request always carries every listed solution plus the new one, because
					// setx3world describes the full publication set and not a change.
					xmlResult.LoadXml("<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");
					
					foreach (ListViewItem lvwItemTmp in listView1.Items)
					{
						XmlNode nodeSolutionTmp = (XmlNode)lvwItemTmp.Tag;
						XmlNodeList nodeServers = nodeSolutionTmp.SelectNodes("./connexions/connexion");
						foreach(XmlNode nodeServer in nodeServers)
						{
							// Rows showing APPLIINOSTALL are copied with their connexions as they
							// stand, without any prompt for credentials.
							if(lvwItemTmp.ImageIndex != (int)TabPanesImages.APPLIINOSTALL)
							{
								string strServerHost = nodeServer.SelectSingleNode("./host").Attributes["id"].InnerText;
								string strServerPort = nodeServer.SelectSingleNode("./port").Attributes["id"].InnerText;
								// A connexion with no user is sent only once credentials are
								// entered. The prompt repeats until a user is given, and
								// cancelling it abandons the whole action without sending
								// anything.
								if(nodeServer.Attributes["user"].InnerText == "")
								{
									// srvLornetro starts with an empty user and password. The loop
									// ends only once chargeServeur has filled a user, or returns
									// when it refuses.
									Serveur srvLornetro = new Serveur(strServerHost, strServerPort, "", "", _cfgConfig);
									while(srvLornetro.getUser() == "")
									{
										if(!_webCtrl.chargeServeur(srvLornetro, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig))
										{
											return;
										}
										// Entered credentials go into the row's Tag node, so they
										// stay there even if the action is abandoned later.
										nodeServer.Attributes["user"].InnerText = srvLornetro.getUser();
										nodeServer.Attributes["pass"].InnerText = srvLornetro.getPwd();
									}
								}
							}
						}
                        // ImportNode makes a deep copy, so the filtering below changes only the
                        // request and leaves the rows' Tag nodes intact.
                        XmlNode nodeCopySolution = xmlResult.ImportNode(nodeSolutionTmp, true);
						xmlResult.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(nodeCopySolution);
					}

					
					// The new solution is built from its local data, as the local rows are in
					// launch().
					XmlDocument xmlSolution = _webCtrl.createNewNodeSolution(_xmlWebServer, publishSol);
					
					if(xmlSolution != null)
					{
						XmlNode nodeSolution = xmlResult.ImportNode(xmlSolution.DocumentElement, true);
						xmlResult.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(nodeSolution);
		
						// Every dossier in the request must have a "coche" attribute. Checked
						// folders are kept with the attribute stripped, and all others are removed
						// from the request.
						XmlNodeList lstFolders = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
						foreach(XmlNode nodeDir in lstFolders)
						{
							if(nodeDir.Attributes["coche"].InnerText == "yes")
							{
								nodeDir.Attributes.Remove(nodeDir.Attributes["coche"]);
							}
							else
							{
								nodeDir.ParentNode.RemoveChild(nodeDir);
							}
						}
						
						//Check des connexions sur les serveurs individuellement
						XmlNodeList lstConnects = nodeSolution.SelectNodes("./connexions/connexion");
						// Only the new solution's connexions are checked here. The listed rows
						// were handled in the loop above.
						foreach(XmlNode nodeConnect in lstConnects)
						{
							string strServerHost = nodeConnect.SelectSingleNode("./host").Attributes["id"].InnerText;
							string strServerPort = nodeConnect.SelectSingleNode("./port").Attributes["id"].InnerText;
							if(nodeConnect.Attributes["user"].InnerText == "")
							{
								Serveur srvLornetro = new Serveur(strServerHost, strServerPort, "", "", _cfgConfig);
								while(srvLornetro.getUser() == "")
								{
									if(!_webCtrl.chargeServeur(srvLornetro, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig))
									{
										return;
									}
									nodeConnect.Attributes["user"].InnerText = AdxServeur.cryptPasswd(srvLornetro.getUser());
									nodeConnect.Attributes["pass"].InnerText = srvLornetro.getPwd();
								}
							}
						}
						
						// Every connexion user in the request goes through cryptPasswd here.
						// launch() stores the user decrypted in the Tag nodes, so the in-memory
						// value is plain and the sent value is encrypted.
						XmlNodeList lstUserAndPass = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/connexions/connexion");

						foreach(XmlNode nodeUserPwd in lstUserAndPass)
						{
							nodeUserPwd.Attributes["user"].InnerText = AdxServeur.cryptPasswd(nodeUserPwd.Attributes["user"].InnerText);
						}

						// Only doc nodes that have a "selected" attribute are filtered. The chosen
						// node is kept without its "id" and "selected" attributes, and the others
						// are removed. Nodes without "selected" are sent unchanged.
						XmlNodeList lstDocs = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/doc");
						foreach(XmlNode nodeDoc in lstDocs)
						{
							if(nodeDoc.Attributes["selected"] != null)
							{
								if(nodeDoc.Attributes["selected"].InnerText == "yes")
								{
									nodeDoc.Attributes.Remove(nodeDoc.Attributes["id"]);
									nodeDoc.Attributes.Remove(nodeDoc.Attributes["selected"]);
								}
								else
								{
									nodeDoc.ParentNode.RemoveChild(nodeDoc);
								}
							}
						}

						// Same filter as for doc nodes, applied to printserver nodes.
						XmlNodeList lstPS = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/printserver");
						foreach(XmlNode nodePS in lstPS)
						{
							if(nodePS.Attributes["selected"] != null)
							{
								if(nodePS.Attributes["selected"].InnerText == "yes")
								{
									nodePS.Attributes.Remove(nodePS.Attributes["id"]);
									nodePS.Attributes.Remove(nodePS.Attributes["selected"]);
								}
								else
								{
									nodePS.ParentNode.RemoveChild(nodePS);
								}
							}
						}
					
						//Génération de la fenetre de progression
						WebConfigurator webWebConfigurator = new WebConfigurator(_xmlWebServer, "addx3world", xmlResult, publishSol, _webCtrl, _cfgConfig);
						// The configurator runs the "addx3world" action with the request and the
						// new solution. AdxFrmProgress shows its progress modally, and the code
						// below runs after the dialog closes.
						AdxFrmProgress frmProgress = new AdxFrmProgress(webWebConfigurator, _cfgConfig);
						frmProgress.StrTitre = _txtHelper.getText("tipApplyPublish");
						frmProgress.ShowDialog();

						// The progress trace is also written to this panel's trace, unless that
						// trace is the global one.
						if (_traceHelper != Config.GLOBALTRACE)
						{
							_traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
						}

						// Dropping the cached getx3world node forces launch() to query the server
						// again, so the list shows the state after the change.
						if(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") != null) 
						{
							_xmlWebServer.DocumentElement.RemoveChild(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world"));
						}
						
						// The scope pane is reloaded from _xmlWebServer before refresh_ButtonClick
						// is called with null sender and arguments.
						_webScopePane.loadWebServer(_xmlWebServer);
						refresh_ButtonClick(null, null);
						// After the refresh, the newly published solution is reselected and its
						// details are shown.
						foreach (ListViewItem lvwItemTmp in listView1.Items)
						{
							XmlNode nodeSolutionTmp = (XmlNode)lvwItemTmp.Tag;
							string strSolName = nodeSolutionTmp.Attributes["id"].InnerText;
							// Rows are matched on their Tag node's id. The matching row is shown
							// and selected, and selecting it also raises
							// ListView1SelectedIndexChanged.
							if(strSolName == publishSol.Name)
							{
								afficheSelectedSol(lvwItemTmp);
								lvwItemTmp.Selected = true;
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Sends every listed row, locked ones included, with the edits made in the detail tabs.
		/// Unlike ButtonAdd_Click, no solution is added and the configurator gets no solution
		/// object. A cancelled credential prompt ends the action before anything is sent.
		/// </summary>
		protected virtual void ButtonPublish_Click(object sender, EventArgs e)
		{
			
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			
			// Re-sends the whole current list, including folder checks, credentials, public
			// host/port and chosen servers, as one setx3world request.
			XmlDocument xmlResult = new XmlDocument();
			xmlResult.LoadXml("<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");
					
			foreach (ListViewItem lvwItemTmp in listView1.Items)
			{
				XmlNode nodeSolutionTmp = (XmlNode)lvwItemTmp.Tag;
				XmlNodeList nodeServers = nodeSolutionTmp.SelectNodes("./connexions/connexion");
				foreach(XmlNode nodeServer in nodeServers)
				{
					if(lvwItemTmp.ImageIndex != (int)TabPanesImages.APPLIINOSTALL)
					{
						string strServerHost = nodeServer.SelectSingleNode("./host").Attributes["id"].InnerText;
						string strServerPort = nodeServer.SelectSingleNode("./port").Attributes["id"].InnerText;
						if(nodeServer.Attributes["user"].InnerText == "")
						{
							Serveur srvLornetro = new Serveur(strServerHost, strServerPort, "", "", _cfgConfig);
							while(srvLornetro.getUser() == "")
							{
								if(!_webCtrl.chargeServeur(srvLornetro, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig))
								{
									return;
								}
								nodeServer.Attributes["user"].InnerText = srvLornetro.getUser();
								nodeServer.Attributes["pass"].InnerText = srvLornetro.getPwd();
							}
						}
					}
				}
				// A deep copy, so the filters below leave the rows' Tag nodes unchanged.
				XmlNode nodeCopySolution = xmlResult.ImportNode(nodeSolutionTmp, true);
				xmlResult.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(nodeCopySolution);
			}

			{
				//Gestion des dossiers
				XmlNodeList lstFolders = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
				// Same folder filter as in ButtonAdd_Click: only checked folders are sent.
				foreach(XmlNode nodeDir in lstFolders)
				{
					if(nodeDir.Attributes["coche"].InnerText == "yes")
					{
						nodeDir.Attributes.Remove(nodeDir.Attributes["coche"]);
					}
					else
					{
						nodeDir.ParentNode.RemoveChild(nodeDir);
					}
				}
				
				//Check des connexions sur les serveurs individuellement
				{
					// The "user" values are encrypted only in the request copy. The Tag nodes keep
					// them as they are.
					XmlNodeList lstUserAndPass = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/connexions/connexion");
					
					foreach(XmlNode nodeUserPwd in lstUserAndPass)
					{
						nodeUserPwd.Attributes["user"].InnerText = AdxServeur.cryptPasswd(nodeUserPwd.Attributes["user"].InnerText);
					}

					XmlNodeList lstDocs = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/doc");
					foreach(XmlNode nodeDoc in lstDocs)
					{
						if(nodeDoc.Attributes["selected"] != null)
						{
							if(nodeDoc.Attributes["selected"].InnerText == "yes")
							{
								nodeDoc.Attributes.Remove(nodeDoc.Attributes["id"]);
								nodeDoc.Attributes.Remove(nodeDoc.Attributes["selected"]);
							}
							else
							{
								nodeDoc.ParentNode.RemoveChild(nodeDoc);
							}
						}
					}

					XmlNodeList lstPS = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/printserver");
					foreach(XmlNode nodePS in lstPS)
					{
						if(nodePS.Attributes["selected"] != null)
						{
							if(nodePS.Attributes["selected"].InnerText == "yes")
							{
								nodePS.Attributes.Remove(nodePS.Attributes["id"]);
								nodePS.Attributes.Remove(nodePS.Attributes["selected"]);
							}
							else
							{
								nodePS.ParentNode.RemoveChild(nodePS);
							}
						}
					}
					
					//Génération de la fenetre de progression
					WebConfigurator webWebConfigurator = new WebConfigurator(_xmlWebServer, "setx3world", xmlResult, (IAdxSolution)null, _webCtrl, _cfgConfig);
					// The configurator runs the "setx3world" action with no single solution
					// attached, behind the modal progress dialog.
					AdxFrmProgress frmProgress = new AdxFrmProgress(webWebConfigurator, _cfgConfig);
					frmProgress.StrTitre = _txtHelper.getText("tipApplyPublish");
					frmProgress.ShowDialog();
					
					if (_traceHelper != Config.GLOBALTRACE)
					{
						_traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
					}

					// The cache is removed and the panel reloaded as after adding a solution, so
					// launch() reads the new state from the server.
					if(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") != null) 
					{
						_xmlWebServer.DocumentElement.RemoveChild(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world"));
					}
					_webScopePane.loadWebServer(_xmlWebServer);
					refresh_ButtonClick(null, null);
				}
			}
		}

		/// <summary>
		/// Withdraws the selected solution by sending the full set without it. Nothing happens with
		/// no selection, on a locked row, when a credential prompt is cancelled or when the user
		/// answers No.
		/// </summary>
		protected virtual void ButtonDel_Click(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			
			if(listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
			{
				// Only rows whose locked column reads "motNo" can be unpublished. Rows built from
				// server-only data read "motYes" and are left alone.
				if(listView1.SelectedItems[0].SubItems[3].Text == _txtHelper.getText("motNo"))
				{
					XmlDocument xmlResult = new XmlDocument();
					xmlResult.LoadXml("<x3webadmin><request id=\"setx3world\"><data><solutions/></data></request></x3webadmin>");
					
					foreach (ListViewItem lvwItemTmp in listView1.Items)
					{
						// The request lists every solution except the selected one, so applying it
						// removes that solution's publication.
						if(lvwItemTmp != listView1.SelectedItems[0])
						{
							XmlNode nodeSolutionTmp = (XmlNode)lvwItemTmp.Tag;
							XmlNodeList nodeServers = nodeSolutionTmp.SelectNodes("./connexions/connexion");
							foreach(XmlNode nodeServer in nodeServers)
							{
								if(lvwItemTmp.ImageIndex != (int)TabPanesImages.APPLIINOSTALL)
								{
									string strServerHost = nodeServer.SelectSingleNode("./host").Attributes["id"].InnerText;
									string strServerPort = nodeServer.SelectSingleNode("./port").Attributes["id"].InnerText;
									if(nodeServer.Attributes["user"].InnerText == "")
									{
										Serveur srvLornetro = new Serveur(strServerHost, strServerPort, "", "", _cfgConfig);
										while(srvLornetro.getUser() == "")
										{
											if(!_webCtrl.chargeServeur(srvLornetro, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig))
											{
												return;
											}
											nodeServer.Attributes["user"].InnerText = srvLornetro.getUser();
											nodeServer.Attributes["pass"].InnerText = srvLornetro.getPwd();
										}
									}
								}
							}
							XmlNode nodeCopySolution = xmlResult.ImportNode(nodeSolutionTmp, true);
							xmlResult.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(nodeCopySolution);
						}
					}

					{
						//Gestion des dossiers
						XmlNodeList lstFolders = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
						// Same folder filter as in ButtonAdd_Click.
						foreach(XmlNode nodeDir in lstFolders)
						{
							if(nodeDir.Attributes["coche"].InnerText == "yes")
							{
								nodeDir.Attributes.Remove(nodeDir.Attributes["coche"]);
							}
							else
							{
								nodeDir.ParentNode.RemoveChild(nodeDir);
							}
						}
					
						//Check des connexions sur les serveurs individuellement
						{
							XmlNodeList lstUserAndPass = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/connexions/connexion");
						
							foreach(XmlNode nodeUserPwd in lstUserAndPass)
							{
								nodeUserPwd.Attributes["user"].InnerText = AdxServeur.cryptPasswd(nodeUserPwd.Attributes["user"].InnerText);
							}

							XmlNodeList lstDocs = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/doc");
							foreach(XmlNode nodeDoc in lstDocs)
							{
								if(nodeDoc.Attributes["selected"] != null)
								{
									if(nodeDoc.Attributes["selected"].InnerText == "yes")
									{
										nodeDoc.Attributes.Remove(nodeDoc.Attributes["id"]);
										nodeDoc.Attributes.Remove(nodeDoc.Attributes["selected"]);
									}
									else
									{
										nodeDoc.ParentNode.RemoveChild(nodeDoc);
									}
								}
							}

							XmlNodeList lstPS = xmlResult.SelectNodes("/x3webadmin/request/data/solutions/solution/printserver");
							foreach(XmlNode nodePS in lstPS)
							{
								if(nodePS.Attributes["selected"] != null)
								{
									if(nodePS.Attributes["selected"].InnerText == "yes")
									{
										nodePS.Attributes.Remove(nodePS.Attributes["id"]);
										nodePS.Attributes.Remove(nodePS.Attributes["selected"]);
									}
									else
									{
										nodePS.ParentNode.RemoveChild(nodePS);
									}
								}
							}
				
							// The selected solution is looked up locally by its id and passed to
							// the configurator with the "delx3world" action.
							XmlNode nodeSolution = (XmlNode)listView1.SelectedItems[0].Tag;
							string strSolCode = nodeSolution.Attributes["id"].InnerText;
							IAdxSolution srcSolution = (IAdxSolution)ModuleCtrl.getSolutionListDelegate()[strSolCode];
							
							// Nothing is sent unless the user confirms. Credentials may already
							// have been written into other rows' Tag nodes at this point.
							if(MessageBox.Show(_txtHelper.getText("msgUnpubAsk") + _txtHelper.getText("motYes") + " / " + _txtHelper.getText("motNo") + " ?", _txtHelper.getText("titUnpubSol"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
							{
								//Génération de la fenetre de progression
								WebConfigurator webWebConfigurator = new WebConfigurator(_xmlWebServer, "delx3world", xmlResult, srcSolution, _webCtrl, _cfgConfig);
								// The progress dialog, trace, cache removal and reload follow the
								// same steps as in the other two actions.
								AdxFrmProgress frmProgress = new AdxFrmProgress(webWebConfigurator, _cfgConfig);
								frmProgress.StrTitre = _txtHelper.getText("tipApplyPublish");
								frmProgress.ShowDialog();

								if (_traceHelper != Config.GLOBALTRACE)
								{
									_traceHelper.info("------------------------------------------------------------------\r\n" + frmProgress.StrTrace);
								}

								if(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") != null) 
								{
									_xmlWebServer.DocumentElement.RemoveChild(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world"));
								}
								_webScopePane.loadWebServer(_xmlWebServer);
							
								refresh_ButtonClick(null, null);
							}
						}
					}
				}
			}
		}

		#endregion
		/// <summary>
		/// Writes a user's check or uncheck of a folder into its dossier node and marks the panel
		/// modified.
		/// </summary>
		protected virtual void ItemCheckChanged(object sender, ItemCheckEventArgs e)
		{
			// ItemCheck fires before the check state changes, so the new state is read from
			// e.NewValue and not from the item.
			if(bItemCheckOk)
			{
				// e.Index is the item's position in listView2, which follows the order of the
				// dossier nodes added in afficheSelectedSol.
				ListViewItem listviewitem = listView2.Items[e.Index];
				XmlNode node = (XmlNode)listviewitem.Tag;
				_bHasModif = true;
				if(e.NewValue == CheckState.Checked)
				{
					// The "coche" attribute is what the publish requests read: "yes" keeps the
					// folder and any other value drops it. Every dossier shown here must therefore
					// carry a "coche" attribute.
					node.Attributes["coche"].InnerText = "yes";
				}
				else
				{
					node.Attributes["coche"].InnerText = "no";
				}
			}
		}
		/// <summary>
		/// Keeps one print server marked: the chosen node reads "yes" and every other flagged node
		/// reads "no". The publish actions keep only the "yes" node among those that carry the
		/// flag.
		/// </summary>
		protected virtual void conmbobox1_selectindexchanged(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			// All "selected" flags are cleared and then the chosen node is set to "yes". Only
			// nodes that already carry the attribute are changed. This handler is not gated by
			// bItemCheckOk, so it also runs during filling.
			foreach(OptionItem itemOption in comboBox1.Items)
			{
				XmlNode nodePublish = (XmlNode)itemOption.ObjValue;
				if(nodePublish.Attributes["selected"] != null)
				{
					nodePublish.Attributes["selected"].InnerText = "no";
				}
			}

			OptionItem item = (OptionItem) comboBox1.Items[comboBox1.SelectedIndex];
			XmlNode node = (XmlNode)item.ObjValue;
			if(node.Attributes["selected"] != null)
			{
				node.Attributes["selected"].InnerText = "yes";
			}			
		}

		/// <summary>
		/// The publish actions likewise keep only the doc node marked "yes" among those that carry
		/// the flag.
		/// </summary>
		protected virtual void conmbobox2_selectindexchanged(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			// Same exclusive selection as for comboBox1, applied to doc servers.
			foreach(OptionItem itemOption in comboBox2.Items)
			{
				XmlNode nodePublish = (XmlNode)itemOption.ObjValue;
				if(nodePublish.Attributes["selected"] != null)
				{
					nodePublish.Attributes["selected"].InnerText = "no";
				}
			}

			OptionItem item = (OptionItem) comboBox2.Items[comboBox2.SelectedIndex];
			XmlNode node = (XmlNode)item.ObjValue;
			if(node.Attributes["selected"] != null)
			{
				node.Attributes["selected"].InnerText = "yes";
			}
		}

		/// <summary>
		/// Runs when a connexion row is activated. A login dialog opens with the row's host, port
		/// and user, and on acceptance the credentials go into the connexion node and the row, and
		/// the panel is marked modified. Cancelling changes nothing.
		/// </summary>
		protected virtual void listview3_itemactivate(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if(listView3.SelectedItems != null && listView3.SelectedItems.Count > 0)
			{
				XmlNode node = (XmlNode)listView3.SelectedItems[0].Tag;
				
				string strServerHost = listView3.SelectedItems[0].SubItems[0].Text;
				// The Serveur comes from ServeurProvider by host name. Its user and port are then
				// taken from the row's third and second columns.
				Serveur srvTmp = ServeurProvider.getServeur(strServerHost, _cfgConfig);
				srvTmp.setUser(listView3.SelectedItems[0].SubItems[2].Text);
				// The password is cleared so the login dialog asks for it again. The row then
				// shows the user and password as entered.
				srvTmp.setPwd("");
				srvTmp.setPort(listView3.SelectedItems[0].SubItems[1].Text);
	
				if(_webCtrl.chargeServeur(srvTmp, false, _txtHelper.getText("titWebLogin"), _txtHelper.getText("lblWebLogin"), _cfgConfig))
				{
					node.Attributes["user"].InnerText = srvTmp.getUser();
					node.Attributes["pass"].InnerText = srvTmp.getPwd();
					
					listView3.SelectedItems[0].SubItems[2].Text = srvTmp.getUser();
					listView3.SelectedItems[0].SubItems[3].Text = srvTmp.getPwd();
					_bHasModif = true;
				}
			}
		}
		/// <summary>
		/// Opens an input form for the two editable http attributes, chosen by the raw name in the
		/// second column. Any other row only shows the locked-parameter message.
		/// </summary>
		protected virtual void listview4_itemactivate(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if(listView4.SelectedItems != null && listView4.SelectedItems.Count > 0)
			{
				if(listView4.SelectedItems[0].SubItems[1].Text == "hostnamepublic")
				{
					XmlAttribute nodeAttribute = (XmlAttribute)listView4.SelectedItems[0].Tag;
					string strTitre = _txtHelper.getText("lblhostnamepublic");
					string strInfo = _txtHelper.getText("ckbhostnamepublic");
					
					XmlDocument xmldocCurrent = new XmlDocument();
					// The param document gives the form the attribute id, a label, an info text
					// and the current value, which serves as both current and initial value.
					xmldocCurrent.LoadXml("<param id=\"hostnamepublic\"><label></label><info></info><value_current>" + nodeAttribute.InnerText + "</value_current><value_init>" + nodeAttribute.InnerText + "</value_init></param>");
					
					// The label and info texts go under an element named after the configured
					// language code in lower case.
					XmlNode param_node_1 = xmldocCurrent.CreateElement((string)_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					param_node_1.InnerText = strTitre;
					xmldocCurrent.SelectSingleNode("/param/label").AppendChild(param_node_1);

					XmlNode param_node_2 = xmldocCurrent.CreateElement((string)_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					param_node_2.InnerText = strInfo;
					xmldocCurrent.SelectSingleNode("/param/info").AppendChild(param_node_2);

					XmlDocument xmldocType = new XmlDocument();
					// The public host name is entered as text with the "K:250X" format.
					xmldocType.LoadXml("<datatype id=\"server\"><type>A</type><format>K:250X</format></datatype>");

					// Frm_Saisie receives the param and datatype nodes. On OK, its StrValue
					// replaces the attribute value and the row's third column.
					Frm_Saisie frmValue = new Frm_Saisie(xmldocCurrent.DocumentElement, xmldocType.DocumentElement, "hostnamepublic", _cfgConfig);
					if(frmValue.ShowDialog() == DialogResult.OK)
					{
						nodeAttribute.InnerText = frmValue.StrValue;
						listView4.SelectedItems[0].SubItems[2].Text = nodeAttribute.InnerText;
						_bHasModif = true;
					}
				}
				else if(listView4.SelectedItems[0].SubItems[1].Text == "portpublicof")
				{
					// The public port follows the same path. Only the texts and the datatype
					// differ.
					XmlAttribute nodeAttribute = (XmlAttribute)listView4.SelectedItems[0].Tag;
					string strTitre = _txtHelper.getText("lblportpublicof");
					string strInfo = _txtHelper.getText("ckbportpublicof");
					
					XmlDocument xmldocCurrent = new XmlDocument();
					xmldocCurrent.LoadXml("<param id=\"portpublicof\"><label></label><info></info><value_current>" + nodeAttribute.InnerText + "</value_current><value_init>" + nodeAttribute.InnerText + "</value_init></param>");
					
					XmlNode param_node_1 = xmldocCurrent.CreateElement((string)_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					param_node_1.InnerText = strTitre;
					xmldocCurrent.SelectSingleNode("/param/label").AppendChild(param_node_1);

					XmlNode param_node_2 = xmldocCurrent.CreateElement((string)_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					param_node_2.InnerText = strInfo;
					xmldocCurrent.SelectSingleNode("/param/info").AppendChild(param_node_2);

					XmlDocument xmldocType = new XmlDocument();
					// The public port is limited to digits in the range 1024 to 65535.
					xmldocType.LoadXml("<datatype id=\"portnumber\"><type>L</type><min>1024</min><max>65535</max><format>N:6#</format><like>[0-9]</like></datatype>");

					Frm_Saisie frmValue = new Frm_Saisie(xmldocCurrent.DocumentElement, xmldocType.DocumentElement, "portpublicof", _cfgConfig);
					if(frmValue.ShowDialog() == DialogResult.OK)
					{
						nodeAttribute.InnerText = frmValue.StrValue;
						listView4.SelectedItems[0].SubItems[2].Text = nodeAttribute.InnerText;
						_bHasModif = true;
					}
				}
				else
				{
					MessageBox.Show(_txtHelper.getText("msgLockedParam"));
				}
			}
		}

        #region Help

        /// <summary>
        /// Opens the SRVWEB topic of the installation help file. Nothing happens when the help
        /// resource cannot be loaded.
        /// </summary>
        public void HelpWeb(Object sender, System.EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

            Resources.Help.HelpObject ho = (Resources.Help.HelpObject) RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
            if (ho != null)
            {
                ho.ShowHelpTopic(new Button(), "CONSOLE/SRVWEB.htm");
            }
        }
        #endregion 

		/// <summary>
		/// Holds a combo entry. ObjValue is the XML node behind it, and ToString supplies the text
		/// the combo box shows.
		/// </summary>
		public class OptionItem
		{
			/// <summary>
			/// The shown text, which may be empty for a node with no url or hostname, and the XML
			/// node that a choice of this entry marks.
			/// </summary>
			string _strText;
			object _objValue;
			public OptionItem(string pstrText, Object pobjValue)
			{
				_strText = pstrText;
				_objValue = pobjValue;
			}
			public string StrText
			{
				get
				{
					return _strText;
				}
				set
				{
					_strText = value;
				}
			}
			public Object ObjValue
			{
				get
				{
					return _objValue;
				}
				set
				{
					_objValue = value;
				}
			}
			/// <summary>
			/// A ComboBox shows each item's ToString, so StrText is what the user sees. An empty
			/// StrText gives a blank line.
			/// </summary>
			public override string ToString()
			{
				return this.StrText;
			}
		}
	}
}
