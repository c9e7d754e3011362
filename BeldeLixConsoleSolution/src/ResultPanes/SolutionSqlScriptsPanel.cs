/*
 * Lists script and trace files from two server directories of a solution's database component, and
 * lets the user view, edit and save one of them. loadFiles fills the list through a SadFsq client;
 * picking an entry calls loadFile, which copies the remote file to a local temp file and shows its
 * text in the Scintilla editor. The first keystroke sets _bModified and adds a "*" to the selected
 * entry. save_ButtonClick sends the editor text back with saveFile and then reloads the file.
 * Selection change, refresh and release ask for confirmation while _bModified is set.
 */
namespace BeldeLix.Console.Solution.ResultPanes
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Reflection;
	using System.IO;
	using BeldeLix.Console.Comm.Client;
	using BeldeLix.Console.Comm;
	using BeldeLix.Console.Modules;
	using BeldeLix.Console.Resources;
    using BeldeLix.Console.Resources.Configuration;
    using BeldeLix.Console.AdxComponents;
    using Scintilla;
    using Scintilla.Configuration;
    using Scintilla.Configuration.SciTE;
    using Scintilla.Printing;

	using log4net;

	/// <summary>
	/// Description résumée de SolutionSqlScriptsPanel.
	/// </summary>
	public class SolutionSqlScriptsPanel : SolutionPanelBase
	{
		/// <summary>
		/// Logger for this type; the handlers below write their method name at info level.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Set by the first keystroke after a load. Cleared by a successful save, by a confirmed
		/// switch of file and by loadFiles. Checked by release, refresh and selection change before
		/// unsaved text is dropped.
		/// </summary>
		public bool _bModified = false;
		/// <summary>
		/// Server path of the file shown in the editor, or "" when none is open. loadFile sets it
		/// only after the file was read. save_ButtonClick writes back to this path.
		/// </summary>
		public string _strCurrentFile = "";

		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.PictureBox pictureBox1;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Panel panel5;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.TextBox textBox1;
		private System.Windows.Forms.Panel panel4;
		private System.Windows.Forms.Panel panel3;
		private System.Windows.Forms.Splitter splitter1;
		private ImageList imglist1;
		private PrintDocument printDocument = null;
        private PageSettings pageSettings = null;
        private ScintillaConfig scintillaConfig = null;
        private SciTEProperties properties = null;
        private System.Windows.Forms.ImageList imglist2;
		private System.ComponentModel.IContainer components;
        /// <summary>
        /// The visible editor. Its Text is what save_ButtonClick sends to the server.
        /// </summary>
        private Scintilla.ScintillaControl scintillaEditor;

		/// <summary>
		/// Constructeur
		/// </summary>
		public SolutionSqlScriptsPanel( ModuleSolution pmodSolution, 
										AdxComponents.IAdxSolution padxSol, 
										Config pConfig ) : base(pmodSolution, padxSol, pConfig)
		{
			// Must run first, since every following line uses controls created there.
			InitializeComponent();
			
			label3.Text		= _txtHelper.getText("tbcScripts");
		
			// The order of these adds fixes the indices: 0 is the icon label4 shows, 1 is the
			// warning icon given to pictureBox1.
			imglist1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"txt32.ico",_cfgConfig)); // sql
			imglist1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"warning32.ico",_cfgConfig)); // warning

			label4.ImageIndex		= 0;
			pictureBox1.Image		= imglist1.Images[1];

			// loadFiles picks icons by index in this order: 0 for sh, 2 for sql, 3 for bat and
			// cmd, 4 for log, 5 for tra, 6 for ora, 7 for reg.
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"shell16.ico",_cfgConfig)); // shell
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"txt16.ico",_cfgConfig)); // txt
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"sql16.ico",_cfgConfig)); // sql
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"bat16.ico",_cfgConfig)); // bat
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"traces16.ico",_cfgConfig)); // log
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"trace16.ico",_cfgConfig)); // trs
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"ora32.ico",_cfgConfig)); // ora
			imglist2.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"reg16.ico",_cfgConfig)); // reg

			label6.Text		= _txtHelper.getText("lblWarning");
			label5.Text		= _txtHelper.getText("wngModifScripts");		

			// ICON
			icoSol.Image	= ((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"dbfiles32.ico",_cfgConfig)).ToBitmap();

            FileInfo fi = new FileInfo(System.Windows.Forms.Application.ExecutablePath);
            // The properties file is looked up under the executable's own directory, with
            // backslash separators.
            FileInfo propFi = new FileInfo(fi.Directory.FullName + @"\resources\SCi\Configuration\global.properties");
            // When the file is missing, properties and scintillaConfig stay null. The editor then
            // gets a null Configuration, and loadFile skips choosing a language.
            if (propFi.Exists)
            {
                properties = new SciTEProperties();
                properties.Load(propFi);
                scintillaConfig = new ScintillaConfig(properties);
            }
            
            scintillaEditor.SmartIndentingEnabled = true;
            scintillaEditor.Configuration = scintillaConfig;
            // The print document wraps the editor. Its default page settings are the same object
            // kept in pageSettings.
            printDocument = new PrintDocument(scintillaEditor);
            printDocument.DefaultPageSettings = pageSettings = new PageSettings();
		}

		#region Composants Designer

		/// <summary>
		/// Builds the controls. The editor is created first from the SciLexer DLL path, so
		/// _cfgConfig must already be set when the constructor body calls this. Docking follows
		/// WinForms z-order, so the last control in each AddRange is docked first. In panel2 that
		/// puts panel3 on the left, then the splitter, with panel4 filling the rest. panel3 has the
		/// warning panel at the bottom under the list, and panel4 has label4 on top of the editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.scintillaEditor = new Scintilla.ScintillaControl(RessourceHelper.getSciLexerDllPath(_cfgConfig));

			this.components = new System.ComponentModel.Container();

            this.panel3 = new System.Windows.Forms.Panel();
			this.listView1 = new System.Windows.Forms.ListView();
			this.panel5 = new System.Windows.Forms.Panel();
			this.label6 = new System.Windows.Forms.Label();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.label5 = new System.Windows.Forms.Label();
			this.splitter1 = new System.Windows.Forms.Splitter();
			this.panel4 = new System.Windows.Forms.Panel();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.label4 = new System.Windows.Forms.Label();
			this.imglist1 = new System.Windows.Forms.ImageList(this.components);
			this.imglist2 = new System.Windows.Forms.ImageList(this.components);
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.panel3.SuspendLayout();
			this.panel5.SuspendLayout();
			this.panel4.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
            panel2.AutoScroll = true;
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panel2.DockPadding.All = 3;
			this.panel2.Controls.AddRange(new System.Windows.Forms.Control[] {
																				 this.panel4,
																				 this.splitter1,
																				 this.panel3});
			base.Name = "SolutionSqlScriptsPanel";
			// 
			// panel3
			// 
			this.panel3.Controls.AddRange(new System.Windows.Forms.Control[] {
																				 this.listView1,
																				 this.panel5});
			this.panel3.Dock = System.Windows.Forms.DockStyle.Left;
			this.panel3.Location = new System.Drawing.Point(0, 0);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(212, 432);
			this.panel3.TabIndex = 0;
			// 
			// listView1
			// 
			this.listView1.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.HideSelection = false;
			this.listView1.MultiSelect = false;
			this.listView1.Location = new System.Drawing.Point(0, 0);
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(212, 320);
			this.listView1.SmallImageList = this.imglist2;
			this.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.listView1.TabIndex = 1;
			this.listView1.View = System.Windows.Forms.View.List;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.listview_SelectedIndexChange);
			// 
			// panel5
			// 
			this.panel5.BackColor = System.Drawing.Color.White;
			this.panel5.Controls.AddRange(new System.Windows.Forms.Control[] {
																				 this.label6,
																				 this.pictureBox1,
																				 this.label5});
			this.panel5.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel5.Location = new System.Drawing.Point(0, 320);
			this.panel5.Name = "panel5";
			this.panel5.Size = new System.Drawing.Size(212, 112);
			this.panel5.TabIndex = 0;
			// 
			// label6
			// 
			this.label6.Font = new System.Drawing.Font("Microsoft Sans Serif", 12, (System.Drawing.FontStyle)(System.Drawing.FontStyle.Bold));
			this.label6.Location = new System.Drawing.Point(56, 16);
			this.label6.FlatStyle = FlatStyle.System;
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(126, 18);
			this.label6.TabIndex = 2;
			this.label6.Text = "label6";
			// 
			// pictureBox1
			// 
            this.pictureBox1.BackColor = System.Drawing.Color.Transparent;
			this.pictureBox1.Location = new System.Drawing.Point(8, 8);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(32, 32);
			this.pictureBox1.TabIndex = 1;
			this.pictureBox1.TabStop = false;
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(8, 56);
			this.label5.Name = "label5";
			this.label5.FlatStyle = FlatStyle.System;
			this.label5.Size = new System.Drawing.Size(192, 46);
			this.label5.TabIndex = 0;
			this.label5.Text = "label5";
			// 
			// splitter1
			// 
			this.splitter1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.splitter1.Location = new System.Drawing.Point(212, 0);
			this.splitter1.MinSize = 212;
			this.splitter1.Name = "splitter1";
			this.splitter1.Size = new System.Drawing.Size(3, 432);
			this.splitter1.TabIndex = 0;
			this.splitter1.TabStop = false;
			// 
			// panel4
			// 
			this.panel4.Controls.AddRange(new System.Windows.Forms.Control[] {
                                                                                 this.scintillaEditor,
																				 this.label4});
			this.panel4.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel4.Location = new System.Drawing.Point(215, 0);
			this.panel4.Name = "panel4";
			this.panel4.Size = new System.Drawing.Size(365, 432);
			this.panel4.TabIndex = 1;
			// 
			// textBox1
			// 
			this.textBox1.AcceptsReturn = true;
			this.textBox1.AcceptsTab = true;
			this.textBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.textBox1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBox1.Location = new System.Drawing.Point(0, 40);
			this.textBox1.Multiline = true;
			this.textBox1.Name = "textBox1";
            this.textBox1.Enabled = false;
			this.textBox1.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.textBox1_Keypress);
			this.textBox1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.textBox1_KeyDown);
			this.textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.textBox1.Size = new System.Drawing.Size(365, 392);
			this.textBox1.TabIndex = 1;
			// 
			// scintillaEditor
			// 
            this.scintillaEditor.Configuration = null;
            this.scintillaEditor.ConfigurationLanguage = null;
            this.scintillaEditor.Dock = System.Windows.Forms.DockStyle.Fill;
            this.scintillaEditor.LegacyConfiguration = null;
            this.scintillaEditor.Location = new System.Drawing.Point(0, 24);
            this.scintillaEditor.Name = "scintillaEditor";
            this.scintillaEditor.Size = new System.Drawing.Size(776, 493);
            this.scintillaEditor.SmartIndentingEnabled = false;
            this.scintillaEditor.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.textBox1_Keypress);
            this.scintillaEditor.KeyDown += new System.Windows.Forms.KeyEventHandler(this.textBox1_KeyDown);
            this.scintillaEditor.TabIndex = 1;
			// 
			// label4
			// 
			this.label4.BackColor = SystemColors.ControlDark;
			this.label4.Dock = System.Windows.Forms.DockStyle.Top;
			this.label4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.label4.ImageList = this.imglist1;
			this.label4.FlatStyle = FlatStyle.System;
			this.label4.Location = new System.Drawing.Point(0, 0);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(365, 40);
			this.label4.TabIndex = 0;
			this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// imglist1
			// 
			this.imglist1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imglist1.ImageSize = new System.Drawing.Size(32, 32);
			this.imglist1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// imglist2
			// 
			this.imglist2.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imglist2.ImageSize = new System.Drawing.Size(16, 16);
			this.imglist2.TransparentColor = System.Drawing.Color.Transparent;
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panel3.ResumeLayout(false);
			this.panel5.ResumeLayout(false);
			this.panel4.ResumeLayout(false);
			this.panel4.PerformLayout();
			this.ResumeLayout(false);

		}
		#endregion


		#region Contrat SolutionPanelBase

		/// <summary>
		/// Initialisation
		/// </summary>
		public override bool load()
		{
			// Prepares nothing. refresh_ButtonClick still calls it before launch.
			return true;
		}

		/// <summary>
		/// Affichage
		/// </summary>
		public override void launch()
		{
			// Each display lists the files again, which also closes any open file.
			loadFiles();
		}

		/// <summary>
		/// Libération
		/// </summary>
		public override bool release()
		{
			// Returns false only when there are unsaved edits and the user answers No to the
			// confirmation.
			if ( _bModified )
			{
				if ( MessageBox.Show(_txtHelper.getText("msgConfirmAsk"), _txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
				{
					return true;
				}
				else
				{
					return false;
				}
			}
			else
			{
				return true;
			}
			
		}

			#region Contruction du menu d'action
	
			protected override void constructActionMenu()
			{
				// The save entry goes to the same handler as the toolbar save button.
				CMenuEntry mnuSave     = new CMenuEntry(	_txtHelper.getText("btnSave"), 
					(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"save16.ico",_cfgConfig), 
					new EventHandler(save_ButtonClick) );

				// Entries in order: save, refresh and help, with an empty entry between each pair.
				_actionMenu             = new CMenuEntry[]{
					 mnuSave, 
					 new CMenuEntry(), 
					 new CMenuEntry(	_txtHelper.getText("btnRefresh"),	
						 (Icon)RessourceHelper.getResource(ResourceTypes.ICON,"refresh16.ico",_cfgConfig),	
						 new EventHandler(refresh_ButtonClick) ),
					 new CMenuEntry(), 
					 new CMenuEntry(	_txtHelper.getText("btnHelp"), 
						 (Icon)RessourceHelper.getResource(ResourceTypes.ICON,"help16.ico",_cfgConfig), 
						 new EventHandler(HelpSolution) )};          
			}

			protected override void contructActionToolBar()
			{
				// Toolbar with the same three handlers as the action menu: save, refresh and help.
				CToolBarButton btnSave  = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"save16.ico",_cfgConfig));
				btnSave.Clicked         += new EventHandler(save_ButtonClick);
				btnSave.ToolTipText     = _txtHelper.getText("tipScriptsSave");
				btnSave.Text        = _txtHelper.getText("btnScriptsSave");

				CToolBarButton btnRefresh = new CToolBarButton(	(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"refresh16.ico",_cfgConfig), 
																	  new EventHandler(refresh_ButtonClick));
				btnRefresh.ToolTipText = _txtHelper.getText("tipRefreshSolution");
				CToolBarButton btnHelp = new CToolBarButton(	(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"help16.ico",_cfgConfig), 
																	  new EventHandler(HelpSolution));
				btnHelp.ToolTipText = _txtHelper.getText("tipHelp");
				_actionToolBar          = new CToolBarButton[]{
																  btnSave, 
																  new CToolBarButton(), 
																  btnRefresh,
																  new CToolBarButton(), 
																  btnHelp };          
				}

			#endregion 

		/// <summary>
		/// Marks this panel as the scripts screen of the solution.
		/// </summary>
		protected override SolutionScreenType ScreenType
		{
			get
			{
				return SolutionScreenType.SCRIPTS;
			}
		}

		#endregion

			#region Gestion des fichiers

			/// <summary>
			/// Loads one server file into the editor. It resolves the server from the database
			/// component's server name, connects with SadFsq, downloads to a temp file, reads it
			/// and deletes it. Each failure shows its own message box and leaves the editor and
			/// _strCurrentFile as they were.
			/// </summary>
			private void loadFile(string pstrFile)
			{
                Serveur pSrv			= ServeurProvider.getServeur(_adxSolution.ComponentDatabase.ServerName, _cfgConfig);

                if ( _solutionCtrl.chargeServeur(pSrv, _cfgConfig) )
                {
                    // The info alert stays up during the transfer. It is closed before each error
                    // box and again at the end.
                    _solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadScriptFile"));

                    SadFsq pFsq	= new SadFsq(pSrv, _cfgConfig);

                    // Connexion
                    string CR				= pFsq.connect();
                    if ( CR == AdxServeur.CST_RESPONSE_OK )
                    {
                        // Local name is the temp directory, the platform separator and a random
                        // integer with ".dat", for example "<temp>/12345.dat".
                        string pstrFileName = RessourceHelper.getTempDirectory(_cfgConfig) 
                            + Config.PLATFORMSEP + Config.RANDOM_GENERATOR.Next() +".dat";
                        // getFile copies the remote path pstrFile to the local file pstrFileName.
                        // Only an OK response leads to reading it.
                        CR					= pFsq.getFile(pstrFile,pstrFileName);
                        if ( CR == AdxServeur.CST_RESPONSE_OK )
                        {

                            // Reading
                            StreamReader sr = new StreamReader(pstrFileName);
                            try
                            {
                                string strFile	= sr.ReadToEnd();
                                // Normalises any line-ending mix to CRLF for the editor: every CRLF
                                // becomes LF, any remaining CR becomes LF, then each LF becomes CRLF.
                                // "a\r\nb" gives "a\nb", then "a\r\nb". Genuine blank lines are
                                // kept, so "a\n\nb" is shown as three lines.
                                textBox1.Text	= strFile.Replace("\r\n","\n").Replace("\r","\n").Replace("\n", "\r\n");
                                // The editor gets the same CRLF-normalised text as textBox1.
                                scintillaEditor.Text = strFile.Replace("\r\n", "\n").Replace("\r", "\n").Replace("\n", "\r\n");
                                // Both editors stay disabled from loadFiles until a file has been
                                // read.
                                textBox1.Enabled = true;
                                scintillaEditor.Enabled = true;
                                // Set only after the text is in the editor, so a failed load keeps
                                // the previous path.
                                _strCurrentFile	= pstrFile;

                                string fileName = null;
                                // A leading "/" marks a Unix path, whose name follows the last
                                // "/". Any other path is split at the last backslash. With no
                                // separator, LastIndexOf gives -1 and the whole path is kept.
                                if (pstrFile.StartsWith("/"))
                                {
                                    fileName = pstrFile.Substring(pstrFile.LastIndexOf("/") + 1);
                                }
                                else
                                {
                                    fileName = pstrFile.Substring(pstrFile.LastIndexOf(@"\") + 1);
                                }
                                string fileExt = null;
                                // IndexOf must be above 0, so a name starting with a dot, such as
                                // ".profile", gets no language. "Init.SQL" gives the extension
                                // "sql".
                                if (fileName.IndexOf(".") > 0 && properties != null)
                                {
                                    fileExt = fileName.Substring(fileName.LastIndexOf(".") + 1).ToLower();
                                    // Maps the extension through the SciTE properties. A null
                                    // result leaves the language of the previously opened file in
                                    // place.
                                    string fileLang = properties.GetLanguageFromExtension(fileExt);
                                    if (fileLang != null)
                                    {
                                        scintillaEditor.ConfigurationLanguage = fileLang;
                                    }
                                }
                            }
                            finally
                            {
                                if (sr != null) sr.Dispose();
                            }

                            // Suppression du fichier temp
                            try
                            {
                                // A failed delete is only traced. The load still counts as done.
                                System.IO.File.Delete(pstrFileName);
                            }
                            catch (Exception e)
                            {
                                _cfgConfig.MODULETRACE.error(e);
                            }
                        }
                        else
                        {
                            _solutionScopePane.Console.FastDialog.closeAlert();
                            _solutionScopePane.Console.StatusText	= _txtHelper.getText("errLoadFile");
                            MessageBox.Show(_txtHelper.getText("errLoadFile") + "\r\n" + pstrFile +"\r\n" + CR, _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }			
                    }
                    else
                    {
                        _solutionScopePane.Console.FastDialog.closeAlert();
                        _solutionScopePane.Console.StatusText	= _txtHelper.getText("errCanConnect");
                        MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" + CR, _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                    // Runs whether or not the connection succeeded.
                    pFsq.close();
                    _solutionScopePane.Console.FastDialog.closeAlert();
                }
                else
                {
                    _solutionScopePane.Console.StatusText	= _txtHelper.getText("errCanConnect");
                    MessageBox.Show(_txtHelper.getText("errCanConnect"), _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
			}

			/// <summary>
			/// Writes pstrContent to the server path pstrFile. Returns the server response string,
			/// AdxServeur.CST_RESPONSE_NOK when the server can't be loaded, or the connect response
			/// when connecting fails. The caller treats only CST_RESPONSE_OK as success.
			/// </summary>
			private string saveFile(string pstrFile, string pstrContent)
			{
                Serveur pSrv			= ServeurProvider.getServeur(_adxSolution.ComponentDatabase.ServerName, _cfgConfig);

                if ( _solutionCtrl.chargeServeur(pSrv, _cfgConfig) )
                {
                    _solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgSaveScriptFile"));

                    SadFsq pFsq	= new SadFsq(pSrv, _cfgConfig);

                    // Connexion
                    string CR				= pFsq.connect();
                    if ( CR == AdxServeur.CST_RESPONSE_OK )
                    {
                        // Unix servers get LF endings: "a\r\nb" is sent as "a\nb". Other platforms
                        // get the text unchanged.
                        if (pFsq.PlateForm == ConfigCST.CST_UNIX)
                        {
                            pstrContent = pstrContent.Replace("\r\n", "\n");    
                        }
                        // Content is sent with the ISO-8859-1 encoding constant.
                        CR					= pFsq.putFile(pstrFile, pstrContent, AdxServeur.ENCODING_ISO_8859_1);
                        if ( CR != AdxServeur.CST_RESPONSE_OK )
                        {
                            _solutionScopePane.Console.FastDialog.closeAlert();
                            _solutionScopePane.Console.StatusText	= _txtHelper.getText("errSaveFile");
                            MessageBox.Show(_txtHelper.getText("errSaveFile") + "\r\n" + pstrFile +"\r\n" + CR, _txtHelper.getText("msgSaveScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }			
                    }
                    else
                    {
                        _solutionScopePane.Console.FastDialog.closeAlert();
                        _solutionScopePane.Console.StatusText	= _txtHelper.getText("errCanConnect");
                        MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" + CR, _txtHelper.getText("msgSaveScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        // Returns the failed connect response without reaching close or the final
                        // closeAlert.
                        return CR;
                    }
                    pFsq.close();

                    _solutionScopePane.Console.FastDialog.closeAlert();

                    return CR;
                }
                else
                {
                    _solutionScopePane.Console.StatusText	= _txtHelper.getText("errCanConnect");
                    MessageBox.Show(_txtHelper.getText("errCanConnect"), _txtHelper.getText("msgSaveScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return AdxServeur.CST_RESPONSE_NOK;
                }
			}
		
			/// <summary>
			/// Rebuilds the file list from the shell script directory and the trace directory. It
			/// also clears and disables the editor and resets _bModified and _strCurrentFile.
			/// Nothing happens unless manual configuration is off.
			/// </summary>
			private void loadFiles()
			{
				// Proceeds when the key "component.database.manualconf" is absent or equals
				// "False", ignoring case. Any other value leaves the list untouched.
				if ( !_adxSolution.ComponentDatabase.dictionnaryContainsKey("component.database.manualconf") || String.Compare(_adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf"), "False", true) == 0 )
				{
					// Resolution du serveur
                    Serveur pSrv			= ServeurProvider.getServeur(_adxSolution.ComponentDatabase.ServerName, _cfgConfig);

                    if ( _solutionCtrl.chargeServeur(pSrv, _cfgConfig) )
                    {
                        _solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadScriptsFiles"));

                        // Fabrication du client
                        SadFsq pFsq	= new SadFsq(pSrv, _cfgConfig);

                        // Connexion
                        string CR				= pFsq.connect();
                        if ( CR == AdxServeur.CST_RESPONSE_OK )
                        {
                            string CMD_RES			= "";
                            string ERR_RES			= "";
                            string REP_RES			= "";
                            string REPERTOIRE_SHELL	= "";
                            // ORACLE takes its script directory from oradirscr, any other type
                            // from sqldirscr. The trace directory comes from dbdirtra in both
                            // cases.
                            if ( _adxSolution.ComponentDatabase.Type == "ORACLE" )
                            {
                                REPERTOIRE_SHELL	    = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirscr");

                                REP_RES				= _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.dbdirtra");
                            }
                            else
                            {
                                REPERTOIRE_SHELL	    = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqldirscr");

                                REP_RES				= _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.dbdirtra");
                            }

                            textBox1.Text	= "";
                            scintillaEditor.Text = "";
                            textBox1.Enabled = false;
                            scintillaEditor.Enabled = false;
                            _bModified      = false;
                            _strCurrentFile = "";

                            // BeginUpdate is paired with EndUpdate only on this successful-connect
                            // path.
                            listView1.BeginUpdate();
                            listView1.Items.Clear();

                            // Shell directory first, then the trace directory. Both add to the
                            // same list.
                            foreach ( string REP in new string[]{REPERTOIRE_SHELL,REP_RES} )
                            {
                                CMD_RES	= "";
                                ERR_RES	= "";
                                string REP_COMPLETE		= "";

                                if ( pFsq.PlateForm == ConfigCST.CST_UNIX )
                                {
                                    // ls -F marks entries with a suffix, and grep drops
                                    // directories, which end in "/". The directory is
                                    // single-quoted, and each ' inside it becomes '\'', so a'b is
                                    // passed as 'a'\''b'. A null directory is treated as "".
                                    CR					= pFsq.runUnixCmd("ls -F '" + (REP ?? "").Replace("'", "'\\''") + "'| grep -v \"/\"", out ERR_RES, out CMD_RES);
                                    REP_COMPLETE		= REP + "/";
                                }
                                else
                                {
                                    // /A:-D leaves out directories and /B prints bare names, one
                                    // per line.
                                    CR					= pFsq.runDosCmd("dir /A:-D /B \"" + REP + "\"", out ERR_RES, out CMD_RES);
                                    REP_COMPLETE		= REP + "\\";
                                }

                                // A non-OK response, or any text in the second output, counts as
                                // failure, and that directory is skipped.
                                if ( CR != AdxServeur.CST_RESPONSE_OK || CMD_RES != "" )
                                {
                                    // Errors on the trace directory are not shown while the
                                    // database component is IDLE.
                                    if ( !(REP == REP_RES && _adxSolution.ComponentDatabase.Status == CAdxComponentStatus.IDLE ) )
                                    {
                                        _solutionScopePane.Console.FastDialog.closeAlert();
                                        _solutionScopePane.Console.StatusText	= _txtHelper.getText("errLoadFolders");
                                        MessageBox.Show(_txtHelper.getText("errLoadFolders")+"\r\n"+ CR + "\r\n" + CMD_RES + "\r\n" + REP, _txtHelper.getText("msgLoadScriptsFiles"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    }
                                }
                                else
                                {
                                    // Listed names are read line by line from the first output
                                    // parameter.
                                    StringReader sr		= new StringReader(ERR_RES);

                                    string strLine		= null;
                                    while ( (strLine = sr.ReadLine()) != null )
                                    {
                                        // Strips the ls -F markers "*" and "@" so that "run.sh*"
                                        // becomes "run.sh".
                                        strLine			=  strLine.Trim().TrimEnd('*').TrimEnd('@');

                                        // Lines ending in "|" are skipped, and so are names
                                        // without a dot.
                                        if ( !strLine.EndsWith("|") && strLine.IndexOf('.') != -1 )
                                        {
                                            // The text after the last dot, upper-cased, picks the
                                            // icon: "init.sql" gives "SQL" and icon 2. Names with
                                            // any other extension are not listed. Each Tag holds
                                            // the full server path built from REP_COMPLETE.
                                            switch ( strLine.Split('.')[strLine.Split('.').Length-1].ToUpper() )
                                            {
                                                case "SH":
                                                    ListViewItem lstItemSh1	= new ListViewItem(strLine, 0);
                                                    lstItemSh1.Tag			= REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemSh1);
                                                    break;
                                                case "ORA":
                                                    ListViewItem lstItemOra	= new ListViewItem(strLine, 6);
                                                    lstItemOra.Tag			= REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemOra);
                                                    break;
                                                case "SQL":
                                                    ListViewItem lstItemSql	= new ListViewItem(strLine, 2);
                                                    lstItemSql.Tag			= REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemSql);
                                                    break;
                                                // CMD and BAT share icon 3.
                                                case "CMD":
                                                    ListViewItem lstItemCmd	= new ListViewItem(strLine, 3);
                                                    lstItemCmd.Tag			= REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemCmd);
                                                    break;
                                                case "BAT":
                                                    ListViewItem lstItemBat	= new ListViewItem(strLine, 3);
                                                    lstItemBat.Tag			= REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemBat);
                                                    break;
                                                case "LOG":
                                                    ListViewItem lstItemLog	= new ListViewItem(strLine, 4);
                                                    lstItemLog.Tag			= REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemLog);
                                                    break;
                                                case "REG":
                                                    ListViewItem lstItemReg  = new ListViewItem(strLine, 7);
                                                    lstItemReg.Tag          = REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemReg);
                                                    break;
                                                // TRA files use icon 5.
                                                case "TRA":
                                                    ListViewItem lstItemTrs	= new ListViewItem(strLine, 5);
                                                    lstItemTrs.Tag			= REP_COMPLETE + strLine;
                                                    listView1.Items.Add(lstItemTrs);
                                                    break;
                                            }
                                        }
                                    }
                                }
                            }

                            // Sorts by item text in the ascending order set on the list.
                            listView1.Sort();
                            listView1.EndUpdate();
                        }
                        else
                        {
                            _solutionScopePane.Console.FastDialog.closeAlert();
                            _solutionScopePane.Console.StatusText	= _txtHelper.getText("errCanConnect");
                            MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" + CR, _txtHelper.getText("msgLoadScriptsFiles"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                        pFsq.close();

                        _solutionScopePane.Console.FastDialog.closeAlert();
                    }
                    else
                    {
                        _solutionScopePane.Console.StatusText	= _txtHelper.getText("errCanConnect");
                        MessageBox.Show(_txtHelper.getText("errCanConnect"), _txtHelper.getText("msgLoadScriptsFiles"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
				}
			}

			#endregion

		#region Handler utilisateur

		/// <summary>
		/// Marks the file as modified on the first change. The "*" is added to the selected entry
		/// only once. With no selection, SelectedItems[0] throws before _bModified is set, and the
		/// catch discards the exception.
		/// </summary>
		protected virtual void textBox1_Keypress(object sender, KeyPressEventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info(MethodBase.GetCurrentMethod().Name);

			try
			{
				if ( !_bModified )
				{
					listView1.SelectedItems[0].Text	= listView1.SelectedItems[0].Text + "*";
					_bModified = true;
				}
			}
			catch {}
		}

		protected virtual void textBox1_KeyDown(object sender, KeyEventArgs e)
		{
			// The Delete key changes the text without raising a key press.
			if (e.KeyCode == Keys.Delete)
			{
				// Passes null args, which textBox1_Keypress does not read.
				textBox1_Keypress(sender, null);
			}
		}

		/// <summary>
		/// Loads the newly selected file, asking first when there are unsaved edits. Deselection
		/// leaves SelectedItems empty, so the indexer throws and the catch ignores the event. If
		/// the user answers No, the list selection changes but the editor and _strCurrentFile keep
		/// the old file.
		/// </summary>
		protected virtual void listview_SelectedIndexChange(object sender, System.EventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info(MethodBase.GetCurrentMethod().Name);

			try
			{
				// The path is read before the confirmation, from the newly selected entry's Tag.
				string strFile	= (string)listView1.SelectedItems[0].Tag;
				if ( _bModified )
				{
					if ( MessageBox.Show(_txtHelper.getText("msgConfirmAsk"), _txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
					{
						_bModified		= false;
						// Drops the last character of every entry containing "*", which removes
						// the modified marker.
						foreach ( ListViewItem lvItem in listView1.Items )
						{
							if ( lvItem.Text.IndexOf("*") != -1 )
							{
								lvItem.Text	= lvItem.Text.Substring(0, lvItem.Text.Length-1);
							}
						}
						// Cleared before loading, so after a failed load no path stays current.
						_strCurrentFile	= "";

						loadFile(strFile);
					}
				}
				else
				{
					loadFile(strFile);
				}
			}
			catch {}
		}

		/// <summary>
		/// Saves only when _bModified is set. Any exception is swallowed.
		/// </summary>
		protected void save_ButtonClick(object sender, System.EventArgs e)
		{
			try
			{
				string strFile	= _strCurrentFile;
				if ( _bModified )
				{
                    // Saves the editor text, not textBox1, to the path of the file currently
                    // open in the editor, whatever entry is selected.
                    if (saveFile(strFile, scintillaEditor.Text) == AdxServeur.CST_RESPONSE_OK)
                    {
                        // After a successful save the markers and the flag are cleared.
                        _bModified = false;
                        foreach (ListViewItem lvItem in listView1.Items)
                        {
                            if (lvItem.Text.IndexOf("*") != -1)
                            {
                                lvItem.Text = lvItem.Text.Substring(0, lvItem.Text.Length - 1);
                            }
                        }
                        _strCurrentFile = "";

                        // Reloading shows the text as it is now stored on the server, for example
                        // with LF endings on Unix, and sets _strCurrentFile again.
                        loadFile(strFile);
                    }
				}
			}
			catch {}
		}


		#endregion

		#region Gestionnaires evenementiels

		/// <summary>
		/// Mise à jour
		/// </summary>
		protected override void refresh_ButtonClick(object sender, System.EventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info(MethodBase.GetCurrentMethod().Name);

			// With unsaved edits, the list is rebuilt only if the user answers Yes. loadFiles then
			// drops those edits.
			if ( _bModified )
			{
				if ( MessageBox.Show(_txtHelper.getText("msgConfirmAsk"), _txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
				{
					load();
					launch();
				}
			}
			else
			{
				load();
				launch();
			}
		}

		#endregion

		#region Divers
			
		/// <summary>
		/// Opens a fixed topic of the installation help file, if that help resource is found.
		/// </summary>
		public void HelpSolution(object sender, System.EventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info(MethodBase.GetCurrentMethod().Name);

			BeldeLix.Console.Resources.Help.HelpObject hlpObjInstall	= (BeldeLix.Console.Resources.Help.HelpObject)RessourceHelper.getResource(ResourceTypes.HELP,"ADX_Help_Install.chm",_cfgConfig);
			if ( hlpObjInstall != null )
			{
				// A new Button is passed as the control the help topic is shown for.
				hlpObjInstall.ShowHelpTopic(new Button(),"CONSOLE/PROC.htm");
			}
		}
		#endregion
	}
}
