/*
 * Provides the export-type step of a solution wizard: the user picks either a folder-based export
 * (radio1, with a target sub-folder name and a no-data option) or a database-level export
 * (radio2), and supplies a database administrator login. Setting AdxSolSrc pre-fills the login
 * from the source solution's database settings and compares the source database type with the
 * destination passed to the constructor. CheckSVG and CheckSGBDUser then connect to the source
 * application server through a SadFsq or SadFsqV130 object, chosen by a "V13" version prefix.
 * CheckSVG probes the volume folders; CheckSGBDUser runs a short SQL Server or Oracle script with
 * the entered credentials. Both return true only when the check passed, and both close the wait
 * alert and the server connection once connected.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Solution.Forms.Components
{
    /// <summary>
    /// Description résumée de WizardFrameTypExp.
    /// </summary>
    public class WizardFrameTypExp : WizardFrameBase
	{
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Role of each control in the code below: textBox1 is the database user, textBox2 its
        /// password, textBox3 the export sub-folder name, checkBox1 the no-data option, radio1 the
        /// folder export and radio2 the database export.
        /// </summary>
        public PictureBox pictureBox1;
        public RadioButton radio1;
        public RadioButton radio2;
        public Label label1;
        public Label label2;
        public Label label3;
        public Label label4;
        public TextBox textBox1;
        public TextBox textBox2;
        public TextBox textBox3;
        public CheckBox checkBox1;

        //##########################################################
        // propriétés
        private IAdxSolution _AdxSolDest=null;
        /// <summary>
        /// Source solution; its database type, runtime path and dictionary entries drive both the
        /// pre-fill here and the commands built in CheckSGBDUser.
        /// </summary>
        private IAdxSolution _AdxSolSrc=null;
        public IAdxSolution AdxSolSrc { get { return _AdxSolSrc; } 
			set { 
				// Assigning a solution with the same Name as the current one does nothing, so user
				// edits to the login fields survive repeated assignments.
				if (_AdxSolSrc==null || _AdxSolSrc.Name != value.Name)
				{
					_AdxSolSrc = value;
					// proposer l'admin de base
					if (_AdxSolSrc.ComponentDatabase.Type == "ORACLE")
					{
						this.textBox1.Text = "system";
						// The stored password is used only when the key exists and holds a
						// non-empty value; otherwise textBox2 keeps its current text, which raz
						// leaves empty.
						if (_AdxSolSrc.ComponentDatabase.dictionnaryContainsKey("database.software.sqlsystempwd") &&
							_AdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")!=null &&
							_AdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")!="")
						{
							this.textBox2.Text = AdxServeur.decryptPasswd(_AdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd"));
						}
					}
					else // SQLSERVER
					{
						this.textBox1.Text = "sa";
						if (_AdxSolSrc.ComponentDatabase.dictionnaryContainsKey("database.software.sqlinternalpwd") &&
							_AdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")!=null &&
							_AdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")!="")
						{
							this.textBox2.Text = AdxServeur.decryptPasswd(_AdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd"));
						}
					}
					// The password box is editable only for versions starting with "V13"; for the
					// others it stays read-only and shows only the stored password.
					if (_AdxSolSrc.ComponentApplication.Version.StartsWith("V13"))
					{
						this.textBox2.ReadOnly=false;
					}
					else
					{
						this.textBox2.ReadOnly=true;
					}
					// Relies on the destination given to the constructor. When the two database
					// types differ, only the folder export is allowed, so radio1 is forced on and
					// radio2 is disabled.
					if (_AdxSolSrc.ComponentDatabase.Type != _AdxSolDest.ComponentDatabase.Type)
					{
						this.radio1.Checked = true;
						this.radio2.Checked = false;
						this.radio2.Enabled = false;
						this.checkBox1.Enabled = true;
					}
					else
					{
						this.radio2.Enabled = true;
						this.checkBox1.Enabled = true;
					}
				}
			}
		}

        /// <summary>
        /// Constructeur avec paramètres
        /// </summary>
		public WizardFrameTypExp(IAdxSolution _padxSolDest, SolutionCtrl psolutionCtrl, Config pConfig)
            : base(psolutionCtrl, pConfig)
		{
			//
			// Requis pour la prise en charge du Concepteur Windows Forms
			//
            InitializeComponent();
			// Keep the destination before raz and before any AdxSolSrc assignment, because the
			// setter reads its database type.
			_AdxSolDest=_padxSolDest;

			this.radio1.Text = _txtHelper.getText("radSolExpSVP");
			this.radio2.Text = _txtHelper.getText("radSolExpSGBD");
			this.label1.Text = _txtHelper.getText("msgSGBDAdminUser");
			this.label2.Text = _txtHelper.getText("msgSGBDNeedAdmin");
			this.label3.Text = _txtHelper.getText("msgSGBDAdminPWD");
			this.label4.Text = _txtHelper.getText("lblSVGFolder");
			this.checkBox1.Text = _txtHelper.getText("lblSVGNoData2");
			// raz must run before AdxSolSrc is set: it clears textBox1 and textBox2, and the
			// setter does not refill them when the same solution name is assigned again.
			raz();
			this.pictureBox1.Image = (System.Drawing.Image)RessourceHelper.getResource(ResourceTypes.IMAGE, "wizard.png", _cfgConfig);
		}

        /// <summary>
        /// Constructeur
        /// </summary>
		public WizardFrameTypExp()
            : base()
		{
			//
			// Required by Windows.Forms Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Nettoyage des ressources utilisées.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// components is only disposed when it was created; the controls themselves are
			// released through the base class.
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Code généré par le Concepteur de composants
		/// <summary>
		/// The controls are added to panel1, which comes from the base class. textBox3 upper-cases
		/// its input and accepts at most 10 characters, with "SVG" as the default. textBox1 is
		/// read-only, and textBox2 masks its text.
		/// </summary>
		private void InitializeComponent()
		{
			this.radio1 = new System.Windows.Forms.RadioButton();
			this.radio2 = new System.Windows.Forms.RadioButton();
			this.label2 = new System.Windows.Forms.Label();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.label1 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.textBox2 = new System.Windows.Forms.TextBox();
			this.textBox3 = new System.Windows.Forms.TextBox();
			this.label4 = new System.Windows.Forms.Label();
			this.checkBox1 = new System.Windows.Forms.CheckBox();
			this.panel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.checkBox1);
			this.panel1.Controls.Add(this.label4);
			this.panel1.Controls.Add(this.textBox3);
			this.panel1.Controls.Add(this.textBox2);
			this.panel1.Controls.Add(this.textBox1);
			this.panel1.Controls.Add(this.label3);
			this.panel1.Controls.Add(this.label1);
			this.panel1.Controls.Add(this.pictureBox1);
			this.panel1.Controls.Add(this.label2);
			this.panel1.Controls.Add(this.radio1);
			this.panel1.Controls.Add(this.radio2);
			// 
			// radio1
			// 
			this.radio1.Checked = true;
			this.radio1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.radio1.Font = new System.Drawing.Font("Tahoma", 11F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.radio1.Location = new System.Drawing.Point(205, 15);
			this.radio1.Name = "radio1";
			this.radio1.Size = new System.Drawing.Size(245, 20);
			this.radio1.TabIndex = 1;
			this.radio1.TabStop = true;
			this.radio1.Text = "radio1";
			this.radio1.CheckedChanged += new System.EventHandler(this.radio1_CheckedChanged);
			// 
			// radio2
			// 
			this.radio2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.radio2.Font = new System.Drawing.Font("Tahoma", 11F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.radio2.Location = new System.Drawing.Point(205, 100);
			this.radio2.Name = "radio2";
			this.radio2.Size = new System.Drawing.Size(245, 20);
			this.radio2.TabIndex = 2;
			this.radio2.Text = "radio2";
			this.radio2.CheckedChanged += new System.EventHandler(this.radio2_CheckedChanged);
			// 
			// label2
			// 
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Location = new System.Drawing.Point(205, 125);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(245, 32);
			this.label2.TabIndex = 4;
			this.label2.Text = "label2";
			// 
			// pictureBox1
			// 
			this.pictureBox1.Location = new System.Drawing.Point(16, 16);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(170, 210);
			this.pictureBox1.TabIndex = 0;
			this.pictureBox1.TabStop = false;
			// 
			// label1
			// 
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Location = new System.Drawing.Point(205, 165);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(120, 20);
			this.label1.TabIndex = 5;
			this.label1.Text = "label1";
			// 
			// label3
			// 
			this.label3.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label3.Location = new System.Drawing.Point(205, 190);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(120, 20);
			this.label3.TabIndex = 6;
			this.label3.Text = "label3";
			// 
			// textBox1
			// 
			this.textBox1.Location = new System.Drawing.Point(330, 165);
			this.textBox1.Name = "textBox1";
			this.textBox1.Size = new System.Drawing.Size(120, 20);
			this.textBox1.TabIndex = 7;
			this.textBox1.ReadOnly = true;
			// 
			// textBox2
			// 
			this.textBox2.Location = new System.Drawing.Point(330, 190);
			this.textBox2.Name = "textBox2";
			this.textBox2.PasswordChar = '*';
			this.textBox2.Size = new System.Drawing.Size(120, 20);
			this.textBox2.TabIndex = 8;
			this.textBox2.UseSystemPasswordChar = true;
			// 
			// textBox3
			// 
			this.textBox3.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper;
			this.textBox3.Location = new System.Drawing.Point(330, 40);
			this.textBox3.MaxLength = 10;
			this.textBox3.Name = "textBox3";
			this.textBox3.Size = new System.Drawing.Size(120, 20);
			this.textBox3.TabIndex = 9;
			this.textBox3.Text = "SVG";
			// 
			// label4
			// 
			this.label4.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label4.Location = new System.Drawing.Point(205, 40);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(120, 20);
			this.label4.TabIndex = 10;
			this.label4.Text = "label4";
			// 
			// checkBox1
			// 
			this.checkBox1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.checkBox1.Location = new System.Drawing.Point(205, 65);
			this.checkBox1.Name = "checkBox1";
			this.checkBox1.Size = new System.Drawing.Size(238, 28);
			this.checkBox1.TabIndex = 11;
			this.checkBox1.Text = "checkBox1";
			this.checkBox1.UseVisualStyleBackColor = true;
			// 
			// WizardFrameTypExp
			// 
			this.Name = "WizardFrameTypExp";
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
			this.ResumeLayout(false);
		}
		#endregion

        /// <summary>
        /// Boutton radio 1
        /// </summary>
		private void radio1_CheckedChanged(object sender, System.EventArgs e)
		{
			// The sub-folder name and no-data option only apply to the folder export. The two
			// radio buttons share panel1 and uncheck each other, so selecting radio2 also fires
			// this handler and disables both controls.
			textBox3.Enabled = radio1.Checked;
			checkBox1.Enabled = radio1.Checked;
		}

        /// <summary>
        /// Boutton radio 2
        /// </summary>
		private void radio2_CheckedChanged(object sender, System.EventArgs e)
		{
		}

		/// <summary>
		/// isFormatSVG
		/// </summary>
		public bool bFormatSVG
		{
			// True while the folder export is selected. Because the buttons are exclusive, this is
			// the opposite of UseDBImp.
			get { return radio1.Checked; }
		}

		/// <summary>
		/// Mise à Zero
		/// </summary>
		public void raz()
		{
			// Restores the defaults: folder export, sub-folder "SVG" and an empty login.
			this.radio1.Checked = true;
			this.radio2.Checked = false;
			textBox3.Text = "SVG";
			textBox1.Text = "";
			textBox2.Text = "";
		}

		/// <summary>
		/// Protéger un argument de ligne de commande
		/// </summary>
		private static string QuoteArg(string pValue, bool pUnix)
		{
			// Null becomes an empty quoted argument: '' on Unix, "" otherwise.
			if (pValue == null)
				pValue = "";
			// Unix form: each quote closes the string, adds an escaped quote and reopens it, so
			// O'Neil becomes 'O'\''Neil'. Other platforms wrap the value in double quotes and
			// remove any double quote inside it, so ab"c becomes "abc".
			if (pUnix)
				return "'" + pValue.Replace("'", "'\\''") + "'";
			return "\"" + pValue.Replace("\"", "") + "\"";
		}

		/// <summary>
		/// Vérifier la présence des SVG
		/// </summary>
		public bool CheckSVG(IAdxSolution pAdxSol,string pStrFolder,string pStrFolderHisto)
		{
			bool OK=false;
			bool bV130=pAdxSol.ComponentApplication.Version.StartsWith("V13");
			SadFsq fsqSG=null;
			// If the server cannot be loaded, fsqSG stays null and the method returns false
			// without contacting anything.
			Serveur srvSG=ServeurProvider.getServeur(pAdxSol.ComponentApplication.ServerName, _cfgConfig);
			if (_solutionCtrl.chargeServeur(srvSG,_cfgConfig))
			{
				// Versions starting with "V13" use SadFsqV130, which also supplies the base
				// directory that holds the volume list.
				if (bV130)
					fsqSG=new SadFsqV130(srvSG, _cfgConfig);
				else
					fsqSG=new SadFsq(srvSG, _cfgConfig);
			}

			if (fsqSG!=null)
			{
				_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgCheckFolders"));
				string strRC=fsqSG.connect();
				if (strRC!=AdxServeur.CST_RESPONSE_OK)
				{
					_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errCanConnect"), _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				else
				{
					// Only the folder export is checked here; with radio2 selected, OK keeps its
					// initial false value.
					if (radio1.Checked)
					{
						string strFileAdxv=pAdxSol.ComponentRuntimeMain.Path;
						if (bV130)
							strFileAdxv=fsqSG.StrAdxDir;
						string strAdxv = "";
						string strFilNam=strFileAdxv;
						// The separator follows the server platform, not the local machine,
						// because every path built here is probed on the server.
						string PHdr="/"; // Filesys.PathSep
						if (fsqSG.PlateForm==ConfigCST.CST_UNIX)
							strFilNam+="/adxvolumes";
						else
						{
							PHdr="\\";
							strFilNam+="\\adxvolumes";
						}
						// The volume list is read with ISO-8859-1 encoding from the runtime path,
						// or from StrAdxDir for V13.
						strRC=fsqSG.readFile(strFilNam, out strAdxv, AdxServeur.ENCODING_ISO_8859_1);
						if (strRC!=AdxServeur.CST_RESPONSE_OK)
						{
							_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("errLoadAdxVolume") + "\r\n" + strRC, _txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						}
						else
						{
							bool bExist1=false;
							bool bExist2=false;
							// An empty history folder counts as already confirmed, so only the
							// main folder must be found.
							if (pStrFolderHisto==null || pStrFolderHisto=="")
								bExist2=true;
							StringReader sr = new StringReader(strAdxv);
							// The wait alert is shown again on each line because the confirmation
							// boxes below close it.
							while(sr.Peek()>0)
							{
								_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgCheckFolders"));
								string strLigne=sr.ReadLine().Trim();
								// Comment lines and lines shorter than two characters are skipped.
								// Substring(2) drops the first two characters, so a line "ab/data"
								// gives the root "/data". With pStrFolder "X3" and "SVG" typed,
								// the Unix target becomes "/data/X3/SVG".
								if (!strLigne.Trim().StartsWith("#") && strLigne.Length >= 2)
								{
									string candidat=strLigne.Substring(2);
									string strFolder=candidat + PHdr + pStrFolder;
									string strFolderH=candidat + PHdr + pStrFolderHisto;
									string strFolderExName=candidat + PHdr + pStrFolder + PHdr + textBox3.Text;
									string strFolderHExName=candidat + PHdr + pStrFolderHisto + PHdr + textBox3.Text;
									// Each folder is confirmed once, on the first volume that
									// contains it; later volumes are not probed for it again.
									if (!bExist1)
									{
										// A volume only counts when it already holds pStrFolder.
										// The user is then asked whether the export sub-folder may
										// be used, whether it exists or not.
										strRC=fsqSG.isFileExist(strFolder);
										if (strRC==AdxServeur.CST_RESPONSE_OK)
										{
											strRC=fsqSG.isFileExist(strFolderExName);
											if (strRC==AdxServeur.CST_RESPONSE_OK)
											{
												string strQuestion=_txtHelper.getText("askFolderExistExp").Replace("$0", strFolderExName);
												_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
												if (MessageBox.Show(strQuestion, 
													_txtHelper.getText("titVerifFolderExp"), 
													MessageBoxButtons.YesNo, 
													MessageBoxIcon.Question)!=DialogResult.Yes)
												{
													// Answering No stops the whole scan, and the flags
													// that are still false make the result false.
													break;
												}
												else
												{
													bExist1=true;
												}
											}
											else
											{
												string strQuestion=_txtHelper.getText("askFolderNotExistExp").Replace("$0", strFolderExName);
												_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
												if (MessageBox.Show(strQuestion, 
													_txtHelper.getText("titVerifFolderExp"), 
													MessageBoxButtons.YesNo, 
													MessageBoxIcon.Question)!=DialogResult.Yes)
												{
													break;
												}
												else
												{
													bExist1=true;
												}
											}
										}
									}
									if (!bExist2)
									{
										strRC=fsqSG.isFileExist(strFolderH);
										if (strRC==AdxServeur.CST_RESPONSE_OK)
										{
											strRC=fsqSG.isFileExist(strFolderHExName);
											if (strRC==AdxServeur.CST_RESPONSE_OK)
											{
												string strQuestion=_txtHelper.getText("askFolderExistExp").Replace("$0", strFolderHExName);
												_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
												if (MessageBox.Show(strQuestion, 
													_txtHelper.getText("titVerifFolderExp"), 
													MessageBoxButtons.YesNo, 
													MessageBoxIcon.Question)!=DialogResult.Yes)
												{
													break;
												}
												else
												{
													bExist2=true;
												}
											}
											else
											{
												string strQuestion=_txtHelper.getText("askFolderNotExistExp").Replace("$0", strFolderHExName);
												_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
												if (MessageBox.Show(strQuestion, 
													_txtHelper.getText("titVerifFolderExp"), 
													MessageBoxButtons.YesNo, 
													MessageBoxIcon.Question)!=DialogResult.Yes)
												{
													break;
												}
												else
												{
													bExist2=true;
												}
											}
										}
									}
								}
							}
							// Both folders must have been found and confirmed. If no volume
							// contains pStrFolder, the result is false without any message.
							OK=(bExist1 && bExist2);
						}
					}
					// Reached after any outcome once connected, so the connection and the wait
					// alert are always released on this path.
					fsqSG.close();
					_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
				}
			}

			return OK;
		}

		/// <summary>
		/// Vérifier les droits de l'utilisateur sur la base
		/// </summary>
		public bool CheckSGBDUser(IAdxSolution pAdxSol,string pStrFolder,string pStrFolderHisto)
		{
			bool OK=false;
			bool bV130=pAdxSol.ComponentApplication.Version.StartsWith("V13");
			SadFsq fsqSG=null;
			Serveur srvSG=ServeurProvider.getServeur(pAdxSol.ComponentApplication.ServerName, _cfgConfig);
			if (_solutionCtrl.chargeServeur(srvSG,_cfgConfig))
			{
				if (bV130)
					fsqSG=new SadFsqV130(srvSG, _cfgConfig);
				else
					fsqSG=new SadFsq(srvSG, _cfgConfig);
			}

			if (fsqSG!=null)
			{
				_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgCheckUser"));
				string strRC=fsqSG.connect();
				if (strRC!=AdxServeur.CST_RESPONSE_OK)
				{
					_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errCanConnect"), _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				else
				{
					// Windows separator by default, switched to "/" for a Unix server.
					string PHdr="\\"; // Filesys.PathSep
					bool bUnix=fsqSG.PlateForm==ConfigCST.CST_UNIX;
					if (bUnix)
						PHdr="/";

					// The database type, runtime path and dictionary entries are read from
					// AdxSolSrc, while the server comes from pAdxSol, so AdxSolSrc must be set
					// before this call.
					if (_AdxSolSrc.ComponentDatabase.Type == "SQLSERVER")
					{
						// //////////////////////////////
						// script sql
						string strSQL="IF IS_MEMBER ('db_backupoperator') = 1 OR IS_MEMBER ('db_owner') = 1 OR IS_MEMBER ('sysadmin') = 1\r\n";
						strSQL+="    print 'OK : Current user can backup database'\r\n";
						strSQL+="ELSE\r\n";
						strSQL+="print 'ERROR: Current user cannot backup database'\r\n";
						strSQL+="go\r\n";
						strSQL+="exit\r\n";
						// The script is written to the local temporary folder, then moved to the
						// server's temporary directory as userveri.sql. The .log result file
						// shares the same base name.
						string strSrcFile=RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + "userveri.sql"; 
						string strTgtBase=fsqSG.StrAdxDirTmp + PHdr + "userveri";
						File.AppendAllText(strSrcFile, strSQL, System.Text.Encoding.ASCII);
						strRC=fsqSG.moveFile(strSrcFile, strTgtBase + ".sql");
						if (strRC!=AdxServeur.CST_RESPONSE_OK)
						{
							_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("errPutSqlFile"), _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						}
						else
						{
							string strCmd="";
							string strOutCmd;
							string strErrCmd;
							// The database home is taken from the runtime ODBC entry first, and
							// from the database component entry when that is empty.
							string strDBHOME=_AdxSolSrc.ComponentRuntimeMain.dictionnaryGet("runtime.odbc.dbhome");
							if (strDBHOME==null || strDBHOME.Trim()=="")
								strDBHOME=_AdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.dbhome");
							strCmd = "Call " + _AdxSolSrc.ComponentRuntimeMain.Path + "\\bin\\env.bat\r\n";
							// The first line runs env.bat so the shell can expand %DATASOURCE% and
							// %SQLS7_SID%. Both the user and the password pass through QuoteArg in
							// Windows form.
							strCmd += "\""+strDBHOME + "\\Binn\\osql.exe\" -D %DATASOURCE% -d %SQLS7_SID% -U " + QuoteArg(textBox1.Text, false) + " -i " + strTgtBase + ".sql -o " + strTgtBase + ".log -P " + QuoteArg(textBox2.Text, false);
							strRC=fsqSG.runCmd(strCmd, out strOutCmd, out strErrCmd);
							// The script is deleted right after the run, whatever the outcome, and
							// before the result is checked.
							fsqSG.delFile(strTgtBase + ".sql");
							// Any text on the error stream counts as a failure, even when runCmd
							// itself reports success.
							if (strRC!=AdxServeur.CST_RESPONSE_OK || strErrCmd!="")
							{
								_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
								MessageBox.Show(_txtHelper.getText("errLaunchSqlFile") + "\r\n" + strRC+"\r\n"+strErrCmd, _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							}
							else
							{
								string strResult="";
								// The log is read with the CP850 encoding and deleted at once, so
								// its content only survives in strResult.
								strRC=fsqSG.readFile(strTgtBase + ".log", out strResult, "CP850");
								fsqSG.delFile(strTgtBase + ".log");
								if (strRC!=AdxServeur.CST_RESPONSE_OK)
								{
									_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
									MessageBox.Show(_txtHelper.getText("errReadSqlResult") + "\r\n" + strRC, _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
								}
								else
								{
									// Each '>' becomes a line break, so a message that follows a
									// '>' on the same log line starts its own line and can be
									// matched with StartsWith.
									StringReader sr = new StringReader(strResult.Replace(">", "\r\n"));
									bool bTraduit=false;
									while(sr.Peek()>-1)
									{
										string strLigne=sr.ReadLine().Trim();
										if (strLigne.StartsWith("OK : Current user can backup database"))
										{
											OK=true;
											bTraduit=true;
											break;
										}
										else
										{
											if (strLigne.StartsWith("ERROR: Current user cannot backup database"))
											{
												bTraduit=true;
												_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
												MessageBox.Show(_txtHelper.getText("errCheckUser") + "\r\n" + "ERROR: Current user cannot backup database", _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
												break;
											}
										}
									}
									// When neither marker line is found, the whole log is shown so
									// the user can see what osql produced.
									if (!bTraduit)
									{
										_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
										MessageBox.Show(_txtHelper.getText("errCheckUser") + "\r\n" + strTgtBase + ".log\r\n" + strResult, _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
									}
								}
							}
						}
					}
					else
					{
						// For Oracle, only the system account is accepted, compared trimmed and
						// case-insensitively. Any other name fails before the server is touched.
						if (textBox1.Text.Trim().ToLower() != "system")
						{
							_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("errNeedSystem"), _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
						}
						else
						{
							// Normalizes input such as " SYSTEM " to the exact name used in the
							// command.
							textBox1.Text = "system";
							// //////////////////////////////
							// script sql
							strRC=fsqSG.putFile(fsqSG.StrAdxDirTmp + PHdr + "exit.sql", "exit", AdxServeur.ENCODING_ISO_8859_1);
							if (strRC!=AdxServeur.CST_RESPONSE_OK)
							{
								_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
								MessageBox.Show(_txtHelper.getText("errPutSqlFile"), _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
							}
							else
							{
								string strCmd="";
								string strOutCmd;
								string strErrCmd;
								if (bUnix)
								{
									strCmd = ". " + _AdxSolSrc.ComponentRuntimeMain.Path + "/.profile\n";
									// The Unix form sources the runtime .profile so that
									// $ORACLE_HOME is defined, and quotes user and password for
									// the shell.
									strCmd += "$ORACLE_HOME/bin/sqlplus -S " + QuoteArg(textBox1.Text, true) + "/" + QuoteArg(textBox2.Text, true) + " @" + fsqSG.StrAdxDirTmp + PHdr + "exit.sql";
								}
								else
								{
									strCmd = "Call " + _AdxSolSrc.ComponentRuntimeMain.Path + "\\bin\\env.bat\r\n";
									strCmd += "%ORACLE_HOME%\\bin\\sqlplus -S " + QuoteArg(textBox1.Text, false) + "/" + QuoteArg(textBox2.Text, false) + " @" + fsqSG.StrAdxDirTmp + PHdr + "exit.sql";
								}
								strRC=fsqSG.runCmd(strCmd, out strOutCmd, out strErrCmd);
								if (strRC!=AdxServeur.CST_RESPONSE_OK || strErrCmd!="")
								{
									_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
									MessageBox.Show(_txtHelper.getText("errLaunchSqlFile") + "\r\n" + strRC+"\r\n"+strErrCmd, _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
								}
								else
								{
									// sqlplus may exit normally even when login fails, so any ORA-
									// or SP2- message in its output is treated as a failure.
									if (strOutCmd.IndexOf("ORA-")>-1 || strOutCmd.IndexOf("SP2-")>-1)
									{
										_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
										MessageBox.Show(_txtHelper.getText("errCheckUser") + "\r\n" + strOutCmd, _txtHelper.getText("titVerifUser"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
									}
									else
									{
										OK=true;
									}
								}
							}
						}
					}
					// Closes the connection and the alert on every path once connected, including
					// the early user-name rejection.
					fsqSG.close();
					_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
				}
			}

			return OK;
		}


		/// <summary>
		/// Récupérer le nom du dossier des SVG
		/// </summary>
		public string FolderSVG
		{
			// Returns the sub-folder name as typed, already upper-cased by textBox3 and at most 10
			// characters long.
			get { return textBox3.Text; }
		}

		/// <summary>
		/// Ne pas exporter les données
		/// </summary>
		public bool SVGNoData
		{
			get { return checkBox1.Checked; }
		}

		/// <summary>
		/// Effectuer une import SQL
		/// </summary>
		public bool UseDBImp
		{
			// True while the database export is selected, which the setter prevents when the
			// source and destination database types differ.
			get { return radio2.Checked; }
		}

	}
}
