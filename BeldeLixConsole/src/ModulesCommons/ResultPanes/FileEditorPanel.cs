using System;
using System.Reflection;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using log4net;

using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;

using Scintilla;
using Scintilla.Configuration;
using Scintilla.Configuration.SciTE;

namespace BeldeLix.Console.ModulesCommons.ResultPanes
{
	/// <summary>
	/// Panel for text file editing
	/// </summary>
	public class FileEditorPanel : ResultPanelBase
	{
		#region private variables

		/// <summary>
		/// The file name to open
		/// </summary>
		private string _strFile;

		/// <summary>
		/// The file name (without path)
		/// </summary>
		private string _strFilename;

		/// <summary>
		/// The server for file operation
		/// </summary>
		private Serveur _serveur;

		/// <summary>
		/// To force the syntaxic color
		/// </summary>
		private string _strForcedExt;

		#endregion

		#region Constructors With Specific Extension

		/// <summary>
		/// Construct the panel with local variable
		/// </summary>
		/// <param name="pmodule">The module actionned</param>
		/// <param name="pstrFile">The file name</param>
		/// <param name="pstrForcedExt">The file extension to use for syntax coloring</param>
		/// <param name="pServer">The server for file operation</param>
		/// <param name="pConfig">The config object for this client</param>
		public FileEditorPanel( Modules.IModule pmodule, string pstrFile, string pstrForcedExt, Serveur pServer, Config pConfig ) : this( pmodule, pstrFile, pServer, pConfig )
		{
			_strForcedExt = pstrForcedExt;
		}

		#endregion

		#region Constructor Without the File To Load

		/// <summary>
		/// Construct the panel with local variable
		/// </summary>
		/// <param name="pmodule">The module actionned</param>
		/// <param name="pstrFile">The file name</param>
		/// <param name="pServer">The server for file operation</param>
		/// <param name="pConfig">The config object for this client</param>
		public FileEditorPanel( Modules.IModule pmodule, string pstrFile, Serveur pServer, Config pConfig ) : base( pmodule, pConfig )
		{
			_strFile = pstrFile;
			_serveur = pServer;
			if ( pServer.PlateForm == ConfigCST.CST_UNIX )
			{
				// For a Unix server the name is the part after the last "/"; with no "/"
				// LastIndexOf gives -1, so the whole path is kept.
				_strFilename = _strFile.Substring(_strFile.LastIndexOf("/") + 1);
			}
			else if ( pServer.PlateForm == ConfigCST.CST_UNIX )
			{
				_strFilename = _strFile.Substring(_strFile.LastIndexOf("\\") + 1);
			}
			else
			{
				// Suppose unix for a file object for a server file
				if ( _strFile.StartsWith( "/" ) )
					_strFilename = _strFile.Substring(_strFile.LastIndexOf("/") + 1);
				else
					_strFilename = _strFile.Substring(_strFile.LastIndexOf("\\") + 1);

			}

			InitializeComponent();

			// Mise à jour des libellés
			label3.Text = _txtHelper.getText( "tbcFileEditorPanel" );
			label1.Text = _strFilename;
			// The icon is chosen from the name suffix without regard to case; any unlisted type
			// uses the plain text icon.
			if ( _strFilename.ToLower().EndsWith( ".xml" ) )
				icoSol.Image = ((Icon) RessourceHelper.getResource( ResourceTypes.ICON, "xml32.ico", _cfgConfig )).ToBitmap();
			else if ( _strFilename.ToLower().EndsWith( ".bat" ) || _strFilename.ToLower().EndsWith( ".cmd" ) )
				icoSol.Image = ((Icon) RessourceHelper.getResource( ResourceTypes.ICON, "bat32.ico", _cfgConfig )).ToBitmap();
			else if ( _strFilename.ToLower().EndsWith( ".log" ) || _strFilename.ToLower().EndsWith( ".tra" ) )
				icoSol.Image = ((Icon) RessourceHelper.getResource( ResourceTypes.ICON, "traces32.ico", _cfgConfig )).ToBitmap();
			else
				icoSol.Image = ((Icon) RessourceHelper.getResource( ResourceTypes.ICON, "txt32.ico", _cfgConfig )).ToBitmap();
			
			
			System.IO.FileInfo lfiINstall = new System.IO.FileInfo(System.Windows.Forms.Application.ExecutablePath);
			
			// load configuration
			System.IO.FileInfo defaultConfigurationFile = new System.IO.FileInfo(lfiINstall.Directory.FullName + @"\resources\SCi\Configuration\global.properties");
			// Without global.properties, properties and scintillaConfig stay null; the editor then
			// gets no configuration and load sets no language.
			if (defaultConfigurationFile.Exists)
			{
				properties = new SciTEProperties();
				properties.Load(defaultConfigurationFile);
				scintillaConfig = new ScintillaConfig(properties);
			}
			//initialize SmartIndenting
			scintillaEditor.SmartIndentingEnabled = true;
			// set configuration
			scintillaEditor.Configuration = scintillaConfig;

			// printing
			printDocument = new Scintilla.Printing.PrintDocument(scintillaEditor);
			printDocument.DefaultPageSettings = pageSettings = new Scintilla.Printing.PageSettings();
		}

