/*
 * Lists a solution's folders in a panel and runs folder jobs on them: import, import from another
 * solution, duplication, export, and password change. load builds a WizardFrameFoldList inside
 * panel2 and fails unless the application, database and main runtime components are all ACTIVE.
 * launch then fetches the folder XML into _xmlDoc and passes it to that list. Each action handler
 * needs _xmlDoc set and the three components ACTIVE; it gathers input through dialogs, builds
 * argument arrays and configurators, and runs them in an AdxFrmProgress dialog. It then copies
 * that dialog's trace to the panel's trace helper and refreshes the solution.
 */
#region Import

using System;
using System.Collections;
using System.Drawing;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;
using log4net;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Solution.Configurators;
using BeldeLix.Console.Solution.Forms;
using BeldeLix.Console.Solution.Forms.Components;

#endregion

namespace BeldeLix.Console.Solution.ResultPanes
{
	/// <summary>
	/// Folder screen of a solution; the dialogs, server calls and shared helpers (_txtHelper,
	/// _solutionCtrl, _adxSolution, _cfgConfig, _traceHelper) come from SolutionPanelBase.
	/// </summary>
	public class SolutionFoldersPanel : SolutionPanelBase
	{
		/// <summary>
		/// One log4net logger per declaring type; every method below logs its own name at Info
		/// level before doing anything else.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);

		#region Members

		/// <summary>
		/// Folder list returned by the controller in launch. It is reset to null in load, so every
		/// action handler refuses to run, with the errLoadFolders message, until launch has filled
		/// it again. The distant-folder wizard also reads this document.
		/// </summary>
		private XmlDocument _xmlDoc = null;
		/// <summary>
		/// Folder list control, created anew in each load; the duplicate, export and password
		/// handlers read the user's choice from SelectedFolder and SelectedFolderHisto.
		/// </summary>
		private WizardFrameFoldList wizard1;

		#endregion

