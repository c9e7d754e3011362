/*
 * Shows a report server module in a result pane: the constructor links the panel to its module,
 * scope pane and shared report controller, then fills the icon, the report name and the report
 * version from the given XML document. The version is read again on each load() call before the
 * base load runs. release() lets the module close freely unless there are unsaved changes, in
 * which case the user's answer decides. Menu and toolbar state is pushed to the controller for the
 * screen type given by ScreenType.
 */
#region using

using System;
using System.Xml;
using System.Diagnostics;
using System.Windows.Forms;
using System.Reflection;
using System.Drawing;
using System.Drawing.Printing;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons.ResultPanes;


#endregion

namespace BeldeLix.Console.Report.ResultPanes
{
	/// <summary>
	/// Résumé de ReportPanelBase.
	/// </summary>
	public class ReportPanelBase : ResultPanelBase
	{   
		#region Attributs privés

		/// <summary>
		/// Element report de la queue System
		/// </summary>
		protected XmlDocument _xmlReportServer = null;

		/// <summary>
		/// Module report du serveur.
		/// </summary>
		protected ModuleReportServer _modReportServer = null;

		/// <summary>
		/// Scope Pane
		/// </summary>
		protected ReportScopePane _reportScopePane = null;

		/// <summary>
		/// Controler report.
		/// </summary>
		protected ReportCtrl _reportCtrl = null;

		private System.ComponentModel.Container components = null;

		#endregion

		#region Acces aux log
		
		// Get a logger.
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

		#endregion

		#region Constructeur/Destructeur

		#region ReportPanelBase

		/// <summary>
		/// Constructeur pour le disigner
		/// </summary>
		public ReportPanelBase() : base()
		{}

		#endregion

		#region ReportPanelBase(ModuleReportServer pmodReportServer, XmlDocument pxmlReportServer, Config pConfig)

		/// <summary>
		/// Constructeur REPORT
		/// </summary>
		/// <param name="pmodReportServer">Module ReportServer</param>
		/// <param name="pxmlReportServer">Element Report de la queue System</param>
		/// <param name="pConfig">config</param>
		public ReportPanelBase(ModuleReportServer pmodReportServer, XmlDocument pxmlReportServer, Config pConfig) : base (pmodReportServer, pConfig)
		{

			#region Log
			if(log.IsInfoEnabled)
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);

			if(log.IsDebugEnabled)
			{
				log.Debug("[" + 
					"pmodReportServer=\"" + pmodReportServer + 
					"\",pxmlReportServer=\"" + pxmlReportServer + 
					"\",pConfig=\"" + pConfig +
					"\"]");
			}

			#endregion

			// Order matters: the module must be stored before its scope pane is read, and the cast
			// throws if that pane is not a ReportScopePane.
			_xmlReportServer = pxmlReportServer;

			_modReportServer = pmodReportServer;

			_reportScopePane = (ReportScopePane)_modReportServer.ModuleScopePane;

			// The controller comes from the scope pane, so every panel of the module works with
			// the same ReportCtrl.
			_reportCtrl = _reportScopePane.ReportCtrl;

			InitializeComponent();
			SuspendLayout();
			// Throws if the resource returned is not an Icon.
			icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON,"report32.ico", _cfgConfig)).ToBitmap();

			// Throws NullReferenceException when the root element has no "name" attribute.
			label1.Text = _xmlReportServer.DocumentElement.Attributes["name"].InnerText;

			// Cleared first, so the label stays empty when the version lookup fails.
			label2.Text = "";
			string sReportVersion = null;
			XmlDocument xmlTmp = new XmlDocument();
			// Copies the first "module" child of the root into a standalone document; a missing
			// element makes SelectSingleNode return null and OuterXml throw.
			xmlTmp.LoadXml(_xmlReportServer.DocumentElement.SelectSingleNode("./module").OuterXml);
			CAdxComponent compTemp = new CAdxComponent(xmlTmp, _cfgConfig);
			// The label is set only when the controller returns true.
			if (_reportCtrl.getReportVersion(compTemp, out sReportVersion, true/*Affichage ?*/, _cfgConfig))
				label2.Text = sReportVersion;

			ResumeLayout();
			// Passing true also repaints the child controls filled above.
			this.Invalidate(true);

			// ScreenType is virtual and is called here from the base constructor, so an override
			// runs before a derived constructor body has set its fields.
			_reportCtrl.updateModuleMenuAndToolBar(ScreenType);
		}

		#endregion

		#region Dispose( bool disposing )

		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null )
				components.Dispose();

			base.Dispose( disposing );
		}

		#endregion

		#region InitializeComponent()

		private void InitializeComponent()
		{}
				
		#endregion

		#endregion

		#region Method

		#region Accesseurs

		#region ModuleReportServer

		/// <summary>
		/// Accesseur en lecture/écriture de _modReportServer
		/// </summary>
		public virtual ModuleReportServer ModuleReportServer
		{
			get
			{
				return this._modReportServer;
			}
			set
			{
				this._modReportServer = value;
			}
		}
		#endregion

		#endregion

		#region ScreenType

		/// <summary>
		/// Subclasses override this to change the screen type passed to the controller by the
		/// constructor and release().
		/// </summary>
		protected virtual ReportScreenType ScreenType
		{ get { return ReportScreenType.REPORT;}}

		#endregion

		#region Controler

		#region release
		
		/// <summary>
		/// Appeler par IExtendControlResult /moduleResult pour la destruction du module
		/// </summary>
		/// <returns>true</returns>
		public override bool release()
		{
			#region Log
			if(log.IsInfoEnabled)
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			#endregion

			// With no unsaved changes the module may close at once.
			if(_bHasModif)
			{
				if( MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"),
					this._txtHelper.getText("titConfirmAsk"),
					MessageBoxButtons.YesNo,
					MessageBoxIcon.Question) == DialogResult.Yes)
				{
					// Yes discards the changes and allows closing.
					return true;
				}
				else
				{
					// No keeps the panel open, so menus and toolbar are restored for this screen
					// before returning false.
					_reportCtrl.updateModuleMenuAndToolBar(ScreenType);
					return false;
				}
			}
			
			return true;
		}

		#endregion

		#region load() : Rafraichir la version

		/// <summary>
		/// Rafraichir la version
		/// </summary>
		public override bool load()
		{
			#region Log
			if(log.IsInfoEnabled)
				log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			#endregion

			string sReportVersion = null;
			XmlDocument xmlTmp = new XmlDocument();
			xmlTmp.LoadXml(_xmlReportServer.DocumentElement.SelectSingleNode("./module").OuterXml);
			CAdxComponent compTemp = new CAdxComponent(xmlTmp, _cfgConfig);
			// Unlike the constructor, the label is not cleared first, so a failed lookup leaves
			// the previous version shown.
			if (_reportCtrl.getReportVersion(compTemp, out sReportVersion, true/*Affichage ?*/, _cfgConfig))
				label2.Text = sReportVersion;

			// The version refresh always runs before the base load, and the base result is
			// returned unchanged.
			return base.load();
		}
		#endregion

		#endregion
		#endregion
	}
}
