using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources;
using BeldeLix.Console.AdxAdmin.ResultPanes;
using System;
using System.Reflection;
using System.Windows.Forms;
using log4net;
using BeldeLix.Console.Modules;

namespace BeldeLix.Console.AdxAdmin
{
    /// <summary>
    /// Contrôleur AdxAdmin.
    /// </summary>
    public class AdxAdminCtrl : ModuleCtrl
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        // Var.
        private ModuleAdxAdmin _moduleAdxAdmin = null;
        private AdxAdminScopePane _moduleAdxAdminScopePane = null;

        /// <summary>
        /// Le constructeur du contrôleur.
        /// </summary>
        /// <param name="pmoduleAdxAdmin">Instance la classe 'ModuleAdxAdmin'.</param>
        /// <param name="pmoduleAdxAdminScopePane">Instance la classe 'ModuleAdxAdminScopePane'.</param>
        ///<param name="pcfgConfig">Instance de <see cref="Config"/>.</param>
        public AdxAdminCtrl(ModuleAdxAdmin pmoduleAdxAdmin, AdxAdminScopePane pmoduleAdxAdminScopePane, Config pcfgConfig)
            : base(pmoduleAdxAdmin, pmoduleAdxAdminScopePane, pcfgConfig)
        {
            // The level checks keep the debug strings from being built when those levels are off.
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pmoduleAdxAdmin=\"" + pmoduleAdxAdmin + "\",pmoduleAdxAdminScopePane=\"" + pmoduleAdxAdminScopePane + "\",pcfgConfig=\"" + pcfgConfig + "\"]");

            // Des instances
            _moduleAdxAdmin = pmoduleAdxAdmin;
            // _console is read from this pane below, so the pane's Console must be assigned before
            // the controller is built.
            _moduleAdxAdminScopePane = pmoduleAdxAdminScopePane;

