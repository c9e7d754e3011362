/*
 * Configures a solution's database component as a numbered sequence of steps. It decrypts password
 * values in the component XML and applies every XSL template of the matching script folder to that
 * XML. It then uploads the scripts (or keeps them for manual use), checks server prerequisites,
 * runs the shell scripts and confirms the database is open. Last, it marks the component active in
 * the server's install record and in the saved solution. The six-argument constructor prepares the
 * file lists, the parameter text, the step list and a first progress document; launch then runs
 * the steps, each returning "ok", "warn" or "ko". The step index and the parallel label and state
 * arrays are shared across all step methods, createProgressFile rebuilds the progress XML and
 * raises ProgressChanged after every state change, and one server connection is opened lazily by
 * connectAdxAdmin and reused by every remote step.
 */
using System;
using System.Text;
using System.Collections;
using System.Xml;
using System.Xml.Xsl;
using System.IO;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Solution.Configurators;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Texts;

namespace BeldeLix.Console.Solution.Configurators
{
    /// <summary>
    /// Description résumée de DatabaseConfigurator.
    /// </summary>
    public class DatabaseConfigurator : IAdxConfigurator
    {
        #region Members

        // Configuration
        protected Config _cfgConfig;

        // Log
        protected MonitoredMemoryTrace _traceHelper;

        // Messages
        protected IText _txtHelper;

        // Solution Controler
        protected SolutionCtrl _solutionCtrl;

        //
        // Create Configurator
        //

        // Xml params
        protected XmlDocument _xmlComposantdatabase;

        // Solution
        protected IAdxSolution _adxSolution;

        // Configuration Type
        protected int _nTypeInstall;

        // Files
        protected string[] _lstStrXslFiles;
        /// <summary>
        /// Names of the generated scripts that are run as shell commands, without the .xsl suffix
        /// and in the sorted order set by createFileslists. createSteps adds one step per entry and
        /// executionFichiers advances the step index once per entry, so both must see this same
        /// array.
        /// </summary>
        protected string[] _lstStrShellFilesToExecute;
        /// <summary>
        /// Generated script text keyed by template file name minus .xsl; generationFichiers fills
        /// it and transfertFichiers uploads each entry. Hashtable.Add throws on a key already
        /// present, so the cache must not already hold a name when generation adds it.
        /// </summary>
        protected Hashtable _tblFileCache = new Hashtable();

        // Progress
        protected XmlDocument _xmlProgress;

        // Parameter
        protected string _strParameter;

        //Steps
        protected string[] _lstStepState;
        /// <summary>
        /// Step labels, index-aligned with _lstStepState, which holds one of "wait", "run", "ok",
        /// "warn" or "ko" per step; createSteps sizes both arrays from the same list.
        /// </summary>
        protected string[] _lstStepText;
        /// <summary>
        /// Index of the step currently running; launch sets it to -1 and raises it before most
        /// steps, and executionFichiers also moves it forward once per script it runs.
        /// </summary>
        protected int _nCurrentStep;

        // Server communication
        protected AdxAdmin _adxAdmSolution = null;
        /// <summary>
        /// Connection to the database server, created on first need by connectAdxAdmin and then
        /// reused by every remote step; launch closes it at the end or when a step throws.
        /// </summary>
        protected AdxAdmin _adxAdmAdxInstall = null;

        // Script dir
        protected string _strLocalScriptDir;

        #endregion

        #region Constructors

        /// <summary>
        /// Constructeur
        /// </summary>
        public DatabaseConfigurator(XmlDocument pxmlCompDatabase, SolutionCtrl psolCtrl, Config pConfig)
        {
            // Config
            _cfgConfig = pConfig;

            // Log container
            _txtHelper = BeldeLix.Console.Resources.RessourceHelper.getText(_cfgConfig);
            // This constructor only stores its inputs and leaves the solution, file lists, steps
            // and progress document unset; the six-argument constructor is the one that prepares
            // what launch reads.
            _traceHelper = new MonitoredMemoryTrace();

            // Xml component
            _xmlComposantdatabase = pxmlCompDatabase;

            // Solution controler
            _solutionCtrl = psolCtrl;
        }
      
        /// <summary>
        /// Constructeur
        /// </summary>
        public DatabaseConfigurator(IAdxSolution padxSol, XmlDocument pxmlCompDatabase, int pnTypeConfig, string pstrLocalScriptDir, SolutionCtrl psolCtrl, Config pConfig)
        {
            // Solution ctrl
            _solutionCtrl = psolCtrl;

            // Config
            _cfgConfig = pConfig;

            // Log container
            _txtHelper = BeldeLix.Console.Resources.RessourceHelper.getText(_cfgConfig);
            // The create calls below must keep their order: createSteps reads the shell file list
            // built by createFileslists, and createProgressFile reads the step arrays built by
            // createSteps. A missing or empty script folder makes createFileslists throw, so
            // construction itself fails.
            _traceHelper = new MonitoredMemoryTrace();

            // Xml component
            _xmlComposantdatabase = pxmlCompDatabase;

            // Solution
            _adxSolution = padxSol;

            // Configuration type
            _nTypeInstall = pnTypeConfig;

            // Script dir
            _strLocalScriptDir = pstrLocalScriptDir;

            // files list
            createFileslists();

            // params
            createParameters();

            // steps
            createSteps();

            // xml progress
            createProgressFile();
        }

        #endregion

        #region IAdxInstaller Members

