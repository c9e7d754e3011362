using log4net;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

namespace BeldeLix.Console.JavaServer.ResultPanes
{

    ///<summary>
    ///Base result panel of the java server module
    ///</summary>
    public class JavaServerPanelBase : ResultPanelBase
    {
        ///<summary>
        ///Log info
        ///</summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);


        /// <summary>
        /// xml des propriétés
        /// </summary>
        protected XmlDocument _xmlJavaServer;

        ///<summary>
        ///Reference au module
        ///</summary>
        protected ModuleJavaServer _modJavaServer;

        ///<summary>
        ///Reference au pan volet
        ///</summary>
        protected JavaServerScopePane _javaserverScopePane;

        /// <summary>
        /// Reference sur le controller
        /// </summary>
        protected JavaServerCtrl _javaserverCtrl;
        private System.ComponentModel.Container components = null;

        #region Constructors
        /// <summary>
        /// Constructeur par défaut du panant, utilisé par le designer.
        /// </summary>
        public JavaServerPanelBase()
        {
        }

        /// <summary>
        /// The module's scope pane must already be a JavaServerScopePane; the cast throws
        /// otherwise, and the controller is read from it for every later menu update.
        /// </summary>
        public JavaServerPanelBase(ModuleJavaServer pmodJavaServer, XmlDocument pxmlJavaServer, Config pConfig ) : base(pmodJavaServer, pConfig)
        {
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled)
                log.Debug("[pmodJavaServer=\"" + pmodJavaServer + "\",pxmlJavaServer=\"" + pxmlJavaServer + "\",pConfig=\"" + pConfig + "\"]");

            // Fields are set before InitializeComponent so derived panels can read the xml and
            // controller from their own constructors, which run after this one.
            this._xmlJavaServer = pxmlJavaServer;
            this._modJavaServer = pmodJavaServer;
            this._javaserverScopePane = (JavaServerScopePane)this._modJavaServer.ModuleScopePane;
            this._javaserverCtrl = this._javaserverScopePane.JavaServerCtrl;

            //--- initialisation des composants du formulaire ---
            this.InitializeComponent();
            // Layout is suspended while the icon and labels change so the panel lays out once, at
            // ResumeLayout below.
            this.SuspendLayout();

            //image du panel
            this.icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "serverjava32.ico", _cfgConfig)).ToBitmap();

            //titre de la solution active
            this.label1.Text = pxmlJavaServer.DocumentElement.Attributes["name"].InnerText;

            //version
            this.label2.Text = "";
            string strVersion = null;
            // The server xml must have a version child under its root element; if it is absent,
            // SelectSingleNode returns null and reading InnerText throws, aborting construction.
            strVersion = _xmlJavaServer.DocumentElement.SelectSingleNode("./version").InnerText;
            this.label2.Text = strVersion;

            this.ResumeLayout();
            this.Invalidate(true);

            //mise à jour du menu et de la barre d'outils
            this._javaserverCtrl.updateModuleMenuAndToolBar(this.ScreenType);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
        }

        /// <summary>
        /// Permet de mémoriser le module javaserver associé au panant.
        /// </summary>
        public virtual ModuleJavaServer ModuleJavaServer
        {
            get { return _modJavaServer; }
            set { _modJavaServer = value; }
        }

        /// <summary>
        /// Gère le type de panel
        /// </summary>
        protected virtual JavaServerScreenType ScreenType
        {
            get { return JavaServerScreenType.JAVASERVER; }
        }
        #endregion

        #region IModulePanel Members
        ///<summary>
        ///Method called when panel is being release
        ///</summary>
        public override bool release()
        {
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);

            //si le panel a été modifié, 
            if (this._bHasModif)
            {
                // Answering Yes discards the changes and lets the panel go; answering No keeps the
                // panel and re-enables the module menu and toolbar.
                if (MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titConfirmAsk"), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
                {
                    //perte des modifs
                    return true;
                }
                else
                {
                    //reactivation des menus
                    this._javaserverCtrl.updateModuleMenuAndToolBar(this.ScreenType);
                    return false;
                }
            }
            // With no pending modification the panel can always be released without asking.
            return true;
        }

        /// <summary>
        /// Method called when panel is being load
        /// appelé par par le pan volet
        /// </summary>
        /// <returns></returns>
        public override bool load()
        {
            if (log.IsInfoEnabled)
                log.Info(MethodBase.GetCurrentMethod().Name);

            //version
            string strVersion = null;
            // The version label is read again from the xml on every load, so a document updated
            // after construction shows its current version.
            strVersion = _xmlJavaServer.DocumentElement.SelectSingleNode("./version").InnerText;
            this.label2.Text = strVersion;

            //ancien comportement
            return base.load();
        }
        #endregion
    }
}
