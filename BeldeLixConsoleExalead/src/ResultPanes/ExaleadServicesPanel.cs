/*
 * Shows the services of the chosen server, read by running "net start" on it remotely, and starts,
 * stops or restarts the selected rows. load() empties the list and leaves only Refresh enabled,
 * and launch() fills it. The selection handler enables buttons from the state text kept in each
 * row's Tag, the same text the click handler filters multi-row actions by. A toolbar click
 * dispatches by button position to startSvc or stopSvc, each going through launchCmd on its own
 * connection, then calls refresh_ButtonClick.
 */
#region

using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using log4net;

#endregion

namespace BeldeLix.Console.Exalead.ResultPanes
{
	/// <summary>
	/// Lists the services of the chosen server and starts, stops or restarts them through "net"
	/// commands run remotely.
	/// </summary>
	public class ExaleadServicesPanel : ExaleadPanelBase
	{
		#region Fields

		private ToolBarButton btStartArgs;
		private ToolBarButton btStart;
		private IContainer components;
		private ImageList imageList1;
		private ToolBarButton btRefresh;
		private ToolBarButton toolBarButton1;
		private ToolBarButton btRestart;
		private ToolBarButton btStop;
		private ToolBar toolBar1;
		private ColumnHeader column4;
		private ColumnHeader column3;
		private ColumnHeader column2;
		private ColumnHeader column1;
		private ListView listView1;
		/// <summary>
		/// A single logger shared by all instances and named after this class; every log call here
		/// is guarded by IsInfoEnabled or IsDebugEnabled, so the messages are only built when that
		/// level is on.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		#endregion

		#region Contructors

		/// <summary>
		/// InitializeComponent must run before the text and image assignments below, because
		/// column1 to column4, the buttons and imageList1 are only created there.
		/// </summary>
		public ExaleadServicesPanel(
			ModuleExalead pmodExalead,
			XmlDocument pxmlExalead,
			Config pConfig
			) : base(pmodExalead, pxmlExalead, pConfig)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[" + "pmodExalead=\"" + pmodExalead + "\",pxmlExalead=\"" + pxmlExalead + "\",pConfig=\"" + pConfig + "\"" + "]");
			InitializeComponent();

