/*
 * Runs a remote, multi-step job on application folders. One mode saves a folder's tables,
 * sequences and optionally a database export into a save (SVG) subfolder, packs the folder into
 * split .tar.gz volumes, moves them to a destination solution and unpacks them there. The other
 * mode (type "5") changes a folder's database password and regenerates its connection file. Every
 * step builds shell or batch text and runs it on a server through a SadFsq client that
 * sadfsqConnect creates on first use and keeps in _sadfsqSolutionSrc or _sadfsqSolutionDest until
 * the launch method closes it. The constructors must call createParameters, createSteps and then
 * createProgressFile, because the progress XML is built from the step arrays. launch and
 * launchFolderPwd advance _nCurrentStep in the same order that createSteps listed the labels, and
 * rebuild _xmlProgress after each state change.
 */
using System;
using System.Collections;
using System.Text;

using System.Xml;
using System.IO;

using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Comm;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Configuration;

namespace BeldeLix.Console.Solution.Configurators
{
    /// <summary>
    /// Step methods report their outcome as "ok", "warn" or "ko" and write details to _traceHelper.
    /// The launch methods chain the steps and stop at the first result they do not accept. Only
    /// those launch methods catch exceptions.
    /// </summary>
    internal class FolderConfigurator : IAdxConfigurator
    {
        // Les constantes de nom de parametres
        public static readonly string CST_EXTRACT_CONFIG = "1";
        /// <summary>
        /// Type codes compared with _strTypeConfig: "1" only extracts into the SVG folder, "2"
        /// extracts and then transfers, and "3" only archives, transfers and expands. The literal
        /// "5" selects the password flow and is tested directly rather than through a constant.
        /// </summary>
        public static readonly string CST_TRANSFERT_CONFIG = "3";
        public static readonly string CST_EXTRACT_AND_TRANSFERT_CONFIG = "2";

        // Les variables de classe
        protected Config _cfgConfig;
        /// <summary>
        /// Collects every info, warning, error and fatal message of the run. ConfiguratorTrace
        /// exposes it as IMonitoredTrace.
        /// </summary>
        protected MonitoredMemoryTrace _traceHelper;
        protected IText _txtHelper;
        /// <summary>
        /// Source and destination solutions. The five-argument constructor passes the same solution
        /// for both, so the Name comparisons in archiveCreate, archiveExpand and launch treat that
        /// case as same-solution.
        /// </summary>
        protected IAdxSolution _adxSolutionSrc;
        protected IAdxSolution _adxSolutionDest;
        /// <summary>
        /// Remote clients that stay null until sadfsqConnect succeeds. Once set, they are reused by
        /// every later step until launch or launchFolderPwd closes them.
        /// </summary>
        protected SadFsq _sadfsqSolutionSrc;
        protected SadFsq _sadfsqSolutionDest;
        /// <summary>
        /// Rebuilt from scratch by each createProgressFile call. An endtime written into it is lost
        /// if createProgressFile runs again afterwards.
        /// </summary>
        protected XmlDocument _xmlProgress;

        /// <summary>
        /// The key=value block built by createParameters and returned by ConfiguratorParameters.
        /// </summary>
        protected String _strParameter;
        protected String[] _strOptions;

        /// <summary>
        /// Folder name, relative to the source solution's ConfigPath. The password flow passes it
        /// as the user or schema name.
        /// </summary>
        protected string _strParameterFolder;
        /// <summary>
        /// New password for the type "5" flow. Only the five-argument constructor sets it.
        /// </summary>
        protected string _strParameterPwdFolder;

        /// <summary>
        /// Name of the save subfolder created inside the folder. launch builds
        /// ConfigPath/folder/SVG from it.
        /// </summary>
        protected string _strParameterSVGFolder;
        /// <summary>
        /// A non-empty value makes launch repeat each step for this second folder, using its own
        /// table lists and its own SVG subfolder.
        /// </summary>
        protected string _strParameterFolderHisto;
        protected string _strParameterSVGFolderHisto;

        /// <summary>
        /// Target names used when the folder is renamed on the destination. Only the
        /// eleven-argument constructor sets them; otherwise they stay null.
        /// </summary>
        protected string _strParameterNewFolder;
        protected string _strParameterNewFolderHisto;

        /// <summary>
        /// Adds the database export step. It also makes the sequence steps read real sequence
        /// values even when _bSVGNoData is set.
        /// </summary>
        protected bool _bUseImp;
        /// <summary>
        /// When true, empty .dat files replace the valfil data extraction, and sequence files get
        /// the value 1 unless _bUseImp is set.
        /// </summary>
        protected bool _bSVGNoData;

        /// <summary>
        /// Read as stored in the database component's dictionary. Every use passes it through
        /// AdxServeur.decryptPasswd first.
        /// </summary>
        protected string _strDBAdminPasswd;

        /// <summary>
        /// Written under the svg key of the parameter block. It holds the same value as
        /// _strParameterSVGFolder.
        /// </summary>
        protected string _strSVG;

        /// <summary>
        /// The type code ("1", "2", "3" or "5") that selects both the step list and the flow
        /// LaunchConfigurator runs.
        /// </summary>
        protected string _strTypeConfig;

        /// <summary>
        /// Parallel arrays with one entry per step: the display label, and the state ("wait",
        /// "run", "ok", "warn" or "ko").
        /// </summary>
        protected String[] _lstStepState;
        protected String[] _lstStepText;
        /// <summary>
        /// Index of the step being run. It starts at -1 so that the first increment points at entry
        /// 0.
        /// </summary>
        protected int _nCurrentStep;

        /// <summary>
        /// Constructor for the type "5" password flow. Source and destination are the same
        /// solution, and no SVG, history or new-folder names are set. Those fields stay null, and
        /// StringBuilder.Append(null) leaves their values empty in the parameter block.
        /// </summary>
        public FolderConfigurator(IAdxSolution padxSol, string pstrFolder, string pstrNewPwd, string pstrConfig, Config pConfig)
        {
            _cfgConfig = pConfig;
            _txtHelper = RessourceHelper.getText(_cfgConfig);
            _traceHelper = new MonitoredMemoryTrace();

            _adxSolutionSrc = padxSol;
            _adxSolutionDest = padxSol;

            // ORACLE solutions keep the admin password under sqlsystempwd. Every other database
            // type uses sqlinternalpwd.
            if (padxSol.ComponentDatabase.Type == "ORACLE")
            {
                _strDBAdminPasswd = padxSol.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd");
            }
            else
            {
                _strDBAdminPasswd = padxSol.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd");
            }

            this._strParameterFolder = pstrFolder;
            this._strParameterPwdFolder = pstrNewPwd;
            this._strTypeConfig = pstrConfig;

            // The order matters. createSteps needs _txtHelper and _strTypeConfig, and
            // createProgressFile walks _lstStepState, which would still be null before
            // createSteps.
            createParameters();
            createSteps();
            createProgressFile();
        }

        /// <summary>
        /// The chained constructor runs first, including the parameter, step and progress setup.
        /// The new-folder names are assigned only after that, so they never appear in the parameter
        /// block.
        /// </summary>
        public FolderConfigurator(IAdxSolution padxSolSrc, IAdxSolution padxSolDest, string pstrConfig, bool pbUseImp, bool pbSVGNoData, string pstrFolder, string pstrFolderHisto, string pstrNewFolder, string pstrNewFolderHisto, string pstrSVG, Config pConfig)
            : this(padxSolSrc, padxSolDest, pstrConfig, pbUseImp, pbSVGNoData, pstrFolder, pstrFolderHisto, pstrSVG, pConfig)
        {
            this._strParameterNewFolder = pstrNewFolder;
            this._strParameterNewFolderHisto = pstrNewFolderHisto;
        }
        /// <summary>
        /// Constructor for the extract and transfer flows. It may be given distinct source and
        /// destination solutions. The admin password is always taken from the source database.
        /// </summary>
        public FolderConfigurator(IAdxSolution padxSolSrc, IAdxSolution padxSolDest, string pstrConfig, bool pbUseImp, bool pbSVGNoData, string pstrFolder, string pstrFolderHisto, string pstrSVG, Config pConfig)
        {
            _cfgConfig = pConfig;
            _txtHelper = RessourceHelper.getText(_cfgConfig);
            _traceHelper = new MonitoredMemoryTrace();

            _adxSolutionSrc = padxSolSrc;
            _adxSolutionDest = padxSolDest;

            _strTypeConfig = pstrConfig;
            _bUseImp = pbUseImp;
            _bSVGNoData = pbSVGNoData;

            if (padxSolSrc.ComponentDatabase.Type == "ORACLE")
            {
                _strDBAdminPasswd = padxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd");
            }
            else
            {
                _strDBAdminPasswd = padxSolSrc.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd");
            }

            _strParameterFolder = pstrFolder;
            _strParameterFolderHisto = pstrFolderHisto;

            _strParameterSVGFolder = pstrSVG;
            // The history folder gets an SVG subfolder of the same name, placed under the history
            // folder instead of the main one.
            _strParameterSVGFolderHisto = pstrSVG;

            _strSVG = pstrSVG;

            createParameters();
            createSteps();
            createProgressFile();
        }

        /// <summary>
        /// Dispatches on the type code. "5" runs only the password steps, and every other value
        /// goes to launch, which decides from the same code which parts to execute.
        /// </summary>
        public void LaunchConfigurator()
        {
            //si on contribue le folder
            if (_strTypeConfig == "5")
            {
                launchFolderPwd();
            }
            else
            {                

                launch();
            }
        }
        public event EventHandler ProgressChanged;
        /// <summary>
        /// Raised after each progress rebuild and after the end time is stamped, so a subscriber
        /// can re-read XmlProgress.
        /// </summary>
        protected virtual void OnProgressChanged(EventArgs e)
        {
            if (ProgressChanged != null)
                ProgressChanged(this, e);
        }

        // Les getters and setters
        public XmlDocument XmlProgress
        {
            get
            {
                return _xmlProgress;
            }
        }

        /// <summary>
        /// Returns the CRLF-separated key=value block fixed at construction time. It does not
        /// change as the run proceeds.
        /// </summary>
        public string ConfiguratorParameters
        {
            get
            {
                return _strParameter;
            }
        }

        /// <summary>
        /// Exposes the live trace so a caller can follow messages while a launch method runs.
        /// </summary>
        public IMonitoredTrace ConfiguratorTrace
        {
            get
            {
                return _traceHelper as IMonitoredTrace;
            }
        }

        #region Steps & Progress

        /// <summary>
        /// Preparer le document d'avancement
        /// </summary>
        public virtual void createProgressFile()
        {
            // Step labels and states are inserted as raw text. They must not contain XML markup
            // characters, or LoadXml throws. A run with no steps produces a document holding only
            // the header.
            StringBuilder sbFile = new StringBuilder("<progress><header><endtime/></header>");
            for (int nIndex = 0; nIndex < _lstStepState.Length; nIndex++)
            {
                sbFile.Append("<step>");
                sbFile.Append("<task>").Append(_lstStepText[nIndex]).Append("</task>");
                sbFile.Append("<status>").Append(_lstStepState[nIndex]).Append("</status>");
                sbFile.Append("</step>");
            }
            sbFile.Append("</progress>");

            XmlDocument xmlDoc = new XmlDocument();
            // A fresh XmlDocument replaces the previous one on each call, so readers holding the
            // old reference do not see later updates.
            xmlDoc.LoadXml(sbFile.ToString());
            _xmlProgress = xmlDoc;

            // Listeners are notified even during construction, before any caller could have
            // subscribed.
            OnProgressChanged(EventArgs.Empty);
        }


        /// <summary>
        /// Preparer les parametres de la configuration
        /// </summary>
        public virtual void createParameters()
        {
            StringBuilder sbParams = new StringBuilder();
            // Each entry is a key, "=", its value and CRLF. For example, with type "2" the first
            // line is software.lornetro.typeconfig=2.
            sbParams.Append("software.lornetro.typeconfig")
                    .Append("=")
                    .Append(_strTypeConfig)
                    .Append("\r\n");
            sbParams.Append("software.lornetro.solution.source.name")
            .Append("=")
            .Append(_adxSolutionSrc.Name)
                    .Append("\r\n");
            sbParams.Append("software.lornetro.solution.source.server")
            .Append("=")
            .Append(_adxSolutionSrc.Server)
                    .Append("\r\n");
            sbParams.Append("software.lornetro.solution.source.version")
            .Append("=")
            .Append(_adxSolutionSrc.ComponentApplication.Version)
                    .Append("\r\n");

            sbParams.Append("software.lornetro.solution.dest.name")
            .Append("=")
            .Append(_adxSolutionDest.Name)
                    .Append("\r\n");
            sbParams.Append("software.lornetro.solution.dest.server")
            .Append("=")
            .Append(_adxSolutionDest.Server)
                    .Append("\r\n");
            sbParams.Append("software.lornetro.solution.dest.version")
            .Append("=")
            .Append(_adxSolutionDest.ComponentApplication.Version)
                    .Append("\r\n");

            // The folder and histo keys both take their value from _strParameterFolder.
            sbParams.Append("software.lornetro.parameter.folder")
                    .Append("=")
                    .Append(_strParameterFolder)
                    .Append("\r\n");
            sbParams.Append("software.lornetro.parameter.histo")
                    .Append("=")
                    .Append(_strParameterFolder)
                    .Append("\r\n");
            sbParams.Append("software.lornetro.parameter.svg")
                    .Append("=")
                    .Append(_strSVG)
                    .Append("\r\n");
            // The bool is appended through its ToString, giving "True" or "False".
            sbParams.Append("software.lornetro.paramter.useimp")
                    .Append("=")
                    .Append(_bUseImp)
                    .Append("\r\n");
            // The password is written in the same form it is stored in the dictionary, not the
            // decrypted form.
            sbParams.Append("software.lornetro.parameter.dbpass")
                    .Append("=")
                    .Append(_strDBAdminPasswd)
                    .Append("\r\n");

            _strParameter = sbParams.ToString();
        }

        /// <summary>
        /// Preparer les etapes de la configuration
        /// </summary>
        public virtual void createSteps()
        {
            // Builds the label list in exactly the order launch and launchFolderPwd advance
            // _nCurrentStep. Adding or reordering a label here needs the matching change there, or
            // states land on the wrong label.
            ArrayList lstSteps = new ArrayList();

            // Donnees des tables
            if (_strTypeConfig == CST_EXTRACT_CONFIG || _strTypeConfig == CST_EXTRACT_AND_TRANSFERT_CONFIG)
            {
                lstSteps.Add(_txtHelper.getText("lblStepCreSVG"));
                lstSteps.Add(_txtHelper.getText("lblStepGetTblLst"));
                lstSteps.Add(_txtHelper.getText("lblStepExportTables"));
                lstSteps.Add(_txtHelper.getText("lblStepExportSeq"));
                lstSteps.Add(_txtHelper.getText("lblStepExportSrf"));
                // launch runs expDBase only when _bUseImp is true, so the label is added under the
                // same condition to keep the indexes aligned.
                if (_bUseImp)
                {
                    lstSteps.Add(_txtHelper.getText("lblStepExportDB"));
                }
            }

            // The archive, transfer and expand labels follow the extraction labels for type "2",
            // or stand alone for type "3".
            if (_strTypeConfig == CST_EXTRACT_AND_TRANSFERT_CONFIG || _strTypeConfig == CST_TRANSFERT_CONFIG)
            {
                lstSteps.Add(_txtHelper.getText("lblStepCreArch"));
                lstSteps.Add(_txtHelper.getText("lblStepTranArch"));
                lstSteps.Add(_txtHelper.getText("lblStepExplArch"));
            }

            //si on contribue en dev le folder
            if (_strTypeConfig == "5")
            {
                lstSteps.Add(_txtHelper.getText("lblStepDBPwd"));
                lstSteps.Add(_txtHelper.getText("lblStepAdxFile"));
                lstSteps.Add(_txtHelper.getText("lblStepAdxFileBatch"));
            }
            // Creation des etapes
            _lstStepText = (string[])lstSteps.ToArray(typeof(System.String));
            _lstStepState = new string[lstSteps.Count];
            for (int nIndex = 0; nIndex < lstSteps.Count; nIndex++)
            {
                _lstStepState[nIndex] = "wait";
            }
        }
        #endregion

        #region Outils réseau
        /// <summary>
        /// The two wrappers let every step connect its side through the shared field. Whichever
        /// wrapper runs first creates the client, and later calls reuse it.
        /// </summary>
        public virtual bool sadfsqConnectSrc(ref SadFsq psadfsqCli)
        {
            return sadfsqConnect(ref psadfsqCli, this._adxSolutionSrc);
        }
        public virtual bool sadfsqConnectDest(ref SadFsq psadfsqCli)
        {
            return sadfsqConnect(ref psadfsqCli, this._adxSolutionDest);
        }
        /// <summary>
        /// Creates and connects a client only when the ref field is still null. It returns false
        /// for a null solution, a missing server, a failed connect or an exception, and true
        /// otherwise.
        /// </summary>
        public virtual bool sadfsqConnect(ref SadFsq psadfsqCli, IAdxSolution padxSol)
        {
            // An existing client is trusted as connected and is not checked again, so the first
            // successful connection serves the whole run.
            if (psadfsqCli != null)
            {
                return true;
            }
            if (padxSol != null && padxSol.Server != null)
            {
                try
                {
                    Serveur srvWork = ServeurProvider.getServeur(padxSol.Server, this._cfgConfig);
                    // V130 applications get the SadFsqV130 client. Any other version string gets
                    // the base SadFsq.
                    if (padxSol.ComponentApplication.Version == "V130")
                    {
                        psadfsqCli = new SadFsqV130(srvWork, this._cfgConfig);
                    }
                    else
                    {
                        psadfsqCli = new SadFsq(srvWork, this._cfgConfig);
                    }

                    // Clearing the field on a refused connect makes the next call try a new
                    // connection instead of reusing a dead client.
                    if (psadfsqCli.connect() != AdxServeur.CST_RESPONSE_OK)
                    {
                        psadfsqCli = null;
                        return false;
                    }
                }
                catch (Exception e)
                {
                    // Exceptions from server lookup or client creation are logged together with
                    // the server name and turned into false.
                    _traceHelper.error(this._txtHelper.getText("errCreateSadfq") + "\r\n" + padxSol.Server + "\r\n" + e.Message);
                    return false;
                }
            }
            else
            {
                return false;
            }

            return true;
        }
        #endregion

