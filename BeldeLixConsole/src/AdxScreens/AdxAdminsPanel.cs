/*
 * Shows the configured AdxAdmin servers in a list and checks each one in the background for its
 * state, install path, platform and, in debug mode, version. Rows are built from ServeurProvider's
 * cached server list. launch() then wraps one ItemUpdater per row in a thread that it creates but
 * does not start, and queues it. The allThreadsLauncher thread, started by the constructor,
 * dequeues those threads and starts them while a shared counter stays within a cap. Each
 * ItemUpdater queries its server off the UI thread and copies its results back into the row
 * through ListView.Invoke. Menu edits, deletions and rechecks change the rows directly and set a
 * modified flag, and they reach the server file only when saveAdxAdminsAccounts runs.
 */
using System;
using System.Threading;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;

using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.CommonControls;

using BeldeLix.Console.Components;

namespace BeldeLix.Console.AdxScreens
{
	/// <summary>
	/// Implements IModuleResultPane by returning itself as ResultPane and by building new menu and
	/// toolbar entries each time they are requested.
	/// </summary>
	public class AdxAdminsPanel :   System.Windows.Forms.UserControl,
                                    BeldeLix.Console.Modules.IModuleResultPane
	{
        /// <summary>
        /// The launcher waits while nbThreads is greater than this value. With 5 it still starts a
        /// thread at a count of 5, so queued checks alone can bring the count to 6. Threads started
        /// by CheckItem are counted but never wait for this cap.
        /// </summary>
        public const int CST_MAX_THREADS = 5;

        /// <summary>
        /// Every resource, text and server call takes this configuration. Only the two-argument
        /// constructor sets it; the parameterless one builds no list.
        /// </summary>
        private Config              _cfgConfig  = null;
        private IConsole            _Console    = null;
        /// <summary>
        /// Set by every edit, deletion or credential change. Cleared by load() and
        /// saveAdxAdminsAccounts. cancelChangesReload and release ask for confirmation only while
        /// it is true.
        /// </summary>
        private bool                _hasModif   = false;
        
	private System.ComponentModel.Container components;
        private System.Windows.Forms.Panel panelTitre;
        private System.Windows.Forms.Panel panelBas;
        private System.Windows.Forms.ListView tblAdxAdmins;

        /// <summary>
        /// loadAdxAdminsEnd updates the console only while this is false.
        /// </summary>
        private bool                _isReleased = false;
        /// <summary>
        /// Synchronized wrappers, because launch() and release() fill and clear them on the UI
        /// thread while the launcher thread dequeues. Only the queue drives the launcher; the list
        /// and table are filled and cleared together with it.
        /// </summary>
        private ArrayList           _listThreads= ArrayList.Synchronized(new ArrayList());
        private Hashtable           _tblThreads = Hashtable.Synchronized(new Hashtable());
        private Queue               _queuThreads= Queue.Synchronized(new Queue());
        /// <summary>
        /// Number of update threads counted as running. It is raised when a thread is started and
        /// lowered by ItemUpdater.update when that thread finishes, from several threads.
        /// </summary>
        private int                 _nbthreads  = 0;
        private Thread              thLauncher  = null;
        /// <summary>
        /// The setter clamps at zero, so a decrement that arrives when the count is already 0
        /// leaves 0 rather than -1.
        /// </summary>
        public int nbThreads
        {
            get { return _nbthreads;}
            set { _nbthreads = value; if (_nbthreads < 0) _nbthreads = 0; }
        }

        #region Constructor
		/// <summary>
		/// Creates only the component container. The working panel comes from the two-argument
		/// overload, which chains here first.
		/// </summary>
		public AdxAdminsPanel()
		{
			InitializeComponent();
		}
    /// <summary>
    /// Builds the title strip, bottom strip and server list, then starts the launcher thread. No
    /// rows exist until launch() or loadAdxAdmins runs.
    /// </summary>
    public AdxAdminsPanel(IConsole pConsole, Config pConfig) : this()
		{
			_cfgConfig = pConfig;
			_Console = pConsole;
            IText txt = RessourceHelper.getText(_cfgConfig);
			
            // Title part
            panelTitre = new Panel();
            panelTitre.Dock = DockStyle.Top;
            panelTitre.Height = 64;
            panelTitre.BorderStyle = BorderStyle.None;
            panelTitre.BackColor    = SystemColors.ControlDark;

            // Bottom part
            panelBas = new Panel();
            panelBas.Dock = DockStyle.Bottom;
            panelBas.Height = 48;
            panelBas.BorderStyle = BorderStyle.None;
            panelBas.BackColor    = SystemColors.ControlDark;
						
            // Four status icons, in this order. Rows show index 0 while a check is pending, and
            // ItemUpdater picks the others by casting StatusImage values to int, so the position
            // of each Add is what those values index.
            ImageList smallImgList = new ImageList();
            smallImgList.ColorDepth = ColorDepth.Depth32Bit;
            smallImgList.ImageSize = new Size(16, 16);
            smallImgList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverocc32.ico", _cfgConfig));
            smallImgList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverok32.ico", _cfgConfig));
            smallImgList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverko32.ico", _cfgConfig));
            smallImgList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverwarn32.ico", _cfgConfig));

            tblAdxAdmins = new ListView();
            tblAdxAdmins.View = View.Details;
            tblAdxAdmins.GridLines = true;
            tblAdxAdmins.MultiSelect = false;
            tblAdxAdmins.FullRowSelect = true;
            tblAdxAdmins.Scrollable = true;
						tblAdxAdmins.Font = new Font(FontFamily.GenericSerif, 10);
						tblAdxAdmins.AutoArrange = true;
						tblAdxAdmins.Sorting = SortOrder.Ascending;

						// The column order fixes the sub-item indexes used throughout: 0 host, 1
						// port, 2 user, 3 password, 4 state, 5 path, 6 platform, 7 version.
						tblAdxAdmins.Columns.Add(txt.getText("hdrServer")   , 150, HorizontalAlignment.Left);
            tblAdxAdmins.Columns.Add(txt.getText("hdrPort")     , 150, HorizontalAlignment.Left);
            tblAdxAdmins.Columns.Add(txt.getText("hdrUser")     , 150, HorizontalAlignment.Left);
            tblAdxAdmins.Columns.Add(txt.getText("hdrPwd")      , 150, HorizontalAlignment.Left);
            tblAdxAdmins.Columns.Add(txt.getText("hdrState")    , 150, HorizontalAlignment.Left);
            tblAdxAdmins.Columns.Add(txt.getText("hdrPath")     , 150, HorizontalAlignment.Left);
            tblAdxAdmins.Columns.Add(txt.getText("hdrPlatform") , 150, HorizontalAlignment.Left);
            // The version column exists only in debug mode. Rows always carry eight sub-items, so
            // writing SubItems[7] never fails, and ItemUpdater fills it only under the same flag.
            if (_cfgConfig.BDEBUG) tblAdxAdmins.Columns.Add(txt.getText("hdrVersion"), 150, HorizontalAlignment.Left);

            tblAdxAdmins.Dock = DockStyle.Fill;
            tblAdxAdmins.SmallImageList = smallImgList;
						tblAdxAdmins.SelectedIndexChanged += new EventHandler(tblAdxAdmins_SelectedIndexChanged);
						tblAdxAdmins.Font = new Font(FontFamily.GenericSerif, 10);

						// The fill control is added first. Docking lays out the last-added
						// controls first, so the title and bottom panels take their strips and the
						// list fills what remains.
						Controls.Add(tblAdxAdmins);
						Controls.Add(panelBas);
						Controls.Add(panelTitre);

						PictureBox picBox = new PictureBox();
            picBox.Size = new Size(32, 32);
            picBox.Location = new Point(16, 16);
						picBox.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "adxadmin32.ico", _cfgConfig)).ToBitmap();

