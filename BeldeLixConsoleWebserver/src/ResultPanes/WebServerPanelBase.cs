/*
 * Shows one web server instance in the console and lets the user configure or unconfigure it. The
 * base panel reads the name and version from the instance's XML document. The derived panel loads
 * the instance's parameters into an editable control, builds matching menu and toolbar actions,
 * and sends the edited values as a setconfig request. Configure and unconfigure both follow the
 * same steps: resolve the server from component.web.servername, test a connection, run a
 * WebConfigurator in a modal progress form, drop the cached getconfig node, then reload through
 * the scope pane and refresh. Parameter edits set _bHasModif, and release checks it before the
 * pane can be left.
 */
using log4net;
using System;
using System.Xml;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using BeldeLix.Console.Modules;
using System.Reflection;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Webserver.Configurators;

namespace BeldeLix.Console.Webserver.ResultPanes
{
	/// <summary>
	/// Summary description for WebServerPanelBase,
	/// base pane of a web server instance
	/// ModuleWebServer
	/// </summary>
	public class WebServerPanelBase : ResultPanelBase
	{
		/// <summary>
		/// One logger per declaring type; WebServerPanel declares its own, so its messages carry
		/// the derived type's name.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// XML for this instance. Its root has a name attribute, a version child and a module child
		/// holding component.web.* values. It may also hold cached replies (getconfig, getx3world,
		/// poolgetdef) that the methods below reuse or remove.
		/// </summary>
		protected XmlDocument _xmlWebServer;
		protected ModuleWebServer _modWebServer;
		/// <summary>
		/// Taken from the module's ModuleScopePane in the constructor; used for reloads, status
		/// text and alerts.
		/// </summary>
		protected WebScopePane _webScopePane;
		/// <summary>
		/// Controller from the scope pane; it builds requests, sends admin requests and updates
		/// menus for a ScreenType.
		/// </summary>
		protected WebCtrl _webCtrl;

		private System.ComponentModel.Container components = null;

		/// <summary>
		/// Leaves every field null; only the other constructor sets up the module, XML and
		/// controller.
		/// </summary>
		public WebServerPanelBase()
		{
		}

		/// <summary>
		/// Fields are assigned before InitializeComponent and the label setup, because both the
		/// labels and the final menu update read them.
		/// </summary>
		public WebServerPanelBase(ModuleWebServer pmodWebServer, XmlDocument pxmlWebServer, Config pConfig)
			: base(pmodWebServer, pConfig)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[pmodWebServer=\"" + pmodWebServer + "\",pxmlWebServer=\"" + pxmlWebServer + "\",pConfig=\"" + pConfig + "\"]"); }

			_xmlWebServer = pxmlWebServer;
			_modWebServer = pmodWebServer;

			// The cast throws InvalidCastException if the module's scope pane is not a
			// WebScopePane.
			_webScopePane = (WebScopePane)_modWebServer.ModuleScopePane;
			_webCtrl = _webScopePane.WebCtrl;


			InitializeComponent();

			this.SuspendLayout();

			icoSol.Image = ((System.Drawing.Icon)Resources.RessourceHelper.getResource
				(ResourceTypes.ICON, "web32.ico", _cfgConfig)).ToBitmap();
			// The root element must carry a name attribute; without it, Attributes["name"] is null
			// and InnerText throws.
			label1.Text = pxmlWebServer.DocumentElement.Attributes["name"].InnerText;

			label2.Text = "";

			//Check if web is installed
			String strWeb = null;
			// SelectSingleNode returns null when there is no version child, so a version element
			// is required here and in load.
			strWeb = _xmlWebServer.DocumentElement.SelectSingleNode("./version").InnerText;
			label2.Text = strWeb;

			this.ResumeLayout();
			// The menu update below reads ScreenType, which is virtual. A subclass override
			// therefore runs before the subclass constructor body, so an override must not rely on
			// subclass fields.
			Invalidate(true);

