/*
 * Controls a report-server module node: it loads the server node, switches the result pane between
 * three screens, and builds the command line that runs the remote admin script. Each
 * load*ResultPane method first asks the console to unload the current panel. It then makes sure
 * the scope pane has loaded the server XML, and only after that installs the matching panel.
 * updateModuleMenuAndToolBar keeps the toolbar and the first menu's children in step with the
 * selected screen. The constructor stores the console, configuration, trace helper and text helper
 * in inherited fields, which later calls read, such as the language flag of the admin command.
 */
using System;
using System.Reflection;
using System.Xml;
using log4net;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Report.ResultPanes;
using System.Windows.Forms;

namespace BeldeLix.Console.Report
{
    /**
     * Classe qui parcourt l'ensemble des noeuds pour déterminer la proposition d'ajout ou de suppression d'un Report Server.
     * De même, c'est également cette classe qui chargera le module contenu dans le serveur courant.
     */
    public class ReportCtrl : ModuleCtrl
    {
        /// <summary>
        /// Logger for this class. Each call is guarded by IsInfoEnabled or IsDebugEnabled, so the
        /// debug string concatenations are only built when that level is on.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Typed references to the module and scope pane, kept next to what the base receives: the
        /// module supplies the toolbar and menu arrays, and the pane reloads server XML.
        /// </summary>
        private ModuleReportServer _moduleReportServer;
        private ReportScopePane _moduleReportScopePane;

        /**
         * Constructeur par défaut
         * @param pmoduleReportServer Le module Report auquel le contrôleur appartient.
         * @param pcfgConfig la configuration actuelle
         */
        public ReportCtrl(ModuleReportServer pmoduleReportServer, ReportScopePane pmoduleReportScopePane, Config pcfgConfig)
            : base(pmoduleReportServer, pmoduleReportScopePane, pcfgConfig)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[" + "pmoduleReportServer=\"" + pmoduleReportServer + "\"," + "pmoduleReportScopePane=\"" + pmoduleReportScopePane + "\"," + "pcfgConfig=\"" + pcfgConfig + "\"" + "]");

            _moduleReportServer = pmoduleReportServer;
            _moduleReportScopePane = pmoduleReportScopePane;
            // The console is read from the scope pane, so a null pane throws a
            // NullReferenceException here.
            _console = pmoduleReportScopePane.Console;
            _cfgConfig = pcfgConfig;
            _traceHelper = _cfgConfig.MODULETRACE;
            // This text helper supplies the language code passed with -l in
            // getAdxAdminRequestCommandContent.
            _textHelper = RessourceHelper.getText(_cfgConfig);

        }

        #region Modules contextuels

        /// <summary>
        /// Méthode appelé pour changer le mode de vue sélectionné pour un noeud de type serveur.
        /// </summary>
        /// <param name="pScreenType">Le type de l'onglet sélectionné.</param>
        public void updateModuleMenuAndToolBar(ReportScreenType pScreenType)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[" + "pScreenType=\"" + pScreenType + "\"" + "]");

            // The toolbar and menu arrays are edited in place and then assigned back at the end,
            // so the module receives the change through its setters.
            IToolBarButton[] tlbButtons = _moduleReportServer.ModuleToolBar;
            foreach (IToolBarButton tlbButton in tlbButtons)
            {
                tlbButton.Pushed = false;
            }

            IMenuEntry[] menuEntries = _moduleReportServer.ModuleMenu;
            foreach (IMenuEntry menu in menuEntries)
            {
                menu.Checked = false;
            }


            // Precondition: the toolbar has at least six buttons and the first menu entry has at
            // least six children, otherwise an IndexOutOfRangeException is thrown. REPORT maps to
            // index 3, SERVICES to 4 and FOLDERS to 5, following the enum order. Any other value
            // leaves every flag cleared.
            switch (pScreenType)
            {
                case ReportScreenType.REPORT:
                    tlbButtons[3].Pushed = true;
                    menuEntries[0].Childs[3].Checked = true;
                    break;

                case ReportScreenType.SERVICES:
                    tlbButtons[4].Pushed = true;
                    menuEntries[0].Childs[4].Checked = true;
                    break;

                case ReportScreenType.FOLDERS:
                    tlbButtons[5].Pushed = true;
                    menuEntries[0].Childs[5].Checked = true;
                    break;
            }

