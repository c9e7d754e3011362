/*
 * Shows one server's documentation-component parameters in an embedded editor and offers actions
 * to configure, unconfigure, expand, compress and test that documentation. The constructor builds
 * the editor, then the action menu and toolbar; both read the server XML to decide whether expand
 * and compress entries appear. load asks the documentation controller for the parameter dictionary
 * and stores it in _xmlDict, and launch pushes it into the editor, so load must run before launch.
 * Each configurator action builds a <module> XML from the editor's current values and runs a
 * DocConfigurator inside a modal progress form. It then appends the form's trace, reloads the
 * server in the scope pane, clears the modified flag and refreshes the screen.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using System.Diagnostics;
using System.Reflection;
using log4net;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Documentation.Forms;
using BeldeLix.Console.Documentation.Configurators;
using ConfigCST = BeldeLix.Console.Resources.Configuration.ConfigCST;

namespace BeldeLix.Console.Documentation.ResultPanes
{
	/// <summary>
	/// Permet l'affichage de la fiche de documentation de la separation de configuration.
	/// </summary>
	public class DocumentationServerPanel : DocumentationPanelBase
	{
		#region "ATTRIBUTES"
		/// <summary>
		/// Logger keyed on the declaring type; every method here logs its own name at info level
		/// before doing anything else.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Parameter dictionary filled by load and read by launch; it stays null when the
		/// controller call throws, which makes load return false.
		/// </summary>
		private XmlDocument			_xmlDict				= null;
        /// <summary>
        /// Embedded parameter editor created in InitializeComponent; every value the action
        /// handlers read comes from it, not from the server XML.
        /// </summary>
        private ObdelixComposant adxComposant1;

		#endregion

		#region "INIT"

		/// <summary>
		/// Constructeur de la instance
		/// </summary>  
		public DocumentationServerPanel()
		{
		}

		/// <summary>
		/// Constructeur de la instance
		/// </summary>  
		public DocumentationServerPanel(ModuleDocumentation pmodDocumentation,
                                        XmlDocument pxmlDocumentation,
                                        Config pConfig) : base(pmodDocumentation, pxmlDocumentation, pConfig)
		{
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// The argument dump is built only when debug logging is enabled, so the string
			// concatenation costs nothing otherwise.
			if ( log.IsDebugEnabled ) { log.Debug("["+"pmodDocumentation=\""+pmodDocumentation+"\""+","+"pxmlDocumentation=\""+pxmlDocumentation+"\""+","+"pConfig=\""+pConfig+"\""+"]"); }
			
			// Must run before the lines below, since adxComposant1 is created there and
			// subscribing to its event beforehand would throw a NullReferenceException.
			InitializeComponent();
			label3.Text=_txtHelper.getText("tbcConfig");
			// Any edit in the editor marks the panel as modified through
			// AdxComposant_ValueChanged.
			adxComposant1.ValueChanged+=new PropertyChangedEventHandler(AdxComposant_ValueChanged);
			// Menu and toolbar are built once, here, after the base constructor; their expand and
			// compress entries reflect the server XML as it is at this moment.
			constructActionMenu();
			contructActionToolBar();
		}

        /// <summary>
        /// Creates the editor and docks it to fill panel2, with layout suspended on panel1, panel2
        /// and the panel itself so all settings apply in one pass; the placeholder Title is
        /// replaced in load.
        /// </summary>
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
            this.adxComposant1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.adxComposant1.Location = new System.Drawing.Point(0, 0);
            this.adxComposant1.Name = "adxComposant1";
            this.adxComposant1.Size = new System.Drawing.Size(584, 436);
            this.adxComposant1.TabIndex = 0;
            this.adxComposant1.Title = "label1";
            // 
            // DocumentationPanel
            // 
            this.Name = "DocumentationPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);

        }
		
		#endregion
		
		#region "METHODS"
						
		/// <summary>
		/// Definit le menu d'action
		/// </summary>
		protected override void constructActionMenu()
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// Entries are added in display order; the list is turned into a typed array at the
			// end.
			ArrayList actionMenu=new ArrayList();

			// Configure and unconfigure are always offered, whatever the server state.
			CMenuEntry configure=new CMenuEntry(_txtHelper.getText("btnConf"),
																  (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"docconfig16.ico",
																									_cfgConfig));
			configure.Clicked+=new EventHandler(ButtonConfigure_Click);
			actionMenu.Add(configure);

			CMenuEntry unconfigure=new CMenuEntry(_txtHelper.getText("btnDeconf"),
																	(Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"docdeconfig16.ico",
																									_cfgConfig));
			unconfigure.Clicked+=new EventHandler(ButtonUnConfigure_Click);
			actionMenu.Add(unconfigure);
			
			CMenuEntry separator1=new CMenuEntry();
			separator1.Separator=true;
			actionMenu.Add(separator1);

			// Expand is offered only when server XML is present and its platform text, compared
			// ignoring case, differs from ConfigCST.CST_UNIX; when _xmlDocServer is null the whole
			// block is skipped and the platform node is never read.
			if (_xmlDocServer!=null && string.Compare(_xmlDocServer.DocumentElement.SelectSingleNode("./module/component.doc.platform").InnerText,ConfigCST.CST_UNIX,true)!=0)
			{
				CMenuEntry expand=new CMenuEntry(_txtHelper.getText("btnDocExpand"),
															   (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"docexpand32.ico",
																									_cfgConfig));
				expand.Clicked+=new EventHandler(ButtonExpand_Click);
				actionMenu.Add(expand);

				// Compress is added only inside the expand branch and only when
				// doc.files.bexpanded equals bool.TrueString ignoring case, so "true" and "TRUE"
				// both match while "1" does not.
				if (string.Compare(_xmlDocServer.DocumentElement.SelectSingleNode("./module/doc.files.bexpanded").InnerText,bool.TrueString,true)==0)
				{
					CMenuEntry compress=new CMenuEntry(_txtHelper.getText("btnDocCompress"),
																			(Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"doccompress32.ico",
																									_cfgConfig));
					compress.Clicked+=new EventHandler(ButtonCompress_Click);
					actionMenu.Add(compress);
				}
			}

			CMenuEntry doctestcli=new CMenuEntry(_txtHelper.getText("btnDocTestCli"),
																   (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"doctestcli32.ico",
																									_cfgConfig));
			doctestcli.Clicked+=new EventHandler(DocTestCli_Click);
			actionMenu.Add(doctestcli);

			CMenuEntry doctestweb=new CMenuEntry(_txtHelper.getText("btnDocTestWeb"),
																   (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"doctestweb32.ico",
																									_cfgConfig));
			doctestweb.Clicked+=new EventHandler(DocTestWeb_Click);
			actionMenu.Add(doctestweb);
			
			CMenuEntry separator3=new CMenuEntry();
			separator3.Separator=true;
			actionMenu.Add(separator3);
			
			// Refresh and help receive their handler through the constructor instead of through
			// the Clicked event.
			CMenuEntry refresh=new CMenuEntry(_txtHelper.getText("btnRefresh"),
															(Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"refresh16.ico",
																									_cfgConfig),
															new EventHandler(refresh_ButtonClick));
			actionMenu.Add(refresh);
			
			CMenuEntry help=new CMenuEntry(_txtHelper.getText("btnHelp"),
														 (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"help16.ico",
																									_cfgConfig),
														 new EventHandler(HelpDoc));
			actionMenu.Add(help);
			
			// The typed array stored in _actionMenu is what the base panel exposes as the action
			// menu.
			_actionMenu=(CMenuEntry[])actionMenu.ToArray(typeof(CMenuEntry));
		}	
		
		/// <summary>
		/// Definit la barre d'outils d'action
		/// </summary>
		protected override void contructActionToolBar()
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// Mirrors the menu entry for entry, with the same platform and expanded conditions,
			// adding tooltips and labels; refresh and help get a tooltip only.
			ArrayList actionToolBar=new ArrayList();

			CToolBarButton configure=new CToolBarButton(
											(Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																							"docconfig16.ico",
																							_cfgConfig));
			configure.Clicked+=new EventHandler(ButtonConfigure_Click);
			configure.ToolTipText=_txtHelper.getText("tipConfigDocumentation");
			configure.Text=_txtHelper.getText("btnConfigDocumentation");
			actionToolBar.Add(configure);

			CToolBarButton unconfigure=new CToolBarButton(
											(Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"docdeconfig16.ico",
																									_cfgConfig));
			unconfigure.Clicked+=new EventHandler(ButtonUnConfigure_Click);
			unconfigure.ToolTipText=_txtHelper.getText("tipDeconfDocumentation");
			unconfigure.Text=_txtHelper.getText("btnDeconfDocumentation");
			actionToolBar.Add(unconfigure);
			
			CToolBarButton separator1=new CToolBarButton();
			separator1.Separator=true;
			actionToolBar.Add(separator1);

			// Same test as in constructActionMenu, so the toolbar and the menu always offer the
			// same expand and compress actions.
			if (_xmlDocServer!=null && string.Compare(_xmlDocServer.DocumentElement.SelectSingleNode("./module/component.doc.platform").InnerText,ConfigCST.CST_UNIX,true)!=0)
			{
				CToolBarButton expand=new CToolBarButton(
												   (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"docexpand32.ico",
																									_cfgConfig));
				expand.Clicked+=new EventHandler(ButtonExpand_Click);
				expand.ToolTipText=_txtHelper.getText("tipExpandDoc");
				expand.Text=_txtHelper.getText("btnDocExpand");
				actionToolBar.Add(expand);

				if (string.Compare(_xmlDocServer.DocumentElement.SelectSingleNode("./module/doc.files.bexpanded").InnerText,bool.TrueString,true)==0)
				{
					CToolBarButton compress=new CToolBarButton(
												            (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"doccompress32.ico",
																									_cfgConfig));
					compress.Clicked+=new EventHandler(ButtonCompress_Click);
					compress.ToolTipText=_txtHelper.getText("tipDocCompress");
					compress.Text=_txtHelper.getText("btnDocCompress");
					actionToolBar.Add(compress);
				}
			}
			
			CToolBarButton doctestcli=new CToolBarButton(
												   (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"doctestcli32.ico",
																									_cfgConfig));
			doctestcli.Clicked+=new EventHandler(DocTestCli_Click);
			doctestcli.ToolTipText=_txtHelper.getText("tipDocClientTest");
			doctestcli.Text=_txtHelper.getText("btnDocClientTest");
			actionToolBar.Add(doctestcli);

			CToolBarButton doctestweb=new CToolBarButton(
												   (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"doctestweb32.ico",
																									_cfgConfig));
			doctestweb.Clicked+=new EventHandler(DocTestWeb_Click);
			doctestweb.ToolTipText=_txtHelper.getText("tipDocWebTest");
			doctestweb.Text=_txtHelper.getText("btnDocWebTest");
			actionToolBar.Add(doctestweb);
			
			CToolBarButton separator3=new CToolBarButton();
			separator3.Separator=true;
			actionToolBar.Add(separator3);
			
			CToolBarButton refresh=new CToolBarButton(
													(Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"refresh16.ico",
																									_cfgConfig),
													new EventHandler(refresh_ButtonClick));
			refresh.ToolTipText= _txtHelper.getText("tipRefreshScreen");
			actionToolBar.Add(refresh);
			
			CToolBarButton help=new CToolBarButton(
 												 (Icon)RessourceHelper.getResource(ResourceTypes.ICON,
																									"help16.ico",
																									_cfgConfig),
												 new EventHandler(HelpDoc));
			help.ToolTipText=_txtHelper.getText("tipHelp");
			actionToolBar.Add(help);
			
			// Stored in _actionToolBar for the base panel, just as the menu is stored in
			// _actionMenu.
			_actionToolBar=(CToolBarButton[])actionToolBar.ToArray(typeof(CToolBarButton));
		}				
		
		/// <summary>
		/// Indique le type de panel courrant qui decrit le contenu et les fonctionnalites
		/// </summary>
		/// <value>ScreenType</value>
		protected override DocumentationScreenType ScreenType
		{
			get
			{
				if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
				// The screen type is fixed; this panel always reports DOCUMENTATION.
				return DocumentationScreenType.DOCUMENTATION;
			}
		}		
        
        /// <summary>
        /// This method load the documentation on the server
        /// </summary>
        public override Boolean load()
		{
		    // Starts true and turns false only when no dictionary could be obtained; exceptions
		    // are reported to the user and not rethrown.
		    Boolean lReturn = true;
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            
		    // The editor receives a delegate to the controller's GetDatatypeForParamDoc and so
		    // asks the controller for each parameter's datatype.
		    adxComposant1.init( new ObdelixComposant.GetDatatypeDelegate( _documentationCtrl.GetDatatypeForParamDoc ), _cfgConfig );
		    // Title is the localized label, a space, then the servername node of the server XML.
		    adxComposant1.Title = _txtHelper.getText( "lblDocumentationSrvOn" ) + " " + _xmlDocServer.DocumentElement.SelectSingleNode( "./servername" ).InnerText;
		    // The icon depends on the server's install status, converted by ModuleCtrl before the
		    // icon lookup.
		    adxComposant1.Icon = ModuleCtrl.getComponentIco("DOC", "", 
                                                            ModuleCtrl.convertStatus(_xmlDocServer.DocumentElement.SelectSingleNode( "./module/component.doc.installstatus" ).InnerText ), 
                                                            _cfgConfig );
	        // A fresh load starts unmodified; edits made after this point set the flag again.
	        _bHasModif = false;

            try
			{
				// The controller derives the parameter dictionary from the server XML; a throw
				// leaves _xmlDict unchanged.
				_xmlDict = _documentationCtrl.getXmlValueFromComponent( _xmlDocServer );
			}
			catch (Exception e)
			{
				// The console's FastDialog alert is closed before the error message box is shown.
				_documentationScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show( _txtHelper.getText( "errLoadDocumentation" ) + "\r\n" + e.Message, 
                                 _txtHelper.getText("msgLoadDocumentation"), 
                                 MessageBoxButtons.OK, 
                                 MessageBoxIcon.Error );
			}

		    // Covers both a thrown exception and a controller that returned null.
		    if (_xmlDict == null)
			{					
				lReturn = false;
			}
            
            return lReturn;
		}		
		
		/// <summary>
		/// Loads the editor from the /repository node of _xmlDict; this depends on a prior load
		/// that returned true.
		/// </summary>
		public override void launch()
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			adxComposant1.chargeComponentFromXml(_xmlDict, "/repository");
		}
		
		/// <summary>
		/// Refresh does not reload values in place; it asks the controller to rebuild the whole
		/// result pane for this server.
		/// </summary>
		protected override void refresh_ButtonClick( object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			
			_documentationCtrl.loadDocumentationServerResultPane(_xmlDocServer);
		}
		
		/// <summary>
		/// Runs the "config" configurator only after a Yes confirmation and a successful
		/// ConfigVerifDoc check; declining either leaves everything untouched.
		/// </summary>
		protected virtual void ButtonConfigure_Click( object sender, EventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
			
			if ( MessageBox.Show( _txtHelper.getText( "msgConfirmConfig" ),
			                      _txtHelper.getText( "titConfirmAsk" ),
			                      MessageBoxButtons.YesNo,
			                      MessageBoxIcon.Question ) == DialogResult.Yes )
			{
				if ( ConfigVerifDoc() )
				{
					// The XML passed in is a snapshot of the editor values at this moment,
					// including unsaved edits.
					DocConfigurator myDocConfig = new DocConfigurator( getUpdatedDocumentation(), "config", null, _documentationCtrl, _cfgConfig );
					AdxFrmProgress  myFrmProgress = new AdxFrmProgress( myDocConfig, _cfgConfig );
					// ShowDialog blocks until the progress form closes, so the trace and reload
					// below see the finished run.
					myFrmProgress.ShowDialog();
					
					// The trace is appended only when _traceHelper is a different object from
					// Config.GLOBALTRACE; this is a reference comparison, not a comparison of
					// contents.
					if (!object.ReferenceEquals( Config.GLOBALTRACE, _traceHelper ))
					{
						_traceHelper.info("------------------------------------------------------------------\r\n" + myFrmProgress.StrTrace);
					}
                    // Reloads the server in the scope pane, clears the modified flag, then
                    // rebuilds this pane through refresh.
                    _documentationScopePane.loadDocumentationServer(_xmlDocServer);
					_bHasModif = false;

                    // Reload the screen
                    refresh_ButtonClick(null, null);
				}
			}
		}

	    /// <summary>
	    /// Shared by both branches of ButtonUnConfigure_Click; same sequence as configure but in
	    /// "unconfig" mode and without the access-path check.
	    /// </summary>
	    protected virtual void unconfigure()
	    {
	        if ( MessageBox.Show( _txtHelper.getText( "msgConfirmUnConfig" ),
	                              _txtHelper.getText( "titConfirmAsk" ),
	                              MessageBoxButtons.YesNo,
	                              MessageBoxIcon.Question ) == DialogResult.Yes )
	        {
	            DocConfigurator myDocConfig = new DocConfigurator( getUpdatedDocumentation(), "unconfig", null, _documentationCtrl, _cfgConfig );
	            AdxFrmProgress  myFrmProgress = new AdxFrmProgress( myDocConfig, _cfgConfig );
	            myFrmProgress.ShowDialog();
					
	            if (!object.ReferenceEquals( Config.GLOBALTRACE, _traceHelper ))
	            {
	                _traceHelper.info("------------------------------------------------------------------\r\n" + myFrmProgress.StrTrace);
	            }
	            _documentationScopePane.loadDocumentationServer(_xmlDocServer);
	            _bHasModif = false;
				
	            // Reload the screen
	            refresh_ButtonClick(null, null);
	        }
	    }
	    
		protected virtual void ButtonUnConfigure_Click( object sender, EventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
			
		    // Forced unconfiguration skips the publication check; it is on only when the module
		    // parameter key exists and its value lower-cased is exactly "true".
		    bool lbForceDeconfig = false;
		    
		    if ( _cfgConfig.containsKey(
		                                _cfgConfig.getModuleParameter( DocumentationCST.CST_MODULE_DOC_FORCERESET_ENABLED_KEY ) )
                 && _cfgConfig.getValue(
		                                _cfgConfig.getModuleParameter( DocumentationCST.CST_MODULE_DOC_FORCERESET_ENABLED_KEY ) ).ToLower() == "true" )
		    {
		        lbForceDeconfig = true;
		    }
		    
			// Acts only when the install status is "active", ignoring case; any other status
			// returns silently with no message.
			if ( _xmlDocServer.DocumentElement.SelectSingleNode( "./module/component.doc.installstatus" ).InnerText.ToLower() != "active" )
			    return;
			
			if (lbForceDeconfig)
			{
				unconfigure();
			}
			else
			{
				// Any outstanding publication blocks unconfiguration with an error box.
				// DocStillPublish also returns true when it cannot check, so connection or read
				// failures block it too.
				if ( DocStillPublish() )
				{
					MessageBox.Show( _txtHelper.getText( "errDocStillPubs" ),
					                 _txtHelper.getText( "titConfAbort" ),
					                 MessageBoxButtons.OK,
					                 MessageBoxIcon.Error );
				}
				else
				{
				    unconfigure();
				}
			}
		}
		
	    /// <summary>
	    /// Compress checks the editor's current doc.files.bexpanded value, not the server XML; if
	    /// the user has edited it to anything but "true", only an information box is shown.
	    /// </summary>
	    protected virtual void ButtonCompress_Click( object sender, EventArgs e)
        {
            if ( log.IsInfoEnabled ) log.Info(MethodBase.GetCurrentMethod().Name);
            if ( adxComposant1.getValue( "doc.files.bexpanded" ).ToLower() == "true" )
            {
                DocConfigurator myDocConfig        = new DocConfigurator( getUpdatedDocumentation(), "compress", null, _documentationCtrl, _cfgConfig );
                AdxFrmProgress  myFrmProgress      = new AdxFrmProgress( myDocConfig, _cfgConfig );
                // Gives the progress form an operation-specific title; configure and unconfigure
                // keep the form's own title.
                myFrmProgress.StrTitre             = _txtHelper.getText( "titDocCompress" );
                
                myFrmProgress.ShowDialog();
                                    
                if (!object.ReferenceEquals( Config.GLOBALTRACE, _traceHelper ))
                {
                    _traceHelper.info("------------------------------------------------------------------\r\n" + myFrmProgress.StrTrace);
                }
                _documentationScopePane.loadDocumentationServer(_xmlDocServer);
                _bHasModif = false;
                
                // Reload the screen
                refresh_ButtonClick(null, null);
            }
            else
            {
                MessageBox.Show( _txtHelper.getText( "msgDocNotExpanded" ),
                                 _txtHelper.getText( "titDocCompress" ),
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Information );
            }
        }

	    /// <summary>
	    /// Expand runs with no confirmation and no state check; the menu and toolbar offer it only
	    /// for platforms other than ConfigCST.CST_UNIX.
	    /// </summary>
	    protected virtual void ButtonExpand_Click( object sender, EventArgs e )
        {
            if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
            DocConfigurator myDocConfig        = new DocConfigurator( getUpdatedDocumentation(), "expand", null, _documentationCtrl, _cfgConfig );
            AdxFrmProgress  myFrmProgress      = new AdxFrmProgress( myDocConfig, _cfgConfig );
            myFrmProgress.StrTitre             = _txtHelper.getText( "titDocExpand" );
            
            myFrmProgress.ShowDialog();

            if (!object.ReferenceEquals( Config.GLOBALTRACE, _traceHelper ))
            {
                _traceHelper.info("------------------------------------------------------------------\r\n" + myFrmProgress.StrTrace);
            }
            _documentationScopePane.loadDocumentationServer(_xmlDocServer);
            _bHasModif = false;
 
            // Reload the screen
            refresh_ButtonClick(null, null);
        }
	    
		/// <summary>
		/// Opens the documentation through its access path, after the user picks a language from
		/// those listed in doc.files.language.
		/// </summary>
		protected virtual void DocTestCli_Click( object sender, EventArgs e )
		{
			if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
			
			string lstrUse        = adxComposant1.getValue( "doc.files.clientuse" );
			string lstrAccessPath = adxComposant1.getValue( "doc.files.accesspath" );
            string lstrLanguage   = adxComposant1.getValue( "doc.files.language" );
            string lstrChmFile    = adxComposant1.getValue( "doc.files.chm" );

            // Si non vide
			if ( lstrAccessPath != null && lstrAccessPath.Trim() != "" )
			{
				// The language value is split on ';', so "a;b" offers two choices, and the chosen
				// value becomes a path segment below.
				FrmLangAsk myFrmLangAsk = new FrmLangAsk( lstrLanguage.Split(';'), _cfgConfig );
				if ( myFrmLangAsk.ShowDialog() == DialogResult.OK )
				{
					string lstrLangPath    = myFrmLangAsk.getValue();
					ProcessStartInfo myPsi = new ProcessStartInfo();
					myPsi.ErrorDialog      = false;
					// This default is overwritten in both branches below.
					myPsi.FileName         = "IEXPLORE.EXE";
					
					// For "html", Internet Explorer opens accesspath/lang/index.htm. For any other
					// value, Explorer opens accesspath\lang\chm, so "\\s\doc", "a" and "x.chm"
					// give "\\s\doc\a\x.chm".
					if ( lstrUse == "html" )
					{
						myPsi.FileName  = "IEXPLORE.EXE";
						myPsi.Arguments = lstrAccessPath + "/" + lstrLangPath + "/" + "index.htm";
					}
					else
					{
						myPsi.FileName  = "EXPLORER.EXE";
						myPsi.Arguments = lstrAccessPath + "\\" + lstrLangPath + "\\" + lstrChmFile;
					}
					// With ErrorDialog false, a failed start surfaces as an exception from
					// Process.Start rather than a system dialog.
					myPsi.UseShellExecute = true;
					myPsi.WindowStyle     = ProcessWindowStyle.Normal;
					Process.Start( myPsi );
				}
			}
			else
			{
				MessageBox.Show( _txtHelper.getText( "errPathDocTest" ),
				                 _txtHelper.getText( "titTestAbort" ),
				                 MessageBoxButtons.OK,
				                 MessageBoxIcon.Warning );
			}
		}
	    
		
		/// <summary>
		/// Same flow as DocTestCli_Click, but built from the client web URL, always opened in
		/// Internet Explorer, and always joined with '/', for index.htm or the chm file alike.
		/// </summary>
		protected virtual void DocTestWeb_Click( object sender, EventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
			
			string lstrUse    = adxComposant1.getValue( "doc.files.clientuse" );
			string lstrWebUrl = adxComposant1.getValue( "doc.files.clientwebaccessurl" );
            string lstrLanguage    = adxComposant1.getValue( "doc.files.language" );
            string lstrChmFile    = adxComposant1.getValue( "doc.files.chm" );
            
            // Si non vide
			if ( lstrWebUrl != null && lstrWebUrl.Trim() != "" )
			{
				FrmLangAsk myFrmLangAsk = new FrmLangAsk( lstrLanguage.Split( ';' ), _cfgConfig );
				if ( myFrmLangAsk.ShowDialog() == DialogResult.OK )
				{
					string lstrLangPath    = myFrmLangAsk.getValue();
					ProcessStartInfo myPsi = new ProcessStartInfo();
					myPsi.ErrorDialog      = false;
					myPsi.FileName         = "IEXPLORE.EXE";
					
					if ( lstrUse == "html" )
					{
						myPsi.Arguments = lstrWebUrl + "/" + lstrLangPath + "/" + "index.htm";
					}
					else
					{
						myPsi.Arguments = lstrWebUrl + "/" + lstrLangPath + "/" + lstrChmFile;
					}
					myPsi.UseShellExecute = true;
					myPsi.WindowStyle     = ProcessWindowStyle.Normal;
					Process.Start( myPsi );
				}
			}
			else
			{
				MessageBox.Show( _txtHelper.getText( "errPathDocTest" ),
				                 _txtHelper.getText( "titTestAbort" ),
				                 MessageBoxButtons.OK,
				                 MessageBoxIcon.Warning );
			}
		}
		
        /// <summary>
        /// To control if actions can be done
        /// </summary>
	    protected virtual bool ConfigVerifDoc()
	    {
	        if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
	        // Only the access path is checked; configure is the only caller, so unconfigure,
	        // expand and compress proceed without it.
	        string lstrAccessPath = adxComposant1.getValue( "doc.files.accesspath" );
	        
	        // A null, empty or whitespace-only path shows an error and returns false, which stops
	        // configuration.
	        if ( lstrAccessPath == null || lstrAccessPath.Trim() == "" )
	        {
	            MessageBox.Show( _txtHelper.getText( "errPathDoc" ),
	                             _txtHelper.getText( "titConfAbort" ),
	                             MessageBoxButtons.OK,
	                             MessageBoxIcon.Error );
	            return false;
	        }
	        return true;
	    }

	    protected virtual bool DocStillPublish()
		{
			if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
			// Starts true, so every failure path (server not loaded, connection refused, read or
			// parse error) reports the documentation as still published and blocks
			// unconfiguration.
			bool lbPublish             = true;
			// The server object is looked up by the servername text of the server XML.
			Serveur myServeur          = ServeurProvider.getServeur( _xmlDocServer.DocumentElement.SelectSingleNode( "./servername" ).InnerText, _cfgConfig );
			if ( _documentationCtrl.chargeServeur( myServeur, _cfgConfig ) )
			{
				string  lstrReturn;
				SadFsq mySadFsq = new SadFsq( myServeur, _cfgConfig );
				// connect returns a response string; anything other than
				// AdxServeur.CST_RESPONSE_OK is shown to the user together with that text.
				lstrReturn = mySadFsq.connect();
				if ( lstrReturn != AdxServeur.CST_RESPONSE_OK )
				{
					_documentationScopePane.Console.StatusText = _txtHelper.getText( "errConnectEchec" );
					MessageBox.Show( _txtHelper.getText( "errConnectEchec" ) + "\r\n" + lstrReturn,
					                 _txtHelper.getText( "errConnectEchec" ),
					                 MessageBoxButtons.OK,
					                 MessageBoxIcon.Error );
				}
				else
				{
					// The publication file path is component.doc.path, then the separator for the
					// remote platform reported by the connection, then
					// DocumentationCtrl.CST_PUBLISH_FILENAME.
					string lstrPathFile = _xmlDocServer.DocumentElement.SelectSingleNode( "./module/component.doc.path" ).InnerText;
					if ( mySadFsq.PlateForm == ConfigCST.CST_UNIX )
					{
						lstrPathFile += ConfigCST.CST_UNIX_SEP;
					}
					else
					{
						lstrPathFile += ConfigCST.CST_WIN32_SEP;
					}
                    lstrPathFile += DocumentationCtrl.CST_PUBLISH_FILENAME;
                    
					// A missing publication file means nothing is published, so the result becomes
					// false.
					if ( mySadFsq.isFileExist( lstrPathFile ) == AdxServeur.CST_RESPONSE_OK )
					{
						byte[] lData  = null;
						// Reads the whole file into lData; a non-OK response is shown to the user.
						lstrReturn    = mySadFsq.getFile( lstrPathFile, out lData );
						if ( lstrReturn != AdxServeur.CST_RESPONSE_OK )
						{
							_documentationScopePane.Console.StatusText = _txtHelper.getText( "errVerifDocPubs" );
							MessageBox.Show( _txtHelper.getText( "errVerifDocPubs" ) + "\r\n" + lstrReturn,
							                 _txtHelper.getText( "titConfAbort" ),
							                 MessageBoxButtons.OK,
							                 MessageBoxIcon.Error );
						}

						try
						{
							// The bytes are read as text through a StreamReader and parsed with
							// LoadXml.
							XmlDocument myXmlDictionary = new XmlDocument();
							MemoryStream myMs           = new MemoryStream( lData );
							StreamReader mySR           = new StreamReader( myMs );
							myXmlDictionary.LoadXml( mySR.ReadToEnd() );
							mySR.Close();
							
							//check if there is any publications
							XmlNodeList myNlSolution = myXmlDictionary.SelectNodes( "/solutions/solution" );
							if ( myNlSolution.Count == 0 )
							{
								lbPublish = false;
							}
						}
						catch ( Exception e)
						{
							_documentationScopePane.Console.StatusText = _txtHelper.getText( "errVerifDocPubs" );
							MessageBox.Show( _txtHelper.getText( "errVerifDocPubs" ) + "\r\n" + e.Message,
							                 _txtHelper.getText( "titConfAbort" ),
							                 MessageBoxButtons.OK,
							                 MessageBoxIcon.Error );
						}
					}
					else
					{
						lbPublish = false;
					}
					// The connection is closed only on the connected branch, after the file check
					// is done.
					mySadFsq.close();
				}
			}
			return lbPublish;
		}
		
        
		protected virtual void AdxComposant_ValueChanged( object sender, PropertyChangedEventArgs e)
		{
			if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
			// Only sets the flag; configure, unconfigure, expand, compress and load clear it.
			_bHasModif                           = true;
		}
				
		protected virtual XmlDocument getUpdatedDocumentation()
		{
			if ( log.IsInfoEnabled ) log.Info( MethodBase.GetCurrentMethod().Name );
			// Builds a fresh document rooted at <module>, which is the input every DocConfigurator
			// run receives.
			XmlDocument    myDoc = new XmlDocument();
			myDoc.LoadXml("<module/>"); 
			XmlNode myRootNode   = myDoc.DocumentElement;

			//copy attribute of noticemodule
			foreach (XmlAttribute myAtt in _xmlDocServer.DocumentElement.SelectSingleNode("./module").Attributes )
			{
				// Attributes are recreated by name in the new document, because nodes owned by one
				// XmlDocument cannot be appended to another.
				XmlAttribute a=myDoc.CreateAttribute(myAtt.Name);
				a.InnerText=myAtt.InnerText;
				myRootNode.Attributes.Append(a);
			}
			
			//build model xml
			string[] myParams=adxComposant1.getParamsName();
			// Adds one child per editor parameter, named after the parameter and holding its
			// current value, so doc.files.chm with "x.chm" becomes
			// <doc.files.chm>x.chm</doc.files.chm>. Each name must be a valid XML element name for
			// CreateElement.
			foreach (string lstrParam in myParams)
			{
				XmlNode myparam=myDoc.CreateElement(lstrParam);
				myparam.InnerText=adxComposant1.getValue( lstrParam );
				myRootNode.AppendChild(myparam);
			}
			return myDoc;
		}
		
		public void HelpDoc(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// The help resource is looked up through RessourceHelper; a null result shows nothing.
			HelpObject loWindowsHelp           = (HelpObject) RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig );
			if (loWindowsHelp!=null)
			{
			    // A new Button is passed as the first argument, together with the server
			    // documentation topic inside the chm.
			    loWindowsHelp.ShowHelpTopic( new Button(), "CONSOLE/SRVDOC.htm" );
			}
		}
		#endregion
				
	}
}