            Label lblTitle = new Label();
            lblTitle.FlatStyle = FlatStyle.System;
            lblTitle.Location = new Point(60, 20);
            lblTitle.Width = 350;
            lblTitle.Text = txt.getText("titAdxAdmin");
            lblTitle.ForeColor = Color.White;
            lblTitle.Font = new Font("Tahoma",14.25F);

            panelTitre.Controls.Add(picBox);
            panelTitre.Controls.Add(lblTitle);
						
            this.Dock = DockStyle.Fill;

            // The launcher starts here with an empty queue and polls it once a second; it starts
            // no check until launch() enqueues threads. As a background thread it does not keep
            // the process alive.
            allThreadsLauncher tAllThreadsLauncher = new allThreadsLauncher(this, _queuThreads, _cfgConfig);
            thLauncher = new Thread(new ThreadStart(tAllThreadsLauncher.launch));

						thLauncher.IsBackground = true;
            thLauncher.Start();
		}
		#endregion

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}

		#region Menu and menu actions
        /// <summary>
        /// The context menu is rebuilt on each selection change and removed when nothing is
        /// selected, so a right-click with no selection shows no menu.
        /// </summary>
        private void tblAdxAdmins_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (tblAdxAdmins.SelectedItems.Count > 0)
            {
                tblAdxAdmins.ContextMenu = getMenuContext();
            }
            else tblAdxAdmins.ContextMenu = null;
        }

        private void btSave_Click(object sender, EventArgs e)
        {
            saveAdxAdminsAccounts();
        }

        /// <summary>
        /// Builds a new menu on each call. Every entry acts on the first selected row; MultiSelect
        /// is off, so that is the only one.
        /// </summary>
        public ContextMenu getMenuContext()
        {
            IText txt = RessourceHelper.getText(_cfgConfig);

            RichMenuItem mnuEditSelected = new RichMenuItem(txt.getText("mnuEditSelected"), new EventHandler(this.ClickMnuEditSelected));
            RichMenuItem mnuSep1 = new RichMenuItem("-");
            RichMenuItem mnuDelSelected = new RichMenuItem(txt.getText("mnuDelSeleted"), new EventHandler(this.ClickMnuDelSeleted));
            RichMenuItem mnuDelSelectedUser = new RichMenuItem(txt.getText("mnuDelSeletedUser"), new EventHandler(this.ClickMnuDelSeletedUser));
            RichMenuItem mnuDelSelectedPassword = new RichMenuItem(txt.getText("mnuDelSelectedPassword"), new EventHandler(this.ClickMnuDelSelectedPassword));
            RichMenuItem mnuSep2 = new RichMenuItem("-");
            RichMenuItem mnuRefreshSelected = new RichMenuItem(txt.getText("mnuActualiser"), new EventHandler(this.ClickMnuRefreshSelected));
            RichMenuItem mnuCancelSelected = new RichMenuItem(txt.getText("mnuCancelSelected"), new EventHandler(this.ClickMnuCancelSelected));

            ContextMenu menu = new ContextMenu(new MenuItem[] { mnuEditSelected,
                                                                mnuSep1,
                                                                mnuDelSelected,
                                                                mnuDelSelectedUser,
                                                                mnuDelSelectedPassword,
                                                                mnuSep2,
                                                                mnuRefreshSelected,
                                                                mnuCancelSelected       });
            return menu;
        }

        /// <summary>
        /// The bulk deletions act on every row and the selected-row entries act on the first
        /// selected row. Refresh, Cancel and Save map to reload, cancelChangesReload and
        /// saveAdxAdminsAccounts.
        /// </summary>
        public IMenuEntry[] getActionMenu()
        {
            IText txt = RessourceHelper.getText(_cfgConfig);

            CMenuEntry mnuEditSelected = new CMenuEntry(txt.getText("mnuEditSelected"), new EventHandler(this.ClickMnuEditSelected));
            CMenuEntry mnuSep1 = new CMenuEntry();
            CMenuEntry mnuDelAll = new CMenuEntry(txt.getText("mnuDelAll"), new EventHandler(this.ClickMnuDelAll));
            CMenuEntry mnuDelAllUsers = new CMenuEntry(txt.getText("mnuDelAllUsers"), new EventHandler(this.ClickMnuDelAllUsers));
            CMenuEntry mnuDelAllPasswords = new CMenuEntry(txt.getText("mnuDelAllPasswords"), new EventHandler(this.ClickMnuDelAllPasswords));
            CMenuEntry mnuSep2 = new CMenuEntry();
            CMenuEntry mnuDelSelected = new CMenuEntry(txt.getText("mnuDelSeleted"), new EventHandler(this.ClickMnuDelSeleted));
            CMenuEntry mnuDelSelectedUser = new CMenuEntry(txt.getText("mnuDelSeletedUser"), new EventHandler(this.ClickMnuDelSeletedUser));
            CMenuEntry mnuDelSelectedPassword = new CMenuEntry(txt.getText("mnuDelSelectedPassword"), new EventHandler(this.ClickMnuDelSelectedPassword));
            CMenuEntry mnuSep3 = new CMenuEntry();
            CMenuEntry mnuRefresh = new CMenuEntry(txt.getText("mnuActualiser"),
                                                    (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
                                                    new EventHandler(ClickMnuRefresh));
            CMenuEntry mnuCancel = new CMenuEntry(  txt.getText("mnuCancel"),
                                                    (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "exit16.ico", _cfgConfig),
                                                    new EventHandler(ClickMnuCancel));
            CMenuEntry mnuSave = new CMenuEntry(txt.getText("mnuSave"),
                                                (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "save16.ico", _cfgConfig),
                                                new EventHandler(ClickMnuSave));
            
            CMenuEntry mnuImport = new CMenuEntry(  txt.getText("mnuOpenAdxAdminFile"),
                                                    (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "import32.ico", _cfgConfig),
                                                    new EventHandler(ClickMnuImport));
            CMenuEntry mnuExport = new CMenuEntry(  txt.getText("mnuSaveAdxAdminFile"),
                                                    (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "export32.ico", _cfgConfig),
                                                    new EventHandler(ClickMnuExport));

            // The chained assignment marks all three empty entries as separators.
            mnuSep1.Separator = mnuSep2.Separator = mnuSep3.Separator = true;

            IMenuEntry[] menu = new IMenuEntry[] {  mnuEditSelected,
                                                    mnuSep1,
                                                    mnuDelAll,
                                                    mnuDelAllUsers,
                                                    mnuDelAllPasswords,
                                                    mnuSep2,
                                                    mnuDelSelected,
                                                    mnuDelSelectedUser,
                                                    mnuDelSelectedPassword,
                                                    mnuSep3,
                                                    mnuRefresh,
                                                    mnuCancel,
                                                    mnuSave
                                                 };
            return menu;
        }
        
        /// <summary>
        /// Builds new buttons on each call: import, export, save and refresh, with separators
        /// between them.
        /// </summary>
        public IToolBarButton[] getActionToolBar()
        {
            IText txt = RessourceHelper.getText(_cfgConfig);
            
            CToolBarButton tbImport = new CToolBarButton((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "import32.ico", _cfgConfig), new EventHandler(ClickMnuImport));
            tbImport.ToolTipText = txt.getText("tipImpAdxAdmin");
            tbImport.Text = txt.getText("btnImpAdxAdmin");
            CToolBarButton tbExport = new CToolBarButton((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "export32.ico", _cfgConfig), new EventHandler(ClickMnuExport));
            tbExport.ToolTipText = txt.getText("tipExpAdxAdmin");
            tbExport.Text = txt.getText("btnExpAdxAdmin");
            CToolBarButton tbSep1 = new CToolBarButton();
            tbSep1.Separator = true;
            CToolBarButton tbSep2 = new CToolBarButton();
            tbSep2.Separator = true;

            CToolBarButton tbSave = new CToolBarButton((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "save16.ico", _cfgConfig), new EventHandler(ClickMnuSave));
            tbSave.Text = txt.getText("btnSave");
            CToolBarButton tbCancel = new CToolBarButton((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "exit16.ico", _cfgConfig), new EventHandler(ClickMnuCancel));
            tbCancel.Text = txt.getText("btnExit");
            CToolBarButton tbRefresh = new CToolBarButton((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(ClickMnuRefresh));

            IToolBarButton[] bt = new IToolBarButton[] {    tbImport,
                                                            tbExport,
                                                            tbSep1,
                                                            tbSave,
                                                            tbSep2,
                                                            tbRefresh
                                                        };
            return bt;
        }

        /// <summary>
        /// When ServeurProvider.loadFile returns true, the rows are rebuilt from the provider and
        /// launch() queues a check for each row. A false result only shows the failure message and
        /// leaves the rows as they were.
        /// </summary>
        public void ClickMnuImport(object sender, EventArgs e)
        {
            IText txt = RessourceHelper.getText(_cfgConfig);

            OpenFileDialog openFileXMLDialog = new OpenFileDialog();
            openFileXMLDialog.InitialDirectory = "c:\\" ;
            openFileXMLDialog.Filter = "xml files (*.xml)|*.xml" ;
            openFileXMLDialog.FilterIndex = 0 ;
            openFileXMLDialog.RestoreDirectory = true ;
            openFileXMLDialog.AddExtension = true;
            openFileXMLDialog.CheckPathExists = true;
            openFileXMLDialog.CheckFileExists = true;
            openFileXMLDialog.DefaultExt = ".xml";
            openFileXMLDialog.ValidateNames = true;
            openFileXMLDialog.Multiselect = false;
            if (openFileXMLDialog.ShowDialog() == DialogResult.OK)
            {
                if (ServeurProvider.loadFile(openFileXMLDialog.FileName, _cfgConfig))
                {
                    MessageBox.Show(txt.getText("msgImportSuccess"), "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    loadAdxAdmins();
                    launch();
                }
                else MessageBox.Show(txt.getText("msgImportFailure"), "", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Shows a success or failure message depending on the bool that ServeurProvider.saveFile
        /// returns for the chosen path. A cancelled dialog does nothing.
        /// </summary>
        public void ClickMnuExport(object sender, EventArgs e)
        {
            IText txt = RessourceHelper.getText(_cfgConfig);

            SaveFileDialog saveFileXMLDialog = new SaveFileDialog();
            saveFileXMLDialog.OverwritePrompt = true;
            saveFileXMLDialog.AddExtension = true;
            saveFileXMLDialog.CheckPathExists = true;
            saveFileXMLDialog.CreatePrompt = true;
            saveFileXMLDialog.DefaultExt = ".xml";
            saveFileXMLDialog.ValidateNames = true;
            saveFileXMLDialog.Filter = "xml files (*.xml)|*.xml" ;
            saveFileXMLDialog.FilterIndex = 0 ;
            saveFileXMLDialog.RestoreDirectory = true ;

            if (saveFileXMLDialog.ShowDialog() == DialogResult.OK)
            {
                if (ServeurProvider.saveFile(saveFileXMLDialog.FileName, _cfgConfig))
                {
                    MessageBox.Show(txt.getText("msgExportSuccess"), "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                else MessageBox.Show(txt.getText("msgExportFailure"), "", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Rechecks the selected row at once through CheckItem, outside the launcher's queue and
        /// cap.
        /// </summary>
        public void ClickMnuRefreshSelected(object sender, EventArgs e)
        {
            if (tblAdxAdmins.SelectedItems.Count > 0)
            {
                CheckItem(tblAdxAdmins.SelectedItems[0]);
            }
        }

        /// <summary>
        /// Reloads without asking, so unsaved edits in the rows are replaced by the provider's
        /// cached list.
        /// </summary>
        public void ClickMnuRefresh(object sender, EventArgs e)
        {
            reload();
        }

        public void ClickMnuEditSelected(object sender, EventArgs e)
        {
            if (tblAdxAdmins.SelectedItems.Count > 0)
            {
                editItem(tblAdxAdmins.SelectedItems[0]);
            }
        }

        public void ClickMnuDelAll(object sender, EventArgs e)
        {
            dellAllitems();
        }

        /// <summary>
        /// Clears the credentials of every row. Each call starts its own recheck thread
        /// immediately, so N rows start N threads together, and none of them waits on
        /// CST_MAX_THREADS.
        /// </summary>
        public void ClickMnuDelAllUsers(object sender, EventArgs e)
        {
            foreach (ListViewItem it in tblAdxAdmins.Items)
            {
                delUserItem(it);
            }
        }
        /// <summary>
        /// Same as above but clears only passwords. Each row is still rechecked with its user and
        /// an empty password.
        /// </summary>
        public void ClickMnuDelAllPasswords(object sender, EventArgs e)
        {
            foreach (ListViewItem it in tblAdxAdmins.Items)
            {
                delPasswordItem(it);
            }
        }
        public void ClickMnuDelSeleted(object sender, EventArgs e)
        {
            if (tblAdxAdmins.SelectedItems.Count > 0)
            {
                delItem(tblAdxAdmins.SelectedItems[0]);
            }
        }

        public void ClickMnuDelSeletedUser(object sender, EventArgs e)
        {
            if (tblAdxAdmins.SelectedItems.Count > 0)
            {
                delUserItem(tblAdxAdmins.SelectedItems[0]);
            }
        }

        public void ClickMnuDelSelectedPassword(object sender, EventArgs e)
        {
            if (tblAdxAdmins.SelectedItems.Count > 0)
            {
                delPasswordItem(tblAdxAdmins.SelectedItems[0]);
            }
        }

        /// <summary>
        /// Same as Refresh, except that it asks first when there are unsaved edits.
        /// </summary>
        public void ClickMnuCancel(object sender, EventArgs e)
        {
            cancelChangesReload();
        }

        /// <summary>
        /// Restores the row from the Serveur in its Tag, which holds the values as loaded or as
        /// last saved, then rechecks it.
        /// </summary>
        public void ClickMnuCancelSelected(object sender, EventArgs e)
        {
            if (tblAdxAdmins.SelectedItems.Count > 0)
            {
                reloadItem(tblAdxAdmins.SelectedItems[0]);
            }
        }

        public void ClickMnuSave(object sender, EventArgs e)
        {
            saveAdxAdminsAccounts();
        }
		#endregion

		#region Logic
        /// <summary>
        /// Rebuilds every row's Serveur from its first four cells and stores it back in the row's
        /// Tag, so "cancel selected" later restores these saved values. Hands the whole table,
        /// keyed by host name, to ServeurProvider. Hashtable.Add throws on a repeated host name;
        /// that ends the method before saveFile runs and leaves _hasModif set.
        /// </summary>
        public void saveAdxAdminsAccounts()
        {
            // Save list in file
            Hashtable tbl = new Hashtable();
            foreach (ListViewItem lstIt in tblAdxAdmins.Items)
            {
                string sName = lstIt.SubItems[0].Text;
                string sPort = lstIt.SubItems[1].Text;
                string sUser = lstIt.SubItems[2].Text;
                string sPwd = lstIt.SubItems[3].Text;
                // Used to save on file
                Serveur srv = new Serveur(sName, sPort, sUser, sPwd,_cfgConfig);
                lstIt.Tag = srv;
                tbl.Add(sName, srv);
            }

            // Writes the table, then has the provider reload the accounts so later rebuilds of the
            // list use the saved values.
            ServeurProvider.saveFile(tbl, _cfgConfig);
            ServeurProvider.reloadAdxAccounts(_cfgConfig);
            _hasModif = false;
        }

        /// <summary>
        /// With no pending edits it reloads at once. With edits it reloads only on Yes; No keeps
        /// the rows as they are.
        /// </summary>
        public void cancelChangesReload()
        {
            if (_hasModif)
            {
                IText txt = RessourceHelper.getText(_cfgConfig);
                DialogResult result = MessageBox.Show(  txt.getText("msgCancelAsk"),
                                                        txt.getText("lblWarning"),
                                                        MessageBoxButtons.YesNo,
                                                        MessageBoxIcon.Warning,
                                                        MessageBoxDefaultButton.Button1);
                if (result == DialogResult.Yes)
                {
                    reload();
                }
            }
            else reload();
        }

        /// <summary>
        /// load() only clears the modified flag. launch() does the rebuild from the provider and
        /// queues one check per row.
        /// </summary>
        public void reload()
        {
            load();
            launch();
        }

        /// <summary>
        /// Clears the rows, all three thread collections and the count. Threads already started
        /// keep running. One whose row is gone skips its query because the row's ListView is null,
        /// but it still lowers the count, and the clamp holds that at zero.
        /// </summary>
        public void dellAllitems()
        {
            tblAdxAdmins.Items.Clear();
            _listThreads.Clear();
            _queuThreads.Clear();
            _tblThreads.Clear();
            _nbthreads = 0;
            _hasModif = true;
        }
        public void delItem(ListViewItem pItem)
        {
            tblAdxAdmins.Items.Remove(pItem);
            _hasModif = true;
        }
        /// <summary>
        /// Clearing the user makes the next check report the credentials error without contacting
        /// the server, because ItemUpdater skips the query when the user cell is empty.
        /// </summary>
        public void delUserItem(ListViewItem pItem)
        {
            pItem.ImageIndex = 0;
            pItem.SubItems[2].Text = "";
            pItem.SubItems[3].Text = "";
            _hasModif = true;
            CheckItem(pItem);
        }
        public void delPasswordItem(ListViewItem pItem)
        {
            pItem.ImageIndex = 0;
            pItem.SubItems[3].Text = "";
            _hasModif = true;
            CheckItem(pItem);
        }
        /// <summary>
        /// Expects a Serveur in Tag. Rows built by loadAdxAdmins and saveAdxAdminsAccounts always
        /// carry one.
        /// </summary>
        public void reloadItem(ListViewItem pItem)
        {
            Serveur srv = (Serveur) pItem.Tag;

            pItem.ImageIndex = 0;
            pItem.Text = srv.getHostName();
            pItem.SubItems[1].Text = srv.getPort();
            pItem.SubItems[2].Text = srv.getUser();
            pItem.SubItems[3].Text = srv.getPwd();

            CheckItem(pItem);
        }
        /// <summary>
        /// Shows the pending icon and the running text, clears path and platform, and starts the
        /// update thread immediately. The count is raised before Start so the launcher also waits
        /// for this thread. The version cell is left as it was.
        /// </summary>
        public void CheckItem(ListViewItem pItem)
        {
            pItem.ImageIndex = 0;
            IText txt = RessourceHelper.getText(_cfgConfig);
            pItem.SubItems[4].Text = txt.getText("lblRunning");
            pItem.SubItems[5].Text = "";
            pItem.SubItems[6].Text = "";
            ItemUpdater tItem = new ItemUpdater(this, pItem, _cfgConfig);
            nbThreads += 1;
            Thread thread = new Thread(new ThreadStart(tItem.update));

            thread.IsBackground = true;
            thread.Start();
        }
        /// <summary>
        /// The row values go into a new Serveur shown in AdxAccountForm. After OK the row takes
        /// port, user and password back from that Serveur, and the host cell is left unchanged.
        /// Cancel changes nothing and does not set the flag.
        /// </summary>
        public void editItem(ListViewItem pItem)
        {
            string hostName = pItem.SubItems[0].Text;
            string pport = pItem.SubItems[1].Text;
            string user = pItem.SubItems[2].Text;
            string password = pItem.SubItems[3].Text;
            
            Serveur srv = new Serveur(hostName, pport, user, password, this._cfgConfig);
            // Ask for server user and password
            AdxAccountForm frmAdxAccount = new AdxAccountForm(srv, _cfgConfig);
            DialogResult result = frmAdxAccount.ShowDialog();
            if (result == DialogResult.OK)
            {
                // Update item values
                pItem.SubItems[1].Text = srv.getPort();
                pItem.SubItems[2].Text = srv.getUser();
                pItem.SubItems[3].Text = srv.getPwd();

                _hasModif = true;
                CheckItem(pItem);
            }
        }
		#endregion

        #region IModuleResultPane Membres
        /// <summary>
        /// Reports success without reading anything; launch() builds the rows.
        /// </summary>
        public bool load()
        {
            _hasModif = false;
            return true;
        }

        public Control ResultPane
        {
            get { return this; }
        }

        /// <summary>
        /// Rebuilds the rows, then replaces the pending work. Threads still queued from an earlier
        /// launch are dropped without being started. The count is reset to 0 even if earlier
        /// threads are still running, and the clamp then holds their later decrements at zero. Each
        /// new thread is only created here; the launcher starts it.
        /// </summary>
        public void launch()
        {
            loadAdxAdmins();
            _listThreads.Clear();
            _tblThreads.Clear();
            _queuThreads.Clear();
            _nbthreads = 0;
            // foreach line
            foreach (ListViewItem item in tblAdxAdmins.Items)
            {
                // thread to get if AdxAdmin is or not started
                ItemUpdater tItem = new ItemUpdater(this, item, _cfgConfig);
                Thread thread = new Thread(new ThreadStart(tItem.update));
                thread.IsBackground = true;

                _listThreads.Add(thread);
                // The table is keyed by row. The rows were just created, so the keys are distinct.
                _tblThreads.Add(item, thread);
                _queuThreads.Enqueue(thread);
            }
        }

        /// <summary>
        /// Returns false only when there are unsaved edits and the user answers No; the queue and
        /// the launcher are then kept.
        /// </summary>
        public bool release()
        {
            bool isOk = true;
            if (_hasModif)
            {
                IText txt = RessourceHelper.getText(_cfgConfig);
                DialogResult result = MessageBox.Show(  txt.getText("msgCancelAsk"),
                                                        txt.getText("lblWarning"),
                                                        MessageBoxButtons.YesNo,
                                                        MessageBoxIcon.Warning,
                                                        MessageBoxDefaultButton.Button1);
                if (result == DialogResult.No) isOk = false;
            }
            if (isOk)
            {
                _listThreads.Clear();
                _queuThreads.Clear();
                _tblThreads.Clear();
                // 15 is above CST_MAX_THREADS, so the launcher's wait loop would keep waiting
                // rather than start a thread. The launcher is then aborted, and any exception from
                // Abort is ignored.
                _nbthreads = 15;
                try
                {
                    thLauncher.Abort();
                }
                catch { }
            }
            // Runs on both outcomes, including when release returns false.
            SadFsq.CleanUpSadfsqEngine();

            return isOk;
        }

        /// <summary>
        /// Calls getActionToolBar each time it is read, so every read returns new buttons.
        /// </summary>
        public IToolBarButton[] ActionToolBar
        {
            get {   return getActionToolBar(); }
        }

        public IMenuEntry[] ActionMenu
        {
            get { return getActionMenu(); }
        }
        #endregion

		/// <summary>
		/// Reads the cached server names, sorts them and adds one row per Serveur, showing the
		/// running text and the pending icon. The row's Tag keeps the Serveur for reloadItem and
		/// editing. BeginUpdate and EndUpdate suspend repainting while the rows are added.
		/// </summary>
		public void loadAdxAdmins()
		{
            ICollection srvNames = ServeurProvider.getCachedServerNameList(_cfgConfig);
            IText txt = RessourceHelper.getText(_cfgConfig);

			// Clean old list
			tblAdxAdmins.Items.Clear();

            // Load list of AdxAdmin servers configured
            ArrayList lstServers = new ArrayList(srvNames);
            lstServers.Sort();
            tblAdxAdmins.BeginUpdate();
            foreach(string name in lstServers)
            {
                Serveur srv = ServeurProvider.getServeur(name, _cfgConfig);
                // Always eight cells, whether or not the version column exists, so every sub-item
                // index used elsewhere is valid.
                ListViewItem item = new ListViewItem(
                                            new string[] { srv.getHostName(),
                                                           srv.getPort(),
                                                           srv.getUser(),
                                                           srv.getPwd(),
                                                           txt.getText("lblRunning"),
                                                           "",
                                                           "",
                                                           "" });
                item.ImageIndex = 0;
                item.Tag = srv;
                tblAdxAdmins.Items.Add(item);
            }
            tblAdxAdmins.EndUpdate();
            tblAdxAdmins.PerformLayout();
		}

        public void loadAdxAdminsBegin()
        {
            IText text = RessourceHelper.getText(_cfgConfig);
            _Console.StatusText = text.getText("msgLoadBegin");
		}
		/// <summary>
		/// Updates the status text and closes the console's fast alert only while _isReleased is
		/// false.
		/// </summary>
		public void loadAdxAdminsEnd()
		{
            if (!_isReleased)
            {
                IText text = RessourceHelper.getText(_cfgConfig);
                _Console.StatusText = text.getText("msgLoadEnd");
                _Console.FastDialog.closeAlert();
            }
		}

        #region Private classes
        // Update one item status (used by thread)
        private class ItemUpdater
        {
            #region Private variables
            private ListViewItem _lstViewItem = null;
            private Config _cfgConfig = null;
            private AdxAdminsPanel _adxAdmPanel = null;

            /// <summary>
            /// update() fills these on the worker thread and updateItem() copies them to the row on
            /// the UI thread. They start as the exclamation status with empty texts, which is what
            /// a row shows if a branch sets nothing else.
            /// </summary>
            private int _nIdxImage = (int) StatusImage.STA_EXCLAM;
            private string _strChemin = "";
            private string _strPlatForm = "";
            private string _strState = "";

            private string _strUserName = "";
            private string _strUserDomain = "";

            private string _strVersion = "";
            #endregion
            public ItemUpdater(AdxAdminsPanel padxAdmPanel, ListViewItem plistViewItem, Config pConfig)
            {
                _lstViewItem = plistViewItem;
                _cfgConfig = pConfig;
                _adxAdmPanel = padxAdmPanel;
            }

            public delegate void updateItemDelegate();
            /// <summary>
            /// Runs on the UI thread through Invoke. The version cell is written only in debug
            /// mode.
            /// </summary>
            public void updateItem()
            {
                _lstViewItem.ImageIndex = _nIdxImage;
                _lstViewItem.SubItems[5].Text = _strChemin;
                _lstViewItem.SubItems[6].Text = _strPlatForm;
                _lstViewItem.SubItems[4].Text = _strState;
                if (_cfgConfig.BDEBUG) _lstViewItem.SubItems[7].Text = _strVersion;
            }

            /// <summary>
            /// Runs on its own thread. It reads the row's cells and queries the server unless the
            /// user cell is empty. It maps the outcome to an icon and texts and passes them to the
            /// UI thread. At the end it always lowers the panel's count, also when the row had left
            /// its list before the check began.
            /// </summary>
            public void update()
            {
                if (_lstViewItem.ListView != null)
                {
                    IText txt = RessourceHelper.getText(_cfgConfig);
                    // Server host name
                    string sHostName = _lstViewItem.SubItems[0].Text;
                    // Server AdxAdmin port
                    string sPort = _lstViewItem.SubItems[1].Text;
                    // User
                    string sUser = _lstViewItem.SubItems[2].Text;
                    // Password
                    string sPwd = _lstViewItem.SubItems[3].Text;

                    // Without a user no connection is attempted, and the row shows the credentials
                    // error.
                    if (sUser == "")
                    {
                        _nIdxImage = (int)StatusImage.STA_EXCLAM;
                        _strChemin = "";
                        _strPlatForm = "";
                        _strState = txt.getText("errUserOrPwdIncorrect");
                    }
                    else
                    {
                        AdxdWhat AdxWhat = null;
                        SadFsq sadFSQEngine = null;
                        string sAdxDir = "";
                        string sPlatForm = "";
                        string sVersion = "";
                        try
                        {
                            // The ADXDIR answer is either the install path or an error code. The
                            // finally block closes this connection whether the query succeeded or
                            // threw.
                            AdxWhat = new AdxdWhat(sHostName, sPort, sUser, sPwd, _cfgConfig);
                            // Get ADXDIR value
                            sAdxDir = AdxWhat.AskWhat("ADXDIR");
                            sPlatForm = AdxWhat.PlateForm;

                            // get lornetro file to verify version
                            if (_cfgConfig.BDEBUG)
                            {
                                sadFSQEngine = new SadFsq(sHostName, sPort, sUser, sPwd, _cfgConfig);
                                string sFileName = "";
                                // Path of the lornetro binary under ADXDIR/bin. The separator and
                                // the .exe suffix are chosen by the platform reported above.
                                if (sPlatForm == ConfigCST.CST_UNIX)
                                {
                                    sFileName = sAdxDir + ConfigCST.CST_UNIX_SEP + "bin" +
                                                ConfigCST.CST_UNIX_SEP + "lornetro";
                                }
                                else
                                {
                                    sFileName = sAdxDir + ConfigCST.CST_WIN32_SEP + "bin" +
                                                ConfigCST.CST_WIN32_SEP + "lornetro.exe";
                                }
                                byte[] tabContent = null;

                                // The SadFsq connection is closed right after the download. The
                                // content is parsed only when the reply equals CST_RESPONSE_OK.
                                string rep = sadFSQEngine.getFile(sFileName, out tabContent);
                                sadFSQEngine.close();

                                if (rep == AdxServeur.CST_RESPONSE_OK)
                                {
                                    // Decoding the binary as ASCII turns it into a string, so
                                    // IndexOf can search it for the marker.
                                    StreamReader binCont = new StreamReader(new MemoryStream(tabContent), Encoding.ASCII);
                                    string sBinVers = binCont.ReadToEnd();
                                    binCont.Close();

                                    // BDEBUG to read lornetro file
                                    int nPosVers = sBinVers.IndexOf("SD5771");
                                    if (nPosVers != -1)
                                    {
                                        // Takes the 16 characters after the six-character marker.
                                        // Substring throws if fewer remain, and the catch below
                                        // handles that.
                                        string strVers = sBinVers.Substring(nPosVers + 6, 16);
                                        if (strVers.IndexOf("r.") > -1)
                                        {
                                            // Convert.ToInt32 of a char gives its character code,
                                            // so subtracting 64 maps 'A' to 1 and 'J' to 10. For
                                            // example, first char 'C', char 11 '7' and chars 12-15
                                            // 'x1y2' give nPatch 3 and version "3" + "x1y2" +
                                            // "03". Patches of 10 and above are written without
                                            // the leading zero.
                                            int nPatch = System.Convert.ToInt32(strVers[0]) - 64;
                                            if (nPatch > 9)
                                            {
                                                sVersion = (int.Parse(strVers[11].ToString()) - 4).ToString() + strVers.Substring(12) + nPatch.ToString();
                                            }
                                            else sVersion = (int.Parse(strVers[11].ToString()) - 4).ToString() + strVers.Substring(12) + "0" + nPatch.ToString();
                                        }
                                        else sVersion = (int.Parse(strVers[11].ToString()) + 1).ToString() + strVers.Substring(12) + strVers[0].ToString();
                                    }
                                }
                            }
                        }
                        catch (Exception exc)
                        {
                            // Any failure, in AdxWhat or in the version read, is logged. It is
                            // then turned into an ADXDIR value made of CommCST's error prefix,
                            // "UNKNOW - " and the exception message, which goes through the same
                            // test below.
                            _cfgConfig.MODULETRACE.error(exc);
                            sAdxDir = BeldeLix.Console.Comm.CommCST.CST_ERR_MESSAGE_PREFIX + "UNKNOW - " + exc.Message;
                        }
                        finally
                        {
                            if (AdxWhat != null) AdxWhat.close();
                        }

                        // Results starting with ERR are status codes. ERR_CANT_LAUNCH is shown as
                        // bad credentials, ERR_CANT_OPEN_SERVER and ERR_CANT_OPEN as a stopped
                        // server, and anything else as unknown.
                        if (sAdxDir.StartsWith("ERR"))
                        {
                            // Error message
                            switch (sAdxDir)
                            {
                                case "ERR_CANT_LAUNCH":
                                    _nIdxImage = (int)StatusImage.STA_EXCLAM;
                                    _strChemin = "";
                                    _strPlatForm = "";
                                    _strState = txt.getText("errUserOrPwdIncorrect");
                                    break;
                                    // Port access was denied
                                case "ERR_CANT_OPEN_SERVER":
                                    // Socket connexion was refused
                                case "ERR_CANT_OPEN":
                                    _nIdxImage = (int)StatusImage.STA_KO;
                                    _strChemin = "";
                                    _strPlatForm = "";
                                    _strState = txt.getText("lblStateStop");
                                    break;
                                default:
                                    _nIdxImage = (int)StatusImage.STA_EXCLAM;
                                    _strChemin = "";
                                    _strPlatForm = "";
                                    _strState = txt.getText("errUnknow");
                                    break;
                            }
                        }
                        else
                        {
                            // Only this branch sets the version, so error results keep it empty.
                            _nIdxImage = (int)StatusImage.STA_OK;
                            _strChemin = sAdxDir.Trim();
                            _strPlatForm = sPlatForm;
                            _strState = txt.getText("lblStateStart");

                            _strVersion = sVersion;
                        }
                    }
                    
                    // Now refresh the List item
                    try
                    {
                        // Invoke blocks this thread until the UI thread has copied the results. If
                        // the row left its list in the meantime, ListView is null, and the
                        // NullReferenceException is swallowed along with any Invoke failure, such
                        // as a disposed control.
                        _lstViewItem.ListView.Invoke(new updateItemDelegate(this.updateItem));
                    }
                    catch {}
                }
                // Lowers the count on every path, so the launcher can start the next queued check.
                _adxAdmPanel.nbThreads -= 1;
            }
        }

        private class allThreadsLauncher
        {
            #region Private variables
            /// <summary>
            /// Holds the panel's synchronized queue by reference, so this thread sees directly when
            /// launch() fills it and when release() or dellAllitems clears it.
            /// </summary>
            private Queue _queuThreads = null;
            private Config _cfgConfig = null;
            private AdxAdminsPanel _adxAdmPanel = null;
            #endregion
            public allThreadsLauncher(AdxAdminsPanel padxAdmPanel, Queue pqueuThreads, Config pConfig)
            {
                _queuThreads = pqueuThreads;
                _cfgConfig = pConfig;
                _adxAdmPanel = padxAdmPanel;
            }

            public delegate void allThreadsLauncherDelegate();
            /// <summary>
            /// Runs for the life of the thread. While the queue is empty it sleeps one second at a
            /// time. Otherwise it takes one thread, waits in 3-second steps while the count exceeds
            /// CST_MAX_THREADS, then starts the thread. For example, at a count of 5 it starts at
            /// once and the count becomes 6; at 6 it waits until a finished check brings the count
            /// back to 5.
            /// </summary>
            public void launch()
            {
                while (true)
                {
                    if (_queuThreads.Count > 0)
                    {
                        try
                        {
                            // Launch thread
                            Thread thItemUpdate = (Thread)_queuThreads.Dequeue();
                            while (CST_MAX_THREADS < _adxAdmPanel.nbThreads)
                            {
                                Thread.Sleep(3000);
                            }
                            thItemUpdate.Start();
                            // The count is raised after Start, so a very short check may lower it
                            // first; the setter's clamp keeps it at zero in that case.
                            _adxAdmPanel.nbThreads += 1;
                        }
                        catch { }
                    }
                    else { Thread.Sleep(1000); }
                }
            }
        }

        #endregion
	}
}