            // Writing the arrays back is what publishes the cleared flags and the newly set flag
            // to the module.
            _moduleReportServer.ModuleToolBar = tlbButtons;
            _moduleReportServer.ModuleMenu = menuEntries;
        }


        #endregion

        #region Chargement d'un noeud serveur

        /// <summary>
        /// Chargement d'un node Report Server.
        /// Point d'entrée du chargement de l'ensemble des noeuds d'un node Report Server.
        /// </summary>
        /// <returns>Le panneau d'informations correspondant à ce node Report Server.</returns>
        public bool loadReportServer(XmlDocument pxmlReportServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[" + "pxmlReportServer=\"" + pxmlReportServer + "\"" + "]");

            // Returns the boolean from the inherited loadServer, not a panel.
            return this.loadServer(pxmlReportServer);
        }

        public void loadReportServerResultPane(XmlDocument pxmlReportServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[" + "pxmlReportServer=\"" + pxmlReportServer + "\"" + "]");

            // If unloadModulePanel returns false, the current panel stays and nothing else
            // happens.
            if (_console.unloadModulePanel())
            {
                // For this screen the scope pane always reloads the server, even when the document
                // already holds a ./module element. The panel is created only if that reload
                // succeeds.
                if (_moduleReportScopePane.loadReportServer(pxmlReportServer))
                {
                    _console.setModulePanel(new ReportServerPanel(_moduleReportServer, pxmlReportServer, _cfgConfig));
                }
            }
        }

        public void loadServicesResultPane(XmlDocument pxmlReportServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[" + "pxmlReportServer=\"" + pxmlReportServer + "\"" + "]");

            if (_console.unloadModulePanel())
            {
                // Short-circuit: a document that already holds ./module is used as is; otherwise
                // the scope pane must load it successfully first. DocumentElement must not be
                // null.
                if (pxmlReportServer.DocumentElement.SelectSingleNode("./module") != null || _moduleReportScopePane.loadReportServer(pxmlReportServer))
                {
                    _console.setModulePanel(new ReportServerServicesPanel(_moduleReportServer, pxmlReportServer, _cfgConfig));
                }
            }
        }

        public void loadFoldersResultPane(XmlDocument pxmlReportServer)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            if (log.IsDebugEnabled) log.Debug("[" + "pxmlReportServer=\"" + pxmlReportServer + "\"" + "]");

            if (_console.unloadModulePanel())
            {
                // Same condition as the services pane, but it installs the folders panel.
                if (pxmlReportServer.DocumentElement.SelectSingleNode("./module") != null || _moduleReportScopePane.loadReportServer(pxmlReportServer))
                {
                    _console.setModulePanel(new ReportServerFoldersPanel(_moduleReportServer, pxmlReportServer, _cfgConfig));
                }
            }
        }


        #endregion


        #region ADXADMIN Requêtes

        /// <summary>
        /// Returns one shell line: the script path, then -l language, -t and -d (both set to the
        /// component path), -p request file, -r reply file, -n 100, and stdout and stderr
        /// redirected to the out and error files. pstrLogFile is only logged.
        /// </summary>
        public override string getAdxAdminRequestCommandContent(XmlDocument pxmlServer, string pstrDistantRep, string pstrPlateform,
            string pstrReqFile, string pstrReplyFile, string pstrOutFile, string pstrErrFile, string pstrLogFile)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            if (log.IsDebugEnabled) log.Debug("[" + "pxmlServer=\"" + pxmlServer + "\"," + "pstrReqFile=\"" + pstrReqFile + "\"," +
                "pstrReplyFile=\"" + pstrReplyFile + "\"," + "pstrOutFile=\"" + pstrOutFile + "\"," +
                "pstrErrFile=\"" + pstrErrFile + "\"," + "pstrLogFile=\"" + pstrLogFile + "\"" + "]");

            // component.report.path and component.report.version are required: if either node is
            // missing, SelectSingleNode returns null and reading InnerText throws.
            string strEntreeRepLornetro = pxmlServer.DocumentElement.SelectSingleNode("./module/component.report.path").InnerText;
            // The -t and -d arguments both receive this same path.
            string strEntreeRepAdx = strEntreeRepLornetro;

            string strVersion = pxmlServer.DocumentElement.SelectSingleNode("./module/component.report.version").InnerText;
            string strEntreeAdxadmin = "";
            // An explicit component.report.adxadminpath wins; otherwise the script path is derived
            // from the component path and the platform.
            if (pxmlServer.DocumentElement.SelectSingleNode("./module/component.report.adxadminpath") != null)
            {
                strEntreeAdxadmin = pxmlServer.DocumentElement.SelectSingleNode("./module/component.report.adxadminpath").InnerText;
            }
            else
            {
                // Example: with component path P on UNIX the script is
                // P/TOOLS/ADXADMIN/adxadmin.sh. Any other platform value uses backslashes and
                // adxadmin.cmd, giving P\TOOLS\ADXADMIN\adxadmin.cmd.
                if (pstrPlateform == ConfigCST.CST_UNIX)
                {
                    strEntreeAdxadmin = strEntreeRepAdx + "/" + "TOOLS" + "/" + "ADXADMIN" + "/" + "adxadmin.sh";
                }
                else
                {
                    strEntreeAdxadmin = strEntreeRepAdx + "\\" + "TOOLS" + "\\" + "ADXADMIN" + "\\" + "adxadmin.cmd";
                }
            }

            // Only the exact, case-sensitive strings "V140" and "140" omit -dir_log. Every other
            // version, including an empty one, adds -dir_log with pstrDistantRep.
            if (strVersion == "V140" || strVersion == "140")
            {
                // Example with script S, language L, path P: "S -l L -t P -d P -p req -r rep -n
                // 100  1> out 2> err". There is a double space before 1> because two literals each
                // carry a space.
                return strEntreeAdxadmin + " -l " + _textHelper.getLang() + " -t " + strEntreeRepAdx + " -d " + strEntreeRepLornetro +
                " -p " + pstrReqFile + " -r " + pstrReplyFile + " -n 100 " +
                 " 1> " + pstrOutFile + " 2> " + pstrErrFile;
            }
            else
            {
                return strEntreeAdxadmin + " -l " + _textHelper.getLang() + " -t " + strEntreeRepAdx + " -d " + strEntreeRepLornetro +

                 " -p " + pstrReqFile + " -r " + pstrReplyFile + " -n 100 " + " -dir_log " + pstrDistantRep +

                 " 1> " + pstrOutFile + " 2> " + pstrErrFile;

            }
        }

        #endregion
    }
}
