/*
 * Runs a list of configurators one after another, each on its own worker thread, and shows their
 * progress in a dialog. When the form is first shown, it lists each configurator's parameters and
 * subscribes to their trace and progress events. It then starts the first worker together with a
 * monitor thread that joins it. After each worker ends, the monitor either starts the next
 * configurator, if the finished one has no wait, run or ko step, or marshals endThread onto the UI
 * thread. Every progress event rebuilds the step list from getGlobalProgress, which merges all
 * configurators' step nodes. The current index, current configurator and worker thread fields are
 * shared between the UI and monitor threads, and closing is refused while a worker field is set.
 * Trace lines are colored by level, and links in the trace download a remote file and open it in
 * an editor.
 */
#region Imports
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Threading;
using System.Xml;

using log4net;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using System.Diagnostics;

#endregion
namespace BeldeLix.Console.CommonControls
{
	public class AdxFrmProgress : System.Windows.Forms.Form
	{
		#region HELPERS
		/// <summary>
		/// Logger for this class; only the help link handler and chargeServeur write to it.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		#endregion
		#region Constantes
		/// <summary>
		/// status d'une étape "run"
		/// </summary>
		public const string CST_STR_STATE_RUN = "run";
		/// <summary>
		/// status d'une étape "ok"
		/// </summary>
		public const string CST_STR_STATE_OK = "ok";
		/// <summary>
		/// status d'une étape "ko"
		/// </summary>
		public const string CST_STR_STATE_KO = "ko";
		/// <summary>
		/// status d'une étape "wait"
		/// </summary>
		public const string CST_STR_STATE_WAIT = "wait";
		/// <summary>
		/// status d'une étape "warn"
		/// </summary>
		public const string CST_STR_STATE_WARN = "warn";
		#endregion Constantes
		#region Variables

		private Config _cfgConfig;
		private ITrace _traceHelper;
		private IText _txtHelper;
		/// <summary>
		/// Set by updateProgress once the merged progress carries an end time; until then
		/// textBox3_SelectionChanged keeps the trace caret pinned at the end.
		/// </summary>
		private bool bEnded = false;
		/// <summary>
		/// Configurators run in array order; the Shown handler reads element 0 unconditionally.
		/// </summary>
		private IAdxConfigurator[] _lstConfigurator;
		private IAdxConfigurator _currconfigurator;
		/// <summary>
		/// Index of the running configurator. It reaches Length after the last one succeeds, or
		/// when endThread reports a failure, and getGlobalProgress reads that as "finished".
		/// </summary>
		private int _nCurrConfiguratorIndex;
		/// <summary>
		/// Worker running the current configurator. The monitor thread sets it to null after Join;
		/// while it is non-null, closing is refused and Cancel asks before aborting.
		/// </summary>
		private Thread _configuratorThread;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.PictureBox pictureBox1;
		private System.Windows.Forms.PictureBox picState;
		private System.Windows.Forms.Label lblState;
		private System.Windows.Forms.Button btDetail;
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.TextBox textBox2;
		private System.Windows.Forms.RichTextBox textBox3;
		private System.Windows.Forms.TextBox textBox1;
		private System.Windows.Forms.TabPage tabPage3;
		private System.Windows.Forms.TabPage tabPage2;
		private System.Windows.Forms.ColumnHeader columnStatus;
		private System.Windows.Forms.ColumnHeader columnAction;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.TabPage tabPage1;
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.ProgressBar progressBar1;
		private System.Windows.Forms.Button btCancel;
		private System.Windows.Forms.LinkLabel linkLabel1;
		private System.Windows.Forms.PictureBox pictHelp;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label description;
		private System.Windows.Forms.Label titre;
		private System.Windows.Forms.PictureBox icone;
		private System.Windows.Forms.Panel panelfond;
		#endregion Variables
		#region propriétés

		/// <summary>
		/// donne la trace d'exécution de la progression
		/// </summary>
		public string StrTrace
		{
			get
			{
				// The rich text box separates lines with "\n"; each one is turned into "\r\n" for
				// callers.
				return this.textBox3.Text.Replace("\n", "\r\n");
			}
		}

		#endregion propriétés
		#region Constructors

		/// <summary>
		/// constructeur prenant un Tableau de configurateur
		/// </summary>
		public AdxFrmProgress(IAdxConfigurator[] pConfigurator, Config pConfig)
			: this(pConfig)
		{
			// The array is stored as given, and its element order is the run order; the one- and
			// two-configurator constructors below wrap their arguments the same way.
			this._lstConfigurator = pConfigurator;
		}

		/// <summary>
		/// constructeur prenant un seul configurateur
		/// </summary>
		public AdxFrmProgress(IAdxConfigurator pConfigurator, Config pConfig)
			: this(pConfig)
		{
			this._lstConfigurator = new IAdxConfigurator[] { pConfigurator };
		}

		/// <summary>
		/// constructeur prenant 2 configurateurs
		/// </summary>
		public AdxFrmProgress(IAdxConfigurator pConfigurator1, IAdxConfigurator pConfigurator2, Config pConfig)
			: this(pConfig)
		{
			this._lstConfigurator = new IAdxConfigurator[] { pConfigurator1, pConfigurator2 };
		}

		/// <summary>
		/// Chains to the parameterless constructor first, so every control exists before resources
		/// and texts are applied. The configurator list is set only by the other constructors,
		/// after this body has run.
		/// </summary>
		public AdxFrmProgress(Config pConfig)
			: this()
		{

			this._cfgConfig = pConfig;
			this._traceHelper = this._cfgConfig.MODULETRACE;
			this._txtHelper = RessourceHelper.getText(this._cfgConfig);

			// Layout is suspended while the images, texts and sizes are applied, then resumed once
			// at the end.
			this.SuspendLayout();
			#region icones et images de background

			this.Icon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "beldelix.ico", this._cfgConfig);

