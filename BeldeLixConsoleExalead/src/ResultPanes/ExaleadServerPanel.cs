/*
 * A result pane that shows the server's Exalead module parameters in an ObdelixComposant editor
 * and offers configure, unconfigure, refresh and help actions through both a menu and a toolbar.
 * load sets up the editor and fetches the parameter dictionary, and launch then fills the editor
 * from it, so load must succeed before launch. Configure and unconfigure build a fresh module
 * document from the server's module attributes and the edited values, run an ExaleadConfigurator
 * in a modal progress dialog, then reload the server in the scope pane and refresh. Unconfiguring
 * needs an "active" install status and, unless the force-reset setting is "true", no publications
 * listed in the server's publish file, which is read over a SadFsq connection. Edits set
 * _bHasModif, and choosing the local system service account clears the password and locks it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using log4net;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Configuration;

using BeldeLix.Console.Exalead;
using BeldeLix.Console.Exalead.Forms;
using BeldeLix.Console.Exalead.Configurators;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;

namespace BeldeLix.Console.Exalead.ResultPanes
{
	/// <summary>
	/// Summary description for ExaleadServerPanel.
	/// </summary>
	public class ExaleadServerPanel : ExaleadPanelBase
	{

		/// <summary>
		/// Parameter dictionary set by load and read by launch; load returns false while it is
		/// null.
		/// </summary>
		private XmlDocument _xmlDict;
		/// <summary>
		/// Parameter editor docked in panel2; values read from it feed every configure and
		/// unconfigure run.
		/// </summary>
		private ObdelixComposant adxComposant1;

		/// <summary>
		/// Builds no child controls, menu or toolbar: adxComposant1 stays null with this
		/// constructor.
		/// </summary>
		public ExaleadServerPanel() :  base()
		{
		}


		/// <summary>
		/// InitializeComponent must run first because it creates adxComposant1, which the event
		/// hookups below need.
		/// </summary>
		public ExaleadServerPanel(ModuleExalead pmodExalead, XmlDocument pxmlExalead, Config pConfig) : base(pmodExalead, pxmlExalead, pConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[pmodExalead=\"" + pmodExalead + "\",pxmlExalead=\"" + pxmlExalead + "\",pConfig=\"" + pConfig + "\"]");
			InitializeComponent();
			// _cfgConfig and _txtHelper are read here, after the base constructor has received the
			// configuration.
			this.icoSol.Image =  ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "exaleadconfig32.ico",_cfgConfig)).ToBitmap();
			this.label3.Text = _txtHelper.getText("tbcConfig");
            // Both edit events are wired once here, so each change in the editor goes through the
            // handlers at the end of this class.
            adxComposant1.ValueChanged             += new PropertyChangedEventHandler(AdxComposant_ValueChanged);
            adxComposant1.BeforeValueChanged       += new CancelEventHandler(AdxComposant_BeforeValueChanged);
			constructActionMenu();
			contructActionToolBar();
            
		}
				
		/// <summary>
		/// Adds the editor to panel2 from the base panel and docks it to fill; the title "label1"
		/// is replaced during load.
		/// </summary>
		private void InitializeComponent() 
		{
			this.adxComposant1 = new ObdelixComposant();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.adxComposant1);
			
			// 
			// adxComposant1
			// 
			this.adxComposant1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.adxComposant1.Location = new System.Drawing.Point(0, 0);
			this.adxComposant1.Name = "adxComposant1";
			this.adxComposant1.Size = new System.Drawing.Size(584, 436);
			this.adxComposant1.TabIndex = 0;
			this.adxComposant1.Title = "label1";
			
			// 
			// ExaleadPanel
			// 
			this.Name = "ExaleadPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		
		/******************************
		 * defined abstract methods
		 ******************************/
		protected override void constructActionMenu()
		{
			// Configure and unconfigure use the same handlers as the toolbar buttons, so both
			// routes run the same checks.
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			
			CMenuEntry ebtnConfigure = new CMenuEntry(
				_txtHelper.getText("btnConf"),
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON , "exaleadconfig16.ico",_cfgConfig)
				);
			ebtnConfigure.Clicked += new EventHandler(ButtonConfigure_Click);			
			CMenuEntry ebtnUnconfigure = new CMenuEntry(
				_txtHelper.getText("btnDeconf"),
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON , "exaleaddeconfig16.ico",_cfgConfig)
				);
			ebtnUnconfigure.Clicked += new EventHandler(ButtonUnConfigure_Click);
	
			CMenuEntry sep1 = new CMenuEntry();
			sep1.Separator = true;
						
			CMenuEntry ebtnHelp = new CMenuEntry(
				_txtHelper.getText("btnHelp"),
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON , "help16.ico",_cfgConfig),
				new EventHandler(HelpExalead));
			
			
			CMenuEntry ebtnRefresh = new CMenuEntry(
				_txtHelper.getText("btnRefresh"),
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON , "refresh16.ico",_cfgConfig),
				new EventHandler(this.refresh_ButtonClick));
			
			
			// Unlike the toolbar, the entries here carry no tooltips, and help is wired through
			// the constructor rather than the Clicked event.
			_actionMenu = new CMenuEntry[] { 
											   ebtnConfigure,													   
											   ebtnUnconfigure,	
											   sep1,
											   ebtnRefresh,
											   ebtnHelp										   
										   };
			
		}

		/// <summary>
		/// Text and tooltips for configure and unconfigure use keys of their own, different from
		/// the menu labels.
		/// </summary>
		protected override void contructActionToolBar()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			
			CToolBarButton ebtnConfigure = new CToolBarButton( (Icon) RessourceHelper.getResource(ResourceTypes.ICON ,  "exaleadconfig16.ico",_cfgConfig));
			ebtnConfigure.ToolTipText = _txtHelper.getText("tipConfigExalead");
			ebtnConfigure.Text = _txtHelper.getText("btnConfigExalead");
			ebtnConfigure.Clicked += new EventHandler(ButtonConfigure_Click);
			
			CToolBarButton ebtnUnconfigure = new CToolBarButton( (Icon) RessourceHelper.getResource(ResourceTypes.ICON , "exaleaddeconfig16.ico",_cfgConfig));
			ebtnUnconfigure.ToolTipText = _txtHelper.getText("tipDeconfExalead");
			ebtnUnconfigure.Text = _txtHelper.getText("btnDeconfExalead");
			ebtnUnconfigure.Clicked += new EventHandler(ButtonUnConfigure_Click);

			CToolBarButton sep1 = new CToolBarButton();
			sep1.Separator = true;
            
			CToolBarButton ebtnRefresh = new CToolBarButton(
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON , "refresh16.ico",_cfgConfig),
				new EventHandler(this.refresh_ButtonClick));
			ebtnRefresh.ToolTipText =  _txtHelper.getText("tipRefreshScreen");
			
			
			CToolBarButton ebtnHelp = new CToolBarButton(
				(Icon) RessourceHelper.getResource(ResourceTypes.ICON , "help16.ico",_cfgConfig),
				new EventHandler(HelpExalead));
			ebtnHelp.ToolTipText =  _txtHelper.getText("tipHelp");

			
			_actionToolBar = new CToolBarButton[] { 
												ebtnConfigure,													
												ebtnUnconfigure,
												sep1,
												ebtnRefresh,												
												ebtnHelp
											};			
		}
		
		/// <summary>
		/// Tells the base class that this pane is the main Exalead screen.
		/// </summary>
		protected override ExaleadScreenType ScreenType
		{
			
			get
			{
				if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
				return ExaleadScreenType.EXALEAD;
			}
			
		}

		

		/// <summary>
		/// Must run before launch: it attaches the controller's datatype lookup to the editor and
		/// loads _xmlDict.
		/// </summary>
		public override bool load()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
		
			adxComposant1.init(new ObdelixComposant.GetDatatypeDelegate(_exaleadCtrl.GetDatatypeForParamExalead), _cfgConfig);
			
			// Title and icon come from the server XML; the icon follows the module install status
			// as converted by ModuleCtrl.convertStatus.
			adxComposant1.Title = ModuleCtrl.getComponentTitle(
               "EXALEAD",              
				"MASTER", 
				_xmlExaleadServer.DocumentElement.SelectSingleNode("./servername").InnerText, 
				_cfgConfig);
			adxComposant1.Icon = ModuleCtrl.getComponentIco(
				"EXALEAD", 
				"MASTER",
				ModuleCtrl.convertStatus(_xmlExaleadServer.DocumentElement.SelectSingleNode("./module/component.exalead.installstatus").InnerText), 
				_cfgConfig);
			// A fresh load starts with no pending edits.
			_bHasModif = false; 
			try
			{
				// A load error closes the fast-dialog alert first so the error box is not hidden
				// behind it.
				_xmlDict = _exaleadCtrl.getXmlValueFromComponent(_xmlExaleadServer);
			}
			catch(Exception e)
			{
				_exaleadScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show(_txtHelper.getText("errLoadExalead")+"\r\n"+e.Message,_txtHelper.getText("msgLoadExalead"),MessageBoxButtons.OK,MessageBoxIcon.Error);

			}
			// The result only tests _xmlDict: a null return without an exception also gives false,
			// with no message.
			if (_xmlDict == null)
			{
				return false;
			}
			return true;
			
		}


		
		public override void launch()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
	
			// Fills the editor from the "/repository" part of the dictionary loaded by load.
			adxComposant1.chargeComponentFromXml(_xmlDict,"/repository");
		
		}

		/******************************
		 * toolbar actions 
		 ******************************/

		protected override void refresh_ButtonClick(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			
			// Asks the controller to rebuild the result pane for this server, which reloads the
			// values from it.
			_exaleadCtrl.loadExaleadServerResultPane(_xmlExaleadServer);

		}

           
		/******************************
		 * menu actions 
		 ******************************/
		protected virtual void ButtonConfigure_Click(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name); 
			// Configuration runs only if the user says Yes and then ConfigVerifExalead accepts the
			// edited values.
			if (MessageBox.Show(_txtHelper.getText("msgConfirmConfig"),
				_txtHelper.getText("titConfirmAsk"),
				MessageBoxButtons.YesNo,
				MessageBoxIcon.Question) == DialogResult.Yes)
				if (ConfigVerifExalead())
				{
					// The "config" action works on a new document built from the current editor
					// values, with no solution and no extra document.
					ExaleadConfigurator cfg = new ExaleadConfigurator(getUpdatedExalead(), "config",(IAdxSolution)null,(XmlDocument)null, _exaleadCtrl, _cfgConfig);
					AdxFrmProgress frmProgress = new AdxFrmProgress(cfg, _cfgConfig);
					// ShowDialog is modal, so the trace and reload below run only after the
					// progress window closes.
					frmProgress.ShowDialog();
					// The run's trace goes to this pane's trace only when it is not the global
					// trace.
					if (_traceHelper != Config.GLOBALTRACE )
						_traceHelper.info("------------------------------------------------------------------\r\n" +frmProgress.StrTrace);
					// The server is reloaded so its install status reflects the run, then the pane
					// is refreshed from it.
					_exaleadScopePane.loadExaleadServer(_xmlExaleadServer);

					this._bHasModif = false; 
                    this.refresh_ButtonClick(null,null);

				}
		}
	
		/// <summary>
		/// Status is tested again here, ignoring case, because unconfigure can be called without
		/// ButtonUnConfigure_Click.
		/// </summary>
		protected virtual void unconfigure()
		{
			if (_xmlExaleadServer.DocumentElement.SelectSingleNode("./module/component.exalead.installstatus").InnerText.ToLower() == "active" )
			{
				if (MessageBox.Show(_txtHelper.getText("msgConfirmUnConfig"),
					_txtHelper.getText("titConfirmAsk"),
					MessageBoxButtons.YesNo,
					MessageBoxIcon.Question) == DialogResult.Yes)
				{
					// Same flow as configuration but with the "unconfig" action and without the
					// runtime check.
					ExaleadConfigurator cfg = new ExaleadConfigurator(getUpdatedExalead(), "unconfig",(IAdxSolution)null,(XmlDocument)null, _exaleadCtrl, _cfgConfig);
					AdxFrmProgress frmProgress = new AdxFrmProgress(cfg,_cfgConfig);
					frmProgress.ShowDialog();
					if (_traceHelper != Config.GLOBALTRACE )
						_traceHelper.info("------------------------------------------------------------------\r\n" +frmProgress.StrTrace);
					_exaleadScopePane.loadExaleadServer(_xmlExaleadServer);
					_bHasModif = false; 
                    refresh_ButtonClick(null,null);
				}
			}
			else
			{
				MessageBox.Show(
					_txtHelper.getText("errExaleadNotActive"), 
					_txtHelper.getText("titConfAbort"),
					MessageBoxButtons.OK,
					MessageBoxIcon.Error);
			
			}
		}

		protected virtual void ButtonUnConfigure_Click(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
            bool bCheckPublishForUnconfigExalead = true;   //-> default: unconfigure exalead only if no publication
            // Only a stored value equal to "true", ignoring case, skips the publication check; a
            // missing key keeps the check.
            if (_cfgConfig.containsKey(_cfgConfig.getModuleParameter(ExaleadCST.CST_MODULE_EXALEAD_FORCERESET_ENABLED_KEY)) &&
                _cfgConfig.getValue(_cfgConfig.getModuleParameter(ExaleadCST.CST_MODULE_EXALEAD_FORCERESET_ENABLED_KEY)).ToLower() == "true")
            {
                bCheckPublishForUnconfigExalead = false;
            }
			// A module that is not "active" stops here before any server connection is made.
			if (_xmlExaleadServer.DocumentElement.SelectSingleNode("./module/component.exalead.installstatus").InnerText.ToLower() != "active" )
			{
				MessageBox.Show(
					_txtHelper.getText("errExaleadNotActive"), 
					_txtHelper.getText("titConfAbort"),
					MessageBoxButtons.OK,
					MessageBoxIcon.Error);
				return;
			}
			if (bCheckPublishForUnconfigExalead == true)
			{
				//--> Unconfigure exalead only if no publication
				if (this.ExaleadStillPublish() == true)
				{
					MessageBox.Show(
						_txtHelper.getText("errExaleadStillPubs"), 
						_txtHelper.getText("titConfAbort"),
						MessageBoxButtons.OK,
						MessageBoxIcon.Error);
					return;
				}
				else
				{
					unconfigure();
				}
			}
			else
			{
				//--> Unconfigure exalead even with publications
				unconfigure();
			}

		}
		
		/// <summary>
		/// Builds a component from the edited values; any verification reply other than exactly
		/// "OK" is shown as the error text and stops configuration.
		/// </summary>
		protected virtual bool ConfigVerifExalead()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			
			bool retour = true;
			CAdxComponent exse = new CAdxComponent(
				getUpdatedExalead(), 
				_cfgConfig);

			string strRetour = _exaleadCtrl.verifExaleadRuntime(exse);
			if(strRetour != "OK")
			{
				MessageBox.Show(strRetour, _txtHelper.getText("titVerifExaParams"),
					MessageBoxButtons.OK,
					MessageBoxIcon.Error);
				retour = false;
			}

			return retour;

		}


		/// <summary>
		/// The result starts as true and turns false only when the publish file is absent or lists
		/// no /solutions/solution node.
		/// </summary>
		protected virtual bool ExaleadStillPublish()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
            
            // La méthodé retourne true si des publications sont toujours actives.
			bool retour = true;

            string strServerName = _xmlExaleadServer.DocumentElement.SelectSingleNode("./servername").InnerText;
            string strPublishFilename = ExaleadCtrl.CST_PUBLISH_FILENAME;
            string strPublishPath = "";


            // The server is looked up by the servername in the pane's XML.
            Serveur server = ServeurProvider.getServeur(strServerName, _cfgConfig);
			
            // If the controller cannot load the server, nothing is checked and true is returned.
            if (_exaleadCtrl.chargeServeur(server, _cfgConfig) == true)
			{
                string stringRetorno;
				SadFsq sadFsq  = new SadFsq(server, _cfgConfig);
				
				stringRetorno = sadFsq.connect();
				if(stringRetorno != AdxServeur.CST_RESPONSE_OK)
				{
					_exaleadScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + stringRetorno, _txtHelper.getText("errConnectEchec"),
						MessageBoxButtons.OK,
						MessageBoxIcon.Error);
				}
				else
				{
                    strPublishPath = _xmlExaleadServer.DocumentElement.SelectSingleNode("./module/exalead.files.datapath").InnerText;
                    // The separator follows the platform the connection reports; for example
                    // datapath D on Unix gives D + CST_UNIX_SEP + CST_PUBLISH_FILENAME.
                    if (sadFsq.PlateForm == ConfigCST.CST_UNIX)
                    {
                        strPublishPath = strPublishPath + ConfigCST.CST_UNIX_SEP + strPublishFilename;
                    }
                    else
                    {
                        strPublishPath = strPublishPath + ConfigCST.CST_WIN32_SEP + strPublishFilename; 
                    }

					if (sadFsq.isFileExist(strPublishPath) == BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK )
					{
						byte[] baCtx = null;
						// After a failed download the parse below still runs; any exception it
						// raises is caught and shown, and the result stays true.
						stringRetorno = sadFsq.getFile(strPublishPath,out baCtx);
						if(stringRetorno != AdxServeur.CST_RESPONSE_OK)
						{
							_exaleadScopePane.Console.StatusText = _txtHelper.getText("errVerifExaleadPubs");
							MessageBox.Show(_txtHelper.getText("errVerifExaleadPubs") + "\r\n" + stringRetorno, _txtHelper.getText("titConfAbort"),
								MessageBoxButtons.OK,
								MessageBoxIcon.Error);
						}
					
						try
						{

							// check if there are some solution publish
							XmlDocument CtxData = new XmlDocument();
							// With no XmlResolver, external DTDs and entities in the file are not
							// fetched.
							CtxData.XmlResolver = null;
							StreamReader sr = new StreamReader(new MemoryStream(baCtx));
							CtxData.LoadXml(sr.ReadToEnd());
							sr.Close();

							XmlNodeList nodePublications = CtxData.SelectNodes("/solutions/solution");
							
							// One or more solution nodes keep the result true, which blocks
							// unconfiguring.
							if (nodePublications.Count == 0)
								retour = false;



						}
						catch(Exception e)
						{
							_exaleadScopePane.Console.StatusText = _txtHelper.getText("errVerifExaleadPubs");
							MessageBox.Show(_txtHelper.getText("errVerifExaleadPubs") + "\r\n" + e.Message, _txtHelper.getText("titConfAbort"),
								MessageBoxButtons.OK,
								MessageBoxIcon.Error);
						}
					}
                    else
                    {
                        // le fichier des publications n'existe pas : il n'y a pas de publication.
                        retour = false;
                    }

					// The connection is closed only in the branch where connect succeeded.
					sadFsq.close();
				}
			}

			return retour;

		}

		/// <summary>
		/// Returns a new &lt;module&gt; root carrying copies of the server module's attributes and
		/// one child element per editor parameter, for example
		/// &lt;exalead.login.serviceusr&gt;localsystem&lt;/exalead.login.serviceusr&gt;.
		/// </summary>
		protected virtual System.Xml.XmlDocument getUpdatedExalead()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			XmlDocument retour = new XmlDocument();
			retour.LoadXml("<module/>");

			XmlNode nMaster = retour.DocumentElement;
			
			// Only attributes are copied from the server's module node; its child elements are
			// replaced by the editor values.
			foreach(XmlAttribute atbOld in _xmlExaleadServer.DocumentElement.SelectSingleNode("./module").Attributes)
			{
				XmlAttribute atbNew = retour.CreateAttribute(atbOld.Name);
				atbNew.InnerText = atbOld.InnerText;
				nMaster.Attributes.Append(atbNew);
			}
	
				
			// Each parameter name becomes an element name, so a name that is not valid in XML
			// makes CreateElement throw.
			String[] paramName = adxComposant1.getParamsName();
		
			foreach(String param in paramName)
			{
				XmlNode neo = retour.CreateElement(param);
				neo.InnerText = adxComposant1.getValue(param);
				nMaster.AppendChild(neo);
			}

			return retour;


		}

		/// <summary>
		/// Action Help sur Exalead
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		public void HelpExalead(object sender, EventArgs e)
		{
			// If the help resource cannot be loaded, nothing is shown.
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			HelpObject helpObjChm = (HelpObject)
				RessourceHelper.getResource(
				ResourceTypes.HELP,
				"ADX_Help_Install.chm",
				_cfgConfig);
			if (helpObjChm != null) 
			{
				helpObjChm.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/SRVEXALEAD.htm");
			}

		}
		/// <summary>
		/// Blocks edits of the service password while the service user is "localsystem", ignoring
		/// case, so "LocalSystem" is blocked too.
		/// </summary>
		protected virtual void AdxComposant_BeforeValueChanged(object sender, CancelEventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if(adxComposant1.SelectedParam == "exalead.login.servicepwd")
			{
				if(string.Compare(adxComposant1.getValue("exalead.login.serviceusr"),"localsystem", true) == 0)
				{
					e.Cancel = true;
				}
			}

		}

		/// <summary>
		/// Any change marks the pane as modified; changing the user to "localsystem" also clears
		/// the password, which the handler above then keeps locked.
		/// </summary>
		protected virtual void AdxComposant_ValueChanged(object sender,PropertyChangedEventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			_bHasModif = true;
			if(e.PropertyName == "exalead.login.serviceusr")
			{
				if(string.Compare(adxComposant1.getValue("exalead.login.serviceusr"),"localsystem", true) == 0)
				{
					adxComposant1.setValue("exalead.login.servicepwd","");
				}

			}
			_exaleadScopePane.Console.FastDialog.closeAlert();

		}

		/// <summary>
		/// One logger for the class, named after its declaring type.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

	}
}
