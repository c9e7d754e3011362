/*
 * Shows a modal dialog that asks the user to pick one language from a list given by the caller.
 * Captions, icons and the header image are loaded through RessourceHelper using the supplied
 * Config. The caller builds the dialog with the two-argument constructor, shows it, then reads the
 * choice with getValue. OK and Cancel close the dialog through their DialogResult values, and
 * Enter and Escape map to them. A help link opens a topic from a compiled help resource.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Reflection;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Help;

namespace BeldeLix.Console.Documentation.Forms
{
	/// <summary>
	/// Description résumée de FrmLangAsk.
	/// </summary>
	public class FrmLangAsk : System.Windows.Forms.Form
	{
		/// <summary> 
		/// Variable nécessaire au concepteur.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.ComboBox comboBox1;
		private System.Windows.Forms.Button btOk;
		private System.Windows.Forms.Button btCancel;
		private System.Windows.Forms.LinkLabel linkLabel1;
		private System.Windows.Forms.PictureBox pictHelp;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label description;
		private System.Windows.Forms.Label titre;
		private System.Windows.Forms.PictureBox icone;
		private System.Windows.Forms.Panel panelfond;

		// attributs locaux
		private Config			_cfgConfig;
		private ITrace			_traceHelper;
		private IText			_txtHelper;

		// liste des langues disponibles
		private string[]		_lstLangs;

		/// <summary>
		/// Only builds the controls, so the captions keep their designer placeholder texts and
		/// _cfgConfig stays unset.
		/// </summary>
		public FrmLangAsk()
		{
			//
			// Requis pour la prise en charge du Concepteur Windows Forms
			//
			InitializeComponent();
		}

		/// <summary>
		/// Chaining to this() creates the controls before they are filled below. pConfig is
		/// dereferenced at once, so it must not be null.
		/// </summary>
		public FrmLangAsk(string[] pstrlstLang, Config pConfig) 
			: this()
		{
			_cfgConfig		= pConfig;
			_traceHelper	= _cfgConfig.MODULETRACE;
			_txtHelper		= RessourceHelper.getText(_cfgConfig);

			Icon = (System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON,"beldelix.ico", _cfgConfig);
			panelfond.BackgroundImage = (System.Drawing.Image) RessourceHelper.getResource(ResourceTypes.IMAGE,"fond_dialog.jpg", _cfgConfig);

			// If getResource returns null for either icon, the ToBitmap call throws.
			icone.Image			= (System.Drawing.Image)((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON,"documentation32.ico", _cfgConfig)).ToBitmap();
			pictHelp.Image		= (System.Drawing.Image)((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON,"help16.ico", _cfgConfig)).ToBitmap();
			// Keeps the header panel's background image visible behind the icon and labels.
			icone.BackColor		= Color.Transparent;

			// titres
			this.Text 			= _txtHelper.getText("titLangTest");

			titre.Text 			= _txtHelper.getText("titLangTest");
			titre.BackColor		= Color.Transparent;

			description.Text 	= _txtHelper.getText("lblTestCommLang");
			description.BackColor = Color.Transparent;

			// help
			this.linkLabel1.Text	= _txtHelper.getText("mnuInfAide");
			this.linkLabel1.LinkClicked += new LinkLabelLinkClickedEventHandler(linkLabel1_LinkClicked);

			// boutons
			this.btOk.Text 		= _txtHelper.getText("btnOk");
			this.btCancel.Text 	= _txtHelper.getText("btnCancel");

			// Because the combo is a DropDownList, its Text can only be one of these items, or
			// empty while nothing is selected.
			this.comboBox1.Items.AddRange(pstrlstLang);
		}

		/// <summary>
		/// Nettoyage des ressources utilisées.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Code généré par le Concepteur Windows Form
		/// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent()
		{
			this.icone = new System.Windows.Forms.PictureBox();
			this.titre = new System.Windows.Forms.Label();
			this.description = new System.Windows.Forms.Label();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.pictHelp = new System.Windows.Forms.PictureBox();
			this.linkLabel1 = new System.Windows.Forms.LinkLabel();
			this.btCancel = new System.Windows.Forms.Button();
			this.btOk = new System.Windows.Forms.Button();
			this.panelfond = new System.Windows.Forms.Panel();
			this.comboBox1 = new System.Windows.Forms.ComboBox();
			this.panelfond.SuspendLayout();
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
			this.description.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.description.ForeColor = System.Drawing.Color.White;
			this.description.Location = new System.Drawing.Point(62, 34);
			this.description.Name = "description";
			this.description.Size = new System.Drawing.Size(330, 32);
			this.description.TabIndex = 3;
			this.description.Text = "label2";
			// 
			// groupBox1
			// 
			this.groupBox1.Location = new System.Drawing.Point(0, 150);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.FlatStyle = FlatStyle.System;
			this.groupBox1.Size = new System.Drawing.Size(400, 3);
			this.groupBox1.TabIndex = 8;
			this.groupBox1.TabStop = false;
			// 
			// pictHelp
			// 
			this.pictHelp.Location = new System.Drawing.Point(8, 175);
			this.pictHelp.Name = "pictHelp";
			this.pictHelp.Size = new System.Drawing.Size(16, 16);
			this.pictHelp.TabIndex = 9;
			this.pictHelp.TabStop = false;
			// 
			// linkLabel1
			// 
			this.linkLabel1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.linkLabel1.Location = new System.Drawing.Point(32, 175);
			this.linkLabel1.Name = "linkLabel1";
			this.linkLabel1.BackColor = Color.Transparent;
			this.linkLabel1.FlatStyle = FlatStyle.System;
			this.linkLabel1.Size = new System.Drawing.Size(136, 16);
			this.linkLabel1.TabIndex = 10;
			this.linkLabel1.TabStop = true;
			this.linkLabel1.Text = "linkLabel1";
			// 
			// btCancel
			// 
			this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btCancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.btCancel.Location = new System.Drawing.Point(210, 175);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(80, 24);
			this.btCancel.TabIndex = 11;
			this.btCancel.Text = "button1";
			// 
			// btOk
			// 
			this.btOk.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btOk.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btOk.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.btOk.Location = new System.Drawing.Point(296, 175);
			this.btOk.Name = "btOk";
			this.btOk.Size = new System.Drawing.Size(80, 24);
			this.btOk.TabIndex = 12;
			this.btOk.Text = "button2";
			// 
			// panelfond
			// 
			this.panelfond.Controls.AddRange(new System.Windows.Forms.Control[] {
																				   this.description,
																				   this.titre,
																				   this.icone});
			this.panelfond.Location = new System.Drawing.Point(0, 0);
			this.panelfond.Name = "panelfond";
			this.panelfond.Size = new System.Drawing.Size(400, 72);
			this.panelfond.TabIndex = 16;
			// 
			// comboBox1
			// 
			this.comboBox1.Location = new System.Drawing.Point(16, 95);
			this.comboBox1.Name = "comboBox1";
			this.comboBox1.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboBox1.Size = new System.Drawing.Size(360, 21);
			this.comboBox1.TabIndex = 17;
			// 
			// FrmLangAsk
			// 
			this.AcceptButton = this.btOk;
			this.CancelButton = this.btCancel;
			this.ClientSize = new System.Drawing.Size(400, 217);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.comboBox1,
																		  this.btOk,
																		  this.btCancel,
																		  this.linkLabel1,
																		  this.pictHelp,
																		  this.groupBox1,
																		  this.panelfond});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "FrmLangAsk";
			this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
			this.Text = "Frm_ImpFold";
			this.panelfond.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// renvoi le texte sélectionné
		/// </summary>
		/// <returns></returns>
		public string getValue()
		{
			// Returns an empty string when no item was picked, even if the user pressed OK.
			return comboBox1.Text;
		}

		#region évênements

		// aide
		private void linkLabel1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			if (log.IsInfoEnabled)
			{	log.Info(MethodBase.GetCurrentMethod().Name); }

			// If the help resource is not found, the click does nothing beyond the log line.
			HelpObject oHelp = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			if (oHelp != null)
			{	oHelp.ShowHelpTopic(new Button(),"CONSOLE/SRVDOC.htm");	}		
		}

		#endregion

		/// <summary>
		/// The logger is named after the declaring type.
		/// </summary>
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

	}
}