			// update menus depending on web server version
			_webCtrl.updateModuleMenuAndToolBar(this.ScreenType);
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
		}
		#endregion

		public virtual ModuleWebServer ModuleWebServer
		{
			get { return _modWebServer; }
			set { _modWebServer = value; }
		}
		/// <summary>
		/// Tells updateModuleMenuAndToolBar which kind of pane is active; the base returns
		/// WEBSERVER.
		/// </summary>
		protected virtual WebServerScreenType ScreenType
		{
			get
			{
				return WebServerScreenType.WEBSERVER;
			}
		}
		/// <summary>
		/// Returning true lets the pane be left. With unsaved edits, Yes discards them and returns
		/// true without clearing _bHasModif. No keeps the pane, restores its menus and returns
		/// false.
		/// </summary>
		public override bool release()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (_bHasModif)//already changed but nor validated, lets cancel
			{
				if (MessageBox.Show(_txtHelper.getText("msgConfirmAsk"), _txtHelper.getText("titConfirmAsk"),
					MessageBoxButtons.YesNo, MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
				{
					return true;
				}
				else
				{
					// The pane stays active, so its own menus and toolbar are put back.
					_webCtrl.updateModuleMenuAndToolBar(this.ScreenType);
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Re-reads the version on every load, so the label follows the XML after loadWebServer has
		/// refreshed it, then defers to the base load.
		/// </summary>
		public override bool load()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			//Check if web is installed
			String strWeb = null;
			strWeb = _xmlWebServer.DocumentElement.SelectSingleNode("./version").InnerText;
			label2.Text = strWeb;

			return base.load();
		}
	}
	/// <summary>
	/// Summary description for WebServerPanel
	/// WebServer instance pane, set web server value and configure
	/// </summary>
	public class WebServerPanel : WebServerPanelBase
	{
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Parameter editor, created in InitializeComponent and docked to fill the inherited
		/// panel2.
		/// </summary>
		private ObdelixComposant obdelixComposant1;

		/// <summary>
		/// The base constructor has already resolved _webCtrl, so the datatype lookup delegate can
		/// be bound here. The ValueChanged handler does nothing but mark pending edits.
		/// </summary>
		public WebServerPanel(ModuleWebServer pmodWebServer, XmlDocument pxmlWebServer, Config pConfig)
			: base(pmodWebServer, pxmlWebServer, pConfig)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (log.IsDebugEnabled) { log.Debug("[pmodWebServer=\"" + pmodWebServer + "\",pxmlWebServer=\"" + pxmlWebServer + "\",pConfig=\"" + pConfig + "\"]"); }
			InitializeComponent();

			label3.Text = _txtHelper.getText("tbcConfig");
			obdelixComposant1.init(new ObdelixComposant.GetDatatypeDelegate(_webCtrl.GetDatatypeForParam), _cfgConfig);
			obdelixComposant1.ValueChanged += new System.ComponentModel.PropertyChangedEventHandler(ObdelixComposant_ValueChanged);
		}
		private void InitializeComponent()
		{
			this.obdelixComposant1 = new BeldeLix.Console.CommonControls.ObdelixComposant();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.obdelixComposant1);
			// 
			// obdelixComposant1
			// 
			this.obdelixComposant1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.obdelixComposant1.Location = new System.Drawing.Point(0, 0);
			this.obdelixComposant1.Name = "obdelixComposant1";
			this.obdelixComposant1.Size = new System.Drawing.Size(584, 436);
			this.obdelixComposant1.TabIndex = 0;
			this.obdelixComposant1.Title = "label1";
			// 
			// WebServerPanel
			// 

			this.Name = "WebServerPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		/// <summary>
		/// Menu order is configure, unconfigure, separator, refresh, help. The toolbar uses the
		/// same handlers and icons, so both stay in step.
		/// </summary>
		protected override void constructActionMenu()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			CMenuEntry configureMenu = new CMenuEntry(_txtHelper.getText("btnConf"),
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "webconfig16.ico", _cfgConfig)));
			configureMenu.Clicked += new System.EventHandler(this.configure_ButtonClick);

			CMenuEntry unconfigureMenu = new CMenuEntry(_txtHelper.getText("btnDeconf"),
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "webdeconfig16.ico", _cfgConfig)));
			unconfigureMenu.Clicked += new System.EventHandler(this.unconfigure_ButtonClick);

			CMenuEntry separ = new CMenuEntry();
			separ.Separator = true;

			CMenuEntry helpMenu = new CMenuEntry(_txtHelper.getText("btnHelp"),
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig)),
				new System.EventHandler(this.HelpWeb));

			CMenuEntry refreshMenu = new CMenuEntry(
				_txtHelper.getText("btnRefresh"),
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig)),
				new System.EventHandler(this.refresh_ButtonClick));
			_actionMenu = new CMenuEntry[] {
				configureMenu, 
                unconfigureMenu, 
                separ, 
                refreshMenu, 
                helpMenu
			};
		}

		/// <summary>
		/// Mirrors the action menu entry for entry, with localized tooltips; configure and
		/// unconfigure also get button text.
		/// </summary>
		protected override void contructActionToolBar()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			CToolBarButton btnConfigure = new CToolBarButton(
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "webconfig16.ico", _cfgConfig)));
			btnConfigure.ToolTipText = _txtHelper.getText("tipConfigWeb");
			btnConfigure.Text = _txtHelper.getText("btnConfigWeb");
			btnConfigure.Clicked += new System.EventHandler(this.configure_ButtonClick);

			CToolBarButton btnUnconfigure = new CToolBarButton(
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "webdeconfig16.ico", _cfgConfig)));
			btnUnconfigure.ToolTipText = _txtHelper.getText("tipDeconfWeb");
			btnUnconfigure.Text = _txtHelper.getText("btnDeconfWeb");
			btnUnconfigure.Clicked += new System.EventHandler(this.unconfigure_ButtonClick);

			CToolBarButton btnSep = new CToolBarButton();
			btnSep.Separator = true;

			CToolBarButton btnRedraw = new CToolBarButton(
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig)),
				new System.EventHandler(this.refresh_ButtonClick));
			btnRedraw.ToolTipText = _txtHelper.getText("tipRefreshScreen");

			CToolBarButton btnHelp = new CToolBarButton(
				((System.Drawing.Icon)Resources.RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig)),
				new System.EventHandler(this.HelpWeb));
			btnHelp.ToolTipText = _txtHelper.getText("tipHelp");

			_actionToolBar = new CToolBarButton[] { 
                btnConfigure, 
                btnUnconfigure, 
                btnSep,
                btnRedraw,                 
                btnHelp };
		}

		/// <summary>
		/// Returns the same value as the base but logs each read.
		/// </summary>
		protected override WebServerScreenType ScreenType
		{
			get
			{
				if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
				return WebServerScreenType.WEBSERVER;
			}
		}
		/// <summary>
		/// Shows a status message and an alert while the component XML is fetched and loaded into
		/// the editor from its /x3webadmin/reply/data node. On failure the error is shown and the
		/// editor keeps what it had. The finally block closes the alert on every path.
		/// </summary>
		public override void launch()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			_webScopePane.Console.StatusText = _txtHelper.getText("msgWebDict");
			_webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgWebDict"));

			try
			{
				try
				{
					obdelixComposant1.chargeComponentFromXml(_webCtrl.getXmlValueFromComponent(_xmlWebServer), "/x3webadmin/reply/data");
				}
				catch (Exception ex)
				{
					_webScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errLoadWebServer") + "\r\n" + ex.Message, _txtHelper.getText("msgLoadWebServer"),
					MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
			finally
			{
				_webScopePane.Console.FastDialog.closeAlert();
			}
		}

		/// <summary>
		/// Runs only after Yes. It validates the host name, collects the editor's values into a
		/// setconfig request, tests the connection, runs the configurator with progress, then
		/// reloads and refreshes.
		/// </summary>
		protected void configure_ButtonClick(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (MessageBox.Show(_txtHelper.getText("msgConfirmConfig"), _txtHelper.getText("titConfirmAsk"),
				MessageBoxButtons.YesNo, MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
			{
				String strErr;
				// Throws if the module has no component.web.servername node.
				Serveur serveur = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);

				// A host name containing an underscore is rejected before any request is built or
				// connection made.
				if (serveur.getHostName().IndexOf("_") != -1)
				{
					MessageBox.Show(_txtHelper.getText("errWebserverName"),
						_txtHelper.getText("lblWebSrvOn") + " " + serveur.getHostName(),
						MessageBoxButtons.OK, MessageBoxIcon.Error);
					return;
				}

				// Build the setconfig request
				XmlDocument xmldReq = new XmlDocument();
				// Each editor parameter becomes a child of data named after it, with its current
				// value as text; a parameter p with value v becomes <p>v</p>. CreateElement throws
				// if a name is not a valid XML name.
				xmldReq.LoadXml("<x3webadmin><request id=\"setconfig\"><data/></request></x3webadmin>");
				XmlNode xmlReq = xmldReq.SelectSingleNode("/x3webadmin/request/data");

				string[] tnames = obdelixComposant1.getParamsName();
				foreach (string tname in tnames)
				{
					// The install status is left out of the request; unconfigure_ButtonClick reads
					// it from the XML instead.
					if (tname != "component.web.installstatus")
					{
						XmlNode xmlnparam = xmldReq.CreateElement(tname);
						xmlnparam.InnerText = obdelixComposant1.getValue(tname);
						xmlReq.AppendChild(xmlnparam);
					}
				}

				// When chargeServeur returns false, nothing is sent and no message is shown here.
				if (_webCtrl.chargeServeur(serveur, _cfgConfig))
				{
					SadFsq ObdelixSrv = new SadFsq(serveur, _cfgConfig);
					// The connection is only a reachability test; it is closed at once, and the
					// configurator receives the XML and controller, not this connection.
					strErr = ObdelixSrv.connect();
					ObdelixSrv.close();
					if (strErr != AdxServeur.CST_RESPONSE_OK)
					{
						_webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
						MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strErr,
							_txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}

					WebConfigurator confWeb = new WebConfigurator(_xmlWebServer, "setconfig", xmldReq,
						null, _webCtrl, _cfgConfig);
					AdxFrmProgress adxfrm = new AdxFrmProgress(confWeb, _cfgConfig);
					// Blocks until the progress form closes; its collected trace is logged
					// afterwards.
					adxfrm.ShowDialog();
					// Log only if it's not the global trace. The component will log otherwise
					if (_traceHelper != Config.GLOBALTRACE)
					{
						_traceHelper.info("------------------------------------------------------------------\r\n" + adxfrm.StrTrace);
					}

					// We reload the complete configuration to get the new web settings
					// and avoid them being overriden by user choice
					// We must remove the getconfig
					if (_xmlWebServer.DocumentElement.SelectSingleNode("./getconfig") != null)
					{
						_xmlWebServer.DocumentElement.RemoveChild(_xmlWebServer.DocumentElement.SelectSingleNode("./getconfig"));
					}
					// We reload the complete configuration
					_webScopePane.loadWebServer(_xmlWebServer);
					// The editor is reloaded from the server, so the edits are no longer pending
					// and release will not prompt for them.
					_bHasModif = false;
					// The refresh calls loadWebServer again, then load and launch, so the editor
					// shows the values now on the server.
					refresh_ButtonClick(null, null);
				}
			}
		}
		/// <summary>
		/// Returns true when the instance should be treated as still in use. It returns false only
		/// when the getx3world reply lists no solution and the poolgetdef reply has no entries
		/// node. Example: 2 solutions returns true; 0 solutions and 0 entries returns false. An
		/// unresolved server, a failed connection or a failed request also leaves it true, so the
		/// caller does not unconfigure.
		/// </summary>
		protected bool webStillpublish()
		{
			bool webStillPublish = true;
			String strErr;
			Serveur serveur = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);

			if (_webCtrl.chargeServeur(serveur, _cfgConfig))
			{
				SadFsq ObdelixSrv = new SadFsq(serveur, _cfgConfig);

				if ((strErr = ObdelixSrv.connect()) != AdxServeur.CST_RESPONSE_OK)
				{
					_webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strErr,
						_txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					return webStillPublish;
				}

				_webScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, _txtHelper.getText("msgWebVerifPublish"));

				/* Get the Lornetro solutions from the Lornetro instance */
				XmlDocument xmldGetSol = null;
				// A cached reply is imported into a fresh document, so the same root-based XPath
				// works whether the reply is cached or fetched.
				if (_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") != null)
				{
					xmldGetSol = new XmlDocument();
					xmldGetSol.AppendChild(xmldGetSol.ImportNode(_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world/x3webadmin"), true));
					strErr = "OK";
				}
				else
				{
					strErr = _webCtrl.AdxAdminRequest(_xmlWebServer, ObdelixSrv, _webCtrl.getXmlRequest(_xmlWebServer, "getx3world"), out xmldGetSol);
				}

				if (strErr == "OK")
				{
					// We keep the reply in memory
					if (_xmlWebServer.DocumentElement.SelectSingleNode("./getx3world") == null)
					{
						XmlNode xmlNode = _xmlWebServer.CreateElement("getx3world");
						xmlNode.AppendChild(_xmlWebServer.ImportNode(xmldGetSol.DocumentElement, true));
						_xmlWebServer.DocumentElement.AppendChild(xmlNode);
					}

					// Check if the web server is really configured to publish the pool
					XmlNodeList xmlnList = xmldGetSol.SelectNodes("/x3webadmin/reply/data/solutions/solution");
					// Any solution keeps the result true without consulting the pool definition.
					if (xmlnList.Count == 0)
					{
						// Get the Lornetro pool definition to see if it is already filled
						XmlDocument xmldPoolDef = null;
						if (_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef") != null)
						{
							xmldPoolDef = new XmlDocument();
							xmldPoolDef.AppendChild(xmldPoolDef.ImportNode(_xmlWebServer.DocumentElement.SelectSingleNode("./poolgetdef/x3webadmin"), true));
							strErr = "OK";
						}
						else
						{
							strErr = _webCtrl.AdxAdminRequest(_xmlWebServer, ObdelixSrv, _webCtrl.getXmlRequest(_xmlWebServer, "poolgetdef"), out xmldPoolDef);
						}
						if (strErr == "OK")
						{
							// Check the returned XML nodes
							XmlNodeList xmlnListEntry = xmldPoolDef.SelectNodes("/x3webadmin/reply/data/admreply/entries");
							if (xmlnListEntry.Count == 0)
							{
								// No entry : the web server is not initialized so we need to init the web server
								webStillPublish = false;
							}
						}
						else
						{
							_webScopePane.Console.FastDialog.closeAlert();
							MessageBox.Show(_txtHelper.getText("msgErrPoolFillWSSPool") + "\r\n" + strErr,
								_txtHelper.getText("msgWebVerifPublish"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
				}
				else
				{
					_webScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(_txtHelper.getText("errGetObdelixSol") + "\r\n" + strErr,
						_txtHelper.getText("msgWebVerifPublish"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}

				// Reached on every path after a successful connect, so the alert is closed and the
				// connection released.
				_webScopePane.Console.FastDialog.closeAlert();
				ObdelixSrv.close();
			}
			// No serveur nothing to do...
			return webStillPublish;
		}
		/// <summary>
		/// Only Yes proceeds; No and Cancel both do nothing. The reset request comes from the
		/// controller's resetcomponent template, and the reload steps match configure.
		/// </summary>
		protected void unconfigure()
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (MessageBox.Show(_txtHelper.getText("msgDeconfWeb"), _txtHelper.getText("titWebDeconfProgress"),
				MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
			{
				String strErr;
				Serveur serveur = ServeurProvider.getServeur(_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);

				if (_webCtrl.chargeServeur(serveur, _cfgConfig))
				{
					SadFsq ObdelixSrv = new SadFsq(serveur, _cfgConfig);
					strErr = ObdelixSrv.connect();
					ObdelixSrv.close();

					if (strErr != AdxServeur.CST_RESPONSE_OK)
					{
						_webScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
						MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strErr,
							_txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						return;
					}

					WebConfigurator confWeb = new WebConfigurator(_xmlWebServer, "resetcomponent", _webCtrl.getXmlRequest(_xmlWebServer, "resetcomponent"), null, _webCtrl, _cfgConfig);
					AdxFrmProgress adxfrm = new AdxFrmProgress(confWeb, _cfgConfig);
					adxfrm.StrTitre = _txtHelper.getText("titWebDeconfProgress");
					adxfrm.ShowDialog();
					// Log only if it's not the global trace. The component will log otherwise
					if (_traceHelper != Config.GLOBALTRACE)
					{
						_traceHelper.info("------------------------------------------------------------------\r\n" + adxfrm.StrTrace);
					}

					// We reload the complete configuration to get the new web settings
					// and avoid them being overriden by user choice
					// We must remove the getconfig
					if (_xmlWebServer.DocumentElement.SelectSingleNode("./getconfig") != null)
					{
						_xmlWebServer.DocumentElement.RemoveChild(_xmlWebServer.DocumentElement.SelectSingleNode("./getconfig"));
					}
					// We reload the complete configuration
					_webScopePane.loadWebServer(_xmlWebServer);
					// Cleared for the same reason as after configure: the editor is about to be
					// reloaded from the server.
					_bHasModif = false;
					refresh_ButtonClick(null, null);
				}
			}
		}

		/// <summary>
		/// Force reset is on only when the configured key exists and its value equals "true" in any
		/// letter case; a missing key means off.
		/// </summary>
		protected void unconfigure_ButtonClick(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

			bool forceReset = false;
			// Check if force unconfig is ON and make necessary verifs.
			if (_cfgConfig.containsKey(_cfgConfig.getModuleParameter(WebCST.CST_MODULE_WEB_FORCERESET_ENABLED_KEY)) &&
				_cfgConfig.getValue(_cfgConfig.getModuleParameter(WebCST.CST_MODULE_WEB_FORCERESET_ENABLED_KEY)).ToLower() == "true")
			{
				forceReset = true;
			}

			// Check if the web server is already desconfigured
			if (_xmlWebServer.DocumentElement.SelectSingleNode("./module/component.web.installstatus").InnerText.ToLower() != "active")
			{
				// Any install status other than "active" (in any case) ends here silently. A
				// missing installstatus node throws instead.
				return;
			}

			// Force reset skips the publication check and goes straight to the confirmation
			// prompt.
			if (forceReset)
			{
				// force reset.
				unconfigure();
				return;
			}
			else
			{
				//verif pool subscribed to this web instance
				if (webStillpublish())
				{
					// Also shown when the check could not be completed, since webStillpublish then
					// returns true.
					MessageBox.Show(_txtHelper.getText("errWebStillPublish"), _txtHelper.getText("titDeconfAbort"));
				}
				else
				{
					unconfigure();
				}
			}
		}

		/// <summary>
		/// If loadWebServer returns false, nothing is reloaded and the editor keeps its current
		/// values.
		/// </summary>
		protected override void refresh_ButtonClick(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			if (_webScopePane.loadWebServer(_xmlWebServer))
			{
				load();
				launch();
			}
		}

		#region Aide
		public void HelpWeb(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			// The help resource may be null, in which case nothing is shown.
			HelpObject helpObj = (HelpObject)Resources.RessourceHelper.getResource(ResourceTypes.HELP, "OBDELIX_Help_Install.chm", _cfgConfig);
			if (helpObj != null) { helpObj.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/SRVWEB.htm"); }
		}
		#endregion

		/// <summary>
		/// Any edit marks the pane as modified. This class clears the flag only after configure or
		/// unconfigure reloads.
		/// </summary>
		protected virtual void ObdelixComposant_ValueChanged(Object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
			_bHasModif = true;
		}
	}
}