        /// <summary>
        /// Runs the steps in sequence, each guarded by the previous result. _nTypeInstall picks the
        /// stages: any value but 2 runs loading, generation and then either transfer or the manual
        /// save, and any value above 1 runs checks, scripts, database check and record updates. So
        /// 1 runs only the first stage, 2 only the second, 3 both. Each step is marked "run",
        /// executed and then given its returned state, with the progress document rebuilt after
        /// each change.
        /// </summary>
        public virtual void launch()
        {
            // Any exception from a step lands in the catch below and marks the current step "ko".
            // That includes a bool.Parse of a manualconf value other than true or false, or a
            // missing XML node.
            try
            {
                // Seeded with "ok" so the first guarded step runs; each step result replaces it,
                // and a value other than "ok" skips the guarded steps after it.
                string strRetVal = "ok";

                //
                // Affichage du no d'éxecution
                //
                _traceHelper.info("---------------------------------------------------------------------");  
                _traceHelper.info(_txtHelper.getText("lblStartProgressDB"));
                _traceHelper.info("---------------------------------------------------------------------");  

                //
                // Affichage du no d'éxecution
                //
                _traceHelper.info(_txtHelper.getText("lblStartProgress") +" "+DateTime.Now.ToString());  

                //
                // Init
                //
                _nCurrentStep = -1; 

                //
                // Etape initiale
                //                 
                if (_nTypeInstall != 2)
                {
                    if (strRetVal=="ok")
                    {
                        // The first step takes index 0, which matches the parameter-loading label
                        // that createSteps puts first.
                        _nCurrentStep = 0;
                        _lstStepState[_nCurrentStep] = "run"; 
                        createProgressFile();
     
                        // paramsload rewrites the password nodes of the component XML in decrypted
                        // form, and the generation step's XSL transforms then read that XML.
                        strRetVal = paramsload();
     
                        _lstStepState[_nCurrentStep] = strRetVal; 
                        createProgressFile();
                    }

                    //
                    // Etape de génération
                    //
                    if (strRetVal=="ok")
                    {
                        // Generation fills _tblFileCache, which the transfer step below reads, so
                        // it has to run before the transfer.
                        _nCurrentStep++;
                        _lstStepState[_nCurrentStep] = "run"; 
                        createProgressFile();
     
                        strRetVal = generationFichiers();
     
                        _lstStepState[_nCurrentStep] = strRetVal; 
                        createProgressFile();

                        //
                        // Etape d'intervention manuelle
                        //
                        if (bool.Parse(_xmlComposantdatabase.SelectSingleNode("/module/component.database.manualconf").InnerText) && strRetVal=="ok")
                        {
                            // In manual mode the intervention step does no work and is simply
                            // marked "ok". It occupies the slot labelled for file transfer in
                            // createSteps, so the index stays aligned with the labels.
                            _nCurrentStep++;
                            _lstStepState[_nCurrentStep] = "run"; 
                            createProgressFile();
     
                            strRetVal = "ok";
     
                            _lstStepState[_nCurrentStep] = strRetVal; 
                            createProgressFile();
                        }

                        //
                        // Sauvegarde
                        //
                        if (bool.Parse(_xmlComposantdatabase.SelectSingleNode("/module/component.database.manualconf").InnerText) && strRetVal=="ok")
                        {
                            // Manual mode saves the solution right after generation, with the
                            // component marked active, because no files are sent to the server on
                            // this path.
                            _nCurrentStep++;
                            _lstStepState[_nCurrentStep] = "run"; 
                            createProgressFile();
     
                            strRetVal = updateSolution();
     
                            _lstStepState[_nCurrentStep] = strRetVal; 
                            createProgressFile();
                        }

                    }

                    //
                    // Etape d'envoi automatique
                    //
                    if (!bool.Parse(_xmlComposantdatabase.SelectSingleNode("/module/component.database.manualconf").InnerText) && strRetVal=="ok")
                    {
                        // Automatic mode sends the generated scripts to the server instead. When
                        // generation succeeded exactly one of the two paths runs, since both test
                        // the same manualconf value with opposite sense.
                        _nCurrentStep++;
                        _lstStepState[_nCurrentStep] = "run"; 
                        createProgressFile();
     
                        strRetVal = transfertFichiers();
     
                        _lstStepState[_nCurrentStep] = strRetVal; 
                        createProgressFile();
         
                    }

                }
                //
                // Etape de verification
                //
                if (_nTypeInstall > 1 && strRetVal=="ok")
                {
                    // The prerequisite checks may return "warn", which is kept as this step's
                    // visible state.
                    _nCurrentStep++;
                    _lstStepState[_nCurrentStep] = "run"; 
                    createProgressFile();
     
                    strRetVal = verificationPrerequis();
     
                    _lstStepState[_nCurrentStep] = strRetVal; 
                    createProgressFile();

                }

                //
                // Etape d'éxecution
                //
                if (_nTypeInstall > 1)
                {
                    // Unlike the neighbouring steps, script execution also proceeds after a "warn"
                    // from the prerequisite checks; its own result then replaces strRetVal.
                    if (strRetVal=="ok" || strRetVal=="warn")
                    {
                        _nCurrentStep++;
                        _lstStepState[_nCurrentStep] = "run"; 
                        createProgressFile();
     
                        strRetVal = executionFichiers();
     
                        // executionFichiers leaves the index on the slot after its last script, so
                        // its result lands there. With two scripts the slots are 0 checks, 1 and 2
                        // scripts, 3 database check, 4 install record, 5 solution. Execution
                        // starts at 1 and finishes at 3, and its "ok" is written to slot 3.
                        _lstStepState[_nCurrentStep] = strRetVal; 
                        createProgressFile();

                    }
                }


                //
                // Etape de vérification
                //
                if (_nTypeInstall > 1 && strRetVal=="ok")
                {
                    // In that example the index now moves to slot 4, the install-record label,
                    // which is where the database check's result is shown.
                    _nCurrentStep++;
                    _lstStepState[_nCurrentStep] = "run"; 
                    createProgressFile();
     
                    strRetVal = verifDatabase();
     
                    _lstStepState[_nCurrentStep] = strRetVal; 
                    createProgressFile();
                }

                //
                // Etape de vérification
                //
                if (_nTypeInstall > 1 && strRetVal=="ok")
                {
                    // No increment here: the install-record update reuses the slot of the database
                    // check and overwrites its state with its own result.
                    _lstStepState[_nCurrentStep] = "run"; 
                    createProgressFile();
     
                    strRetVal = updateAdxInstalls();
     
                    _lstStepState[_nCurrentStep] = strRetVal; 
                    createProgressFile();
         
                }


                //
                // Etape de sauvegarde
                //
                if (_nTypeInstall > 1 && strRetVal=="ok")
                {
                    // This last increment reaches the solution label, which is the final slot
                    // built by createSteps.
                    _nCurrentStep++;
                    _lstStepState[_nCurrentStep] = "run"; 
                    createProgressFile();
     
                    strRetVal = updateSolution();
     
                    _lstStepState[_nCurrentStep] = strRetVal; 
                    createProgressFile(); 
                }


                // Fermeture des connexions
                if (_adxAdmAdxInstall!=null)
                    _adxAdmAdxInstall.close();    
                // The second connection field is closed the same way when it has been set.
                if (_adxAdmSolution!=null)
                    _adxAdmSolution.close();  


                //
                // Affichage du no d'éxecution
                //
                _traceHelper.info(_txtHelper.getText("lblEndProgress") +" "+DateTime.Now.ToString());  
                _traceHelper.info("---------------------------------------------------------------------");  
                _traceHelper.info(_txtHelper.getText("lblEndProgressDB"));
                // The end time below is written after the last createProgressFile call on purpose,
                // because every rebuild starts from an empty endtime element and would erase it.
                _traceHelper.info("---------------------------------------------------------------------");  


                //
                // Mise à jour de l'heure de fin
                //
                _xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();

                // Fire an event
                OnProgressChanged(EventArgs.Empty);


            }
            catch (Exception exp)
            {
                // The connections are closed first on failure, so no session stays open whatever
                // step threw.
                if (_adxAdmAdxInstall!=null)
                    _adxAdmAdxInstall.close();    
                if (_adxAdmSolution!=null)
                    _adxAdmSolution.close(); 

                // The step that was running when the exception occurred is shown as "ko" in the
                // rebuilt progress document.
                _lstStepState[_nCurrentStep] = "ko"; 
                createProgressFile();                     

                //
                // Mise à jour de l'heure de fin
                //
                _xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();

                // Fire an event
                OnProgressChanged(EventArgs.Empty);



                // Trace
                _traceHelper.fatal("configuration aborted");       
                _traceHelper.fatal(exp.Message);
                // The exception message is traced in every case, the stack trace only when
                // Config.GDEBUG is set.
                if (Config.GDEBUG)
                    _traceHelper.fatal(exp.StackTrace);   
            }

        } 

   
        #endregion

        #region Methods

