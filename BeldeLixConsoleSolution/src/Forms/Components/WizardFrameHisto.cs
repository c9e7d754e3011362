/*
 * Wizard page where the user chooses whether to fetch a history folder for the source folder, and
 * for V13 solutions can detect that folder from the database. Assigning SolutionSrc fills the
 * database admin credentials according to version and database type, and FolderSrc supplies the
 * folder name. The detect button builds a sqlplus or osql script that reads the HISTO parameter
 * from the folder's ADOVAL table. It uploads the script to the application server's temp
 * directory, runs it there, downloads the log and parses its "Histo Folder : " line into textBox3.
 * bGetHisto and strGetHisto expose the choice and the detected name, and raz resets the page,
 * clearing both source values.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources;

namespace BeldeLix.Console.Solution.Forms.Components
{
	public class WizardFrameHisto : WizardFrameBase
	{
		#region Attributs
		
		/// <summary>
		/// Solution whose application version and database type decide the credentials shown,
		/// whether detection is possible, and which server detection connects to.
		/// </summary>
		protected IAdxSolution _AdxSolutionSrc;
		/// <summary>
		/// Folder name spliced into the detection query as the owner of ADOVAL and compared with
		/// the detected result.
		/// </summary>
		protected string _strFolderSrc;
		#endregion
		
		/// <summary>
		/// textBox1 and textBox2 hold the database user and password, textBox4 shows the source
		/// folder, textBox3 receives the detected history folder and label4 the status text;
		/// textBox1, textBox3 and textBox4 are read-only.
		/// </summary>
		public Label label3;
		public Label label1;
		public TextBox textBox1;
		public TextBox textBox2;
		public TextBox textBox3;
		public TextBox textBox4;
		public Label label4;
		public Button button1;
		public PictureBox pictureBox1;
		public RadioButton radio1;
		public RadioButton radio2;
		public Label label2;
		private System.ComponentModel.IContainer components;
		
		#region Proprietes
		public IAdxSolution SolutionSrc {
			get { return _AdxSolutionSrc; }
			// The body runs only when no solution is held or the name differs, so assigning the
			// same solution again keeps any password the user typed. V13 gets fixed user and
			// password text with detection enabled; other versions read the stored system or
			// internal password from the database component, decrypt it, and disable detection.
			set { if (_AdxSolutionSrc == null || _AdxSolutionSrc.Name != value.Name)
				{
					_AdxSolutionSrc = value;
					if (_AdxSolutionSrc.ComponentApplication.Version.StartsWith("V13"))
					{
						if (_AdxSolutionSrc.ComponentDatabase.Type == "ORACLE")
						{
							textBox1.Text = "system";
							textBox2.Text = "manager";
						}
						else
						{
							textBox1.Text = "sa";
							textBox2.Text = "";
						}
						button1.Enabled = true;
					}
					else
					{
						if (_AdxSolutionSrc.ComponentDatabase.Type == "ORACLE")
						{
							textBox1.Text = "system";
							textBox2.Text = AdxServeur.decryptPasswd (_AdxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd"));
						}
						else
						{
							textBox1.Text = "sa";
							textBox2.Text = AdxServeur.decryptPasswd (_AdxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd"));
						}
						button1.Enabled = false;
					}
				}
			}
		}
 #endregion		

		/// <summary>
		/// Adresse de la bibliothecque source dans la pseudo-racine
		/// </summary>
 		public string FolderSrc
 		{
 			get { return _strFolderSrc; }
 			// Setting also shows the name in textBox4; raz clears the field but leaves textBox4's
 			// text as it was.
 			set { 
 				_strFolderSrc = value;
 				textBox4.Text = _strFolderSrc;
 			}
 		}

		/// <summary>
		/// The fields are stored before InitializeComponent, but raz runs afterwards and nulls
		/// both, so SolutionSrc and FolderSrc must be assigned before detection. Texts come from
		/// the text helper by key.
		/// </summary>
		public WizardFrameHisto(IAdxSolution padxSol, string pstrFolderSrc, SolutionCtrl psolutionCtrl, Config pConfig) : base(psolutionCtrl, pConfig)
		{
			_AdxSolutionSrc = padxSol;
			_strFolderSrc = pstrFolderSrc;
			InitializeComponent ();
			radio2.Text = _txtHelper.getText ("radSolGetHisto");
			radio1.Text = _txtHelper.getText ("radSolNoHisto");
			label1.Text = _txtHelper.getText ("msgSGBDAdminUser");
			label2.Text = _txtHelper.getText ("msgSGBDNeedAdmin");
			label3.Text = _txtHelper.getText ("msgSGBDAdminPWD");
			button1.Text = _txtHelper.getText ("msgDetect");
			this.raz();
			pictureBox1.Image = (Image)RessourceHelper.getResource(ResourceTypes.IMAGE, "wizard.png", _cfgConfig);	
		}
		
		public WizardFrameHisto()
		{
            InitializeComponent();
		}
		
		/// <summary>
		/// Releases the designer container before the base frame disposes.
		/// </summary>
		protected override void Dispose (bool disposing)
		{
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}
			base.Dispose (disposing);
		}

		/// <summary>
		/// Lays the controls out on the base panel1; radio1 starts checked so history is not
		/// requested by default, textBox2 masks its input, and the radio2 and button1 handlers are
		/// wired here.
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
			this.button1 = new System.Windows.Forms.Button();
			this.label4 = new System.Windows.Forms.Label();
			this.textBox4 = new System.Windows.Forms.TextBox();
			this.panel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.textBox4);
			this.panel1.Controls.Add(this.label4);
			this.panel1.Controls.Add(this.button1);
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
			this.radio1.Location = new System.Drawing.Point(205, 16);
			this.radio1.Name = "radio1";
			this.radio1.Size = new System.Drawing.Size(245, 20);
			this.radio1.TabIndex = 1;
			this.radio1.TabStop = true;
			this.radio1.Text = "radio1";
			// 
			// radio2
			// 
			this.radio2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.radio2.Font = new System.Drawing.Font("Tahoma", 11F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.radio2.Location = new System.Drawing.Point(205, 40);
			this.radio2.Name = "radio2";
			this.radio2.Size = new System.Drawing.Size(245, 20);
			this.radio2.TabIndex = 2;
			this.radio2.Text = "radio2";
			this.radio2.CheckedChanged += new System.EventHandler(this.radio2_CheckedChanged);
			// 
			// label2
			// 
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Location = new System.Drawing.Point(205, 64);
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
			this.label1.Location = new System.Drawing.Point(205, 100);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(120, 20);
			this.label1.TabIndex = 5;
			this.label1.Text = "label1";
			// 
			// label3
			// 
			this.label3.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label3.Location = new System.Drawing.Point(205, 124);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(120, 20);
			this.label3.TabIndex = 6;
			this.label3.Text = "label3";
			// 
			// textBox1
			// 
			this.textBox1.Location = new System.Drawing.Point(330, 100);
			this.textBox1.Name = "textBox1";
			this.textBox1.Size = new System.Drawing.Size(120, 20);
			this.textBox1.TabIndex = 7;
			this.textBox1.ReadOnly = true;
			// 
			// textBox2
			// 
			this.textBox2.Location = new System.Drawing.Point(330, 125);
			this.textBox2.Name = "textBox2";
			this.textBox2.PasswordChar = '*';
			this.textBox2.Size = new System.Drawing.Size(120, 20);
			this.textBox2.TabIndex = 8;
			this.textBox2.UseSystemPasswordChar = true;
			// 
			// textBox3
			// 
			this.textBox3.Location = new System.Drawing.Point(330, 175);
			this.textBox3.Name = "textBox3";
			this.textBox3.ReadOnly = true;
			this.textBox3.Size = new System.Drawing.Size(120, 20);
			this.textBox3.TabIndex = 9;
			this.textBox3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
			// 
			// button1
			// 
			this.button1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.button1.Location = new System.Drawing.Point(205, 175);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(120, 20);
			this.button1.TabIndex = 10;
			this.button1.Text = "button1";
			this.button1.UseVisualStyleBackColor = true;
			this.button1.Click += new System.EventHandler(this.ButtonHistoDetectClick);
			// 
			// label4
			// 
			this.label4.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label4.Location = new System.Drawing.Point(205, 200);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(240, 20);
			this.label4.TabIndex = 11;
			this.label4.Text = "label4";
			this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// textBox4
			// 
			this.textBox4.Location = new System.Drawing.Point(330, 150);
			this.textBox4.Name = "textBox4";
			this.textBox4.ReadOnly = true;
			this.textBox4.Size = new System.Drawing.Size(120, 20);
			this.textBox4.TabIndex = 12;
			this.textBox4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
			// 
			// WizardFrameHisto
			// 
			this.Name = "WizardFrameHisto";
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
			this.ResumeLayout(false);
		}
		
	    
		/// <summary>
		/// True when the user chose to fetch history.
		/// </summary>
		public bool bGetHisto
		{
			get {
				return radio2.Checked;
			}
		}

		/// <summary>
		/// Detected history folder; empty after raz, after any failed detection, or when the
		/// detected name equals the source folder.
		/// </summary>
		public string strGetHisto
		{
			get {
				return this.textBox3.Text;
			}
		}

		/// <summary>
		/// Returns the page to no history, empty credentials, result and status, with detection
		/// disabled. It also nulls the source solution and folder, so the next SolutionSrc
		/// assignment always passes its null test and refills the credentials.
		/// </summary>
		public void raz()
		{
			radio1.Checked = true;
			radio2.Checked = false;
			textBox1.Text = "";
			textBox2.Text = "";
			textBox3.Text = "";
			label4.Text = "";
			button1.Enabled = false;
            textBox1.Enabled = true;
            textBox2.Enabled = true;
			_strFolderSrc = null;
			_AdxSolutionSrc = null;
		}
		
		/// <summary>
		/// Only V13 solutions tie the detect button to the history choice; other versions keep the
		/// state SolutionSrc set.
		/// </summary>
		void radio2_CheckedChanged(object sender, EventArgs e)
		{
			if (_AdxSolutionSrc.ComponentApplication.Version.StartsWith("V13"))
			{
			    button1.Enabled = radio2.Checked;
			}
		}

		/// <summary>
		/// Wraps a value in double quotes after stripping embedded ones so it stays one osql
		/// argument; null gives an empty quoted value. Example: ab"c becomes "abc".
		/// </summary>
		private static string quoteArgument(string pstrValue)
		{
			return "\"" + (pstrValue ?? "").Replace("\"", "") + "\"";
		}

		/// <summary>
		/// Does anything only for V13 solutions. Order: check inputs, load the server, connect,
		/// choose the script by platform and database, replace the remote .sql and .log, upload and
		/// run the script, download the log, parse it. Each failure shows a message, sets the
		/// not-ok status, clears textBox3 and returns.
		/// </summary>
		protected void ButtonHistoDetectClick(object sender, System.EventArgs e)
		{
			//Verification V13 ?
			bool bsageV13 = _AdxSolutionSrc.ComponentApplication.Version.StartsWith("V13");
			string reponse = "";
			string strRequest = "";
			string strFileResult = "";
			string strScript;
			SadFsqV130 serveur = null;
			Serveur sageServeur = null;
			string strNomFichTemp = "";
			string strCmd = "";
				
				
			if (bsageV13)
			{
				//Donnee obligatoire 
				if (textBox1.Text == "")
				{
					MessageBox.Show(this._txtHelper.getText("msgNeedSGBDUser"), this._txtHelper.getText("titFoldHistoChoice" ), MessageBoxButtons.OK, MessageBoxIcon.Warning);
					label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
					textBox3.Text = "";
					return;
				}

				// The folder name is spliced into the SQL as a schema name, so only letters,
				// digits and underscores pass; a null folder skips this check.
				if (this._strFolderSrc != null && !Regex.IsMatch(this._strFolderSrc, "^[A-Za-z0-9_]+$"))
				{
					MessageBox.Show(this._txtHelper.getText("errSGBDDetect"), this._txtHelper.getText("titFoldHistoChoice" ), MessageBoxButtons.OK, MessageBoxIcon.Warning);
					label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
					textBox3.Text = "";
					return;
				}

				// chargeServeur returning false ends the handler without a message here.
				sageServeur = ServeurProvider.getServeur(_AdxSolutionSrc.ComponentApplication.ServerName, _cfgConfig);
				if (!_solutionCtrl.chargeServeur(sageServeur, _cfgConfig))
				{
					return;
				}
				// The alert opened here is closed before each message box and again in finally.
				_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Warning, _txtHelper.getText("msgDetectHisto"));
				serveur = new SadFsqV130(sageServeur, _cfgConfig);
				strScript = "";
				try
				{
					//1 Connexion au serveur 
					reponse = serveur.connect();
					if (reponse != AdxServeur.CST_RESPONSE_OK)
					{
						_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" + reponse, _txtHelper.getText("errCantConnect"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
						textBox3.Text = "";
						return;
					}
					
					//2 - Commande a envoyer
					if (serveur.PlateForm == ConfigCST.CST_UNIX)
					{
						// Unix always uses Oracle sqlplus. The script connects, spools to the
						// .log, turns off heading and feedback, then selects the non-blank HISTO
						// value prefixed with "Histo Folder : ", the marker the parser looks for.
						strNomFichTemp = serveur.StrAdxDirTmp + "/temphisto";
						strScript = "connect " + textBox1.Text + "/" + textBox2.Text + "\n";
						strScript += "spool " + strNomFichTemp + ".log     \n";
						strScript += "set head off     \n";
						strScript += "set feed off     \n";
						strScript += "set linesize 360     \n";
						strScript += "set colsep '*'     \n";
						strScript += "column VALEUR_0 FORMAT A50     \n";
						strScript += "set wrap off     \n";
						strScript += "select 'Histo Folder : ' || " + this._strFolderSrc + ".ADOVAL.VALEUR_0 FROM " + this._strFolderSrc + ".ADOVAL WHERE " + this._strFolderSrc + ".ADOVAL.PARAM_0='HISTO' AND TRIM(" + this._strFolderSrc + ".ADOVAL.VALEUR_0) IS NOT NULL;\n";
						strScript += "set feed on     \n";
						strScript += "set head on     \n";
						strScript += "spool off     \n";
						strScript += "quit     \n";
						// sqlplus starts with /nolog and takes the connection from the script's
						// first line.
						strRequest = "$ORACLE_HOME/bin/sqlplus /nolog @" + strNomFichTemp + ".sql";
					}
					else
					{
						strNomFichTemp = serveur.StrAdxDirTmp + "\\temphisto";
						// On Windows the environment listing from set tells which database is
						// installed: the first line starting ORACLE_SID selects sqlplus with the
						// same script, the first starting SQLS7_SID selects osql.
						strRequest = "set";
						reponse = serveur.runCmd(strRequest, out strCmd, out strFileResult);
						if (reponse != AdxServeur.CST_RESPONSE_OK || strFileResult != "")
						{
							_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("errUnknow") + " : " + reponse + "\r\n" + strFileResult, _txtHelper.getText("errUnknow"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
							textBox3.Text = "";
							return;
						}
						StringReader reader = new StringReader(strCmd);
						while (reader.Peek() > 0)
						{
							string linevar = reader.ReadLine();
							if (linevar.StartsWith("ORACLE_SID"))
							{
								strScript = "connect " + textBox1.Text + "/" + textBox2.Text + "\n";
								strScript += "spool " + strNomFichTemp + ".log     \n";
								strScript += "set head off     \n";
								strScript += "set feed off     \n";
								strScript += "set linesize 360     \n";
								strScript += "set colsep '*'     \n";
								strScript += "column VALEUR_0 FORMAT A50     \n";
								strScript += "set wrap off     \n";
								strScript += "select 'Histo Folder : ' || " + this._strFolderSrc + ".ADOVAL.VALEUR_0 FROM " + this._strFolderSrc + ".ADOVAL WHERE " + this._strFolderSrc + ".ADOVAL.PARAM_0='HISTO' AND TRIM(" + this._strFolderSrc + ".ADOVAL.VALEUR_0) IS NOT NULL;\n";
								strScript += "set feed on     \n";
								strScript += "set head on     \n";
								strScript += "spool off     \n";
								strScript += "quit     \n";
								strRequest = "%ORACLE_HOME%\\bin\\sqlplus /nolog @" + strNomFichTemp + ".sql";
								break;
							}
							else if (linevar.StartsWith("SQLS7_SID"))
							{
								// This query joins with + and has no blank-value filter, so an
								// empty HISTO value reaches the parser as an empty name.
								strScript = "select 'Histo Folder : ' + " + this._strFolderSrc + ".ADOVAL.VALEUR_0 FROM " + this._strFolderSrc + ".ADOVAL WHERE " + this._strFolderSrc + ".ADOVAL.PARAM_0='HISTO';";
								// The database home comes from the runtime ODBC setting, falling
								// back to the database component's setting when blank.
								string strDbHome = _AdxSolutionSrc.ComponentRuntimeMain.dictionnaryGet("runtime.odbc.dbhome");
								if (strDbHome == null || strDbHome.Trim () == "")
								{
									strDbHome = _AdxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.dbhome");
								}
								// osql reads the script with -i and writes to the .log with -o, so
								// the download finds output in the same place as with sqlplus.
								strRequest = "\"" + strDbHome + "\\Binn\\osql.exe\" -D %DATASOURCE% -d %SQLS7_SID% -U " + quoteArgument(textBox1.Text) + " -i " + strNomFichTemp + ".sql -o " + strNomFichTemp + ".log -P " + quoteArgument(textBox2.Text);
								break;
							}
						}
					}
					//3 Verification des informations obligatoires nesessaires
					if (strRequest == "")
					{
						_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errSGBDDetect"), _txtHelper.getText("errUnknow"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
						textBox3.Text = "";
						return;
					}

					
					//4 on cree le fichier temporaire 
					serveur.delFile(strNomFichTemp + ".sql");
					// Deleting the remote .log too means a log left by an earlier run cannot be
					// downloaded as this run's result.
					serveur.delFile(strNomFichTemp + ".log");
					// The script is written locally under a random name in ASCII, then moved to
					// the remote path the command refers to.
					string strTempFile = RessourceHelper.getDefaultResourcesDirectory() + Config.PLATFORMSEP + Config.RANDOM_GENERATOR.Next() + ".sql";
					File.AppendAllText (strTempFile, strScript, Encoding.ASCII);
					reponse = serveur.moveFile(strTempFile, strNomFichTemp + ".sql");
					if (reponse != AdxServeur.CST_RESPONSE_OK)
					{
						_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errPutSGBDDetect") + " : " + reponse, _txtHelper.getText("errUnknow"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
						textBox3.Text = "";
						return;
					}
					//5 on lance le fichier 
					reponse = serveur.runCmd(strRequest, out strCmd, out strFileResult);
					// As with set, a non-empty second output counts as failure.
					if (reponse != AdxServeur.CST_RESPONSE_OK || strFileResult != "")
					{
						_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errLaunchHistoDetect") + " : " + reponse + "\r\n" + strFileResult, _txtHelper.getText("errUnknow"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
						textBox3.Text = "";
						return;
					}
					
					//6 recup du fichier resultat ?
					strRequest = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + Config.RANDOM_GENERATOR.Next() + ".log";
					reponse = serveur.getFile(strNomFichTemp + ".log", strRequest);
					if (reponse != AdxServeur.CST_RESPONSE_OK)
					{
						_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errGetSGBDDetect"), _txtHelper.getText("errUnknow"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
						textBox3.Text = "";
						return;
					}
				
					try
					{
						strFileResult = null;
						string TextContent = "";
						// Unix logs are read as ISO-8859-1, others as code page 850.
						Encoding encoding = Encoding.GetEncoding ("ISO-8859-1");
						if (serveur.PlateForm != ConfigCST.CST_UNIX)
						{
							//ENCODE='DOS' DECOMPOSITION='CANONICAL' INITIAL_LANG='GENERIC' LANG='FRA'
							encoding = Encoding.GetEncoding ("CP850");
						}
						using (StreamReader str = new StreamReader(strRequest, encoding))    
						{ 
							// TextContent gathers lines up to the first marker line. The name is
							// the text after the first colon: "Histo Folder : HISTO1" gives
							// HISTO1, and a name with its own colon is cut there.
							while ((strCmd = str.ReadLine()) != null)
							{
								TextContent += strCmd + "\r\n";
								if (strCmd.Trim().StartsWith("Histo Folder : " ))
								{
									strFileResult = strCmd.Split(':')[1].Trim ();
									break;
								}
							}
						}
						//Controle du Historique a renseigner ?
						if (strFileResult == this._strFolderSrc)
						{
							this.label4.Text = this._txtHelper.getText("msgHistoFolderOk");
							this.textBox3.Text = "";
							_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("msgSGBDNoDetect"), this._txtHelper.getText("titFoldHistoChoice" ), MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}
						else if (strFileResult != null && strFileResult.Trim () != "")
						{
							this.textBox3.Text = strFileResult;
				
							this.label4.Text = this._txtHelper.getText("msgHistoFolderOk");				
						}
						 //Controle presence information l histo ?
						else if (TextContent.Trim () == "" || (strFileResult != null && strFileResult.Trim () == ""))
						{
							this.label4.Text = this._txtHelper.getText("msgHistoFolderOk");
							_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("msgSGBDNoDetect"), this._txtHelper.getText("titFoldHistoChoice" ), MessageBoxButtons.OK, MessageBoxIcon.Error);
							this.textBox3.Text = "";
						}
						else
						{
							_traceHelper.info(_txtHelper.getText("errReadSGBDDetect") + "\r\n" + strNomFichTemp + ".log\r\n\r\n" + TextContent);
							this.label4.Text = "";
							_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("msgSGBDNoDetect"), this._txtHelper.getText("titFoldHistoChoice" ), MessageBoxButtons.OK, MessageBoxIcon.Error);
							this.textBox3.Text = "";
						}
					}
					catch (Exception excEx)
					{
						// Errors while reading the downloaded log show the exception message.
						label4.Text = this._txtHelper.getText("msgHistoFolderNOk");
						_solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errReadSGBDDetect") + "\r\n" + excEx.Message, _txtHelper.getText("errUnknow"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						this.textBox3.Text = "";
						return;
					}
				}
				finally
				{
					// Runs after every return inside the try, so the connection closes and the
					// alert is dismissed even when a branch already closed it.
					serveur.close();
					this._solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();

				}

			}
		}
	}
}
