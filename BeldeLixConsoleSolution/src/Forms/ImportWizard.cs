/*
 * Presents an import wizard dialog built on the installation form base, with a WizardFrameTypImp
 * panel placed in panelContainer in place of whatever it held. The full constructor must run for
 * the dialog to work: it sets the helpers derived from the configuration, marks the installation
 * type as Import and creates wizard1, which every Str property later reads. The Next button closes
 * the dialog with OK. The caller then reads the entered sizes, user, password and the reference
 * and copy folder names through the Str properties.
 */
namespace BeldeLix.Console.Solution.Forms {
	using System;
	using System.Drawing;
	using System.Windows.Forms;
	using System.Data.SqlClient;
	using System.Reflection;
	using BeldeLix.Console.CommonControls;
	using BeldeLix.Console.Resources;
	using BeldeLix.Console.AdxComponents;
	using System.Diagnostics;
	using System.IO.Compression;
	using BeldeLix.Console.Resources.Help;
	using BeldeLix.Console.Traces;
	using BeldeLix.Console.Resources.Texts;
	using BeldeLix.Console.Resources.Configuration;
	using System.Drawing.Imaging;
	using BeldeLix.Console.Solution.Forms.Components;
	using log4net;

	/// <summary>
	/// Description résumée de ImportWizard.
	/// </summary>
	internal class ImportWizard : AdxFrmInstallation {
		#region Variables d'attributs
		/// <summary>
		/// A single logger shared by all instances, named after the declaring type via reflection.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		private Config _cfgConfig;
		/* Trace / log helper */
		private ITrace _traceHelper;
		/* Text helper */
		private IText _txtHelper;
		/* Server name */
		private String _strServerName;
		/* Informations from ADXADMIN */
		private IAdxSolution _adxSol;

		private SolutionCtrl _solutionCtrl;
		public WizardFrameTypImp wizard1;
		private System.ComponentModel.IContainer components;
		#endregion Variables d'attributs

		#region Accesseurs

		#endregion Accesseurs
		#region Constructeur / destructeur
		/// <summary>
		/// Only builds the designer layout; the configuration, helpers, solution and wizard1 all
		/// stay null on this path.
		/// </summary>
		public ImportWizard() {
			//
			// Requis pour la prise en charge du concepteur Windows Forms
			//
			InitializeComponent( );
		}
		/// <summary>
		/// Constructeur
		/// </summary>
		/// <param name="pAdxSol">Solution courante</param>
		public ImportWizard(IAdxSolution pAdxSol, SolutionCtrl pSolutionCtrl, Config pConfig) : base(pConfig) {
			_adxSol = pAdxSol;
			_solutionCtrl = pSolutionCtrl;

			_cfgConfig = pConfig;
			_traceHelper = _cfgConfig.MODULETRACE;
			_txtHelper = RessourceHelper.getText(_cfgConfig);
			Text = _txtHelper.getText("titImpDossiers");

			icone.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "importfld32.ico", _cfgConfig)).ToBitmap();

			// folder import admin
			_bAlltype = false;
			// Both base flags are cleared for folder import, together with the display delegate
			// and the Import type set below.
			_bActive = false;

			// delegation of display function
			_compDelegate = new GetItemComponentDelegate(_solutionCtrl.GetItemComponentDelegate);
			_instType = InstallationType.Import;

			// display text
			wizard1 = new WizardFrameTypImp(_adxSol, _solutionCtrl, _cfgConfig);
			// The source solution is also assigned to the frame, in addition to being passed to
			// its constructor.
			wizard1.AdxSolSrc = _adxSol;
			// Make child form like panel , hide icon and be free from border of main form
			wizard1.Location = new System.Drawing.Point(0, 75);
			wizard1.Size = new System.Drawing.Size(400, 363);
			// The ninth checkbox and text box are disabled so they cannot be edited during an
			// import.
			wizard1.checkBox9.Enabled = false;
			wizard1.textBox9.Enabled = false;

			SuspendLayout(); // Need to call this method.
			// adjust the panel size                                                
			panelContainer.SuspendLayout();
			// Existing panel contents are removed first, so wizard1 becomes the panel's only
			// child.
			panelContainer.Controls.Clear();
			wizard1.Size = panelContainer.Size;
			wizard1.Dock = DockStyle.Fill;
			wizard1.Invalidate(true);
			panelContainer.Controls.Add(wizard1);
			panelContainer.ResumeLayout(false);
			// The fourth button is hidden and the second button is relabelled Next, which
			// Button2Click turns into the OK result.
			this.button4.Visible = false;
			this.titre.Text = _txtHelper.getText("titImpWiz");
			this.description.Text = _txtHelper.getText("lblImpWiz");
			this.button2.Text = _txtHelper.getText("btnNext");
			ResumeLayout(false);
			this.Update();
		}
		/// <summary>
		/// Nettoyage des ressources utilisées.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing) {
				if (components != null) {
					components.Dispose( );
				}
			}
			base.Dispose(disposing);
		}
		#endregion Constructeur / destructeur
		#region Code généré par le Concepteur Windows Form
		/// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent() {
			this.components = new System.ComponentModel.Container();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.panelContainer.SuspendLayout();
			this.groupBox1.SuspendLayout();
			this.panelfond.SuspendLayout();
			this.SuspendLayout();
			// 
			// textBox1
			// 
			this.textBox1.Size = new System.Drawing.Size(230, 21);
			// 
			// textBox2
			// 
			this.textBox2.Size = new System.Drawing.Size(230, 21);
			// 
			// textBox3
			// 
			this.textBox3.Size = new System.Drawing.Size(230, 21);
			// 
			// textBox4
			// 
			this.textBox4.Size = new System.Drawing.Size(230, 21);
			// 
			// DistantFolderWizard
			// 
			this.ClientSize = new System.Drawing.Size(474, 353);
			this.Name = "DistantFolderWizard";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panelContainer.ResumeLayout(false);
			this.groupBox1.ResumeLayout(false);
			this.groupBox1.PerformLayout();
			this.panelfond.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion Code généré par le Concepteur Windows Form

		#region Méthodes d'instance

		private void linkLabel1_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
            if (log.IsInfoEnabled)
            {
                 log.Info(MethodBase.GetCurrentMethod().Name);
            }

			// The help file is fetched as a resource, and a null result means no help is shown.
			// The new Button only serves as the parent control for the help call.
			HelpObject h = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			if (h != null) {
				h.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/INDEX.htm");
			}
		}

		protected override void Button2Click(object sender, System.EventArgs e) {
			// Setting DialogResult on a modally shown form closes it with OK; the frame's fields
			// are not checked here.
			DialogResult = DialogResult.OK;
		}

		public string StrSizDat {
			get { return wizard1.textBox1.Text; }
		}
		public string StrSizIdx {
			get { return wizard1.textBox2.Text; }
		}
		public string StrSqlOtherFileGrp {
			get {
				// Encodes the checkbox as a string flag: checked gives 2, unchecked gives 1.
				if (wizard1.checkBox1.Checked)
					return "2";
				return "1";
			}
		}
		/// <summary>
		/// The user name comes from textBox5 while the password comes from textBox4. Each property
		/// reads the control's current text at the moment it is called.
		/// </summary>
		public string StrAdxUser {
			get { return wizard1.textBox5.Text; }
		}
		public string StrAdxPwd {
			get { return wizard1.textBox4.Text; }
		}
		public string StrDosRef {
			get { return wizard1.comboBox33.Text; }
		}
		public string StrDosCop {
			get { return wizard1.comboBox43.Text; }
		}
		#endregion Méthodes d'instance
	}
}