        /// <summary>
        /// Paramètres des scripts
        /// </summary>
        public virtual string paramsload()
        {
            // Decrypts the internal password values stored in the component XML, in place, so the
            // XSL templates see plain values. Only the type "ORACLE" takes the Oracle branch; any
            // other type is handled as SQL Server.
            _traceHelper.info(_txtHelper.getText("msgBeginLoadParams")); 

            //
            // Paramètres Oracle
            //
            if (_adxSolution.ComponentDatabase.Type == "ORACLE")
            {

                // mot de passe internes
                string strOraInternalPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText;
                string strSqlSystemPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText;


                // From here the nodes hold decrypted values until updateAdxInstalls or
                // updateSolution passes them through cryptPasswd before saving.
                _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText = AdxServeur.decryptPasswd(strOraInternalPwd);
                _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText = AdxServeur.decryptPasswd(strSqlSystemPwd);

                // Dans le cas de oracle 10g le jeu de paramètres diffèrent
                if (_xmlComposantdatabase.SelectSingleNode("/module/database.software.dbver").InnerText == "10" ||  _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbver").InnerText == "11")
                {
                    // Contournement d'ORA-00018: maximum number of sessions exceeded

                    try
                    {
                        // For Oracle versions 10 and 11 the process limit is raised to at least
                        // 200: a value of 150 becomes "200", while 300 is kept. A non-numeric
                        // value or a missing node throws, and the empty catch leaves the XML as it
                        // was.
                        if (int.Parse(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oranbprocess").InnerText) < 200)
                            _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oranbprocess").InnerText = "200";
                    }
                    catch (Exception)
                    {

                    }

                    // Contournement d'ORA--01157: cannot identify/lock data file 12 - see DBWR trace file
                    try
                    {
                        // Same floor of 200 for the data file limit, with the same silent handling
                        // of unreadable values.
                        if (int.Parse(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oranbfiles").InnerText) < 200)
                            _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oranbfiles").InnerText = "200";
                    }
                    catch (Exception)
                    {

                    }                  
                }

            }
            //
            // Paramètres sql escargot
            //
            else 
            {
                // mot de passe internes
                string strSqlInternalPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText;
                // The SQL Server branch has a single internal password to decrypt.
                _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText = AdxServeur.decryptPasswd(strSqlInternalPwd);
            }

            _traceHelper.info(_txtHelper.getText("msgEndLoadParams")); 
            // No failure is reported through the return value; a missing node throws instead, and
            // launch turns that into a "ko" step.
            return "ok";
        }

        /// <summary>
        /// Génère les fichiers
        /// </summary>
        public virtual string generationFichiers()
        {
            // Applies every XSL template of the selected folder to the whole component XML, in the
            // sorted order from createFileslists, and caches each output under the template's
            // name.
            _traceHelper.info(_txtHelper.getText("msgBeginDBFileGen")); 

            foreach (string strFileWithPath in _lstStrXslFiles)
            {
                // Parsing du nom de fichier
                FileInfo fileObject = new FileInfo(strFileWithPath);
                // Drops the last four characters, the .xsl suffix the folder search matched, so a
                // template named run.sh.xsl yields the key run.sh.
                string strFile = fileObject.Name.Substring(0,fileObject.Name.Length-4);
                _traceHelper.info(_txtHelper.getText("msgDBFileGen")  + " - " + strFile); 

                // Affectation du Buffer
                StringBuilder sb = new StringBuilder();
                // The output goes to an in-memory buffer first so the text can be cached for
                // upload by transfertFichiers.
                StringWriter swString = new StringWriter(sb);

                // Transformation
                XslTransform xslTrans = new XslTransform();
                // XslTransform loads the template and transforms with no argument list and no
                // resolver. A malformed template throws, which fails the generation step through
                // launch's catch.
                xslTrans.Load(strFileWithPath);            
                xslTrans.Transform(_xmlComposantdatabase, null, swString, null); 
                swString.Flush(); 
                swString.Close(); 

                // Lecture fichier temporaire
                _tblFileCache.Add(strFile,sb.ToString());

                // Sauvegarde du fichier en local
                if (_strLocalScriptDir!=null && _strLocalScriptDir!="")
                {
                    // When a local script folder is set, the same transform runs a second time
                    // straight into a file of that name there; StreamWriter replaces any existing
                    // file of that name.
                    string strFileWithFullPath = _strLocalScriptDir + Config.PLATFORMSEP + strFile;
                    StreamWriter swFile = new StreamWriter(strFileWithFullPath);
                    xslTrans.Transform(_xmlComposantdatabase, null, swFile, null); 
                    swFile.Flush(); 
                    swFile.Close(); 
                }
            }
                     

            _traceHelper.info(_txtHelper.getText("msgEndDBFileGen")); 
            // Every template was processed if this point is reached; errors surface only as
            // exceptions.
            return "ok";
        } 

        /// <summary>
        /// Envoi des fichiers
        /// </summary>
        public virtual string transfertFichiers()
        {
            // Creates the target directories on the server, then uploads every cached script into
            // the script directory.
            _traceHelper.info(_txtHelper.getText("msgBeginDBFilePut")); 

            
            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            // Uses the shared connection, opening it on first need; a failed connection ends the
            // step with "ko".
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;

            //
            // Tentative de création des répertoires
            // Creation avec en entrée un démon qui a aussi a priori un compte system
            //
            string strPlat; 
           
            // Commands in the batch are separated by a bare LF on Unix and by CRLF otherwise, one
            // mkdir per line in the platform's convention.
            if (_adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform") == ConfigCST.CST_UNIX)
                strPlat = "\n";
            else
                strPlat = "\r\n";

            // Construction de la requete
            StringBuilder sbReq = new StringBuilder();

            if (_adxSolution.ComponentDatabase.Type == "ORACLE")
            {
                // Oracle needs ten directories, each read from its own node of the component XML;
                // a missing node throws here.
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.dbdirtra").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradiridx").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirdat").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirlog1").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirlog2").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirscr").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirsys").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirtmp").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirundo").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirdmp").InnerText).Append(strPlat);

            }
            else //SQL
            {
                // The SQL Server case creates four directories.
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.dbdirtra").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqldirdat").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqldirlog").InnerText).Append(strPlat);
                sbReq.Append("mkdir ").Append(_xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqldirscr").InnerText).Append(strPlat);
            }

            //Execution
            string strError = null;
            string strResult = null;
            // The reply and output of this command are not examined, so directories that already
            // exist or cannot be made do not stop the step; a problem appears at putFile below.
            _adxAdmAdxInstall.AdxSadfsqCli.runCmd(sbReq.ToString(),out strResult,out strError);
             

            // Entrée du nom de fichier
            string strServeurRuntimeDir;
            // Scripts go into the Oracle or SQL script directory, the same one executionFichiers
            // later runs them from.
            if (_adxSolution.ComponentDatabase.Type == "ORACLE")        
                strServeurRuntimeDir = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirscr").InnerText;
            else       
                strServeurRuntimeDir = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqldirscr").InnerText;  
            

            // ajout sep plateforme
            if (_adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform") == ConfigCST.CST_UNIX)
                strServeurRuntimeDir += ConfigCST.CST_UNIX_SEP;
            else 
                strServeurRuntimeDir += ConfigCST.CST_WIN32_SEP;
            

            // Envoi des fichiers
            foreach (string kvpair in _tblFileCache.Keys)
            {
                //
                // Préparation du path serveur
                //
                _traceHelper.info(_txtHelper.getText("msgDBFilePut")  + " - " + kvpair); 
                // Server path is directory, platform separator and cache key: directory /d and key
                // run.sh give /d/run.sh on Unix. Hashtable enumeration order is not defined, so
                // the upload order is arbitrary.
                string strServeurRuntimeFilepath = strServeurRuntimeDir + kvpair;


                //
                // Envoi du fichier
                //

                string strReponse = _adxAdmAdxInstall.AdxSadfsqCli.putFile(strServeurRuntimeFilepath, (string)_tblFileCache[kvpair]);


                // The first failed upload closes the connection and ends the step with "ko"; the
                // remaining files are not sent.
                if (strReponse != AdxServeur.CST_RESPONSE_OK)
                {
                    // Deconnexion
                    _adxAdmAdxInstall.close();

                    _traceHelper.error(_txtHelper.getText("errDBFilePut")+ " - "+strServeurRuntimeFilepath);
                    _traceHelper.error(strReponse);
                    return "ko";
                }
            }


            _traceHelper.info(_txtHelper.getText("msgEndDBFilePut")); 
            return "ok";
        } 


        /// <summary>
        /// Verifie l'ouverture de la base de données
        /// </summary>
        public virtual string verifDatabase()
        {
            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            // Confirms that the database answers and is open by running a query on the server and
            // reading its printed output. The string variables declared here are reused for
            // different values further down, so read each use in its own context.
            string strReponse;

            string strFilepath;
            string strFile;
            string strExecCmd;
            string strCmd;
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;

            strRetVal = "ok";

            _traceHelper.info(_txtHelper.getText("msgBeginVerifDB")); 
         
            // dbhome is the database software folder on the server; sqlplus is found under its bin
            // folder for Oracle, osql under Binn for SQL Server.
            string strDb = _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbhome").InnerText;
            string strSep;
            // The separator here comes from the solution's platform setting, not from the
            // connection as in verifOraNTS and verifOraDBS.
            if (_adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform") == ConfigCST.CST_UNIX)
                strSep = ConfigCST.CST_UNIX_SEP;
            else
                strSep = ConfigCST.CST_WIN32_SEP;

            // Verif oracle
            if (_adxSolution.ComponentDatabase.Type == "ORACLE")
            {
                string strSid = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.orasid").InnerText;
            
                // Fichier sql de verification
                strFilepath = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp + strSep + "exit.sql";

                // Commande sql
                strCmd = strDb+ strSep + "bin" + strSep + "sqlplus";
                // The command sets ORACLE_SID and ORACLE_HOME, then starts sqlplus as SYSTEM with
                // the decrypted password and @ the query file. On Windows the three parts are
                // separate CRLF lines; on Unix they are chained with semicolons.
                strExecCmd = "";

                //
                // prepare exec cmd
                //
                if (strSep == ConfigCST.CST_WIN32_SEP)
                {
                    // The .exe name is needed both for the existence check below and on the
                    // command line.
                    strCmd += ".exe";

                    strExecCmd = "set ORACLE_SID=" + strSid+"\r\n";
                    strExecCmd += "set ORACLE_HOME=" + strDb+"\r\n";
                    strExecCmd += strCmd + " -L SYSTEM/" + AdxServeur.decryptPasswd(_xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText) + " @" + strFilepath;
                }
                else
                {
                    strExecCmd = "export ORACLE_SID=" + strSid+";";
                    strExecCmd += "export ORACLE_HOME=" + strDb+";";
                    strExecCmd += strCmd + " -L SYSTEM/" + AdxServeur.decryptPasswd(_xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText) + " @" + strFilepath;
                }

                //
                // Verif sql exec
                //
                strReponse =  _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strCmd);
                // A missing sqlplus ends the step with "ko" before any file is written on the
                // server.
                if (strReponse != AdxServeur.CST_RESPONSE_OK)
                {
                    _traceHelper.error(_txtHelper.getText("errSqlPlusVerif"));
                    _traceHelper.error(strCmd);
                    _traceHelper.error(strReponse);
                    return "ko";
                }


                //
                // Creation du fichier sql
                //

                // Nettoyage du fichier existant
                strFile = "";

                // Ajoute le nouveau contenu
                strFile += "set linesize 360\r\n";
                // The query lists instance name, status and database status. The wide line size
                // keeps these columns on one output line for the parser below, and the trailing
                // exit makes sqlplus end instead of waiting for input.
                strFile += "select instance_name, status, database_status from v$instance;\r\n";
                strFile += "exit";

                // Envoi du fichier
                strReponse = _adxAdmAdxInstall.AdxSadfsqCli.putFile(strFilepath, strFile);

                if (strReponse != AdxServeur.CST_RESPONSE_OK)
                {
                    _traceHelper.error(_txtHelper.getText("errDBVerifFilePut"));
                    _traceHelper.error(strReponse);
                    return "ko";
                }



                //
                // Execution de la commande sql
                //
                string strStdout = "";
                string strStderr = "";
                // Any text on standard error counts as a failure, even when the server reply is
                // OK.
                strReponse = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strExecCmd, out strStdout, out strStderr); 
                if (strReponse != AdxServeur.CST_RESPONSE_OK || strStderr != "")
                {
                    _traceHelper.error(_txtHelper.getText("errDBVerifFile"));
                    _traceHelper.error(strReponse);
                    _traceHelper.error(strStderr);
                    return "ko";
                }
             


                //
                // Supp. du fichier sql
                //
                _adxAdmAdxInstall.AdxSadfsqCli.delFile(strFilepath); 

  
                //Read line by line
                bool bFound;
                bFound = false; 

                // A matching line must start with the SID, compared case-insensitively after
                // trimming, and contain OPEN and ACTIVE in upper case. With SID prod, "PROD   OPEN
                // ACTIVE" passes and "PROD   MOUNTED   ACTIVE" fails. strCmd is reused to hold
                // each line.
                using (StringReader strreader = new StringReader(strStdout))
                {
                    while((strCmd = strreader.ReadLine())!= null)
                    {
                        if (strCmd.Trim().ToUpper().StartsWith(strSid.ToUpper()))
                        {
                            bFound = true;                   
                            if (strCmd.IndexOf("OPEN") < 0 || strCmd.IndexOf("ACTIVE")<0)
                            {
                                _traceHelper.error(_txtHelper.getText("errDBVerif"));
                                _traceHelper.error(strCmd);
                                return "ko";
                            }

                            _traceHelper.info(_txtHelper.getText("msgDBVerifOk"));
                            _traceHelper.info(strCmd);
                        }
                    }
                }


                // When no line starts with the SID the step also fails, and the whole output is
                // traced.
                if (!bFound)
                {
                    _traceHelper.error(_txtHelper.getText("errDBVerif"));
                    _traceHelper.error(strStdout);
                    return "ko";
                }
            }
            else  // SQL
            {
                string strServerName = _xmlComposantdatabase.SelectSingleNode("/module/component.database.servername").InnerText;
                string strSqlInstance = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqlinstance").InnerText;
                string strSqlInternalPwd = AdxServeur.decryptPasswd( _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText);
                string strDatabase  = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqlbase").InnerText;
                // Single quotes in the database name are doubled for the SQL string literal, so
                // a'b becomes a''b; the unescaped name is kept for matching the output.
                string strDatabaseSql = strDatabase.Replace("'", "''");

                // Affectation de la commande
                strExecCmd = "\"" +  strDb + "\\Binn\\osql\" -S " + strServerName + "\\" + strSqlInstance + " -U sa -Q " ;
                // osql connects to server\instance as sa and runs one query that returns the
                // database name and its status text; the password follows -P and is appended last.
                strExecCmd = strExecCmd + "\"select '" + strDatabaseSql  + "' , rtrim (ltrim (cast (databasepropertyex ('" + strDatabaseSql   + "','status') as varchar)))\" -P";
                strExecCmd += strSqlInternalPwd;

                // Execution
                strReponse = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strExecCmd, out strCmd, out strFile); 
                // In this branch strCmd receives standard output and strFile standard error; any
                // error text fails the step.
                if (strReponse != AdxServeur.CST_RESPONSE_OK ||  strFile != "")
                {
                    _traceHelper.error(_txtHelper.getText("errDBVerifFile"));
                    _traceHelper.error(strReponse);
                    _traceHelper.error(strFile);
                    return "ko";
                }


                //Read line by line
                bool bFound;
                bFound = false; 

                // A trimmed line starting with the database name must contain ONLINE; a status
                // such as OFFLINE fails. StartsWith here is case-sensitive and culture-based.
                using (StringReader strreader = new StringReader(strCmd))
                {
                    while(strreader.Peek()>=0)
                    {
                        strFilepath = strreader.ReadLine().Trim();

                        if (strFilepath.StartsWith(strDatabase))
                        {
                            bFound = true;                   
                            if (strFilepath.IndexOf("ONLINE") < 0)
                            {
                                _traceHelper.error(_txtHelper.getText("errDBVerif"));
                                _traceHelper.error(strFilepath);
                                strRetVal = "ko";
                                return strRetVal;
                            }

                            _traceHelper.info(_txtHelper.getText("msgDBVerifOk"));
                            _traceHelper.info(strFilepath);
                        }
                    }
                }

                // No line for the database at all also fails, and the raw output is traced.
                if (!bFound)
                {
                    _traceHelper.error(_txtHelper.getText("errDBVerif"));
                    _traceHelper.error(strCmd);
                    return "ko";
                }
            }

