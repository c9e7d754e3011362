using System;
using System.Drawing;
using System.Xml;
using System.Windows.Forms;
using log4net;
using System.Reflection;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons.Forms;
using BeldeLix.Console.ModulesCommons.ResultPanes;

namespace BeldeLix.Console.BusObj.ResultPanes
{
	public class BusObjPanelBase : ResultPanelBase
	{
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		#region Declarations
		protected XmlDocument _xmlBusObjServer;
		protected ModuleBusObj _modBusObj;
		protected BusObjScopePane _busobjScopePane;
		protected BusObjCtrl _busobjCtrl;
		private System.ComponentModel.Container components;
        #endregion
        #region Constructeurs
		/// <summary>
		/// This constructor leaves the server XML, module, scope pane and controller fields null.
		/// </summary>
		public BusObjPanelBase(): base()
		{
			//
			// The InitializeComponent() call is required for Windows Forms designer support.
			//
			InitializeComponent();
		}
		
		public BusObjPanelBase(ModuleBusObj pmodBusObj, XmlDocument pxmlBusObj, Config pConfig): 
									base(pmodBusObj, pConfig)
		{
			if (log.IsInfoEnabled)  log.Info( MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled) log.Debug( "[pmodBusObj=\"" + pmodBusObj + 
								  			   "\",pxmlBusObj=\"" + pxmlBusObj + 
								  			   "\",pConfig=\"" + pConfig + "\"]");
			
			_xmlBusObjServer = pxmlBusObj;
			_modBusObj = pmodBusObj;
			// The cast throws if the module's scope pane is not a BusObjScopePane; it must run
			// before the next line, which reads the controller from that pane.
			_busobjScopePane = (BusObjScopePane) _modBusObj.ModuleScopePane;
			_busobjCtrl = _busobjScopePane.BusObjCtrl;
			
			InitializeComponent();
			
			// Layout is suspended while the icon and both labels are set, so the panel lays out
			// once at ResumeLayout.
			SuspendLayout();

			icoSol.Image = (Image) ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "bo32.ico", _cfgConfig)).ToBitmap();
			// The server XML must have a root element with a "name" attribute, or this line
			// throws.
			label1.Text = _xmlBusObjServer.DocumentElement.Attributes["name"].InnerText;
			label2.Text = "";
			ResumeLayout();

			Invalidate(true); 

            // On met a jour les menus au chargement pour être sur les droits
            _busobjCtrl.updateModuleMenuAndToolBar(ScreenType);
		}
		
		
		#endregion
		
		#region void dispose()
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{	
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#endregion

		#region void InitializeComponent()
		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
		}
		#endregion
		#endregion
		
		#region property ModuleBusObj
		public virtual ModuleBusObj ModuleBusObj {
			get { return _modBusObj; }
			set { _modBusObj = value; }
		}
		#endregion

        #region property ScreenType
        /// <summary>
        /// Permet de définir le type d'écran pour récupérer le menu et/ou la toolbar associé
        /// </summary>
        protected virtual BusObjScreenType ScreenType
        {
            // This is the default screen type; the constructor calls this property, so a subclass
            // override runs before the subclass's own constructor body.
            get {
                // Cette méthode doit être redéfinie dans les classes filles
                return BusObjScreenType.BUSOBJ;
            }
        }
		#endregion

        #region bool release()
		/// <summary>
		/// Teste si quelqu'un réclame la liberté
		/// Si c'est le cas, demande une confirmation d'abandon !
		/// Si réponse positive. La libération est effectuée sinon pas.
		/// </summary>
		/// <returns>bool Confirmation de la libération</returns>
		public override bool release() {
			bool bLibre;
			if (log.IsInfoEnabled)  log.Info( MethodBase.GetCurrentMethod().Name);
			// With no pending changes, release is granted without asking.
			if (_bHasModif) 
			{
				// Yes grants release. The change flag is not cleared here.
				if (System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgConfirmAsk"),
					_txtHelper.getText("titConfirmAsk"),
		            MessageBoxButtons.YesNo, MessageBoxIcon.Question)
					== DialogResult.Yes)
						bLibre = true;
						else {
							// On remet à jour les menus pour être sur les droits
		            		_busobjCtrl.updateModuleMenuAndToolBar(ScreenType);
		            		// On No, menus are refreshed for the current rights and the panel
		            		// keeps its state.
		            		bLibre = false;}}
			else {bLibre = true;}
			return bLibre;
		}
		#endregion
	}
}
