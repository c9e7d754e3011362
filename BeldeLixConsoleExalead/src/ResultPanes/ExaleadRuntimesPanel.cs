/*
 * Shows, in a Windows Forms result pane, the runtime components recorded in a runtimes XML file on
 * the search server host, and lets the user start, stop, configure, add or remove them. launch
 * reads that file through SadFsq and builds one ListView row per module entry, keeping the parsed
 * component in the row's Tag. It then connects with AdxAdmin to each row's own host and refreshes
 * the row from that host's installation list, or paints it red. Activating a row builds xmlComp
 * and an editor control in panel4, and later edits raise _bHasModif. The configure and delete
 * handlers read the edited values, write the host's installation list first and only then rewrite
 * the runtimes file. load clears the list and xmlComp, so refresh calls load before launch.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using log4net;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;

namespace BeldeLix.Console.Exalead.ResultPanes
{
	/// <summary>
	/// Implémentation du panel pour la vue des runtime exalead.
	/// </summary>
	public class ExaleadRuntimesPanel : ExaleadPanelBase
	{
		#region Logger
		/// <summary>
		/// Logger keyed on the declaring type; most methods here log their own name at Info level
		/// when that level is enabled.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
		#endregion
		
		#region Attributs
		/// <summary>
		/// Editor control for the activated runtime, rebuilt inside panel4 on each successful
		/// activation; getUpdatedRuntimeComponent reads its values, so it is only meaningful after
		/// a row has been activated.
		/// </summary>
		private CommonControls.ObdelixComposant		compRuntime;
		/// <summary>
		/// Repository XML of the currently activated runtime. It is null after load, before any
		/// activation and after a failed activation; start, stop, restart and delete do nothing
		/// while it is null.
		/// </summary>
		private XmlDocument						xmlComp;
		/// <summary>
		/// The position of each button in toolBar1 drives toolBar1_ButtonClick: 0 start, 1 stop, 2
		/// restart, 3 separator, 4 refresh, 5 separator, 6 help.
		/// </summary>
		private System.Windows.Forms.ToolBar toolBar1;
		private System.Windows.Forms.ToolBarButton btRunStart;
		private System.Windows.Forms.ToolBarButton btRunStop;
		private System.Windows.Forms.ToolBarButton btRunRestart;
		private System.Windows.Forms.ToolBarButton toolBarButton1;
		private System.Windows.Forms.ToolBarButton toolBarButton2;
		private System.Windows.Forms.ToolBarButton btRunRefresh;
		private System.Windows.Forms.ToolBarButton btRunHelp;
		private System.Windows.Forms.Panel panel3;
		/// <summary>
		/// Columns 1 to 7 match sub-items 0 to 6: name, server, port, path, state, type, install
		/// status. launch, runRuntimeCmd and the activation handlers address sub-items by these
		/// positions.
		/// </summary>
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		private System.Windows.Forms.ColumnHeader columnHeader6;
		private System.Windows.Forms.ColumnHeader columnHeader7;
		/// <summary>
		/// Bottom panel that hosts the editor control; it stays hidden, with its splitter, until a
		/// row is activated.
		/// </summary>
		private System.Windows.Forms.Panel panel4;
		private System.Windows.Forms.Splitter splitter1;
		private System.Windows.Forms.ListView lvRuntimes;
		#endregion

		#region Constructeur
		/// <summary>
		/// Constructeur.
		/// </summary>
		/// <param name="pmodExalead">Reference au module Exalead utilisant ce pane.</param>
		/// <param name="pxmlExalead">Document XML implémentant les information sur les brokers associés</param>
		/// <param name="pConfig">Configuration du système.</param>
		public ExaleadRuntimesPanel(ModuleExalead pmodExalead,XmlDocument pxmlExalead,Config pConfig) : base(pmodExalead,pxmlExalead,pConfig)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}
			
			if(log.IsDebugEnabled)
			{
				log.Debug("[pmodExalead=\"" + pmodExalead +"\""
					+ ",pxmlExalead=\"" + pxmlExalead +"\""
					+ ",pConfig=\"" + pConfig +"\"]");
			}

			//
			// Requis pour la prise en charge du concepteur Windows Forms
			//
			InitializeComponent();

			// Images are added in the order start, stop, restart, refresh, help, so their indexes
			// 0 to 4 are the ImageIndex values assigned just below.
			toolBar1.ImageList					= new ImageList();
			toolBar1.ImageList.ColorDepth		= ColorDepth.Depth32Bit;
			toolBar1.ImageList.ImageSize		= new Size(16,16);
			toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"start16.ico",_cfgConfig));
			toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"stop16.ico",_cfgConfig));
			toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"restart16.ico",_cfgConfig));
			toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"refresh16.ico",_cfgConfig));
			toolBar1.ImageList.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"help16.ico",_cfgConfig));
			
			btRunStart.ImageIndex		= 0;
			btRunStop.ImageIndex		= 1;
			btRunRestart.ImageIndex		= 2;
			btRunRefresh.ImageIndex		= 3;
			btRunHelp.ImageIndex		= 4;
			
			btRunStart.ToolTipText		= _txtHelper.getText("tipRunStart");
			btRunStop.ToolTipText		= _txtHelper.getText("tipRunStop");
			btRunRestart.ToolTipText	= _txtHelper.getText("tipRunReStart");

			toolBar1.Invalidate(true);
			// Wired after InitializeComponent so that the buttons already exist when the handler
			// resolves them by index.
			toolBar1.ButtonClick		+= new ToolBarButtonClickEventHandler(this.toolBar1_ButtonClick);
			
			columnHeader1.Text		= _txtHelper.getText("hdrName");
			columnHeader2.Text		= _txtHelper.getText("hdrServer");
			columnHeader3.Text		= _txtHelper.getText("hdrPort");
			columnHeader4.Text		= _txtHelper.getText("hdrPath");
			columnHeader5.Text		= _txtHelper.getText("hdrState");
			columnHeader6.Text		= _txtHelper.getText("hdrType");
			columnHeader7.Text		= _txtHelper.getText("hdrStatus");
			
			lvRuntimes.MultiSelect		= false;
			lvRuntimes.FullRowSelect	= true;
			lvRuntimes.HideSelection	= false;
			// The small image list starts empty and only grows: launch appends one icon per row
			// and points the row at the newest index.
			lvRuntimes.SmallImageList	= new ImageList();
			lvRuntimes.SmallImageList.ColorDepth	= ColorDepth.Depth32Bit;
			lvRuntimes.SmallImageList.ImageSize	= new Size(16,16);

			// Editor area is hidden until lvRuntimes_ItemActivate succeeds.
			splitter1.Visible			= false;
			panel4.Visible				= false;

			// label3 and icoSol come from the base panel; they hold the pane title and its
			// 32-pixel icon.
			label3.Text					= _txtHelper.getText("tbcRuntimes");
			icoSol.Image				= ((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"exaleadruns32.ico",_cfgConfig)).ToBitmap();
		}
		#endregion
		
		#region Fonctions InitializeComponent
		/// <summary>
		/// Designer layout. panel3 holds the list, the splitter and panel4, and WinForms docks from
		/// the last added control first, so panel4 takes the bottom, the splitter sits on top of it
		/// and the list fills what is left. panel1, panel2 and icoSol belong to the base class,
		/// which is why their layout is suspended and resumed here as well.
		/// </summary>
		private void InitializeComponent() {
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.btRunStart = new System.Windows.Forms.ToolBarButton();
			this.btRunStop = new System.Windows.Forms.ToolBarButton();
			this.btRunRestart = new System.Windows.Forms.ToolBarButton();
			this.toolBarButton1 = new System.Windows.Forms.ToolBarButton();
			this.btRunRefresh = new System.Windows.Forms.ToolBarButton();
			this.toolBarButton2 = new System.Windows.Forms.ToolBarButton();
			this.btRunHelp = new System.Windows.Forms.ToolBarButton();
			this.panel3 = new System.Windows.Forms.Panel();
			this.lvRuntimes = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
			this.splitter1 = new System.Windows.Forms.Splitter();
			this.panel4 = new System.Windows.Forms.Panel();
			this.panel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.icoSol)).BeginInit();
			this.panel2.SuspendLayout();
			this.panel3.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.AutoScroll = true;
			this.panel2.Controls.Add(this.panel3);
			this.panel2.Controls.Add(this.toolBar1);
			// 
			// toolBar1
			// 
			this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
			this.toolBar1.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {
																		this.btRunStart,
																		this.btRunStop,
																		this.btRunRestart,
																		this.toolBarButton1,
																		this.btRunRefresh,
																		this.toolBarButton2,
																		this.btRunHelp});
			this.toolBar1.ButtonSize = new System.Drawing.Size(16, 16);
			this.toolBar1.DropDownArrows = true;
			this.toolBar1.Location = new System.Drawing.Point(3, 3);
			this.toolBar1.Name = "toolBar1";
			this.toolBar1.ShowToolTips = true;
			this.toolBar1.Size = new System.Drawing.Size(574, 28);
			this.toolBar1.TabIndex = 0;
			// 
			// btRunStart
			// 
			this.btRunStart.Name = "btRunStart";
			// 
			// btRunStop
			// 
			this.btRunStop.Name = "btRunStop";
			// 
			// btRunRestart
			// 
			this.btRunRestart.Name = "btRunRestart";
			// 
			// toolBarButton1
			// 
			this.toolBarButton1.Name = "toolBarButton1";
			this.toolBarButton1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
			// 
			// btRunRefresh
			// 
			this.btRunRefresh.Name = "btRunRefresh";
			// 
			// toolBarButton2
			// 
			this.toolBarButton2.Name = "toolBarButton2";
			this.toolBarButton2.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
			// 
			// btRunHelp
			// 
			this.btRunHelp.Name = "btRunHelp";
			// 
			// panel3
			// 
			this.panel3.Controls.Add(this.lvRuntimes);
			this.panel3.Controls.Add(this.splitter1);
			this.panel3.Controls.Add(this.panel4);
			this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel3.Location = new System.Drawing.Point(3, 31);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(574, 398);
			this.panel3.TabIndex = 1;
			// 
			// lvRuntimes
			// 
			this.lvRuntimes.Activation = System.Windows.Forms.ItemActivation.OneClick;
			this.lvRuntimes.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																		 this.columnHeader1,
																		 this.columnHeader2,
																		 this.columnHeader3,
																		 this.columnHeader4,
																		 this.columnHeader5,
																		 this.columnHeader6,
																		 this.columnHeader7});
			this.lvRuntimes.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lvRuntimes.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.lvRuntimes.FullRowSelect = true;
			this.lvRuntimes.GridLines = true;
			this.lvRuntimes.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.lvRuntimes.HideSelection = false;
			this.lvRuntimes.Location = new System.Drawing.Point(0, 0);
			this.lvRuntimes.MultiSelect = false;
			this.lvRuntimes.Name = "lvRuntimes";
			this.lvRuntimes.Size = new System.Drawing.Size(574, 195);
			this.lvRuntimes.TabIndex = 0;
			this.lvRuntimes.UseCompatibleStateImageBehavior = false;
			this.lvRuntimes.View = System.Windows.Forms.View.Details;
			this.lvRuntimes.ItemActivate += new System.EventHandler(this.lvRuntimes_ItemActivate);
			this.lvRuntimes.SelectedIndexChanged += new System.EventHandler(this.lvRuntimes_SelectedItemChange);
			// 
			// splitter1
			// 
			this.splitter1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.splitter1.Location = new System.Drawing.Point(0, 195);
			this.splitter1.Name = "splitter1";
			this.splitter1.Size = new System.Drawing.Size(574, 3);
			this.splitter1.TabIndex = 2;
			this.splitter1.TabStop = false;
			// 
			// panel4
			// 
			this.panel4.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel4.Location = new System.Drawing.Point(0, 198);
			this.panel4.Name = "panel4";
			this.panel4.Size = new System.Drawing.Size(574, 200);
			this.panel4.TabIndex = 1;
			// 
			// ExaleadRuntimesPanel
			// 
			this.Name = "ExaleadRuntimesPanel";
			this.panel1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.icoSol)).EndInit();
			this.panel2.ResumeLayout(false);
			this.panel2.PerformLayout();
			this.panel3.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
		
		#region Fonctions de construction
		/// <summary>
		/// Fonction de construction du menu d'action : les menus catégoriés en
		/// fonction du contexte.
		/// </summary>
		protected override void constructActionMenu()
		{
			// Builds the context menu entries in the order add, configure, delete, separator,
			// refresh, help and stores them in the inherited _actionMenu field.
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}
			
			// Entries are gathered in an untyped list and converted to a typed array at the end.
			ArrayList lstMenuItem = new ArrayList();
			
			CMenuEntry mnuItemAdd	= new CMenuEntry(_txtHelper.getText("mnuAddExaleadRuntime"),(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"exaleadrun16new.ico",_cfgConfig));
			mnuItemAdd.Clicked += new System.EventHandler(this.addRuntime_Click);
			lstMenuItem.Add(mnuItemAdd);
			
			CMenuEntry mnuItemConf	= new CMenuEntry(_txtHelper.getText("mnuConfigureExaleadRuntime"),(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"exaleadrun16conf.ico",_cfgConfig));
			mnuItemConf.Clicked += new System.EventHandler(this.ConfigRuntime_Click);
			lstMenuItem.Add(mnuItemConf);
			
			CMenuEntry mnuItemDel	= new CMenuEntry(_txtHelper.getText("mnuUnConfigureExaleadRuntime"),(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"exaleadrun16del.ico",_cfgConfig));
			mnuItemDel.Clicked += new System.EventHandler(this.DeleteRuntime_Click);
			lstMenuItem.Add(mnuItemDel);

			CMenuEntry mnuItemSep	= new CMenuEntry();
			mnuItemSep.Separator = true;
			lstMenuItem.Add(mnuItemSep);

			// refresh
			CMenuEntry mnuItemRefresh = new CMenuEntry(_txtHelper.getText("btnRefresh"),(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"refresh16.ico",_cfgConfig), new System.EventHandler(this.refresh_ButtonClick));
			lstMenuItem.Add(mnuItemRefresh);
			
			CMenuEntry mnuItemHelp		= new CMenuEntry(_txtHelper.getText("btnHelp"),(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"help16.ico",_cfgConfig), new System.EventHandler(this.HelpExalead));
			lstMenuItem.Add(mnuItemHelp);
			
			// ToArray with the element type gives a CMenuEntry array and fails if any element is
			// of another type.
			this._actionMenu		= (CMenuEntry[])lstMenuItem.ToArray(typeof(BeldeLix.Console.Modules.CMenuEntry));
		}
		
		/// <summary>
		/// Fonction de construction de la toolbar d'action.
		/// </summary>
		protected override void contructActionToolBar()
		{
			// Builds the action toolbar with the same handlers as the menu: add, configure and
			// delete act on the runtimes, then refresh and help, with two separators between the
			// groups.
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			CToolBarButton btnAddRun		= new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"exaleadrun16new.ico",_cfgConfig));
			btnAddRun.Clicked				+= new System.EventHandler(this.addRuntime_Click);
			btnAddRun.ToolTipText			= _txtHelper.getText("tipAddExaleadRuntime");
			btnAddRun.Text					= _txtHelper.getText("btnAddExaleadRuntime");
			
			CToolBarButton btnRunConfig		= new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"exaleadrun16conf.ico",_cfgConfig));
			btnRunConfig.ToolTipText		= _txtHelper.getText("tipConfigureExaleadRuntime");
			btnRunConfig.Text				= _txtHelper.getText("btnConfigureExaleadRuntime");
			btnRunConfig.Clicked			+= new System.EventHandler(this.ConfigRuntime_Click);
			
			CToolBarButton btnDelRun		= new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"exaleadrun16del.ico",_cfgConfig));
			btnDelRun.ToolTipText			= _txtHelper.getText("tipDeconfigureExaleadRuntime");
			btnDelRun.Text					= _txtHelper.getText("btnDeconfigureExaleadRuntime");
			btnDelRun.Clicked				+= new System.EventHandler(this.DeleteRuntime_Click);

			CToolBarButton spacer1			= new CToolBarButton();
			spacer1.Separator				= true;
			
			CToolBarButton btnRefresh		= new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"refresh16.ico",_cfgConfig), new System.EventHandler(this.refresh_ButtonClick));
			btnRefresh.ToolTipText			= _txtHelper.getText("tipRefreshScreen");
			
			CToolBarButton spacer2			= new CToolBarButton();
			spacer2.Separator				= true;

			CToolBarButton btnHelp			= new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"help16.ico",_cfgConfig), new System.EventHandler(this.HelpExalead));
			btnHelp.ToolTipText				= _txtHelper.getText("tipHelp");

			// The array order is the order in which the buttons are displayed.
			this._actionToolBar = new CToolBarButton[]
			{
				btnAddRun,
				btnRunConfig,
				btnDelRun,
				spacer1,
				btnRefresh,
				spacer2,
				btnHelp
			};
		}
		#endregion
		
		#region Properties
		/// <summary>
		/// Type de screen.
		/// </summary>
		protected override ExaleadScreenType ScreenType
		{
			// Identifies this pane as the runtimes screen for the base class.
			get 
			{
				if(log.IsInfoEnabled)
				{
					log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
				}

				return ExaleadScreenType.RUNTIMES; 
			}
		}
		#endregion

		#region Chargement du module
		/// <summary>
		/// Chargement des données du module séléctionné.
		/// Ici on charge la liste des runtimes en fonction des configuration effectué par le module Exalead.
		/// </summary>
		public override bool load()
		{
			// Resets the pane without any server access: it empties the list, hides the editor,
			// forgets the activated runtime and clears the modification flag. It always returns
			// true, and launch fills the list afterwards.
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}
			
			panel3.SuspendLayout();
			
			lvRuntimes.Items.Clear();
			panel4.Visible			= false;
			splitter1.Visible		= false;
			
			// With xmlComp null, start, stop, restart and delete are refused until a row is
			// activated again.
			xmlComp					= null;
			panel3.ResumeLayout(true);
			
			// Cleared so that the next activation does not ask for confirmation about edits from a
			// previous selection.
			_bHasModif				= false;
			
			return true;
		}
		
		/// <summary>
		/// Chargement du module avec affichage du loader.
		/// </summary>
		public override void launch()
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			// Shows the loading message in the status bar and as a wait alert while the remote
			// calls run.
			_exaleadScopePane.Console.StatusText	= _txtHelper.getText("msgLoadExaleadRuntimes");
			_exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait,_txtHelper.getText("msgLoadExaleadRuntimes"));
			
			// The search server host is named by the servername node of the module document; the
			// runtimes file lives on that host.
			Serveur srvMachine	= ServeurProvider.getServeur(_xmlExaleadServer.DocumentElement.SelectSingleNode("./servername").InnerText,_cfgConfig);
			
			// If the host cannot be loaded, the method returns at once and the list stays empty.
			if(!_exaleadCtrl.chargeServeur(srvMachine,_cfgConfig))
			{
				return;
			}
			
			string strRes;
			SadFsq sadFsq = new SadFsq(srvMachine,_cfgConfig);
			// Remote calls return the string CST_RESPONSE_OK on success; any other string is
			// treated as the error text and appended to the message box.
			if((strRes = sadFsq.connect()) != AdxServeur.CST_RESPONSE_OK)
			{
				_exaleadScopePane.Console.StatusText	= _txtHelper.getText("errConnectEchec");
				MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRes,_txtHelper.getText("errConnectEchec"),MessageBoxButtons.OK,MessageBoxIcon.Error);
				return;
			}
			
			_exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait,_txtHelper.getText("msgLoadExaleadPubs"));
			// The runtimes file path is the module's data path, then the separator of the host
			// platform, then the file name, so the separator follows what SadFsq reports for the
			// host rather than the console's own system.
			string pathFileName = _xmlExaleadServer.DocumentElement.SelectSingleNode("./module/exalead.files.datapath").InnerText;

			if(sadFsq.PlateForm == ConfigCST.CST_UNIX)
			{
				pathFileName += ConfigCST.CST_UNIX_SEP + ExaleadCtrl.CST_RUNTIMES_FILENAME;
			}
			else
			{
				pathFileName += ConfigCST.CST_WIN32_SEP + ExaleadCtrl.CST_RUNTIMES_FILENAME;
			}
			
			//
			// Récupération de la liste des runtimes sur le serveur
			//
			if(sadFsq.isFileExist(pathFileName) == AdxServeur.CST_RESPONSE_OK)
			{
				byte[] resData				= null;
				// The whole file is fetched as bytes into resData and parsed only when the call
				// reports success.
				strRes						= sadFsq.getFile(pathFileName, out resData);
			
				if(strRes != AdxServeur.CST_RESPONSE_OK)
				{
					_exaleadScopePane.Console.StatusText			= _txtHelper.getText("errGetExaleadRuns");
					_exaleadScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errGetExaleadRuns") + "\r\n" + strRes, _txtHelper.getText("titGetExaleadRuns"),MessageBoxButtons.OK,MessageBoxIcon.Error);
				}
				else
				{
					try
					{
						XmlDocument xmlSrv		= new XmlDocument();
						// StreamReader detects a byte order mark and otherwise decodes as UTF-8
						// before the text is handed to LoadXml.
						System.IO.StreamReader struRead	= new System.IO.StreamReader(new System.IO.MemoryStream(resData));
						xmlSrv.LoadXml(struRead.ReadToEnd());
						struRead.Close();
						
						// Each /runtimes/module element is copied into its own document because
						// the component factory parses a whole XmlDocument.
						XmlNodeList oLstRuntime			= xmlSrv.SelectNodes("/runtimes/module");
						foreach(XmlNode component in oLstRuntime)
						{
							XmlDocument xmlRuntime		= new XmlDocument();
							xmlRuntime.LoadXml(component.OuterXml);
							// This local compRuntime holds the component read from the file; it is
							// not the editor field of the same name.
							IAdxComponent compRuntime	= CAdxComponentFactory.getAdxComponentFromType("EXALEAD",true,_cfgConfig).fromXml(xmlRuntime);
							
							// One icon per row, built from the type and status in the file; the
							// row's image index is Count - 1, the icon just added.
							lvRuntimes.SmallImageList.Images.Add(ModuleCtrl.getComponentIco("EXALEAD",compRuntime.Type,compRuntime.Status,_cfgConfig));
							// The state column starts as running for every row; the second pass
							// below replaces it with unknown when the host check fails.
							ListViewItem liRuntime	= new ListViewItem(
								new string[]
								{
									compRuntime.Name,
									compRuntime.ServerName,
									compRuntime.dictionnaryGet("exalead.tools.baseport"),
									compRuntime.Path,
									_txtHelper.getText("lblRunning"),
									compRuntime.Type,
									compRuntime.dictionnaryGet("component.exalead.installstatus")
								},lvRuntimes.SmallImageList.Images.Count - 1);
							// The Tag keeps the component as read from the file; the handlers
							// below cast it back to IAdxComponent and use its Status, Name and
							// ServerName.
							liRuntime.Tag			= compRuntime;
							liRuntime.ImageIndex	= lvRuntimes.SmallImageList.Images.Count - 1;
							lvRuntimes.Items.Add(liRuntime);
						}
					}
					catch(Exception ex)
					{
						_exaleadScopePane.Console.FastDialog.closeAlert();
						_exaleadScopePane.Console.StatusText	= _txtHelper.getText("errLoadExaleadRuns");
						MessageBox.Show(_txtHelper.getText("errLoadExaleadRuns") + "\r\n" + ex.Message,_txtHelper.getText("titGetExaleadRuns"),MessageBoxButtons.OK,MessageBoxIcon.Error);
					}
				}
			}
			
			// The search server connection is closed before the per-host checks, which open their
			// own connections.
			sadFsq.close();

			// Second pass: each row is checked against the installation list of the host named in
			// its ServerName.
			foreach(ListViewItem li in lvRuntimes.Items)
			{
				IAdxComponent adxComposant	= (IAdxComponent)li.Tag;
				
				Serveur srvAdxInstall		= ServeurProvider.getServeur(adxComposant.ServerName,_cfgConfig);

				// A host that cannot be loaded marks the row red with an unknown state and the
				// not-found message in the status column.
				if(!_exaleadCtrl.chargeServeur(srvAdxInstall,_cfgConfig))
				{
					_exaleadScopePane.Console.StatusText	= _txtHelper.getText("errCanGetExaRunVers");
					li.SubItems[4].Text						= _txtHelper.getText("lblUnknow");
					li.SubItems[6].Text						= _txtHelper.getText("errCompNotFoundAdxInstall");
					li.BackColor							= Color.Red;
					li.ForeColor							= Color.White;
				}
				else
				{
					// The AdxAdmin connection uses the host name, port and credentials held by the
					// Serveur returned from ServeurProvider.
					AdxAdmin adxConnector			= new AdxAdmin(srvAdxInstall.getHostName(),srvAdxInstall.getPort(),
						srvAdxInstall.getUser(),srvAdxInstall.getPwd(),_cfgConfig);
					
					strRes		= adxConnector.connect();
					if(strRes != AdxServeur.CST_RESPONSE_OK)
					{
						// Closed before the row is marked, so a failed connection is not left
						// open.
						adxConnector.close();
						
						_exaleadScopePane.Console.StatusText	= _txtHelper.getText("errCanGetExaRunVers");
						li.SubItems[4].Text						= _txtHelper.getText("lblUnknow");
						li.SubItems[6].Text						= _txtHelper.getText("errCompNotFoundAdxInstall");
						li.BackColor							= Color.Red;
						li.ForeColor							= Color.White;
					}
					else
					{
						//
						// Récupération de la racine ADX pour le serveur.
						//
						CAdxInstall adxInstall		= null;
						// The connection is closed right after the installation list has been
						// fetched, since everything below works on the local copy.
						strRes						= adxConnector.getAdxInstall(out adxInstall);
						adxConnector.close();
						if(strRes != AdxServeur.CST_RESPONSE_OK)
						{
							_exaleadScopePane.Console.StatusText	= _txtHelper.getText("errCanGetExaRunVers");
							li.SubItems[4].Text						= _txtHelper.getText("lblUnknow");
							li.SubItems[6].Text						= _txtHelper.getText("errCompNotFoundAdxInstall");
							li.BackColor							= Color.Red;
							li.ForeColor							= Color.White;
						}
						else
						{
							IAdxComponent adxComp			= null;
							// A component matches on Name, Type and Family together; if several
							// match, the last one in the list is kept.
							foreach(IAdxComponent currComp in adxInstall.Components)
							{
								if((currComp.Name == adxComposant.Name)
									&& (currComp.Type == adxComposant.Type)
									&& (currComp.Family == adxComposant.Family))
								{
									adxComp					= currComp;
								}
							}

							// No matching component on the host: the row is marked red and
							// continue moves on to the next row.
							if(adxComp == null)
							{
								_exaleadScopePane.Console.StatusText	= _txtHelper.getText("errCanGetExaRunVers");
								li.SubItems[4].Text						= _txtHelper.getText("lblUnknow");
								li.SubItems[6].Text						= _txtHelper.getText("errCompNotFoundAdxInstall");
								li.BackColor							= Color.Red;
								li.ForeColor							= Color.White;

								continue;
							}

							// The icon is rebuilt from the live status on the host, and UPDATE
							// status also gets the update background colour.
							lvRuntimes.SmallImageList.Images.Add(ModuleCtrl.getComponentIco("EXALEAD",adxComposant.Type,adxComp.Status,_cfgConfig));
							li.ImageIndex = lvRuntimes.SmallImageList.Images.Count - 1;
							if(adxComp.Status == CAdxComponentStatus.UPDATE)
							{
								li.BackColor			= ConfigCST.updateColor;
							}

							// Name, server and type come from the runtimes file, while port, path
							// and install status come from the host's installation list, so these
							// columns show the host's current values.
							li.SubItems[0].Text		= adxComposant.Name;
							li.SubItems[1].Text		= adxComposant.ServerName;
							li.SubItems[2].Text		= adxComp.dictionnaryGet("exalead.tools.baseport");
							li.SubItems[3].Text		= adxComp.Path;
							li.SubItems[4].Text		= _txtHelper.getText("lblRunning");
							li.SubItems[5].Text		= adxComposant.Type;
							li.SubItems[6].Text		= adxComp.dictionnaryGet("component.exalead.installstatus");
						}
					}
				}
			}

			// Forces a repaint once all rows have been updated, then closes the wait alert that
			// launch opened.
			lvRuntimes.Invalidate(true);
			lvRuntimes.PerformLayout();
			_exaleadScopePane.Console.FastDialog.closeAlert();
		}
		#endregion
		
		#region Action Buttons
		/// <summary>
		/// Gestionnaire sur l'event click sur un des boutons de la toolbar.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Ce sont les arguments associés au bouton pressé.</param>
		protected void toolBar1_ButtonClick(object sender, ToolBarButtonClickEventArgs e)
		{
			// Dispatches on the clicked button's position in toolBar1 rather than on the button
			// object.
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			// Buttons 0 to 2 act on the selected runtime and need a selection.
			if(toolBar1.Buttons.IndexOf(e.Button) < 3)
			{
				if(lvRuntimes.SelectedItems.Count <= 0)
				{
					return;
				}

				ListViewItem liRunTime		= lvRuntimes.SelectedItems[0];
				IAdxComponent adxComposant	= (IAdxComponent)liRunTime.Tag;

				// Start, stop and restart also need an activated row (xmlComp set) and a Tag
				// component not in IDLE status. That status is the one read from the runtimes
				// file, because the second pass of launch does not replace the Tag.
				if((adxComposant == null) || (adxComposant.Status == CAdxComponentStatus.IDLE) || (xmlComp == null))
				{
					return;
				}

				switch(toolBar1.Buttons.IndexOf(e.Button))
				{
						// Démarrage
					case 0:
						startService(xmlComp, liRunTime);
						break;
						// Arrêt
					case 1:
						stopService(xmlComp, liRunTime);
						break;
						// Redemarrage
					case 2:
						// Restart issues the start only when the stop succeeded; a failed stop has
						// already shown its own error box.
						if(!stopService(xmlComp, liRunTime))
						{
							break;
						}
						startService(xmlComp, liRunTime);
						break;
				}
			}
			else
			{
				// Positions 3 and 5 are separators and match no case.
				switch(toolBar1.Buttons.IndexOf(e.Button))
				{
					// Refresh
					case 4:
						// load must run first so the list, image indexes and xmlComp are reset
						// before launch repopulates them.
						load();
						launch();
						break;
					// Aide
					case 6:
						HelpExalead(sender,e);
						break;
				}
			}
		}
		
		/// <summary>
		/// Fonction de démarrage de la Runtime.
		/// </summary>
		/// <param name="xmlRuntime">Objet implémentant la Runtime en XML.</param>
		/// <param name="pItem">Item de référence de la vue liste contenant la Runtime.</param>
		/// <returns>True la fonction se déroule sans erreur false sinon.</returns>
		public bool startService(XmlDocument xmlRuntime, ListViewItem pItem)
		{
			// Starts the runtime on the host named in the server column of pItem; the work is done
			// by runRuntimeCmd with the verb "start".
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}
			
			if(log.IsDebugEnabled)
			{
				log.Debug("[xmlRuntime=\"" + xmlRuntime +"\""
					+ ",pItem=\"" + pItem +"\"]");
			}

			Serveur srvRuntime				= ServeurProvider.getServeur(pItem.SubItems[1].Text,_cfgConfig);
			
			// Returns false without running anything when the host cannot be loaded.
			if(!_exaleadCtrl.chargeServeur(srvRuntime,_cfgConfig))
			{
				return false;
			}
			
			return runRuntimeCmd(srvRuntime,pItem,"start");
		}

		/// <summary>
		/// Fonction d'arrêt de la Runtime.
		/// </summary>
		/// <param name="xmlRuntime">Objet implémentant la Runtime en XML.</param>
		/// <param name="pItem">Item de référence de la vue liste contenant la Runtime.</param>
		/// <returns>True la fonction se déroule sans erreur false sinon.</returns>
		public bool stopService(XmlDocument xmlRuntime, ListViewItem pItem)
		{
			// Same as startService with the verb "stop"; restart relies on its boolean result.
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}
			
			if(log.IsDebugEnabled)
			{
				log.Debug("[xmlRuntime=\"" + xmlRuntime +"\""
					+ ",pItem=\"" + pItem +"\"]");
			}

			Serveur srvRuntime				= ServeurProvider.getServeur(pItem.SubItems[1].Text,_cfgConfig);
			
			if(!_exaleadCtrl.chargeServeur(srvRuntime,_cfgConfig))
			{
				return false;
			}

			return runRuntimeCmd(srvRuntime,pItem,"stop");
		}

		/// <summary>
		/// Starts or stops the runtime's instance on its host, as the configurator does for the
		/// search server: cvinit.sh of its data folder on Unix, the "Exalead CloudView - name"
		/// service elsewhere. The state column shows the result.
		/// </summary>
		protected bool runRuntimeCmd(Serveur psrvRuntime, ListViewItem pItem, string pstrVerb)
		{
			// The command runs on the runtime's own host, connected through SadFsq with the
			// Serveur passed in.
			IAdxComponent adxRuntime	= (IAdxComponent)pItem.Tag;
			SadFsq sadFsq				= new SadFsq(psrvRuntime,_cfgConfig);
			string strRes				= sadFsq.connect();
			// On a failed connection strRes keeps the connection error, which the check below
			// reports.
			if(strRes == AdxServeur.CST_RESPONSE_OK)
			{
				string strCmd;
				// On Unix two lines are sent: a cd into the bin folder under the runtime's
				// datapath, then cvinit.sh with the verb. For datapath /opt/rt and verb stop this
				// gives "cd /opt/rt/bin" and "./cvinit.sh stop". Elsewhere net start or net stop
				// is run on a quoted service name ending with the runtime's Name.
				if(sadFsq.PlateForm == ConfigCST.CST_UNIX)
					strCmd	= "cd " + adxRuntime.dictionnaryGet("exalead.files.datapath") + "/bin\n./cvinit.sh " + pstrVerb;
				else
					strCmd	= "net " + pstrVerb + " \"Exalead CloudView - " + adxRuntime.Name + "\"";
				string strOut, strErr;
				// Only the returned status decides success; the command's standard output and
				// error text are not examined.
				strRes = sadFsq.runCmd(strCmd,out strOut,out strErr);
				// The connection is closed only on the branch where it was opened.
				sadFsq.close();
			}
			if(strRes != AdxServeur.CST_RESPONSE_OK)
			{
				MessageBox.Show(_txtHelper.getText("errCommandLaunch") + "\r\n" + strRes,_txtHelper.getText("titGetExaleadRuns"),MessageBoxButtons.OK,MessageBoxIcon.Error);
				return false;
			}
			// The state column shows the start label for "start" and the stop label for any other
			// verb.
			pItem.SubItems[4].Text	= _txtHelper.getText(pstrVerb == "start" ? "lblStateStart" : "lblStateStop");
			return true;
		}

		/// <summary>
		/// Rewrites the search server's runtimes file: the entry of the runtime named pstrName on
		/// pstrServer is removed, then padxRuntime (when given) is appended in its place.
		/// </summary>
		protected bool majRuntimesFile(string pstrName, string pstrServer, IAdxComponent padxRuntime)
		{
			// The runtimes file is rewritten on the search server host named by the module
			// document, the same file that launch reads.
			Serveur srvMachine	= ServeurProvider.getServeur(_xmlExaleadServer.DocumentElement.SelectSingleNode("./servername").InnerText,_cfgConfig);
			if(!_exaleadCtrl.chargeServeur(srvMachine,_cfgConfig))
			{
				return false;
			}
			SadFsq sadFsq		= new SadFsq(srvMachine,_cfgConfig);
			string strRes		= sadFsq.connect();
			if(strRes == AdxServeur.CST_RESPONSE_OK)
			{
				// Same path rule as in launch: data path, platform separator, runtimes file name.
				string pathFileName	= _xmlExaleadServer.DocumentElement.SelectSingleNode("./module/exalead.files.datapath").InnerText
					+ (sadFsq.PlateForm == ConfigCST.CST_UNIX ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP) + ExaleadCtrl.CST_RUNTIMES_FILENAME;
				XmlDocument xmlRuns	= new XmlDocument();
				// Starting from an empty runtimes root means a missing file is created holding
				// only the appended runtime.
				xmlRuns.LoadXml("<runtimes/>");
				string strContent;
				if(sadFsq.isFileExist(pathFileName) == AdxServeur.CST_RESPONSE_OK)
				{
					// If the existing file cannot be read, strRes is no longer OK and the write
					// below is skipped, so the file is left unchanged.
					strRes	= sadFsq.readFile(pathFileName,out strContent);
					if(strRes == AdxServeur.CST_RESPONSE_OK) xmlRuns.LoadXml(strContent);
				}
				if(strRes == AdxServeur.CST_RESPONSE_OK)
				{
					// Each entry is parsed as a component so it can be compared by Name and
					// ServerName; Type is not compared here.
					foreach(XmlNode xnRun in xmlRuns.SelectNodes("/runtimes/module"))
					{
						IAdxComponent adxRun	= CAdxComponentFactory.getAdxComponentFromType("EXALEAD",true,_cfgConfig);
						XmlDocument xmlRun		= new XmlDocument();
						xmlRun.LoadXml(xnRun.OuterXml);
						adxRun.fromXml(xmlRun);
						if(adxRun.Name == pstrName && adxRun.ServerName == pstrServer)
						{
							// Only the first match is removed; the break also ends the loop right
							// after the node list has been changed.
							xmlRuns.DocumentElement.RemoveChild(xnRun);
							break;
						}
					}
					// The new entry comes from a different XmlDocument, so it has to be imported
					// into xmlRuns before it can be appended. Passing null removes the entry
					// without a replacement, which is how a runtime is deleted.
					if(padxRuntime != null) xmlRuns.DocumentElement.AppendChild(xmlRuns.ImportNode(padxRuntime.toXml().DocumentElement,true));
					// The whole document is written back, replacing the previous file.
					strRes	= sadFsq.putFile(pathFileName,xmlRuns.OuterXml);
				}
				sadFsq.close();
			}
			// Connection, read and write failures all end up in the same error box.
			if(strRes != AdxServeur.CST_RESPONSE_OK)
			{
				MessageBox.Show(_txtHelper.getText("errPutFile") + "\r\n" + strRes,_txtHelper.getText("titGetExaleadRuns"),MessageBoxButtons.OK,MessageBoxIcon.Error);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Writes the runtime's values, with the install status pstrStatus, into the installation
		/// list of its own host (as the configurator's majadxinstall does for the search server).
		/// </summary>
		protected bool majRuntimeAdxInstall(IAdxComponent padxRuntime, string pstrStatus)
		{
			// Updates the installation list on the runtime's own host, not on the search server.
			Serveur srvAdxInstall	= ServeurProvider.getServeur(padxRuntime.ServerName,_cfgConfig);
			if(!_exaleadCtrl.chargeServeur(srvAdxInstall,_cfgConfig))
			{
				return false;
			}
			AdxAdmin adxConnector	= new AdxAdmin(srvAdxInstall.getHostName(),srvAdxInstall.getPort(),srvAdxInstall.getUser(),srvAdxInstall.getPwd(),_cfgConfig);
			string strRes			= adxConnector.connect();
			CAdxInstall adxInstall	= null;
			// Each step runs only if the previous one returned OK, so strRes holds the first error
			// met.
			if(strRes == AdxServeur.CST_RESPONSE_OK) strRes = adxConnector.getAdxInstall(out adxInstall);
			if(strRes == AdxServeur.CST_RESPONSE_OK)
			{
				// strRes is preset to the not-found message, so the method fails when no component
				// in the list matches.
				strRes = _txtHelper.getText("errCompNotFoundAdxInstall");
				// The status is written into the caller's component object, and that updated
				// object is the one stored in the list.
				padxRuntime.dictionnarySet("component.exalead.installstatus",pstrStatus);
				foreach(IAdxComponent currComp in adxInstall.Components)
				{
					if((currComp.Name == padxRuntime.Name) && (currComp.Type == padxRuntime.Type) && (currComp.Family == padxRuntime.Family))
					{
						// The matching entry takes all of the runtime's values through a toXml and
						// fromXml round trip, then the whole installation list is sent back to the
						// host.
						currComp.fromXml(padxRuntime.toXml());
						strRes = adxConnector.setAdxInstall(adxInstall);
					}
				}
			}
			// Closed on every path, including when connect failed.
			adxConnector.close();
			if(strRes != AdxServeur.CST_RESPONSE_OK)
			{
				MessageBox.Show(_txtHelper.getText("errPutAdxInstall") + "\r\n" + strRes,_txtHelper.getText("titGetExaleadRuns"),MessageBoxButtons.OK,MessageBoxIcon.Error);
				return false;
			}
			return true;
		}
		#endregion
		
		#region Action Menu
		/// <summary>
		/// Gestionnaire de l'événement help exalead.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Événement associé</param>
		public void HelpExalead(object sender,System.EventArgs e)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			// The help file is looked up through the resources; if none is returned, nothing is
			// shown.
			HelpObject hlpObject = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP,"ADX_Help_Install.chm",_cfgConfig);
			if(hlpObject != null)
			{
				// A fresh Button is passed as the parent control for the help window.
				hlpObject.ShowHelpTopic(new System.Windows.Forms.Button(),"CONSOLE/SRVEXALEAD.htm");
			}
		}
		#endregion
		
		#region ListView Events
		/// <summary>
		/// Reads the status column of the selected row, upper-cased, and gives it the update
		/// background colour when it converts to UPDATE; it never resets the colour.
		/// </summary>
		private void lvRuntimes_SelectedItemChange(object sender, System.EventArgs e)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}
			
			//
			// En preview on modifie le back color du current runtime 
			// en fonction de son statut pour qu'il soit distingué visuellement
			//
			if(lvRuntimes.SelectedItems.Count > 0)
			{
				ListViewItem liCurrRuntime	= lvRuntimes.SelectedItems[0];
				
				if(ModuleCtrl.convertStatus(liCurrRuntime.SubItems[6].Text.ToUpper()) == CAdxComponentStatus.UPDATE)
				{
					liCurrRuntime.BackColor	= ConfigCST.updateColor;
				}
			}
		}
		
		/// <summary>
		/// With one-click activation this runs when a row is clicked: it builds the repository XML
		/// for the runtime and shows its editor in panel4.
		/// </summary>
		private void lvRuntimes_ItemActivate(object sender, System.EventArgs e)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			// Unsaved edits in the current editor need a Yes before they are discarded.
			if(_bHasModif)
			{
				if(MessageBox.Show(_txtHelper.getText("msgConfirmAsk"),_txtHelper.getText("titConfirmAsk"),MessageBoxButtons.YesNo,MessageBoxIcon.Question) != DialogResult.Yes)
				{
					return;
				}
			}

			// Both are reset before building, so a failed build leaves xmlComp null and start,
			// stop and delete refused.
			xmlComp						= null;
			_bHasModif					= false;
			
			ListViewItem liSelRuntime	= lvRuntimes.SelectedItems[0];
			try
			{
				IAdxComponent compRuntime		= (IAdxComponent)liSelRuntime.Tag;
				XmlDocument xmlCompRuntime		= new XmlDocument();
				// Wraps the component in an element carrying its name and type as attributes,
				// empty label and comment, its path as configpath, its server name and then its
				// own XML; _exaleadCtrl turns this into repository XML.
				xmlCompRuntime.LoadXml("  <exalead name=\"" + compRuntime.Name
					+ "\" type=\"" + compRuntime.Type + "\"><label/>"
					+ "<comment/>"
					+ "<configpath>" + compRuntime.Path + "</configpath>"
					+ "<servername>" + compRuntime.ServerName + "</servername>"
					+ compRuntime.toXml().DocumentElement.OuterXml
					+ "</exalead>");
				
				xmlComp		= _exaleadCtrl.getXmlValueFromComponent(xmlCompRuntime);
			}
			catch(Exception ex)
			{
				// A build failure marks the row red with an unknown state, like the failed host
				// checks in launch.
				liSelRuntime.SubItems[4].Text	= _txtHelper.getText("lblUnknow");
				liSelRuntime.SubItems[6].Text		= _txtHelper.getText("errCompNotFoundAdxInstall");
				liSelRuntime.BackColor				= Color.Red;
				liSelRuntime.ForeColor				= Color.White;

				_exaleadScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show(_txtHelper.getText("errLoadExaleadRuntime") + "\r\n" + ex.Message,
					_txtHelper.getText("msgLoadExaleadRuntime"),MessageBoxButtons.OK,MessageBoxIcon.Error);
			}
			
			
			if(xmlComp != null)
			{
				panel4.SuspendLayout();
				// The height is set only when the panel is first shown, so a size the user picks
				// with the splitter is kept for later activations.
				if(!panel4.Visible)
				{
					panel4.Height			= 200;
					panel4.Visible			= true;
				}
				// The previous editor is removed before a new one is created for the selected
				// runtime.
				panel4.Controls.Clear();
				
				// Assigns the field that getUpdatedRuntimeComponent later reads from.
				compRuntime					= new CommonControls.ObdelixComposant(_cfgConfig);
				compRuntime.Dock			= System.Windows.Forms.DockStyle.Fill;
				compRuntime.Font			= new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				compRuntime.Location		= new System.Drawing.Point(3, 3);
				compRuntime.Name			= "adxCompRuntime";
				compRuntime.Size			= new System.Drawing.Size(574, 144);
				compRuntime.TabIndex		= 0;
				panel4.Controls.Add(compRuntime);
				
				// init receives the datatype delegate and must run before the icon, title and
				// values are set.
				compRuntime.init(new CommonControls.ObdelixComposant.GetDatatypeDelegate(_exaleadCtrl.GetDatatypeForParamExalead),_cfgConfig);
				// Icon and title come from the type, status and server columns of the row, so they
				// reflect the refreshed values shown in the list.
				compRuntime.Icon			= ModuleCtrl.getComponentIco("EXALEAD",liSelRuntime.SubItems[5].Text,ModuleCtrl.convertStatus(liSelRuntime.SubItems[6].Text.ToUpper()),_cfgConfig);
				compRuntime.Title			= ModuleCtrl.getComponentTitle("EXALEAD",liSelRuntime.SubItems[5].Text,liSelRuntime.SubItems[1].Text,_cfgConfig);
				// Values are loaded from the /repository node of xmlComp.
				compRuntime.chargeComponentFromXml(xmlComp,"/repository");

				// The handler is attached after the values are loaded, so events raised while
				// loading do not reach it and the modification flag only follows user edits.
				compRuntime.ValueChanged	+= new System.ComponentModel.PropertyChangedEventHandler(this.AdxComposant_ValueChanged);
				
				panel4.ResumeLayout();
				
				splitter1.Visible			= true;
			}
		}

		/// <summary>
		/// Gestionnaire de l'événement sur le value changed du contrôle.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Événement associé</param>
		protected virtual void AdxComposant_ValueChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			// Marks unsaved edits; activation and adding a runtime ask for confirmation while it
			// is set, and load or a new activation clear it.
			_bHasModif				= true;
		}

		/// <summary>
		/// Gestionnaire de l'événement add runtime pour la vue courante.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Événement associé</param>
		protected virtual void addRuntime_Click(object sender, System.EventArgs e)
		{
			// Proceeds when there are no unsaved edits, or when the user confirms discarding them.
			if((!_bHasModif) || (_bHasModif && MessageBox.Show(_txtHelper.getText("msgConfirmAsk"),_txtHelper.getText("titAddExaleadRuntime"),MessageBoxButtons.YesNo,MessageBoxIcon.Question) == DialogResult.Yes))
			{
				// Affichage des composants compatibles.
				CommonControls.AdxFrmInstallation frmInstall	= 
					new CommonControls.AdxFrmInstallation(CommonControls.AdxFrmInstallation.InstallationType.ITEM,
					null,new CommonControls.AdxFrmInstallation.GetItemComponentDelegate(_exaleadCtrl.GetItemComponentDelegate),
					new string[]{"EXALEAD"},
					new string[]{"BUILD",
									"SEARCH"},
					false,false,_cfgConfig);

				if(frmInstall.ShowDialog() == DialogResult.OK)
				{
					// The chosen component is passed with its own name and server, so an existing
					// entry for the same pair is replaced rather than duplicated.
					IAdxComponent selObject = (IAdxComponent)frmInstall.SelectedObject;
					bool bUpdate = majRuntimesFile(selObject.Name,selObject.ServerName,selObject);

					// Only the runtimes file is written when adding; the host's installation list
					// is left as it is.
					if(bUpdate)
					{
						// Rafraichissement de la vue
						refresh_ButtonClick(null,null);
					}
				}
			}
		}

		/// <summary>
		/// Gestionnaire de l'événement modif runtime pour la vue courante.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Événement associé</param>
		protected virtual void ConfigRuntime_Click(object sender, System.EventArgs e)
		{
			// Saves the edited values of the activated runtime. It needs the editor to be visible
			// and the user to confirm.
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			if(panel4.Visible && MessageBox.Show(_txtHelper.getText("msgConfirmConfig"),_txtHelper.getText("titConfirmAsk"),MessageBoxButtons.YesNo,MessageBoxIcon.Question) == DialogResult.Yes)
			{
				// Stops when the runtime's host cannot be loaded.
				if(!verifExaleadRuntimeParams())
				{
					return;
				}
				
				try
				{
					// The edited copy keeps its identity from the Tag, and the file entry is
					// located with the name and server of the original Tag component.
					IAdxComponent tmpComp = getUpdatedRuntimeComponent();
					string strRuntimeName = ((IAdxComponent)lvRuntimes.SelectedItems[0].Tag).Name;
					string strRuntimeSer  = ((IAdxComponent)lvRuntimes.SelectedItems[0].Tag).ServerName;
					// The host's installation list is written first with status active, and the
					// runtimes file is updated only if that succeeded, so a failed host update
					// leaves the file unchanged.
					if(majRuntimeAdxInstall(tmpComp,"active")) majRuntimesFile(strRuntimeName,strRuntimeSer,tmpComp);
				}
				catch(Exception ex)
				{
					// Errors are shown to the user and also written to the trace helper.
					MessageBox.Show(_txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message,_txtHelper.getText("titProgress"),MessageBoxButtons.OK,MessageBoxIcon.Error);
					_traceHelper.error(_txtHelper.getText("titAdxConfiguration") + "\r\n" + _txtHelper.getText("errProgressEchec") + "\r\n" + ex.Message);
				}
				
				// Refreshes whether or not the update succeeded, so the list shows what the hosts
				// actually hold.
				refresh_ButtonClick(null,null);
			}
		}

		/// <summary>
		/// Gestionnaire de l'événement déconfig runtime pour la vue courante.
		/// </summary>
		/// <param name="sender">Objet émetteur.</param>
		/// <param name="e">Événement associé</param>
		protected virtual void DeleteRuntime_Click(object sender, System.EventArgs e)
		{
			// Removes the activated runtime from configuration; it needs a visible editor and a
			// built xmlComp, and then a confirmation.
			if(log.IsInfoEnabled)
			{
				log.Info(System.Reflection.MethodInfo.GetCurrentMethod().Name);
			}

			if(panel4.Visible && xmlComp != null)
			{
				if(MessageBox.Show(_txtHelper.getText("msgConfirmUnConfig"),_txtHelper.getText("titConfirmAsk"),MessageBoxButtons.YesNo,MessageBoxIcon.Question) == DialogResult.Yes)
				{
					// Si le status est déjà en NOT_INSTALLED alors échec.
					if(((IAdxComponent)lvRuntimes.SelectedItems[0].Tag).Status == CAdxComponentStatus.IDLE)
					{
						refresh_ButtonClick(null,null);
						return;
					}
					IAdxComponent adxRuntime = getUpdatedRuntimeComponent();
					// Sets install status idle on the host, then removes the runtime's entry from
					// the runtimes file by passing null; the file is left alone if the host update
					// fails.
					if(majRuntimeAdxInstall(adxRuntime,"idle")) majRuntimesFile(adxRuntime.Name,adxRuntime.ServerName,null);
					refresh_ButtonClick(null,null);
				}
			}
		}

		/// <summary>
		/// Fonction de vérification des paramètres de la configuration du runtime.
		/// </summary>
		/// <returns>True si disponible false sinon.</returns>
		protected virtual bool verifExaleadRuntimeParams()
		{
			// The only check is that the host named in the edited component can be loaded;
			// parameter values themselves are not checked here.
			IAdxComponent updatedComp		= getUpdatedRuntimeComponent();
			Serveur srvRunTime				= ServeurProvider.getServeur(updatedComp.ServerName,_cfgConfig);

			if(!_exaleadCtrl.chargeServeur(srvRunTime,_cfgConfig))
			{
				return false;
			}
			
			return true;
		}

		/// <summary>
		/// Fonction de récupération du composant runtime mis à jour avec les valeurs saisies.
		/// </summary>
		/// <returns>Le composant mis à jour.</returns>
		protected virtual IAdxComponent getUpdatedRuntimeComponent()
		{
			// Builds a new component from the selected row's Tag through toXml and fromXml, so the
			// Tag object itself is never changed.
			IAdxComponent origItem				= (IAdxComponent)lvRuntimes.SelectedItems[0].Tag;

			IAdxComponent updatedItem	= CAdxComponentFactory.getAdxComponentFromType("EXALEAD",true,_cfgConfig);
			updatedItem.fromXml(origItem.toXml());

			// Every parameter shown in the editor is copied into the new component: an existing
			// key is overwritten and a missing one is added. For example, a baseport already in
			// the dictionary gets the edited value, while a parameter the file never held becomes
			// a new key. This needs the editor field set by a prior activation.
			string[] paramsName				= compRuntime.getParamsName();
			foreach(string currParam in paramsName)
			{
				//
				// Add or set component value
				//
				if(updatedItem.dictionnaryContainsKey(currParam))
				{
					updatedItem.dictionnarySet(currParam,compRuntime.getValue(currParam));
				}
				else
				{
					updatedItem.dictionnaryAdd(currParam,compRuntime.getValue(currParam));
				}
			}
			
			return updatedItem;
		}
		#endregion
	}
}
