/*
 * Shows the components linked to a solution in a details list and fills in a version for some of
 * them in the background. load clears the list and drops RUNTIME, DATABASE and APPLICATION
 * components. It adds the rest one family block at a time (DOC, REPORT, WEB, BUSOBJ, SERVERJAVA,
 * EXALEAD, then all others), each block sorted by a name, type and server key. launch works on the
 * rows load produced: for every WEB, REPORT or SERVERJAVA row it builds an ItemUpdater and runs
 * its update on a background thread. Each update loads the server, asks for the version over an
 * admin connection, then writes the result into the row's version cell on the list's own thread.
 */
namespace BeldeLix.Console.Solution.ResultPanes {
	using System;
	using System.Drawing;
	using System.Collections;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Reflection;
	using log4net;
	using System.Threading;

	using BeldeLix.Console.Comm.Client;
	using BeldeLix.Console.Resources;
	using BeldeLix.Console.Resources.Help;
	using BeldeLix.Console.Resources.Configuration;
	using BeldeLix.Console.Resources.Texts;
	using BeldeLix.Console.Modules;
	using BeldeLix.Console.AdxComponents;

	using BeldeLix.Console.ModulesCommons;

	/// <summary>
	/// Panneau des serveurs liés de la solution.
	/// </summary>
	public class SolutionLinkedServersPanel : BeldeLix.Console.Solution.ResultPanes.SolutionPanelBase {
		/// <summary>
		/// Carries one list row through a version lookup. The constructor runs on the thread
		/// calling launch and marks the row as running, update runs on a worker thread, and
		/// updateTexts is invoked back on the list's thread.
		/// </summary>
		public class ItemUpdater {

			/// <summary>
			/// Matches the signature of updateTexts so that method can be passed to Control.Invoke.
			/// </summary>
			public delegate void myMethodDelegate();

			/// <summary>
			/// Row being updated. Its Tag must hold an IAdxComponent, and sub-items 1, 2 and 4 are
			/// read or written, so it needs the six sub-items built by load.
			/// </summary>
			private System.Windows.Forms.ListViewItem _lvItem;

			/// <summary>
			/// Logs each read at info level, and each assignment plus its value at debug level.
			/// </summary>
			public System.Windows.Forms.ListViewItem LvItem {
				get {
					if (log.IsInfoEnabled) {
						log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
					}
					return _lvItem;
				}
				set {
					if (log.IsInfoEnabled) {
						log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
					}
					if (log.IsDebugEnabled) {
						log.Debug((((("[value=\"" + value) 
									+ "\"]")) 
									));
					}
					_lvItem = value;
				}
			}
			
			/// <summary>
			/// Text written into the version cell. It starts empty and becomes "???" when server
			/// loading, connection or the version request fails. If only the component lock is
			/// refused, no step sets it, so the cell ends up empty rather than "???".
			/// </summary>
			private string strTxtVersion = "";

			/// <summary>
			/// Static, so chargeServeur calls are serialized across every ItemUpdater and every
			/// worker thread, not only within one instance.
			/// </summary>
			private static readonly object lockObj = new object();

			private BeldeLix.Console.Resources.Configuration.Config _cfgConfig;
			
			private SolutionCtrl _solutionCtrl;
			
			private SolutionScopePane _solutionScopePane;

			private BeldeLix.Console.Resources.Texts.IText _txtHelper;

			private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