            _traceHelper.info(_txtHelper.getText("msgEndVerifDB")); 
            // strRetVal is still "ok" here, since every failing path has returned already.
            return strRetVal;
        } 

        /// <summary>
        /// Verifie la présence du protocol TCP pour oracle
        /// </summary>
        public virtual string verifOraNTS()
        {
          
            // Reads sqlnet.ora under the Oracle home and rejects an active authentication-services
            // setting that lacks NONE. A missing file passes; a file that exists but cannot be
            // fetched only yields "warn".
            _traceHelper.info(_txtHelper.getText("msgBeginNTSVerif")); 
         
            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            if ((strRetVal = connectAdxAdmin()) != "ok")
                return strRetVal;

            string strDb = _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbhome").InnerText;
            string strSep;
            string strResult = "ok";
            // The separator here follows the connection's platform.
            if (_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
                strSep = ConfigCST.CST_UNIX_SEP;
            else
                strSep = ConfigCST.CST_WIN32_SEP;
            
            // build file path
            string strFilepath = strDb+ strSep + "network" + strSep + "admin" + strSep + "sqlnet.ora";
            byte[] btFilepath =null;


            // similar to tnsnames.ora
            if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strFilepath) == AdxServeur.CST_RESPONSE_OK)
            {
                _traceHelper.info(_txtHelper.getText("msgSqlNetOraFound")); 

                // getFile returns the content as bytes; the StreamReader below decodes them as
                // UTF-8 unless a byte order mark says otherwise.
                strRetVal = _adxAdmAdxInstall.AdxSadfsqCli.getFile(strFilepath, out btFilepath); 
                if (strRetVal != AdxServeur.CST_RESPONSE_OK )
                {
                    _traceHelper.warning(_txtHelper.getText("wngSqlNetOraVerif"));
                    _traceHelper.warning(strRetVal);
                    strResult = "warn";
                }
                else
                {
                    using (MemoryStream ms = new MemoryStream(btFilepath)) 
                    using (StreamReader streader = new StreamReader(ms))
                    {
                        while(streader.Peek()>=0)
                        {
                            strFilepath = streader.ReadLine().Trim();
                            // A trimmed line that is not a comment and names
                            // SQLNET.AUTHENTICATION_SERVICES without NONE fails.
                            // "SQLNET.AUTHENTICATION_SERVICES = (NTS)" returns "ko", "= (NONE)"
                            // passes, and a line starting with # is ignored. Both searches are
                            // case-sensitive.
                            if (strFilepath.StartsWith("#")==false && strFilepath.IndexOf("SQLNET.AUTHENTICATION_SERVICES")!=-1 && strFilepath.IndexOf("NONE")==-1)
                            {
                                _traceHelper.error(_txtHelper.getText("errSqlNetOraVerif"));
                                _traceHelper.error(strFilepath);
                                return "ko";
                            }
                        }
                    }

                    _traceHelper.info(_txtHelper.getText("msgEndSqlNetOraVerif")); 
                }
            }

