using System;
using System.IO;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.Resources;

using BeldeLix.Console.BusObj;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.BusObj.Configurators;

namespace BeldeLix.Console.BusObj.ResultPanes
{
	/// <summary>
	///    This class is the main panel to configure a Business Objects server.
	/// </summary>
	public class BusObjServerPanel : BusObjPanelBase
	{
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Dictionnary of parameters
		/// </summary>
		private XmlDocument _xmlDict;
		private BeldeLix.Console.CommonControls.ObdelixComposant adxComposant1;

		public BusObjServerPanel()
		{
			//
			// Required for designer
			//
		}
		
		public BusObjServerPanel(ModuleBusObj pmodBusObj, XmlDocument pxmlBusObj, Config pConfig)
			:base(pmodBusObj, pxmlBusObj, pConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug("[" + "pmodBusObj=\"" + pmodBusObj + "\",pxmlBusObj=\"" + pxmlBusObj + "\",pConfig=\"" + pConfig + "\"]");
			InitializeComponent();
			
			this.label3.Text = _txtHelper.getText("tbcConfig");

			//sets the events
			this.adxComposant1.ValueChanged += new System.ComponentModel.PropertyChangedEventHandler(this.AdxComposant_ValueChanged);

			constructActionMenu();
			contructActionToolBar();
		}

		private void InitializeComponent()
		{
			this.adxComposant1 = new BeldeLix.Console.CommonControls.ObdelixComposant();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.adxComposant1);
			// 
			// AdxComposant1
			// 
			this.adxComposant1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.adxComposant1.Location = new System.Drawing.Point(0, 0);
			this.adxComposant1.Name = "adxComposant1";
			this.adxComposant1.Size = new System.Drawing.Size(584, 436);
			this.adxComposant1.TabIndex = 0;
			this.adxComposant1.Title = "label1";
			// 
			// BusObjPanel
			// 
			this.Name = "BusObjPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
			
		protected override void constructActionMenu()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			ArrayList wlstActions = new ArrayList();

			CMenuEntry wmnuConfigure = new CMenuEntry(_txtHelper.getText("btnConf"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "boconfigure16.ico", _cfgConfig));
			wmnuConfigure.Clicked += new System.EventHandler(this.ButtonConfigure_Click);
			wlstActions.Add(wmnuConfigure);

			CMenuEntry wmnuUnconfigure = new CMenuEntry(_txtHelper.getText("btnDeconf"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bounconfigure16.ico", _cfgConfig));
			wmnuUnconfigure.Clicked += new System.EventHandler(this.ButtonUnConfigure_Click);
			wlstActions.Add(wmnuUnconfigure);

			CMenuEntry wmnuSeparator = new CMenuEntry();
			wmnuSeparator.Separator = true;
			wlstActions.Add(wmnuSeparator);

			CMenuEntry wmnuRefresh = new CMenuEntry(_txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.refresh_ButtonClick));
			wlstActions.Add(wmnuRefresh);

			CMenuEntry wmnuHelp = new CMenuEntry(_txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(this.HelpBusObj));
			wlstActions.Add(wmnuHelp);

			_actionMenu = (CMenuEntry[])wlstActions.ToArray(typeof(CMenuEntry));
		}

		protected override void contructActionToolBar()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			ArrayList wlstActions = new ArrayList();