			/// <summary>
			/// Constructeur
			/// </summary>
			public ItemUpdater(System.Windows.Forms.ListViewItem plvItem
							, BeldeLix.Console.Solution.SolutionCtrl psolutionCtrl
							, BeldeLix.Console.Solution.SolutionScopePane psolutionScopePane
							, BeldeLix.Console.Resources.Configuration.Config pConfig) {
				if (log.IsInfoEnabled) {
					log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
				}
				if (log.IsDebugEnabled) {
					log.Debug((((((((((("[plvItem=\"" + plvItem) 
											+ "\",psolutionCtrl=\"") 
											+ psolutionCtrl) 
											+ "\",psolutionScopePane=\"") 
											+ psolutionScopePane) 
											+ "\",pConfig=\"") 
											+ pConfig) 
											+ "\"]")) 
											));
				}
				LvItem = plvItem;
				_cfgConfig = pConfig;
				_solutionCtrl = psolutionCtrl;
				_solutionScopePane = psolutionScopePane;
				_txtHelper = BeldeLix.Console.Resources.RessourceHelper.getText(_cfgConfig);
				// Runs before the worker thread is started, so the version cell shows the running
				// label until updateTexts replaces it.
				plvItem.SubItems[4].Text = _txtHelper.getText("lblRunning");
			}

			public void update() {
				if (log.IsInfoEnabled) {
					log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
				}
				// Column 1 holds the full host name that load built with Serveur.getFullHostName,
				// and that text is what selects the server here.
				BeldeLix.Console.Comm.Client.Serveur lserveur = BeldeLix.Console.Comm.ServeurProvider.getServeur(_lvItem.SubItems[1].Text, _cfgConfig);
				lock (lockObj) {
					// A false result marks the version unknown and makes the method skip the admin
					// connection entirely.
					if ((_solutionCtrl).chargeServeur(lserveur, _cfgConfig) == false) {
						strTxtVersion = "???";
					}
				}

				if (strTxtVersion != "???") {
					// connexion au serveur d'admin
					BeldeLix.Console.Comm.Client.SadFsq ladminServeur = new BeldeLix.Console.Comm.Client.SadFsq(lserveur.getHostName(), lserveur.getPort(), lserveur.getUser(), lserveur.getPwd(), _cfgConfig);
					// connect returns a response string; only CST_RESPONSE_OK counts as success,
					// any other answer gives "???".
					System.String lstrAnswer = ladminServeur.connect();
					if (lstrAnswer != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK) {
						strTxtVersion = "???";
					} else {

						// prise d'un verrou sur le composant
						lstrAnswer = (_solutionCtrl).AdxAdminLock((BeldeLix.Console.AdxComponents.IAdxComponent)_lvItem.Tag, ladminServeur);
						// The version is read only while the component lock is held; the component
						// is unlocked right after the version request, whatever that request
						// returned.
						if (lstrAnswer == BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK) {
							string lstrVersion = null;
							// Compares the family column. WEB and SERVERJAVA both go through
							// getWebServerVersion; any other family, which from launch can only be
							// REPORT, goes through getReportVersion.
							if (_lvItem.SubItems[2].Text == "WEB") {
								if ((_solutionCtrl).getWebServerVersion((BeldeLix.Console.AdxComponents.IAdxComponent)_lvItem.Tag, out lstrVersion, true, _cfgConfig)) {
									strTxtVersion = lstrVersion;
								} else {
									strTxtVersion = "???";
								}
							} else if (_lvItem.SubItems[2].Text == "SERVERJAVA") {
								if ((_solutionCtrl).getWebServerVersion((BeldeLix.Console.AdxComponents.IAdxComponent)_lvItem.Tag, out lstrVersion, true, _cfgConfig)) {
									strTxtVersion = lstrVersion;
								} else {
									strTxtVersion = "???";
								}
							} else {
								if ((_solutionCtrl).getReportVersion((BeldeLix.Console.AdxComponents.IAdxComponent)_lvItem.Tag, out lstrVersion, true, _cfgConfig)) {
									strTxtVersion = lstrVersion;
								} else {
									strTxtVersion = "???";
								}
							}
							// déverrouillage du composant
							lstrAnswer = (_solutionCtrl).AdxAdminUnLock((BeldeLix.Console.AdxComponents.IAdxComponent)_lvItem.Tag, ladminServeur);
						}
					}
					// Reached whenever server loading succeeded, so the admin connection is closed
					// after a failed connect, a refused lock or a failed version request alike.
					ladminServeur.close();
				}
				try {
					// Control.Invoke blocks this worker until updateTexts has run on the thread
					// owning the ListView. Any exception is swallowed, so the thread just ends.
					// For example, ListView is null once the row has been removed from its list.
					LvItem.ListView.Invoke(new myMethodDelegate(this.updateTexts));
				} catch (System.Exception) {
				}
			}
			public void updateTexts() {
				if (log.IsInfoEnabled) {
					log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
				}
				// Runs on the list's thread through Invoke, so touching the control here is
				// allowed.
				_lvItem.SubItems[4].Text = strTxtVersion;
			}
		}
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		private System.Windows.Forms.ColumnHeader columnHeader6;

