/*
 * Base result pane for the documentation module, on which subclasses build screens for one
 * documentation server. The constructor stores the server's XML description and the module, gets
 * the documentation controller from the module's scope pane, sets the header icon, and shows the
 * root element's "name" attribute as the title. It then asks the controller to update the module
 * menu and toolbar for ScreenType. Subclasses override ScreenType, so both this update and the one
 * in release select their own screen. release asks the user to confirm only when _bHasModif is
 * set.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.ModulesCommons;
using System.Reflection;

using System.Xml;
using log4net;

namespace BeldeLix.Console.Documentation.ResultPanes
{
    /// <summary>
    /// Description résumée de DocumentationPanelBase.
    /// </summary>
    public class DocumentationPanelBase : ResultPanelBase
    {
        #region VARS

        //Objet Xml du serveur
        protected XmlDocument _xmlDocServer = null;
        //Module de documentation
        protected ModuleDocumentation _modDocumentation;

        //Panel d'arbre du module de documentation
        protected DocumentationScopePane _documentationScopePane;

        /// <summary>
        /// Controller taken from the scope pane in the constructor; it rebuilds the module menu and
        /// toolbar for a given screen type.
        /// </summary>
        protected DocumentationCtrl _documentationCtrl;

        /// <summary>
        /// Designer container; Dispose disposes it only when it is non-null.
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Logger keyed on this class's type; subclasses declare their own logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        #endregion VARS

        #region CONSTRUCTOR

        /// <summary>
        /// Constructeur par défaut
        /// </summary>
        public DocumentationPanelBase()
        {
            // Leaves the module, server XML and controller null, so members that use them fail on
            // an instance built this way.
            InitializeComponent();
        }

        /// <summary>
        /// Constructeur du panel
        /// </summary>
        /// <param name="pmodDocumentation">Module</param>
        /// <param name="pxmlDocumentation">The documentation server XmlDocument</param>
        /// <param name="pConfig">Configuration</param>
        public DocumentationPanelBase(ModuleDocumentation pmodDocumentation, XmlDocument pxmlDocumentation, Config pConfig)
            : base(pmodDocumentation, pConfig)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled)
            {
                log.Debug("[" +
                        "pmodDocumentation=\"" + pmodDocumentation + "\"," +
                        "pxmlDocumentation=\"" + pxmlDocumentation + "\"," +
                        "pConfig=\"" + pConfig + "\"" +
                        "]");
            }

            //Récupération des informations pour ce serveur
            _xmlDocServer = pxmlDocumentation;

            //Récupération du module de gestion des serveurs
            _modDocumentation = pmodDocumentation;
            // The cast needs the module's scope pane to be a DocumentationScopePane; any other
            // type throws InvalidCastException here.
            _documentationScopePane = (DocumentationScopePane)_modDocumentation.ModuleScopePane;
            _documentationCtrl = _documentationScopePane.DocumentationCtrl;

            //Panel des actions
            InitializeComponent();
            this.SuspendLayout();

            //Modify result pane lids
            icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "docsrv32.ico", _cfgConfig)).ToBitmap();
            // Throws NullReferenceException if the server document's root element has no "name"
            // attribute.
            label1.Text = _xmlDocServer.DocumentElement.Attributes["name"].InnerText;
            label2.Text = "";

            //S'assure de bien afficher les éléments
            this.ResumeLayout();
            // Passing true also repaints every child control, not just the panel.
            this.Invalidate(true);

            // ScreenType is virtual and is read while the base constructor runs, so an override
            // executes before the subclass constructor body and must not depend on subclass
            // fields.
            _documentationCtrl.updateModuleMenuAndToolBar(ScreenType);
        }

        #endregion CONSTRUCTOR

        #region PRIVATE FUNCTIONS

        /// <summary>
        /// Before close the form
        /// </summary>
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

        /// <summary>
        /// Méthode requise pour la prise en charge du concepteur
        /// </summary>
        private void InitializeComponent()
        {
        }
        #endregion PRIVATE FUNCTIONS

        #region PUBLIC TOOLS

        #endregion PUBLIC TOOLS

		#region PUBLIC FUNCTIONS
        public virtual ModuleDocumentation ModuleDocumentation
        {
            get
            {
                return _modDocumentation;
            }
            set
            {
                _modDocumentation = value;
            }
        }
        /// <summary>
        /// Default screen type; publication panels override it to select their own menu and
        /// toolbar.
        /// </summary>
        protected virtual DocumentationScreenType ScreenType
        {
            get
            {
                return DocumentationScreenType.DOCUMENTATION;
            }
        }

        /// <summary>
        /// Fonction de libération
        /// </summary>
        /// <returns>True OK, false if cancel</returns>
        public override bool release()
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodInfo.GetCurrentMethod().Name);
            }
            // With no pending changes, release always returns true without prompting.
            if (_bHasModif)
            {
                if (MessageBox.Show(_txtHelper.getText("msgConfirmAsk"), _txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    return true;
                }
                else
                {
                    //L'utilisateur annule la libération
                    _documentationCtrl.updateModuleMenuAndToolBar(ScreenType);
                    // Returning false cancels the release; the menu and toolbar are rebuilt first
                    // so they match this still-active screen.
                    return false;
                }
            }
            return true;
        }
        #endregion PUBLIC FUNCTIONS
    }
}
