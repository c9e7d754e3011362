/*
 * Runs one reporting-module configuration command (setconfig, resetcomponent, setadxsols,
 * addadxsols or deladxsols) as an ordered series of remote steps, and exposes a progress XML
 * document, a parameter string and a trace for an observer. The constructor derives the
 * parameters, the step list and an initial all-"wait" progress document. launch then runs the
 * steps for the command, each one run only when the previous one returned "ok", and rebuilds the
 * progress document and raises ProgressChanged around each step. Steps share a lazily opened
 * AdxInstall connection and the report component document, which majadxinstall rewrites for the
 * steps after it. Failures are reported through step statuses and the trace, not thrown.
 */
using System;
using System.IO;
using System.Collections;
using System.Text;

using System.Xml;
using System.Windows.Forms;

using BeldeLix.Console.Configuration;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.AdxComponents;
using System.Collections.Generic;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Report.Configurators
{
    /// <summary>
    /// Configurateur spécifique processus du module Reporting
    /// </summary>
    public class ReportConfigurator : IAdxConfigurator
    {
        #region Propriétés protégées de la classe ReportConfigurator
        /// <summary>configuration du module/configurateur</summary>
        protected Resources.Configuration.Config _cfgConfig;
        /// <summary>trace du configurateur</summary>
        protected MonitoredMemoryTrace _traceHelper;
        /// <summary>libellé du configurateur</summary>
        protected IText _txtHelper;
        /// <summary>composant report</summary>
        protected XmlDocument _xmlCompReport;
        /// <summary>contrôleur de la fenêtre process report</summary>
        protected ReportCtrl _reportCtrl;
        /// <summary>commande à réaliser par le configurateur</summary>
        protected string _strCommand;
        /// <summary>document xml de fonctionnement du configurateur</summary>
        protected XmlDocument _xmlCommand;
        /// <summary>solution publiée</summary>
        protected IAdxSolution _adxSolpublished;
        /// <summary>administration sur la solution à traiter</summary>
        protected AdxAdmin _adxAdmSolution;
        /// <summary>administration sur le serveur contenant l'AdxInstall</summary>
        protected AdxAdmin _adxAdmAdxInstall;
        /// <summary>document de progression</summary>
        protected XmlDocument _xmlProgress;
        /// <summary>paramètre du configurateur IHM</summary>
        protected string _strParameter;
        /// <summary>état des étapes du pogress.xml</summary>
        protected string[] _lstStepState;
        /// <summary>état des tâches du pogress.xml</summary>
        protected string[] _lstStepText;
        /// <summary>étape courante pour le configurateur</summary>
        protected int _nCurrentStep;
        #endregion
        
        #region Event de la classe ReportConfigurator
        /// <summary>delegate de l'event progress</summary>
        public event EventHandler ProgressChanged;
        #endregion
        
        /// <summary>
        /// permet de créer une instance de ReportConfigurator
        /// </summary>
        /// <param name="pxmlCompReport">composant report</param>
        /// <param name="pstrCommand">type de traitement à réaliser</param>
        /// <param name="pxmlCommand">Document xml de commande</param>
        /// <param name="padxSol">solution publiée</param>
        /// <param name="preportCtrl">contrôleur de la fenêtre report</param>
        /// <param name="pConfig">configuration du module/configurateur</param>
        public ReportConfigurator(XmlDocument pxmlCompReport, string pstrCommand, XmlDocument pxmlCommand, IAdxSolution padxSol, ReportCtrl preportCtrl, Config pConfig)
        {
            // _cfgConfig is assigned first because the text helper is obtained from it, and every
            // step label and trace message goes through that helper.
            _cfgConfig = pConfig;
            _txtHelper = Resources.RessourceHelper.getText(_cfgConfig);
            _traceHelper = new MonitoredMemoryTrace();
            
            // All inputs are stored before the three create calls, because those calls read
            // _xmlCommand, _xmlCompReport and _strCommand.
            _xmlCompReport = pxmlCompReport;
            _strCommand = pstrCommand;
            _xmlCommand = pxmlCommand;
            _reportCtrl = preportCtrl;
            _adxSolpublished = padxSol;
            
            // Order matters: createSteps fills _lstStepState and _lstStepText, which
            // createProgressFile iterates. The ProgressChanged raised from here reaches no
            // handler, since none can be attached before the constructor returns.
            createParameters();
            createSteps();
            createProgressFile();
        }
        
        /// <summary>
        /// méthode replissant le fichier de progression (similaire à celui du configurateur)
        /// </summary>
        public virtual void createProgressFile()
        {
            // Rebuilds the whole document from the two step arrays on every call, so endtime
            // always comes back empty; launch fills it only after its final rebuild. For the
            // states [run, wait] of an addadxsols run, the result is
            // <progress><header><endtime/></header><step><task>addadxsols</task><status>run</status></step><step><task>(lblStepMajPubs
            // text)</task><status>wait</status></step></progress>.
            StringBuilder _sbProgFile = new StringBuilder("<progress><header><endtime/></header>");
            for(int i = 0; i < _lstStepState.Length;i++) {
                _sbProgFile.Append("<step>");
                _sbProgFile.Append("<task>").Append(_lstStepText[i]).Append("</task>");
                _sbProgFile.Append("<status>").Append(_lstStepState[i]).Append("</status>");
                _sbProgFile.Append("</step>");
            }
            _sbProgFile.Append("</progress>");
            // A new XmlDocument replaces _xmlProgress on each call, so a reference obtained
            // earlier from XmlProgress keeps the older state.
            XmlDocument _xmlProg = new XmlDocument();
            _xmlProg.LoadXml(_sbProgFile.ToString());
            _xmlProgress = _xmlProg;
            // Observers are notified after every rebuild, including the two that launch makes
            // around each status change.
            OnProgressChanged(EventArgs.Empty);
        }
        
        /// <summary>
        /// méthode remplissant la chaine des paramètres du configurateur (pour l'ihm et le log de l'AdxAvancement)
        /// </summary>
        public virtual void createParameters()
        {
            // Produces one CRLF-terminated name=value line per element. It takes the children of
            // /x3webadmin/request/data in the command first, then the children of the module
            // element under the component's root. An element <a>1</a> yields "a=1\r\n".
            StringBuilder _sbParameter = new StringBuilder();
            // Either document may be null and is then skipped; if both are null, the parameters
            // are an empty string.
            if(_xmlCommand != null) {
                XmlNodeList _lstnodeData = _xmlCommand.SelectNodes("/x3webadmin/request/data/*");
                foreach(XmlNode _node in _lstnodeData) {
                    _sbParameter.Append(_node.LocalName).Append("=").Append(_node.InnerText).Append("\r\n");
                }
            }
            if(_xmlCompReport != null) {
                // Assumes the component document has a root element when it is non-null. The path
                // is relative to that root, unlike the absolute path used for the command
                // document.
                XmlNodeList _lstnodeData = _xmlCompReport.DocumentElement.SelectNodes("./module/*");
                foreach(XmlNode _node in _lstnodeData) {
                    _sbParameter.Append(_node.LocalName).Append("=").Append(_node.InnerText).Append("\r\n");
                }
            }
            _strParameter = _sbParameter.ToString();
        }
        
        /// <summary>
        /// méthode permettant le remplissage du tableau des état d'étapes
        /// </summary>
        public virtual void createSteps()
        {
            // Step 0 is always the command string itself, and the localized labels added after it
            // must stay in the order that launch uses for its indexes. "addadxsols" gives
            // ["addadxsols", lblStepMajPubs text]. "setconfig" gives three entries,
            // "resetcomponent" two, and "setadxsols" or any other command only one.
            ArrayList _lstSteps = new ArrayList();
            _lstSteps.Add(_strCommand);
            
            if(_strCommand == "setconfig") {
                _lstSteps.Add(_txtHelper.getText("lblStepReportAdxinstall"));
                _lstSteps.Add(_txtHelper.getText("lblStepMajPubs"));
            }
            else if(_strCommand == "addadxsols" ||
                    _strCommand == "deladxsols") {
                _lstSteps.Add(_txtHelper.getText("lblStepMajPubs"));
            }
            else if(_strCommand == "resetcomponent") {
                _lstSteps.Add(_txtHelper.getText("lblStepReportAdxinstall"));
            }
            
            // Both arrays have the same length and every state starts as "wait". launch later
            // writes "run", "ok", "ko" or "warn" into them by index.
            _lstStepText = (string[])_lstSteps.ToArray(typeof(string));
            _lstStepState = new string[_lstSteps.Count];
            for(int i =0; i < _lstSteps.Count; i++) {
                _lstStepState[i] = "wait";
            }
        }
        
        #region Implémentation des méthodes de IAdxConfigurator
        /// <summary>
        /// propriété contenant le document xml d'avancement du configurateur
        /// </summary>
        public XmlDocument XmlProgress
        {
            get
            {
                // Returns the document built by the latest createProgressFile call; launch also
                // writes the end time directly into it.
                return _xmlProgress;
            }
        }

        /// <summary>
        /// propriété contenant la liste des paramètres du configurateur
        /// </summary>
        public string ConfiguratorParameters
        {
            get
            {
                // Computed once in the constructor, so it does not reflect the later replacement
                // of _xmlCommand during a setconfig launch.
                return _strParameter;
            }
        }
        /// <summary>
        /// propriété contenant la trace du configurateur process
        /// </summary>
        public IMonitoredTrace ConfiguratorTrace
        {
            get
            {
                // The same MonitoredMemoryTrace instance receives every info, error, warning and
                // fatal message written by launch and the step methods.
                return _traceHelper;
            }
        }
        /// <summary>
        /// Entry point of the configurator interface; it only forwards to the virtual launch, so an
        /// override of launch changes what this runs.
        /// </summary>
        public void LaunchConfigurator()
        {
            launch();
        }
        /// <summary>
        /// méthode permettant le deroullement des fonctions du configurateur
        /// </summary>
        public virtual void launch()
        {
            // Stays "ok" when the command matches none of the branches below; in that case no step
            // status changes.
            string _strRes = "ok";
            string _strMessage;
            try
            {
                _traceHelper.info("---------------------------------------------------------------------");
                // Chooses the opening banner text. setadxsols and unrecognised commands get the
                // setconfig banner through the final else.
                if(_strCommand == "setconfig") {
                    _traceHelper.info( _txtHelper.getText("lblStartProgressReport"));
                }
                else if(_strCommand == "addadxsols" || 
                         _strCommand == "deladxsols") {
                    _traceHelper.info( _txtHelper.getText("lblStartMajPubReport"));
                }
                else if(_strCommand == "resetcomponent") {
                    _traceHelper.info( _txtHelper.getText("lblStartUnConfigReport"));
                }
                else {
                    _traceHelper.info( _txtHelper.getText("lblStartProgressReport"));
                }
                _traceHelper.info("---------------------------------------------------------------------");
                _traceHelper.info(_txtHelper.getText("lblStartProgress") + " " + DateTime.Now.ToString());
                
                // setconfig runs three steps: the configadxinstall request, the AdxInstall
                // directory update, then the update of every published solution.
                if(_strCommand == "setconfig")
                {
                    //config
                    _nCurrentStep = 0;
                    // Each step follows the same pattern: mark it "run", rebuild and notify,
                    // execute, store the returned status, then rebuild and notify again. An
                    // observer therefore sees both transitions for the index held in
                    // _nCurrentStep.
                    _lstStepState[_nCurrentStep] = "run";
                    createProgressFile();
                    _strRes = setconfig();
                    _lstStepState[_nCurrentStep] = _strRes;
                    createProgressFile();
                    
                    // A later step runs only on "ok"; after a "ko" its status stays "wait".
                    if(_strRes == "ok") {
                        //majadxinstall
                        _nCurrentStep = 1;
                        _lstStepState[_nCurrentStep] = "run";
                        createProgressFile();
                        _strRes = majadxinstall();
                        _lstStepState[_nCurrentStep] = _strRes;
                        createProgressFile();
                    }
                    
                    if(_strRes == "ok") {
                        //majsolutionpubs
                        _nCurrentStep = 2;
                        _lstStepState[_nCurrentStep] = "run";
                        createProgressFile();
                        // Requests the solution list with a getadxsols request built from the
                        // component document as majadxinstall left it. The reply replaces
                        // _xmlCommand through the out parameter, and majsolutionpubs reads its
                        // solutions from that reply. _adxAdmAdxInstall exists here because the two
                        // previous steps went through adxadminConnect.
                        _strMessage = _reportCtrl.AdxAdminRequest(_xmlCompReport, _adxAdmAdxInstall.AdxSadfsqCli, _reportCtrl.getXmlRequest(_xmlCompReport, "getadxsols"), out _xmlCommand);
                        // AdxAdminRequest reports success with the upper-case "OK", unlike the
                        // lower-case statuses stored in the step array.
                        if (_strMessage == "OK")
                        {
                            _strRes = majsolutionpubs();
                        }
                        else
                        {
                            _traceHelper.error(_txtHelper.getText("errLoadPubs") + "\r\n" + _strMessage);
                            _strRes = "ko";
                        }
                        _lstStepState[_nCurrentStep] = _strRes;
                        createProgressFile();
                    }
                }
                else if(_strCommand == "resetcomponent")
                {
                    _nCurrentStep = 0;
                    _lstStepState[_nCurrentStep] = "run";
                    createProgressFile();

                    _strRes = resetcomponent();
                    _lstStepState[_nCurrentStep] = _strRes;
                    createProgressFile();

                    if (_strRes == "ok")
                    {
                        //majadxinstall
                        _nCurrentStep = 1;
                        _lstStepState[_nCurrentStep] = "run";
                        createProgressFile();
                        _strRes = majadxinstall();
                        _lstStepState[_nCurrentStep] = _strRes;
                        createProgressFile();
                    }
                }
                else if(_strCommand == "setadxsols" ||
                         _strCommand == "addadxsols" ||
                         _strCommand == "deladxsols"
                       )
                {
                    //setadxsols
                    _nCurrentStep = 0;
                    _lstStepState[_nCurrentStep] = "run";
                    createProgressFile();
                    _strRes = setadxsols();
                    _lstStepState[_nCurrentStep] = _strRes;
                    createProgressFile();
                    
                    //solutionpub
                    if(_strCommand != "setadxsols" && _strRes == "ok") {
                        _nCurrentStep = 1;
                        _lstStepState[_nCurrentStep] = "run";
                        createProgressFile();
                        _strRes = solutionpub();
                        _lstStepState[_nCurrentStep] = _strRes;
                        createProgressFile();
                    }
                }
                // Connections are closed only after all steps are done, because adxadminConnect
                // reuses _adxAdmAdxInstall across steps. _adxAdmSolution holds the last solution
                // connection that a step created.
                if(_adxAdmAdxInstall != null)
                    _adxAdmAdxInstall.close();
                if(_adxAdmSolution != null)
                    _adxAdmSolution.close();
                _traceHelper.info(_txtHelper.getText("lblEndProgress") + " " + DateTime.Now.ToString());
                _traceHelper.info("---------------------------------------------------------------------");
                if(_strCommand == "setconfig") {
                    _traceHelper.info(_txtHelper.getText("lblEndProgressReport"));
                }
                else if(_strCommand == "addadxsols" || 
                         _strCommand == "deladxsols") {
                    _traceHelper.info(_txtHelper.getText("lblEndMajPubReport"));
                }
                else if(_strCommand == "resetcomponent") {
                    _traceHelper.info(_txtHelper.getText("lblEndUnConfigReport"));
                }
                else {
                    _traceHelper.info(_txtHelper.getText("lblEndProgressReport"));
                }
                _traceHelper.info("---------------------------------------------------------------------");
                // Written after the last createProgressFile, because any later rebuild would reset
                // endtime to empty. ToShortTimeString records only the time of day.
                XmlNode _nodeEndtime = _xmlProgress.SelectSingleNode("/progress/header/endtime");
                _nodeEndtime.InnerText = DateTime.Now.ToShortTimeString();
                OnProgressChanged(EventArgs.Empty);
            }
            catch(Exception ex){
                // Any exception from a step or from the tracing lands here and is not rethrown.
                // Both connections are closed and the step in _nCurrentStep is marked "ko" (step 0
                // if none had started, since the field defaults to zero). Later steps stay "wait"
                // and the end time is still set.
                if(_adxAdmAdxInstall != null)
                    _adxAdmAdxInstall.close();
                if(_adxAdmSolution != null)
                    _adxAdmSolution.close();
                _lstStepState[_nCurrentStep] = "ko";
                createProgressFile();
                XmlNode _nodeEndtime = _xmlProgress.SelectSingleNode("/progress/header/endtime");
                _nodeEndtime.InnerText = DateTime.Now.ToShortTimeString();
                OnProgressChanged(EventArgs.Empty);
                _traceHelper.fatal("configuration aborted");
                _traceHelper.fatal(ex.Message);
                // The stack trace is written only when the global debug flag is on; the message is
                // always written.
                if(Config.GDEBUG)
                    _traceHelper.fatal(ex.StackTrace);
            }
        }
        #endregion
        
        /// <summary>
        /// méthode permettant la connexion avec l'AdxAdmin sur le serveur contenant l'AdxInstall
        /// </summary>
        /// <returns>statut AdxResponse.Cod ou exception levée</returns>
        private string adxadminConnect()
        {
            // Opens the AdxInstall connection on first use; later calls return
            // AdxServeur.CST_RESPONSE_OK without contacting the server. The server name comes from
            // module/component.report.servername in the component document, and ServeurProvider
            // resolves it to host, port and credentials. The instance is stored before connect is
            // called, so it is kept whether or not the connection succeeds.
            string _strRes = "";
            
            if(_adxAdmAdxInstall == null)
            {
                Serveur _serveur = ServeurProvider.getServeur(_xmlCompReport.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText, _cfgConfig);

                _adxAdmAdxInstall = new AdxAdmin(_serveur.getHostName(), _serveur.getPort(), _serveur.getUser(), _serveur.getPwd(), _cfgConfig);
                _strRes = _adxAdmAdxInstall.connect();
                // On failure, the raw response is traced after the localized message and returned
                // unchanged, so callers compare it with CST_RESPONSE_OK.
                if(_strRes != AdxServeur.CST_RESPONSE_OK) {
                    _traceHelper.error(_txtHelper.getText("errConnectAdxAdmin"));
                    _traceHelper.error(_strRes);
                }
                return _strRes;
            }
            else
                return AdxServeur.CST_RESPONSE_OK;
        }
        
        /// <summary>
        /// méthode réalisant l'appel de l'operation configadxinstall de l'AdxAdmin
        /// </summary>
        /// <returns>OK ou KO en fonction de l'état du traitement</returns>
        public string setconfig()
        {
            // Every step method starts with adxadminConnect and maps any non-OK answer to "ko",
            // which stops the launch sequence.
            string _strResult = adxadminConnect();
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgBeginSetConfig"));
            XmlDocument _xmlReply = null;
            // Sends the command document exactly as received to the AdxInstall server. Only the
            // returned status string is checked; the reply document is not examined.
            string _strMessage = _reportCtrl.AdxAdminRequest(_xmlCompReport, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out _xmlReply);
            if (_strMessage != "OK")
            {
                _traceHelper.error(_txtHelper.getText("errSetConfig"));
                _traceHelper.error(_strMessage);
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgEndSetConfig"));

            return "ok";
        }
        
        /// <summary>
        /// méthode réalisant l'appel de l'operation setadxsols de l'AdxAdmin
        /// </summary>
        /// <returns>OK ou KO en fonction de l'état du traitement</returns>
        public string setadxsols()
        {
            string _strResult = adxadminConnect();
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgBeginAdxSol"));
            XmlDocument _xmlReply = null;
            // Same request path as setconfig: the caller's command document goes unchanged to the
            // AdxInstall server, and only the status string is checked.
            string _strMessage = _reportCtrl.AdxAdminRequest(_xmlCompReport, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out _xmlReply);
            if (_strMessage != "OK")
            {
                _traceHelper.error(_txtHelper.getText("errAdxSol"));
                _traceHelper.error(_strMessage);
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgEndAdxSol"));

            return "ok";
        }

        /// <summary>
        /// méthode réalisant l'appel de l'operation resetreport de l'AdxAdmin
        /// </summary>
        /// <returns>OK ou KO en fonction de l'état du traitement</returns>
        public string resetcomponent()
        {
            string _strResult = adxadminConnect();
            if (_strResult != AdxServeur.CST_RESPONSE_OK)
            {
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgBeginResetComponent"));
            XmlDocument _xmlReply = null;
            // The caller's command document is forwarded as it is, and a non-OK status is traced
            // and turned into "ko".
            string _strMessage = _reportCtrl.AdxAdminRequest(_xmlCompReport, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out _xmlReply);
            if (_strMessage != "OK")
            {
                _traceHelper.error(_txtHelper.getText("errSetConfig"));
                _traceHelper.error(_strMessage);
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgEndResetComponent"));

            return "ok";
        }
        
        /// <summary>
        /// méthode permettant la mise à jour de l'annuaire composant (AdxInstall)
        /// </summary>
        /// <returns>statut ok ou ko en fonction de l'état du traitement</returns>
        public string majadxinstall()
        {
            // Reads the AdxInstall directory, updates the report component's entry and writes the
            // whole directory back. Along the way it replaces the module element of _xmlCompReport
            // with the updated component.
            _traceHelper.info(_txtHelper.getText("msgBeginAdxInsUpdate"));
            
            string _strResult = adxadminConnect();
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                return "ko";
            }
            
            CAdxInstall _adxInstall =null;
            // _adxInstall is filled through the out parameter and is used only after the status
            // check.
            _strResult = _adxAdmAdxInstall.getAdxInstall(out _adxInstall);
            if(_strResult != AdxServeur.CST_RESPONSE_OK)
            {
                _traceHelper.error(_txtHelper.getText("errCanGetAdxInstall"));
                _traceHelper.error(_strResult);
                return "ko";
            }
            //recherche du composant
            IAdxComponent _adxComponent = null;
            // Matches on the module's name attribute and the REPORT family. The loop has no break,
            // so when several components match, the last one is used.
            string _strReportName = _xmlCompReport.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText;

            foreach(IAdxComponent _comp in _adxInstall.Components)
            {
                if(_comp.Name == _strReportName && _comp.Family == "REPORT") {
                    _adxComponent = _comp;
                }
            }
            
             if(_adxComponent == null)
            {
                _traceHelper.error(_txtHelper.getText("errCompNotFoundAdxInstall"));
                _traceHelper.error(_strResult);
                return "ko";
            }
            
            // setconfig activates the component and stores the process server port from the
            // original request. In setconfig this runs before step 2 replaces _xmlCommand with the
            // getadxsols reply, so the request path still resolves. Any other command sets the
            // status to idle and the port to empty.
            if(_strCommand == "setconfig") {
                _adxComponent.dictionnarySet("component.report.installstatus", "active");
                string _strportps = _xmlCommand.SelectSingleNode("/x3webadmin/request/data/all.processsrv.srvport").InnerText;

                // The key is added when absent and overwritten when present, so the entry exists
                // afterwards in both cases.
                if (!_adxComponent.dictionnaryContainsKey("report.service.printport"))
                    _adxComponent.dictionnaryAdd("report.service.printport", _strportps);
                else
                    _adxComponent.dictionnarySet("report.service.printport", _strportps);
            }
            else {
                _adxComponent.dictionnarySet("component.report.installstatus", "idle");
                if (!_adxComponent.dictionnaryContainsKey("report.service.printport"))
                    _adxComponent.dictionnaryAdd("report.service.printport", "");
                else
                    _adxComponent.dictionnarySet("report.service.printport", "");
            }
            // Replaces the module element with the component's serialized form, so the later
            // getadxsols request and the solution updates see the new status and port. This
            // happens before setAdxInstall, so the in-memory document has already changed even if
            // the write-back fails.
            _xmlCompReport.DocumentElement.RemoveChild(_xmlCompReport.DocumentElement.SelectSingleNode("./module"));
            XmlNode _nodeComponentReport = _xmlCompReport.ImportNode(_adxComponent.toXml().DocumentElement, true);
            _xmlCompReport.DocumentElement.AppendChild( _nodeComponentReport);
            
            // Writes back the complete directory object, which holds the component modified above.
            _strResult = _adxAdmAdxInstall.setAdxInstall(_adxInstall);
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                _traceHelper.error(_txtHelper.getText("errPutAdxInstall"));
                _traceHelper.error(_strResult);
                return "ko";
            }
            
            _traceHelper.info(_txtHelper.getText("msgEndAdxInsUpdate"));
            return "ok";
        }

        /// <summary>
        /// méthode permettant la mise à jour des solutions publiées
        /// </summary>
        /// <returns>statut ok ou warn en fonction de l'état du traitement</returns>
        public string majsolutionpubs()
        {
            // Updates the report component inside each published solution's solution.xml. A
            // failure for one solution is traced and turns the result into "warn" without stopping
            // the loop. The method returns "ko" only when the AdxInstall connection fails, and
            // "ok" only when every solution succeeded or there were none.
            string _strRes = "ok";
            string _strResult = adxadminConnect();
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgBeginMajSolsPub"));
            
            // Solutions are read from the request data first. When there are none, they come from
            // the reply data, which is where the getadxsols answer that launch stored in
            // _xmlCommand carries them.
            XmlNodeList _lstSolution = _xmlCommand.SelectNodes("/x3webadmin/request/data/solutions/solution");
            if(_lstSolution.Count == 0)
                _lstSolution = _xmlCommand.SelectNodes("/x3webadmin/reply/data/solutions/solution");
            
            foreach(XmlNode _nodeSolution in _lstSolution){
                string _strResultSolName = _nodeSolution.Attributes["id"].InnerText;
                
                _traceHelper.info(_txtHelper.getText("msgMajSolsPub") + " - " + _strResultSolName);
            
                // The solution's server is the host of the connexion flagged applisrv='yes'; this
                // node and the id attributes are assumed to be present.
                string _strHost = _nodeSolution.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText;
                Serveur _serveurSol = ServeurProvider.getServeur(_strHost, _cfgConfig);
                
                try {
                    // _adxAdmSolution is replaced on each iteration. Every path after a successful
                    // construction closes it before the next iteration, so only one solution
                    // connection is open at a time.
                    _adxAdmSolution = new AdxAdmin(_serveurSol.getHostName(), _serveurSol.getPort(), _serveurSol.getUser(), _serveurSol.getPwd(), _cfgConfig);
                }catch(Exception ex) {
                    _traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + _serveurSol.getHostName() + ")");
                    _traceHelper.error(ex.Message);
                    _strRes = "warn";
                    continue;
                }
                _strResult = _adxAdmSolution.connect();
                if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                    _adxAdmSolution.close();
                    _traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + _serveurSol.getHostName() + ")");
                    _traceHelper.error(_strResult);
                    _strRes = "warn";
                    continue;
                }
                
                CAdxSolutionList _adxSolList = null;
                _strResult = _adxAdmSolution.getListSolution(out _adxSolList);
                if(_strResult != AdxServeur.CST_RESPONSE_OK)
                {
                    _adxAdmSolution.close();
                    _traceHelper.error(_txtHelper.getText("errCanGetListSolution") + " - (" + _serveurSol.getHostName() + ")");
                    _traceHelper.error(_strResult);
                    _strRes = "warn";
                    continue;
                }
                //recherche de la solution
                IAdxSolution _adxSol = null;
                // Matched by name only. Without a break, the last solution with that name wins; a
                // solution that is not found counts as a warning.
                foreach(IAdxSolution _adxSolA in _adxSolList.Values)
                {
                    if(_adxSolA.Name == _strResultSolName) {
                        _adxSol = _adxSolA;
                    }
                }
                if(_adxSol == null)
                {
                    _adxAdmSolution.close();
                    _traceHelper.error(_txtHelper.getText("errCantVerifySolutionList")  + " - (" + _strResultSolName + ")");
                    _strRes = "warn";
                    continue;
                }
                //appel de getfile
                string _strResultPathSol = _adxSol.ConfigPath;
                if(_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
                    _strResultPathSol += ConfigCST.CST_UNIX_SEP + "solution.xml";
                else
                    _strResultPathSol += ConfigCST.CST_WIN32_SEP + "solution.xml";

                _traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + _adxSol.Name + ")");
                byte[] _lstDataLocalSol = null;
                // The file bytes are fetched through the AdxSadfsqCli of the solution server's
                // connection, not the AdxInstall one.
                _strResult = _adxAdmSolution.AdxSadfsqCli.getFile(_strResultPathSol, out _lstDataLocalSol);
                if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                    _traceHelper.error(_txtHelper.getText("errCanGetSolution"));
                    _traceHelper.error(_strResult);
                    _adxAdmSolution.close();
                    _strRes = "warn";
                    continue;
                }
                
                XmlDocument _xmldocLocalSol = new XmlDocument();
                // With XmlResolver set to null, Load does not fetch external DTDs or entities
                // referenced by the file. A parse error counts as a warning for this solution
                // only.
                _xmldocLocalSol.XmlResolver = null;
                try {
                    _xmldocLocalSol.Load(new MemoryStream(_lstDataLocalSol));
                }catch(Exception ex) {
                    _traceHelper.error(_txtHelper.getText("errInvalidXml"));
                    _traceHelper.error(ex.Message);
                    _adxAdmSolution.close();
                    _strRes = "warn";
                    continue;
                }

                // _adxSolPubs is the solution object that is modified and saved below.
                CAdxSolution _adxSolPubs = new CAdxSolution(_cfgConfig);
                _adxSolPubs.fromXml(_xmldocLocalSol);
                CAdxSolution _adxSol2 = new CAdxSolution(_cfgConfig);
                _adxSol2.fromXml(_xmldocLocalSol);
                
                
                CAdxComponent _adxComponentReport = new CAdxComponent(_cfgConfig);
                XmlDocument _xmlModuleReport = new XmlDocument();
                // The module element is parsed into a standalone document so that fromXml receives
                // the module as its root. After majadxinstall in setconfig, it holds the updated
                // component.
                _xmlModuleReport.LoadXml(_xmlCompReport.DocumentElement.SelectSingleNode("./module").OuterXml);
                _adxComponentReport.fromXml(_xmlModuleReport);
                // on cherche le composant report dans la solution de la liste locale
                IAdxComponent _adxcompSolInstallmodule = null;
                // A solution entry matches only when name, type and family all agree with the
                // report component and both server names give the same Serveur.getFullHostName
                // result; the first match ends the search.
                foreach(IAdxComponent _comp in _adxSolPubs.Components){
                    if(_comp.Name == _adxComponentReport.Name) {
                        if(_comp.Type == _adxComponentReport.Type) {
                            if(_comp.Family == _adxComponentReport.Family) {
                                if(Serveur.getFullHostName(_comp.ServerName, _cfgConfig) == Serveur.getFullHostName(_adxComponentReport.ServerName, _cfgConfig))
                                {
                                   
                                    _adxcompSolInstallmodule = _comp;
                                    break;
                                }
                            }
                        }
                    }
                }

                XmlDocument _xmlModuleReport2 = new XmlDocument();
                // A separate parse of the module XML supplies the data loaded into the found or
                // newly created component.
                _xmlModuleReport2.LoadXml(_xmlCompReport.DocumentElement.SelectSingleNode("./module").OuterXml);
                // A component that is not found is added to the solution from the module XML, with
                // a warning; an existing one is reloaded from the same XML. Either way, the saved
                // solution carries the current report settings.
                if(_adxcompSolInstallmodule == null) {
                    _traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
                    _adxAdmSolution.close();
                    _adxcompSolInstallmodule = new CAdxComponent(_cfgConfig);
                    _adxcompSolInstallmodule.fromXml(_xmlModuleReport2);
                    _adxSolPubs.Components.Add(_adxcompSolInstallmodule);
                }
                else {    
                     _adxcompSolInstallmodule.fromXml(_xmlModuleReport2);
                }
                // The solution is saved through the report controller; a failure here is a warning
                // for this solution only.
                _strResult = _reportCtrl.SaveSolutionXmlAndJson(_adxSolPubs, _cfgConfig);
                if(_strResult != AdxServeur.CST_RESPONSE_OK)
                {
                    _traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + _strResult);
                    _adxAdmSolution.close();
                    _strRes = "warn";
                    continue;
                }
                _adxAdmSolution.close();
            }
            
            _traceHelper.info(_txtHelper.getText("msgEndMajSolsPub"));
                
            return _strRes;
        }
        
        /// <summary>
        /// méthode permettant l'action add/del d'une solution publiéeavec le composant à publier
        /// </summary>
        /// <returns>statut ok ou warn en fonction de l'état du traitement</returns>
        public string solutionpub()
        {
            // Applies addadxsols or deladxsols to the single solution given to the constructor. It
            // returns "ko" only when the AdxInstall connection fails. Any failure on the solution
            // side returns "warn" at once, with the connection closed if it had been opened.
            string _strRes = "ok";
            string _strResult = adxadminConnect();
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                return "ko";
            }
            _traceHelper.info(_txtHelper.getText("msgBeginMajSolPub"));
            
            // Unlike majsolutionpubs, the name, server and ConfigPath come from the IAdxSolution
            // passed in, not from a solution list read on the server.
            string _strSolName   = _adxSolpublished.Name;
            string _strMessage = _txtHelper.getText("msgMajSolPub");
            _traceHelper.info(_strMessage + " - " + _strSolName);
            
            string _strHost = _adxSolpublished.Server;
            Serveur _serveurSol = ServeurProvider.getServeur(_strHost, _cfgConfig);
            
            try {
                _adxAdmSolution = new AdxAdmin(_serveurSol.getHostName(), _serveurSol.getPort(), _serveurSol.getUser(), _serveurSol.getPwd(), _cfgConfig);
            }catch(Exception ex) {
                _traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + _serveurSol.getHostName() + ")");
                _traceHelper.error(ex.Message);
                _strRes = "warn";
                return _strRes;
            }
            _strResult = _adxAdmSolution.connect();
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                _adxAdmSolution.close();
                _traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + _serveurSol.getHostName() + ")");
                _traceHelper.error(_strResult);
                _strRes = "warn";
                return _strRes;
            }
            
            IAdxSolution _adxSol = _adxSolpublished;
            string _strResultPathSol = _adxSol.ConfigPath;
            // The path is built as in majsolutionpubs: ConfigPath plus solution.xml, with the Unix
            // or Windows separator of the solution server.
            if(_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
                _strResultPathSol += ConfigCST.CST_UNIX_SEP + "solution.xml";
            else
                _strResultPathSol += ConfigCST.CST_WIN32_SEP + "solution.xml";

            _traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + _adxSol.Name + ")");
            byte[] _lstDataLocalSol = null;
            _strResult = _adxAdmSolution.AdxSadfsqCli.getFile(_strResultPathSol, out _lstDataLocalSol);
            if(_strResult != AdxServeur.CST_RESPONSE_OK) {
                _traceHelper.error(_txtHelper.getText("errCanGetSolution"));
                _traceHelper.error(_strResult);
                _adxAdmSolution.close();
                _strRes = "warn";
                return _strRes;
            }
            
            XmlDocument _xmldocLocalSol = new XmlDocument();
            _xmldocLocalSol.XmlResolver = null;
            try {
                _xmldocLocalSol.Load(new MemoryStream(_lstDataLocalSol));
            }catch(Exception ex) {
                _traceHelper.error(_txtHelper.getText("errInvalidXml"));
                _traceHelper.error(ex.Message);
                _adxAdmSolution.close();
                _strRes = "warn";
                return _strRes;
            }

            CAdxSolution _adxSolPubs = new CAdxSolution(_cfgConfig);
            _adxSolPubs.fromXml(_xmldocLocalSol);
            CAdxSolution _adxSol2 = new CAdxSolution(_cfgConfig);
            _adxSol2.fromXml(_xmldocLocalSol);
            
            
            CAdxComponent _adxComponentReport = new CAdxComponent(_cfgConfig);
            XmlDocument _xmlModuleReport = new XmlDocument();
            _xmlModuleReport.LoadXml(_xmlCompReport.DocumentElement.SelectSingleNode("./module").OuterXml);
            _adxComponentReport.fromXml(_xmlModuleReport);
            // on cherche le composant report dans la solution de la liste locale
            IAdxComponent _adxcompSolInstallmodule = null;
            // Same four-way match as in majsolutionpubs; the break keeps the first match.
            foreach(IAdxComponent _comp in _adxSolPubs.Components){
                if(_comp.Name == _adxComponentReport.Name) {
                    if(_comp.Type == _adxComponentReport.Type) {
                        if(_comp.Family == _adxComponentReport.Family) {
                            if(Serveur.getFullHostName(_comp.ServerName, _cfgConfig) == Serveur.getFullHostName(_adxComponentReport.ServerName, _cfgConfig))
                            {
                               
                                _adxcompSolInstallmodule = _comp;
                                break;
                            }
                        }
                    }
                }
            }

            XmlDocument _xmlModuleReport2 = new XmlDocument();
            _xmlModuleReport2.LoadXml(_xmlCompReport.DocumentElement.SelectSingleNode("./module").OuterXml);
            // Outcome by command and match: addadxsols adds the component when absent and reloads
            // it from the module XML when present. deladxsols removes it when present and only
            // warns when absent. The solution is saved in all four cases.
            if(_adxcompSolInstallmodule == null) {
                if(_strCommand == "addadxsols") {
                    _adxcompSolInstallmodule = new CAdxComponent(_cfgConfig);
                    _adxcompSolInstallmodule.fromXml(_xmlModuleReport2);
                    _adxSolPubs.Components.Add(_adxcompSolInstallmodule);
                }
                else
                    _traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
            }
            else {
                if(_strCommand == "addadxsols")
                    _adxcompSolInstallmodule.fromXml(_xmlModuleReport2);
                else
                    _adxSolPubs.Components.Remove(_adxcompSolInstallmodule);
            }
            // Saved even when deladxsols found nothing to remove, in which case the unchanged
            // solution is written.
            _strResult = _reportCtrl.SaveSolutionXmlAndJson(_adxSolPubs, _cfgConfig);
            if(_strResult != AdxServeur.CST_RESPONSE_OK)
            {
                _traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + _strResult);
                _adxAdmSolution.close();
                _strRes = "warn";
                return _strRes;
            }
            _adxAdmSolution.close();
                
            _traceHelper.info(_txtHelper.getText("msgEndMajSolPub"));

            return _strRes;
        }
        
        /// <summary>
        /// Permet la notification de l'event progress
        /// </summary>
        /// <param name="e">pramètre de l'envoi de la notification</param>
        protected virtual void OnProgressChanged(EventArgs e) {
            // Handlers run synchronously on the thread that called launch or the constructor. With
            // no subscribers the event is null and nothing is raised.
            if(ProgressChanged != null) {
                ProgressChanged(this, e);
            }
        }
    }//classe
}//namespace