            // Copie des instances ConsoleControle et Config
            _console = pmoduleAdxAdminScopePane.Console;
            _cfgConfig = pcfgConfig;
            // Trace and text helpers come from the same configuration the module uses.
            _traceHelper = _cfgConfig.MODULETRACE;
            _textHelper = RessourceHelper.getText(_cfgConfig);
        }

        #region Méthodes publiques répondant à des évènements externes du module

        /// <summary>
        /// Met à jour les boutons pressés dans le menu et la barre d'outils associés à l'écran sélectionné.
        /// </summary>
        /// <param name="pScreenType">type d'ecran pour lequel on doit faire un update des boutons sur le menu et sur la barre d'outils</param>
        public void updateModuleMenuAndToolBar(AdxAdminScreenType pScreenType)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pScreenType=\"" + pScreenType + "\"]");
            // All marks are cleared first, so at most one screen shows as selected and NONE leaves
            // everything cleared.
            IToolBarButton[] pmoduleToolbar = this._moduleAdxAdmin.ModuleToolBar;
            foreach (IToolBarButton ptoolBarCourant in pmoduleToolbar)
            {
                ptoolBarCourant.Pushed = false;
            }
            IMenuEntry[] pmoduleMenu = this._moduleAdxAdmin.ModuleMenu;
            foreach (IMenuEntry pmenuCourant in pmoduleMenu)
            {
                pmenuCourant.Checked = false;
            }
            switch (pScreenType)
            {
                // Index 0, 1 and 2 of the toolbar and of the first menu's children must stay in
                // the order install file, solution list, temporary folder.
                case AdxAdminScreenType.EDITADXINSTALL:
                    pmoduleToolbar[0].Pushed = true;
                    pmoduleMenu[0].Childs[0].Checked = true;
                    break;
                case AdxAdminScreenType.EDITLISTSOL:
                    pmoduleToolbar[1].Pushed = true;
                    pmoduleMenu[0].Childs[1].Checked = true;
                    break;
                case AdxAdminScreenType.EDITTMPDIR:
                    pmoduleToolbar[2].Pushed = true;
                    pmoduleMenu[0].Childs[2].Checked = true;
                    break;
                default:
                    break;
            }
            // The changed arrays are written back through the module's setters.
            this._moduleAdxAdmin.ModuleToolBar = pmoduleToolbar;
            this._moduleAdxAdmin.ModuleMenu = pmoduleMenu;
        }

        /// <summary>
        /// Selection du fichier AdxInstall.xml dans le menu, charge le fichier, le met en forme puis l'affiche sur le controle 
        /// des propriétés.
        ///<param name="pstrServer">le serveur sur lequel il faut chercher la solution</param>
        /// </summary>
        public void loadAdxInstallEditResultPane(string pstrServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pstrServer=\"" + pstrServer + "\"]");
            // If the console refuses to unload the current panel, nothing else happens.
            if (_console.unloadModulePanel())
            {
                // Chargement et connexion du serveur
                Serveur pSrv = ServeurProvider.getServeur(pstrServer, _cfgConfig);
                // When the server cannot be loaded, the earlier panel is already unloaded and no
                // new one is set.
                if (this.chargeServeur(pSrv, _cfgConfig))
                {
                    //Affichage du sablier
                    _moduleAdxAdminScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _textHelper.getText("msgLoadFile"));

                    //Line de connection au serveur
                    Comm.Client.AdxAdmin pAdxAdmin = new Comm.Client.AdxAdmin(pSrv.getHostName(), pSrv.getPort(), pSrv.getUser(), pSrv.getPwd(), _cfgConfig);
                    string strResponse = pAdxAdmin.connect();//Throw exception si connexion impossible
                    // Any answer other than CST_RESPONSE_OK ends here: the progress alert is
                    // closed and the server's answer follows the error text.
                    if (strResponse != AdxServeur.CST_RESPONSE_OK)
                    {
                        _moduleAdxAdminScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(_textHelper.getText("errCanConnect") + "\r\n" + strResponse, _textHelper.getText("msgLoadFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    string strAdxInstallPath = pAdxAdmin.getAdxDir();
                    // The separator follows the server's platform: install folder /opt/adx gives
                    // /opt/adx/inst/adxinstalls.xml, C:\adx gives C:\adx\inst\adxinstalls.xml.
                    if (pAdxAdmin.PlateForm == ConfigCST.CST_UNIX)
                    {
                        strAdxInstallPath = pAdxAdmin.getAdxDir() + "/inst/adxinstalls.xml";
                    }
                    else
                    {
                        strAdxInstallPath = pAdxAdmin.getAdxDir() + "\\inst\\adxinstalls.xml";
                    }

                    // On ferme la connection au serveur
                    pAdxAdmin.close();

                    //Création du panel d'édition de résultats
                    if ((_moduleAdxAdminScopePane.Console).setModulePanel(
                            new FileEditorPanel(this._moduleAdxAdmin, strAdxInstallPath, pSrv, _cfgConfig)
                        )
                    )
                    {
                        // Marks change only when the console accepts the new panel; the panel gets
                        // the server and path, not the connection, which is already closed.
                        this.updateModuleMenuAndToolBar(AdxAdminScreenType.EDITADXINSTALL);
                    }
                }
            }
        }


        /// <summary>
        /// Selection du fichier listsolutions.xml dans le menu, charge le fichier, le met en forme puis l'affiche sur le controle 
        /// des propriétés.
        ///<param name="pstrServer">le serveur sur lequel il faut chercher la solution</param>
        /// </summary>
        public void loadAdxLstSolsEditResultPane(string pstrServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pstrServer=\"" + pstrServer + "\"]");
            if (_console.unloadModulePanel())
            {
                // Chargement et connexion du serveur
                Serveur pSrv = ServeurProvider.getServeur(pstrServer, _cfgConfig);
                if (this.chargeServeur(pSrv, _cfgConfig))
                {
                    //Affichage du sablier
                    _moduleAdxAdminScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _textHelper.getText("msgLoadFile"));

                    //Line de connection au serveur
                    Comm.Client.AdxAdmin pAdxAdmin = new Comm.Client.AdxAdmin(pSrv.getHostName(), pSrv.getPort(), pSrv.getUser(), pSrv.getPwd(), _cfgConfig);
                    string strResponse = pAdxAdmin.connect();//Throw exception si connexion impossible
                    if (strResponse != AdxServeur.CST_RESPONSE_OK)
                    {
                        _moduleAdxAdminScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(_textHelper.getText("errCanConnect") + "\r\n" + strResponse, _textHelper.getText("msgLoadFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }

                    // Same rule for the solution list: /opt/adx gives
                    // /opt/adx/inst/listsolutions.xml.
                    string strListSols = pAdxAdmin.getAdxDir();
                    if (pAdxAdmin.PlateForm == ConfigCST.CST_UNIX)
                    {
                        strListSols = pAdxAdmin.getAdxDir() + "/inst/listsolutions.xml";
                    }
                    else
                    {
                        strListSols = pAdxAdmin.getAdxDir() + "\\inst\\listsolutions.xml";
                    }

                    // On ferme la connection au serveur
                    pAdxAdmin.close();

                    //Création du panel d'édition de résultats
                    if ((_moduleAdxAdminScopePane.Console).setModulePanel(
                            new FileEditorPanel(this._moduleAdxAdmin, strListSols, pSrv, _cfgConfig)
                        )
                    )
                    {
                        // Marks change only when the console accepts the panel.
                        this.updateModuleMenuAndToolBar(AdxAdminScreenType.EDITLISTSOL);
                    }
                }
            }
        }

        /// <summary>
        /// Selection du repertoire %ADXDIR%/tmp pour avoir le listing des fichiers contenues dans ce répertoire
        ///<param name="pstrServer">le serveur sur lequel il faut chercher la solution</param>
        /// </summary>
        public void loadAdxTmpEditResultPane(string pstrServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pstrServer=\"" + pstrServer + "\"]");
            if (_console.unloadModulePanel())
            {
                // Chargement et connexion du serveur
                Serveur pSrv = ServeurProvider.getServeur(pstrServer, _cfgConfig);
                if (this.chargeServeur(pSrv, _cfgConfig))
                {
                    //Affichage du sablier
                    _moduleAdxAdminScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _textHelper.getText("msgLoadFile"));

                    //Line de connection au serveur
                    Comm.Client.AdxAdmin pAdxAdmin = new Comm.Client.AdxAdmin(pSrv.getHostName(), pSrv.getPort(), pSrv.getUser(), pSrv.getPwd(), _cfgConfig);
                    string strResponse = pAdxAdmin.connect();//Throw exception si connexion impossible
                    if (strResponse != AdxServeur.CST_RESPONSE_OK)
                    {
                        _moduleAdxAdminScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(_textHelper.getText("errCanConnect") + "\r\n" + strResponse, _textHelper.getText("msgLoadFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    // Only the folder path is passed on; the viewer gets the server, not this
                    // connection.
                    string strPathToTmp = pAdxAdmin.getAdxDir();
                    if (pAdxAdmin.PlateForm == ConfigCST.CST_UNIX)
                    {
                        strPathToTmp = pAdxAdmin.getAdxDir() + "/tmp";
                    }
                    else
                    {
                        strPathToTmp = pAdxAdmin.getAdxDir() + "\\tmp";
                    }

                    // On ferme la connection au serveur
                    pAdxAdmin.close();

                    //Création du panel d'édition de résultats
                    if ((_moduleAdxAdminScopePane.Console).setModulePanel(
                            new DirectoryFileViewer(this._moduleAdxAdmin, strPathToTmp, pSrv, _cfgConfig)
                        )
                    )
                    {
                        // Marks change only when the console accepts the viewer.
                        this.updateModuleMenuAndToolBar(AdxAdminScreenType.EDITTMPDIR);
                    }
                }
            }
        }


        /// <summary>
        /// Reset du contenu du répertoire %ADXDIR%/tmp du serveur choisit, on supprime le contenu du répertoire
        /// </summary>
        public void loadAdxTmpDirResetResultPane(string pstrServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pstrServer=\"" + pstrServer + "\"]");
            // Chargement du panel des fichiers à mettre à jour
            if (_console.unloadModulePanel())
            {
                //Nouveau chargement des modules du menu et de la barre d'outils pour chaque ResultPane
                this.updateModuleMenuAndToolBar(AdxAdminScreenType.NONE);//On change rien sur les menus
                //Traitement plus loin, car on a préalablement besoin de récupérer la connexion au serveur.
                this.resetAdxAdminTmpDir(pstrServer);
            }
        }

        /// <summary>
        /// Reset du contenu du répertoire %ADXDIR%/tmp du serveur spécifié, on supprime le contenu du répertoire.
        /// </summary>
        /// <param name="pstrServer">Le nom du serveur sur lequel il faut traité</param>
        /// <returns>si l'initialisation s'est bien passé</returns>
        public bool resetAdxAdminTmpDir(string pstrServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[pstrServer=\"" + pstrServer + "\"]");
            //Si résultat connexion serveur OK
            bool isInit = false;
            // Chargement et connexion du serveur
            Serveur pSrv = ServeurProvider.getServeur(pstrServer, _cfgConfig);
            // If the server cannot be loaded, false is returned without any alert.
            if (this.chargeServeur(pSrv, _cfgConfig))
            {
                //Affichage du sablier
                _moduleAdxAdminScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _textHelper.getText("msgDelFiles"));

                //Line de connection au serveur
                Comm.Client.AdxAdmin pAdxAdmin = new Comm.Client.AdxAdmin(pSrv.getHostName(), pSrv.getPort(), pSrv.getUser(), pSrv.getPwd(), _cfgConfig);
                string strResponse = pAdxAdmin.connect();//Throw exception si connexion impossible
                if (strResponse != AdxServeur.CST_RESPONSE_OK)
                {
                    _moduleAdxAdminScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(_textHelper.getText("errCanConnect") + "\r\n" + strResponse, _textHelper.getText("msgLoadFile"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return isInit;
                }
                string strPathToTmp = pAdxAdmin.getAdxDir();
                string strCmdString;
                if (pAdxAdmin.PlateForm == ConfigCST.CST_UNIX)
                {
                    strPathToTmp = pAdxAdmin.getAdxDir() + "/tmp";
                    strCmdString = "rm -rf '" + strPathToTmp.Replace("'", "'\\''") + "'/*";
                }
                else
                {
                    strPathToTmp = pAdxAdmin.getAdxDir() + "\\tmp";
                    // Given a folder, del removes the files in it; /S also removes files in
                    // subfolders, /Q skips the confirmation prompt and /F includes read-only
                    // files. The folders themselves are kept.
                    strCmdString = "del /F /S /Q \"" + strPathToTmp + "\"";
                }

                //execution de la commande sur le serveur
                string strStdout;
                string strStderror;
                // The command runs on the server through the open connection, so it must come
                // before close(). Its command files go to ADXDIR, not to the tmp folder being emptied.
                string strResult = pAdxAdmin.PlateForm == ConfigCST.CST_UNIX
                    ? pAdxAdmin.AdxSadfsqCli.runUnixCmd(strCmdString, out strStdout, out strStderror, pAdxAdmin.getAdxDir())
                    : pAdxAdmin.AdxSadfsqCli.runDosCmd(strCmdString, out strStdout, out strStderror, pAdxAdmin.getAdxDir());
                //on teste les resultats de la commande de suppression
                if (strResult != AdxServeur.CST_RESPONSE_OK || strStderror != "")
                {
                    _traceHelper.error(_textHelper.getText("errDelFiles") + " - " + strPathToTmp);
                    _traceHelper.error(strResult);
                    _traceHelper.error(strStderror);
                    _moduleAdxAdminScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(_textHelper.getText("errDelFiles") + "\r\n" + strResult + "\r\n" + strStderror, _textHelper.getText("msgDelFiles"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else
                {
                    // This is the only place the result becomes true.
                    isInit = true;
                    _moduleAdxAdminScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(_textHelper.getText("msgDelFilesOk"), _textHelper.getText("msgDelFiles"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                // On ferme la connection au serveur
                pAdxAdmin.close();
            }
            return isInit;
        }

        #endregion

    }
}
