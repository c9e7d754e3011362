/*
 * A Windows Forms result panel that lists the files of one directory on a remote server and lets
 * the user view, edit and save one of them in a Scintilla editor. launch opens a SadFsq
 * connection, runs a platform-specific listing command, gives each entry an icon by extension and
 * stores its full remote path in the item's Tag. Selecting an item calls loadFile, which downloads
 * the file to a temporary copy, rebuilds the editor and picks a lexer language from the extension.
 * Key handlers set _bHasModif and add "*" to label2, and ClickMnuSave uploads the editor text and
 * clears that flag. release, refresh and selection changes ask for confirmation while the flag is
 * set; refresh runs load before launch.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Comm.Client;

namespace BeldeLix.Console.ModulesCommons.ResultPanes
{
	/// <summary>
	/// Affiche des fichiers de scripts SQL dans le contexte passé
 	/// le constructeur attend le répertoire à afficher.
 	/// Le répertoire est affiché dans la partie gauche de la fenêtre.
 	/// Les fichiers sql se trouvent dans la patie droite.
	/// </summary>
	public class DirectoryFileViewer : ResultPanelBase
	{
		/// <summary>
		/// Logger pour trace Debug
		/// </summary>
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		/// <summary>
		/// Remote directory shown in label1; it is also the prefix of every list item's Tag path.
		/// </summary>
		private string _strDirectory;
		/// <summary>
		/// Full remote path of the loaded file and the target of ClickMnuSave; launch resets it to
		/// an empty string.
		/// </summary>
		private string _strFile;
		/// <summary>
		/// Last path segment of _strFile, shown in label2, which gets a trailing "*" once the text
		/// is modified.
		/// </summary>
		private string _strFilename;
		/// <summary>
		/// Server on which launch, loadFile and ClickMnuSave each open their own new SadFsq
		/// connection.
		/// </summary>
		private Serveur  _serveur;

		/// <summary>
		/// The print document is bound to one editor instance, so loadFile rebuilds it whenever it
		/// replaces the editor.
		/// </summary>
		private Scintilla.Printing.PrintDocument printDocument;
		private Scintilla.Printing.PageSettings pageSettings;
		/// <summary>
		/// scintillaConfig and properties are set only when global.properties exists; otherwise
		/// they stay null.
		/// </summary>
		private Scintilla.Configuration.ScintillaConfig scintillaConfig;
		private Scintilla.Configuration.SciTE.SciTEProperties properties;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		/// <summary>
		/// File list; each item's Tag holds the full remote path passed to loadFile.
		/// </summary>
		private ListView listView1;
		private Label label4;
		/// <summary>
		/// Receives a copy of the loaded text; it stays disabled until a file has loaded, and its
		/// key events mark the file as modified.
		/// </summary>
		private TextBox textBox1;
		private Panel panel4;
		private Splitter splitter1;
		/// <summary>
		/// imglist1 holds 32x32 images for label4; imglist2 holds the 16x16 file icons whose
		/// indexes launch relies on.
		/// </summary>
		private ImageList imglist1;
		private ImageList imglist2;
		/// <summary>
		/// loadFile replaces this control with a new instance on every load, so its settings and
		/// key handlers are applied again there.
		/// </summary>
		private Scintilla.ScintillaControl scintillaEditor;

        /// <summary>
        /// Constructeur
        /// sur le script de rejeu sélectionné
        /// </summary>
        /// <param name="pmodule">IModule : module ayant lancé le panel</param>
        /// <param name="pstrDirectory">string : répertoire à afficher</param>
        public DirectoryFileViewer(IModule pmodule, string pstrDirectory, Serveur pServer, Config pConfig) :
			base(pmodule, pConfig)
		{
			this._strDirectory = pstrDirectory;
			this._serveur= pServer;

			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();	

			// label3 gets its text from the "tbcDirEditorPanel" text key.
			label3.Text = _txtHelper.getText("tbcDirEditorPanel");

			label1.Text = pstrDirectory;
			icoSol.Image = ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "tree32.ico", _cfgConfig)).ToBitmap();
			// The order of these Add calls fixes the icon indexes used by launch: shell 0, txt 1,
			// sql 2, bat 3, traces 4, trace 5, ora 6, reg 7. Inserting an icon earlier shifts
			// every later index.
			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "shell16.ico", _cfgConfig));
			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "txt16.ico", _cfgConfig));
			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "sql16.ico", _cfgConfig));
			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bat16.ico", _cfgConfig));
			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "traces16.ico", _cfgConfig));
			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "trace16.ico", _cfgConfig));

			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "ora32.ico", _cfgConfig));
			imglist2.Images.Add((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "reg16.ico", _cfgConfig));

			// global.properties is looked up under resources\SCi\Configuration, next to the
			// running executable.
			FileInfo fAssemblyPath = new FileInfo(Application.ExecutablePath);
			FileInfo globalPropertiesPath = new FileInfo(fAssemblyPath.Directory.FullName + @"\resources\SCi\Configuration\global.properties");

			// When the file is missing, scintillaConfig stays null and the editor's Configuration
			// is set to null below.
			if(globalPropertiesPath.Exists)
			{
				this.properties = new Scintilla.Configuration.SciTE.SciTEProperties();
				this.properties.Load(globalPropertiesPath);
				this.scintillaConfig = new Scintilla.Configuration.ScintillaConfig(properties);
			}

			// Turns smart indenting back on after InitializeComponent left it off.
			this.scintillaEditor.SmartIndentingEnabled = true;
			this.scintillaEditor.Configuration = this.scintillaConfig;

			// The print document wraps this editor instance and gets fresh default page settings.
			this.printDocument = new Scintilla.Printing.PrintDocument(this.scintillaEditor);
			this.printDocument.DefaultPageSettings = this.pageSettings = new Scintilla.Printing.PageSettings();
		}

		/// <summary>
		///    Constructeur sans paramètre, il ne doit servir qu'à des fin de test
		/// </summary>
		public DirectoryFileViewer()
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
			// The components container is disposed only on an explicit dispose; the base class is
			// disposed in both cases.
			if (disposing)
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.listView1 = new System.Windows.Forms.ListView();
			this.splitter1 = new System.Windows.Forms.Splitter();
			this.panel4 = new System.Windows.Forms.Panel();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.label4 = new System.Windows.Forms.Label();
			this.imglist1 = new System.Windows.Forms.ImageList(this.components);
			this.imglist2 = new System.Windows.Forms.ImageList(this.components);
			this.scintillaEditor = new Scintilla.ScintillaControl(RessourceHelper.getSciLexerDllPath(_cfgConfig));			
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.panel4.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.AutoScroll = true;
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panel2.DockPadding.All = 3;
			this.panel2.Controls.Add(this.panel4);
			this.panel2.Controls.Add(this.splitter1);
			this.panel2.Controls.Add(this.listView1);

			// 
			// listView1
			// 
			this.listView1.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.listView1.Dock = System.Windows.Forms.DockStyle.Left;
			this.listView1.FullRowSelect = true;
			this.listView1.HideSelection = false;
			this.listView1.MultiSelect = false;
			this.listView1.Location = new System.Drawing.Point(10, 10);
			this.listView1.Name = "listView1";
			this.listView1.SelectedIndexChanged+=new EventHandler(listview_SelectedIndexChange);
			this.listView1.Size = new System.Drawing.Size(212, 320);
			this.listView1.SmallImageList = this.imglist2;
			this.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.listView1.TabIndex = 1;
			this.listView1.View = System.Windows.Forms.View.List;
			// 
			// splitter1
			// 
			this.splitter1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.splitter1.Dock = System.Windows.Forms.DockStyle.Left;
			this.splitter1.Location = new System.Drawing.Point(212, 0);
			this.splitter1.MinSize = 212;
			this.splitter1.Name = "splitter1";
			this.splitter1.Size = new System.Drawing.Size(3, 432);
			this.splitter1.TabIndex = 0;
			this.splitter1.TabStop = false;
			// 
			// panel4
			// 
			this.panel4.Controls.Add(this.scintillaEditor);
			this.panel4.Controls.Add(this.label4);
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
			this.textBox1.WordWrap = false;
			this.textBox1.Multiline = true;
			this.textBox1.Name = "textBox1";
            this.textBox1.Enabled = false;
			this.textBox1.KeyPress+=new KeyPressEventHandler(textBox1_Keypress);
			this.textBox1.KeyDown+=new KeyEventHandler(textBox1_KeyDown);
		    this.textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both;
		    this.textBox1.Size = new System.Drawing.Size(365, 392);
			this.textBox1.TabIndex = 1;

			this.scintillaEditor.Configuration = null;
			this.scintillaEditor.ConfigurationLanguage = null;
			this.scintillaEditor.Dock = DockStyle.Fill;
			this.scintillaEditor.LegacyConfiguration = null;
			this.scintillaEditor.Location = new System.Drawing.Point(0, 24);
			this.scintillaEditor.Name = "scintillaEditor";
			this.scintillaEditor.Size = new System.Drawing.Size(776, 493);
			this.scintillaEditor.SmartIndentingEnabled = false;
			this.scintillaEditor.KeyPress+=new KeyPressEventHandler(textBox1_Keypress);
			this.scintillaEditor.KeyDown+=new KeyEventHandler(textBox1_KeyDown);
 			this.scintillaEditor.TabIndex = 1;
			// 
			// label4
			// 
			this.label4.BackColor = System.Drawing.SystemColors.ControlDark;
			this.label4.Dock = System.Windows.Forms.DockStyle.Top;
			this.label4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.label4.ImageList = this.imglist1;
			this.label4.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label4.Location = new System.Drawing.Point(0, 0);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(365, 40);
			this.label4.TabIndex = 0;
			this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// imageList1
			//
			this.imglist1.TransparentColor = System.Drawing.Color.Transparent;
			this.imglist1.ImageSize = new System.Drawing.Size(32, 32);

			this.imglist1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			// 
			// imageList2
			// 
			this.imglist2.TransparentColor = System.Drawing.Color.Transparent;
			this.imglist2.ImageSize = new System.Drawing.Size(16, 16);

			this.imglist2.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;

			this.Name = "SolutionSqlScriptsPanel";

			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panel4.ResumeLayout(false);

			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// Initialisation du panel
		/// </summary>
		public override bool load()
		{
			// Clears both text holders, the file name label and the list; refresh_ButtonClick
			// calls this just before launch.
			this.textBox1.Clear();
			this.scintillaEditor.Clear();
			this.label2.Text="";
			this.listView1.Items.Clear();
			// With the flag cleared, release and refresh no longer prompt before discarding text.
			this._bHasModif = false;
			return true;
		}

		/// <summary>
		/// Launch service on controlor
		/// </summary>
		public override void launch()
		{
			// Each exit path below closes this alert.
			_scopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadFile"));

			SadFsq sadfsq = new SadFsq(_serveur, _cfgConfig);
			string responseCode = sadfsq.connect();
			// On a failed connection the list is left untouched and only the error is shown.
			if(responseCode != AdxServeur.CST_RESPONSE_OK)
			{
                _scopePane.Console.FastDialog.closeAlert();
                _scopePane.Console.StatusText = _txtHelper.getText("errCanConnect");
                MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" 
                    + responseCode,
                    _txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			else
			{
				_scopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadFiles"));

				// The editor and the current file are reset before listing, so a failed listing
				// leaves no file open and _strFile empty.
				this.textBox1.Text="";
				this.scintillaEditor.Text="";
				this.textBox1.Enabled=false;
				this._bHasModif = false;
				this._strFile="";
				// This BeginUpdate is matched by the EndUpdate after the listing, whether or not
				// the listing succeeded.
				this.listView1.BeginUpdate();
				this.listView1.Items.Clear();
				StringReader strreader;
				string mess="";
				string stderr ="";
				string strLine;
				string strFile;
				string[] strExtension;
				ListViewItem item;
				string sep;

                #region CODE_LISTE_FICHIERS
				//récupérer la liste des fichiers
                if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
                {
                    // ls -F adds a type marker to each name ("/" for directories, "*" for
                    // executables, "@" for links, "|" for FIFOs), and grep -v drops every line
                    // containing "/", which removes the directories. The command runs in
                    // sadfsq.StrAdxDir.
                    responseCode = sadfsq.runUnixCmd("ls -F " + QuoteUnixArgument(_strDirectory) + "| grep -v \"/\"", out stderr, out mess, sadfsq.StrAdxDir);
                    sep = "/";
                }
                else
                {
                    // /A:-D leaves out directories and /B prints bare names, one per line.
                    responseCode = sadfsq.runDosCmd("dir /A:-D /B " + QuoteDosArgument(_strDirectory), out stderr, out mess, sadfsq.StrAdxDir);
                    sep="\\";
                }

				// The listing counts as failed when the response is not OK or when the second
				// output value (mess) holds any text; the list then stays empty.
				if(responseCode != AdxServeur.CST_RESPONSE_OK || mess != "")
				{
					_scopePane.Console.FastDialog.closeAlert();
					_scopePane.Console.StatusText = _txtHelper.getText("errLoadFolders");
					MessageBox.Show(_txtHelper.getText("errLoadFolders") + "\r\n" 
									+ responseCode + "\r\n"
									+ mess,
									_txtHelper.getText("msgLoadFiles"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				else
				{
					// The file names are read from the first output value of the command, stderr.
					strreader = new StringReader(stderr);
					//now we split the listing into lines
					while((strLine=strreader.ReadLine())!=null)
					{
						// Strips the ls -F markers from the end of each name; for example
						// "run.sh*" becomes "run.sh" and "link@" becomes "link".
						strFile=strLine.Trim().TrimEnd('*').TrimEnd('@');
						// Names still ending in "|" are FIFOs from ls -F and are skipped.
						if(!strFile.EndsWith("|"))
						{
							// The extension is the part after the last dot, compared in upper
							// case. For example, "backup.tar.sql" gives "SQL" and icon 2. A name
							// with no dot is compared as a whole and usually falls to the default
							// icon.
							strExtension=strFile.Split('.');
							switch (strExtension[strExtension.Length-1].ToUpper())
							{
								case "SH":
									item = new ListViewItem(strFile, 0);
									break;
								case "ORA":
									item = new ListViewItem(strFile, 6);
									break;
								case "REG":
									item = new ListViewItem(strFile, 7);
									break;
								case "SQL":
									item = new ListViewItem(strFile, 2);
									break;
								// CMD and BAT share icon 3.
								case "CMD":
									item = new ListViewItem(strFile, 3);
									break;
								case "BAT":
									item = new ListViewItem(strFile, 3);
									break;
								case "LOG":
									item = new ListViewItem(strFile, 4);
									break;
								case "TRA":
									item = new ListViewItem(strFile, 5);
									break;
								// Any other extension gets the txt icon, index 1.
								default:
									item = new ListViewItem(strFile, 1);
									break;
							}
														
							// The full path is built with the platform separator; for example
							// "/data/scripts" + "/" + "a.sql" gives "/data/scripts/a.sql".
							item.Tag = this._strDirectory + sep + strFile;
							this.listView1.Items.Add(item);
						}
					}							
				}
                #endregion CODE_LISTE_FICHIERS
                // Sorts ascending by item text, as set by the Sorting property.
                this.listView1.Sort();
				this.listView1.EndUpdate();

				((AdxServeur) sadfsq).close();				
				_scopePane.Console.FastDialog.closeAlert();				
			}
		}

		/// <summary>
		/// Protège un argument pour une commande shell Unix
		/// </summary>
		private static string QuoteUnixArgument(string argument)
		{
			// Wraps the value in single quotes and turns each embedded quote into '\'' (close the
			// quote, add an escaped quote, reopen it). For example, it's becomes 'it'\''s'. A null
			// value gives ''.
			return "'" + (argument ?? string.Empty).Replace("'", "'\\''") + "'";
		}

		/// <summary>
		/// Protège un argument pour une commande DOS
		/// </summary>
		private static string QuoteDosArgument(string argument)
		{
			// Removes every double quote and then wraps the value in double quotes; for example
			// C:\a"b becomes "C:\ab". A null value gives "".
			return "\"" + (argument ?? string.Empty).Replace("\"", string.Empty) + "\"";
		}

		/// <summary>
		/// Clean up memory on hide
		/// </summary>
		/// <returns></returns>
		public override bool release()
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			}	
            // Returns false when the user does not answer Yes to discarding unsaved changes, and
            // true otherwise.
            if (_bHasModif == true)
            {
                DialogResult showResult = MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (showResult != DialogResult.Yes)
                {
                    return false;
                }
            }
            return true;
		}

		/// <summary>
		/// build actions menu
		/// </summary>
		protected override void constructActionMenu()
		{
			// The menu and the toolbar build matching Save and Refresh entries wired to the same
			// handlers.
			CMenuEntry SAVE = new CMenuEntry(_txtHelper.getText("btnSave"), (System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "save16.ico", _cfgConfig));
			SAVE.Clicked+=new EventHandler(ClickMnuSave);

			CMenuEntry separator1 = new CMenuEntry();
			separator1.Separator = true;

			CMenuEntry REFRESH = new CMenuEntry(_txtHelper.getText("btnRefresh"), (System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig));
			REFRESH.Clicked+=new EventHandler(refresh_ButtonClick);

			CMenuEntry separator2 = new CMenuEntry();
			separator2.Separator = true;

			CMenuEntry HELP = new CMenuEntry(this._txtHelper.getText("btnHelp"), (System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpClick));

			// The array order sets the display order: Save, separator, Refresh, Help.
			_actionMenu = new CMenuEntry[]{SAVE, separator1, REFRESH, HELP};
		}

		/// <summary>
		/// constructor of toolbar
		/// </summary>
		protected override void contructActionToolBar()
		{
			CToolBarButton SAVE = new CToolBarButton((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "save16.ico", _cfgConfig));
			SAVE.Clicked+=new EventHandler(ClickMnuSave);
			SAVE.ToolTipText = _txtHelper.getText("tipSave");
			SAVE.Text = this._txtHelper.getText("btnSave");

			CToolBarButton separator1 = new CToolBarButton();
			separator1.Separator = true;

			CToolBarButton REFRESH = new CToolBarButton((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig));
			REFRESH.ToolTipText = _txtHelper.getText("tipRefreshSolution");
			REFRESH.Clicked+=new EventHandler(refresh_ButtonClick);

			CToolBarButton separator2 = new CToolBarButton();
			separator2.Separator = true;

			CToolBarButton HELP = new CToolBarButton((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(HelpClick));
			HELP.ToolTipText = _txtHelper.getText("tipHelp");

			// Same order as the action menu: Save, separator, Refresh, Help.
			_actionToolBar = new CToolBarButton[]{SAVE, separator1, REFRESH, HELP};
		}

		/// <summary>
		/// reférence du type d'écran courant
		/// </summary>
		protected CommonScreenType ScreenType
		{
			// A fixed value that identifies this panel type.
			get{return CommonScreenType.DIRECTORYFILEVIEWER;}
		}


		/// <summary>
		/// Evènement click sur bouton refresh
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected override void refresh_ButtonClick(object sender, EventArgs e)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			}	

			// With unsaved changes, the refresh happens only on Yes, and the edits are discarded
			// because load clears them.
			if(this._bHasModif == true)
			{
				DialogResult showResult = MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
				if(showResult == DialogResult.Yes)
				{
					// load must run first so that launch starts from an empty list and a cleared
					// flag.
					this.load();
					this.launch();		
				}
                else
                {
                    return ;
                }
			}
			else
			{
				this.load();
				this.launch();				
			}
		}


		/// <summary>
		/// Affichage de l'aide
		/// </summary>
		protected virtual void HelpClick(object sender, EventArgs e)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			}	
			// If the help resource cannot be obtained, nothing is shown.
			HelpObject help=(HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "OBDELIX_Help_Install.chm", this._cfgConfig);// Open the help file
			if(help!=null)
			{
				// Always opens the same topic, whatever file is displayed.
				help.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/INDEX.htm");
			}
		}

		/// <summary>
		/// charge le fichier sélectionné dans l'éditeur
		/// </summary>
		/// <param name="pstrFile">string : chemin du fichier sur le serveur</param>
		private void loadFile(string pstrFile)
		{
			// The alert is closed at the end of the method on every path.
			_scopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadFile"));

			SadFsq sadfsq = new SadFsq(_serveur, _cfgConfig);
			string responseCode = sadfsq.connect();
			if(responseCode != AdxServeur.CST_RESPONSE_OK)
			{
                _scopePane.Console.FastDialog.closeAlert();
                _scopePane.Console.StatusText = _txtHelper.getText("errCanConnect");
                MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n"
                    + responseCode,
                    _txtHelper.getText("msgLoadFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			else
			{
				string content;

                // The temporary name is the temp directory, Config.PLATFORMSEP, a random
                // non-negative integer and ".dat"; for example 12345 gives "<temp><sep>12345.dat".
                string tempFile = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP +
                                  Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".dat";
				// Downloads the remote file into the temporary file.
				responseCode = sadfsq.getFile(pstrFile, tempFile);
				if(responseCode == AdxServeur.CST_RESPONSE_OK)
				{
					try
					{
                        // The reader is closed in the finally block so that the temporary file can
                        // be deleted afterwards.
                        StreamReader txtReader = new StreamReader(tempFile);
                        try
                        {
                            content = txtReader.ReadToEnd();

                            // A new editor instance replaces the field. The designer settings and
                            // key handlers are applied to it again, because nothing carries over
                            // from the old instance.
                            this.scintillaEditor = new Scintilla.ScintillaControl(RessourceHelper.getSciLexerDllPath(_cfgConfig));
                            this.scintillaEditor.Configuration = null;
                            this.scintillaEditor.ConfigurationLanguage = null;
                            this.scintillaEditor.Dock = DockStyle.Fill;
                            this.scintillaEditor.LegacyConfiguration = null;
                            this.scintillaEditor.Location = new System.Drawing.Point(0, 24);
                            this.scintillaEditor.Name = "scintillaEditor";
                            this.scintillaEditor.Size = new System.Drawing.Size(776, 493);
                            this.scintillaEditor.SmartIndentingEnabled = false;
                            this.scintillaEditor.KeyPress += new KeyPressEventHandler(textBox1_Keypress);
                            this.scintillaEditor.KeyDown += new KeyEventHandler(textBox1_KeyDown);
                            this.scintillaEditor.TabIndex = 1;

                            // global.properties is read again on every load, and properties and
                            // scintillaConfig are replaced when it exists.
                            FileInfo fAssemblyPath = new FileInfo(Application.ExecutablePath);
                            FileInfo globalPropertiesPath =
                                new FileInfo(fAssemblyPath.Directory.FullName +
                                             @"\resources\SCi\Configuration\global.properties");

                            if (globalPropertiesPath.Exists)
                            {
                                this.properties = new Scintilla.Configuration.SciTE.SciTEProperties();
                                this.properties.Load(globalPropertiesPath);
                                this.scintillaConfig = new Scintilla.Configuration.ScintillaConfig(properties);
                            }

                            this.scintillaEditor.SmartIndentingEnabled = true;
                            this.scintillaEditor.Configuration = this.scintillaConfig;

                            // The print document is rebuilt so that it wraps the new editor, not
                            // the discarded one.
                            this.printDocument = new Scintilla.Printing.PrintDocument(this.scintillaEditor);
                            this.printDocument.DefaultPageSettings = this.pageSettings =
                                new Scintilla.Printing.PageSettings();

                            // panel4 is refilled in the same order as in InitializeComponent, so
                            // label4 docks at the top and the new editor fills the rest.
                            panel4.SuspendLayout();
                            panel4.Controls.Clear();
                            panel4.Controls.Add(this.scintillaEditor);
                            panel4.Controls.Add(this.label4);
                            panel4.ResumeLayout(true);

                            // Normalises line endings to CRLF. Every CRLF becomes LF, each
                            // remaining CR becomes LF, then each LF becomes CRLF.
                            // For example, "a\r\nb" becomes "a\nb", then "a\r\nb".
                            this.textBox1.Text = content.Replace("\r\n", "\n").Replace("\r", "\n").Replace("\n", "\r\n");
                            // The editor gets the same CRLF text. Saving to a Unix server turns it
                            // back into LF, and saving to a Windows server keeps CRLF.
                            this.scintillaEditor.Text =
                                    content.Replace("\r\n", "\n").Replace("\r", "\n").Replace("\n", "\r\n");

                            // These are set only after the text has loaded; if reading throws
                            // earlier, _strFile keeps its previous value.
                            this.textBox1.Enabled = true;
                            this._strFile = pstrFile;

                            string extension = null;

                            // A path starting with "/" is split on "/", any other on "\"; for
                            // example "/data/a.sql" gives "a.sql" and "C:\dir\b.bat" gives
                            // "b.bat".
                            if (pstrFile.StartsWith("/"))
                            {
                                this._strFilename = pstrFile.Substring(pstrFile.LastIndexOf("/") + 1);
                            }
                            else
                            {
                                this._strFilename = pstrFile.Substring(pstrFile.LastIndexOf("\\") + 1);
                            }

                            // Shows the name without "*", marking the file as unmodified.
                            this.label2.Text = this._strFilename;

                            // A dot must exist and not be the first character. For example
                            // "a.b.SQL" gives "sql", while ".profile" gets no language.
                            if (this._strFilename.IndexOf(".") > 0)
                            {
                                extension = this._strFilename.Substring(this._strFilename.LastIndexOf(".") + 1)
                                    .ToLower();
                                // properties maps the extension to a lexer language; when none
                                // matches, the language set earlier (null) is kept.
                                string language = this.properties.GetLanguageFromExtension(extension);
                                if (language != null)
                                {
                                    scintillaEditor.ConfigurationLanguage = language;
                                }
                            }
                        }
                        finally
                        {
                            // Closes the reader even when reading or editor setup throws.
                            txtReader.Close();
                        }
					}
					catch(Exception e)
					{
                        // A failure while reading or building the editor is reported and ends the
                        // load, but the temporary file is still deleted below.
                        _scopePane.Console.FastDialog.closeAlert();
                        _scopePane.Console.StatusText = _txtHelper.getText("errLoadFile");
                        MessageBox.Show(_txtHelper.getText("errLoadFile") + "\r\n"
                            + e.Message,
                            _txtHelper.getText("msgLoadFile"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
					}

					// A delete failure is only logged, so a successful load is not reported as an
					// error.
					try
					{
						File.Delete(tempFile);
					}
					catch(Exception e)
					{
						this._cfgConfig.MODULETRACE.error(e);
					}
				}
				else
				{
					// A failed download leaves the editor and _strFile as they were.
					_scopePane.Console.FastDialog.closeAlert();
					_scopePane.Console.StatusText = _txtHelper.getText("errLoadFile");
					MessageBox.Show(_txtHelper.getText("errLoadFile") + "\r\n" 
								+ pstrFile + "\r\n" 
								+ responseCode, 
								_txtHelper.getText("msgLoadFile"), MessageBoxButtons.OK, MessageBoxIcon.Hand);	
				}
			}

			((AdxServeur) sadfsq).close();			
			// The connection is closed and the alert dismissed on every path, including a failed
			// connect.
			_scopePane.Console.FastDialog.closeAlert();			
		}

		/// <summary>
		/// Gestion click sur bouton save
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		public void ClickMnuSave(object sender, EventArgs e)
		{
			// The alert shown here is closed at the end of the method.
			_scopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgSaveFile"));

			SadFsq sadfsq = new SadFsq(_serveur, _cfgConfig);
			string responseCode = sadfsq.connect();
			if(responseCode != AdxServeur.CST_RESPONSE_OK)
			{
				_scopePane.Console.FastDialog.closeAlert();
				_scopePane.Console.StatusText = _txtHelper.getText("errCanConnect");
				MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n"
					+ responseCode, 
					_txtHelper.getText("msgLoadScriptFile"), MessageBoxButtons.OK, MessageBoxIcon.Hand);	
			}
			else
			{
				// On a Unix server each CRLF becomes LF before upload; for example "a\r\nb" is
				// sent as "a\nb".
				if(sadfsq.PlateForm == ConfigCST.CST_UNIX)
				{
					// Writes to _strFile, which is an empty string until a file has loaded after
					// launch.
					responseCode = sadfsq.putFile(this._strFile, this.scintillaEditor.Text.Replace("\r\n", "\n"));
				}
				else
				{
					responseCode = sadfsq.putFile(this._strFile, this.scintillaEditor.Text);
				}
				// Only a successful upload removes the "*" and clears the modified flag.
				if(responseCode == AdxServeur.CST_RESPONSE_OK)
				{
					this.label2.Text = this._strFilename;
					this._bHasModif = false;
				}
				else
				{
					// On failure the flag and the "*" stay, so the user is still asked before
					// changes are discarded.
					_scopePane.Console.FastDialog.closeAlert();
					_scopePane.Console.StatusText = _txtHelper.getText("errLoadFile");
					MessageBox.Show(_txtHelper.getText("errLoadFile") + "\r\n" 
									+ this._strFile + "\r\n" 
									+ responseCode, 
									_txtHelper.getText("msgLoadScriptFile"),
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Hand);	
				}
			}
			((AdxServeur) sadfsq).close();			
			_scopePane.Console.FastDialog.closeAlert();			
		}

		/// <summary>
		/// marque le fichier courant comme modifié
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected virtual void textBox1_Keypress(object sender, KeyPressEventArgs e)
		{
			// KeyPress fires only for character keys, so arrow keys do not mark the file. The "*"
			// is added once; for example "a.sql" becomes "a.sql*".
			this._bHasModif = true;
			if(!this.label2.Text.EndsWith("*"))
			{
				this.label2.Text = this._strFilename + "*";
			}
		}

		/// <summary>
		/// Calls the key-press handler with null event arguments, which that handler never reads.
		/// </summary>
		protected virtual void textBox1_KeyDown(object sender, KeyEventArgs e)
		{
			// The Delete key changes the text without raising a key press.
			if (e.KeyCode == Keys.Delete)
			{
				textBox1_Keypress(sender, null);
			}
		}

		/// <summary>
		/// Gestion click sur item de liste
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected virtual void listview_SelectedIndexChange(object sender, EventArgs e)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			}	
			try
			{
				// The event also fires when the selection is cleared. SelectedItems[0] then throws
				// and the empty catch ignores it, and exceptions from loadFile are swallowed the
				// same way.
				string strFile = (string)this.listView1.SelectedItems[0].Tag;
				// If the user answers No, the editor keeps the old file and _strFile still points
				// to it, so Save writes to that file even though the list selection has moved.
				if(this._bHasModif == true)
				{
					DialogResult showResult = MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
					if(showResult == DialogResult.Yes)
					{
						// The flag is cleared before loading because loadFile does not reset it;
						// if the load fails, it stays cleared.
						this._bHasModif = false;
						this.loadFile(strFile);
					}
				}
				else
				{
					this.loadFile(strFile);
				}
			}
			catch
			{}
		}
	}
}
