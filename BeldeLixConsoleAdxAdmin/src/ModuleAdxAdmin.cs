using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Traces;
using System;
using System.Collections;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using log4net;

namespace BeldeLix.Console.AdxAdmin
{
    /// <summary>
    /// Un exemple de module de "Console" Serveurs AdxAdmin.
    /// </summary>
    public class ModuleAdxAdmin : CModule
    {
        // Les constantes de classe
        public const string CST_HELP_FILE = "ADX_Help_Install.chm";
        public const string CST_MODULE_ICON_NAME = "adxadmin32.ico";

        //Fichier de configuration des servers ADX_ADMIN
        public const string CST_ADXADMIN_FILENAME = "adxaccounts.xml";
        /// <summary>
        /// Instance field built from the configuration home, the platform separator and
        /// CST_ADXADMIN_FILENAME.
        /// </summary>
        public readonly String CST_ADXADMIN_FILE =
            Config.CONFIGHOME + Config.PLATFORMSEP + CST_ADXADMIN_FILENAME;
        private XmlDocument _xmlAdxAdmins = new XmlDocument();
        private SortedList _lstAdxAdmins = new SortedList();

        #region Les membres propres au module
        // Les instances d'utilitaires
        private IText _consoleTextHelper;
        private ITrace _consoleTraceHelper;

        // Les boutons de la barre d'outils
        private CToolBarButton[] _toolBarButtons;

        private AdxAdminScopePane _adxadminScopePane;
        private AdxAdminCtrl _adxadminCtrl;

        #endregion

        /// <summary>
        /// ModuleName also selects the configuration read in moduleLoad; the ModuleText set here is
        /// replaced there by the localized label.
        /// </summary>
        public ModuleAdxAdmin()
        {
            ModuleName = "AdxAdmin";
            ModuleText = "Serveurs AdxAdmin";
            Position = 70;
        }

        #region Getters/Setters
        public override string ModuleName
        {
            get { return _moduleName; }
            set { _moduleName = value; }
        }
        public override string ModuleText
        {
            get { return _moduleText; }
            set { _moduleText = value; }
        }
        public override Icon ModuleIcon
        {
            get { return _moduleIcon; }
            set { _moduleIcon = value; }
        }
        #endregion

        /// <summary>
        /// Le module est chargé (mais pas forcément initialisé), on peut créer les
        /// premières ressources (comme les icones) dans cette méthode. Charger le
        /// fichier de configuration dans la classe '_moduleConfig' par exemple.
        /// </summary>
        /// <returns>Doit retourner 'vrai', sinon le module est déchargé.</returns>
        public override bool moduleLoad()
        {
            // Commencer le chargement

            this._moduleConfig = Config.getConfig(this._moduleName);

            // The text and trace helpers come from the configuration loaded just above, so that
            // load must come first; the label key becomes "lblModuleAdxAdmin".
            _consoleTextHelper = RessourceHelper.getText(this._moduleConfig);
            // Chargement des textes
            ModuleText = _consoleTextHelper.getText("lblModule" + ModuleName);


            // Chargement des traces
            _consoleTraceHelper = _moduleConfig.MODULETRACE;
            // Chargement de l'icone du module
            Icon _moduleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, CST_MODULE_ICON_NAME, this._moduleConfig);
            // A missing icon does not stop loading: the error is traced, unknow32.ico is used and
            // moduleLoad still returns true.
            if (_moduleIcon != null)
            {
                ModuleIcon = _moduleIcon;
                _consoleTraceHelper.info(String.Format("Module {0} icon loaded", this.ModuleName));
            }
            else
            {
                _consoleTraceHelper.error(String.Format("Module {0} icon not found, using defaults", this.ModuleName));
                ModuleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "unknow32.ico", this._moduleConfig);
            }

            // S'assurer que tout est bien terminé avant de retourner
            return true;
        }

        /// <summary>
        /// Le module doit finir ses initialisations dans cette méthode car il est sur 
        /// que la console a fini de se charger. Le module peut accèder à sa console & 
        /// à sa fenètre de scopes et à celle de résultat    
        /// </summary>
        /// <param name="pConsole">Une interface vers la console</param>
        /// <returns>Doit retourner 'vrai', sinon le module est déchargé.</returns>
        public override bool moduleInit(IConsole pConsole)
        {
            // Turns false only when configuration disables the module, and a false result makes
            // the console unload it.
            bool isInit = true;
            //Affichage log4net ou trace en standard sur la console
            _consoleTraceHelper.info(String.Format("Begin module {0} initialization", this.ModuleName));

            // Appel arborescent
            if (!base.moduleInit(pConsole))
            {
                // A failed base initialisation returns here, before any pane or controller is
                // created.
                _consoleTraceHelper.fatal(String.Format("Module {0} initialization has failed !", this.ModuleName));
                return false;
            }

            //NOUVELLE version 
            //création du contrôle graphique générique pour le panel de scope des domaines AdxAdmin
            _adxadminScopePane = new AdxAdminScopePane(this._moduleConfig);
            //on affecte le module
            _adxadminScopePane.Module = this;
            // The pane's Console must be set before AdxAdminCtrl is built, because the
            // controller's constructor reads it from the pane.
            _adxadminScopePane.Console = _Console;

            // Affectation du panel de scope
            _moduleScopePane = _adxadminScopePane;
            // Tout est initialisé pour démarrer l'application
            _adxadminCtrl = new AdxAdminCtrl(this, _adxadminScopePane, this._moduleConfig);

            // Pane and controller refer to each other, so this link can only be made once both
            // exist.
            _adxadminScopePane.AdxAdminCtrl = _adxadminCtrl;

            //on suprime la racine du treeview si on a pas d'installtion AdxAdmin dans la solution et on efface les menus
            string strEnable = _moduleConfig.getValue(_moduleConfig.getModuleParameter(AdxAdminCST.CST_MODULE_ADXADMIN_ENABLED_KEY));
            // Only "false" or "off", in any letter case, disables the module; any other value,
            // null included, leaves it enabled.
            if (string.Compare(strEnable, "false", true) == 0 || (string.Compare(strEnable, "off", true) == 0))
            {
                isInit = false;
            }
            else
            {
                // The tree and menus are built only for an enabled module; a disabled one still
                // has its pane and controller.
                _adxadminScopePane.createElements();
            }

            // S'assurer que tout est bien terminé avant de retourner

            //Affichage log4net ou trace en standard sur la console
            _consoleTraceHelper.info(String.Format("Module {0} initialization ending with success", this.ModuleName));
            return isInit;
        }
    }
}
