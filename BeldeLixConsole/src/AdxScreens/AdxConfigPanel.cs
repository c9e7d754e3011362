/*
 * A WinForms control that shows every configuration named by Config.getConfigKeys as a tab holding
 * an editable grid of key/value rows, and lets the user save, cancel or reload the selected tab.
 * The interface load method builds the tabs and stores each tab's DataTable in the tab's Tag. The
 * DataTable events append "*" to the selected tab's title and set _hasModif. Save and refresh act
 * only on a tab whose title ends with "*", then strip the star and call majHasModif to recompute
 * _hasModif from all tab titles. The release method and checkHasModif ask the user before edits
 * are discarded.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.AdxScreens
{
	public class AdxConfigPanel : UserControl, IModuleResultPane
	{
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.PictureBox pictureBox1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Panel panel1;
		private System.Collections.ArrayList _listThreads = new ArrayList();
		private Config _cfgConfig = null;
		private IConsole _Console;

		/// <summary>
		/// Set by the DataTable change handlers and recomputed by majHasModif from the tab titles;
		/// release and checkHasModif read it to decide whether to ask the user before going on.
		/// </summary>
		private bool _hasModif = false;
		private IText _txtHelper = null;
		private ITrace _traceHelper = null;
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public AdxConfigPanel()
		{
			if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

		/// <summary>
		/// Chains to this() so InitializeComponent creates pictureBox1 and label1 before they are
		/// set here; pConfig is dereferenced straight away, so it must not be null.
		/// </summary>
		public AdxConfigPanel(IConsole pConsole, Config pConfig) : this()
		{
			this._cfgConfig = pConfig;
			_Console = pConsole;
			this._txtHelper = RessourceHelper.getText(this._cfgConfig);
			this._traceHelper= pConfig.MODULETRACE;
			// The resource is cast to Icon and then turned into a bitmap, so a resource of any
			// other type throws InvalidCastException.
			this.pictureBox1.Image= (Image) ((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "pref32.ico", this._cfgConfig )).ToBitmap();
			this.label1.Text = this._txtHelper.getText("titPref");
		}

		#region Composant Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.panel1 = new System.Windows.Forms.Panel();
			this.label1 = new System.Windows.Forms.Label();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.panel2 = new System.Windows.Forms.Panel();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.panel1.SuspendLayout();
			this.tabControl1.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.label1);
			this.panel1.Controls.Add(this.pictureBox1);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.panel1.BackColor = System.Drawing.SystemColors.ControlDark;
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(600, 64);
			this.panel1.TabIndex = 0;
			// 
			// label1
			// 
			this.label1.ForeColor = System.Drawing.Color.White;
			this.label1.Font = new System.Drawing.Font("Tahoma", 14.25F);
			this.label1.Location = new System.Drawing.Point(60, 20);
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(350, 26);
			this.label1.TabIndex = 1;
			this.label1.Text = "label1";
			// 
			// pictureBox1
			// 
			this.pictureBox1.Location = new System.Drawing.Point(16, 16);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(32, 32);
			this.pictureBox1.TabIndex = 0;
			this.pictureBox1.TabStop = false;
			// 
			// panel2
			// 
			this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.panel2.BackColor = System.Drawing.SystemColors.ControlDark;
			this.panel2.Location = new System.Drawing.Point(0, 352);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(600, 48);
			this.panel2.TabIndex = 1;
			// 
			// tabControl1			
			// 					
			this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tabControl1.Location = new System.Drawing.Point(0, 64);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(600, 288);
			this.tabControl1.TabIndex = 2;
			// 
			// AdxConfigPanel
			// 
			this.Controls.Add(this.tabControl1);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.Name = "AdxConfigPanel";
			this.BackColor = System.Drawing.SystemColors.ControlDark;
			this.Size = new System.Drawing.Size(600, 400);
			this.panel1.ResumeLayout(false);
			this.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tabControl1.ResumeLayout(false);			
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
			if(log.IsDebugEnabled){log.Debug("[disposing=\"" + disposing + "\"]");}
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

	#region interface
	/// <summary>
	/// Builds new entries on each call; Save, Cancel and Refresh use the same handlers as the
	/// toolbar buttons, so both routes behave the same.
	/// </summary>
	public IMenuEntry[] getActionMenu()
		{
			IText _txt = RessourceHelper.getText(this._cfgConfig);
			CMenuEntry _mnuSave = new CMenuEntry(
				_txt.getText("mnuSave"),
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON, "save16.ico", this._cfgConfig),
				new System.EventHandler(ClickMnuSave));
			CMenuEntry _mnuCancel = new CMenuEntry(
				_txt.getText("mnuCancel"),
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON, "exit16.ico", this._cfgConfig),
				new System.EventHandler(ClickMnuCancel));
			CMenuEntry _mnuActualiser = new CMenuEntry(
				_txt.getText("mnuActualiser"),
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig),
				new System.EventHandler(ClickMnuRefresh));
			// Construction du menu
			IMenuEntry[] _actionMenu = {_mnuSave, _mnuCancel, _mnuActualiser};	
			return _actionMenu;
		}
		/// <summary>
		/// Buttons come back in the order save, cancel, separator, refresh, help; only the toolbar
		/// offers help.
		/// </summary>
		public IToolBarButton[] getActionToolBar()
		{
			CToolBarButton _btnSave = new CToolBarButton((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "save16.ico", this._cfgConfig),
				new System.EventHandler(ClickMnuSave));
			_btnSave.ToolTipText = this._txtHelper.getText("tipSave");	
			_btnSave.Text  = this._txtHelper.getText("btnSave");	

			CToolBarButton _btnCancel = new CToolBarButton( (System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "exit16.ico", this._cfgConfig),
				new System.EventHandler(ClickMnuCancel));
			_btnCancel.ToolTipText = this._txtHelper.getText("tipCancel");	
			_btnCancel.Text  = this._txtHelper.getText("btnCancel");	

			// separator 
			CToolBarButton _btnSep1 = new CToolBarButton();
			_btnSep1.Separator=true;

			CToolBarButton _btnActualiser = new CToolBarButton((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", this._cfgConfig),
				new System.EventHandler(ClickMnuRefresh));
			_btnActualiser.ToolTipText = this._txtHelper.getText("tipRefresh");	

			CToolBarButton _btnHelp = new CToolBarButton((System.Drawing.Icon) RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", this._cfgConfig),
				new System.EventHandler(HelpConfig));
			_btnHelp.ToolTipText = this._txtHelper.getText("tipHelp");	

			// Construction du menu
			IToolBarButton[] _btn = {_btnSave,_btnCancel,_btnSep1, _btnActualiser, _btnHelp };	
			return _btn;
		}
		IMenuEntry[] IModuleResultPane.ActionMenu
		{
			get
			{
				if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
				return this.getActionMenu();
			}
		}
		IToolBarButton[] IModuleResultPane.ActionToolBar
		{
			get
			{
				if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
				return this.getActionToolBar();
			}
		}

		Control IModuleResultPane.ResultPane
		{
			get
			{
				if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
				return this;
			}
		}

		/// <summary>
		/// Reloads the selected tab from its Config only when its title is starred and
		/// checkHasModif returns true, meaning there are no pending edits or the user agreed to
		/// drop them.
		/// </summary>
		public void ClickMnuRefresh(System.Object sender, System.EventArgs e)
		{
			// onglet en cours 
			TabPage _curTab = this.tabControl1.SelectedTab;
			if (_curTab.Text.EndsWith("*")) {
				if(this.checkHasModif())
				{
					//faire la mise a jour.
					string _curTabName = _curTab.Text;
					// TrimEnd removes every trailing star, so "srv*" becomes "srv", the config
					// name used for the lookup.
					_curTabName = _curTabName.TrimEnd('*');
					Config _cfgUpdate = Config.getConfig(_curTabName);
					//recuperer le DataTable
					DataTable _dtParams = (DataTable) _curTab.Tag;
					_dtParams.BeginLoadData();
					//effacer
					_dtParams.Rows.Clear();
					//boucle de remplissage
					ICollection _cfgKeys =_cfgUpdate.getkeys();
					foreach(string _key in _cfgKeys)
					{
						if (! _key.StartsWith(ConfigCST.CST_CONSTANT_PREFIX))
						{
							// Same filter as load, so the reloaded grid shows the same set of
							// keys: the default config shows every non-constant key, while tab
							// "srv" shows "config.srv.port" but not "config.other.port".
							if (_key.StartsWith("config." + _curTabName + ".") || _curTabName == ConfigCST.CST_DEFAULT_CONFIG)
							{
								DataRow _dr;
								_dr = _dtParams.NewRow();
								_dr.ItemArray = new string[]{_key, _cfgUpdate.getValue(_key)};
								_dtParams.Rows.Add(_dr);
							}
						}
					}
					//terminer
					_dtParams.EndLoadData();
					// The title is reset after the reload, so any star added by row events during
					// it is removed; majHasModif then leaves _hasModif true if another tab is
					// still starred.
					_curTab.Text = _curTabName;
					this.majHasModif();
				}
			}
		}

		/// <summary>
		/// After confirmation, the console's module panel is cleared; no grid data is reverted
		/// here.
		/// </summary>
		public void ClickMnuCancel(System.Object sender, System.EventArgs e)
		{
			if(this.checkHasModif())
			{
				// repasse l'objet en edition
				_Console.setModulePanel(null);
			}
		}

		/// <summary>
		/// Saves the selected tab only if it is starred, in three passes: check every key's prefix,
		/// write every row, then delete the keys that were dropped from the grid.
		/// </summary>
		public void ClickMnuSave(System.Object sender, System.EventArgs e)
		{
			// onglet en cours 
			TabPage _curTab = this.tabControl1.SelectedTab;
			if (_curTab.Text.EndsWith("*")) {
				// dataset en cours 
				string _curTabName = _curTab.Text;
				_curTabName = _curTabName.TrimEnd('*');
				Config _cfgEdit = Config.getConfig(_curTabName);
				DataTable _dt = (DataTable) _curTab.Tag;
				// contrôle du formattage 
				foreach(DataRow _dr in _dt.Rows)
				{
					// The first row whose key lacks the "config.<CONFIGNAME>." prefix stops the
					// whole save before anything is written. For config "srv", "config.srv.port"
					// passes, while "port" shows the error and saves nothing.
					if (! ((string)_dr.ItemArray[0]).StartsWith("config." + _cfgEdit.CONFIGNAME + "."))
					{
						MessageBox.Show(this._txtHelper.getText("errIncorrectParam") + "\r\n" + ((string)_dr.ItemArray[0]),
							this._txtHelper.getText("tipSaveParams"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Stop);
						return;
					}
				}

				// reporter les nouvelles valeurs 
				ArrayList _listeTrouve = new ArrayList();
				ArrayList _listeASupprimer = new ArrayList();
				foreach(DataRow _dr in _dt.Rows)
				{
					// Keys are trimmed before they are stored and recorded, but values are not;
					// addValue is called for every row, whether the key is new or existing.
					_cfgEdit.addValue(((string)_dr.ItemArray[0]).Trim(), (string) _dr.ItemArray[1]);
					_listeTrouve.Add(((string)_dr.ItemArray[0]).Trim());
				}
				// reporter les suppressions 
				foreach(string _key in _cfgEdit.getkeys())
				{
					// A key the grid would show (same filter as load) that is no longer in it, after
					// trimming, is deleted; constants and other configs' keys are never shown, so
					// they stay.
					if(!_listeTrouve.Contains(_key) && ! _key.StartsWith(ConfigCST.CST_CONSTANT_PREFIX)
						&& (_key.StartsWith("config." + _curTabName + ".") || _curTabName == ConfigCST.CST_DEFAULT_CONFIG))
					{
						// Keys are collected first and deleted in a separate loop, so the config's
						// key collection is not changed while it is being enumerated.
						_listeASupprimer.Add(_key);
					}
				}
				foreach(string _key in _listeASupprimer)
				{
					_cfgEdit.delValue(_key);
				}
				// sauvegarde sur disque 
				if(_cfgEdit.saveConfig())
				{
					// purger les objets sadfsq
					Console.Comm.Client.SadFsq.CleanUpSadfsqEngine();
					// The star is cleared only when saveConfig reports success; a failed save
					// leaves the tab marked as modified.
					_curTab.Text = _curTabName;
					this.majHasModif();
				}
			}
		}

		public void HelpConfig(object sender, System.EventArgs e)
		{
			if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
			// A null help resource simply means no help is shown.
			HelpObject _hlp = (HelpObject) RessourceHelper.getResource(ResourceTypes.HELP,"ADX_Help_Install.chm", this._cfgConfig);
			if(null!=_hlp)
			{
				// A throwaway Button is passed as the control argument the help call needs.
				_hlp.ShowHelpTopic(new System.Windows.Forms.Button() , @"CONSOLE/INDEX.htm");
			}
		}
		/// <summary>
		/// Returns true when nothing is pending or the user answers Yes, letting the host drop the
		/// pane; No keeps it.
		/// </summary>
		bool IModuleResultPane.release()
		{
			if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
			if(this._hasModif)
			{
				DialogResult _rep = MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titConfirmAsk"),
					MessageBoxButtons.YesNo, MessageBoxIcon.Question );
				if (_rep==DialogResult.Yes)
				{
					return true;
				}
				return false;
			}
			return true;
		}
		/// <summary>
		/// Creates one tab per config name, each with a two-column string table whose column names
		/// come from localized headers; always returns true.
		/// </summary>
		bool IModuleResultPane.load()
		{
			if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
			ICollection _configkey = Config.getConfigKeys();
			foreach (string _configName in _configkey)
			{
				// creer l'onglet 
				TabPage _pnl = new TabPage();
				_pnl.Location = new System.Drawing.Point(4, 22);
				_pnl.Name = _configName;
				_pnl.DockPadding.All = 3;
				_pnl.Size = new System.Drawing.Size(592, 262);
				_pnl.TabIndex = 0;
				_pnl.Text = _configName;
				_pnl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
				// le fond
				DataGridView _datagrid = new System.Windows.Forms.DataGridView();
				_datagrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
				_datagrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
				_datagrid.DataError += new System.Windows.Forms.DataGridViewDataErrorEventHandler(grid_DataError);
				_datagrid.Dock = System.Windows.Forms.DockStyle.Fill;
				_datagrid.Location = new System.Drawing.Point(0, 0);
				_datagrid.MultiSelect = false;
				_datagrid.Name = "dataGridView1";
				_datagrid.Size = new System.Drawing.Size(750, 594);
				_datagrid.TabIndex = 0;
				// Préparation du dataset 
				DataTable _dt = new DataTable();
				// With CaseSensitive off and the key column unique, keys that differ only in case
				// count as duplicates, so adding such a row throws ConstraintException.
				_dt.CaseSensitive=false;
				DataColumn _colCleVar = new DataColumn();
				_colCleVar.DataType = System.Type.GetType("System.String");
				_colCleVar.ColumnName = this._txtHelper.getText("hdrOneParam");
				_colCleVar.ReadOnly = false;
				_colCleVar.Unique = true;
				// Neither column allows null, so the table rejects a row with a missing key or
				// value; when that happens through the grid, grid_DataError shows the exception
				// message.
				_colCleVar.AllowDBNull = false;
				DataColumn _colValeur = new DataColumn();
				_colValeur.DataType = System.Type.GetType("System.String");
				_colValeur.ColumnName = this._txtHelper.getText("hdrValue");
				_colValeur.ReadOnly = false;
				_colValeur.Unique = false;
				_colValeur.AllowDBNull = false;
				_dt.Columns.Add(_colCleVar);
				_dt.Columns.Add(_colValeur);
				// remplissage dataset
				Config _cfgConfig = Config.getConfig(_configName);
				ICollection _cfgKeys =_cfgConfig.getkeys();
				foreach(string _key in _cfgKeys)
				{
					if (! _key.StartsWith(ConfigCST.CST_CONSTANT_PREFIX))
					{
						if (_key.StartsWith("config." + _configName + ".") || _configName == ConfigCST.CST_DEFAULT_CONFIG)
						{
							DataRow _dr;
							_dr = _dt.NewRow();
							_dr.ItemArray = new string[]{_key, _cfgConfig.getValue(_key)};
							_dt.Rows.Add(_dr);
						}
					}
				}
				// The grid is bound to the filled table; later edits in the grid write to this
				// same table, which save reads back.
				_datagrid.DataSource = _dt;
				// ajout dans l'interface
				_pnl.Controls.Add(_datagrid);
				tabControl1.Controls.Add(_pnl);
				// The table kept in Tag is how save and refresh find this tab's rows again, by
				// casting.
				_pnl.Tag = _dt;
				// declarer les interceptions 
				_dt.ColumnChanged += new DataColumnChangeEventHandler(OnColumnChanged);
				_dt.RowChanged += new DataRowChangeEventHandler(OnRowChanged);
				_dt.RowDeleted += new DataRowChangeEventHandler(OnRowDeleted);
			}
			return true;
		}

		private void grid_DataError(object sender, DataGridViewDataErrorEventArgs e)
		{
			// Shows only the exception's message, with no other handling of the failed edit.
			System.Windows.Forms.MessageBox.Show(e.Exception.Message);
		}

		void IModuleResultPane.launch()
		{
			if(log.IsInfoEnabled){log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);}
		}
		#endregion

		#region traitement divers
		// un datatable a changé...
		protected void OnColumnChanged(object sender, DataColumnChangeEventArgs args)
		{
			// Marks the selected tab rather than looking up the tab whose table raised the event.
			this._hasModif = true;
			// mettre l'étoile a l'onglet
			TabPage _curTab = this.tabControl1.SelectedTab;
			if (!_curTab.Text.EndsWith("*")) {
				_curTab.Text = _curTab.Text + "*";
			}
		}
		protected void OnRowChanged(object sender, DataRowChangeEventArgs args)
		{
			// Only these row actions count as edits; other actions, such as Commit, leave the flag
			// and the title unchanged.
			if(args.Action == DataRowAction.Add || args.Action == DataRowAction.Delete || args.Action == DataRowAction.Change || args.Action == DataRowAction.Rollback)
			{
				this._hasModif = true;
				// mettre l'étoile a l'onglet
				TabPage _curTab = this.tabControl1.SelectedTab;
				if (!_curTab.Text.EndsWith("*")) {
					_curTab.Text = _curTab.Text + "*";
				}
			}
		}
		private void OnRowDeleted(object sender, DataRowChangeEventArgs args)
		{
			// Same rule as OnRowChanged, applied to row deletions.
			if(args.Action == DataRowAction.Add || args.Action == DataRowAction.Delete || args.Action == DataRowAction.Change || args.Action == DataRowAction.Rollback)
			{
				this._hasModif = true;
				// mettre l'étoile a l'onglet
				TabPage _curTab = this.tabControl1.SelectedTab;
				if (!_curTab.Text.EndsWith("*")) {
					_curTab.Text = _curTab.Text + "*";
				}
			}
		}
		/// <summary>
		/// Returns true when there are no edits, or when the user answers Yes to discarding them;
		/// No returns false and the caller stops.
		/// </summary>
		public bool checkHasModif()
		{
			bool _result = true;
			if(_hasModif)
			{
				IText _txt = RessourceHelper.getText(this._cfgConfig);
				DialogResult _resCanc = MessageBox.Show(
					_txt.getText("msgCancelAsk"),
					_txt.getText("lblWarning"),	MessageBoxButtons.YesNo,
					MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
				if (_resCanc== DialogResult.No )
				{
					_result = false;
				}
			}
			return _result;
		}
		public void majHasModif()
		{
			// Recomputed from the tab titles, so saving or reloading one tab leaves the flag set
			// while any other tab still ends with "*".
			_hasModif=false;
			foreach(TabPage _page in this.tabControl1.TabPages) 
			{
				if (_page.Text.EndsWith("*"))
				{
					_hasModif = true;
				}
			}
		}
		#endregion

	}
}