		/// <summary>
		/// Parameterless constructor: it sets no file, server or configuration, so load cannot use
		/// it.
		/// </summary>
		public FileEditorPanel ()
		{
			InitializeComponent();
		}
		#endregion

		#region implementation néce4ssaire du Dispose

		/// <summary>
		/// Nettoyage des ressources utilisées.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// The designer components are disposed only on an explicit Dispose, not when run from
			// the finalizer.
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}
		#endregion

		#region Code généré par le Concepteur de composants

		/// <summary> 
		/// Méthode requise pour la prise en charge du concepteur - ne pas supprimer ou modifier
		/// le contenu de cette méthode avec l'éditeur de code.
		/// </summary>
		private void InitializeComponent()
		{
			this.textBox1 = new System.Windows.Forms.TextBox ();
			scintillaEditor = new Scintilla.ScintillaControl(RessourceHelper.getSciLexerDllPath(_cfgConfig));
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout ();
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panel2.AutoScroll = true;
			this.panel2.DockPadding.All = 3;
			this.panel2.Controls.Clear ();
			this.panel2.Controls.Add(this.scintillaEditor);
			// 
			// textBox1
			// 
			this.textBox1.Location = new System.Drawing.Point(0, 0);
			this.textBox1.Name = "wizardFrameNewSol1";
			this.textBox1.Size = new System.Drawing.Size(474, 281);
			this.textBox1.TabIndex = 0;
			this.textBox1.Multiline = true;
			this.textBox1.AcceptsReturn = true;
			this.textBox1.ScrollBars = ScrollBars.Both;
			this.textBox1.AcceptsTab = true;
			this.textBox1.WordWrap = false;
			this.textBox1.Dock = System.Windows.Forms.DockStyle.Fill;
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
			// FileEditorPanel
			// 
			this.Name = "SolutionPropertiesPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		#region Module INitializeComponent
		/// <summary>
		/// Load the file in the editor
		/// </summary>
		/// <returns>Status of operation</returns>
		public override bool load()
		{
			// Cleared before the download so a failed load does not leave an earlier change flag
			// set.
			_bHasModif = false;
			_scopePane.Console.FastDialog.alert( IConsoleAlertIcon.Wait, _txtHelper.getText( "msgLoadFile" ) );
			SadFsq lfsqServeur = new SadFsq(_serveur,_cfgConfig);
			string status = lfsqServeur.connect();
			if( status != AdxServeur.CST_RESPONSE_OK )
			{
				_scopePane.Console.FastDialog.closeAlert();
				_scopePane.Console.StatusText = _txtHelper.getText( "errCanConnect" );
				MessageBox.Show( _txtHelper.getText( "errCanConnect" ) + "\r\n" + status, _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			else
			{
				string strContent;
				// Download the resource
				string tmpFile = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next())+".dat";
				status = lfsqServeur.getFile(this._strFile, tmpFile);
				if ( status == AdxServeur.CST_RESPONSE_OK )
				{
					// Read the file
					try
					{
						using ( System.IO.StreamReader sr = new System.IO.StreamReader(tmpFile) )
						{
							strContent = sr.ReadToEnd();
							// Any CR, LF or CRLF becomes CR+LF: e.g. "a\r\nb" -> "a\nb" ->
							// "a\r\nb". A real blank line ("a\n\nb") keeps both breaks, so empty
							// lines are preserved.
							textBox1.Text = strContent.Replace("\r\n", "\n").Replace("\r", "\n").Replace("\n", "\r\n");
							textBox1.Enabled = true;
							// The editor gets the same normalised text as textBox1, so both start
							// with CR+LF line endings whatever the server sent.
							this.scintillaEditor.Text = strContent.Replace("\r\n", "\n").Replace("\r", "\n").Replace("\n", "\r\n");
							_bHasModif = false;
							label1.Text = _strFilename;
							string lstrExt = null;
							// A forced extension overrides the one taken from the file name for
							// choosing the colouring language. If the properties were not loaded,
							// or the extension is unknown, the current language is kept.
							if ( _strForcedExt != null )
							{
								lstrExt = _strForcedExt;
								string lstrSci = properties != null ? properties.GetLanguageFromExtension(lstrExt) : null;
								if (lstrSci != null)
								{
									this.scintillaEditor.ConfigurationLanguage = lstrSci;
								}
							}
							else if ( _strFilename.IndexOf( "." ) > 0 )
							{
								// The extension is the text after the last dot, lower-cased:
								// "Run.Conf.XML" gives "xml".
								lstrExt = _strFilename.Substring( _strFilename.LastIndexOf( "." ) + 1 ).ToLower();
								string lstrSci = properties != null ? properties.GetLanguageFromExtension(lstrExt) : null;
								if (lstrSci != null)
								{
									this.scintillaEditor.ConfigurationLanguage = lstrSci;
								}
							}
						}
						// The temporary file is deleted only after a successful read; if reading
						// throws, the catch runs and the file stays on disk.
						System.IO.File.Delete(tmpFile);
					}
					catch(Exception e)
					{
						_cfgConfig.MODULETRACE.error(e);
						_scopePane.Console.FastDialog.closeAlert();
						_scopePane.Console.StatusText = _txtHelper.getText( "errLoadFile" );
						MessageBox.Show( _txtHelper.getText( "errLoadFile" ) + "\r\n" + this._strFile + "\r\n" + e.Message, _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}
				else
				{
					_scopePane.Console.FastDialog.closeAlert();
					_scopePane.Console.StatusText = _txtHelper.getText( "errLoadFile" );
					MessageBox.Show( _txtHelper.getText( "errLoadFile" ) + "\r\n" + this._strFile + "\r\n" + status, _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
			// Reached on every path, including connection failure, so the connection is closed and
			// the wait alert dismissed whatever the outcome.
			lfsqServeur.close() ;
			_scopePane.Console.FastDialog.closeAlert();
			// Always true: failures are reported to the user through the status text and a message
			// box, not through the return value.
			return true;
		}

		/// <summary>
		/// Prepare the screen for a new selection
		/// </summary>
		public override void launch()
		{
		}

		/// <summary>
		/// Request to the panel to release the edited file
		/// </summary>
		/// <returns>True if release agreement</returns>
		public override bool release()
		{
			if(log.IsInfoEnabled) 
			{ 
				log.Info(MethodBase.GetCurrentMethod().Name); 
			}
			// Returning false refuses the release and keeps the unsaved edits; with no pending
			// change the release is always accepted.
			if ( _bHasModif )
			{
				if ( MessageBox.Show( _txtHelper.getText( "msgConfirmAsk" ),  _txtHelper.getText( "titConfirmAsk" ),MessageBoxButtons.YesNo, MessageBoxIcon.Question ) == DialogResult.Yes )
					return true;
				return false;
			}
			return true;
		}
		#endregion

		#region menu et Action toolbar

		/// <summary>
		/// Construction des menus
		/// </summary>
		protected override void constructActionMenu()
		{
			CMenuEntry lmenuSave = new CMenuEntry( _txtHelper.getText("btnSave"), (Icon)RessourceHelper.getResource( ResourceTypes.ICON, "save16.ico", _cfgConfig ) );
			lmenuSave.Clicked += new EventHandler( ClickMnuSave );
			CMenuEntry lmenuSep = new CMenuEntry();
			lmenuSep.Separator = true;
			CMenuEntry lmenuRefresh = new CMenuEntry( _txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource( ResourceTypes.ICON, "refresh16.ico", _cfgConfig ) );
			lmenuRefresh.Clicked += new EventHandler( refresh_ButtonClick );
			CMenuEntry lmenuSep2 = new CMenuEntry();
			lmenuSep2.Separator = true;
			CMenuEntry lmenuHelp = new CMenuEntry( _txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource( ResourceTypes.ICON, "help16.ico", _cfgConfig ), new EventHandler( HelpClick ));
			_actionMenu = new CMenuEntry[] { lmenuSave,
											   lmenuSep,
											   lmenuRefresh,
											   lmenuHelp };
		}

		/// <summary>
		/// Construction de la barre d'outils d'action
		/// </summary>
		protected override void contructActionToolBar()
		{
			CToolBarButton ltbtnSave  = new CToolBarButton( (Icon)RessourceHelper.getResource( ResourceTypes.ICON, "save16.ico", _cfgConfig ) );
			ltbtnSave.Clicked += new EventHandler(ClickMnuSave);
			ltbtnSave.ToolTipText = _txtHelper.getText("tipSave");
			ltbtnSave.Text = _txtHelper.getText("btnSave");
			CToolBarButton ltbtnSep = new CToolBarButton();
			ltbtnSep.Separator = true;
			CToolBarButton ltbtnRefreshSol  = new CToolBarButton( (Icon)RessourceHelper.getResource( ResourceTypes.ICON, "refresh16.ico", _cfgConfig ) );
			ltbtnRefreshSol.ToolTipText = _txtHelper.getText("tipRefreshSolution");
			ltbtnRefreshSol.Clicked += new EventHandler(refresh_ButtonClick);
			CToolBarButton ltbtnSep2 = new CToolBarButton();
			ltbtnSep2.Separator = true;
			CToolBarButton ltbtnHelp  = new CToolBarButton( (Icon)RessourceHelper.getResource( ResourceTypes.ICON, "help16.ico", _cfgConfig ), new EventHandler(HelpClick) );
			ltbtnHelp.ToolTipText = _txtHelper.getText("tipHelp");
			_actionToolBar = new CToolBarButton[] { ltbtnSave,
													ltbtnSep,
													ltbtnRefreshSol,
													ltbtnHelp };
		}
		#endregion

		#region Accesseur
		protected CommonScreenType ScreenType
		{
			// Identifies this pane as the file editor screen.
			get { return CommonScreenType.FILEEDITOR; }
		}
		#endregion
		
		#region Event Handler

		/// <summary>
		/// Refresh button action
		/// </summary>
		protected override void refresh_ButtonClick( object sender, EventArgs e )
		{
			if(log.IsInfoEnabled) 
			{ 
				log.Info(MethodBase.GetCurrentMethod().Name); 
			}
			// Reloading overwrites the editor, so unsaved edits need a Yes before load runs; a No
			// leaves the panel untouched.
			if ( _bHasModif )
			{
				if ( MessageBox.Show( _txtHelper.getText( "msgConfirmAsk" ),  _txtHelper.getText( "titConfirmAsk" ),MessageBoxButtons.YesNo, MessageBoxIcon.Question ) == DialogResult.Yes )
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

		/// <summary>
		/// Help event on action bar button
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected virtual void HelpClick(object sender, EventArgs e)
		{
			if(log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			HelpObject hlp = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "OBDELIX_Help_Install.chm", _cfgConfig);
			if ( hlp != null )
				hlp.ShowHelpTopic( new Button(), "CONSOLE/INDEX.htm");
		}

		/// <summary>
		/// Enregistrement du fichier sur le serveur
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		public void ClickMnuSave(object sender, EventArgs e)
		{
			_scopePane.Console.FastDialog.alert( IConsoleAlertIcon.Wait, _txtHelper.getText( "msgSaveFile" ) );

			SadFsq lfsqServeur = new SadFsq(_serveur,_cfgConfig);
			string status = lfsqServeur.connect();
			if( status != AdxServeur.CST_RESPONSE_OK )
			{
				_scopePane.Console.FastDialog.closeAlert();
				_scopePane.Console.StatusText = _txtHelper.getText( "errCanConnect" );
				MessageBox.Show( _txtHelper.getText( "errCanConnect" ) + "\r\n" + status, _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			else
			{
				if ( lfsqServeur.PlateForm == ConfigCST.CST_UNIX )
				{
					// Unix servers get bare LF: the CR+LF produced on load is turned back to "\n"
					// before upload. Any other platform receives the editor text as is.
					status = lfsqServeur.putFile( _strFile, this.scintillaEditor.Text.Replace("\r\n", "\n" ));
				}
				else
				{
					status = lfsqServeur.putFile( _strFile, this.scintillaEditor.Text);
				}
				// The label loses its "*" and the flag is cleared only when the upload succeeds,
				// so a failed save still counts as unsaved.
				if ( status == AdxServeur.CST_RESPONSE_OK )
				{
					label1.Text = _strFilename;
					_bHasModif = false;
				}
				else 
				{
					_scopePane.Console.FastDialog.closeAlert();
					_scopePane.Console.StatusText = _txtHelper.getText( "errLoadFile" );
					MessageBox.Show( _txtHelper.getText( "errLoadFile" ) + "\r\n" + this._strFile + "\r\n" + status, _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}

			lfsqServeur.close() ;
			_scopePane.Console.FastDialog.closeAlert();
		}

		private void textBox1_Keypress(object sender, System.Windows.Forms.KeyPressEventArgs e)
		{
			// A key press (or the Delete key) marks the file as changed; the flag drives the confirmation in
			// release and refresh. The "*" is added only once so repeated keys do not stack.
			_bHasModif = true;
			if ( ! label1.Text.EndsWith( "*" ) )
				label1.Text = _strFilename + "*";
		}

		private void textBox1_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// The Delete key changes the text without raising a key press.
			if ( e.KeyCode == Keys.Delete )
			{
				textBox1_Keypress(sender, null);
			}
		}

		#endregion

		/// <summary>
		/// Log of the class
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Designer components
		/// </summary>
		private System.ComponentModel.Container components;

		/// <summary>
		/// Text box holding the file content
		/// </summary>
		public TextBox textBox1;
		
		Scintilla.ScintillaControl scintillaEditor;
		Scintilla.Printing.PrintDocument printDocument;
		Scintilla.Printing.PageSettings pageSettings;
		Scintilla.Configuration.ScintillaConfig scintillaConfig;
		Scintilla.Configuration.SciTE.SciTEProperties properties;
	}
}