        #region Fonctions relatives aux folders

        // Méthodes de plus haut niveau
        public virtual String functionModel()
        {
            // Only opens the source connection. Its "ok" or "ko" reflects nothing beyond whether
            // sadfsqConnectSrc succeeded.
            this._traceHelper.info(this._txtHelper.getText("msgBeginFunctionModel"));

            if (!sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndFunctionModel"));

            return "ok";
        }

        public virtual string superdeletefile(string pstrFile, SadFsq psadfsqCli)
        {
            // Tentative tordue pour supprimer un fichier
            string strRetour = psadfsqCli.isFileExist(pstrFile);

            // Returns OK at once if the file does not exist. Otherwise it deletes the file and
            // checks for it again, so a delete the server reports as done but that leaves the file
            // returns NOK. A failing delFile code is passed back unchanged.
            if (strRetour == AdxServeur.CST_RESPONSE_OK)
            {
                strRetour = psadfsqCli.delFile(pstrFile);
                if (strRetour == AdxServeur.CST_RESPONSE_OK)
                {
                    strRetour = psadfsqCli.isFileExist(pstrFile);
                    if (strRetour == AdxServeur.CST_RESPONSE_OK)
                    {
                        return AdxServeur.CST_RESPONSE_NOK;
                    }
                    else
                    {
                        return AdxServeur.CST_RESPONSE_OK;
                    }
                }
                else
                {
                    return strRetour;
                }
            }
            return AdxServeur.CST_RESPONSE_OK;
        }

        //Obtenir la liste des tables d'un folder
        public virtual string getLstTables(string pstrFolderPath, ArrayList plstTables, ArrayList plstTablesView)
        {
            // Lists the .fde definitions of a folder's FIL subdirectory, then its .viw files. Each
            // name goes into plstTablesView if it also has a .viw, and into plstTables if not. The
            // caller's lists are only appended to, never cleared.
            this._traceHelper.info(this._txtHelper.getText("msgBeginLstTbl"));

            string strRetour;
            ArrayList lstTables = new ArrayList();
            ArrayList lstTablesViews = new ArrayList();
            // Se connecter
            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                //Fichier de sortie avec un numero aleatoire
                string strTime = Config.RANDOM_GENERATOR.Next().ToString();
                // The random number is cut to at most 8 digits and given a .txt extension. For
                // example, 1234567890 becomes 12345678.txt, while 4711 stays 4711.txt.
                strTime = strTime.Substring(0, Math.Min(strTime.Length, 8)) + ".txt";
                string strFileOut = _sadfsqSolutionSrc.StrAdxDirTmp;
                string strCmd;
                string strCmdOut, strCmdErr;
                // A leading "/" marks a Unix path. The temp file then goes into StrAdxDirTmp with
                // a forward slash and the listing is taken with ls.
                if (pstrFolderPath.StartsWith("/"))
                {
                    strFileOut += "/" + strTime;
                    // Changing into FIL first makes ls print bare file names. The Windows dir /b
                    // branch also prints bare names.
                    strCmd = "cd " + pstrFolderPath + "/FIL" + '\n';
                    strCmd += "ls -1 *.fde > " + strFileOut;
                }
                else
                {
                    strFileOut += "\\" + strTime;
                    strCmd = "dir /b " + pstrFolderPath + "\\FIL\\*.fde > " + strFileOut;
                }
                // Removing any leftover file with the same random name keeps stale content out of
                // the listing, since the redirect writes to this path.
                _sadfsqSolutionSrc.delFile(strFileOut);

                this._traceHelper.info(this._txtHelper.getText("msgLaunchLstTbl") + " - " + pstrFolderPath);
                strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);
                // Anything written to stderr counts as failure, even when the server reports OK.
                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    _traceHelper.error(this._txtHelper.getText("errLaunchLstTbl") + " - " + pstrFolderPath + "\r\n" + strCmdErr + "\r\n" + strRetour);
                    return "ko";
                }

                this._traceHelper.info(this._txtHelper.getText("msgGetLstTbl"));
                string strContents;

                // The temp file is deleted before the read result is checked, so it is removed on
                // both success and failure.
                strRetour = _sadfsqSolutionSrc.readFile(strFileOut, out strContents);
                // Suppression du fichier temporaire
                _sadfsqSolutionSrc.delFile(strFileOut);

                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.error(this._txtHelper.getText("errGetLstTbl") + " - " + strFileOut + "\r\n" + strRetour);
                    return "ko";
                }

                StringReader strReader = new StringReader(strContents);
                // Reads the listing line by line while Peek reports more characters.
                while (strReader.Peek() > 1)
                {
                    // Names are trimmed and upper-cased so the Unix and Windows listings compare
                    // equal. Table names are therefore reported in upper case.
                    string strStringOut = strReader.ReadLine().Trim().ToUpper();
                    this._traceHelper.debug("read line " + strStringOut);
                    if (strStringOut.EndsWith(".FDE"))
                    {
                        //uniformistation des noms, cas Linux et Windows, 
                        //exclusion des folders supplementaires dans le nom
                        string strStringTable = null;
                        // Strips any directory part left in a line, using whichever separator
                        // appears. For example, /A/FIL/ABC.FDE becomes ABC.FDE.
                        if (strStringOut.IndexOf(@"/") > -1)
                        {
                            strStringTable = strStringOut.Substring(strStringOut.LastIndexOf(@"/") + 1);
                        }
                        else if (strStringOut.IndexOf("\\") > -1)
                        {
                            strStringTable = strStringOut.Substring(strStringOut.LastIndexOf(@"\") + 1);
                        }
                        else
                        {
                            strStringTable = strStringOut;
                        }
                        // Cuts at the first ".FDE", so ABC.FDE gives ABC.
                        strStringTable = strStringTable.Substring(0, strStringTable.IndexOf(".FDE"));

                        (lstTables).Add(strStringTable);
                        this._traceHelper.debug("added table " + strStringTable);
                    }
                    else
                    {
                        this._traceHelper.debug("ignoring line " + strStringOut);
                    }
                }

                //viw
                if (pstrFolderPath.StartsWith("/"))
                {
                    // The view listing reuses the same temp file name, so the same
                    // delete-run-read-delete sequence repeats.
                    strCmd = "ls -1 " + pstrFolderPath + "/FIL/*.viw > " + strFileOut;
                }
                else
                {
                    strCmd = "dir /b " + pstrFolderPath + "\\FIL\\*.viw > " + strFileOut;
                }

                _sadfsqSolutionSrc.delFile(strFileOut);
                this._traceHelper.info(this._txtHelper.getText("msgLaunchLstViw") + " - " + pstrFolderPath);
                strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);

                this._traceHelper.info(this._txtHelper.getText("msgGetLstViw"));
                strRetour = _sadfsqSolutionSrc.readFile(strFileOut, out strContents);
                // Suppression du fichier temporaire
                _sadfsqSolutionSrc.delFile(strFileOut);

                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    _traceHelper.error(this._txtHelper.getText("errGetLstViw") + " - " + strFileOut + "\r\n" + strRetour);
                    return "ko";
                }