			label3.Text = _txtHelper.getText("tbcAdminSvc");
			icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "services32.ico", _cfgConfig)).ToBitmap();


			column1.Text = _txtHelper.getText("hdrServices");
			column2.Text = _txtHelper.getText("hdrId");
			column3.Text = _txtHelper.getText("hdrState");
			column4.Text = _txtHelper.getText("hdrDescription");


			// Start is added twice so the image indexes line up with the buttons below: 0 start, 1
			// start with arguments, 2 stop, 3 restart, 4 refresh.
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "start16.ico", _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "stop16.ico", _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "restart16.ico", _cfgConfig));
			imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig));
			btStart.ImageIndex = 0;
			btStartArgs.ImageIndex = 1;
			btStop.ImageIndex = 2;
			btRestart.ImageIndex = 3;
			btRefresh.ImageIndex = 4;
			// btStartArgs gets an image and tooltip but is hidden, and InitializeComponent never
			// adds it to toolBar1's buttons, so the toolbar positions that ToolBar1ButtonClick
			// switches on never count it.
			btStartArgs.Visible = false;

			btStart.ToolTipText = _txtHelper.getText("tipSvcStart");
			btStartArgs.ToolTipText = _txtHelper.getText("tipSvcStartArgs");
			btStop.ToolTipText = _txtHelper.getText("tipSvcStop");
			btRestart.ToolTipText = _txtHelper.getText("tipSvcRestart");
			btRefresh.ToolTipText = _txtHelper.getText("tipSvcActu");
		}

		/// <summary>
		/// This constructor does not call InitializeComponent, so an instance built this way has
		/// none of this class's controls.
		/// </summary>
		public ExaleadServicesPanel()
		{
		}

		#endregion

		#region Methods

		/// <summary>
		/// Places the toolbar and list inside panel2, which comes from the base class, and wires
		/// the click and selection handlers. The order given to toolBar1.Buttons.AddRange fixes the
		/// positions used by ToolBar1ButtonClick, with the separator at position 3.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.btStart = new System.Windows.Forms.ToolBarButton();
			this.btStartArgs = new System.Windows.Forms.ToolBarButton();
			this.btStop = new System.Windows.Forms.ToolBarButton();
			this.btRestart = new System.Windows.Forms.ToolBarButton();
			this.toolBarButton1 = new System.Windows.Forms.ToolBarButton();
			this.btRefresh = new System.Windows.Forms.ToolBarButton();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.listView1 = new System.Windows.Forms.ListView();
			this.column1 = new System.Windows.Forms.ColumnHeader();
			this.column2 = new System.Windows.Forms.ColumnHeader();
			this.column3 = new System.Windows.Forms.ColumnHeader();
			this.column4 = new System.Windows.Forms.ColumnHeader();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.listView1);
			this.panel2.Controls.Add(this.toolBar1);
			// 
			// toolBar1
			// 
			this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
			this.toolBar1.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {
																						this.btStart,
																						this.btStop,
																						this.btRestart,
																						this.toolBarButton1,
																						this.btRefresh});
			this.toolBar1.ButtonSize = new System.Drawing.Size(24, 24);
			this.toolBar1.DropDownArrows = true;
			this.toolBar1.ImageList = this.imageList1;
			this.toolBar1.Location = new System.Drawing.Point(3, 3);
			this.toolBar1.Name = "toolBar1";
			this.toolBar1.ShowToolTips = true;
			this.toolBar1.Size = new System.Drawing.Size(574, 28);
			this.toolBar1.TabIndex = 0;
			this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.ToolBar1ButtonClick);
			// 
			// toolBarButton1
			// 
			this.toolBarButton1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																						this.column1,
																						this.column2,
																						this.column3,
																						this.column4});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.GridLines = true;
			this.listView1.MultiSelect = true;
			this.listView1.Location = new System.Drawing.Point(3, 31);
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(574, 398);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 1;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.ListView1SelectedIndexChanged);
			// 
			// column1
			// 
			this.column1.Width = 171;
			// 
			// column2
			// 
			this.column2.Width = 57;
			// 
			// column3
			// 
			this.column3.Width = 101;
			// 
			// column4
			// 
			this.column4.Width = 434;
			// 
			// ExaleadServicesPanel
			// 
			this.Name = "ExaleadServicesPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panel2.PerformLayout();
			this.ResumeLayout(false);

		}

		protected override ExaleadScreenType ScreenType {
			get {
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				return (ExaleadScreenType.SERVICES);
			}
		}

		// Surdéfinition pour implémenter ScopePaneSelectable
		public override bool load()
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// With the list emptied no row can be selected, so only Refresh is left enabled until
			// launch fills the list again.
			listView1.Items.Clear();
			btStart.Enabled = false;
			btStop.Enabled = false;
			btRestart.Enabled = false;
			btRefresh.Enabled = true;
			return (true);
		}

		// Surdefinition pour charger la liste des services
		public override void launch()
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// The server name is the text of module/component.exalead.servername in
			// _xmlExaleadServer; the controller must load that server before any connection is
			// tried, and nothing happens when it cannot.
			Serveur serv = ServeurProvider.getServeur(_xmlExaleadServer.DocumentElement.SelectSingleNode("./module/component.exalead.servername").InnerText, _cfgConfig);
			if (_exaleadCtrl.chargeServeur(serv, _cfgConfig)) {
				SadFsq srvSad = new SadFsq(serv, _cfgConfig);
				// connect is called through AdxServeur and answers CST_RESPONSE_OK on success,
				// otherwise an error text that is shown to the user.
				string strRetour = ((AdxServeur)(srvSad)).connect();
				if (strRetour != AdxServeur.CST_RESPONSE_OK) {
					_exaleadScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRetour, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
				} else {
					_exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgLoadExaleadServices"));
					// "net start" with no service name asks the server for its running services,
					// one name per output line.
					string strCommand = "net start";
					string strStdOutput;
					string strErrOutput;
					strRetour = srvSad.runCmd(strCommand, out strStdOutput, out strErrOutput);
					if (strRetour == AdxServeur.CST_RESPONSE_OK) {
						System.IO.StringReader strReader = new System.IO.StringReader(strStdOutput);
						while (strReader.Peek() != -1) {
							string strTmpLine = strReader.ReadLine();
							// Only lines that begin with three spaces become rows, trimmed to the
							// bare name; for example "   MySvc" gives the id "MySvc", while header
							// and footer lines are skipped.
							if (strTmpLine.StartsWith("   ")) {
								string strId = strTmpLine.Trim();
								string strDesc = "";
								string strState = "run";
								string strState1 = "";
								string strState2 = "";
								if (strState == "run") {
									strState = _txtHelper.getText("lblStateStart");
								} else if (strState == "notmanaged") {
									strState = strState1;
								} else {
									strState = _txtHelper.getText("lblStateStop");
								}

								ListViewItem item = new ListViewItem(new string[] {strId, strDesc, strState, strState2});
								// The tag holds the translated state text, which the selection and
								// toolbar handlers compare against lblStateStart.
								item.Tag = strState;
								listView1.Items.Add(item);
							}
						}
					} else {
						_exaleadScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errLoadExaleadServices") + "\r\n" + strRetour, _txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK,
						                MessageBoxIcon.Error);
					}

					_exaleadScopePane.Console.FastDialog.closeAlert();
					srvSad.close();
					srvSad.close();
				}
			}
		}

		/// <summary>
		/// With one row selected, Stop and Restart are enabled for a started service and Start
		/// otherwise; "notmanaged" and "unknow" disable all three. With several rows, all actions
		/// are enabled and each row is filtered by its own state when clicked.
		/// </summary>
		private void ListView1SelectedIndexChanged(object sender, EventArgs e)
		{
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count == 1) {
				ListViewItem item = listView1.SelectedItems[0];
				string strState = (string)item.Tag;
				btStart.Enabled = false;
				btStop.Enabled = false;
				btRestart.Enabled = false;
				btRefresh.Enabled = true;

				if (strState == _txtHelper.getText("lblStateStart")) {
					btStart.Enabled = false;
					btStop.Enabled = true;
					btRestart.Enabled = true;
					return;
				}
				if (strState == "notmanaged") {
					btStart.Enabled = false;
					btStop.Enabled = false;
					btRestart.Enabled = false;
					return;
				}
				if (strState == "unknow") {
					btStart.Enabled = false;
					btStop.Enabled = false;
					btRestart.Enabled = false;
					return;
				}

				btStart.Enabled = true;
				btStop.Enabled = false;
				btRestart.Enabled = false;
			} else if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 1) {
				btStart.Enabled = true;
				btStop.Enabled = true;
				btRestart.Enabled = true;
				btRefresh.Enabled = true;
				return;
			} else {
				btStart.Enabled = false;
				btStop.Enabled = false;
				btRestart.Enabled = false;
				btRefresh.Enabled = true;
			}
		}

		/// <summary>
		/// Opens the SRVEXALEAD topic of the module's help file and does nothing when the help
		/// resource cannot be found.
		/// </summary>
		public void HelpExalead(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			HelpObject objHelp = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, ModuleExalead.CST_HELP_FILE, _cfgConfig);
			if (objHelp != null) {
				objHelp.ShowHelpTopic(new Button(), "CONSOLE/SRVEXALEAD.htm");
			}
		}

		/// <summary>
		/// Dispatch is by button position in the toolbar, not by button object: 0 start, 1 stop, 2
		/// restart, 3 separator, 4 refresh. Changing the button order in InitializeComponent
		/// changes which action runs. The list is reloaded after any click that has a selection.
		/// </summary>
		private void ToolBar1ButtonClick(object sender, ToolBarButtonClickEventArgs e)
		{
			if (listView1.SelectedItems != null && listView1.SelectedItems.Count == 1) {
				// The first column holds the service name taken from the "net start" output, and
				// that name is what gets passed to "net start" or "net stop".
				string strSvcId = listView1.SelectedItems[0].SubItems[0].Text;
				switch (toolBar1.Buttons.IndexOf(e.Button)) {
					case 0:
						// Exécuter
						startSvc(strSvcId);
						break;
					case 1:
						// Arrêter
						stopSvc(strSvcId);
						break;
					case 2:
						// Redémarrer
						if (stopSvc(strSvcId)) {
							startSvc(strSvcId);
						}

						break;
					case 3:
						break;
					case 4:
						// Rafraichir
						break;
				}

				// The list is rebuilt after every button, including Refresh and the separator
				// position, so rows always show the state read back from the server.
				refresh_ButtonClick(null, null);
			} else if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 1) {
				// Each selected service runs its own command and connection, and a failure shows
				// its own dialog without stopping the loop over the other rows.
				foreach (ListViewItem item in listView1.SelectedItems) {
					string strSvcId = item.SubItems[0].Text;
					string strState = (string)item.Tag;

					switch (toolBar1.Buttons.IndexOf(e.Button)) {
						case 0:
							// Exécuter
							if (strState != _txtHelper.getText("lblStateStart") && strState != "notmanaged" && strState != "unknow") startSvc(strSvcId);
							break;
						case 1:
							// Arrêter
							if (strState == _txtHelper.getText("lblStateStart")) stopSvc(strSvcId);
							break;
						case 2:
							// Redémarrer
							if (strState == _txtHelper.getText("lblStateStart")) {
								if (stopSvc(strSvcId)) {
									startSvc(strSvcId);
								}
							} else if (strState != _txtHelper.getText("lblStateStart") && strState != "notmanaged" && strState != "unknow") {
								startSvc(strSvcId);
							}

							break;
						case 3:
							break;
						case 4:
							// Rafraichir
							break;
					}
				}

				refresh_ButtonClick(null, null);
			}
		}

		/// <summary>
		/// Opens a fresh connection for every command, so a multi-row action connects once per
		/// service. Returns false when the server cannot be loaded, the connection fails or the
		/// command does not answer "OK". The argument string is not used here.
		/// </summary>
		public bool launchCmd(string pstrCommand, string pstrIdSvc, string pstrArgs)
		{
			bool bRetour = true;
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// The server is resolved and loaded exactly as in launch, but fresh on every call, so
			// each command pays for a full connection.
			Serveur serv = ServeurProvider.getServeur(_xmlExaleadServer.DocumentElement.SelectSingleNode("./module/component.exalead.servername").InnerText, _cfgConfig);
			if (_exaleadCtrl.chargeServeur(serv, _cfgConfig)) {
				SadFsq srvSad = new SadFsq(serv, _cfgConfig);
				string strRetour = ((AdxServeur)(srvSad)).connect();
				if (strRetour != AdxServeur.CST_RESPONSE_OK) {
					bRetour = false;
					_exaleadScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRetour, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK,
					                MessageBoxIcon.Error);
				} else {
					// Any command other than "start" shows the stop message; a restart therefore
					// shows the stop message first and then the start message.
					if (pstrCommand == "start") {
						_exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchStart"));
					} else {
						_exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgCommandLaunchStop"));
					}

					string strCommand;
					string strStdOutput;
					string strErrOutput;
					// Quotes are stripped from the identifier before it is wrapped in quotes, so a
					// name like My"Svc becomes net start "MySvc" and cannot close the quoted
					// argument early; a null identifier gives an empty quoted name.
					strCommand = "net " + pstrCommand + " \"" + (pstrIdSvc ?? "").Replace("\"", "") + "\"";
					strRetour = srvSad.runCmd(strCommand, out strStdOutput, out strErrOutput);
					// On failure the dialog adds the command's error output to the returned text,
					// so a message from the server, such as an unknown service, reaches the user.
					if (strRetour != "OK") {
						bRetour = false;
						_exaleadScopePane.Console.FastDialog.closeAlert();
						MessageBox.Show(_txtHelper.getText("errCommandLaunch") + "\r\n" + strRetour + "\r\n" + strErrOutput, _txtHelper.getText("errCommandLaunch"),
						                MessageBoxButtons.OK, MessageBoxIcon.Error);
					}

					_exaleadScopePane.Console.FastDialog.closeAlert();
					srvSad.close();
				}
			} else {
				bRetour = false;
			}

			return (bRetour);
		}

		/// <summary>
		/// Sends "net start" for the one service through launchCmd and passes no arguments.
		/// </summary>
		public bool startSvc(string pstrIdSvc)
		{
			return (launchCmd("start", pstrIdSvc, null));
		}

		/// <summary>
		/// Sends "net stop" for the one service through launchCmd and passes no arguments.
		/// </summary>
		public bool stopSvc(string pstrIdSvc)
		{
			return (launchCmd("stop", pstrIdSvc, null));
		}

		/// <summary>
		/// Asks for a value through an input dialog whose label and info elements are named after
		/// the configured language code in lower case. Cancelling returns true without running
		/// anything.
		/// </summary>
		public bool startSvcArgs(string pstrIdSvc)
		{
			bool bRet = true;
			string sEnLabel = _txtHelper.getText("lblExaleadArgs");
			string sEnInfo = _txtHelper.getText("msgExaleadArgs");
			XmlDocument xDocParam = new XmlDocument();
			xDocParam.LoadXml("<param id=\"webargs\"><label></label><info></info><value_current></value_current><value_init></value_init></param>");
			// The element is named after the configured language code in lower case; if the
			// parameter reads FR, the label becomes <label><fr>text</fr></label>.
			XmlNode xNode = xDocParam.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
			xNode.InnerText = sEnLabel;
			xDocParam.SelectSingleNode("/param/label").AppendChild(xNode);
			xNode = xDocParam.CreateElement(_cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
			xNode.InnerText = sEnInfo;
			xDocParam.SelectSingleNode("/param/info").AppendChild(xNode);
			XmlDocument xDocDataType = new XmlDocument();
			// The datatype limits the entry as a string with format K:250X, as read by Frm_Saisie.
			xDocDataType.LoadXml("<datatype id=\"string\"><type>A</type><format>K:250X</format></datatype>");
			Frm_Saisie dialog = new Frm_Saisie(xDocParam.DocumentElement, xDocDataType.DocumentElement, "exaleadargs", _cfgConfig);
			if (dialog.ShowDialog() == DialogResult.OK) {
				// On OK, the typed value is handed to launchCmd as the start arguments, and the
				// result of that command becomes the result of this method.
				return (launchCmd("start", pstrIdSvc, dialog.StrValue));
			}

			return (bRet);
		}

		#endregion
	}
}