		#region constructeur 
		/// <summary>
		/// The base constructor stores the module, solution and configuration first, so _txtHelper
		/// and _cfgConfig are ready for the localized label and icon set below.
		/// </summary>
		public SolutionFoldersPanel(ModuleSolution pmodSolution, IAdxSolution padxSol, Config pConfig):base(pmodSolution,padxSol, pConfig)
		{
			// Must run before the label and icon are set, since it adjusts panel1 and panel2,
			// which are inherited from SolutionPanelBase together with label3 and icoSol.
			InitializeComponent();
			label3.Text = _txtHelper.getText("tbcFolders");
			// The resource is cast to Icon and turned into a Bitmap for the picture box, so a
			// missing resource or one that is not an Icon fails here, during construction.
			this.icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "folders32.ico", _cfgConfig)).ToBitmap();
		}

		#region InitializeComponent
		/// <summary>
		/// Suspends layout on both panels and on the panel itself, sets panel2 to scroll with a
		/// sunken border and 3-pixel padding, then resumes all three without forcing a layout pass.
		/// </summary>
		private void InitializeComponent()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			this.panel1.SuspendLayout();
					this.panel2.SuspendLayout();
					this.SuspendLayout();
					// panel2
			this.panel2.AutoScroll = true;
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panel2.DockPadding.All = 3;
							// SolutionFoldersPanel
			this.Name = "SolutionFoldersPanel";
				this.panel1.ResumeLayout(false);
				this.panel2.ResumeLayout(false);
				this.ResumeLayout(false);
			
		}
		#endregion

		#endregion

		#region SolutionPanelBase overrides

		/// <summary>
		/// Second step of showing the screen: it relies on load having created wizard1, otherwise
		/// the call that fills the list has no control to reach. Storing the document in _xmlDoc is
		/// what unlocks the action handlers.
		/// </summary>
		public override void launch()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			// The controller reads the solution's folder list from the administration side and
			// returns it as XML; the same document is kept for the distant-folder wizard.
			_xmlDoc = _solutionCtrl.ChargeFoldersListFromAdxAdmin(this._adxSolution, this._cfgConfig);
			this.wizard1.LoadFolderList(_xmlDoc);
		}

		#region load
		/// <summary>
		/// First step of showing the screen; returns false when the solution is not fully
		/// configured, and true otherwise.
		/// </summary>
		public override bool load()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			// Clears the previous folder list so handlers stay locked until launch supplies a
			// fresh one.
			_xmlDoc = null;

			this.panel2.SuspendLayout();
			// Removes the previous list control so repeated loads replace it instead of stacking a
			// second one in panel2.
			this.panel2.Controls.Clear();

			// The new list shares the solution controller and configuration with this panel; Dock
			// Fill makes it take the whole scrolling panel2.
			this.wizard1 = new WizardFrameFoldList(_solutionCtrl,_cfgConfig);
			this.wizard1.Dock = DockStyle.Fill;
			this.panel2.Controls.Add(this.wizard1);
			
			// ResumeLayout(true) forces an immediate layout so the freshly docked control is sized
			// at once.
			this.panel2.ResumeLayout(true);

			// The list control is already in place when this check runs, so an unconfigured
			// solution still shows an empty list next to the stop message. All three components
			// must be ACTIVE; any single one in another state is enough to refuse.
			if (_adxSolution.ComponentApplication.Status != CAdxComponentStatus.ACTIVE || _adxSolution.ComponentDatabase.Status != CAdxComponentStatus.ACTIVE || _adxSolution.ComponentRuntimeMain.Status != CAdxComponentStatus.ACTIVE)
			{
				MessageBox.Show(this._txtHelper.getText("msgSolutionNeedConfig"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
				return false;
			}
			return true;
		}
		#endregion
		#region ActionMenu
		/// <summary>
		/// Builds the context action entries, each with a localized label, a 16-pixel icon
		/// (folders32.ico for duplication) and a click handler; help and refresh take their handler
		/// through the constructor instead of the Clicked event.
		/// </summary>
		protected override void constructActionMenu()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			//ajout	  
			CMenuEntry _actionMenuImp = new CMenuEntry(this._txtHelper.getText("btnImport"), 
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "importfld16.ico", _cfgConfig));
			// Import and the matching toolbar button share btFolder_Click, so both paths run the
			// same checks and dialogs.
			_actionMenuImp.Clicked+=new EventHandler(this.btFolder_Click);
			
			CMenuEntry _actionMenuExport = new CMenuEntry(this._txtHelper.getText("btnExportFld"),
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exportfld16.ico", _cfgConfig));
			_actionMenuExport.Clicked+=new EventHandler(this.btExport_Click);

			CMenuEntry _actionMenuFolderDup = new CMenuEntry(this._txtHelper.getText("btnDupliFld"),
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "folders32.ico", _cfgConfig));
			_actionMenuFolderDup.Clicked+=new EventHandler(this.btDupFolder_Click);

			CMenuEntry _actionMenuWorldDup = new CMenuEntry(this._txtHelper.getText("btnImpDistFld"),
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig));
			_actionMenuWorldDup.Clicked+=new EventHandler(this.btWorldFolder_Click);

			CMenuEntry _actionMenuPassword = new CMenuEntry(this._txtHelper.getText("btnPassFld"),
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fldpass16.ico", _cfgConfig));
			_actionMenuPassword.Clicked+=new EventHandler(this.btPwd_Click);
		
			//refresh
			CMenuEntry _actionMenuSeparator  = new CMenuEntry();
			// A separator entry carries no text, icon or handler; only its Separator flag is set.
			_actionMenuSeparator.Separator = true;
			CMenuEntry _actionMenuHelp = new CMenuEntry(this._txtHelper.getText("btnHelp"), 
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig),
				new EventHandler(this.HelpSolution));

			CMenuEntry _actionMenuRefresh = new CMenuEntry(this._txtHelper.getText("btnRefresh"),
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
				new EventHandler(this.refresh_ButtonClick));
		
			// Only the entries placed in this array end up in _actionMenu; the separator sits
			// between the import actions and refresh/help.
			this._actionMenu = new CMenuEntry[]
		   {_actionMenuImp,_actionMenuWorldDup,_actionMenuSeparator,_actionMenuRefresh,_actionMenuHelp};
		}
		#endregion

		#region contructActionToolBar
		/// <summary>
		/// Builds the toolbar: each action button gets an icon, a localized tooltip and caption,
		/// and the same handler as its menu counterpart; refresh and help get only an icon and
		/// tooltip.
		/// </summary>
		protected override void contructActionToolBar()
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}

			//ajout appel
			CToolBarButton _tbtnAddImp = new CToolBarButton(
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "importfld16.ico", _cfgConfig));
			_tbtnAddImp.ToolTipText = this._txtHelper.getText("lblImportFld");
			_tbtnAddImp.Text = this._txtHelper.getText("btnImportFld");
			_tbtnAddImp.Clicked +=new EventHandler(this.btFolder_Click);
			
			CToolBarButton _tbtnAddExport = new CToolBarButton(
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exportfld16.ico", _cfgConfig));
			_tbtnAddExport.ToolTipText = this._txtHelper.getText("lblExportFld");
			_tbtnAddExport.Text = this._txtHelper.getText("btnExportFld");
			_tbtnAddExport.Clicked +=new EventHandler(this.btExport_Click);

			CToolBarButton _tbtnAddFldDup = new CToolBarButton(
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "folders32.ico", _cfgConfig));
			_tbtnAddFldDup.ToolTipText = this._txtHelper.getText("lblDupliFld");
			_tbtnAddFldDup.Text = this._txtHelper.getText("btnDupliFld");
			_tbtnAddFldDup.Clicked +=new EventHandler(this.btDupFolder_Click);

			CToolBarButton _tbtnAddFldWorldDup = new CToolBarButton(
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig));
			_tbtnAddFldWorldDup.ToolTipText = this._txtHelper.getText("lblImpWFld");
			_tbtnAddFldWorldDup.Text = this._txtHelper.getText("btnImpDistFld");
			_tbtnAddFldWorldDup.Clicked +=new EventHandler(this.btWorldFolder_Click);

			CToolBarButton _tbtnAddFldPassword = new CToolBarButton(
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fldpass16.ico", _cfgConfig));
			_tbtnAddFldPassword.ToolTipText = this._txtHelper.getText("lblPassFld");
			_tbtnAddFldPassword.Text = this._txtHelper.getText("btnPassFld");
			_tbtnAddFldPassword.Clicked +=new EventHandler(this.btPwd_Click);

			// Two separate separator objects are needed because each one occupies its own position
			// in the toolbar array.
			CToolBarButton _tbtnSeparator1 = new CToolBarButton();
			_tbtnSeparator1.Separator = true;

			CToolBarButton _tbtnSeparator2 = new CToolBarButton();
			_tbtnSeparator2.Separator = true;

			CToolBarButton _tbtnRefresh = new CToolBarButton(
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
				new EventHandler(refresh_ButtonClick));
			_tbtnRefresh.ToolTipText =this._txtHelper.getText("tipRefreshScreen");
		
			CToolBarButton _tbtnHelp = new CToolBarButton(
				(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig),
				new EventHandler(HelpSolution));
			_tbtnHelp.ToolTipText = this._txtHelper.getText("tipHelp");

			// Order sets the layout: import, export, duplicate and distant import, a separator,
			// password, a second separator, then refresh and help.
			this._actionToolBar = new CToolBarButton[]
		   {_tbtnAddImp, _tbtnAddExport, _tbtnAddFldDup, _tbtnAddFldWorldDup,_tbtnSeparator1,_tbtnAddFldPassword,_tbtnSeparator2,_tbtnRefresh, _tbtnHelp};
		}
		#endregion

		/// <summary>
		/// Tells the base class this panel is the FOLDERS screen.
		/// </summary>
		protected override SolutionScreenType ScreenType
		{
			get { return SolutionScreenType.FOLDERS; }
		}

		#endregion

		#region Actions

		#region btFolder_Click

		/// <summary>
		/// Imports folders from files: checks the folder list and component states, asks for
		/// details in Frm_ImpFold, and builds one argument array for the main folder. When a
		/// history folder is given, it builds a second array for it, and AdxFrmProgress runs both
		/// services.
		/// </summary>
		protected virtual void btFolder_Click(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}

			// A null _xmlDoc means launch has not run since the last load, so the stop message
			// asks the user to load folders first.
			if (_xmlDoc != null)
			{
				// Component states are read again at click time, because they may have changed
				// since load checked them.
				if (_adxSolution.ComponentApplication.Status == CAdxComponentStatus.ACTIVE && _adxSolution.ComponentDatabase.Status == CAdxComponentStatus.ACTIVE && _adxSolution.ComponentRuntimeMain.Status == CAdxComponentStatus.ACTIVE)
				{
					Frm_ImpFold frmex = new Frm_ImpFold(this._adxSolution, _solutionCtrl, _scopePane.Console, this._cfgConfig);
					// Nothing is run unless the import form closes with OK; Cancel ends the
					// handler silently.
					if (frmex.ShowDialog()== DialogResult.OK)
					{
						ArrayList alParam = new ArrayList();
						// The database dictionary value must parse as a boolean ("true"/"false",
						// any case); when true, /M comes first in the argument list. bool.Parse
						// throws on a missing or other value.
						if (bool.Parse(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
						{	alParam.Add("/M");	}
						alParam.Add("/IMPFLD");
						if (frmex.BNoData) { alParam.Add("/NOSVGDATA"); }
						// /HISTO is added only for a non-empty history name, so both null and ""
						// count as no history folder.
						if (frmex.StrHisto!=null && frmex.StrHisto != "") { alParam.Add("/HISTO"); }
						// The flags are followed by positional values in a fixed order (folder,
						// save folder, V130 option, data size, index size, file group, user,
						// password, reference folder, copy folder, rename target, rename history,
						// and "false"). The service reads them by position, so the order must not
						// change.
						alParam.Add(frmex.StrFldImport);
						alParam.Add(frmex.StrFldSvg);
						alParam.Add(frmex.StrImpV130);
						alParam.Add(frmex.StrSizDat);
						alParam.Add(frmex.StrSizIdx);
						alParam.Add(frmex.StrSqlOtherFileGrp);
						alParam.Add(frmex.StrAdxUser);
						alParam.Add(frmex.StrAdxPwd);
						alParam.Add(frmex.StrDosRef);
						alParam.Add(frmex.StrDosCop);
						// variable pour renommage en fonction des cas
						alParam.Add(frmex.StrFldImport);
						alParam.Add(frmex.StrHisto);
						alParam.Add("false");

						// ToArray with typeof(string) returns an Array that has to be cast to
						// string[]; it works because every element added is a string or null.
						string[] saParam = (string[]) alParam.ToArray(typeof (string));
						
						// The service receives the solution, the XML of the application and main
						// runtime components, and the argument array; it is only built here and
						// runs inside the progress dialog.
						CompatModule.ZALTALIA.SrvApplication serviceApp =new CompatModule.ZALTALIA.SrvApplication(this._adxSolution, this._adxSolution.ComponentApplication.toXml(), this._adxSolution.ComponentRuntimeMain.toXml(),saParam,this._solutionCtrl,this._cfgConfig);
						
						AdxFrmProgress publish = null;

						// Same test as the /HISTO flag, so a history run exists exactly when the
						// main run announced one.
						if (frmex.StrHisto!=null && frmex.StrHisto != "")
						{
							ArrayList alParamHisto = new ArrayList();
							if (bool.Parse(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
							{	alParamHisto.Add("/M");	}
							alParamHisto.Add("/IMPFLD");
							if (frmex.BNoData)  { alParamHisto.Add("/NOSVGDATA");}
							// The history run uses the same layout as the main one, with /VIEW
							// added after the flags, the history folder as the folder argument,
							// and an empty rename-history slot.
							alParamHisto.Add("/VIEW");
							alParamHisto.Add(frmex.StrHisto);
							alParamHisto.Add(frmex.StrFldSvg);
							alParamHisto.Add(frmex.StrImpV130);
							alParamHisto.Add(frmex.StrSizDat);
							alParamHisto.Add(frmex.StrSizIdx);
							alParamHisto.Add(frmex.StrSqlOtherFileGrp);
							alParamHisto.Add(frmex.StrAdxUser);
							alParamHisto.Add(frmex.StrAdxPwd);
							alParamHisto.Add(frmex.StrDosRef);
							alParamHisto.Add(frmex.StrDosCop);
							alParamHisto.Add(frmex.StrFldImport);
							alParamHisto.Add("");
							alParamHisto.Add("false");

							string[] saParamHisto = (string[]) alParamHisto.ToArray(typeof (string));
							
							CompatModule.ZALTALIA.SrvApplication serviceAppHisto =new CompatModule.ZALTALIA.SrvApplication(this._adxSolution, this._adxSolution.ComponentApplication.toXml(), this._adxSolution.ComponentRuntimeMain.toXml(),saParamHisto,this._solutionCtrl,this._cfgConfig);

							// This constructor takes both the main service and the history service
							// in one dialog.
							publish = new AdxFrmProgress(serviceApp, serviceAppHisto, this._cfgConfig);
						}
						else
						{
							publish = new AdxFrmProgress(serviceApp, this._cfgConfig);
						}
						// The dialog title is set before ShowDialog so the progress window shows
						// it from the start.
						publish.StrTitre=this._txtHelper.getText("titImpDossiers");
						publish.ShowDialog();
						// The run's trace is copied with a separator line only when this panel has
						// its own trace helper; when it is the shared global one, nothing is
						// appended here.
						if (this._traceHelper != Config.GLOBALTRACE) 
						{
							this._traceHelper.info( "------------------------------------------------------------------\r\n" + publish.StrTrace);
						}
						// Refresh happens whenever the progress dialog closes, because its result
						// is not checked, so the list reflects whatever the run changed.
						this.refreshSolution();
					}
				}
				else
				{
					MessageBox.Show(this._txtHelper.getText("msgSolutionNeedConfig"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
				}
			}
			else
			{
					MessageBox.Show(this._txtHelper.getText("errLoadFolders"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}
		#endregion

		#region btWorldFolder_Click
		/// <summary>
		/// Imports a folder from another solution: DistantFolderWizard picks source and target. The
		/// handler builds a FolderConfigurator for extraction and transfer, a main import service
		/// and, when the source has a history folder, a history service. It then runs them together
		/// in one progress dialog.
		/// </summary>
		protected virtual void btWorldFolder_Click(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			if (_xmlDoc != null)
			{
				if (this._adxSolution.ComponentApplication.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentDatabase.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentRuntimeMain.Status == CAdxComponentStatus.ACTIVE)
				{
					// The wizard gets the current folder list document, so it depends on launch
					// having filled _xmlDoc.
					DistantFolderWizard wizard = new DistantFolderWizard(this._adxSolution,this._xmlDoc, this._solutionCtrl, this._cfgConfig);
					if (wizard.ShowDialog()==DialogResult.OK)
					{
						//log
						string logText = this._txtHelper.getText("titImpDossiers") + " " + wizard.FolderSrc + " " + this._txtHelper.getText("motIn") + " " +  this._adxSolution.Name;
						
						AdxFrmProgress publish = null;

						ArrayList alParamConfig = new ArrayList();

						string strFldSvg = wizard.FolderSVG;

						//SVG non spécifié
						if (strFldSvg == null || strFldSvg == "") 
						{
							// With no save folder given, a name is made from "SVG" plus the first
							// five digits of a random number; for example, Next() = 1234567890
							// gives "SVG12345".
							strFldSvg = "SVG" + Config.RANDOM_GENERATOR.Next().ToString().Substring(0,5);
						}

						string strSourceExport = wizard.FolderDest;
						// The destination name serves both as the export target and as the folder
						// argument and rename target of the import.
						string strSourceDestOption = wizard.FolderDest;

						// The history name for the destination is "H" plus the destination, cut to
						// 10 characters; for example, "FOLDERABCDE" gives "HFOLDERABCDE" (12
						// characters) and then "HFOLDERABC".
						string strSourceHisto = "H" + wizard.FolderDest;
						if(strSourceHisto.Length > 10)
						{
							strSourceHisto = strSourceHisto.Substring(0,10);
						}

						// The history target is the derived "H" name only when the destination
						// differs from the source and the source has a history folder; otherwise
						// the source's own history name is kept. For example, source DEMO,
						// destination DEMO2 and history HDEMO give HDEMO2, while destination DEMO
						// keeps HDEMO.
						FolderConfigurator confExport = new FolderConfigurator(wizard.SolAdxSrc, wizard.SolAdxDest, FolderConfigurator.CST_EXTRACT_AND_TRANSFERT_CONFIG, wizard.UseDBImp, wizard.SVGNodata, wizard.FolderSrc, wizard.FolderHistoSrc, strSourceExport, (strSourceExport != wizard.FolderSrc && wizard.FolderHistoSrc != null) ? strSourceHisto : wizard.FolderHistoSrc, strFldSvg, this._cfgConfig);
						alParamConfig.Add(confExport);

						//exec

						//lignes de commandes pour le publish
						ArrayList alParam = new ArrayList();
						if (bool.Parse(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
						{	alParam.Add("/M");	}
						alParam.Add("/IMPFLD");
						// Unlike the manual import, the flags here come from the wizard, with
						// /USEDBIMP added when the wizard chose database import.
						if (wizard.SVGNodata) { alParam.Add("/NOSVGDATA"); }
						if (wizard.UseDBImp) { alParam.Add("/USEDBIMP"); }
						if (wizard.FolderHistoSrc!=null && wizard.FolderHistoSrc != "") { alParam.Add("/HISTO"); }
						alParam.Add(strSourceDestOption);
						alParam.Add(strFldSvg);
						// A literal "false" sits where the manual import passes its V130 option,
						// so later positions keep the same meaning for the service.
						alParam.Add("false");
						alParam.Add(wizard.StrSizDat);
						alParam.Add(wizard.StrSizIdx);
						alParam.Add(wizard.StrSqlOtherFileGrp);
						alParam.Add(wizard.StrAdxUser);
						alParam.Add(wizard.StrAdxPwd);
						alParam.Add(wizard.StrDosRef);
						alParam.Add(wizard.StrDosCop);
						//variable pour renommage en fonction des cas
						alParam.Add(strSourceDestOption);
						// The rename-history slot uses the same choice as the configurator above,
						// so the export and the import agree on the history folder's final name.
						alParam.Add((strSourceDestOption != wizard.FolderSrc && wizard.FolderHistoSrc != null) ? strSourceHisto : wizard.FolderHistoSrc);
						alParam.Add("false");

						string[] saParam = (string[]) alParam.ToArray(typeof (string));
						
						CompatModule.ZALTALIA.SrvApplication serviceApp = new CompatModule.ZALTALIA.SrvApplication(this._adxSolution, this._adxSolution.ComponentApplication.toXml(), this._adxSolution.ComponentRuntimeMain.toXml(),saParam,this._solutionCtrl,this._cfgConfig);

						// The history run is added only for a non-empty history source. The
						// earlier ternary tests only for null, so an empty history source reaches
						// the configurator and the rename slot as "".
						if (wizard.FolderHistoSrc!=null && wizard.FolderHistoSrc != "")
						{ 
							//lignes de commandes historiques
							ArrayList alParamHisto = new ArrayList();
							if (bool.Parse(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
							{	alParamHisto.Add("/M");	}
							alParamHisto.Add("/IMPFLD");
							if (wizard.SVGNodata) { alParamHisto.Add("/NOSVGDATA"); }
							if (wizard.UseDBImp) { alParamHisto.Add("/USEDBIMP"); }
							alParamHisto.Add("/VIEW");
							// The history import targets the same history name that the
							// configurator and the main run were given.
							alParamHisto.Add((strSourceDestOption != wizard.FolderSrc && wizard.FolderHistoSrc != null) ? strSourceHisto : wizard.FolderHistoSrc);
							alParamHisto.Add(strFldSvg);
							alParamHisto.Add("false");
							alParamHisto.Add(wizard.StrSizDat);
							alParamHisto.Add(wizard.StrSizIdx);
							alParamHisto.Add(wizard.StrSqlOtherFileGrp);
							alParamHisto.Add(wizard.StrAdxUser);
							alParamHisto.Add(wizard.StrAdxPwd);
							alParamHisto.Add(wizard.StrDosRef);
							alParamHisto.Add(wizard.StrDosCop);
							alParamHisto.Add(strSourceDestOption);
							alParamHisto.Add("");
							alParamHisto.Add("false");

							string[] saParamHisto = (string[]) alParamHisto.ToArray(typeof (string));
							
							CompatModule.ZALTALIA.SrvApplication serviceAppHisto = new CompatModule.ZALTALIA.SrvApplication(this._adxSolution, this._adxSolution.ComponentApplication.toXml(), this._adxSolution.ComponentRuntimeMain.toXml(),saParamHisto,this._solutionCtrl,this._cfgConfig);

							// Export-and-transfer, main import and history import are handed to
							// the progress dialog as one array, in that order.
							IAdxConfigurator[] alDoc =  new IAdxConfigurator[] {confExport, serviceApp, serviceAppHisto};  
							publish = new AdxFrmProgress(alDoc, this._cfgConfig);
						}
						else
						{
							// Without history, the two-argument constructor takes the configurator
							// and the main service.
							publish = new AdxFrmProgress(confExport, serviceApp, this._cfgConfig);
						}
						publish.StrTitre=this._txtHelper.getText("titImpDossiers");
						publish.ShowDialog();
						if (this._traceHelper != Config.GLOBALTRACE)
						{
							this._traceHelper.info( "------------------------------------------------------------------\r\n" + publish.StrTrace);
						}
						this.refreshSolution();
					}
				}
				else
				{
					MessageBox.Show(this._txtHelper.getText("msgSolutionNeedConfig"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
				}
			}
			else
			{
				MessageBox.Show(this._txtHelper.getText("errLoadFolders"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}
		#endregion
		#region btDupFolder_Click


		/// <summary>
		/// Duplicates the selected folder under a new name in the same solution. It checks that the
		/// new folder path on the application server can be chosen, decides the no-data and
		/// database-import options from the database type, confirms details in ImportWizard, and
		/// runs export-transfer plus import, with history when requested.
		/// </summary>
		protected virtual void btDupFolder_Click(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			if (_xmlDoc != null)
			{
				if (this._adxSolution.ComponentApplication.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentDatabase.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentRuntimeMain.Status == CAdxComponentStatus.ACTIVE)
				{
					// Duplication needs a selected folder; otherwise an information message asks
					// the user to choose one.
					if (wizard1.SelectedFolder != null)
					{
						string sourceDossierSrc = this.wizard1.SelectedFolder;
						string sourceDossierHisto = this.wizard1.SelectedFolderHisto;

						// These five folder names are refused as duplication sources, with the
						// errDupRootFolder message.
						if (sourceDossierSrc == "X3" || sourceDossierSrc == "GX" || sourceDossierSrc == "ABELX3" || sourceDossierSrc == "PAYE" || sourceDossierSrc == "PAIE")
						{
							MessageBox.Show( this._txtHelper.getText( "errDupRootFolder"), this._txtHelper.getText( "titVerifFolder") , MessageBoxButtons.OK, MessageBoxIcon.Stop);
							return;
						}

						// When the selected folder has a history folder, the user is asked whether
						// to include it; answering No clears it, and the rest of the method then
						// treats the copy as having no history.
						if (sourceDossierHisto != null && sourceDossierHisto != "" 
							&& MessageBox.Show(this._txtHelper.getText("msgWFoldStep4") + " - " + sourceDossierHisto, this._txtHelper.getText("titVerifFolder"),
							MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
						{
							sourceDossierHisto = null;
						}

						string strTitre = this._txtHelper.getText("lblNameFolder");
						string strInfo = this._txtHelper.getText("msgNameFolder");

						XmlDocument xmlConfig = new XmlDocument();
						// The dialog is described by a small parameter XML: empty label and info,
						// filled below with localized text under an element named after the
						// language.
						xmlConfig.LoadXml("<param id=\"folderName\"><label></label><info></info><value_current></value_current><value_init></value_init></param>");

						// The element name is the configured language value in lower case; for
						// example, a value "FR" gives a <fr> child under /param/label that holds
						// the title.
						XmlNode node = xmlConfig.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
						node.InnerText=strTitre;
						xmlConfig.SelectSingleNode("/param/label").AppendChild(node);
						
						XmlNode nodeInfo = xmlConfig.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
						nodeInfo.InnerText=strInfo;
						xmlConfig.SelectSingleNode("/param/info").AppendChild(nodeInfo);

						XmlDocument xmlDataType = new XmlDocument();
						// This datatype, applied by Frm_Saisie, sets the rules for the new folder
						// name (type A, format K:10X, characters [A-Z,0-9]).
						xmlDataType.LoadXml("<datatype id=\"folderName\"><type>A</type><format>K:10X</format><like>[A-Z,0-9]</like></datatype>");

						Frm_Saisie frmex = new Frm_Saisie(xmlConfig.DocumentElement,xmlDataType.DocumentElement, "FolderName", this._cfgConfig);
						if (frmex.ShowDialog()== DialogResult.OK)
						{
							// PARAM and APL are rejected as new folder names after trimming, even
							// when they satisfy the datatype.
							if (frmex.StrValue.Trim() == "PARAM" || frmex.StrValue.Trim() == "APL")
							{
								string strMsg = frmex.StrValue.Trim() + " : " + this._txtHelper.getText( "errFolderNameValid");
								MessageBox.Show(strMsg, this._txtHelper.getText("errIncorrectParam"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
								return;
							}

							// The server is the one named by the application component; if the
							// controller cannot load it, the handler ends with no further message
							// here.
							Serveur serv = ServeurProvider.getServeur(this._adxSolution.ComponentApplication.ServerName, this._cfgConfig);
							if(this._solutionCtrl.chargeServeur(serv, this._cfgConfig))
							{
								// A wait alert stays open during the connection and the existence
								// check, and it is closed on each path before any message box.
								this._solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._txtHelper.getText( "titVerifFolder"));

								//callback fsq
								SadFsq fsq = new SadFsq(serv, this._cfgConfig);
								string strStatus = fsq.connect();

								if (strStatus != AdxServeur.CST_RESPONSE_OK)
								{
									this._solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
									MessageBox.Show(this._txtHelper.getText("errCanConnect"), this._txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
									return;
								}

								//verif si dossier ds adxadmin
								string strFolder = this._adxSolution.ComponentApplication.Path + ((fsq.PlateForm == ConfigCST.CST_UNIX)?"/":"\\") + frmex.StrValue;

								strStatus = fsq.isFileExist(strFolder);
								this._solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();

								bool CanCreateFolder = false;

								// An OK status means the folder path exists. Either way the user
								// is asked Yes/No with a message naming the path; only Yes allows
								// the duplication to go on.
								if (strStatus == AdxServeur.CST_RESPONSE_OK)
								{
									string strTitleExist = this._txtHelper.getText("askFolderExist").Replace("$0",strFolder);
									if (MessageBox.Show(strTitleExist, this._txtHelper.getText("titVerifFolder"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
									{
										CanCreateFolder = true;
									}
									else
									{								
										CanCreateFolder = false;
									}
								}
								else
								{
									string strTitle = this._txtHelper.getText("askFolderNotExist").Replace("$0", strFolder);

									if (MessageBox.Show(strTitle, this._txtHelper.getText("titVerifFolder"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
									{
										CanCreateFolder = true;
									}
									else
									{								
										CanCreateFolder = false;
									}
								}

								bool nodata = false;
								bool usedbimp = false;


								// SQLSERVER, or another database whose dictionary gives version
								// "10" or "11", turns on both no-data and database import without
								// asking.
								if (this._adxSolution.ComponentDatabase.Type == "SQLSERVER")
								{
									//45 activtation par default
									nodata = true;
									usedbimp = true;
								}
								else
								{
									string strDbVer = this._adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver");

									if (strDbVer == "10" || strDbVer == "11")
									{
										nodata = true;
										usedbimp = true;
									}
								}
								// The no-data question, with No as the default button, comes only
								// when database import is off, and it is asked even if the folder
								// was declined above.
								if (!usedbimp)
								{
									if (MessageBox.Show(this._txtHelper.getText("askForOption") + "\r\n\r\n" + this._txtHelper.getText("lblSVGNoData2"), this._txtHelper.getText("titWFoldStep5"), MessageBoxButtons.YesNo, MessageBoxIcon.Question,MessageBoxDefaultButton.Button2) == DialogResult.Yes )
									{								
										nodata = true;
									}
								}
								
								if (CanCreateFolder)
								{
									
									//import
									ImportWizard wiz = new ImportWizard(this._adxSolution,this._solutionCtrl, this._cfgConfig);
									// The import wizard is pre-filled with the new folder name in
									// a disabled text box, so the target name cannot be changed
									// there.
									wiz.wizard1.checkBox9.Checked = true;
									wiz.wizard1.textBox9.Text = frmex.StrValue;
									wiz.wizard1.textBox9.Enabled = false;
							
									//save
									if (wiz.ShowDialog()== DialogResult.OK)
									{
										//log
										string logText = this._txtHelper.getText("titImpDossiers") + " " + frmex.StrValue + " " + this._txtHelper.getText("motIn") + " " +  this._adxSolution.Name;
										AdxFrmProgress publish = null;

										ArrayList alDoc = new ArrayList();

										// A fresh random save folder name, e.g. "SVG12345", built
										// the same way as in the distant import.
										string strFldSvg = "SVG" + Config.RANDOM_GENERATOR.Next().ToString().Substring(0,5);
										string strSourceExport = frmex.StrValue;
										string strSourceDestOption = frmex.StrValue;

										// History target: "H" plus the new name, cut to 10
										// characters, e.g. "NEWFOLD" gives "HNEWFOLD".
										string strSourceHisto = "H" + frmex.StrValue;
										if(strSourceHisto.Length > 10)
										{
											strSourceHisto = strSourceHisto.Substring(0,10);
										}

										// Source and target solution are the same solution; the
										// configurator gets the chosen source folder and its
										// history (null if declined), the new name, the derived
										// history name and the save folder.
										FolderConfigurator confExport = new FolderConfigurator(this._adxSolution, this._adxSolution, FolderConfigurator.CST_EXTRACT_AND_TRANSFERT_CONFIG, usedbimp, nodata, sourceDossierSrc, sourceDossierHisto, strSourceExport, strSourceHisto, strFldSvg, this._cfgConfig);
										
										alDoc.Add(confExport);

										//lignes de commandes pour le publish
										ArrayList alParamConfig = new ArrayList();
										if (bool.Parse(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
										{	alParamConfig.Add("/M");	}
										alParamConfig.Add("/IMPFLD");
										// /NOSVGDATA and /USEDBIMP are sent only together and only
										// when database import is on; a no-data choice made alone
										// reaches only the configurator.
										if (usedbimp) 
										{
											alParamConfig.Add("/NOSVGDATA");
											alParamConfig.Add("/USEDBIMP");
										}
										if (sourceDossierHisto != null && sourceDossierHisto != "") { alParamConfig.Add("/HISTO"); }
										alParamConfig.Add(strSourceDestOption);
										alParamConfig.Add(strFldSvg);
										alParamConfig.Add("false");
										alParamConfig.Add(wiz.StrSizDat);
										alParamConfig.Add(wiz.StrSizIdx);
										alParamConfig.Add(wiz.StrSqlOtherFileGrp);
										alParamConfig.Add(wiz.StrAdxUser);
										alParamConfig.Add(wiz.StrAdxPwd);
										alParamConfig.Add(wiz.StrDosRef);
										alParamConfig.Add(wiz.StrDosCop);
										//variable pour renommage en fonction des cas
										alParamConfig.Add(strSourceDestOption);
										// The rename-history slot holds the derived history name
										// only when a history source remains, and is empty
										// otherwise.
										alParamConfig.Add((sourceDossierHisto != null && sourceDossierHisto != "")?strSourceHisto:"");
										alParamConfig.Add("false");

										string[] saParamConfig = (string[]) alParamConfig.ToArray(typeof (string));
										
										CompatModule.ZALTALIA.SrvApplication serviceApp = new CompatModule.ZALTALIA.SrvApplication(this._adxSolution, this._adxSolution.ComponentApplication.toXml(), this._adxSolution.ComponentRuntimeMain.toXml(),saParamConfig,this._solutionCtrl,this._cfgConfig);

										// The history import is built only when a history source
										// remains after the user's choice.
										if (sourceDossierHisto != null && sourceDossierHisto != "")
										{ 
											//lignes de commandes historiques
											ArrayList alParamHisto = new ArrayList();
											if (bool.Parse(this._adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")))
											{	alParamHisto.Add("/M");	}
											alParamHisto.Add("/IMPFLD");
											if (usedbimp)
											{
												alParamHisto.Add("/NOSVGDATA");
												alParamHisto.Add("/USEDBIMP");
											}
											alParamHisto.Add("/VIEW");
											alParamHisto.Add(strSourceHisto);
											alParamHisto.Add(strFldSvg);
											alParamHisto.Add("false");
											alParamHisto.Add(wiz.StrSizDat);
											alParamHisto.Add(wiz.StrSizIdx);
											alParamHisto.Add(wiz.StrSqlOtherFileGrp);
											alParamHisto.Add(wiz.StrAdxUser);
											alParamHisto.Add(wiz.StrAdxPwd);
											alParamHisto.Add(wiz.StrDosRef);
											alParamHisto.Add(wiz.StrDosCop);
											alParamHisto.Add(strSourceDestOption);
											alParamHisto.Add("");
											alParamHisto.Add("false");

											string[] saParamHisto = (string[]) alParamHisto.ToArray(typeof (string));
											CompatModule.ZALTALIA.SrvApplication serviceAppHisto = new CompatModule.ZALTALIA.SrvApplication(this._adxSolution, this._adxSolution.ComponentApplication.toXml(), this._adxSolution.ComponentRuntimeMain.toXml(),saParamHisto,this._solutionCtrl, this._cfgConfig);

											// Export-transfer, main import and history import go
											// to the progress dialog in that order.
											IAdxConfigurator[] alConfig =  new IAdxConfigurator[] {confExport, serviceApp, serviceAppHisto};  
											publish = new AdxFrmProgress(alConfig, this._cfgConfig);
										}
										else
										{
											publish = new AdxFrmProgress(confExport, serviceApp, this._cfgConfig);
										}
										publish.StrTitre=this._txtHelper.getText("titImpDossiers");
										publish.ShowDialog();
										if (this._traceHelper != Config.GLOBALTRACE)
										{
											this._traceHelper.info( "------------------------------------------------------------------\r\n" + publish.StrTrace);
										}
										this.refreshSolution();
									}
								}
							}
						}
					}
					else
					{
							MessageBox.Show(this._txtHelper.getText("msgFolderChoice"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Information);
					}
				}
				else
				{
					MessageBox.Show(this._txtHelper.getText("msgSolutionNeedConfig"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
				}
			}
			else
			{
				MessageBox.Show(this._txtHelper.getText("errLoadFolders"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}
		#endregion

		#region btExport_Click

		/// <summary>
		/// Exports the selected folder into a save subfolder: asks for the subfolder name, checks
		/// its path on the server, asks about no-data, shows a summary for confirmation, and runs a
		/// FolderConfigurator in a progress dialog.
		/// </summary>
		protected virtual void btExport_Click(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			if (_xmlDoc != null)
			{
				if (this._adxSolution.ComponentApplication.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentDatabase.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentRuntimeMain.Status == CAdxComponentStatus.ACTIVE)
				{
					if (wizard1.SelectedFolder != null)
					{
						string strFolder = this.wizard1.SelectedFolder;

						//recup nom dossier de svg
						//folder name
						string strTitre = this._txtHelper.getText("lblSVGFolder");
						string strInfo = this._txtHelper.getText("msgSVGFolder");

						XmlDocument xmlConfig = new XmlDocument();
						// The save folder dialog starts with "SVG" as both current and initial
						// value.
						xmlConfig.LoadXml("<param id=\"svgfolder\"><label></label><info></info><value_current>SVG</value_current><value_init>SVG</value_init></param>");
 
						XmlNode node = xmlConfig.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
							node.InnerText=strTitre;
						xmlConfig.SelectSingleNode("/param/label").AppendChild(node);
						
						XmlNode nodeInfo = xmlConfig.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
							nodeInfo.InnerText=strInfo;
						xmlConfig.SelectSingleNode("/param/info").AppendChild(nodeInfo);

						XmlDocument xmlDataType = new XmlDocument();
						// Save folder names follow this datatype, applied by Frm_Saisie: format
						// K:8X, characters [a-z,A-Z,0-9].
						xmlDataType.LoadXml("<datatype id=\"svgfolder\"><type>A</type><format>K:8X</format><like>[a-z,A-Z,0-9]</like></datatype>");

						Frm_Saisie frmex = new Frm_Saisie(xmlConfig.DocumentElement,xmlDataType.DocumentElement, "SVGFolder", this._cfgConfig);
						if (frmex.ShowDialog()== DialogResult.OK)
						{
							//read serveur
							Serveur serv = ServeurProvider.getServeur(this._adxSolution.ComponentApplication.ServerName, this._cfgConfig);
							if(this._solutionCtrl.chargeServeur(serv, this._cfgConfig))
							{
								this._solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._txtHelper.getText( "titVerifFolder"));

								//callback fsq
								SadFsq fsq = new SadFsq(serv, this._cfgConfig);
								string strStatus = fsq.connect();

								if (strStatus != AdxServeur.CST_RESPONSE_OK)
								{
									this._solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
									MessageBox.Show(this._txtHelper.getText("errCanConnect"), this._txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
									return;
								}

								//verif si dossier ds adxadmin
								string strFolder2 = this._adxSolution.ComponentApplication.Path + ((fsq.PlateForm == ConfigCST.CST_UNIX)?"/":"\\") + strFolder + ((fsq.PlateForm == ConfigCST.CST_UNIX)?"/":"\\") + frmex.StrValue;

								strStatus = fsq.isFileExist(strFolder2);
								bool CanCreateFolder = false;

								this._solutionCtrl.ModuleSolution.ModuleScopePane.Console.FastDialog.closeAlert();

								// As in duplication, both the exists and the not-exists case ask
								// Yes/No naming the path, and only Yes lets the export continue.
								if (strStatus == AdxServeur.CST_RESPONSE_OK)
								{
									string strTitleExist = this._txtHelper.getText("askFolderExist").Replace("$0",strFolder2);
									if (MessageBox.Show(strTitleExist, this._txtHelper.getText("titVerifFolder"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
									{
										CanCreateFolder = true;
									}
									else
									{								
										CanCreateFolder = false;
									}
								}
								else
								{
									string strTitle = this._txtHelper.getText("askFolderNotExist").Replace("$0", strFolder2);

									if (MessageBox.Show(strTitle, this._txtHelper.getText("titVerifFolder"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
									{
										CanCreateFolder = true;
									}
									else
									{								
										CanCreateFolder = false;
									}
								}

								bool nodata = false;

								// The no-data question, with No as the default button, is asked
								// whether or not the folder was accepted.
								if (MessageBox.Show(this._txtHelper.getText("askForOption") + "\r\n\r\n" + this._txtHelper.getText("lblSVGNoData2"), this._txtHelper.getText("titWFoldStep5"), MessageBoxButtons.YesNo, MessageBoxIcon.Question,MessageBoxDefaultButton.Button2) == DialogResult.Yes )
								{								
									nodata = true;
								}
							
								if (CanCreateFolder)
								{
									// Summary shown for final confirmation: selected folder and
									// save folder, plus the no-data label when that option was
									// chosen.
									string logText = this._txtHelper.getText("msgConfirmConfig") + "\r\n" 
										+ this._txtHelper.getText("lblExportFld") + " : " + strFolder 
										+ "\r\n" + this._txtHelper.getText("lblSVGFolder") + " : " + frmex.StrValue;

									if (nodata)
									{
										logText = logText + "\r\n" + this._txtHelper.getText("lblSVGNoData2");
									}
									if (MessageBox.Show(logText, this._txtHelper.getText("titExportDossiers"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK )
									{
										// Mode "1" with the same solution as source and target, no
										// database import, no history, the selected folder and the
										// save folder name.
										FolderConfigurator confExport = new FolderConfigurator(this._adxSolution, this._adxSolution, "1", false, nodata, strFolder, null, frmex.StrValue, this._cfgConfig);
									
										AdxFrmProgress publish = new AdxFrmProgress(confExport, this._cfgConfig);
										publish.StrTitre=this._txtHelper.getText("titExportDossiers");
										publish.ShowDialog();
										if (this._traceHelper != Config.GLOBALTRACE)
										{
											this._traceHelper.info( "------------------------------------------------------------------\r\n" + publish.StrTrace);
										}
										this.refreshSolution();
									}
								}
							}
						}
					}
					else
					{
							MessageBox.Show(this._txtHelper.getText("msgFolderChoice"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Information);
					}
				}
				else
				{
					MessageBox.Show(this._txtHelper.getText("msgSolutionNeedConfig"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
				}
			}
			else
			{
				MessageBox.Show(this._txtHelper.getText("errLoadFolders"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}
		#endregion
		
		#region btPwd_Click

		/// <summary>
		/// Changes the database password of the selected folder. The current password is asked for
		/// and checked by running a login command on the server. Then the new password is asked for
		/// twice and, when both match and the user confirms, a password FolderConfigurator runs.
		/// </summary>
		protected virtual void btPwd_Click(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			if (_xmlDoc != null)
			{
				if (this._adxSolution.ComponentApplication.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentDatabase.Status == CAdxComponentStatus.ACTIVE && this._adxSolution.ComponentRuntimeMain.Status == CAdxComponentStatus.ACTIVE)
				{
					if (wizard1.SelectedFolder != null)
					{
						string strFolder = this.wizard1.SelectedFolder;

						//folder name
						string strTitre = this._txtHelper.getText("lblPwdFolder");
						string strInfo = this._txtHelper.getText("msgPwdFolder");

						XmlDocument xmlConfig = new XmlDocument();
						// One parameter document is reused for all three password dialogs; its
						// label and info nodes are rewritten before each dialog is built.
						xmlConfig.LoadXml("<param id=\"pwdfolder\"><label></label><info></info><value_current></value_current><value_init></value_init></param>");
 
						XmlNode node = xmlConfig.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
							node.InnerText=strTitre;
						xmlConfig.SelectSingleNode("/param/label").AppendChild(node);
						
						XmlNode nodeInfo = xmlConfig.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
							nodeInfo.InnerText=strInfo;
						xmlConfig.SelectSingleNode("/param/info").AppendChild(nodeInfo);
						
						XmlDocument xmlDataType = new XmlDocument();
						// Password datatype for Frm_Saisie: format K*:250X, characters
						// [a-z,A-Z,0-9].
						xmlDataType.LoadXml("<datatype id=\"password\"><type>A</type><format>K*:250X</format><like>[a-z,A-Z,0-9]</like></datatype>");

						strTitre = this._txtHelper.getText("lblPwdFolderOld");
						strInfo = this._txtHelper.getText("msgPwdFolderOld");

						// The first dialog asks for the current password, so the texts set just
						// above are replaced by the "old password" texts before it is built.
						node.InnerText=strTitre;
						nodeInfo.InnerText=strInfo;

						Frm_Saisie frmex = new Frm_Saisie(xmlConfig.DocumentElement,xmlDataType.DocumentElement, "PwdFolder", this._cfgConfig);
						if (frmex.ShowDialog()== DialogResult.OK)
						{
							string strPwdOld = frmex.StrValue;

							// The current password must be non-null and contain only letters,
							// digits or commas (the comma is inside the character class); "abc123"
							// passes, "ab-c" fails. An empty string passes.
							if (strPwdOld == null || !Regex.IsMatch(strPwdOld, "^[a-z,A-Z,0-9]*$"))
							{
								MessageBox.Show(this._txtHelper.getText("errPwdCheck"), this._txtHelper.getText("msgPwdCheck"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
								return;
							}
							
							//read serveur
							Serveur serv = ServeurProvider.getServeur(this._adxSolution.ComponentApplication.ServerName, this._cfgConfig);
							if(this._solutionCtrl.chargeServeur(serv, this._cfgConfig))
							{
								// The wait alert here goes through _solutionScopePane, while
								// duplicate and export reach the console through the controller's
								// module.
								this._solutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, this._txtHelper.getText( "msgPwdCheck"));

								//callback fsq
								SadFsq fsq = new SadFsq(serv, this._cfgConfig);
								string strStatus = fsq.connect();

								if (strStatus == AdxServeur.CST_RESPONSE_OK)
								{
									string strCommandCheck;
									// Oracle on UNIX sources the runtime's .profile and pipes exit
									// into a silent sqlplus login as folder/password. Oracle on
									// other platforms calls env.bat and uses %EXE_SQL%. Any other
									// database type calls env.bat and runs %EXE_OSQL% with the
									// folder as user and the password after -P.
									if (this._adxSolution.ComponentDatabase.Type == "ORACLE")
									{
										if (fsq.PlateForm == ConfigCST.CST_UNIX)
										{
											strCommandCheck = ". " + this._adxSolution.ComponentRuntimeMain.Path + "/.profile\n";
											strCommandCheck = strCommandCheck + "echo exit | sqlplus -S -L " + strFolder + "/" + strPwdOld + "\n";
										}
										else
										{
											strCommandCheck = "Call " + this._adxSolution.ComponentRuntimeMain.Path + "\\bin\\env.bat\r\n";
											strCommandCheck = strCommandCheck + "echo exit | %EXE_SQL% -S -L " + strFolder + "/" + strPwdOld + "\r\n";
										}
									}
									else
									{
										strCommandCheck = "Call " + this._adxSolution.ComponentRuntimeMain.Path + "\\bin\\env.bat\r\n";
										strCommandCheck = strCommandCheck + "%EXE_OSQL% -U " + strFolder + " -S %DB_NAM% -d %SQLS7_SID% -Q \"exit\" -P" + strPwdOld + "\r\n";
									}

									string strResult;
									string strClientError;
									string strDbError;

									strStatus = fsq.runCmd(strCommandCheck, out strClientError, out strDbError);

									// The check succeeds only when the run status is OK and both
									// the client and database error outputs are empty; otherwise
									// the message shows both outputs and the status, or
									// CST_RESPONSE_NOK when the status itself was OK.
									if (strStatus != AdxServeur.CST_RESPONSE_OK || strClientError != "" || strDbError != "")
									{
										this._solutionScopePane.Console.FastDialog.closeAlert();
										this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errPwdCheck");
										strResult = "";
										if (strStatus != AdxServeur.CST_RESPONSE_OK)
										{
											strResult = strStatus;
										}
										else
										{
											strResult = AdxServeur.CST_RESPONSE_NOK;
										}

										MessageBox.Show(this._txtHelper.getText("errPwdCheck") + "\r\n" + strClientError.Trim() + "\r\n" + strDbError.Trim() + "\r\n" + strResult, this._txtHelper.getText("msgPwdCheck"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
									}
									else
									{
										this._solutionScopePane.Console.FastDialog.closeAlert();
										
										//folder name
										strTitre = this._txtHelper.getText("lblPwdFolder");
										strInfo = this._txtHelper.getText("msgPwdFolder");

										node.InnerText=strTitre;
										nodeInfo.InnerText=strInfo;

										Frm_Saisie frmexNew = new Frm_Saisie(xmlConfig.DocumentElement,xmlDataType.DocumentElement, "PwdFolder", this._cfgConfig);
										if (frmexNew.ShowDialog()== DialogResult.OK)
										{

										
											//folder name confirm
											strTitre = this._txtHelper.getText("lblPwdFolderConfirm");
											strInfo = this._txtHelper.getText("msgPwdFolderConfirm");

											node.InnerText=strTitre;
											nodeInfo.InnerText=strInfo;

											Frm_Saisie frmexConfirm = new Frm_Saisie(xmlConfig.DocumentElement,xmlDataType.DocumentElement, "PwdFolder", this._cfgConfig);
											if (frmexConfirm.ShowDialog()== DialogResult.OK)
											{
											
												// The two entries must be equal exactly, case
												// included; a mismatch shows errConfirmPwd and
												// nothing is changed.
												if (frmexNew.StrValue == frmexConfirm.StrValue)
												{
													string logText = this._txtHelper.getText("msgConfirmConfig");

													if (MessageBox.Show(logText, this._txtHelper.getText("titPwdDossiers"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes )
													{
														// Mode "5" with the solution, the selected folder
														// and the new password.
														FolderConfigurator confPwd = new FolderConfigurator(this._adxSolution, strFolder, frmexNew.StrValue, "5", this._cfgConfig);
													
														AdxFrmProgress publish = new AdxFrmProgress(confPwd, this._cfgConfig);
														publish.StrTitre=this._txtHelper.getText("titPwdDossiers");
														publish.ShowDialog();
														if (this._traceHelper != Config.GLOBALTRACE)
														{
															this._traceHelper.info( "------------------------------------------------------------------\r\n" + publish.StrTrace);
														}
														this.refreshSolution();
													}
												}
												else
												{
													MessageBox.Show(this._txtHelper.getText("errConfirmPwd"), this._txtHelper.getText("titPwdDossiers"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
												}
											}							
									

										}
									}
								}
								else
								{
									// Connection failure: the wait alert is closed, the status bar
									// shows the password check error, and a connection message is
									// shown.
									this._solutionScopePane.Console.FastDialog.closeAlert();
									this._solutionScopePane.Console.StatusText = this._txtHelper.getText("errPwdCheck");
									MessageBox.Show(this._txtHelper.getText("errConnectAdxAdmin"), this._txtHelper.getText("msgPwdCheck"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
								}
								// Closes the wait alert once more after either branch, so it is
								// not left open after the check, whatever the outcome.
								this._solutionScopePane.Console.FastDialog.closeAlert();
							}
						}
					}
					else
					{
							MessageBox.Show(this._txtHelper.getText("msgFolderChoice"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Information);
					}
				}
				else
				{
					MessageBox.Show(this._txtHelper.getText("msgSolutionNeedConfig"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
				}
			}
			else
			{
				MessageBox.Show(this._txtHelper.getText("errLoadFolders"), this._txtHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}
		#endregion

		#region HelpSolution
		/// <summary>
		/// Opens the install help file at the import topic; if the help resource lookup returns
		/// null, nothing happens.
		/// </summary>
		public void HelpSolution(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled)
			{
				log.Info(MethodInfo.GetCurrentMethod().Name);
			}
			HelpObject hh = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", this._cfgConfig);
			if(hh != null)
			{
				// A new Button is passed as the control argument, and the topic path inside the
				// help file is CONSOLE/IMPORT.htm.
				hh.ShowHelpTopic(new Button(), "CONSOLE/IMPORT.htm");
			}
		}
		#endregion

		#endregion
	}
}