            _traceHelper.info(_txtHelper.getText("msgEndNTSVerif")); 
            // Either "ok" or "warn" is returned here; the "ko" cases have returned earlier.
            return strResult;
        } 

        /// <summary>
        /// Vérifie la présence du groupe ORA_DBA pour Oracle
        /// </summary>
        public virtual string verifOraDBA()
        {
           
            // Checks that the connected account can act as an Oracle DBA. On Unix it starts
            // sqlplus as SYS with SYSDBA and looks for ORA- errors; on other platforms it looks
            // for the account in the local ORA_DBA group.
            _traceHelper.info(_txtHelper.getText("msgBeginDBAVerif")); 

            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;

            //
            // Vérification de l'environnement Oracle
            //
            string strDb = _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbhome").InnerText;
            string strSid = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.orasid").InnerText;

            // The platform here comes from the server client of the connection, and the exit.sql
            // path and sqlplus path in this branch use / as separator.
            if (_adxAdmAdxInstall.AdxSadfsqCli.PlateForm == ConfigCST.CST_UNIX)
            {
                // Fichier sql de verification
                string strFilepathSql = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp + "/" + "exit.sql";

                // Commande sql
                string strCmdpathSql = strDb+ "/" + "bin" + "/" + "sqlplus";
                string strExecCmd = "";

                //
                // prepare exec cmd
                //
                if (_adxAdmAdxInstall.AdxSadfsqCli.PlateForm == ConfigCST.CST_UNIX)
                {
                    strExecCmd = "export ORACLE_SID=" + strSid+";";
                    strExecCmd += "export ORACLE_HOME=" + strDb+";";
                    // The user, the decrypted internal password and AS SYSDBA are quoted together
                    // as one sqlplus argument, and @ names the script to run.
                    strExecCmd += strCmdpathSql + " -L \"SYS/" + AdxServeur.decryptPasswd(  _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText) + " AS SYSDBA\" @" + strFilepathSql;

                }
                else
                {
                    strCmdpathSql += ".exe";
                
                    strExecCmd = "set ORACLE_SID=" + strSid+"\r\n";
                    strExecCmd += "set ORACLE_HOME=" + strDb+"\r\n";
                    strExecCmd += strCmdpathSql + " -L \"SYS/" + AdxServeur.decryptPasswd( _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText) + " AS SYSDBA\" @" + strFilepathSql;
                }

       
                //
                // Verif sql exec
                //
                strRetVal =   _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strCmdpathSql);
                if (strRetVal != AdxServeur.CST_RESPONSE_OK)
                {
                    _traceHelper.error(_txtHelper.getText("errSqlPlusVerif"));
                    _traceHelper.error(strCmdpathSql);
                    _traceHelper.error(strRetVal);
                    return "ko";
                }


                //
                // un fichier exit pour l'execution du sqlplus
                //
                strRetVal = _adxAdmAdxInstall.AdxSadfsqCli.putFile(strFilepathSql, "exit");
                // The script holds only exit, so sqlplus connects and leaves at once; a refused
                // login shows up as an ORA- message in its output.
                if (strRetVal != AdxServeur.CST_RESPONSE_OK)
                {
                    _traceHelper.error(_txtHelper.getText("errDBAVerif"));
                    _traceHelper.error(strRetVal);
                    return "ko";
                }


                //
                // Execution de la commande sql
                //
                string strResultcmd = "";
                string strResulterr = "";

                strRetVal = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strExecCmd, out strResultcmd, out strResulterr); 
                // Any standard error text fails the check even with an OK reply.
                if (strRetVal != AdxServeur.CST_RESPONSE_OK || strResulterr != "")
                {
                    _traceHelper.error(_txtHelper.getText("errDBAVerif"));
                    _traceHelper.error(strRetVal);
                    _traceHelper.error(strResulterr);
                    return "ko";
                }
            


                //
                // nettoyage
                //
                _adxAdmAdxInstall.AdxSadfsqCli.delFile(strFilepathSql); 


                // Any output line containing ORA- is treated as a failed SYSDBA login; strDb is
                // reused as the line holder.
                using (StringReader strreader = new StringReader(strResultcmd))
                {
                    while((strDb = strreader.ReadLine())!= null)
                    {
                        if (strDb.IndexOf("ORA-") != -1)
                        {
                            _traceHelper.error(_txtHelper.getText("errDBAVerif"));
                            _traceHelper.error(strDb);
                            return "ko";
                        }
                    }
                }
            }
            else // win32
            {
                //
                // NET LOCALGROUP ORA_DBA
                //
                string strResultCmd = "";
                string strResultErr = "";
                string strCmd = "NET LOCALGROUP ORA_DBA";

                // NET LOCALGROUP prints the members of the named group, one per line, among header
                // and footer lines.
                strRetVal = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd, out strResultCmd, out strResultErr); 
                if (strRetVal != AdxServeur.CST_RESPONSE_OK || strResultErr != "")
                {
                    _traceHelper.error(_txtHelper.getText("errDBAVerif"));
                    _traceHelper.error(strRetVal);
                    _traceHelper.error(strResultErr);
                    return "ko";
                }

                _traceHelper.info(_txtHelper.getText("msgDBAGrpList"));

                bool bFound = false;

                using (StringReader strreader = new StringReader(strResultCmd))
                {
                    while((strCmd = strreader.ReadLine())!= null)
                    {
                        // A line equal to the connection's user, ignoring case and surrounding
                        // spaces, confirms membership; header lines simply do not match. Every
                        // match is traced.
                        if (String.Compare(strCmd.Trim(), _adxAdmAdxInstall.getUser().Trim(), true) == 0)
                        {
                            _traceHelper.info(_txtHelper.getText("msgDBAFound"));
                            _traceHelper.info(strCmd);
                            bFound = true;
                        }
                    }
                }

                if (!bFound)
                {
                    _traceHelper.error(_txtHelper.getText("errDBANotFound"));
                    return "ko";
                }

            }

            _traceHelper.info(_txtHelper.getText("msgEndDBAVerif")); 
            return "ok";
        } 

        /// <summary>
        /// Vérifie l'accès en écriture au répertoire dbs pour Oracle
        /// </summary>
        public virtual string verifOraDBS()
        {
            // Checks that the dbs folder under the Oracle home is writable by writing a small test
            // file and deleting it. A failed write only logs a warning, and the method still
            // returns "ok".
            _traceHelper.info(_txtHelper.getText("msgBeginDBSVerif")); 

            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;

            //
            // Vérification de l'environnement Oracle
            //
            string strDb = _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbhome").InnerText;
            string strSid = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.orasid").InnerText;

            // Constitution de la chaine
            string strSep;
            if (_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
                strSep = ConfigCST.CST_UNIX_SEP;
            else
                strSep = ConfigCST.CST_WIN32_SEP;


            string strFilepath = strDb+ strSep + "dbs" + strSep + "dbstest.txt";

            //
            // ecriture du fichier
            //
            string strReponse = _adxAdmAdxInstall.AdxSadfsqCli.putFile(strFilepath, "dbstest"); 
            

            if (strReponse != AdxServeur.CST_RESPONSE_OK)
            {
                _traceHelper.warning(_txtHelper.getText("wngDBSVerif"));
                _traceHelper.warning(strReponse);
            }

            // The delete is attempted whether or not the write succeeded, and its reply is not
            // checked.
            _adxAdmAdxInstall.AdxSadfsqCli.delFile(strFilepath);

            _traceHelper.info(_txtHelper.getText("msgEndDBSVerif")); 
            return "ok";
        } 

        /// <summary>
        /// Vérifie l'ouverture du sa
        /// </summary>
        public virtual string verifSA()
        {

           
            // Confirms that the sa login works and that the master database is ONLINE, using the
            // same osql query shape as verifDatabase.
            _traceHelper.info(_txtHelper.getText("msgBeginSAVerif")); 


            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;


            string strDb = _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbhome").InnerText;
            string strServerName = _xmlComposantdatabase.SelectSingleNode("/module/component.database.servername").InnerText;
            string strSqlInstance = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqlinstance").InnerText;
            string strSqlInternalPwd = AdxServeur.decryptPasswd( _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText);
            // The literal name master contains no quote, so it goes into the query without the
            // doubling used in verifDatabase.
            string strDatabase  = "master";


            // Affectation de la commande
            string strExecCmd;
            strExecCmd = "\"" +  strDb + "\\Binn\\osql\" -S " + strServerName + "\\" + strSqlInstance + " -U sa -Q " ;
            strExecCmd = strExecCmd + "\"select '" + strDatabase  + "' , rtrim (ltrim (cast (databasepropertyex ('" + strDatabase   + "','status') as varchar)))\" -P";
            strExecCmd += strSqlInternalPwd;
      
            // Execution
            string strFilepath;
            string strStdout;
            // strRetVal is reused here to receive standard error; any text in it fails the check.
            string strResponse = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strExecCmd, out strStdout, out strRetVal); 
            if (strResponse != AdxServeur.CST_RESPONSE_OK || strRetVal != "")
            {
                _traceHelper.error(_txtHelper.getText("errDBVerifFile"));
                _traceHelper.error(strResponse);
                _traceHelper.error(strRetVal);
                return "ko";
            }


            //Read line by line
            bool bFound;
            bFound = false; 

            using (StringReader strreader = new StringReader(strStdout))
            {
                while(strreader.Peek()>=0)
                {
                    strFilepath = strreader.ReadLine().Trim();

                    // A trimmed line starting with master must contain ONLINE; when no such line
                    // appears, the check also fails.
                    if (strFilepath.StartsWith(strDatabase))
                    {
                        bFound = true;
                        if (strFilepath.IndexOf("ONLINE") < 0)
                        {
                            _traceHelper.error(_txtHelper.getText("errDBMasterVerif"));
                            _traceHelper.error(strFilepath);
                            return "ko";
                        }
                    }
                }
            }

            if (!bFound)
            {
                _traceHelper.error(_txtHelper.getText("errDBMasterVerif"));
                _traceHelper.error(strStdout);
                return "ko";
            }

            _traceHelper.info(_txtHelper.getText("msgEndSAVerif")); 
            return "ok";
        } 

        /// <summary>
        /// Vérifie les prérequis au bon fonctionenment de l'installation
        /// </summary>
        public virtual string verificationPrerequis()
        {
            // Runs the platform prerequisite checks in order and combines their results: "ko" from
            // any check is returned at once, otherwise the result is "warn" if a check warned and
            // "ok" if none did.
            _traceHelper.info(_txtHelper.getText("msgBeginVerif")); 

   
            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;

          
            string strDb = _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbhome").InnerText;

            string strResult = "ok";
            // Verification de l'environnement Oracle
            if (_adxSolution.ComponentDatabase.Type == "ORACLE")
            {
                //
                // Verification du ntsora
                //
                strResult = verifOraNTS();
                // verifOraNTS's "warn" stays in strResult, since the later checks only replace it
                // when they return "warn" themselves.
                if (strResult=="ko")
                    return strResult; 



                //
                // Verification des droits osdba
                //
                strRetVal = verifOraDBA();
                if (strRetVal=="ko")
                    return strRetVal; 
                else if (strRetVal=="warn")
                    strResult = strRetVal;

                
                //
                // Verification des droits osdbs
                //
                strRetVal = verifOraDBS();
                if (strRetVal=="ko")
                    return strRetVal; 
                else if (strRetVal=="warn")
                    strResult = strRetVal;


            }
            else // SQL
            {
                // For SQL Server the sa check is the only prerequisite, and its result is returned
                // unchanged.
                strResult = verifSA();
            }         


            _traceHelper.info(_txtHelper.getText("msgEndVerif")); 
            return strResult;
        } 

        /// <summary>
        /// Executions finale des fichiers
        /// </summary>
        public virtual string executionFichiers()
        {
            // Runs each generated shell script from the server script directory, in the sorted
            // name order from createFileslists, and stops at the first failure.
            string strRetVal;

            _traceHelper.info(_txtHelper.getText("msgBeginScrExec")); 

            // Constitution de la chaine
            string strSep;
            // Separator from the solution's platform setting, matching the one transfertFichiers
            // used when uploading.
            if (_adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform") == ConfigCST.CST_UNIX)
                strSep = ConfigCST.CST_UNIX_SEP;
            else
                strSep = ConfigCST.CST_WIN32_SEP;


            // Répertoire des éditions
            string strServeurRuntimeDir;
            if (_adxSolution.ComponentDatabase.Type == "ORACLE")        
                strServeurRuntimeDir = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.oradirscr").InnerText;
            else       
                strServeurRuntimeDir = _xmlComposantdatabase.SelectSingleNode("/module/database.adonix.sqldirscr").InnerText;  
            


            //
            // Connexion à ADXADMIN 
            //
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;

            //Temps limite augmenté
            _adxAdmAdxInstall.AdxSadfsqCli.setLongTimeout();

            // Each script has its own step slot: after success the current slot becomes "ok" and
            // the next is marked "run", so the progress document shows the scripts one by one.
            foreach (string strFile in _lstStrShellFilesToExecute)
            {
                string strServeurRuntimeFilepath  = strServeurRuntimeDir + strSep + strFile;
                string strStdout = "";
                string strStderr = "";
                _traceHelper.info(_txtHelper.getText("msgScrExec")+ " - "+strFile);

                // On Unix the file is made executable before it runs, both in one command joined
                // by a semicolon, for example chmod 755 /d/run.sh;/d/run.sh.
                if (strSep == ConfigCST.CST_UNIX_SEP)
                    strServeurRuntimeFilepath = "chmod 755 "+strServeurRuntimeFilepath +";"+strServeurRuntimeFilepath;

                strRetVal = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strServeurRuntimeFilepath, out strStdout, out strStderr);
                // Any text on standard error fails the script even when the reply is OK, and the
                // remaining scripts are not run.
                if (strRetVal != AdxServeur.CST_RESPONSE_OK || strStderr!= "")
                {
                    _traceHelper.error(_txtHelper.getText("errDBFileExec")+ " - "+strFile);
                    _traceHelper.error(strRetVal);
                    _traceHelper.error(strStderr);
                    return "ko";
                }

                // etape suivante
                _lstStepState[_nCurrentStep] = "ok"; 
                // After the last script the index sits on the slot that follows it; launch writes
                // this method's result to that slot.
                _nCurrentStep++;
                _lstStepState[_nCurrentStep] = "run"; 
                createProgressFile();
            }
            
            //Temps limite par défaut
            _adxAdmAdxInstall.AdxSadfsqCli.setDefaultTimeout();



            _traceHelper.info(_txtHelper.getText("msgEndScrExec")); 
            return "ok";
        } 

        /// <summary>
        /// Mise à jour du Adxinstall
        /// </summary>
        public virtual string updateAdxInstalls()
        {
            // Marks the component active in the server's install record. It reads the record and
            // finds the component, puts encrypted passwords and the active status into the
            // component XML, loads that XML into the component and writes the record back.
            _traceHelper.info(_txtHelper.getText("msgBeginAdxInsUpdate")); 

            //
            // Connexion à ADXADMIN 
            //
            string strRetVal;
            if ((strRetVal = connectAdxAdmin())!="ok")
                return strRetVal;

            // Recup de l'object adx install
            CAdxInstall adxInstall = null;
            strRetVal = _adxAdmAdxInstall.getAdxInstall(out adxInstall);
            if (strRetVal != AdxServeur.CST_RESPONSE_OK)
            {
                _traceHelper.error(_txtHelper.getText("errDBGetAdxInstall"));
                _traceHelper.error(strRetVal);
                return "ko";
            }


            // Le composant dans l'adxinstall
            IAdxComponent adxComponent = null;
            // A component matches on the root element's name attribute and on the solution's
            // database type; with several matches the last one found is used.
            foreach (IAdxComponent component in adxInstall.Components)
            {
                if (component.Name == _xmlComposantdatabase.DocumentElement.Attributes["name"].InnerText &&
                    component.Type == _adxSolution.ComponentDatabase.Type)
                {
                    adxComponent = (IAdxComponent)component;                                
                }               
            }            
            
            if (adxComponent==null)
            {            
                _traceHelper.error(_txtHelper.getText("errDBCompNotFound"));
                return "ko";                                            
            }            

            //
            //Mode cryptage des mot de passes
            // 
            string strOraInternalPwd;
            string strSqlSystemPwd;
            string strSqlInternalPwd;
            // cryptPasswd is applied to whatever the password nodes hold at this point, and the
            // result is written into the XML that feeds the component below.
            if (_adxSolution.ComponentDatabase.Type == "ORACLE")
            {
                // mot de passe internes            
                strOraInternalPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText;
                strSqlSystemPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText;

                _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText = AdxServeur.cryptPasswd(strOraInternalPwd);
                _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText = AdxServeur.cryptPasswd(strSqlSystemPwd);

            }
            else 
            {
                // mot de passe internes            
                strSqlInternalPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText;

                _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText = AdxServeur.cryptPasswd(strSqlInternalPwd);
            }
            
            //
            // Activation de la globale
            //        
            _xmlComposantdatabase.SelectSingleNode("/module/component.database.installstatus").InnerText = "active";

            // passer au statut actif
            adxComponent.fromXml(_xmlComposantdatabase);
               
            // Ecriture des modifications
            strRetVal = _adxAdmAdxInstall.setAdxInstall(adxInstall);
            // A non-OK reply from the record write fails the step, and the reply text is traced.
            if (strRetVal != AdxServeur.CST_RESPONSE_OK)
            {
                _traceHelper.error(_txtHelper.getText("errDBPutAdxInstall"));
                _traceHelper.error(strRetVal);
                return "ko";
            }

            _traceHelper.info(_txtHelper.getText("msgEndAdxInsUpdate")); 

            return "ok";

        }

        /// <summary>
        /// Mise à jour de la solution
        /// </summary>
        public virtual string updateSolution()
        {
            // Writes the component XML back into the solution object with encrypted passwords and
            // the active status, then saves the solution through the solution controller.
            _traceHelper.info(_txtHelper.getText("msgBeginSolUpdate")); 

         
            //
            // Mode cryptage des mot de passes
            // 
            string strOraInternalPwd;
            string strSqlSystemPwd;
            string strSqlInternalPwd;
            if (_adxSolution.ComponentDatabase.Type == "ORACLE")
            {
                // mot de passe internes            
                strOraInternalPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText;
                strSqlSystemPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText;

                _xmlComposantdatabase.SelectSingleNode("/module/database.software.orainternalpwd").InnerText = AdxServeur.cryptPasswd(strOraInternalPwd);
                _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlsystempwd").InnerText = AdxServeur.cryptPasswd(strSqlSystemPwd);

            }
            else 
            {
                // mot de passe internes            
                strSqlInternalPwd = _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText;

                _xmlComposantdatabase.SelectSingleNode("/module/database.software.sqlinternalpwd").InnerText = AdxServeur.cryptPasswd(strSqlInternalPwd);
            }




            //
            // Activation de la base de données
            //        
            _xmlComposantdatabase.SelectSingleNode("/module/component.database.installstatus").InnerText = "active";



            // fromXml loads the component settings from the modified XML, so the encryption and
            // the status change must come before it.
            _adxSolution.ComponentDatabase.fromXml(_xmlComposantdatabase);
            

          
            string strRetVal;
            // Any reply other than the server OK constant fails the step; the reply text is
            // traced.
            if ((strRetVal = _solutionCtrl.SaveSolutionXmlAndJson(_adxSolution,_cfgConfig)) != AdxServeur.CST_RESPONSE_OK)
            {
                _traceHelper.error(_txtHelper.getText("errDBPutSolution"));
                _traceHelper.error(strRetVal);
                return "ko";
            }
           
             

            _traceHelper.info(_txtHelper.getText("msgEndSolUpdate")); 

            return "ok";

        }



        /// <summary>
        /// Connection au serveur qui deviendra ADXADMIN
        /// </summary>
        public virtual string connectAdxAdmin()
        {

            // déjà fait
            if (_adxAdmAdxInstall!=null)
                return "ok";



            // New connection
            Serveur srv = ServeurProvider.getServeur(_xmlComposantdatabase.SelectSingleNode("/module/component.database.servername").InnerText, _cfgConfig);

            // Ouverture serveur
            try
            {
                // The server is looked up by the servername node. If building the connection
                // throws, the field stays null, the error is traced and "ko" is returned.
                _adxAdmAdxInstall = new AdxAdmin(srv, _cfgConfig); 
            }    
            catch(Exception exp)
            {
                _traceHelper.error(_txtHelper.getText("errCantOpenServer"));
                _traceHelper.error(exp);
                return "ko";
            }    
            // A refused connect closes the new connection and returns "ko".
            string strReponse = _adxAdmAdxInstall.connect();
            if (strReponse != AdxServeur.CST_RESPONSE_OK)
            {
                _adxAdmAdxInstall.close();
                _traceHelper.error(_txtHelper.getText("errCantOpenServer"));
                _traceHelper.error(strReponse);
                return "ko";
            }

     

            return "ok";

        }

        /// <summary>
        ///Création des paramètres
        /// </summary>
        public virtual void createParameters()
        {
            // Builds the key=value text returned by ConfiguratorParameters: four fixed entries,
            // then one CRLF-ended line per child of the module element, keyed by its local name. A
            // node database.adonix.orasid holding PROD gives database.adonix.orasid=PROD.
            StringBuilder sb = new StringBuilder();

      
            sb.Append("software.lornetro.typeconfig").Append("=").Append(_nTypeInstall).Append("\r\n");
            sb.Append("software.lornetro.localscrdir").Append("=").Append(_strLocalScriptDir).Append("\r\n");
            sb.Append("software.lornetro.solutionname").Append("=").Append(_adxSolution.Name).Append("\r\n");
            sb.Append("software.lornetro.solutionsrv").Append("=").Append(_adxSolution.Server).Append("\r\n");

            
            // This snapshot is taken during construction, before launch changes any node, so later
            // decryption or status changes do not appear in it.
            XmlNodeList lstNodes = _xmlComposantdatabase.SelectNodes("/module/*"); 
            foreach (XmlNode node in lstNodes)
            {              
                sb.Append(node.LocalName).Append("=").Append(node.InnerText).Append("\r\n");              
            }
        


            _strParameter = sb.ToString();
        

        }

        /// <summary>
        ///Création des étapes
        /// </summary>
        public virtual void createSteps()
        {
            // Builds the step labels in the same order launch advances _nCurrentStep, and starts
            // every step as "wait".
            ArrayList lstArrayList = new ArrayList();



            // Étapes d'installation     //pas MAJ          //seult composant
            if (_nTypeInstall != 2)
            {
                lstArrayList.Add(_txtHelper.getText("lblStepDBParLoad"));
                lstArrayList.Add(_txtHelper.getText("lblStepDBFilesGen"));
                lstArrayList.Add(_txtHelper.getText("lblStepDBFilesPut"));
                // The solution label is added in manual mode only. The transfer label is present
                // for every first-stage run because manual mode reuses that slot for its
                // intervention step.
                if (bool.Parse(_xmlComposantdatabase.SelectSingleNode("/module/component.database.manualconf").InnerText))
                    lstArrayList.Add(_txtHelper.getText("lblStepDBSolution"));
            }


            // Étapes d'installation //MAJ        //seult comp    
            if (_nTypeInstall > 1)
            {
                // Les script d'étapes
                lstArrayList.Add(_txtHelper.getText("lblStepDBVerifs"));
                // Each shell script name becomes its own label, matching the per-script advance in
                // executionFichiers.
                foreach (string strFile in _lstStrShellFilesToExecute)
                {
                    lstArrayList.Add(strFile);
                }

                lstArrayList.Add(_txtHelper.getText("lblStepDBVerif"));
                lstArrayList.Add(_txtHelper.getText("lblStepDBAdxinstall"));
                lstArrayList.Add(_txtHelper.getText("lblStepDBSolution"));
            }


            _lstStepText = (string[])lstArrayList.ToArray(typeof(String));
            // The state array is sized from the same list as the labels, which keeps both arrays
            // index-aligned.
            _lstStepState = new string[lstArrayList.Count];

            // Init steps
            for (int i = 0; i < lstArrayList.Count; i++)
            {
                _lstStepState[i] = "wait";
                
            }

        }

        /// <summary>
        ///Création des tableaux de fichiers
        /// </summary>
        public virtual void createFileslists()
        {
            //
            // Recuperation des scripts Xsl
            //
             
            // Xsl dir
            string strFile = BeldeLix.Console.Resources.RessourceHelper.getDefaultResourcesDirectory();

            // plat forme
            string strPlat = _adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform");

            // dbver
            string strDbVer = _xmlComposantdatabase.SelectSingleNode("/module/database.software.dbver").InnerText;
          


            // Xsl file
            strFile =  strFile + Config.PLATFORMSEP + "scripts" + Config.PLATFORMSEP;
            // The folder is resources/scripts/<first three characters of the version plus
            // 0>/<database type>/<dbver>/<platform>, joined with the local separator; a version
            // beginning 140 gives folder 1400. A version shorter than three characters throws.
            strFile =  strFile + _adxSolution.ComponentDatabase.Version.Substring(0,3)+"0" + Config.PLATFORMSEP + _adxSolution.ComponentDatabase.Type;
            strFile =  strFile + Config.PLATFORMSEP + strDbVer + Config.PLATFORMSEP + strPlat;
            DirectoryInfo directoryObj = new DirectoryInfo(strFile);
            FileInfo[] fileObj = directoryObj.GetFiles("*.xsl");
            // Only .xsl files of that one folder are taken; when there are none,
            // FileNotFoundException names the searched pattern.
            if (fileObj.Length == 0)
            {
                string strMissing = strFile + Config.PLATFORMSEP + "*.xsl";
                throw new FileNotFoundException(_txtHelper.getText("lblNoFiles") + " " + strMissing, strMissing);
            }


            // Tri

            // Affectation des chaines
            SortedList sllXslFiles = new SortedList();

            // Affectation dans la table triée
            foreach (FileInfo fObj in fileObj)
            {
                // SortedList orders the names without .xsl by its default comparer, which fixes
                // both the generation order and the script run order.
                sllXslFiles.Add(fObj.Name.Substring(0,fObj.Name.Length-4), fObj.FullName);
            }


            // Liste des Shell files to execute
            ArrayList lstShellFilesToExecute = new ArrayList();

            foreach (string key in sllXslFiles.Keys)
            {
                // Which generated files count as shell scripts depends on the platform: .sh on
                // Unix, .cmd or .bat otherwise.
                if (strPlat == ConfigCST.CST_UNIX)
                {
                    if (key.EndsWith(".sh"))
                        lstShellFilesToExecute.Add(key);   
                }
                else
                {
                    if (key.EndsWith(".cmd") || key.EndsWith(".bat"))
                        lstShellFilesToExecute.Add(key); 
                }
            }

            // Files in list
            _lstStrShellFilesToExecute = (string[])lstShellFilesToExecute.ToArray(typeof(string));


            // Files in list
            ArrayList lstXslFiles = new ArrayList(sllXslFiles.Values);
            // The full template paths are listed in the same key order as the names.
            _lstStrXslFiles = (string[])lstXslFiles.ToArray(typeof(string));

        }



        /// <summary>
        ///Création des fichiers d'avancement
        /// </summary>
        public virtual void createProgressFile()
        {
            // Builder xml
            StringBuilder sb = new StringBuilder("<progress><header><endtime/></header>");
            // Builds the XML from scratch each time: an empty endtime header, then one step
            // element per slot with its label and state. Labels and states are inserted as raw
            // text, so a label containing < or & makes LoadXml throw.
            for(int i=0;i<_lstStepState.Length;i++)
            {
                sb.Append("<step>");
                sb.Append("<task>").Append(_lstStepText[i]).Append("</task>");
                sb.Append("<status>").Append(_lstStepState[i]).Append("</status>");
                sb.Append("</step>");
            }
            sb.Append("</progress>");


            // Xml file
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(sb.ToString());
            // The new document replaces the previous one, so a handler reading XmlProgress after
            // the event sees the current states.
            _xmlProgress = doc;


            // Fire an event
            OnProgressChanged(EventArgs.Empty);


        }
        #endregion

        #region IAdxInstaller Events

        /// <summary>
        /// Raised after each progress rebuild and at the end of launch; handlers run synchronously
        /// on the thread that runs launch.
        /// </summary>
        public event System.EventHandler ProgressChanged;
        protected virtual void OnProgressChanged(EventArgs e)
        {
            // Nothing is raised when no handler is subscribed.
            if(ProgressChanged != null)
            {
                ProgressChanged(this, e);
            }
        }
        #endregion






        #region IAdxConfigurator Members

        /// <summary>
        /// Latest progress document; each rebuild replaces it, and launch edits only its end time
        /// in place.
        /// </summary>
        public XmlDocument XmlProgress
        {
            get { return _xmlProgress; }
        }

        /// <summary>
        /// Parameter text built once by createParameters during construction.
        /// </summary>
        public string ConfiguratorParameters
        {
            get { return _strParameter; }
        }

        /// <summary>
        /// In-memory trace that every step writes to, for display by the caller.
        /// </summary>
        public IMonitoredTrace ConfiguratorTrace
        {
            get { return _traceHelper; }
        }
        #endregion






        #region IAdxConfigurator Members


        /// <summary>
        /// Interface entry point; launch reports failures through step states and the trace rather
        /// than by throwing.
        /// </summary>
        public void LaunchConfigurator()
        {
            launch();
        }

        #endregion
    }
}