                strReader = new StringReader(strContents);
                while (strReader.Peek() > 1)
                {
                    string strStringOut = strReader.ReadLine().Trim().ToUpper();
                    this._traceHelper.debug("read line " + strStringOut);
                    if (strStringOut.EndsWith(".VIW"))
                    {
                        //uniformistation des noms, cas Linux et Windows, exclusion des folders supplementaires dans le nom
                        string strStringTable = null;
                        if (strStringOut.IndexOf(@"/") > -1)
                        {
                            strStringTable = strStringOut.Substring(strStringOut.LastIndexOf(@"/") + 1);
                        }
                        else if (strStringOut.IndexOf("\\") > -1)
                        {
                            strStringTable = strStringOut.Substring(strStringOut.LastIndexOf(@"\") + 1);
                        }
                        else
                        {
                            strStringTable = strStringOut;
                        }
                        strStringTable = strStringTable.Substring(0, strStringTable.IndexOf(".VIW"));

                        (lstTablesViews).Add(strStringTable);
                        this._traceHelper.debug("added viw " + strStringTable);
                    }
                    else
                    {
                        this._traceHelper.debug("ignoring line " + strStringOut);
                    }
                }
                // A name found in both listings is a view. Views still get their .fde, .srf and
                // .viw copied in the extract step but are skipped by the sequence, SRF and bcp
                // steps.
                foreach (string entry in lstTables)
                {
                    if (lstTablesViews.Contains(entry))
                    {
                        plstTablesView.Add(entry);
                    }
                    else
                    {
                        plstTables.Add(entry);
                    }
                }

                // The count logged is the total of definitions found, tables and views together.
                this._traceHelper.info(this._txtHelper.getText("msgLstTblFound") + " " + lstTables.Count);
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndLstTbl"));
            return "ok";
        }

        // Créer le folder SVG
        public virtual string createSVG(String pstrFolderSvg)
        {
            // Creates the SVG folder anew on the source server. Any existing folder of that path
            // is removed first together with its content, so a rerun starts from an empty save
            // folder.
            this._traceHelper.info(this._txtHelper.getText("msgBeginCreSVG"));

            if (!sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                return "ko";
            }

            string strRetour;
            string strCmd = "";
            // The remove command is added only when the path already exists, because removing a
            // missing folder would write to stderr and fail the step.
            if (_sadfsqSolutionSrc.isFileExist(pstrFolderSvg) == AdxServeur.CST_RESPONSE_OK)
            {
                if (pstrFolderSvg.StartsWith("/"))
                {
                    //Attention sous Unix le force est necessaire
                    strCmd = "rm -rf " + pstrFolderSvg + '\n';
                }
                else
                {
                    strCmd = "rmdir /S /Q " + pstrFolderSvg + "\r\n";
                }
            }
            // Removal and mkdir are sent as one command string, so both run in a single remote
            // call.
            strCmd += "mkdir " + pstrFolderSvg;
            this._traceHelper.info(this._txtHelper.getText("msgCreFold") + " " + pstrFolderSvg);
            string strStringOut, strStringErr;
            strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strStringOut, out strStringErr);
            // A non-empty stderr fails the step even when the directory was created.
            if (strRetour != AdxServeur.CST_RESPONSE_OK || strStringErr != "")
            {
                _traceHelper.error(this._txtHelper.getText("errCreFold") + " - " + pstrFolderSvg + "\r\n" + strStringErr + "\r\n" + strRetour);

                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndCreSVG"));

            return "ok";
        }

        /// <summary>
        /// Picks the script flavour from the folder path: a leading "/" selects the Unix shell
        /// variant, anything else the Windows batch variant.
        /// </summary>
        public virtual string extractTables(string pstrFolder, string pstrFolderPath, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExtractTables"));
            this._traceHelper.info(this._txtHelper.getText("msgExtractTables") + " - " + pstrFolder);

            string strRetour = null;
            if (pstrFolderPath.StartsWith("/"))
            {
                strRetour = extractTablesUnix(pstrFolder, pstrFolderPath, pstrFolderPathSVG, plstTables, plstViews, pbSVGNoData);
            }
            else
            {
                strRetour = extractTablesWin32(pstrFolder, pstrFolderPath, pstrFolderPathSVG, plstTables, plstViews, pbSVGNoData);
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExtractTables"));

            return strRetour;
        }

        /// <summary>
        /// Builds one shell script covering every table and runs it in a single remote call with
        /// the long timeout. Any stderr output fails the whole extraction.
        /// </summary>
        public virtual string extractTablesUnix(string pstrFolder, string pstrFolderPath, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExtractTablesUx"));

            string strRetour = "ok";
            StringBuilder sbCmd = new StringBuilder();
            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                // Source .profile : permet la bonne execution sous noshell
                string strCmdOut, strCmdErr;

                // The runtime's .profile is sourced first so that valfil and its environment are
                // available in a non-login shell.
                sbCmd.Append(". ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append("/.profile").Append('\n');

                foreach (string strTable in plstTables)
                {
                    // Nine possible leftovers per table (.cfg, .dat, .fde, .ora, .seq, .srf, .sr_,
                    // .ss7, .viw) are removed from the SVG folder before copying. A rerun then
                    // cannot mix old and new files.
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".cfg ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".cfg\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".dat ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".dat\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".fde ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".fde\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".ora ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".ora\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".seq ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".seq\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".srf ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".srf\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".sr_ ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".sr_\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".ss7 ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".ss7\n").Append("fi\n");
                    sbCmd.Append("if [ -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".viw ]\n then").Append(" rm -f ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".viw\n").Append("fi\n");
                    // Views carry no data, so only their definition files are copied, under their
                    // own names.
                    if (plstViews.Contains(strTable))
                    {
                        sbCmd.Append("if [ -f ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".cfg ]\n then").Append(" cp ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".cfg").Append(" ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".cfg\n").Append("fi\n");
                        sbCmd.Append("cp ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".fde").Append(" ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".fde").Append('\n');
                        sbCmd.Append("cp ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".srf").Append(" ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".srf").Append('\n');
                        sbCmd.Append("cp ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".viw").Append(" ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".viw").Append('\n');
                    }
                    else
                    {
                        // Data tables copy the optional .cfg and the .srf under the name .sr_.
                        // createSrf later rewrites each .sr_ into the final .srf.
                        sbCmd.Append("if [ -f ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".cfg ]\n then").Append(" cp ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".cfg").Append(" ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".cfg").Append("\nfi\n");
                        sbCmd.Append("cp ").Append(pstrFolderPath).Append("/FIL/").Append(strTable).Append(".srf").Append(" ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".sr_").Append('\n');
                        // In no-data mode an empty .dat stands in for the extracted rows.
                        if (pbSVGNoData)
                        {
                            sbCmd.Append("touch ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".dat").Append("\n");
                        }
                        else
                        {
                            // valfil is called with -t1 for V130 applications and -t2 for others.
                            // Its arguments combine the folder name with the table name and with
                            // the SVG target path.
                            if (this._adxSolutionSrc.ComponentApplication.Version == "V130")
                            {
                                sbCmd.Append("valfil -s -c -t1 ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(strTable).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append('\n');
                            }
                            else
                            {
                                sbCmd.Append("valfil -s -c -t2 ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(strTable).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append('\n');
                            }
                            // Sleeps one second after each table when LOWPERF is "1" or empty
                            // (unset). Any other value skips the pause.
                            sbCmd.Append("if [ \"$LOWPERF\" = \"1\" ]; then sleep 1; fi").Append('\n');
                            sbCmd.Append("if [ \"$LOWPERF\" = \"\" ]; then sleep 1; fi").Append("\n");
                        }
                    }
                }

                string strCmd = sbCmd.ToString();

                // The long timeout covers the whole script, and the default is restored right
                // after the call returns.
                this._sadfsqSolutionSrc.setLongTimeout();

                strRetour = _sadfsqSolutionSrc.runUnixCmd(strCmd, out strCmdOut, out strCmdErr);

                this._sadfsqSolutionSrc.setDefaultTimeout();

                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.error(this._txtHelper.getText("errExpTbl") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExtractTablesUx"));
            return "ok";
        }

        /// <summary>
        /// Writes a batch file into the SVG folder, runs it with its output sent to a log, then
        /// inspects a trace file that collects valfil output. The result is "ko" on any failure,
        /// "warn" when the trace is not empty, and "ok" otherwise.
        /// </summary>
        public virtual string extractTablesWin32(string pstrFolder, string pstrFolderPath, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExtractTablesWin"));

            string strRetour = "ok";
            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                // The long timeout is set here and set again before the batch runs. Every early
                // return in this branch leaves it set.
                this._sadfsqSolutionSrc.setLongTimeout();
                string strCmdOut, strCmdErr;
                string strFolderOut = pstrFolderPathSVG;
                // All helper files live inside the SVG folder: .tra collects valfil output, .Log
                // receives the batch's own output, and the sleep helper provides the per-table
                // pause.
                string strFileTra = pstrFolderPathSVG + @"\_valfilbat.tra";
                string strFileLog = pstrFolderPathSVG + @"\_valfilbat.Log";
                string strFileBat = pstrFolderPathSVG + @"\_valfilbat.bat";
                string strFileSleep = pstrFolderPathSVG + @"\_consolesleep.bat";

                //on supprime le fichier de sortie des logs
                strRetour = superdeletefile(strFileTra, _sadfsqSolutionSrc);
                // The trace file must be gone before the run, because its later content is read as
                // the list of valfil problems.
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.info(this._txtHelper.getText("wngDelFile") + " - " + strFileTra);
                    return "ko";
                }

                    // The batch first switches to the SVG drive (first character plus ":"),
                    // because cd alone does not change the current drive. It then enters the
                    // folder, empties the trace file and calls env.bat.
                    StringBuilder sbCmd = new StringBuilder();
                    //Se placer sur le lecteur du SVG
                    sbCmd.Append(pstrFolderPathSVG.Substring(0, 1)).Append(":").Append("\r\n");

                    sbCmd.Append(@"cd ").Append(pstrFolderPathSVG).Append("\r\n");

                    //On vide le fichier au cas o il est prsent
                    sbCmd.Append("type NUL > ").Append(strFileTra).Append("\r\n");

                    // env.bat puts the runtime's tools such as valfil on the path for the rest of
                    // the batch.
                    sbCmd.Append(@"Call ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append(@"\bin\env.bat").Append("\r\n");

                    foreach (string strTable in plstTables)
                    {
                        sbCmd.Append("\r\n");
                        sbCmd.Append("\r\n");
                        sbCmd.Append(@"Echo  ").Append(strTable).Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".cfg").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".cfg").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".dat").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".dat").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".fde").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".fde").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".ora").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".ora").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".seq").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".seq").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".srf").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".srf").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".sr_").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".sr_").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".ss7").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".ss7").Append("\r\n");
                        sbCmd.Append(@"If Exist ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".viw").Append(@" del /F /Q ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".viw").Append("\r\n");
                        // Views copy their .cfg, .fde, .srf and .viw unchanged, the same split as
                        // in the Unix script.
                        if (plstViews.Contains(strTable))
                        {
                            sbCmd.Append(@"If Exist ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".cfg").Append(@" copy ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".cfg").Append(@" ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".cfg").Append("\r\n");
                            sbCmd.Append(@"Copy ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".fde").Append(@" ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".fde").Append("\r\n");
                            sbCmd.Append(@"Copy ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".srf").Append(@" ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".srf").Append("\r\n");
                            sbCmd.Append(@"Copy ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".viw").Append(@" ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".viw").Append("\r\n");
                        }
                        else
                        {
                            sbCmd.Append(@"If Exist ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".cfg").Append(@" copy ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".cfg").Append(@" ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".cfg").Append("\r\n");
                            // The .srf is saved as .sr_ so that createSrf can produce the final
                            // .srf from it.
                            sbCmd.Append(@"Copy ").Append(pstrFolderPath).Append(@"\FIL\").Append(strTable).Append(@".srf").Append(@" ").Append(strFolderOut).Append(@"\").Append(strTable).Append(@".sr_").Append("\r\n");
                            if (pbSVGNoData)
                            {
                                // An empty .dat is created with type NUL > file, the batch
                                // counterpart of touch.
                                sbCmd.Append(@"type NUL > ").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(@".dat").Append("\r\n");
                            }
                            else
                            {
                                if (this._adxSolutionSrc.ComponentApplication.Version == "V130")
                                {
                                    // valfil output is appended with >> to the trace file, so
                                    // output from every table accumulates there. Any text left in
                                    // it is reported as a warning.
                                    sbCmd.Append(@"valfil -s -c -t1 ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(strTable).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(" >> ").Append(strFileTra).Append("\r\n");
                                }
                                else
                                {
                                    sbCmd.Append(@"valfil -s -c -t2 ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(strTable).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(" >> ").Append(strFileTra).Append("\r\n");
                                }
                                // Calls the ping-based helper for a pause of about one second when
                                // LOWPERF is "1" or not defined.
                                sbCmd.Append(@"If ""%LOWPERF%""==""1"" Call " + strFileSleep).Append("\r\n");
                                sbCmd.Append(@"If Not Defined LOWPERF Call " + strFileSleep).Append("\r\n");
                            }
                        }
                    }

                    //On transfert le batch
                    string strCmd = sbCmd.ToString();
                    // The batch is uploaded as a file instead of being sent as a command string. A
                    // failed upload ends the step before anything runs.
                    strRetour = _sadfsqSolutionSrc.putFile(strFileBat, strCmd);
                    if (strRetour != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._traceHelper.error(this._txtHelper.getText("errPutFile") + " - " + strFileBat + "\r\n" + strRetour);
                        return "ko";
                    }
                    //petit fichier pour eviter la precipitation
                    this._sadfsqSolutionSrc.putFile(strFileSleep, "ping -n 2 127.0.0.1 >nul");

                    //On execute le batch
                    this._sadfsqSolutionSrc.setLongTimeout();
                    // A second, short command loads the environment and runs the uploaded batch,
                    // with the batch's output redirected to the .Log file.
                    sbCmd = new StringBuilder();
                    sbCmd.Append(@"Call ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append(@"\bin\env.bat").Append("\r\n");
                    sbCmd.Append(strFileBat + " > " + strFileLog).Append("\r\n");
                    strCmd = sbCmd.ToString();
                    // The default timeout is restored right after the run. The sleep helper is
                    // then deleted whatever the outcome.
                    strRetour = _sadfsqSolutionSrc.runDosCmd(strCmd, out strCmdOut, out strCmdErr);
                    this._sadfsqSolutionSrc.setDefaultTimeout();

                    //le fichier sleep n'est plus utile
                    _sadfsqSolutionSrc.delFile(strFileSleep);

                    // A transport error or any stderr fails the step. Valfil problems, by
                    // contrast, surface through the trace file checked next.
                    if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                    {
                        this._traceHelper.error(this._txtHelper.getText("errExpTbl") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }

                    //valfil ecrit quelque chose en cas de probleme
                    strRetour = _sadfsqSolutionSrc.isFileExistDos(strFileTra);
                    // The trace file is created by the batch's first lines, so its absence means
                    // the batch did not run as expected.
                    if (strRetour != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._traceHelper.error(this._txtHelper.getText("errExpTbl") + " - " + strFileTra + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }

                    // The trace content is read into strCmdOut, reusing the variable that held the
                    // run's output.
                    strRetour = _sadfsqSolutionSrc.readFile(strFileTra, out strCmdOut);

                    if (strRetour != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._traceHelper.error(this._txtHelper.getText("errExpTbl") + " - " + strFileTra + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }
                    // A trace holding only whitespace means success. Any other content returns
                    // "warn", and launch accepts only "ok" before the sequence step, so a warning
                    // here ends the extraction part.
                    if (strCmdOut.Trim() != "")
                    {
                        this._traceHelper.warning(this._txtHelper.getText("errExpTbl") + "\r\n" + strCmdOut);
                        return "warn";
                    }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExtractTablesWin"));
            return "ok";
        }

        /// <summary>
        /// Saves the next value of each data table's sequence into &lt;table&gt;.seq in the SVG
        /// folder. A Unix path always uses the sqlplus variant; a Windows path uses sqlplus for
        /// ORACLE databases and osql otherwise.
        /// </summary>
        public virtual string extractSequence(string pstrFolder, string pstrDbAdminPass, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData, bool pbUseDbImp)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExtractSeq"));
            this._traceHelper.info(this._txtHelper.getText("msgExtractSeq") + " - " + pstrFolder);

            string strRetour = null;

            if (pstrFolderPathSVG.StartsWith("/"))
            {
                strRetour = extractSequenceUnix(pstrFolder, pstrDbAdminPass, pstrFolderPathSVG, plstTables, plstViews, pbSVGNoData, pbUseDbImp);
            }
            else
            {
                if (this._adxSolutionSrc.ComponentDatabase.Type == "ORACLE")
                {
                    strRetour = extractSequenceWin32Ora(pstrFolder, pstrDbAdminPass, pstrFolderPathSVG, plstTables, plstViews, pbSVGNoData, pbUseDbImp);
                }
                else
                {
                    strRetour = extractSequenceWin32Sql(pstrFolder, pstrDbAdminPass, pstrFolderPathSVG, plstTables, plstViews, pbSVGNoData, pbUseDbImp);
                }
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExtractTables"));
            return strRetour;
        }

        /// <summary>
        /// Writes a SQL*Plus script locally, copies it to the server's temp directory, runs it as
        /// system, deletes the remote copy and then checks that the first table's .seq exists.
        /// </summary>
        public virtual string extractSequenceUnix(string pstrFolder, string pstrDbAdminPass, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData, bool pbUseDbImp)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExtractSeqUx"));

            string strRetour = "ok";
            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strCmdOut, strCmdErr;

                StringBuilder sbSql = new StringBuilder();
                // These settings strip headers, feedback and padding, so each spooled file holds
                // only the bare number.
                sbSql.Append("SET ECHO OFF NEWP 0 SPA 0 PAGES 0 FEED OFF HEAD OFF TRIMS ON").Append('\n');
                foreach (string strTable in plstTables)
                {
                    // Views are skipped because they have no sequence.
                    if (!plstViews.Contains(strTable))
                    {
                        sbSql.Append('\n');
                        sbSql.Append("spool ").Append(pstrFolderPathSVG).Append("/").Append(strTable).Append(".seq").Append('\n');
                        // In no-data mode without database import the constant 1 is spooled
                        // instead of a sequence value.
                        if (pbSVGNoData && !pbUseDbImp)
                        {
                            sbSql.Append("select to_char(1) from dual;").Append('\n');
                        }
                        else
                        {
                            // Selecting nextval of SEQ_<table> in the folder's schema advances the
                            // sequence as a side effect of reading it.
                            sbSql.Append("select to_char(" + pstrFolder + ".SEQ_").Append(strTable).Append(".nextval) from dual;").Append('\n');
                        }
                        sbSql.Append("spool off");
                        sbSql.Append('\n');
                    }
                }

                // quit ends SQL*Plus, so the remote command returns when the script is done.
                sbSql.Append("quit").Append('\n');
                // A random number gives the script a unique name, used for both the local temp
                // copy and the remote copy.
                string strFileSql = Config.RANDOM_GENERATOR.Next().ToString() + ".sql";
                string strFileLocalSql = RessourceHelper.getTempDirectory(this._cfgConfig) + Config.PLATFORMSEP + strFileSql;
                string strFileRemoteSql = this._sadfsqSolutionSrc.StrAdxDirTmp + "/" + strFileSql;

                // AppendAllText creates the file, or adds to it if one with the same random name
                // already exists. ASCII encoding replaces any non-ASCII character with "?".
                System.IO.File.AppendAllText(strFileLocalSql, sbSql.ToString(), System.Text.Encoding.ASCII);

                //Source .profile : permet la bonne execution sous noshell
                StringBuilder sbCmd = new StringBuilder();
                sbCmd.Append(". ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append("/.profile").Append('\n');
                // The password is decrypted only when the command line is built.
                sbCmd.Append(@"sqlplus system/").Append(AdxServeur.decryptPasswd(_strDBAdminPasswd)).Append(" @").Append(strFileRemoteSql).Append('\n');
                string strCmd = sbCmd.ToString();

                // copyFile sends the local script to the server. If the copy fails, nothing is
                // run.
                strRetour = _sadfsqSolutionSrc.copyFile(strFileLocalSql, strFileRemoteSql);
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.info(this._txtHelper.getText("errPutSqlSeqUx") + " - " + strRetour);

                    return "ko";
                }

                // The remote script is deleted right after the run, whether or not it succeeded.
                strRetour = _sadfsqSolutionSrc.runUnixCmd(strCmd, out strCmdOut, out strCmdErr);
                _sadfsqSolutionSrc.delFile(strFileRemoteSql);

                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.info(this._txtHelper.getText("errExecSqlSeqUx") + " - " + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }

                // Checks only the first table's .seq. With an empty plstTables the index throws
                // ArgumentOutOfRangeException, which the launch catch turns into "ko".
                strRetour = _sadfsqSolutionSrc.isFileExistUnix(pstrFolderPathSVG + "/" + (String)plstTables[0] + ".seq");
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.info(this._txtHelper.getText("errExecSqlSeqUx") + " - " + strRetour + "\r\n" + strCmdErr + "\r\n" + strCmdOut);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExtractSeqUx"));
            return "ok";
        }

        /// <summary>
        /// Windows counterpart for ORACLE databases. The script is placed in the SVG folder rather
        /// than the temp directory, and the command runs through env.bat and runDosCmd.
        /// </summary>
        public virtual string extractSequenceWin32Ora(string pstrFolder, string pstrDbAdminPass, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData, bool pbUseDbImp)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExtractSeqWxo"));

            string strRetour = "ok";
            if (sadfsqConnectSrc(ref _sadfsqSolutionSrc))
            {
                string strCmdOut, strCmdErr;

                StringBuilder sbSql = new StringBuilder();
                sbSql.Append("SET ECHO OFF NEWP 0 SPA 0 PAGES 0 FEED OFF HEAD OFF TRIMS ON").Append('\n');
                foreach (string strTable in plstTables)
                {
                    if (!plstViews.Contains(strTable))
                    {
                        sbSql.Append('\n');
                        sbSql.Append("spool ").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(".seq").Append('\n');
                        if (pbSVGNoData && !pbUseDbImp)
                        {
                            sbSql.Append("select to_char(1) from dual;").Append('\n');
                        }
                        else
                        {
                            sbSql.Append("select to_char(" + pstrFolder + ".SEQ_").Append(strTable).Append(".nextval) from dual;").Append('\n');
                        }
                        sbSql.Append("spool off");
                        sbSql.Append('\n');
                    }
                }
                sbSql.Append("quit").Append('\n');
                string strFileSql = Config.RANDOM_GENERATOR.Next().ToString() + ".sql";
                string strFileLocalSql = RessourceHelper.getTempDirectory(this._cfgConfig) + Config.PLATFORMSEP + strFileSql;
                // The remote script sits next to the spooled .seq files and is deleted after the
                // run.
                string strFileRemoteSql = pstrFolderPathSVG + "\\" + strFileSql;

                System.IO.File.AppendAllText(strFileLocalSql, sbSql.ToString(), System.Text.Encoding.ASCII);

                StringBuilder sbCmd = new StringBuilder();
                sbCmd.Append(@"Call ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append(@"\bin\env.bat").Append("\r\n");
                // -L makes SQL*Plus try the logon only once and exit if it fails, instead of
                // prompting again.
                sbCmd.Append(@"sqlplus -L").Append(" system/").Append(AdxServeur.decryptPasswd(this._strDBAdminPasswd)).Append(" @").Append(strFileRemoteSql).Append("\r\n");
                string strCmd = sbCmd.ToString();

                strRetour = _sadfsqSolutionSrc.copyFile(strFileLocalSql, strFileRemoteSql);
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.info(this._txtHelper.getText("errPutSqlSeqWxo") + " - " + strRetour);

                    return "ko";
                }

                strRetour = _sadfsqSolutionSrc.runDosCmd(strCmd, out strCmdOut, out strCmdErr);
                _sadfsqSolutionSrc.delFile(strFileRemoteSql);

                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.info(this._txtHelper.getText("errExecSqlSeqWxo") + " - " + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }

                // The same first-table existence check as the Unix variant, using the Windows
                // separator and isFileExistDos.
                strRetour = _sadfsqSolutionSrc.isFileExistDos(pstrFolderPathSVG + "\\" + (String)plstTables[0] + ".seq");
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.info(this._txtHelper.getText("errExecSqlSeqWxo") + " - " + strRetour + "\r\n" + strCmdErr + "\r\n" + strCmdOut);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExtractSeqWxo"));
            return "ok";
        }

        /// <summary>
        /// SQL Server variant. It runs one osql call per data table directly in a batch, each
        /// writing &lt;table&gt;.seq through -o, with no script file.
        /// </summary>
        public virtual string extractSequenceWin32Sql(string pstrFolder, string pstrDbAdminPass, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData, bool pbUseDbImp)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExtractSeqWxs"));

            string strRetour = "ok";
            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strCmdOut, strCmdErr;

                StringBuilder sbCmd = new StringBuilder();
                sbCmd.Append(@"Call ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append(@"\bin\env.bat").Append("\r\n");
                foreach (string strTable in plstTables)
                {
                    if (!plstViews.Contains(strTable))
                    {
                        sbCmd.Append("\r\n");
                        // In no-data mode without database import, echo 1 > <table>.seq stands in
                        // for the query.
                        if (pbSVGNoData && !pbUseDbImp)
                        {
                            sbCmd.Append("echo 1 > ").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(".seq").Append('\n');
                        }
                        else
                        {
                            // The database home comes from the runtime's ODBC setting and falls
                            // back to the database component's dbhome when that is null or blank.
                            // Its Binn folder holds osql.exe.
                            string strWorkOS = this._adxSolutionSrc.ComponentRuntimeMain.dictionnaryGet("runtime.odbc.dbhome");
                            if (strWorkOS == null || strWorkOS.Trim() == "")
                            {
                                strWorkOS = this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.dbhome");
                            }
                            string strVersion = this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.dbver");
                            // The query depends on dbver. "2000", "8" and "9" read SS_SEQUENCE and
                            // add 1, "10" calls the adx_get_sequence_next_value procedure, and
                            // "11" uses NEXT VALUE FOR on the SEQ_ sequence. Any other version
                            // adds no command, so the .seq check afterwards fails.
                            if (strVersion == "2000" || strVersion == "8" || strVersion == "9")
                            {
                                sbCmd.Append("\"" + strWorkOS + "\\Binn\\osql.exe\" -D %DATASOURCE% -d %SQLS7_SID% -U sa -P ").Append(AdxServeur.decryptPasswd(_strDBAdminPasswd)).Append(@" -n -h-1 -Q ""set nocount on; select rtrim (cast (value+1 as char(50)))  from SS_SEQUENCE where usr='" + pstrFolder + @"' and name='" + strTable + @"'""  -o ").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(".seq").Append('\n');
                            }
                            else if (strVersion == "10")
                            {
                                // The procedure returns the next value through an output variable,
                                // which PRINT writes as trimmed text into the .seq file.
                                sbCmd.Append("\"" + strWorkOS + "\\Binn\\osql.exe\" -D %DATASOURCE% -d %SQLS7_SID% -U sa -P ").Append(AdxServeur.decryptPasswd(_strDBAdminPasswd)).Append(@" -n -h-1 -Q ""set nocount on; declare @toto numeric(38,0); execute dbo.adx_get_sequence_next_value '" + pstrFolder + @"','" + strTable + @"',@toto OUT; PRINT RTRIM(CAST(@toto AS varchar(20)));""  -o ").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(".seq").Append('\n');
                            }
                            else if (strVersion == "11")
                            {
                                sbCmd.Append("\"" + strWorkOS + "\\Binn\\osql.exe\" -D %DATASOURCE% -d %SQLS7_SID% -U sa -P ").Append(AdxServeur.decryptPasswd(_strDBAdminPasswd)).Append(@" -n -h-1 -Q ""set nocount on; declare @toto numeric(38,0); set @toto=next value for " + pstrFolder + @".SEQ_" + strTable + @"; PRINT RTRIM(CAST(@toto AS varchar(20)));""  -o ").Append(pstrFolderPathSVG).Append(@"\").Append(strTable).Append(".seq").Append('\n');
                            }
                        }
                        sbCmd.Append("\r\n");
                    }
                }
                // -n and -h-1 suppress line numbering and column headers, so only the value
                // reaches the file. DATASOURCE and SQLS7_SID come from env.bat.
                string strCmd = sbCmd.ToString();

                strRetour = _sadfsqSolutionSrc.runDosCmd(strCmd, out strCmdOut, out strCmdErr);

                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.info(this._txtHelper.getText("errExecSqlSeqWxs") + " - " + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }

                // The step succeeds only if the first table's .seq exists afterwards.
                strRetour = _sadfsqSolutionSrc.isFileExistDos(pstrFolderPathSVG + "\\" + (String)plstTables[0] + ".seq");
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.info(this._txtHelper.getText("errExecSqlSeqWxs") + " - " + strRetour + "\r\n" + strCmdErr + "\r\n" + strCmdOut);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExtractSeqWxs"));
            return "ok";
        }

        //Creer les fichiers SRF : AdxSrf.exe sous Windows, awk sur hote UNIX
        //avec la taille des donnees calculee sur le fichier .dat
        public virtual string createSrf(string pstrFolder, string FolderSvg, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData)
        {
            // Turns each table's .sr_ copy into a final .srf: with AdxSrf.exe on Windows, or with
            // an awk rewrite on Unix that also writes a size hint from the .dat. In no-data mode
            // it then runs valfil -s -n on each table. The .sr_ and marker files are deleted after
            // use.
            this._traceHelper.info(this._txtHelper.getText("msgBeginCreateSrf"));
            this._traceHelper.info(this._txtHelper.getText("msgCreateSrf") + " - " + pstrFolderPathSVG);

            StringBuilder sbCmd = new StringBuilder();
            string strStringOut, strStringErr;
            string strRetour;
            // The defaults match Unix. The Windows branch below switches the separator, line
            // ending and executable.
            string strSlash = "/";
            string strExeName = "awk";
            string strSep = "\n";
            if (this.sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                // On Windows, env.bat is called, the drive is switched using the first two
                // characters (for example "D:"), and the script changes into the SVG folder.
                if (!pstrFolderPathSVG.StartsWith("/"))
                {
                    //Localiser dans le PATH
                    sbCmd.Append("Call ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append(@"\bin\env.bat").Append(strSep);

                    //Se placer sur le lecteur en premier
                    sbCmd.AppendLine(pstrFolderPathSVG.Substring(0, 2));
                    sbCmd.AppendLine("cd " + pstrFolderPathSVG);

                    strSlash = @"\";
                    strSep = "\r\n";
                    // The executable is addressed by its full path in the SVG folder, where it is
                    // copied just below.
                    strExeName = pstrFolderPathSVG + strSlash + "AdxSrf.exe";

                    // AdxSrf.exe is copied from the local default configuration home. If it cannot
                    // be placed, the step ends before any table is processed.
                    strRetour = _sadfsqSolutionSrc.copyFile(Config.DEFAULTCONFIGHOME + Config.PLATFORMSEP + "AdxSrf.exe", pstrFolderPathSVG + strSlash + "AdxSrf.exe");
                    if (strRetour != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._traceHelper.error(this._txtHelper.getText("errPutSrfAwk"));
                        return "ko";
                    }
                }
                else
                {
                    // Unix only needs the profile sourced, since awk is already on the path.
                    sbCmd.Append(". ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append("/.profile").Append(strSep);
                }

                foreach (string strTable in plstTables)
                {
                    // Views are skipped. A null plstViews makes the condition false for every
                    // table, so no table is processed.
                    if ((plstViews != null) && (!plstViews.Contains(strTable)))
                    {
                        string strFileIn = pstrFolderPathSVG + strSlash + strTable + ".sr_";
                        string strFileOut = pstrFolderPathSVG + strSlash + strTable + ".srf";
                        ulong nFileSize = 0;
                        string strBlockSize = "1K";
                        // The block size hint is computed only on a Unix platform. It is written
                        // into the awk rewrite, and the Windows command line does not use it.
                        if (_sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                        {
                            _sadfsqSolutionSrc.getFileSize(pstrFolderPathSVG + strSlash + strTable + ".dat", out nFileSize);
                            if (nFileSize > 0)
                            {
                                // Files above 10485760 bytes (10 MB) are sized in megabytes,
                                // smaller ones in kilobytes. A zero or unreadable size keeps the
                                // default "1K".
                                if (nFileSize > 10485760)
                                {
                                    // Sizes of 2147483648 bytes (2 GB) or more are capped at
                                    // "2047M".
                                    if (nFileSize >= 2147483648)
                                    {
                                        nFileSize = 2047;
                                    }
                                    else
                                    {
                                        // Rounds up to whole megabytes. For example, 50,000,000
                                        // bytes gives 47.68, rounded up to "48M".
                                        nFileSize = (ulong)Math.Ceiling(nFileSize / 1048576.0);
                                    }
                                    strBlockSize = nFileSize + "M";
                                }
                                else
                                {
                                    // Rounds up to whole kilobytes. For example, 5,000,000 bytes
                                    // gives 4882.8, rounded up to "4883K".
                                    nFileSize = (ulong)Math.Ceiling(nFileSize / 1024.0);
                                    strBlockSize = nFileSize + "K";
                                }
                            }
                        }

                        sbCmd.Append(strSep);
                        if (!pstrFolderPathSVG.StartsWith("/"))
                        {
                            // AdxSrf.exe takes the .sr_ input and the .srf output, plus "1 v130"
                            // for V130 applications or "2" for others.
                            sbCmd.Append(strExeName).Append(" ").Append(strFileIn).Append(" ").Append(strFileOut);
                            if (this._adxSolutionSrc.ComponentApplication.Version == "V130")
                            {
                                sbCmd.Append(" 1 v130");
                            }
                            else
                            {
                                sbCmd.Append(" 2");
                            }
                            sbCmd.Append(strSep);
                            // In no-data mode, valfil -s -n is run on the table through its SVG
                            // path.
                            if (pbSVGNoData)
                            {
                                if (this._adxSolutionSrc.ComponentApplication.Version != "V130")
                                {
                                    // For non-V130 applications, -a is added only when a .sr_.v130
                                    // marker exists next to the input.
                                    sbCmd.Append(@"IF NOT EXIST " + strFileIn + ".v130 valfil -s -n ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"/").Append(strTable).Append(strSep);
                                    sbCmd.Append(@"IF EXIST " + strFileIn + ".v130 valfil -s -n -a ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"/").Append(strTable).Append(strSep);
                                }
                                else
                                {
                                    sbCmd.Append(@"valfil -s -n ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"/").Append(strTable).Append(strSep);
                                }
                            }

                            // The .sr_ input and its .v130 marker are deleted quietly, with output
                            // and errors sent to NUL, so a missing file writes nothing to stderr.
                            sbCmd.Append(@"del /F /Q ").Append(strFileIn).Append(" > NUL 2>&1").Append(strSep);
                            sbCmd.Append(@"del /F /Q ").Append(strFileIn).Append(".v130").Append(" > NUL 2>&1").Append(strSep);
                        }
                        else
                        {
                            // The record flag written into the .srf is 1 for V130 applications and
                            // 2 otherwise, matching the numbers passed to AdxSrf.exe on Windows.
                            string flagRecord = "2";
                            if (this._adxSolutionSrc.ComponentApplication.Version == "V130")
                            {
                                flagRecord = "1";
                            }
                            sbCmd.Append(strExeName).Append(" \"/AdxFJ/ {print FILENAME >> (FILENAME ").Append("\\\".v130\\\")").Append(";}").Append("{ if (NR == 4 ) { print \\\"").Append(flagRecord).Append("\\t").Append(strBlockSize).Append("\\t\\t\\\" ;} else print \\$0 }\" ").Append(strFileIn).Append(" > ").Append(strFileOut).Append(strSep);
                            sbCmd.Append(strSep);
                            // In no-data mode, the shell tests for the .v130 marker to choose
                            // between valfil -s -n -a and plain valfil -s -n. V130 applications
                            // always use the plain form.
                            if (pbSVGNoData)
                            {
                                if (this._adxSolutionSrc.ComponentApplication.Version != "V130")
                                {
                                    sbCmd.Append(@"if [ -e """ + strFileIn + @".v130"" ] ; then").Append(strSep);
                                    sbCmd.Append(@"    valfil -s -n -a ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"/").Append(strTable).Append(strSep);
                                    sbCmd.Append(@"else").Append(strSep);
                                    sbCmd.Append(@"    valfil -s -n ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"/").Append(strTable).Append(strSep);
                                    sbCmd.Append(@"fi").Append(strSep);
                                }
                                else
                                {
                                    sbCmd.Append(@"valfil -s -n ").Append(pstrFolder).Append(" ").Append(pstrFolder).Append(".").Append(pstrFolderPathSVG).Append(@"/").Append(strTable).Append(strSep);
                                }
                            }
                            // rm -f removes the .sr_ and the marker without complaining when a
                            // file is missing, so stderr stays empty.
                            sbCmd.Append(@"rm -f ").Append(strFileIn).Append(strSep);
                            sbCmd.Append(@"rm -f ").Append(strFileIn).Append(".v130").Append(strSep);
                        }
                        sbCmd.Append(strSep);
                    }
                }

                string strCmd = sbCmd.ToString();
                // All tables are handled in one remote call. Any stderr output fails the step for
                // every table.
                strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strStringOut, out strStringErr);

                if (strRetour != AdxServeur.CST_RESPONSE_OK || strStringErr != "")
                {
                    this._traceHelper.error(this._txtHelper.getText("errPutSrfAwk"));
                    return "ko";
                }
                
                // On Windows, AdxSrf.exe is removed from the SVG folder only after a successful
                // run. The "ko" return above leaves it in place.
                if (!pstrFolderPathSVG.StartsWith("/"))
                {
                    //Maintenant on supprime AdxSrf.exe de notre dossier
                    _sadfsqSolutionSrc.delFile(pstrFolderPathSVG + strSlash + "AdxSrf.exe");
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndCreateSrf"));
            return "ok";
        }

        /// <summary>
        /// Chooses the export tool from the source database type: ORACLE uses exp or expdp, and
        /// anything else uses bcp.
        /// </summary>
        public virtual string expDBase(string pstrFolder, string pstrDbAdminPass, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExpDBase"));
            this._traceHelper.info(this._txtHelper.getText("msgExpDBase") + " - " + pstrFolder);

            if (this._adxSolutionSrc.ComponentDatabase.Type == "ORACLE")
            {
                return expDBaseOra(pstrFolder, pstrDbAdminPass, pstrFolderPathSVG, plstTables, plstViews, pbSVGNoData);
            }
            else
            {
                return expDBaseSql(pstrFolder, pstrDbAdminPass, pstrFolderPathSVG, plstTables, plstViews, pbSVGNoData);
            }
        }

        /// <summary>
        /// Exports the folder's schema into the SVG folder. expdp is used when both source and
        /// destination dbver are "10" or "11"; otherwise exp writes &lt;folder&gt;.dmp. Success is
        /// judged only by the expected dump file existing at the end.
        /// </summary>
        public virtual string expDBaseOra(string pstrFolder, string pstrDbAdminPass, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExpDBaseOra"));

            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strEnvCmd;
                string strCmdOut, strCmdErr;
                string strSep = "\n";
                string strSlash = "/";
                string strExpDBaseFile = "";

                // The environment command is chosen by the server platform, not by path shape, and
                // sets the separator and line ending used below.
                if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                {
                    strEnvCmd = ". " + this._adxSolutionSrc.ComponentRuntimeMain.Path + "/.profile" + strSep;
                }
                else
                {
                    strSep = "\r\n";
                    strSlash = @"\";
                    strEnvCmd = "Call " + this._adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + strSep;
                }

                // expdp needs both databases at dbver "10" or "11". If either side is older, the
                // classic exp format is used.
                if ((this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.dbver") == "10")
                        || (this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.dbver") == "11"))
                {
                    if ((this._adxSolutionDest.ComponentDatabase.dictionnaryGet("database.software.dbver") == "10")
                            || (this._adxSolutionDest.ComponentDatabase.dictionnaryGet("database.software.dbver") == "11"))
                    {
                        //Creation dans la base du repertoire d'export
                        string strFolderName = pstrFolder + "_" + this._strParameterSVGFolder;
                        // expdp writes through a database directory object named <folder>_<SVG
                        // folder>. On Unix it points at a TEMP subfolder opened to others with o+w
                        // and given setgid, so the database server process can write there.
                        if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                        {
                            this._sadfsqSolutionSrc.runCmd(strEnvCmd + "mkdir " + pstrFolderPathSVG + "/TEMP" + "\n"
                                                             + "chmod o+w " + pstrFolderPathSVG + "/TEMP" + "\n"
                                                             + "chmod g+s " + pstrFolderPathSVG + "/TEMP" + "\n"
                                                                ,
                                out strCmdOut, out strCmdErr);

                            // The CREATE DIRECTORY script is written to the temp directory, run
                            // through sqlplus as system, then deleted. None of these three calls'
                            // results are checked.
                            this._sadfsqSolutionSrc.putFile(this._sadfsqSolutionSrc.StrAdxDirTmp + strSlash + "dirsql.sql", "create directory " + strFolderName + " as '" + pstrFolderPathSVG + "/TEMP';\r\nexit;");
                            this._sadfsqSolutionSrc.runCmd(strEnvCmd + "sqlplus -L system/" + AdxServeur.decryptPasswd(_strDBAdminPasswd) + " @" + this._sadfsqSolutionSrc.StrAdxDirTmp + strSlash + "dirsql.sql",
                            out strCmdOut, out strCmdErr);
                            this._sadfsqSolutionSrc.delFile(this._sadfsqSolutionSrc.StrAdxDirTmp + strSlash + "dirsql.sql");
                        }
                        else
                        {
                            this._sadfsqSolutionSrc.putFile(this._sadfsqSolutionSrc.StrAdxDirTmp + strSlash + "dirsql.sql", "create directory " + strFolderName + " as '" + pstrFolderPathSVG + "';\r\nexit;");
                            this._sadfsqSolutionSrc.runCmd(strEnvCmd + "sqlplus -L system/" + AdxServeur.decryptPasswd(_strDBAdminPasswd) + " @" + this._sadfsqSolutionSrc.StrAdxDirTmp + strSlash + "dirsql.sql",
                            out strCmdOut, out strCmdErr);
                            this._sadfsqSolutionSrc.delFile(this._sadfsqSolutionSrc.StrAdxDirTmp + strSlash + "dirsql.sql");
                        }

                        // REUSE_DUMPFILES and compression=all are added only when both databases
                        // are at dbver "11".
                        if (this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.dbver") == "11"
                             && this._adxSolutionDest.ComponentDatabase.dictionnaryGet("database.software.dbver") == "11")
                        {
                            strEnvCmd = strEnvCmd + "expdp system/" + AdxServeur.decryptPasswd(_strDBAdminPasswd) + " REUSE_DUMPFILES=yes compression=all directory=" + strFolderName + " dumpfile=" + pstrFolder + ".pdmp logfile=" + pstrFolder + "_expdp.log schemas=" + pstrFolder + strSep;
                        }
                        else
                        {
                            strEnvCmd = strEnvCmd + "expdp system/" + AdxServeur.decryptPasswd(_strDBAdminPasswd) + " directory=" + strFolderName + " dumpfile=" + pstrFolder + ".pdmp logfile=" + pstrFolder + "_expdp.log schemas=" + pstrFolder + strSep;
                        }
                        strExpDBaseFile = pstrFolderPathSVG + strSlash + pstrFolder + ".pdmp";
                    }
                    else
                    {
                        // The classic exp writes <folder>.dmp straight into the SVG folder for
                        // OWNER=<folder>.
                        strEnvCmd = strEnvCmd + "exp system/" + AdxServeur.decryptPasswd(_strDBAdminPasswd) + " file=" + pstrFolderPathSVG + strSlash + pstrFolder + ".dmp OWNER=" + pstrFolder + strSep;
                        strExpDBaseFile = pstrFolderPathSVG + strSlash + pstrFolder + ".dmp";
                    }
                }
                else // A priori v9
                {

                    strEnvCmd = strEnvCmd + "exp system/" + AdxServeur.decryptPasswd(_strDBAdminPasswd) + " file=" + pstrFolderPathSVG + strSlash + pstrFolder + ".dmp OWNER=" + pstrFolder + strSep;
                    strExpDBaseFile = pstrFolderPathSVG + strSlash + pstrFolder + ".dmp";
                }

                // Only the export's own run is assigned to strRetour. The final file check below
                // decides the outcome.
                string strRetour = this._sadfsqSolutionSrc.runCmd(strEnvCmd, out strCmdOut, out strCmdErr);

                //on le copie
                if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                {
                    // On Unix the .pdmp is copied from TEMP up into the SVG folder, made
                    // group-writable with chmod 664, and TEMP is removed.
                    this._sadfsqSolutionSrc.runCmd("cp " + pstrFolderPathSVG + "/TEMP/" + pstrFolder + ".pdmp " + pstrFolderPathSVG + "\n"
                                                     + "chmod 664 " + pstrFolderPathSVG + "/" + pstrFolder + ".pdmp " + "\n"
                                                     + "rm -rf " + pstrFolderPathSVG + "/TEMP"
                       ,
                    out strCmdOut, out strCmdErr);
                }
                else
                {
                    strEnvCmd = pstrFolderPathSVG.Substring(0, 2) + "\r\n";
                    strEnvCmd = strEnvCmd + "cd " + pstrFolderPathSVG + "\r\n";
                    strEnvCmd = strEnvCmd + "ren " + pstrFolder + ".pdmp " + pstrFolder + ".pdmp";

                    this._sadfsqSolutionSrc.runCmd(strEnvCmd, out strCmdOut, out strCmdErr);
                }

                //on verifie quil sest bien cree
                strRetour = this._sadfsqSolutionSrc.isFileExist(strExpDBaseFile);

                // The existence check on the expected .pdmp or .dmp is the only success test. The
                // logged message uses the errExpDBaseSql key in this ORACLE variant too.
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.info(this._txtHelper.getText("errExpDBaseSql") + " \r\n " + strRetour + "\r\n" + strCmdErr + "\r\n" + strCmdOut);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExpDBaseOra"));
            return "ok";
        }
        /// <summary>
        /// SQL Server variant. For each data table, bcp writes a native-format .dmp and a matching
        /// .fmt format file into the SVG folder, all in one batch run.
        /// </summary>
        public virtual string expDBaseSql(string pstrFolder, string pstrDbAdminPass, string pstrFolderPathSVG, ArrayList plstTables, ArrayList plstViews, bool pbSVGNoData)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExpDBaseSql"));

            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strRetour, strCmdOut, strCmdErr;
                // The database home comes from the runtime's ODBC setting and falls back to the
                // database component's dbhome when that is null or blank.
                string strWorkOS = this._adxSolutionSrc.ComponentRuntimeMain.dictionnaryGet("runtime.odbc.dbhome");
                if (strWorkOS == null || strWorkOS.Trim() == "")
                {
                    strWorkOS = this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.dbhome");
                }
                string strServer = this._adxSolutionSrc.ComponentDatabase.ServerName;
                string strInstance = this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance");
                string strBase = this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.adonix.sqlbase");
                string strPwd = AdxServeur.decryptPasswd(_strDBAdminPasswd);

                StringBuilder sbCmd = new StringBuilder();
                // Charger l'environnement
                sbCmd.Append(@"Call ").Append(this._adxSolutionSrc.ComponentRuntimeMain.Path).Append(@"\bin\env.bat");

                foreach (string strTable in plstTables)
                {
                    if (!plstViews.Contains(strTable))
                    {
                        sbCmd.Append("\r\n");
                        // bcp out with -N exports <base>.<folder>.<table> in native format,
                        // connecting as sa to <server>\<instance>. Every path and value is wrapped
                        // in double quotes.
                        sbCmd.Append(@"""" + strWorkOS + @"\Binn\bcp.exe""" + " " + @"""" + strBase + "." + pstrFolder + "." + strTable + @"""" + " out " + @"""" + pstrFolderPathSVG + "\\" + strTable + ".dmp" + @"""" + " " + "-U " + @"""" + "sa" + @"""" + " -P " + @"""" + strPwd + @"""" + " " + "-S " + @"""" + strServer + "\\" + strInstance + @"""" + " " + "-N" + "\r\n");

                        // format nul -f produces the format file that describes the native .dmp
                        // layout.
                        sbCmd.Append(@"""" + strWorkOS + @"\Binn\bcp.exe""" + " " + @"""" + strBase + "." + pstrFolder + "." + strTable + @"""" + " " + "format nul -f " + @"""" + pstrFolderPathSVG + "\\" + strTable + ".fmt" + @"""" + " " + "-U " + @"""" + "sa" + @"""" + " -P " + @"""" + strPwd + @"""" + " " + "-S " + @"""" + strServer + "\\" + strInstance + @"""" + " " + "-N" + "\r\n");
                        sbCmd.Append("\r\n");
                    }
                }

                string strCmd = sbCmd.ToString();

                // Any stderr output from any table fails the step. No file check follows.
                strRetour = _sadfsqSolutionSrc.runDosCmd(strCmd, out strCmdOut, out strCmdErr);

                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.info(this._txtHelper.getText("errExpDBaseSql") + " \r\n " + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExpDBaseSql"));
            return "ok";
        }
        //Creer l'archive d'un folder.
        public virtual string archiveCreate(string pstrFolder, string pstrSVGFolder)
        {
            // Archives the folder only when the destination solution differs from the source. For
            // the same solution, copyFolder moves the data directly, so this returns "ok" without
            // doing anything.
            this._traceHelper.info(this._txtHelper.getText("msgBeginCreArch"));

            // The dispatch depends on the shape of ConfigPath: a leading "/" selects the
            // tar/gzip/split pipeline, anything else the 7za pipeline.
            if (this._adxSolutionDest.Name != this._adxSolutionSrc.Name)
            {
                this._traceHelper.info(this._txtHelper.getText("msgCreArch") + " - " + pstrFolder);
                // de suite, dispatcher suivant que c'est windows ou unix
                if (this._adxSolutionSrc.ConfigPath.StartsWith("/"))
                {
                    return archiveCreateUnix(pstrFolder, pstrSVGFolder);
                }
                else
                {
                    return archiveCreateWin32(pstrFolder, pstrSVGFolder);
                }
            }
            else
            {
                this._traceHelper.info(this._txtHelper.getText("msgEndCreArch"));
                return "ok";
            }
        }

        /// <summary>
        /// Packs the folder, and for non-V130 applications X3_PUB/&lt;folder&gt;, into gzip volumes
        /// of 500 MB named &lt;folder&gt;.tar.gz.001, .002 and so on in ConfigPath. It then removes
        /// the SVG subfolder, and a failed removal only gives "warn".
        /// </summary>
        public virtual string archiveCreateWin32(string pstrFolder, string pstrSVGFolder)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginCreArchWx"));

            // Se connecter
            if (sadfsqConnectSrc(ref _sadfsqSolutionSrc))
            {
                string strCmdOut, strCmdErr;
                string strSlash = @"\";
                // The local 7za.exe is copied into ConfigPath and called from there, and it is
                // deleted after a successful archive.
                string strFile7zaSrc = _adxSolutionSrc.ConfigPath + strSlash + "7za.exe";

                // Le 7zip local
                string strFile7zaDest = Config.DEFAULTCONFIGHOME + Config.PLATFORMSEP + "7za.exe";
                
                // On opte aujourd'hui pour le nom du folder, plus de date de jour
                string strPathTarFileSrc =  _adxSolutionSrc.ConfigPath + strSlash + pstrFolder + ".tar.gz";

                string strRetour;

                // Ne pas prendre de risque, on commence par copier le 7zip
                strRetour =  _sadfsqSolutionSrc.copyFile(strFile7zaDest, strFile7zaSrc);

                // If 7za cannot be placed on the server, the step ends before any archive work
                // starts.
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.error(this._txtHelper.getText("errPutSrfTar"));
                    return "ko";
                }

                // The environment is loaded, the drive is switched using the first two characters
                // of ConfigPath, and the script enters ConfigPath, so the folder paths below stay
                // relative.
                string strCmd = "Call " + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";

                // Acces au repertoire
                strCmd = strCmd + _adxSolutionSrc.ConfigPath.Substring(0, 2) + "\r\n";
                strCmd = strCmd + "cd " + _adxSolutionSrc.ConfigPath + "\r\n";

                // Preparation
                strCmd = strCmd + strFile7zaSrc;


                // Creation de l'archive tar zippee en plusieurs fichiers
                strCmd = strCmd + " a dummy -ttar -bd -ssw -so " + pstrFolder + "/";
                // Non-V130 applications also keep files under X3_PUB/<folder>, so that tree goes
                // into the same tar stream.
                if (this._adxSolutionSrc.ComponentApplication.Version != "V130")                
                {
                    strCmd = strCmd + " X3_PUB/" + pstrFolder + "/";
                }
                // The first 7za writes the tar to stdout, and the second reads it with -si and
                // compresses it into gzip volumes at level 7, split every 500 MB by -v500m. Errors
                // from each side are logged to tar2.log and tar.log.
                strCmd = strCmd + @" 2>tar2.log | " + strFile7zaSrc + @" a " + strPathTarFileSrc + @" -bd -si -tgzip -mx7 -v500m";
                strCmd = strCmd + @" > tar.log 2>&1 " + "\r\n";

                // On a non-zero errorlevel the batch echoes an error line and both logs to stderr.
                // That stderr text is what fails the step below, and both logs are deleted either
                // way.
                strCmd = strCmd + @"if not errorlevel 1 goto END " + "\r\n";
                strCmd = strCmd + @"echo ""ERRORS in 7za !"" 1>&2  " + "\r\n";
                strCmd = strCmd + @"type tar2.log 1>&2  "  + "\r\n";
                strCmd = strCmd + @"type tar.log 1>&2  "  + "\r\n";
                strCmd = strCmd + @":END  "  + "\r\n";
                //si tout s'est bien passe les fichiers seront supprime
                strCmd = strCmd + @"del /f tar2.log  " + "\r\n";
                strCmd = strCmd + @"del /f tar.log  " + "\r\n";
    
                //Cela peut ctre long, on passe en mode long timeout.
                this._sadfsqSolutionSrc.setLongTimeout();
                // The long timeout covers compression and is reset right after the call.
                strRetour = _sadfsqSolutionSrc.runDosCmd(strCmd, out strCmdOut, out strCmdErr);
                //On revient en mode default timeout
                this._sadfsqSolutionSrc.setDefaultTimeout();

                // Any stderr output already fails here, because the echo above writes the error
                // text to stderr.
                if ((strRetour != AdxServeur.CST_RESPONSE_OK)  || (strCmdErr != ""))
                {
                    this._traceHelper.error(this._txtHelper.getText("errCreArchWx") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }
                else if (strCmdErr.Contains("WARNINGS") || strCmdErr.Contains("ERRORS") || strCmdErr.Contains("System error:"))
                {
                    this._traceHelper.error(this._txtHelper.getText("errCreArchWx") + "\r\n" + strRetour);
                    this._traceHelper.error(strCmdOut);
                    this._traceHelper.error(strCmdErr);

                    return "ko";
                }

                //On supprime le 7zip
                _sadfsqSolutionSrc.delFile(strFile7zaSrc);

                //On controle que la copie sest bien effectue
                strRetour = this._sadfsqSolutionSrc.isFileExist(strPathTarFileSrc + ".001");
                // The first volume .001 must exist, or the archive is treated as not created.
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.error(this._txtHelper.getText("errCreArchWx") + "\r\n" + strRetour);
                    this._traceHelper.error(strCmdOut);
                    this._traceHelper.error(strCmdErr);

                    return "ko";
                }

                //Suppression du dossier SVG
                strCmd = "Call " + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";
                // The SVG subfolder is removed from inside the folder, because the archive already
                // holds its content.
                strCmd = strCmd + _adxSolutionSrc.ConfigPath.Substring(0, 2) + "\r\n";
                strCmd = strCmd + "cd " + _adxSolutionSrc.ConfigPath + "\r\n";
                strCmd = strCmd + "cd " + pstrFolder + "\r\n";
                strCmd = strCmd + "rmdir /S /Q " + pstrSVGFolder + "\r\n";

                strRetour = _sadfsqSolutionSrc.runDosCmd(strCmd, out strCmdOut, out strCmdErr);
                // A failed removal returns "warn". launch accepts "warn" in the transfer part, so
                // the run continues.
                if ((strRetour != AdxServeur.CST_RESPONSE_OK) || (strCmdErr != ""))
                {
                    _traceHelper.warning(this._txtHelper.getText("wngDelFile"));
                    _traceHelper.warning(strRetour);
                    _traceHelper.warning(strCmdOut);
                    _traceHelper.warning(strCmdErr);
                    return "warn";
                }

                this._traceHelper.info(this._txtHelper.getText("msgCreArchCompOk"));
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndCreArchWx"));
            return "ok";
        }

        /// <summary>
        /// Unix variant. tar streams the folder, and X3_PUB/&lt;folder&gt; for non-V130
        /// applications, through gzip -9, and split cuts the result into 500 MB pieces with
        /// four-letter suffixes: .tar.gz.aaaa, .aaab and so on.
        /// </summary>
        public virtual string archiveCreateUnix(string pstrFolder, string pstrSVGFolder)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginCreArchUx"));

            // Se connecter
            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strSlash = "/";
                string strFolderName = pstrFolder + "/";
                // The X3_PUB path is relative because the script first changes into ConfigPath.
                string strFolderName7zExtra = "X3_PUB" + strSlash + pstrFolder + "/";

                string strPathTarFileSrc = _adxSolutionSrc.ConfigPath + strSlash + pstrFolder + ".tar.gz";
                string strRetour;
                string strCmdOut, strCmdErr;

                string strCmd = ". " + _adxSolutionSrc.ComponentRuntimeMain.Path + "/.profile\n";

                // Acces au repertoire
                strCmd = strCmd + "cd " + _adxSolutionSrc.ConfigPath + '\n';

                // Creation de l'archive tar gzip en cascade des fichiers
                strCmd = strCmd + "tar -cf - " + strFolderName;
                if (this._adxSolutionSrc.ComponentApplication.Version != "V130")
                {
                    strCmd = strCmd + " " + strFolderName7zExtra;
                }
                // -a4 gives four-letter suffixes, and the trailing "." after the base name yields
                // names such as <folder>.tar.gz.aaaa.
                strCmd = strCmd + " | gzip -c9 | split -a4 -b500m - " + strPathTarFileSrc + '.';
                strCmd = strCmd + '\n';

                //Cela peut ctre long, on passe en mode long timeout.
                this._sadfsqSolutionSrc.setLongTimeout();
                strRetour = _sadfsqSolutionSrc.runUnixCmd(strCmd, out strCmdOut, out strCmdErr);
                //On revient en mode default timeout
                this._sadfsqSolutionSrc.setDefaultTimeout();

                // Any stderr from tar, gzip or split fails the step.
                if ((strRetour != AdxServeur.CST_RESPONSE_OK) || (strCmdErr != ""))
                {
                    this._traceHelper.error(this._txtHelper.getText("errCreArchUx") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }

                //On controle que la copie sest bien effectue
                strRetour = this._sadfsqSolutionSrc.isFileExist(strPathTarFileSrc + ".aaaa");
                // The first piece .aaaa must exist, or no archive was produced.
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.error(this._txtHelper.getText("errCreArchUx") + "\r\n" + strRetour + "\r\n" + strCmdErr + "\r\n" + strCmdOut);

                    return "ko";
                }

                //Suppression du dossier SVG
                strCmd = ". " + _adxSolutionSrc.ComponentRuntimeMain.Path + "/.profile\n";
                strCmd = strCmd + "cd " + _adxSolutionSrc.ConfigPath + '\n';
                // The SVG subfolder is removed from <folder>/<SVG>. A failed removal only returns
                // "warn".
                strCmd = strCmd + "rm -rf " + strFolderName + pstrSVGFolder + '\n';
                
                strRetour = _sadfsqSolutionSrc.runUnixCmd(strCmd, out strCmdOut, out strCmdErr);
                if ((strRetour != AdxServeur.CST_RESPONSE_OK) || (strCmdErr != ""))
                {
                    _traceHelper.warning(this._txtHelper.getText("wngDelFile"));
                    _traceHelper.warning(strRetour);
                    _traceHelper.warning(strCmdOut);
                    _traceHelper.warning(strCmdErr);
                    return "warn";
                }

                this._traceHelper.info(this._txtHelper.getText("msgCreArchCompOk"));
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndCreArchUx"));
            return "ok";
        }

        // Transferer les archives vers la solution destination.
        public virtual string transfertFolder(string pstrFolder)
        {
            // Moves every archive volume of the folder from the source to the destination solution
            // through a local temp copy. Each volume is deleted on the source right after its
            // download. A volume whose upload then fails remains only in the local temp directory.
            this._traceHelper.info(this._txtHelper.getText("msgBeginTransfertFolder"));
            this._traceHelper.info(this._txtHelper.getText("msgTransfertFolder") + " - " + pstrFolder);

            string strRetour, strCmd, strCmdOut, strCmdErr;

            if (sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                this._sadfsqSolutionSrc.setLongTimeout();
                strRetour = null;

                // Builds <ConfigPath>/<folder>.tar.gz with the separator taken from the shape of
                // ConfigPath. The first volume's suffix is added next.
                string strFileFirstCandidat = _adxSolutionSrc.ConfigPath
                                              + (_adxSolutionSrc.ConfigPath.StartsWith("/") ? "/" : "\\")
                                              + pstrFolder
                                              + ".tar.gz";

                // Unix archives start at .aaaa (from split) and Windows archives at .001 (from
                // 7za). A missing first volume ends the step.
                if (((Serveur)this._sadfsqSolutionSrc).PlateForm == ConfigCST.CST_UNIX)
                {
                    strRetour = _sadfsqSolutionSrc.isFileExist(strFileFirstCandidat + ".aaaa");
                }
                else
                {
                    strRetour = _sadfsqSolutionSrc.isFileExist(strFileFirstCandidat + ".001");
                }
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.error(this._txtHelper.getText("errGetArch") + "\r\n" + strRetour);
                    return "ko";
                }

                // The volumes are listed by name pattern in ConfigPath, with ls -1 or dir /B, so
                // every piece is found however many there are.
                if (((Serveur)this._sadfsqSolutionSrc).PlateForm == ConfigCST.CST_UNIX)
                {
                    strCmd = "cd " + _adxSolutionSrc.ConfigPath + '\n';
                    strCmd = strCmd + "ls -1 " + pstrFolder + ".tar.gz.*";
                }
                else
                {
                    strCmd = this._adxSolutionSrc.ConfigPath[0] + @":" + "\r\n";
                    strCmd = strCmd + "cd " + _adxSolutionSrc.ConfigPath + '\n';
                    strCmd = strCmd + "dir /B " + pstrFolder + ".tar.gz.*";
                }

                strRetour = this._sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);
                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.error(this._txtHelper.getText("errGetArch") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }

                // Every listed name except an exact <folder>.tar.gz (compared case-insensitively)
                // is treated as a volume to move.
                ArrayList lstFiles = new ArrayList();
                System.IO.StringReader strReader = new System.IO.StringReader(strCmdOut);
                while (strReader.Peek() != -1)
                {
                    //On prend les fichiers .001 .002 .xxx
                    string strFileOut = strReader.ReadLine().Trim();
                    if (String.Compare(strFileOut, pstrFolder + ".tar.gz", true) != 0)
                    {
                        lstFiles.Add(strFileOut);
                    }
                }

                // Seulement ici, on instancie le SadFsq de la solution destination
                if (sadfsqConnectDest(ref this._sadfsqSolutionDest))
                {
                    // The destination is connected only here, once the source archives are known
                    // to exist. Long buffers are set on both clients for the large transfers.
                    this._sadfsqSolutionDest.setLongTimeout();
                    this._sadfsqSolutionDest.setBufferSizeLong();
                    this._sadfsqSolutionSrc.setBufferSizeLong();

                    foreach (string strFileName in lstFiles)
                    {
                        string strFileSrc = _adxSolutionSrc.ConfigPath + (_adxSolutionSrc.ConfigPath.StartsWith("/") ? "/" : "\\") + strFileName;
                        string strFileDest = _adxSolutionDest.ConfigPath + (_adxSolutionDest.ConfigPath.StartsWith("/") ? "/" : "\\") + strFileName;
                        // Each volume passes through the local temp directory under its own name.
                        string strFileDestTmpPath = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + strFileName;

                        _traceHelper.info(_txtHelper.getText("msgGetArch"));
                        _traceHelper.info(strFileSrc + " -> " + strFileDestTmpPath);
                        // A failed download resets the source buffer to short and stops the step.
                        // Volumes moved before it stay on the destination.
                        strRetour = _sadfsqSolutionSrc.getFile(strFileSrc, strFileDestTmpPath);
                        if (strRetour != AdxServeur.CST_RESPONSE_OK)
                        {
                            this._sadfsqSolutionSrc.setBufferSizeShort();
                            this._traceHelper.error(this._txtHelper.getText("errGetArch") + "\r\n" + strRetour);
                            return "ko";
                        }
                        // Deleting the source volume right away keeps the source from holding the
                        // archive a second time once it is on its way.
                        _sadfsqSolutionSrc.delFile(strFileSrc);

                        //Les suffixes Unix (.aaaa, .aaab...) deviennent numeriques (.001, .002...) sous Windows
                        if (((Serveur)_sadfsqSolutionDest).PlateForm != ConfigCST.CST_UNIX
                            && ((Serveur)_sadfsqSolutionSrc).PlateForm == ConfigCST.CST_UNIX)
                        {
                            // From a Unix source to a Windows destination, the letter suffix is
                            // turned into a 1-based number so that 7za finds .001, .002 and so on.
                            // The letters are reversed so that index 0 is the last letter, the
                            // lowest base-26 digit.
                            char[] num = strFileName.Substring((pstrFolder + ".tar.gz.").Length).ToCharArray();
                            Array.Reverse(num);
                            int nFin = 1;
                            for (int i = 0; i < num.Length; i++)
                            {
                                // Each letter adds (letter - 'a') * 26^position to a start of 1.
                                // For example, aaaa gives 1 (.001), aaab gives 2 (.002), and aaba
                                // gives 1 + 26 = 27 (.027).
                                nFin = nFin + (int)((num[i] - 'a') * Math.Pow(26, i));
                            }
                            strFileDest = _adxSolutionDest.ConfigPath + (_adxSolutionDest.ConfigPath.StartsWith("/") ? "/" : "\\") + pstrFolder + ".tar.gz." + nFin.ToString("d3");
                        }

                        _traceHelper.info(_txtHelper.getText("msgPutArch"));
                        _traceHelper.info(strFileDestTmpPath + " -> " + strFileDest);
                        // The temp copy is sent to the destination under its final name. A failure
                        // resets the destination buffer and ends the step.
                        strRetour = _sadfsqSolutionDest.moveFile(strFileDestTmpPath, strFileDest);
                        if (strRetour != AdxServeur.CST_RESPONSE_OK)
                        {
                            this._sadfsqSolutionDest.setBufferSizeShort();
                            this._traceHelper.error(this._txtHelper.getText("errPutArch") + "\r\n" + strRetour);
                            return "ko";
                        }
                    }

                    // Both buffers go back to short after all volumes are moved.
                    this._sadfsqSolutionDest.setBufferSizeShort();
                    this._sadfsqSolutionSrc.setBufferSizeShort();
                }
                else
                {
                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndTransfertFolder"));
            return "ok";
        }

        //Tranferer les fichiers dans le memes folders mais de solutions differentes.
        public virtual string copyFolder(string pstrFolder, string pstrNewFolder, string pstrFolderPathSVG)
        {
            // Same-solution transfer. It renames the dump to match the new folder, copies <folder>
            // and X3_PUB/<folder> into <new folder> trees in the destination ConfigPath, and then
            // removes the SVG folder.
            this._traceHelper.info(this._txtHelper.getText("msgBeginTransfertFolder"));
            this._traceHelper.info(this._txtHelper.getText("msgTransfertFolder") + " - " + pstrFolder);

            string strCmd, strCmdOut, strCmdErr;

            //Se connecter
            if (this.sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strRetour = null;
                // The source is <ConfigPath>/<folder>. The destination ends with a separator so
                // that cp and xcopy treat it as a directory.
                string strPathFileFirstSrc = this._adxSolutionSrc.ConfigPath + (this._adxSolutionSrc.ConfigPath.StartsWith("/") ? "/" : "\\") + pstrFolder;
                // The separators are taken from the shape of each solution's ConfigPath.
                string strPathFileFirstDest = this._adxSolutionDest.ConfigPath + (this._adxSolutionDest.ConfigPath.StartsWith("/") ? "/" : "\\") + pstrNewFolder + (this._adxSolutionDest.ConfigPath.StartsWith("/") ? "/" : "\\");

                this._sadfsqSolutionSrc.setLongTimeout();
                // On Windows an existing <folder>.dmp in the SVG folder is renamed <new
                // folder>.dmp, so the copied dump carries the new folder's name.
                if ((this._sadfsqSolutionSrc.PlateForm != ConfigCST.CST_UNIX) && (this._sadfsqSolutionSrc.isFileExist(pstrFolderPathSVG + "\\" + pstrFolder + ".dmp") == AdxServeur.CST_RESPONSE_OK))
                {
                    strCmd = pstrFolderPathSVG.Substring(0, 2) + "\r\n";
                    strCmd = strCmd + "cd " + pstrFolderPathSVG + "\r\n";
                    //Pour renomme le dump s'il a le nom du dossier
                    strCmd = strCmd + "ren " + pstrFolder + ".dmp " + pstrNewFolder + ".dmp";

                    strCmd = strCmd ?? "";
                    strRetour = this._sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);
                    if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                    {
                        this._traceHelper.error(this._txtHelper.getText("errGetArch") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }
                }
                //Gerer l'export Unix
                else if (this._sadfsqSolutionSrc.isFileExist(pstrFolderPathSVG + "//" + pstrFolder + ".dmp") == AdxServeur.CST_RESPONSE_OK)
                {
                    // Otherwise an existing dump under the "//" form of the path is renamed with
                    // mv. The doubled slash reads as a single one on Unix.
                    strCmd = "mv " + pstrFolderPathSVG + "//" + pstrFolder + ".dmp " + pstrFolderPathSVG + "//" + pstrNewFolder + ".dmp";

                    strCmd = strCmd ?? "";
                    strRetour = this._sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);
                    if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                    {
                        this._traceHelper.error(this._txtHelper.getText("errGetArch") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }
                }
                //Copier une bonne fois pour toute sur la conf destination
                if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                {
                    // mkdir -p creates the destination and its parents, and cp -rf copies the
                    // folder's content, SVG subfolder included, since it has not been removed yet.
                    strCmd = "mkdir -p " + strPathFileFirstDest+'\n';
                    strCmd += "cp -rf " + strPathFileFirstSrc + "/* " + strPathFileFirstDest+'\n';

                    strCmd = strCmd ?? "";
                }
                else
                {
                    // xcopy with /E copies subfolders including empty ones, /H hidden files, /Y
                    // overwrites without asking, and /Q runs quietly.
                    strCmd = "xcopy " + strPathFileFirstSrc + " " + strPathFileFirstDest + "/E /Q /H /Y";

                    strCmd = strCmd ?? "";
                }
                strRetour = this._sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);
                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.error(this._txtHelper.getText("errGetArch") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }

                //Maintenant les XCOPY en X3_PUB
                strPathFileFirstSrc = this._adxSolutionSrc.ConfigPath + (this._adxSolutionSrc.ConfigPath.StartsWith("/") ? "/" : "\\") + "X3_PUB" + (this._adxSolutionSrc.ConfigPath.StartsWith("/") ? "/" : "\\") + pstrFolder;
                // The same copy then runs for X3_PUB/<folder> into X3_PUB/<new folder>.
                strPathFileFirstDest = this._adxSolutionDest.ConfigPath + (this._adxSolutionDest.ConfigPath.StartsWith("/") ? "/" : "\\") + "X3_PUB" + (this._adxSolutionSrc.ConfigPath.StartsWith("/") ? "/" : "\\") + pstrNewFolder + (this._adxSolutionDest.ConfigPath.StartsWith("/") ? "/" : "\\");

                if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                {
                    strCmd = "mkdir -p " + strPathFileFirstDest+'\n';
                    strCmd += "cp -rf " + strPathFileFirstSrc + "/* " + strPathFileFirstDest+'\n';

                    strCmd = strCmd ?? "";
                }
                else
                {
                    strCmd = "xcopy " + strPathFileFirstSrc + " " + strPathFileFirstDest + "/E /Q /H /Y";

                    strCmd = strCmd ?? "";
                }
                strRetour = this._sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);
                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.error(this._txtHelper.getText("errGetArch") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                    return "ko";
                }

                //Nettoyage du dossier SVG
                if (this._sadfsqSolutionSrc.PlateForm != ConfigCST.CST_UNIX)
                {
                    // The SVG folder is removed from its parent directory, so the shell does not
                    // sit inside the folder it deletes. A failed removal returns "warn".
                    strCmd = pstrFolderPathSVG.Substring(0, 2) + "\r\n";
                    strCmd = strCmd + "cd " + pstrFolderPathSVG + "\r\n";
                    strCmd += "cd ..\r\n";
                    strCmd = strCmd + "rmdir /S /Q " + pstrFolderPathSVG; ;

                    strCmd = strCmd ?? "";
                }
                else
                {
                    strCmd = "cd " + pstrFolderPathSVG + "\n";
                    strCmd += "cd ..\n";
                    strCmd = strCmd + "rm -rf " + pstrFolderPathSVG; ;

                    strCmd = strCmd ?? "";
                }
                // The cleanup reuses the same connection, and its failure only warns because the
                // copies are already done.
                strRetour = this._sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);
                if ((strRetour != AdxServeur.CST_RESPONSE_OK) || (strCmdErr != ""))
                {
                    this._traceHelper.warning(this._txtHelper.getText("wngDelFile"));
                    this._traceHelper.warning(strRetour);
                    this._traceHelper.warning(strCmdOut);
                    this._traceHelper.warning(strCmdErr);
                    return "warn";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndTransfertFolder"));
            return "ok";
        }

        /// <summary>
        /// Unpacks the transferred volumes on the destination when it differs from the source,
        /// choosing the variant by the destination server's platform. For the same solution,
        /// copyFolder has already placed the files, so this returns "ok".
        /// </summary>
        public virtual string archiveExpand(string pstrFolder, string pstrNewFolder, string pstrFolderPathSVG, bool pbUseImp)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginArchExp"));

            if (this._adxSolutionDest.Name != this._adxSolutionSrc.Name)
            {
                this._traceHelper.info(this._txtHelper.getText("msgArchExp") + " - " + pstrFolder);

                if (sadfsqConnectDest(ref this._sadfsqSolutionDest))
                {
                    // The destination platform, not the source's, decides the tools, since the
                    // volumes are unpacked there.
                    if (((Serveur)this._sadfsqSolutionDest).PlateForm == ConfigCST.CST_UNIX)
                    {
                        return archiveExpandUnix(pstrFolder, pstrNewFolder, pstrFolderPathSVG, pbUseImp);
                    }
                    else
                    {
                        return archiveExpandWin32(pstrFolder, pstrNewFolder, pstrFolderPathSVG, pbUseImp);
                    }
                }
                else
                {
                    return "ko";
                }
            }
            else
            {
                this._traceHelper.info(this._txtHelper.getText("msgEndArchExp"));
                return "ok";
            }
        }

        /// <summary>
        /// Unpacks the volumes on a Windows destination with a copied 7za.exe. When the folder is
        /// renamed, it extracts into a random temp directory first and then copies the trees into
        /// the new names. Afterwards it removes the volumes and 7za.
        /// </summary>
        public virtual string archiveExpandWin32(string pstrFolder, string pstrNewFolder, string pstrFolderPathSVG, bool pbUseImp)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExpArchWx"));

            // Se connecter
            if (this.sadfsqConnectDest(ref this._sadfsqSolutionDest))
            {
                //On met du long timeout sur le dest
                this._sadfsqSolutionDest.setLongTimeout();

                string strCmd, strCmdOut, strCmdErr;
                string strSlash = "\\";
                // 7za.exe is copied from the local configuration home into the destination
                // ConfigPath.
                string strFile7zaSrc = this._adxSolutionDest.ConfigPath + strSlash + @"7za.exe";
                string strFile7zaDest = Config.DEFAULTCONFIGHOME + Config.PLATFORMSEP + "7za.exe";
                string strPathTarFile = this._adxSolutionDest.ConfigPath + strSlash + pstrFolder + ".tar";

                // On opte aujourd'hui pour le nom du folder, plus de date de jour
                string strPathTarFileSrc =  _adxSolutionDest.ConfigPath + strSlash + pstrFolder + ".tar.gz";

                string strRetour;
                // Ne pas prendre de risque, on commence par copier le 7zip
                strRetour =  _sadfsqSolutionDest.copyFile(strFile7zaDest, strFile7zaSrc);

                // If 7za cannot be placed, the step ends before any volume is touched.
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.error(this._txtHelper.getText("errPutSrfTar"));
                    return "ko";
                }
                // When the names differ, the archive still holds <folder> paths, so it is unpacked
                // aside and copied into <new folder> afterwards.
                if (pstrFolder != pstrNewFolder)
                {
                    //Le TEMP doit tre prive, rpertoire driv d'un numro tir au sort
                    string strNewFolderPath = Config.RANDOM_GENERATOR.Next().ToString();

                    // The random number names a private temp directory under ConfigPath, and it is
                    // removed at the end of the batch.
                    strCmd = "Call " + _adxSolutionDest.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";

                    // Acces au repertoire
                    strCmd = strCmd + _adxSolutionDest.ConfigPath.Substring(0, 2) + "\r\n";
                    strCmd = strCmd + "cd " + _adxSolutionDest.ConfigPath + "\r\n";

                    strCmd = strCmd + "mkdir " + strNewFolderPath + "\r\n";

                    // The target trees are created only when they are missing, so mkdir writes no
                    // error to stderr for existing folders.
                    if (this._sadfsqSolutionDest.isFileExistDos(this._adxSolutionDest.ConfigPath + strSlash + pstrNewFolder) != AdxServeur.CST_RESPONSE_OK)
                    {
                        strCmd = strCmd + "mkdir " + pstrNewFolder + "\r\n";
                    }

                    if (this._sadfsqSolutionDest.isFileExistDos(this._adxSolutionDest.ConfigPath + strSlash + "X3_PUB" + strSlash + pstrNewFolder) != AdxServeur.CST_RESPONSE_OK)
                    {
                        strCmd = strCmd + @"mkdir X3_PUB\" + pstrNewFolder + "\r\n";
                    }

                    // Opening .001 lets 7za read all the volumes in sequence. It writes the
                    // gzip-decoded tar to stdout, which the second 7za extracts with -ttar into
                    // the temp directory.
                    strCmd = strCmd + strFile7zaSrc + " x -so " + strPathTarFileSrc + ".001 -bd 2>tar2.log | ";

                    // D'abord on expand dans le rpertoire temporaire
                    strCmd = strCmd + strFile7zaSrc + " x -si -ttar -o" + strNewFolderPath + @"\ -bd ";
                    // The 7za messages go to tar.log and tar2.log, and they reach stderr only
                    // through the errorlevel block.
                    strCmd = strCmd + " > tar.log 2>&1 " + "\r\n";

                    // A non-zero errorlevel echoes an error line and both logs to stderr, which
                    // makes the step return "ko" below.
                    strCmd = strCmd + @"if not errorlevel 1 goto END " + "\r\n";
                    strCmd = strCmd + @"echo ""ERRORS in 7za !"" 1>&2  " + "\r\n";
                    strCmd = strCmd + @"type tar2.log 1>&2  " + "\r\n";
                    strCmd = strCmd + @"type tar.log 1>&2  " + "\r\n";
                    strCmd = strCmd + @":END  " + "\r\n";
                    strCmd = strCmd + @"del /f tar2.log  " + "\r\n";
                    strCmd = strCmd + @"del /f tar.log  " + "\r\n";

                    // xcopy pour copier et renommer dans les dossiers destinations
                    strCmd = strCmd + @"xcopy " + strNewFolderPath + @"\" + pstrFolder + @" " + pstrNewFolder + @" /Q /E /H /Y " + "\r\n";
                    // The X3_PUB copy depends on the source application version, because
                    // archiveCreate put X3_PUB into the archive only for non-V130 sources.
                    if (this._adxSolutionSrc.ComponentApplication.Version != "V130")
                    {
                        strCmd = strCmd + @"xcopy " + strNewFolderPath + @"\X3_PUB\" + pstrFolder + @" X3_PUB\" + pstrNewFolder + @" /Q /E /H /Y " + "\r\n";
                    }
                    // The temp directory is removed inside the same batch after both copies.
                    strCmd = strCmd + @"rmdir /Q /S " + strNewFolderPath + "\r\n";

                    // On failure, 7za is deleted but the volumes are kept, so the expansion can be
                    // tried again.
                    strRetour = this._sadfsqSolutionDest.runDosCmd(strCmd, out strCmdOut, out strCmdErr);
                    if ((strRetour != AdxServeur.CST_RESPONSE_OK) || (strCmdErr != ""))
                    {
                        this._sadfsqSolutionDest.delFile(strFile7zaSrc);
                        this._traceHelper.error(this._txtHelper.getText("errExpArchWnx") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }
                }
                else
                {
                    // Acces au repertoire
                    strCmd = "Call " + _adxSolutionDest.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";
                    strCmd = strCmd + _adxSolutionDest.ConfigPath.Substring(0, 2) + "\r\n";
                    strCmd = strCmd + "cd " + _adxSolutionDest.ConfigPath + "\r\n";

                    // Dcompression en une ligne .tar.gz.001
                    strCmd = strCmd + strFile7zaSrc + " x -so " + strPathTarFileSrc + ".001 -bd 2>tar2.log | ";
                    // Without a rename, extraction goes straight into ConfigPath, and -y
                    // overwrites existing files without prompting.
                    strCmd = strCmd + strFile7zaSrc + " x -si -ttar -bd -y ";
                    strCmd = strCmd + " > tar.log 2>&1 " + "\r\n";

                    strCmd = strCmd + @"if not errorlevel 1 goto END " + "\r\n";
                    strCmd = strCmd + @"echo ""ERRORS in 7za !"" 1>&2  " + "\r\n";
                    strCmd = strCmd + @"type tar2.log 1>&2  " + "\r\n";
                    strCmd = strCmd + @"type tar.log 1>&2  " + "\r\n";
                    strCmd = strCmd + @":END  " + "\r\n";
                    strCmd = strCmd + @"del /f tar2.log  " + "\r\n";
                    strCmd = strCmd + @"del /f tar.log  " + "\r\n";

                    strRetour = this._sadfsqSolutionDest.runDosCmd(strCmd, out strCmdOut, out strCmdErr);
                    if ((strRetour != AdxServeur.CST_RESPONSE_OK) || (strCmdErr != ""))
                    {
                        this._sadfsqSolutionDest.delFile(strFile7zaSrc);
                        this._traceHelper.error(this._txtHelper.getText("errExpArchWnx") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }
                }

                //Suppression des fichiers ayant servi  l'expandage : .7za .tar .TGZ
                this._sadfsqSolutionDest.delFile(strPathTarFileSrc);
                this._sadfsqSolutionDest.delFile(strPathTarFile);
                this._sadfsqSolutionDest.delFile(strFile7zaSrc);
                // After .tar.gz, .tar and 7za are deleted, a wildcard del removes every .tar.gz.*
                // volume.
                this._sadfsqSolutionDest.runDosCmd("del /F /Q " + strPathTarFileSrc + ".*", out strCmdOut, out strCmdErr);

                this._traceHelper.info(this._txtHelper.getText("msgDeCompArchOk"));
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExpArchWx"));
            return "ok";
        }
                
        /// <summary>
        /// Unix destination variant. cat joins all the volumes in name order, which matches split's
        /// aaaa, aaab sequence, pipes them through gzip -d and extracts with tar. A rename goes
        /// through a random temp directory, as on Windows.
        /// </summary>
        public virtual string archiveExpandUnix(string pstrFolder, string pstrNewFolder, string pstrFolderPathSVG, bool pbUseImp)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginExpArchUx"));

            // Se connecter
            if (sadfsqConnectDest(ref this._sadfsqSolutionDest))
            {
                //On met du long timeout sur le dest
                this._sadfsqSolutionDest.setLongTimeout();

                string strSlash = "/";

                // On opte aujourd'hui pour le nom du folder, plus de date de jour
                string strPathTarFileSrc =  _adxSolutionDest.ConfigPath + strSlash + pstrFolder + ".tar.gz";

                string strRetour, strCmdOut, strCmdErr;
                string strCmd;

                // As on Windows, a new name means extracting into a private random directory and
                // then moving the trees across.
                if (pstrFolder != pstrNewFolder)
                {
                    //Le TEMP doit tre prive, rpertoire driv d'un numro tir au sort
                    string strNewFolderPath = Config.RANDOM_GENERATOR.Next().ToString();

                    strCmd = ". " + this._adxSolutionDest.ComponentRuntimeMain.Path + "/.profile\n";

                    // Acces au repertoire
                    strCmd += "cd " + _adxSolutionDest.ConfigPath + '\n';
                    strCmd += "mkdir " + strNewFolderPath + '\n';

                    strCmd += "cd " + strNewFolderPath + '\n';

                    //Dcompresser tous les fichiers diviss                    
                    strCmd = strCmd + "cat ../" + pstrFolder + ".tar.gz.* " + "| gzip -d | tar -xvf - > tar.log 2>&1 " + '\n';
                    //On vrifie le code retour du tar
                    strCmd += "if [ $? -ne 0 ]; then cat tar.log >&2; rm -f tar.log;cd ..; rm -rf " + strNewFolderPath + ";exit 1; fi " + '\n';

                    strCmd += "cd .." + '\n';

                    // Both target trees are created with -p, so existing folders cause no error.
                    strCmd += "mkdir -p " + pstrNewFolder + " X3_PUB/" + pstrNewFolder + '\n';
                    strCmd += "mv -f " + strNewFolderPath + "/" + pstrFolder + "/* " + pstrNewFolder + "/" + '\n';
                    // The X3_PUB move follows the source version, matching what archiveCreateUnix
                    // packed.
                    if (this._adxSolutionSrc.ComponentApplication.Version != "V130")
                    {
                        strCmd += "mv -f " + strNewFolderPath + "/X3_PUB/" + pstrFolder + "/* X3_PUB/" + pstrNewFolder + "/" + '\n';
                    }
                    strCmd += "rm -rf " + strNewFolderPath + '\n';
                    // Within the script, a non-zero tar status copies the log to stderr, removes
                    // the temp directory and exits 1. The non-empty stderr then makes the step
                    // return "ko".
                    strRetour = this._sadfsqSolutionDest.runUnixCmd(strCmd, out strCmdOut, out strCmdErr);
                    if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                    {
                        this._traceHelper.error(this._txtHelper.getText("errExpArchUnx") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }
                }
                else
                {
                    strCmd = ". " + this._adxSolutionDest.ComponentRuntimeMain.Path + "/.profile\n";

                    // Acces au repertoire
                    strCmd += "cd " + _adxSolutionDest.ConfigPath + '\n';

                    //Dcompresser tous les fichiers diviss
                    //On vrifie le code retour de la commande compose
                    strCmd = strCmd + "cat " + pstrFolder + ".tar.gz.* " + "| gzip -d | tar -xvf - > tar.log 2>&1 " + '\n';
                    // Without a rename, extraction happens in ConfigPath itself. On failure the
                    // log is sent to stderr, and on success it is deleted.
                    strCmd += "if [ $? -ne 0 ]; then cat tar.log >&2; rm -f tar.log; exit 1; fi \n rm -f tar.log";

                    strRetour = this._sadfsqSolutionDest.runUnixCmd(strCmd, out strCmdOut, out strCmdErr);
                    if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                    {
                        this._traceHelper.error(this._txtHelper.getText("errExpArchUnx") + "\r\n" + strRetour + "\r\n" + strCmdErr);

                        return "ko";
                    }
                }

                //Suppression des fichiers ayant servi  l'expandage : .tar .TGZ
                this._sadfsqSolutionDest.delFile(_adxSolutionDest.ConfigPath + "/" + pstrFolder + ".tar");
                // The volumes are removed with a wildcard rm only after a successful expansion.
                this._sadfsqSolutionDest.runUnixCmd("rm -rf " + strPathTarFileSrc + ".*", out strCmdOut, out strCmdErr);
                this._traceHelper.info(this._txtHelper.getText("msgExpArchCompOk"));
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndExpArchUx"));
            return "ok";
        }

        /// <summary>
        /// Sets the folder's database user password. It writes a one-off SQL file to
        /// &lt;runtime&gt;/tmp/&lt;folder&gt;.sql and runs it through sqlplus (ORACLE) or osql
        /// (otherwise), deleting the file whatever the outcome.
        /// </summary>
        public virtual string xchangeDbPwd(string pstrFolder, string pstrPwd)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginDbPwd"));

            if (this.sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strRetour, strCmdOut, strCmdErr;
                // The separator follows the source server's platform and is used to place and
                // delete the SQL file.
                string pstrSep = (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX ? "/" : @"\");
                string strCmd;
                string strSql;

                //Construire le fichier temporaire de manip SQL
                if (_adxSolutionSrc.ComponentDatabase.Type == "ORACLE")
                {
                    // ALTER USER changes the schema user's password, followed by commit and exit
                    // so that SQL*Plus returns.
                    strSql = "alter user " + pstrFolder + " identified by " + pstrPwd + " ;\ncommit;\nexit";
                    if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                    {
                        strCmd = ". " + this._adxSolutionSrc.ComponentRuntimeMain.Path + "/.profile" + '\n';
                        // The system password is read straight from the dictionary here rather
                        // than from _strDBAdminPasswd, and decrypted at use.
                        strCmd = strCmd + "sqlplus system/" + AdxServeur.decryptPasswd(_adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) + " @" + this._adxSolutionSrc.ComponentRuntimeMain.Path + "/tmp/" + pstrFolder + ".sql" + '\n';
                    }
                    else
                    {
                        strCmd = "Call " + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";
                        strCmd = strCmd + "sqlplus system/" + AdxServeur.decryptPasswd(_adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) + " @" + this._adxSolutionSrc.ComponentRuntimeMain.Path + @"\tmp\" + pstrFolder + ".sql" + "\r\n";
                    }
                }
                else
                {
                    // On passe par un fichier
                    strSql = "exec sp_password @new = '" + (pstrPwd ?? "").Replace("'", "''") + "', @loginame = '" + (pstrFolder ?? "").Replace("'", "''") + "' \r\nGO\r\n";

                    strCmd = "Call " + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";

                    // osql runs the file with -i against <server>\<instance> and the configured
                    // base, as sa, using the decrypted internal password.
                    strCmd = strCmd + @"osql -S " + _adxSolutionSrc.ComponentDatabase.ServerName + @"\" + _adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance") + " -U sa -d " + _adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.adonix.sqlbase") + @" -i " + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\tmp\" + pstrFolder + ".sql -P " + AdxServeur.decryptPasswd(_adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")) + "\r\n";
                }

                // The SQL file is uploaded before running. A failed upload ends the step without
                // running anything.
                strRetour = _sadfsqSolutionSrc.putFile(_adxSolutionSrc.ComponentRuntimeMain.Path + pstrSep + "tmp" + pstrSep + pstrFolder + ".sql", strSql);
                if (strRetour != AdxServeur.CST_RESPONSE_OK)
                {
                    this._traceHelper.error(this._txtHelper.getText("errPutSql") + "\r\n" + strRetour + "\r\n" + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\tmp\" + pstrFolder + ".sql");

                    return "ko";
                }

                //Excuter la manip
                strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);

                //Supprimer le fichier SQL
                _sadfsqSolutionSrc.delFile(_adxSolutionSrc.ComponentRuntimeMain.Path + pstrSep + "tmp" + pstrSep + pstrFolder + ".sql");

                //Vrifier transfert et excution
                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    // A non-empty stderr fails the step, and both output streams are logged.
                    this._traceHelper.error(this._txtHelper.getText("errExecSQL") + "\r\n" + strRetour + "\r\n" + strCmdOut + "\r\n" + strCmdErr);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndDbPwd"));
            return "ok";
        }

        /// <summary>
        /// Runs adxora (ORACLE) or adxodbc (otherwise) for the folder with its new password, after
        /// loading the runtime environment.
        /// </summary>
        public virtual string createAdxFile(string pstrFolder, string pstrPwd)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginPwdAdx"));

            if (this.sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strRetour, strCmdOut, strCmdErr;
                string strCmd;

                //Construire la ligne de commande
                if (_adxSolutionSrc.ComponentDatabase.Type == "ORACLE")
                {
                    // On Unix only the profile is sourced before adxora. The Windows branch also
                    // runs sqlplus on the <folder>.sql path before adxora.
                    if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                    {
                        strCmd = ". "
                                + this._adxSolutionSrc.ComponentRuntimeMain.Path
                                + "/.profile" + '\n';
                    }
                    else
                    {
                        strCmd = "Call " + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";
                        strCmd = strCmd + "sqlplus system/" + AdxServeur.decryptPasswd(_adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) + " @" + this._adxSolutionSrc.ComponentRuntimeMain.Path + @"\tmp\" + pstrFolder + ".sql" + "\r\n";
                    }
                    // adxora takes the ORACLE SID from the dictionary, plus the folder as both the
                    // -u user and the final argument, with the new password.
                    strCmd += "adxora -b "
                                  + _adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.adonix.orasid")
                                  + " -u " + pstrFolder
                                  + " -p " + pstrPwd
                                  + " " + pstrFolder;
                }
                else
                {
                    strCmd = "Call " + _adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";
                    // adxodbc takes the database and data source from SQLS7_SID and DATASOURCE,
                    // which env.bat sets.
                    strCmd += "adxodbc -b %SQLS7_SID% -u "
                                  + pstrFolder
                                  + " -p " + pstrPwd
                                  + " -d %DATASOURCE% " + pstrFolder;
                }

                //Excuter la manip
                strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);

                //Vrifier transfert et excution
                if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                {
                    this._traceHelper.error(this._txtHelper.getText("errExecSQL") + "\r\n" + strRetour + "\r\n" + strCmdOut + "\r\n" + strCmdErr);

                    return "ko";
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndPwdAdx"));
            return "ok";
        }

        /// <summary>
        /// Refreshes the connection file used by the batch server, but only for the solution's main
        /// folder. It returns "warn" for the main folder, whether the file was copied or no batch
        /// directory was found, and "ok" for any other folder.
        /// </summary>
        public virtual string AdxFileBatch(string pstrFolder, string pstrPwd)
        {
            this._traceHelper.info(this._txtHelper.getText("msgBeginAdxFileBatch"));

            if (this.sadfsqConnectSrc(ref this._sadfsqSolutionSrc))
            {
                string strRetour, strCmdOut, strCmdErr;
                string strCmd;

                // The separator follows the source platform and is used to take the last segment
                // of the main folder path.
                string strSlash = (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX ? "/" : "\\");

                //Vrifier si on s'appelle Main Folder
                string strFolderNameOfficial = this._adxSolutionSrc.ComponentApplication.dictionnaryGet("application.folders.flddirmain");
                // Keeps the last path segment of flddirmain. For example, a/b/FOLD with "/" gives
                // FOLD, which is then compared with pstrFolder.
                strFolderNameOfficial = strFolderNameOfficial.Substring(strFolderNameOfficial.LastIndexOf(strSlash) + 1);

                if (strFolderNameOfficial == pstrFolder)
                {
                    //Construire la ligne de commande pour trouver le batch principal
                    string strLineBatApl = null;
                    if (_adxSolutionSrc.ComponentDatabase.Type == "ORACLE")
                    {
                        if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                        {
                            strCmd = ". " + this._adxSolutionSrc.ComponentRuntimeMain.Path + "/.profile" + '\n';

                            // Reads APPLI_0 from the first ABATPAR row by logging in as the folder
                            // user with the new password. -S suppresses the banner and -L gives a
                            // single logon attempt.
                            strCmd += "echo 'select APPLI_0 from ABATPAR where rownum=1;' |" + " sqlplus -S -L " + pstrFolder + "/" + pstrPwd + '\n';
                        }
                        else
                        {
                            strCmd = "Call " + this._adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";
                            strCmd += "echo select APPLI_0 from ABATPAR where rownum=1 ; |" + " %EXE_SQL% -S -L " + pstrFolder + "/" + pstrPwd + "\r\n";
                        }
                    }
                    else
                    {
                        strCmd = "Call " + this._adxSolutionSrc.ComponentRuntimeMain.Path + @"\bin\env.bat" + "\r\n";
                        // On SQL Server, osql runs the same query as sa against the folder's
                        // schema, with NOCOUNT so no row count is printed.
                        strCmd += @"%EXE_OSQL% -U sa -S %DB_NAM% -d %SQLS7_SID% -Q ""SET NOCOUNT ON select top 1 APPLI_0 from " + pstrFolder + @".ABATPAR"" -P " + AdxServeur.decryptPasswd(this._adxSolutionSrc.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")) + @" " + "\r\n";
                    }

                    //Excuter la manip
                    strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);

                    //Vrifier transfert et excution
                    if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                    {
                        this._traceHelper.error(this._txtHelper.getText("errFindBatchSrv") + "\r\n" + strRetour + "\r\n" + strCmdOut + "\r\n" + strCmdErr);
                        return "ko";
                    }

                    //chercher le folder aprs ------
                    strLineBatApl = null;
                    // The value is expected on the line after the dashed underline that the tools
                    // print below the column header. Without such a line, the step fails.
                    StringReader strReader = new StringReader(strCmdOut);
                    string strStringOut;
                    while ((strStringOut = strReader.ReadLine()) != null)
                    {
                        if (strStringOut.Trim().StartsWith("------"))
                        {
                            strLineBatApl = strReader.ReadLine();
                            break;
                        }
                    }
                    if (strLineBatApl == null)
                    {
                        this._traceHelper.error(this._txtHelper.getText("errNoFindBatchSrv") + "\r\n" + strCmdOut);
                        return "ko";
                    }
                    strLineBatApl = strLineBatApl.Trim();
                    // The value found names a directory under the runtime path, which is tested
                    // for an APL.ini.
                    string strAdxFileOut = this._adxSolutionSrc.ComponentRuntimeMain.Path + strSlash + strLineBatApl;

                    // A missing APL.ini only logs a warning and skips the copy. The method still
                    // ends with "warn".
                    strRetour = _sadfsqSolutionSrc.isFileExist(strAdxFileOut + strSlash + "APL.ini");
                    if (strRetour != AdxServeur.CST_RESPONSE_OK)
                    {
                        this._traceHelper.warning(this._txtHelper.getText("errNoFindBatchSrv") + "\r\n" + strLineBatApl);
                    }
                    else
                    {
                        //Construire la ligne de commande de copie
                        if (_adxSolutionSrc.ComponentDatabase.Type == "ORACLE")
                        {
                            if (this._sadfsqSolutionSrc.PlateForm == ConfigCST.CST_UNIX)
                            {
                                // The adxora or adxodbc file is copied from <application
                                // path>/<folder> over the batch directory, with cp -f on Unix and
                                // copy /Y on Windows.
                                strCmd = "cp -f " + this._adxSolutionSrc.ComponentApplication.Path + strSlash + pstrFolder + strSlash + @"adxora " + strAdxFileOut;
                            }
                            else
                            {
                                strCmd = "copy /Y " + this._adxSolutionSrc.ComponentApplication.Path + strSlash + pstrFolder + strSlash + @"adxora " + strAdxFileOut;
                            }
                        }
                        else
                        {
                            strCmd = "copy /Y " + this._adxSolutionSrc.ComponentApplication.Path + strSlash + pstrFolder + strSlash + @"adxodbc " + strAdxFileOut;
                        }

                        //Excuter la manip
                        strRetour = _sadfsqSolutionSrc.runCmd(strCmd, out strCmdOut, out strCmdErr);

                        //Vrifier transfert et excution
                        if (strRetour != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
                        {
                            this._traceHelper.error(this._txtHelper.getText("errUpdBatchSrv") + "\r\n" + strRetour + "\r\n" + strCmdOut + "\r\n" + strCmdErr);
                            return "ko";
                        }
                        // A warning, rather than info, asks for the batch server to be restarted
                        // after the file update.
                        this._traceHelper.warning(this._txtHelper.getText("msgBatchUpdOk") + "\r\n" + this._txtHelper.getText("msgRestartBatchSrv"));
                    }

                    this._traceHelper.info(this._txtHelper.getText("msgEndAdxFileBatch"));
                    // "warn" is recorded as this step's state and ends launchFolderPwd, since it
                    // is the last step.
                    return "warn";
                }
                else
                {
                    // For a folder other than the main one, nothing is done and the method falls
                    // through to "ok".
                    this._traceHelper.info(this._txtHelper.getText("msgNotFldMain"));
                }
            }
            else
            {
                return "ko";
            }

            this._traceHelper.info(this._txtHelper.getText("msgEndAdxFileBatch"));
            return "ok";
        }
        #endregion

        // Script complet
        public virtual void launchFolderPwd()
        {
            // Runs the three type "5" steps in order, each only while the previous one returned
            // "ok". Each step is marked "run" and then given its result, with progress rebuilt at
            // both points. Connections are closed at the end or on an exception.
            try
            {
                String strCurrentParam = "ok";
                this._traceHelper.info("---------------------------------------------------------------------");
                this._traceHelper.info(this._txtHelper.getText("lblStartPgFold"));
                this._traceHelper.info("---------------------------------------------------------------------");
                this._traceHelper.info(this._txtHelper.getText("lblStartProgress") + " " + System.DateTime.Now.ToString());

                // Each increment selects the next label from createSteps' type "5" list: password,
                // file, then batch.
                this._nCurrentStep = -1;

                //Changer les password
                if (strCurrentParam == "ok")
                {
                    this._nCurrentStep++;
                    this._lstStepState[this._nCurrentStep] = "run";
                    this.createProgressFile();

                    strCurrentParam = xchangeDbPwd(this._strParameterFolder, this._strParameterPwdFolder);
                    //Mettre  jour la progression
                    this._lstStepState[this._nCurrentStep] = strCurrentParam;
                    // The returned string becomes the visible state, so "warn" from AdxFileBatch
                    // appears as-is in the progress.
                    this.createProgressFile();
                }

                //Gnrer Adxora.rep
                if (strCurrentParam == "ok")
                {
                    this._nCurrentStep++;
                    this._lstStepState[this._nCurrentStep] = "run";
                    this.createProgressFile();

                    strCurrentParam = createAdxFile(this._strParameterFolder, this._strParameterPwdFolder);
                    //Mettre  jour la progression
                    this._lstStepState[this._nCurrentStep] = strCurrentParam;
                    this.createProgressFile();
                }

                //Modifier le .bat de ddmarrage
                if (strCurrentParam == "ok")
                {
                    this._nCurrentStep++;
                    this._lstStepState[this._nCurrentStep] = "run";
                    this.createProgressFile();

                    strCurrentParam = AdxFileBatch(this._strParameterFolder, this._strParameterPwdFolder);
                    //Mettre  jour la progression
                    this._lstStepState[this._nCurrentStep] = strCurrentParam;
                    this.createProgressFile();
                }



                // Either client may still be null if its side was never connected, hence the
                // checks.
                if (this._sadfsqSolutionDest != null)
                {
                    this._sadfsqSolutionDest.close();
                }
                if (this._sadfsqSolutionSrc != null)
                {
                    this._sadfsqSolutionSrc.close();
                }

                this._traceHelper.info(this._txtHelper.getText("lblEndProgress") + " " + System.DateTime.Now.ToString());
                this._traceHelper.info("---------------------------------------------------------------------");
                this._traceHelper.info(this._txtHelper.getText("lblEndProgressDB"));
                this._traceHelper.info("---------------------------------------------------------------------");

                // The end time is written after the last createProgressFile, because a rebuild
                // would reset the header to an empty endtime.
                this._xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = System.DateTime.Now.ToShortTimeString();
                OnProgressChanged(EventArgs.Empty);
            }
            catch (Exception excError)
            {
                if (this._sadfsqSolutionDest != null)
                {
                    this._sadfsqSolutionDest.close();
                }
                if (this._sadfsqSolutionSrc != null)
                {
                    this._sadfsqSolutionSrc.close();
                }

                // On an exception, the step at _nCurrentStep is marked "ko" and the progress is
                // rebuilt before the end time is stamped.
                this._lstStepState[this._nCurrentStep] = "ko";
                this.createProgressFile();
                this._xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = System.DateTime.Now.ToShortTimeString();
                OnProgressChanged(EventArgs.Empty);
                this._traceHelper.fatal("configuration aborted");
                this._traceHelper.fatal(excError.Message);
                if (Config.GDEBUG)
                {
                    this._traceHelper.fatal(excError.StackTrace);
                }
            }
        }

        // Script complet
        public virtual void launch()
        {
            // Runs the extract part for types "1" and "2", then the archive, transfer and expand
            // part for types "2" and "3". When a history folder is configured, each step is
            // repeated for it. Extraction steps continue only on "ok"; the later steps also accept
            // "warn".
            try
            {
                String strCurrentParam = "ok";
                this._traceHelper.info("---------------------------------------------------------------------");
                this._traceHelper.info(this._txtHelper.getText("lblStartPgFold"));
                this._traceHelper.info("---------------------------------------------------------------------");
                this._traceHelper.info(this._txtHelper.getText("lblStartProgress") + " " + System.DateTime.Now.ToString());

                // The separator follows the shape of the source ConfigPath. A leading "/" marks a
                // Unix path.
                string strSlash = "\\";
                string strFolderPath = this._adxSolutionSrc.ConfigPath;
                string strFolderPathSVG = this._adxSolutionSrc.ConfigPath;
                string strFolderPathSrcSVG = null;
                string strFolderPathSrc = null;
                bool bUseSrc = false;

                ArrayList lstTables = new ArrayList();
                ArrayList lstTablesSrc = null;
                ArrayList lstTablesViews = new ArrayList();
                ArrayList lstTablesSrcViews = null;

                if (this._adxSolutionSrc.ConfigPath.StartsWith("/"))
                {
                    strSlash = "/";
                }

                // The folder path is <ConfigPath>/<folder>, and the SVG path is
                // <ConfigPath>/<folder>/<SVG>. For example, /c with folder F and SVG S gives /c/F
                // and /c/F/S.
                strFolderPath = this._adxSolutionSrc.ConfigPath + strSlash + _strParameterFolder;
                strFolderPathSVG = this._adxSolutionSrc.ConfigPath + strSlash + _strParameterFolder + strSlash + _strParameterSVGFolder;
                // A history folder name turns on the second pass. It gets its own path, its own
                // SVG path and fresh table lists.
                if ((this._strParameterFolderHisto != null) && (this._strParameterFolderHisto != ""))
                {
                    bUseSrc = true;

                    strFolderPathSrc = this._adxSolutionSrc.ConfigPath + strSlash + _strParameterFolderHisto;
                    strFolderPathSrcSVG = this._adxSolutionSrc.ConfigPath + strSlash + _strParameterFolderHisto + strSlash + _strParameterSVGFolderHisto;

                    lstTablesSrc = new ArrayList();
                    lstTablesSrcViews = new ArrayList();
                }

                // Starts before index 0. Each executed step increments the index first, keeping it
                // aligned with the labels from createSteps.
                this._nCurrentStep = -1;

                //Etape de par1
                //-------------
                if (this._strTypeConfig == CST_EXTRACT_CONFIG || this._strTypeConfig == CST_EXTRACT_AND_TRANSFERT_CONFIG)
                {
                    //CreateSVGFolder
                    if (strCurrentParam == "ok")
                    {
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        // The history folder's SVG is created only after the main one succeeds.
                        // The step's state is the last result obtained.
                        strCurrentParam = createSVG(strFolderPathSVG);

                        if (strCurrentParam == "ok")
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = createSVG(strFolderPathSrcSVG);
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }

                    //Recuperer la liste des tables
                    if (strCurrentParam == "ok")
                    {
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        // Fills the main lists first, then the history lists, which later steps
                        // pass to the history runs.
                        strCurrentParam = getLstTables(strFolderPath, lstTables, lstTablesViews);

                        if (strCurrentParam == "ok")
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = getLstTables(strFolderPathSrc, lstTablesSrc, lstTablesSrcViews);
                            }
                        }

                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }

                    //Extraire les tables avec valfil
                    if (strCurrentParam == "ok")
                    {
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        // A "warn" from extractTables is stored as this step's state, but the
                        // following extraction steps require "ok", so the rest of the run is
                        // skipped.
                        strCurrentParam = extractTables(this._strParameterFolder, strFolderPath, strFolderPathSVG, lstTables, lstTablesViews, _bSVGNoData);

                        if (strCurrentParam == "ok")
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = extractTables(this._strParameterFolderHisto, strFolderPathSrc, strFolderPathSrcSVG, lstTablesSrc, lstTablesSrcViews, _bSVGNoData);
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }


                    //Sequences
                    if (strCurrentParam == "ok")
                    {
                        //longue attente
                        this._sadfsqSolutionSrc.setLongTimeout();

                        // The long timeout set on the source client just before this relies on
                        // earlier steps having connected it, which they must have done for the
                        // result to still be "ok".
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        strCurrentParam = extractSequence(this._strParameterFolder, this._strDBAdminPasswd, strFolderPathSVG, lstTables, lstTablesViews, _bSVGNoData, _bUseImp);

                        if (strCurrentParam == "ok")
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = extractSequence(this._strParameterFolderHisto, this._strDBAdminPasswd, strFolderPathSrcSVG, lstTablesSrc, lstTablesSrcViews, _bSVGNoData, _bUseImp);
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }

                    //Fichiers sr_
                    if (strCurrentParam == "ok")
                    {
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        // The SVG folder names are passed alongside the full SVG paths for the
                        // main and the history runs.
                        strCurrentParam = createSrf(this._strParameterFolder, this._strParameterSVGFolder, strFolderPathSVG, lstTables, lstTablesViews, _bSVGNoData);

                        if (strCurrentParam == "ok")
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = createSrf(this._strParameterFolderHisto, this._strParameterSVGFolderHisto, strFolderPathSrcSVG, lstTablesSrc, lstTablesSrcViews, _bSVGNoData);
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }

                    //Exporter la base de donne
                    if ((strCurrentParam == "ok") && _bUseImp)
                    {
                        // Runs only when _bUseImp is set, matching the conditional label added in
                        // createSteps.
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        strCurrentParam = expDBase(this._strParameterFolder, this._strDBAdminPasswd, strFolderPathSVG, lstTables, lstTablesViews, _bSVGNoData);

                        if (strCurrentParam == "ok")
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = expDBase(this._strParameterFolderHisto, this._strDBAdminPasswd, strFolderPathSrcSVG, lstTablesSrc, lstTablesSrcViews, _bSVGNoData);
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }
                }

                //Etape de par2
                //-------------
                if (this._strTypeConfig == CST_EXTRACT_AND_TRANSFERT_CONFIG || this._strTypeConfig == CST_TRANSFERT_CONFIG)
                {
                    //Compresser tous les fichiers collects en archive .tar.gz
                    if (strCurrentParam == "ok")
                    {
                        // Archiving accepts only "ok" from the extraction part. For type "3" it
                        // starts directly from "ok" and packs whatever the SVG folder already
                        // holds.
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        strCurrentParam = archiveCreate(this._strParameterFolder, this._strParameterSVGFolder);
                        // A "warn" from the main archive, such as a failed SVG cleanup, still
                        // allows the history folder to be archived.
                        if ((strCurrentParam == "ok") || (strCurrentParam == "warn"))
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = archiveCreate(this._strParameterFolderHisto, this._strParameterSVGFolderHisto);
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }
                }

                //Etape de par3
                //-------------
                if (this._strTypeConfig == CST_EXTRACT_AND_TRANSFERT_CONFIG || this._strTypeConfig == CST_TRANSFERT_CONFIG)
                {
                    //Transfert de tous les fichiers sur destination
                    if ((strCurrentParam == "ok") || (strCurrentParam == "warn"))
                    {
                        // The transfer step accepts "ok" or "warn", so a warning from cleanup does
                        // not stop the run.
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        // Different solutions move the archive volumes. The same solution copies
                        // the folder tree directly, renaming it to the new folder name.
                        if (this._adxSolutionDest.Name != this._adxSolutionSrc.Name)
                        {
                            strCurrentParam = transfertFolder(this._strParameterFolder);
                        }
                        else
                        {
                            strCurrentParam = copyFolder(this._strParameterFolder, this._strParameterNewFolder, strFolderPathSVG);
                        }
                        if ((strCurrentParam == "ok") || (strCurrentParam == "warn"))
                        {
                            if (bUseSrc)
                            {
                                if (this._adxSolutionDest.Name != this._adxSolutionSrc.Name)
                                {
                                    strCurrentParam = transfertFolder(this._strParameterFolderHisto);
                                }
                                else
                                {
                                    strCurrentParam = copyFolder(this._strParameterFolderHisto, this._strParameterNewFolderHisto, strFolderPathSrcSVG);
                                }
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }

                    //Decompresser tous les fichiers telechargs
                    if ((strCurrentParam == "ok") || (strCurrentParam == "warn"))
                    {
                        // Expansion is skipped inside archiveExpand for the same solution, since
                        // copyFolder has already placed the files.
                        this._nCurrentStep++;
                        this._lstStepState[this._nCurrentStep] = "run";
                        this.createProgressFile();

                        // The SVG folder name is passed in the SVG position of the call.
                        strCurrentParam = archiveExpand(this._strParameterFolder, this._strParameterNewFolder, this._strParameterSVGFolder, this._bUseImp);
                        if ((strCurrentParam == "ok") || (strCurrentParam == "warn"))
                        {
                            if (bUseSrc)
                            {
                                strCurrentParam = archiveExpand(this._strParameterFolderHisto, this._strParameterNewFolderHisto, this._strParameterSVGFolderHisto, this._bUseImp);
                            }
                        }

                        //Mettre  jour la progression
                        this._lstStepState[this._nCurrentStep] = strCurrentParam;
                        this.createProgressFile();
                    }
                }
                //Fin
                if (this._sadfsqSolutionDest != null)
                {
                    // Both clients are closed whether or not every step ran, and each is closed
                    // only if it was created.
                    this._sadfsqSolutionDest.close();
                }
                if (this._sadfsqSolutionSrc != null)
                {
                    this._sadfsqSolutionSrc.close();
                }

                this._traceHelper.info(this._txtHelper.getText("lblEndProgress") + " " + System.DateTime.Now.ToString());
                this._traceHelper.info("---------------------------------------------------------------------");
                this._traceHelper.info(this._txtHelper.getText("lblEndProgressDB"));
                this._traceHelper.info("---------------------------------------------------------------------");

                // The end time is stamped after the last progress rebuild so that it stays in the
                // document that listeners read.
                this._xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = System.DateTime.Now.ToShortTimeString();
                OnProgressChanged(EventArgs.Empty);
            }
            catch (Exception excError)
            {
                if (this._sadfsqSolutionDest != null)
                {
                    this._sadfsqSolutionDest.close();
                }
                if (this._sadfsqSolutionSrc != null)
                {
                    this._sadfsqSolutionSrc.close();
                }

                // An exception marks the step at the current index "ko". Steps never started keep
                // "wait", and the end time is still recorded.
                this._lstStepState[this._nCurrentStep] = "ko";
                this.createProgressFile();
                this._xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = System.DateTime.Now.ToShortTimeString();
                OnProgressChanged(EventArgs.Empty);
                this._traceHelper.fatal("configuration aborted");
                this._traceHelper.fatal(excError.Message);
                if (Config.GDEBUG)
                {
                    this._traceHelper.fatal(excError.StackTrace);
                }
            }
        }
    }
}