		/// <summary>
		/// Constructeur
		/// </summary>
		public SolutionLinkedServersPanel(BeldeLix.Console.Solution.ModuleSolution pmodSolution
										, BeldeLix.Console.AdxComponents.IAdxSolution padxSol
										, BeldeLix.Console.Resources.Configuration.Config pConfig) 
				: base(pmodSolution, padxSol, pConfig) {
			//
			// Requis pour la prise en charge du concepteur Windows Forms
			//
			InitializeComponent();

			// traduction des columnHeader
			columnHeader1.Text = _txtHelper.getText("hdrName");
			columnHeader2.Text = _txtHelper.getText("hdrServer");
			columnHeader3.Text = _txtHelper.getText("hdrFamily");
			columnHeader4.Text = _txtHelper.getText("hdrType");
			columnHeader5.Text = _txtHelper.getText("hdrTechVersion");
			// Header order matches the six sub-items built in load: name, server, family, type,
			// version, install status.
			columnHeader6.Text = _txtHelper.getText("hdrStatus");

			// initialisation de la image list pour la listView
			listView1.SmallImageList = new System.Windows.Forms.ImageList();
			// load adds one image per kept component to this list, and each row's image index
			// points at the image added for it.
			listView1.SmallImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			listView1.SmallImageList.ImageSize = new System.Drawing.Size(16, 16);

			label3.Text = _txtHelper.getText("tbcLinkServer");
			// The icon resource is cast to Icon and converted to a bitmap for the picture box.
			icoSol.Image = ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverlink32.ico", _cfgConfig)).ToBitmap();
		}
		/// <summary>
		/// chargement d'une solution
		/// </summary>
		public override bool load() {	
			// on supprime les items trainnent de la listview
			listView1.Items.Clear();

			// on trie le tout par famille/nom/serveur
			SortedList reportItems = new SortedList();
			// One SortedList per family. Each key is name, type and server name concatenated with
			// no separator. SortedList.Add throws ArgumentException on a key already present, so
			// two components giving the same concatenation abort load.
			SortedList webItems = new SortedList();
			SortedList docItems = new SortedList();
			SortedList busitems = new SortedList();
			SortedList serverJavaItems = new SortedList();
			SortedList exaleadItems = new SortedList();
			SortedList othersItems = new SortedList();

			// Components whose Family is RUNTIME, DATABASE or APPLICATION get neither an image nor
			// a row.
			foreach(IAdxComponent lCurrComponent in _adxSolution.Components) {
				// on ne prend pas en compte les composants runtime/database/application
				if (lCurrComponent.Family != "RUNTIME" &&
					lCurrComponent.Family != "DATABASE" &&
					lCurrComponent.Family != "APPLICATION") {
					// on recupere l'icon standard du composant
					listView1.SmallImageList.Images.Add(BeldeLix.Console.ModulesCommons.ModuleCtrl.getComponentIco(lCurrComponent, _cfgConfig));
					// The last sub-item is looked up in the component's dictionary by family, e.g.
					// a WEB component reads "component.web.installstatus".
					string [] subItems = new string[6] { lCurrComponent.Name
														, BeldeLix.Console.Comm.Client.Serveur.getFullHostName(lCurrComponent.ServerName, _cfgConfig)
														, lCurrComponent.Family
														, lCurrComponent.Type
														, lCurrComponent.Version
														, lCurrComponent.dictionnaryGet("component." + lCurrComponent.Family.ToLower() + ".installstatus")
														};
					// Images.Count - 1 is the index of the icon added just above. For example, the
					// third kept component of a first load gets index 2.
					ListViewItem newitem = new ListViewItem(subItems, listView1.SmallImageList.Images.Count - 1);
					newitem.Tag = lCurrComponent;
					// Family matching is exact and case-sensitive; any family not listed, such as
					// "web" in lower case, falls into othersItems.
					switch(lCurrComponent.Family) {
						case "DOC":
							docItems.Add(lCurrComponent.Name + lCurrComponent.Type + lCurrComponent.ServerName, newitem);
							break;
						case "REPORT":
							reportItems.Add(lCurrComponent.Name + lCurrComponent.Type + lCurrComponent.ServerName, newitem);
							break;
						case "WEB":
							webItems.Add(lCurrComponent.Name + lCurrComponent.Type + lCurrComponent.ServerName, newitem);
							break;
						case "BUSOBJ":
							busitems.Add(lCurrComponent.Name + lCurrComponent.Type + lCurrComponent.ServerName, newitem);
							break;
						case "SERVERJAVA":
							serverJavaItems.Add(lCurrComponent.Name + lCurrComponent.Type + lCurrComponent.ServerName, newitem);
							break;
						case "EXALEAD":
							exaleadItems.Add(lCurrComponent.Name + lCurrComponent.Type + lCurrComponent.ServerName, newitem);
							break;
						default:
							othersItems.Add(lCurrComponent.Name + lCurrComponent.Type + lCurrComponent.ServerName, newitem);
							break;
					}
				}
			}
			// sauvegarde dans la listView
			if (docItems.Count > 0) {
				// SortedList values come out in key order, so each family's rows are appended
				// sorted. These if blocks fix the order of the families in the list.
				ArrayList docItemsArray = new ArrayList(docItems.Values);
				listView1.Items.AddRange((ListViewItem[])docItemsArray.ToArray(typeof(ListViewItem)));
			}
			if (reportItems.Count > 0) {
				ArrayList reporttItemsArray = new ArrayList(reportItems.Values);
				listView1.Items.AddRange((ListViewItem[])reporttItemsArray.ToArray(typeof(ListViewItem)));
			}
			if (webItems.Count > 0) {
				ArrayList webItemsArray = new ArrayList(webItems.Values);
				listView1.Items.AddRange((ListViewItem[])webItemsArray.ToArray(typeof(ListViewItem)));
			}
			if (busitems.Count > 0) {
				ArrayList busItemsArray = new ArrayList(busitems.Values);
				listView1.Items.AddRange((ListViewItem[])busItemsArray.ToArray(typeof(ListViewItem)));
			}
			if (serverJavaItems.Count > 0) {
				ArrayList serverJavaItemsArray = new ArrayList(serverJavaItems.Values);
				listView1.Items.AddRange((ListViewItem[])serverJavaItemsArray.ToArray(typeof(ListViewItem)));
			}
			if (exaleadItems.Count > 0) {
				ArrayList exaleadItemsArray = new ArrayList(exaleadItems.Values);
				listView1.Items.AddRange((ListViewItem[])exaleadItemsArray.ToArray(typeof(ListViewItem)));
			}
			if (othersItems.Count > 0) {
				ArrayList othersItemsArray = new ArrayList(othersItems.Values);
				listView1.Items.AddRange((ListViewItem[])othersItemsArray.ToArray(typeof(ListViewItem)));
			}
			// Always returns true; a duplicate key throws instead of returning false.
			return true;
		}
		/// <summary>
		/// lance la recherche de tous les objets de la solution
		/// </summary>
		public override void launch() {
			ItemUpdater lItemUpdater;
			Thread lThread;
			// Walks the rows built by the last load; rows are not rebuilt here.
			foreach(ListViewItem lItem in listView1.Items) {
				// Only these three families get a version lookup. Other rows keep the version text
				// set by load.
				if (lItem.SubItems[2].Text == "WEB" || lItem.SubItems[2].Text == "REPORT" || lItem.SubItems[2].Text == "SERVERJAVA") {
					lItemUpdater = new ItemUpdater(lItem, _solutionCtrl, _solutionScopePane, _cfgConfig);
					// One thread per matching row, with no cap. They run concurrently except
					// inside the shared lock around chargeServeur.
					lThread = new Thread(new ThreadStart(lItemUpdater.update));
					// Background threads do not keep the process alive when the application exits.
					lThread.IsBackground = true;
					lThread.Start();
				}
			}
		}
		/// <summary>
		/// Peuple l'arbo des actions
		/// </summary>
		protected override void constructActionMenu() {
			// Help and refresh reuse the same handlers and icons as the toolbar buttons built in
			// contructActionToolBar.
			CMenuEntry btnHelp = new CMenuEntry(_txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new System.EventHandler(HelpSolution));
			CMenuEntry btnRefresh = new CMenuEntry(_txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new System.EventHandler(this.refresh_ButtonClick));
			// Refresh is placed before help, the same order as in the toolbar.
			_actionMenu = new CMenuEntry[] { btnRefresh, btnHelp};	
		}
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.Name = "panel1";
			// 
			// icoSol
			// 
			this.icoSol.Name = "icoSol";
			// 
			// label1
			// 
			this.label1.Name = "label1";
			// 
			// label2
			// 
			this.label2.Name = "label2";
			// 
			// panel2
			// 
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panel2.AutoScroll = true;
			this.panel2.Controls.Add(this.listView1);
			this.panel2.DockPadding.All = 3;
			this.panel2.Name = "panel2";
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																						this.columnHeader1,
																						this.columnHeader2,
																						this.columnHeader3,
																						this.columnHeader4,
																						this.columnHeader5,
																						this.columnHeader6});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.listView1.FullRowSelect = true;
			this.listView1.GridLines = true;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView1.Location = new System.Drawing.Point(3, 3);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(574, 426);
			this.listView1.TabIndex = 0;
			this.listView1.View = System.Windows.Forms.View.Details;
			// 
			// SolutionLinkedServersPanel
			// 
			this.Name = "SolutionLinkedServersPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}


		/// <summary>
		/// Peuple la toolbar d'action
		/// </summary>
		protected override void contructActionToolBar() {
			CToolBarButton btnRefreah = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig)
														, new System.EventHandler(this.refresh_ButtonClick));
			// Tooltip texts come from the same text helper as the column headers.
			btnRefreah.ToolTipText = _txtHelper.getText("tipRefreshScreen");
			CToolBarButton btnHelp = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig)
														, new System.EventHandler(HelpSolution));
			btnHelp.ToolTipText = _txtHelper.getText("tipHelp");
			// Refresh first, then help, matching the action menu.
			_actionToolBar = new CToolBarButton[] { btnRefreah, btnHelp};
		}
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);


		public void HelpSolution(object sender, System.EventArgs e) {
			if (log.IsInfoEnabled) {
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			}
			// The help file is fetched as a resource. When it resolves to null, the click does
			// nothing.
			HelpObject lhpoHelp = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			// A new Button is passed as the parent control of the help window, and the topic page
			// is fixed.
			if (lhpoHelp !=null) lhpoHelp.ShowHelpTopic(new Button(),"CONSOLE/PROC.htm");
		}

		#region screenType
        protected override SolutionScreenType ScreenType {
            // Constant value: this pane always reports the LINKED screen type.
            get { return SolutionScreenType.LINKED; }
        }
        #endregion
	}
}