			CToolBarButton wtlbConfigure = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "boconfigure16.ico", _cfgConfig));
			wtlbConfigure.Clicked += new System.EventHandler(this.ButtonConfigure_Click);
			wtlbConfigure.ToolTipText = _txtHelper.getText("tipConfigBusObj");
			wtlbConfigure.Text = _txtHelper.getText("btnConfigBusObj");
			wlstActions.Add(wtlbConfigure);

			CToolBarButton wtlbUnconfigure = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "bounconfigure16.ico", _cfgConfig));
			wtlbUnconfigure.Clicked += new System.EventHandler(this.ButtonUnConfigure_Click);
			wtlbUnconfigure.ToolTipText = _txtHelper.getText("tipDeconfBusObj");
			wtlbUnconfigure.Text = _txtHelper.getText("btnDeconfBusObj");
			wlstActions.Add(wtlbUnconfigure);

			CToolBarButton wtlbSeparator = new CToolBarButton();
			wtlbSeparator.Separator = true;
			wlstActions.Add(wtlbSeparator);

			CToolBarButton wtlbRefresh = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new EventHandler(this.refresh_ButtonClick));
			wtlbRefresh.ToolTipText = _txtHelper.getText("tipRefreshScreen");
			wlstActions.Add(wtlbRefresh);

			CToolBarButton wtlbHelp = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(this.HelpBusObj));
			wtlbHelp.ToolTipText = _txtHelper.getText("tipHelp");
			wlstActions.Add(wtlbHelp);

			_actionToolBar = (CToolBarButton[])wlstActions.ToArray(typeof(CToolBarButton));
		}

		protected override BusObjScreenType ScreenType
		{
			get
			{
				if(log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
				return BusObjScreenType.BUSOBJ;
			}
		}

		public override bool load()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			this.adxComposant1.init(new ObdelixComposant.GetDatatypeDelegate(_busobjCtrl.GetDatatypeForParam), _cfgConfig);
			this.adxComposant1.Title = ModuleCtrl.getComponentTitle("BUSOBJ", _xmlBusObjServer.DocumentElement.Attributes["type"].InnerText, _xmlBusObjServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
			this.adxComposant1.Icon = ModuleCtrl.getComponentIco("BUSOBJ", _xmlBusObjServer.DocumentElement.Attributes["type"].InnerText, ModuleCtrl.convertStatus(_xmlBusObjServer.DocumentElement.SelectSingleNode("./module/component.busobj.installstatus").InnerText), _cfgConfig);
			this._bHasModif = false;
			try
			{
				this._xmlDict = _busobjCtrl.getXmlValueFromComponent(_xmlBusObjServer);
			}
			catch (Exception e)
			{
				_busobjScopePane.Console.FastDialog.closeAlert();
				System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errLoadBusObj") + "\r\n" + e.Message, _txtHelper.getText("msgLoadBusObj"), MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			return this._xmlDict != null;
		}

		public override void launch()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			this.adxComposant1.chargeComponentFromXml(this._xmlDict, "/repository");
		}
		
		protected virtual void ButtonConfigure_Click(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgConfirmConfig"),
				_txtHelper.getText("titConfirmAsk"),
				MessageBoxButtons.YesNo,
				MessageBoxIcon.Question) == DialogResult.Yes)
			{
				// Validation happens only after the user confirms, so a short password still shows
				// the confirmation dialog before the error.
				if(ConfigVerifBusObj())
				{
					// The configurator receives a document rebuilt from the current editor values,
					// not the stored server document, so unsaved edits are applied.
					BusObjConfigurator wConfigurator = new BusObjConfigurator(this.getUpdatedBusObj(), "config", null, _busobjCtrl, _cfgConfig);

					AdxFrmProgress wfrmProg = new AdxFrmProgress(wConfigurator, _cfgConfig);
					wfrmProg.ShowDialog();
					if (_traceHelper != Config.GLOBALTRACE)
						_traceHelper.info("------------------------------------------------------------------\r\n" + wfrmProg.StrTrace);
					// The server is reloaded in the scope pane before the refresh, so the panel
					// shows the status written by the configurator.
					_busobjScopePane.loadBusObjServer(this._xmlBusObjServer);
					this.refresh_ButtonClick(null, null);
				}
			}
		}

		/// <summary>
		/// Runs the unconfigure action after a Yes on the confirmation. Callers decide beforehand
		/// whether unconfiguring is allowed; this method does no publication or status check of its
		/// own.
		/// </summary>
		protected virtual void Unconfigure()
		{
			if (System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgConfirmUnConfig"),
				_txtHelper.getText("titConfirmAsk"),
				MessageBoxButtons.YesNo,
				MessageBoxIcon.Question) == DialogResult.Yes)
			{
				BusObjConfigurator wConfigurator = new BusObjConfigurator(this.getUpdatedBusObj(), "unconfig", null, _busobjCtrl, _cfgConfig);

				AdxFrmProgress wfrmProg = new AdxFrmProgress(wConfigurator, _cfgConfig);
				wfrmProg.ShowDialog();
				if (_traceHelper != Config.GLOBALTRACE)
					_traceHelper.info("------------------------------------------------------------------\r\n" + wfrmProg.StrTrace);
				_busobjScopePane.loadBusObjServer(this._xmlBusObjServer);
				this.refresh_ButtonClick(null, null);
			}
		}
		
		/// <summary>
		/// Unconfigure is skipped unless the stored install status is "active", compared
		/// case-insensitively. When the forcing parameter is present and equals "true" in any case,
		/// the publication check is bypassed; otherwise any remaining publication blocks the
		/// operation with an error message.
		/// </summary>
		protected virtual void ButtonUnConfigure_Click(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);

			bool wbForcageEnabled = false;
			//recuperation du parametre de forcage dans le config
			if (this._cfgConfig.containsKey(_cfgConfig.getModuleParameter(BusObjCST.CST_MODULE_BUSOBJ_FORCERESET_ENABLED_KEY)))
			{
				if(this._cfgConfig.getValue(_cfgConfig.getModuleParameter(BusObjCST.CST_MODULE_BUSOBJ_FORCERESET_ENABLED_KEY)).ToLower() == "true" )
					wbForcageEnabled = true;
			}
			//si deja deconnecter pas de desinstallation a faire
			if (this._xmlBusObjServer.DocumentElement.SelectSingleNode("./module/component.busobj.installstatus").InnerText.ToLower() != "active")
			{
				return;
			}
			//si mode forcage, on desinstalle direct
			if (wbForcageEnabled)
			{
				this.Unconfigure();
				return; 
			}
			//sinon on verifie les publications
			else
			{
				if(this.BusObjStillPublish())
				{ 
					System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errBusObjStillPubs"),
						_txtHelper.getText("titConfAbort"),
						MessageBoxButtons.OK,
						MessageBoxIcon.Error);
					return;
				}
				else
				{ 
					this.Unconfigure();
					return;
				}
			}
		}

		protected virtual bool ConfigVerifBusObj()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			
			//verification de la longueur du password
			String wstrPassword = this.adxComposant1.getValue("busobj.login.adminpwd");
			// Six is subtracted before the comparison, so the trimmed password needs at least 12
			// characters to pass, not 6. A null value is rejected before Trim is reached.
			if ( wstrPassword == null || (wstrPassword.Trim().Length - 6) < 6 )
			{ 
				System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errPwdLenBusObj"),
					_txtHelper.getText("titConfAbort"),
					MessageBoxButtons.OK,
					MessageBoxIcon.Error);
				return false; 
			} 
			return true;
		}
		
		//var de verification des publis
		protected virtual bool BusObjStillPublish()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			bool wbPubsInstall = true;
			//creation objet serveur

			Serveur wSrv = ServeurProvider.getServeur(this._xmlBusObjServer.DocumentElement.SelectSingleNode("./servername").InnerText, this._cfgConfig);

			//initialisation
			if (this._busobjCtrl.chargeServeur(wSrv, this._cfgConfig)) 
			{
				//connection
				SadFsq wSadFsq = new SadFsq(wSrv, this._cfgConfig);
				String wsRetVal = wSadFsq.connect();
				if ( wsRetVal != AdxServeur.CST_RESPONSE_OK)
				{
					this._busobjScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
					System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + wsRetVal,
						_txtHelper.getText("errConnectEchec"), 
						MessageBoxButtons.OK, 
						MessageBoxIcon.Error);
				} 
				else
				{

					//verif presence fichier									
					String wstrBusObjPath = this._xmlBusObjServer.DocumentElement.SelectSingleNode("./module/component.busobj.path").InnerText;
					// The path separator follows the remote platform reported after connecting,
					// not the local one.
					if (wSadFsq.PlateForm == BeldeLix.Console.Resources.Configuration.ConfigCST.CST_UNIX)
						wstrBusObjPath = wstrBusObjPath + BeldeLix.Console.Resources.Configuration.ConfigCST.CST_UNIX_SEP + BusObjCST.CST_PUBLISH_FILENAME;
					else
						wstrBusObjPath = wstrBusObjPath + BeldeLix.Console.Resources.Configuration.ConfigCST.CST_WIN32_SEP + BusObjCST.CST_PUBLISH_FILENAME;

					if (wSadFsq.isFileExist(wstrBusObjPath) == AdxServeur.CST_RESPONSE_OK)
					{
						//existe on va le lire
						byte[] wFileBuffer = null;
						wsRetVal = wSadFsq.getFile(wstrBusObjPath, out wFileBuffer);	
						// A failed read only shows an error and then continues. The buffer is then
						// null, the MemoryStream constructor throws, and the catch below reports a
						// second error while the result stays true.
						if ( wsRetVal != AdxServeur.CST_RESPONSE_OK)
						{
							this._busobjScopePane.Console.StatusText = _txtHelper.getText("errVerifBusObjPubs");
							System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errVerifBusObjPubs") + "\r\n" + wsRetVal,
								_txtHelper.getText("titConfAbort"), 
								MessageBoxButtons.OK, 
								MessageBoxIcon.Error);
						} 
						try
						{    //verification du contenu
							XmlDocument wxmlLog = new XmlDocument();
							// With no resolver, external entities and DTDs referenced by the
							// remote file are not fetched.
							wxmlLog.XmlResolver = null;
							System.IO.StreamReader wsr = new System.IO.StreamReader
								(new System.IO.MemoryStream(wFileBuffer));
							wxmlLog.LoadXml(wsr.ReadToEnd());
							wsr.Close();
							// Any solution element under /boworld/data/solutions counts as a
							// publication; an empty list is the only content that allows
							// unconfigure.
							XmlNodeList wnlList = wxmlLog.SelectNodes("/boworld/data/solutions/solution");
							//Verification du contenu
							if(wnlList.Count == 0)
							{
								wbPubsInstall = false;
							}
						}
						//exception
						catch(System.Exception e)
						{
							this._busobjScopePane.Console.StatusText = _txtHelper.getText("errVerifBusObjPubs");
							System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errVerifBusObjPubs")  + "\r\n" + e.Message,
								_txtHelper.getText("titConfAbort"),  
								MessageBoxButtons.OK, 
								MessageBoxIcon.Error);
						} //fin exception
					} // si le fichier n'existe pas, pas de test a faire.
					else 
					{
						wbPubsInstall = false;
					}
					//deconnexion
					wSadFsq.close();
				} //fin else retval
			} //fin else connu
			// The connection is closed only on the successful-connect path, and it is skipped if
			// anything before it throws outside the try.
			return wbPubsInstall; //valeur de retour
		}
		
		protected virtual void AdxComposant_ValueChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) 
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			// Any value change in the editor marks the panel as modified.
			this._bHasModif = true;
		}

		/// <summary>
		/// Retreive the current parameter values fom the adxComposant object in a XmlDocument
		/// </summary>
		/// <returns>a busobj xml document</returns>
		protected virtual XmlDocument getUpdatedBusObj()
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			XmlDocument wxmlBusObjServer = new XmlDocument();
			wxmlBusObjServer.LoadXml("<module/>");
			XmlNode wxmlnModule = wxmlBusObjServer.DocumentElement;
			//attributs de busobj
			foreach (System.Xml.XmlAttribute wxmlabusobj in _xmlBusObjServer.DocumentElement.SelectSingleNode("./module").Attributes)
			{
				XmlAttribute wxmlaNewAttr = wxmlBusObjServer.CreateAttribute(wxmlabusobj.Name);
				wxmlaNewAttr.InnerText = wxmlabusobj.InnerText;
				wxmlnModule.Attributes.Append(wxmlaNewAttr);
			}
			//configuration
			string[] pstrParamsName = this.adxComposant1.getParamsName();
			XmlNode wxmlnValue;
			for (int irow=0; irow<pstrParamsName.Length; irow++)
			{
				wxmlnValue = wxmlBusObjServer.CreateElement(pstrParamsName[irow]);
				wxmlnValue.InnerText = this.adxComposant1.getValue(pstrParamsName[irow]);
				wxmlnModule.AppendChild(wxmlnValue);
			}
			
			return wxmlBusObjServer;
		}
		
		/// <summary>
		///   Help button from Busobj
		/// </summary>
		/// <param name="sender">
		///   reference to the object instance which invoked this event handler
		/// </param>
		/// <param name="e">
		///   event arguments
		/// </param>
		public void HelpBusObj(object sender, System.EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			//laucnh help
			BeldeLix.Console.Resources.Help.HelpObject help = (BeldeLix.Console.Resources.Help.HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, ModuleBusObj.CST_HELP_FILE, _cfgConfig);
			if (help != null)
			{
				help.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/SRVBUSOBJ.htm");
			}
		}
	}
}