			this.pictureBox1.Image = (Image)RessourceHelper.getResource(ResourceTypes.IMAGE, "fond_dialog.jpg", this._cfgConfig);
			this.icone.Image = (((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "install32.ico", this._cfgConfig)).ToBitmap());
			this.pictHelp.Image = (((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", this._cfgConfig)).ToBitmap());
			this.icone.BackColor = Color.Transparent;

			this.Text = this._txtHelper.getText("titProgress");
			this.titre.Text = "";
			this.titre.BackColor = Color.Transparent;
			this.description.Text = "";
			this.description.BackColor = Color.Transparent;
			this.linkLabel1.Text = this._txtHelper.getText("mnuInfAide");
			this.linkLabel1.LinkClicked += new LinkLabelLinkClickedEventHandler(linkLabel1_LinkClicked);
			this.btDetail.Text = this._txtHelper.getText("btnDetail") + " >>";
			this.btCancel.Text = this._txtHelper.getText("btnCancel");

			this.columnAction.Text = this._txtHelper.getText("hdrAction");
			this.columnStatus.Text = this._txtHelper.getText("hdrStatus");

			this.imageList1.ImageSize = new Size(16, 16);
			// The order of these eight images fixes the indices used elsewhere: 0 to 2 are the tab
			// icons, 3 the start state, 4 warning, 5 error, 6 success and 7 a running step.
			// Inserting or reordering an image shifts every one of them.
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "progress.ico", this._cfgConfig));
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "paramfiles.ico", this._cfgConfig));
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "trace16.ico", this._cfgConfig));
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "install16.ico", this._cfgConfig));
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "warning16.ico", this._cfgConfig));
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "error16.ico", this._cfgConfig));
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "check16.ico", this._cfgConfig));
			this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "step16.ico", this._cfgConfig));

			this.tabPage1.Text = this._txtHelper.getText("tbcProgress");
			this.tabPage1.ImageIndex = 0;
			this.tabPage2.Text = this._txtHelper.getText("tbcParam");
			this.tabPage2.ImageIndex = 1;
			this.tabPage3.Text = this._txtHelper.getText("tbcTrace");
			this.tabPage3.ImageIndex = 2;


			// The state line starts with the start message and image 3 until a running step or the
			// end result replaces it.
			this.lblState.Text = _txtHelper.getText("lblStartProgress");
			this.picState.Image = this.imageList1.Images[3];
			#endregion

			// The dialog opens collapsed at height 210, which equals the minimum height;
			// BtDetailClick toggles between 210 and 540.
			this.groupBox1.Visible = false;
			this.tabControl1.Visible = false;
			this.Size = new Size(this.Width, 210);
			// Mono focuses the first tab stop (the help link) at show, before the link is laid out: it throws then.
			this.ActiveControl = this.btCancel;

			this.ResumeLayout(false);
		}

		/// <summary>
		/// Toggles the details area. endThread and updateProgress also call it with null arguments,
		/// when it is hidden, to force it open.
		/// </summary>
		private void BtDetailClick(object sender, EventArgs e)
		{
			if (this.groupBox1.Visible)
			{
				this.groupBox1.Visible = false;
				this.tabControl1.Visible = false;
				this.Size = new Size(this.Width, 210);
			}
			else
			{
				this.groupBox1.Visible = true;
				this.tabControl1.Visible = true;
				this.Size = new Size(this.Width, 540);
				// After the form grows to 540, the tab control is stretched to the bottom of the
				// client area, leaving 2 pixels of margin.
				this.tabControl1.Height = this.ClientSize.Height - this.tabControl1.Top - 2;
			}
		}

		#endregion Constructors

		/// <summary>
		/// Backing field for StrTitre, which is shown in the header label.
		/// </summary>
		private string _strTitre = "";
		#region Methodes

		/// <summary>
		/// These delegates are passed to Control.Invoke so that worker and monitor threads run UI
		/// updates on the form's thread.
		/// </summary>
		private delegate void textBox3UpdateDelegate(string strMessage);
		private delegate void updateProgressDelegate();
		private delegate void endThreadDelegate();

		/// <summary>
		/// Builds only the designer controls; used alone, it sets no config, text helper or
		/// configurator list, all of which the handlers need.
		/// </summary>
		public AdxFrmProgress()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Only managed components are disposed when called from Dispose(); the base class
			// handles the rest.
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.icone = new System.Windows.Forms.PictureBox();
			this.titre = new System.Windows.Forms.Label();
			this.description = new System.Windows.Forms.Label();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.pictHelp = new System.Windows.Forms.PictureBox();
			this.linkLabel1 = new System.Windows.Forms.LinkLabel();
			this.btDetail = new System.Windows.Forms.Button();
			this.btCancel = new System.Windows.Forms.Button();
			this.panelfond = new System.Windows.Forms.Panel();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.progressBar1 = new System.Windows.Forms.ProgressBar();
			this.lblState = new System.Windows.Forms.Label();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tabPage1 = new System.Windows.Forms.TabPage();
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnAction = new System.Windows.Forms.ColumnHeader();
			this.columnStatus = new System.Windows.Forms.ColumnHeader();
			this.tabPage2 = new System.Windows.Forms.TabPage();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.tabPage3 = new System.Windows.Forms.TabPage();
			this.textBox3 = new System.Windows.Forms.RichTextBox();
			this.textBox2 = new System.Windows.Forms.TextBox();
			this.picState = new System.Windows.Forms.PictureBox();
			((System.ComponentModel.ISupportInitialize)(this.icone)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictHelp)).BeginInit();
			this.panelfond.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
			this.tabControl1.SuspendLayout();
			this.tabPage1.SuspendLayout();
			this.tabPage2.SuspendLayout();
			this.tabPage3.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.picState)).BeginInit();
			this.SuspendLayout();
			// 
			// icone
			// 
			this.icone.BackColor = System.Drawing.Color.Transparent;
			this.icone.Location = new System.Drawing.Point(16, 16);
			this.icone.Name = "icone";
			this.icone.Size = new System.Drawing.Size(32, 32);
			this.icone.TabIndex = 1;
			this.icone.TabStop = false;
			// 
			// titre
			// 
			this.titre.BackColor = System.Drawing.Color.Transparent;
			this.titre.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold);
			this.titre.ForeColor = System.Drawing.Color.White;
			this.titre.Location = new System.Drawing.Point(64, 14);
			this.titre.Name = "titre";
			this.titre.Size = new System.Drawing.Size(330, 16);
			this.titre.TabIndex = 2;
			this.titre.Text = "label1";
			// 
			// description
			// 
			this.description.BackColor = System.Drawing.Color.Transparent;
			this.description.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.description.ForeColor = System.Drawing.Color.White;
			this.description.Location = new System.Drawing.Point(62, 34);
			this.description.Name = "description";
			this.description.Size = new System.Drawing.Size(330, 32);
			this.description.TabIndex = 3;
			this.description.Text = "label2";
			// 
			// groupBox1
			// 
			this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
						| System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.groupBox1.Location = new System.Drawing.Point(0, 175);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(542, 3);
			this.groupBox1.TabIndex = 8;
			this.groupBox1.TabStop = false;
			// 
			// pictHelp
			// 
			this.pictHelp.Location = new System.Drawing.Point(8, 140);
			this.pictHelp.Name = "pictHelp";
			this.pictHelp.Size = new System.Drawing.Size(16, 16);
			this.pictHelp.TabIndex = 9;
			this.pictHelp.TabStop = false;
			// 
			// linkLabel1
			// 
			this.linkLabel1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.linkLabel1.BackColor = System.Drawing.Color.Transparent;
			this.linkLabel1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.linkLabel1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.linkLabel1.Location = new System.Drawing.Point(32, 140);
			this.linkLabel1.Name = "linkLabel1";
			this.linkLabel1.Size = new System.Drawing.Size(278, 16);
			this.linkLabel1.TabIndex = 10;
			this.linkLabel1.TabStop = true;
			this.linkLabel1.Text = "linkLabel1";
			// 
			// btDetail
			// 
			this.btDetail.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.btDetail.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btDetail.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btDetail.Location = new System.Drawing.Point(352, 140);
			this.btDetail.Name = "btDetail";
			this.btDetail.Size = new System.Drawing.Size(80, 24);
			this.btDetail.TabIndex = 11;
			this.btDetail.Text = "button1";
			this.btDetail.Click += new System.EventHandler(this.BtDetailClick);
			// 
			// btCancel
			// 
			this.btCancel.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btCancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btCancel.Location = new System.Drawing.Point(438, 140);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(80, 24);
			this.btCancel.TabIndex = 12;
			this.btCancel.Text = "button2";
			this.btCancel.Click += new System.EventHandler(this.BtCancelClick);
			// 
			// panelfond
			// 
			this.panelfond.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.panelfond.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(50)))), ((int)(((byte)(48)))), ((int)(((byte)(53)))));
			this.panelfond.Controls.Add(this.icone);
			this.panelfond.Controls.Add(this.description);
			this.panelfond.Controls.Add(this.titre);
			this.panelfond.Controls.Add(this.pictureBox1);
			this.panelfond.Location = new System.Drawing.Point(0, 0);
			this.panelfond.Name = "panelfond";
			this.panelfond.Size = new System.Drawing.Size(542, 72);
			this.panelfond.TabIndex = 16;
			// 
			// pictureBox1
			// 
			this.pictureBox1.Dock = System.Windows.Forms.DockStyle.Right;
			this.pictureBox1.Location = new System.Drawing.Point(142, 0);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(400, 72);
			this.pictureBox1.TabIndex = 4;
			this.pictureBox1.TabStop = false;
			// 
			// progressBar1
			// 
			this.progressBar1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.progressBar1.Location = new System.Drawing.Point(8, 110);
			this.progressBar1.Name = "progressBar1";
			this.progressBar1.Size = new System.Drawing.Size(526, 20);
			this.progressBar1.Step = 1;
			this.progressBar1.TabIndex = 17;
			// 
			// lblState
			// 
			this.lblState.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.lblState.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.lblState.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.lblState.ImageList = this.imageList1;
			this.lblState.Location = new System.Drawing.Point(27, 80);
			this.lblState.Name = "lblState";
			this.lblState.Size = new System.Drawing.Size(507, 21);
			this.lblState.TabIndex = 18;
			this.lblState.Text = "label1";
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// tabControl1
			// 
			this.tabControl1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
						| System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.tabControl1.Controls.Add(this.tabPage1);
			this.tabControl1.Controls.Add(this.tabPage2);
			this.tabControl1.Controls.Add(this.tabPage3);
			this.tabControl1.ImageList = this.imageList1;
			this.tabControl1.Location = new System.Drawing.Point(0, 184);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(542, 359);
			this.tabControl1.TabIndex = 19;
			// 
			// tabPage1
			// 
			this.tabPage1.Controls.Add(this.listView1);
			this.tabPage1.Location = new System.Drawing.Point(4, 23);
			this.tabPage1.Name = "tabPage1";
			this.tabPage1.Size = new System.Drawing.Size(534, 332);
			this.tabPage1.TabIndex = 0;
			this.tabPage1.Text = "tabPage1";
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnAction,
            this.columnStatus});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView1.Location = new System.Drawing.Point(0, 0);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(534, 332);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 0;
			this.listView1.UseCompatibleStateImageBehavior = false;
			this.listView1.View = System.Windows.Forms.View.Details;
			// 
			// columnAction
			// 
			this.columnAction.Width = 262;
			// 
			// columnStatus
			// 
			this.columnStatus.Width = 98;
			// 
			// tabPage2
			// 
			this.tabPage2.Controls.Add(this.textBox1);
			this.tabPage2.Location = new System.Drawing.Point(4, 23);
			this.tabPage2.Name = "tabPage2";
			this.tabPage2.Size = new System.Drawing.Size(534, 332);
			this.tabPage2.TabIndex = 1;
			this.tabPage2.Text = "tabPage2";
			// 
			// textBox1
			// 
			this.textBox1.BackColor = System.Drawing.SystemColors.Info;
			this.textBox1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBox1.Location = new System.Drawing.Point(0, 0);
			this.textBox1.Multiline = true;
			this.textBox1.Name = "textBox1";
			this.textBox1.ReadOnly = true;
			this.textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.textBox1.Size = new System.Drawing.Size(534, 274);
			this.textBox1.TabIndex = 0;
			this.textBox1.WordWrap = false;
			// 
			// tabPage3
			// 
			this.tabPage3.Controls.Add(this.textBox3);
			this.tabPage3.Controls.Add(this.textBox2);
			this.tabPage3.Location = new System.Drawing.Point(4, 23);
			this.tabPage3.Name = "tabPage3";
			this.tabPage3.Size = new System.Drawing.Size(534, 332);
			this.tabPage3.TabIndex = 2;
			this.tabPage3.Text = "tabPage3";
			// 
			// textBox3
			// 
			this.textBox3.BackColor = System.Drawing.SystemColors.Info;
			this.textBox3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBox3.Location = new System.Drawing.Point(0, 41);
			this.textBox3.Name = "textBox3";
			this.textBox3.ReadOnly = true;
			this.textBox3.Size = new System.Drawing.Size(534, 291);
			this.textBox3.TabIndex = 1;
			this.textBox3.Text = "";
			this.textBox3.WordWrap = false;
			this.textBox3.LinkClicked += new System.Windows.Forms.LinkClickedEventHandler(this.textBox3_LinkClicked);
			this.textBox3.SelectionChanged += new System.EventHandler(this.textBox3_SelectionChanged);
			// 
			// textBox2
			// 
			this.textBox2.Dock = System.Windows.Forms.DockStyle.Top;
			this.textBox2.Location = new System.Drawing.Point(0, 0);
			this.textBox2.Multiline = true;
			this.textBox2.Name = "textBox2";
			this.textBox2.ReadOnly = true;
			this.textBox2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.textBox2.Size = new System.Drawing.Size(534, 41);
			this.textBox2.TabIndex = 0;
			// 
			// picState
			// 
			this.picState.Location = new System.Drawing.Point(8, 81);
			this.picState.Name = "picState";
			this.picState.Size = new System.Drawing.Size(16, 16);
			this.picState.TabIndex = 20;
			this.picState.TabStop = false;
			// 
			// AdxFrmProgress
			// 
			this.ClientSize = new System.Drawing.Size(542, 543);
			this.Controls.Add(this.picState);
			this.Controls.Add(this.tabControl1);
			this.Controls.Add(this.lblState);
			this.Controls.Add(this.progressBar1);
			this.Controls.Add(this.btCancel);
			this.Controls.Add(this.btDetail);
			this.Controls.Add(this.linkLabel1);
			this.Controls.Add(this.pictHelp);
			this.Controls.Add(this.groupBox1);
			this.Controls.Add(this.panelfond);
			this.MinimumSize = new System.Drawing.Size(550, 210);
			this.Name = "AdxFrmProgress";
			this.Text = "Frm_ImpFold";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.AdxFrmProgressFormClosing);
			// Started once shown: during Load Mono doesn't yet marshal the configurator thread's Invoke to this form.
			this.Shown += new System.EventHandler(this.AdxFrmProgressLoad);
			((System.ComponentModel.ISupportInitialize)(this.icone)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictHelp)).EndInit();
			this.panelfond.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
			this.tabControl1.ResumeLayout(false);
			this.tabPage1.ResumeLayout(false);
			this.tabPage2.ResumeLayout(false);
			this.tabPage2.PerformLayout();
			this.tabPage3.ResumeLayout(false);
			this.tabPage3.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.picState)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// gestion du click sur le bouton Cancel
		/// </summary>
		private void BtCancelClick(object sender, EventArgs e)
		{
			// Cancel has three cases: it confirms and aborts a live worker; it closes the form
			// when the worker has ended but the monitor has not yet cleared it; and it closes the
			// form when no worker is set.
			if (_configuratorThread != null)
			{
				if (_configuratorThread.IsAlive)
				{
					// The second button (No) is the default, so pressing Enter does not abort the
					// run.
					if (MessageBox.Show(this._txtHelper.getText("msgCancelAsk"), this._txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
					{
						// Once the worker terminates, the monitor thread's Join returns and it
						// goes through its usual end checks on the configurator's progress.
						_configuratorThread.Abort();
					}
				}
				else
				{
					DialogResult = DialogResult.Cancel;
				}
			}
			else
			{
				DialogResult = DialogResult.Cancel;
			}
		}

		/// <summary>
		/// The setter writes straight to the header label, so it must be called on the UI thread.
		/// </summary>
		public string StrTitre
		{
			get { return _strTitre; }
			set
			{
				_strTitre = value;
				this.titre.Text = _strTitre;
			}
		}


		/// <summary>
		/// AdxFrmProgressLoad
		/// 
		/// démarrage de la console des process
		/// paramètre des configurateurs
		/// monitor de la trace de configuration
		/// démarrage du thread de lancement
		///</summary>
		private void AdxFrmProgressLoad(object sender, EventArgs e)
		{
			// Bound to Shown rather than Load. Builds the parameters tab with one line per
			// configurator and subscribes this form to each configurator's trace and progress
			// events.
			string strparam = "";
			foreach (IAdxConfigurator pconfigurator in this._lstConfigurator)
			{
				strparam += pconfigurator.ConfiguratorParameters + "\r\n";
				pconfigurator.ConfiguratorTrace.TraceWrited += new EventTraceWriteHandler(this.monitorConfigurationTrace);
				pconfigurator.ProgressChanged += new EventHandler(monitorprogress);
			}
			this.textBox1.Text = strparam;
			// Drawn before the run starts, so configurators without progress yet appear as waiting
			// placeholder rows.
			this.updateProgress();
			
			this._nCurrConfiguratorIndex = 0;
			// An empty configurator array throws here, at element 0.
			this._currconfigurator = this._lstConfigurator[0];
			launchthread(_currconfigurator);
		}

		/// <summary>
		/// démarrage du thread avec le configurateur
		/// Monitor la fin de l'exécution du configurateur
		/// </summary>
		/// <param name="pconfigu"></param>
		private void launchthread(IAdxConfigurator pconfigu)
		{
			
			// The field is assigned before the monitor starts, because the monitor joins whatever
			// thread the field holds. launchthread is also called from the monitor thread itself
			// for the next configurator, which starts a fresh monitor.
			this._configuratorThread = new Thread(new ThreadStart(pconfigu.LaunchConfigurator));
			this._configuratorThread.Start();

			Thread lthread = new Thread(new ThreadStart(this.monitorConfiguratorThread));
			lthread.Start();
		}

		/// <summary>
		/// getGlobalProgress
		/// 
		/// lit le progress de chaque configurateur et les agglomère en un seul progress
		/// </summary>
		private XmlDocument getGlobalProgress()
		{
			// A new document is built on every call. ImportNode copies each step, because nodes
			// owned by another XmlDocument cannot be appended directly. For example, with one
			// configurator reporting 3 steps and another with no progress yet, the result has 4
			// steps, the last one a wait placeholder.
			XmlDocument wxmlProgressGlobal = new XmlDocument();
			wxmlProgressGlobal.LoadXml("<progress><header><endtime/></header></progress>");
			foreach (IAdxConfigurator wcurrconfigurator in this._lstConfigurator)
			{
				if (wcurrconfigurator.XmlProgress != null)
				{
					XmlNodeList wlstnodes = wcurrconfigurator.XmlProgress.SelectNodes("/progress/step");
					foreach (XmlNode wlstnode in wlstnodes)
					{
						wxmlProgressGlobal.DocumentElement.AppendChild(wxmlProgressGlobal.ImportNode(wlstnode, true));
					}
				}
				else
				{
					XmlDocument wxmlDoc = new XmlDocument();
					// Stands in for a configurator that has not published progress yet, so every
					// configurator shows at least one row.
					wxmlDoc.LoadXml("<step><task>" + this._txtHelper.getText("msgWaitingForSteps") + "</task><status>" + AdxFrmProgress.CST_STR_STATE_WAIT +"</status></step>");
					wxmlProgressGlobal.DocumentElement.AppendChild(wxmlProgressGlobal.ImportNode(wxmlDoc.DocumentElement, true));
				}
			}
			// The end time is filled only once the index has moved past the last configurator;
			// updateProgress treats a non-empty end time as the signal to show the final state.
			if (this._nCurrConfiguratorIndex > this._lstConfigurator.Length -1)
			{
				wxmlProgressGlobal.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();
			}
			return wxmlProgressGlobal;
		}

		/// <summary>
		/// vérification d'erreur dans le progress des étapes
		/// </summary>
		private bool verifxmlProgressErrorInStep(XmlDocument pxmlProgress)
		{
			// Returns true when any step is wait, run or ko; warn, ok and unknown statuses do not
			// count. A configurator whose thread ended with steps still waiting or running is
			// therefore treated as failed. Each step must have status and task children, or
			// SelectSingleNode returns null and the InnerText access throws.
			bool wbError = false;
			XmlNodeList wlstSteps = pxmlProgress.SelectNodes("/progress/step");
			foreach (XmlNode wxmlStep in wlstSteps)
			{
				string wstrStatus = wxmlStep.SelectSingleNode("./status").InnerText;
				string wstrAction = wxmlStep.SelectSingleNode("./task").InnerText;
				switch (wstrStatus)
				{
					case CST_STR_STATE_WAIT:
						{
							wbError = true;
							break;
						}
					case CST_STR_STATE_RUN:
						{
							wbError = true;
							break;
						}
					case CST_STR_STATE_KO:
						{
							wbError = true;
							break;
						}
				}
			}
			return wbError;
		}

		/// <summary>
		/// Gestion de la progression en arrière plan
		/// up le progress en arrière plan sur la fin du thread des configurateur
		/// </summary>
		private void monitorConfiguratorThread()
		{
			// Runs on its own thread. Join returns when the worker ends, normally or by abort.
			// Clearing the field then allows the form to close and makes Cancel close directly.
			this._configuratorThread.Join();
			this._configuratorThread = null;//on vide le thread précédent

			// When the index already equals the array length, no configurator remains, so the UI
			// thread only runs the end handling.
			if (this._nCurrConfiguratorIndex == this._lstConfigurator.Length)
			{
				this.Invoke(new AdxFrmProgress.endThreadDelegate(this.endThread));
				return;
			}

			// si configurateur précédent plante
			if (this._currconfigurator.XmlProgress != null)
			{
				// Any wait, run or ko step stops the chain, so later configurators never start and
				// keep their waiting placeholders.
				if (this.verifxmlProgressErrorInStep(_currconfigurator.XmlProgress))
				{
					this.Invoke(new AdxFrmProgress.endThreadDelegate(this.endThread));
				}
				else
				{
					//configurateurs restants
					if (this._nCurrConfiguratorIndex < this._lstConfigurator.Length -1)
					{
						this._nCurrConfiguratorIndex++;
						this._currconfigurator = this._lstConfigurator[this._nCurrConfiguratorIndex];
						// The next worker and its own monitor are started from this thread, which
						// then returns.
						this.launchthread(this._currconfigurator);
					}
					//plus de config on termine
					else
					{
						// The index is moved to Length before updateProgress so that
						// getGlobalProgress fills the end time. For example, with 2 configurators
						// the index becomes 2, and 2 > 1 sets the end time. Invoke blocks this
						// thread until each UI call has finished.
						this._nCurrConfiguratorIndex++;
						this.Invoke(new AdxFrmProgress.updateProgressDelegate(this.updateProgress));
						this.Invoke(new AdxFrmProgress.endThreadDelegate(this.endThread));
					}
				}
			}
			else
			{
				this.Invoke(new AdxFrmProgress.endThreadDelegate(this.endThread));
			}
		}

		/// <summary>
		/// endThread
		/// 
		/// gestion de la fin du thread des configurateurs
		/// </summary>
		private void endThread()
		{
			// Runs on the UI thread. From here on, the button reads Close and its DialogResult
			// closes the form.
			this.btCancel.Text = this._txtHelper.getText("btnClose");
			this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			
			//on touche tout pas, pause de 1sec pour lire le fichier de progress
			System.Threading.Thread.Sleep(1000);
			XmlDocument xmlProgressGlobal = this.getGlobalProgress();
			//pas de nodes step erreur de chargement du fichier
			if (xmlProgressGlobal.SelectNodes("/progress/step").Count == 0)
			{
				MessageBox.Show(this._txtHelper.getText("errLoadProgressFile"), this._txtHelper.getText("lblMessage"));

				if (!this.groupBox1.Visible)
					this.BtDetailClick(null, null);
				this.tabControl1.SelectedIndex = 2;
				return;
			}
			else
			{
				// plus de progress on annonce la couleeur
				if (this._currconfigurator.XmlProgress == null || this.verifxmlProgressErrorInStep(this._currconfigurator.XmlProgress))
				{
					this._nCurrConfiguratorIndex = this._lstConfigurator.Length;
					this.updateProgress();

					this.picState.Image = this.imageList1.Images[5];
					this.lblState.Text = _txtHelper.getText("errProgressShowTrace");
					if (!this.groupBox1.Visible)
						this.BtDetailClick(null, null);
					this.tabControl1.SelectedIndex = 0;
				}
				else
				{
					// On success, the list is redrawn with its final state before the completion
					// message.
					updateProgress();
					System.Windows.Forms.MessageBox.Show(this._txtHelper.getText("msgEndConfig"), this._txtHelper.getText("lblMessage"));
				}
			}
		}

		/// <summary>
		/// bloque la fermeture si thread en cours
		/// </summary>
		private void AdxFrmProgressFormClosing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// si thread en cours on annule la fermeture
			if (this._configuratorThread != null)
			{
				// Closing is refused, whether by the window's close button or by a DialogResult,
				// from the moment a worker starts until the monitor thread clears the field.
				e.Cancel = true;
			}
		}

		#region ACTIONS
		private void monitorConfigurationTrace(object sender, TraceWriteEventArgs arg)
		{
			// The trace event is raised on the configurator thread, so the update is marshalled to
			// the UI thread through the form: the trace box has no handle while the details are
			// hidden, and Mono then runs the call on the worker. Invoke holds the worker until the
			// line has been written.
			this.Invoke(new textBox3UpdateDelegate(this.textBox3Update), new object[] { arg.StrMessage });
		}

		/// <summary>
		/// Levels are checked in order ERROR, FATAL, WARN, with a case-sensitive substring match
		/// anywhere in the line, so a line containing both ERROR and WARN is red. The font and
		/// color set on the empty selection at the end apply to the text inserted next. Each line
		/// is prefixed with "\r\n", so the box begins with an empty line.
		/// </summary>
		private void textBox3Update(string strMessage)
		{
			if (strMessage.Contains("ERROR"))
			{
				this.textBox3.SelectionFont = new Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, GraphicsUnit.Point, ((System.Byte)(0)));
				this.textBox3.SelectionColor = Color.Red;
			}
			else if (strMessage.Contains("FATAL"))
			{
				this.textBox3.SelectionFont = new Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, GraphicsUnit.Point, ((System.Byte)(0)));
				this.textBox3.SelectionColor = Color.BlueViolet;
			}
			else if (strMessage.Contains("WARN"))
			{
				this.textBox3.SelectionFont = new Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, GraphicsUnit.Point, ((System.Byte)(0)));
				this.textBox3.SelectionColor = Color.Orange;
			}
			else
			{
				this.textBox3.SelectionFont = new Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, GraphicsUnit.Point, ((System.Byte)(0)));
				this.textBox3.SelectionColor = Color.Black;
			}
			this.textBox3.SelectedText = "\r\n" + strMessage;
		}

		private void monitorprogress(object sender, EventArgs e)
		{
			// Progress events also come from the configurator thread, so the list is rebuilt
			// through the form's Invoke (the list has no handle while the details are hidden).
			this.Invoke(new updateProgressDelegate(updateProgress));
		}

		/// <summary>
		/// Must run on the UI thread; it clears the list and rebuilds every row from the merged
		/// progress on each call. ok, warn and unknown steps count as done; wait counts nothing; ko
		/// and run set the error flag. A run step also moves the state line to that step.
		/// </summary>
		private void updateProgress()
		{
			try
			{
				listView1.BeginUpdate();
				listView1.Items.Clear();


				XmlDocument xmlProgressGlobal = getGlobalProgress();

				if (xmlProgressGlobal != null)
				{
					bool bError = false;
					bool bWarning = false;
					int nCountStatus = 0;
					XmlNodeList lstProgress = xmlProgressGlobal.SelectNodes("/progress/step");
					for (int i = 0; i < lstProgress.Count; i++)
					{
						XmlNode currnode = lstProgress[i];
						string strAction = currnode.SelectSingleNode("./task").InnerText;
						string strStatus = currnode.SelectSingleNode("./status").InnerText;
						ListViewItem currItem = null;
						switch (strStatus)
						{
							case AdxFrmProgress.CST_STR_STATE_WAIT:
								{
									string[] strItems = { strAction, this._txtHelper.getText("lblWait") };
									currItem = new ListViewItem(strItems);
									break;
								}
							case AdxFrmProgress.CST_STR_STATE_OK:
								{
									string[] strItems = { strAction, this._txtHelper.getText("lblSuccess") };
									currItem = new ListViewItem(strItems, 6);
									nCountStatus++;
									break;
								}
							case AdxFrmProgress.CST_STR_STATE_KO:
								{
									string[] strItems = { strAction, this._txtHelper.getText("lblError") };
									currItem = new ListViewItem(strItems, 5);
									bError = true;
									break;
								}
							case AdxFrmProgress.CST_STR_STATE_WARN:
								{
									string[] strItems = { strAction, this._txtHelper.getText("lblWarning") };
									currItem = new ListViewItem(strItems, 4);
									nCountStatus++;
									bWarning = true;
									break;
								}
							case AdxFrmProgress.CST_STR_STATE_RUN:
								{
									bError = true;
									string[] strItems = { strAction, this._txtHelper.getText("lblRunning") };
									currItem = new ListViewItem(strItems, 7);
									picState.Image = this.imageList1.Images[7];
									lblState.Text = strAction;
									break;
								}
							default:
								{
									// An unexpected status is written to the trace helper and
									// shown as unknown, followed by the raw status, with the
									// warning image.
									this._traceHelper.info(strStatus);
									string[] strItems = { strAction, this._txtHelper.getText("lblUnknow") + " " + strStatus };
									currItem = new ListViewItem(strItems, 4);
									nCountStatus++;
									bWarning = true;
									break;
								}
						}
						listView1.Items.Add(currItem);
					}

					
					try
					{
						// Integer percentage: for example, 3 done steps out of 4 gives 75. With
						// zero steps the division throws, the empty catch drops it, and the bar
						// keeps its value.
						this.progressBar1.Value = ((100 * nCountStatus) / lstProgress.Count);
					}
					catch
					{
					}


					// The end time node always exists in the template; its text is non-empty only
					// once the index has reached the array length.
					if (xmlProgressGlobal.SelectSingleNode("/progress/header/endtime") != null)
					{
						string strendtime = xmlProgressGlobal.SelectSingleNode("/progress/header/endtime").InnerText;
						if (strendtime != null && strendtime != "")
						{

							// Precedence is error, then warning, then success. Because a run step
							// sets the error flag, a step still running at the end shows as an
							// error.
							if (bError)
							{
								picState.Image = imageList1.Images[5];
								this.lblState.Text = _txtHelper.getText("errProgressShowTrace");
							}
							else if (bWarning)
							{
								picState.Image = imageList1.Images[4];
								this.lblState.Text = _txtHelper.getText("wngProgressShowTrace");
							}
							else
							{
								picState.Image = imageList1.Images[6];
								this.lblState.Text = _txtHelper.getText("msgEndConfig");
							}

							// From here on, the trace box allows free selection and copying.
							this.bEnded = true;

							// Problems open the details area on the progress tab so the failing
							// rows are visible.
							if (bError || bWarning)
							{
								if (!this.groupBox1.Visible)
									this.BtDetailClick(null, null);
								this.tabControl1.SelectedIndex = 0;
							}
						}
					}
				}

				// Moves the caret to the end and scrolls, so the newest trace line stays in view.
				this.textBox3.SelectionStart = this.textBox3.Text.Length;
				this.textBox3.ScrollToCaret();

				listView1.EndUpdate();

				// Invalidate(true) marks the form and all its children; Update then paints them at
				// once instead of waiting for the message loop.
				this.Invalidate(true);
				this.Update();
				this.Update();
				this.Update();
			}
			catch (Exception wexp)
			{
				this._traceHelper.info(wexp.Message);
				this._traceHelper.info(wexp.StackTrace);
			}
		}

		private void linkLabel1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}

			// When the help resource cannot be obtained, clicking the link does nothing.
			HelpObject axhelpHelper = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			if (axhelpHelper != null)
			{
				axhelpHelper.ShowHelpTopic(new Button(), "CONSOLE/ANXCONF.htm");
			}

		}

		/// <summary>
		/// chargement du serveur dans le configurator si plateforme inconnu pour gestion fichier distant
		/// </summary>
		/// <param name="psrv">serveur distant</param>
		/// <returns>code réponse</returns>
		public virtual bool chargeServeur(Serveur psrv, bool pbSave, string pstrTitle, string pstrDesc, Config pConfig)
		{
			// Returns true without showing a dialog when the server already has a port, user and
			// password that are all non-empty. Otherwise it returns true only if the account
			// dialog returns OK, and false on any other result.
			if (log.IsInfoEnabled)
			{
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled)
			{
				log.Debug("[psrv=\"" + psrv + "\"" +
					",pConfig=\"" + pConfig.CONFIGNAME + "\"]");
			}
			Serveur wsrv = ServeurProvider.getServeur(psrv.getHostName(), _cfgConfig);
			if ((psrv.getPort() == null || psrv.getPort() == "") ||
				(psrv.getUser() == null || psrv.getUser() == "") ||
				(psrv.getPwd() == null || psrv.getPwd() == ""))
			{
				AdxAccountForm wfrmAccount = new AdxAccountForm(psrv, pbSave, pConfig);
				if (pstrTitle != null)
				{
					wfrmAccount.Title = pstrTitle;
				}
				if (pstrDesc != null)
				{
					wfrmAccount.Description = pstrDesc;
				}
				System.Windows.Forms.DialogResult wdialogResult = System.Windows.Forms.DialogResult.Cancel;
				wdialogResult = wfrmAccount.ShowDialog();
				if (wdialogResult == System.Windows.Forms.DialogResult.OK)
				{
					// The password is stored only when saving is allowed and the user asked for
					// it. Otherwise the server is stored with an empty password, which is then put
					// back on the object, so the caller still uses it for this session. For
					// example, with pbSave true and BSavePwd false, the preferences get "" while
					// psrv keeps its password.
					if (pbSave && wfrmAccount.BSavePwd)
					{//si peut sauvegarder ==> on sauvegarde le serveur dans les préférences
						ServeurProvider.setServeur(psrv, pConfig);
					}
					else
					{//sinon on sauvegarde sans le password
						string wpwd = psrv.getPwd();
						psrv.setPwd("");
						ServeurProvider.setServeur(psrv, pConfig);
						psrv.setPwd(wpwd);
					}
				}
				else
				{
					return false;
				}
			}
			return true;
		}

		private void textBox3_LinkClicked(object sender, LinkClickedEventArgs e)
		{
			string strtmpFile = null;
			string strLink = e.LinkText;
			// Skips the first 7 characters of the link. What follows, up to the next '/', is the
			// server name, and everything after that slash is the remote path. For example, if the
			// text after those 7 characters is "srv1/logs/a.log", the server is "srv1" and the
			// file is "logs/a.log". With no '/' after that point, IndexOf returns -1 and Substring
			// throws.
			string strSrv = strLink.Substring(7, strLink.IndexOf('/', 7) - 7);
			string strFile = strLink.Substring(strLink.IndexOf('/', 7) + 1);
			string strdir = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP;
			Serveur wClientsrv = ServeurProvider.getServeur(strSrv, this._cfgConfig);

			// The server entry is first completed through the account dialog if needed; a
			// cancelled dialog ends the click silently.
			if (chargeServeur(wClientsrv, true, null, null, this._cfgConfig))
			{
				SadFsq wsadFsq = new SadFsq(wClientsrv, this._cfgConfig);
				if (wsadFsq.connect() == AdxServeur.CST_RESPONSE_OK)
				{
					// The local file name is taken from the remote path's last separator, Unix or
					// Windows style depending on the server's platform, and keeps that separator.
					// A path with no separator gives -1 and Substring throws.
					if (wsadFsq.PlateForm == ConfigCST.CST_UNIX)
					{
						strdir += strFile.Substring(strFile.LastIndexOf(ConfigCST.CST_UNIX_SEP));
					}
					else
					{
						strdir += strFile.Substring(strFile.LastIndexOf(ConfigCST.CST_WIN32_SEP));
					}
					// getFile returns a response code string; anything other than the OK code is
					// shown to the user along with the file name.
					strtmpFile = wsadFsq.getFile(strFile, strdir);
					wsadFsq.close();

					if (strtmpFile != AdxServeur.CST_RESPONSE_OK)
					{
						MessageBox.Show(this._txtHelper.getText("errLoadFile") + "\r\n" + strFile + "\r\n" + strtmpFile,
										this._txtHelper.getText("msgLoadFile"),
										MessageBoxButtons.OK,
										MessageBoxIcon.Error);
					}
					else
					{
						ProcessStartInfo psi = new ProcessStartInfo();
						string strCmdEditor = "";
						// The editor command comes from the configured module key when present;
						// otherwise it is gedit on a Unix platform and notepad.exe elsewhere.
						if (this._cfgConfig.containsKey(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_EDITOR_FILE_KEY)))
						{
							strCmdEditor = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_EDITOR_FILE_KEY));
						}
						else
						{
							if (Config.PLATFORM == ConfigCST.CST_UNIX)
							{
								strCmdEditor = "gedit";
							}
							else
							{
								strCmdEditor = "notepad.exe";
							}
						}
						psi.ErrorDialog = false;
						psi.FileName = strCmdEditor;
						// Quotes are stripped from the path and the whole path is then wrapped in
						// quotes, so a path with spaces reaches the editor as one argument.
						psi.Arguments = "\"" + strdir.Replace("\"", "") + "\"";
						psi.UseShellExecute = true;
						psi.WindowStyle = ProcessWindowStyle.Normal;

						Process proc = Process.Start(psi);

					}

				}
				else
				{
					// Shown when the connection to the remote server does not return the OK
					// response.
					MessageBox.Show(this._txtHelper.getText("errConnectAdxAdmin"),
									this._txtHelper.getText("msgLoadFile"),
									MessageBoxButtons.OK,
									MessageBoxIcon.Error);
				}
			}
		}

		private void textBox3_SelectionChanged(object sender, EventArgs e)
		{
			// While the run is in progress, any user selection is cancelled and the caret is
			// forced to the end, so textBox3Update's SelectedText always appends. Once bEnded is
			// set, the text can be selected freely.
			if (!this.bEnded)
			{
				this.textBox3.DeselectAll();
				this.textBox3.SelectionStart = this.textBox3.Text.Length;
			}
		}
		#endregion ACTIONS
		#endregion Methodes
	}
}
