/*
 * Combines two remote clients, an AdxdWhat and a SadFsq, that share one host, port, user, password
 * and config context, and treats the server as connected only when both clients are connected and
 * an adx directory is known. connect() opens both clients. It then reads the adx directory from
 * SadFsq, picks Unix or Windows from its first character, and builds all the install and
 * solution-list paths from it. The get and set methods for adxinstalls.xml and listsolutions.xml
 * connect on demand and transfer the files through SadFsq. They parse them into XmlDocument or
 * into the CAdxInstall and CAdxSolutionList wrappers. Writes copy the current file into a
 * timestamped backup first, and every outcome is a status string compared with CST_RESPONSE_OK.
 */
using System;
using System.Text;
using System.Xml;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.AdxComponents;
using System.IO;


namespace BeldeLix.Console.Comm.Client
{
    public class AdxAdmin : AdxServeur, IDisposable
    {
        /// <summary>
        /// Names joined under the adx directory by connect(); both the install and solution-list
        /// files sit in the same "inst" subfolder, each with its own backup folder nested inside
        /// it.
        /// </summary>
        public const string ADXINSTALL_FILENAME = "adxinstalls.xml";
        public const string ADXINSTALL_DIR = "inst";
        public const string ADXINSTALL_BACKUP_DIR = "AdxInstalls_Backup";
        public const string ADXLISTSOLUTION_FILENAME = "listsolutions.xml";
        public const string ADXLISTSOLUTION_DIR = "inst";
        public const string ADXLISTSOLUTION_BACKUP_DIR = "ListSolution_Backup";
        public const string ADXTMP_DIR = "tmp";

        /// <summary>
        /// Null until connect() succeeds, so the matching getters return null before that; on Unix,
        /// for an adx directory D the install file becomes D + CST_UNIX_SEP + "inst" + CST_UNIX_SEP
        /// + "adxinstalls.xml".
        /// </summary>
        String _strAdxInstallFile          = null;
        String _strAdxListSolutionFile      = null;
        String _strAdxInstallDir        = null;
        String _strAdxListSolutionDir    = null;
        String _strAdxInstallBackupDir  = null;
        String _strAdxListSolutionBackupDir= null;
        String _strAdxDir               = null;
        String _strAdxDirTmp            = null;

        /// <summary>
        /// Copied from the SadFsq client only in the Windows branch of connect(), so a fresh
        /// instance talking to a Unix server reports false for both.
        /// </summary>
        Boolean   _is64Bits = false;
        Boolean   _isWOW6432 = false;

        /// <summary>
        /// Both clients are created by init() from the same credentials; connect(), deconnect() and
        /// isServerConnected() always act on the pair.
        /// </summary>
        AdxdWhat             _adxdWhatCli = null;
        SadFsq               _adxSadfsqCli = null;


        public Boolean Is64Bits
        {
            get { return _is64Bits; }
        }

        public Boolean IsWOW6432
        {
            get { return _isWOW6432; }
        }

        public AdxdWhat AdxdWhatCli
        {
            get { return _adxdWhatCli; }
        }

        public SadFsq AdxSadfsqCli 
        {
            get {return _adxSadfsqCli; }
        }

        /**
         * 
         * @return normalized AdxListSolutionDir
         */
        public String StrAdxListSolutionDir
        {
            get { return _strAdxListSolutionDir; }
        }
        /**
         * 
         * @return normalized adxdirectory
         */
        public String StrAdxDir
        {
            get { return _strAdxDir; }
        }
        /**
         * 
         * @return normalized tmp folder's name
         */
        public String StrAdxDirTmp
        {
            get { return _strAdxDirTmp; }
        }
        /**
         * 
         * @return the normalazied adxInstallDir
         */
        public String StrAdxInstallDir
        {
            get { return _strAdxInstallDir; }
        }
        /**
         * 
         * @return the normalized ListSolution path + filename
         */
        public String StrAdxListSolutionFile
        {
            get { return _strAdxListSolutionFile; }
        }
        /**
         * 
         * @return the normalized Adxinstall path + filename
         */
        public String StrAdxInstallFile
        {
            get { return _strAdxInstallFile; }
        }


        /// <summary>
        /// Builds new clients from the connection settings the base class already holds; pConfig is
        /// not read here, the clients get _cfgContext instead.
        /// </summary>
        protected void init(Config pConfig)
        {
            _adxdWhatCli = new AdxdWhat(getHostName(), getPort(), getUser(), getPwd(),_cfgContext);
            _adxSadfsqCli = new SadFsq(getHostName(), getPort(), getUser(), getPwd(),_cfgContext);
        }

        /// <summary>
        /// The base constructor runs before this body, so the host, port, user and password getters
        /// used by init() are already set.
        /// </summary>
        public AdxAdmin(Serveur psrvHost, Config pConfig) :base( psrvHost.getHostName(), psrvHost.getPort(), psrvHost.getUser(), psrvHost.getPwd(),pConfig)
        {
            init(pConfig);
        }

        /// <summary>
        /// No credentials are passed here, so init() hands the clients whatever getUser() and
        /// getPwd() return from this base constructor.
        /// </summary>
        public AdxAdmin(String pstrHostName, String pstrPort, Config pConfig):base(pstrHostName,pstrPort,pConfig)
        {
            init(pConfig);
        }
        public AdxAdmin(String pstrHostName, String pstrPort, String pstrUser, String pstrPwd, Config pConfig) :
            base(pstrHostName, pstrPort, pstrUser, pstrPwd,pConfig)
        {
            init(pConfig);

        }

        
        /// <summary>
        /// Returns the adx directory on success, but the connect() status string on failure, so
        /// callers must compare the result against known statuses before using it as a path.
        /// </summary>
        public String getAdxDir ()
        {
            if (! isServerConnected())
            {
                String strReturn = connect();
                if (strReturn != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning( String.Format("AdxAdmin client connect failed :\n{0}\n{1}",toString(),strReturn));
                    return strReturn;
                }
            }
            return _strAdxDir;
        }

        /**
        * ping
        * @return true if serveur is Alive
        */
        public Boolean isAlive()
        {
            // An already connected server counts as alive without any network call.
            Boolean xcReturn = true;
            if (!isServerConnected())
            {
                // Queries AdxdWhat directly instead of calling connect(), so this check leaves the
                // path fields and PlateForm untouched.
                String strReturn = _adxdWhatCli.AskWhat(CommCST.CST_ADXDIR);
                if (strReturn.StartsWith("ERR"))
                {
                    switch (strReturn)
                    {
                        case "ERR_CANT_OPEN_SERVER" :
                        case "ERR_CANT_OPEN" :
                            xcReturn = false;
                            break;
                        // ERR_CANT_LAUNCH is the one ERR reply treated as alive; open failures and
                        // any other ERR-prefixed reply count as down, and any non-ERR reply counts
                        // as alive.
                        case "ERR_CANT_LAUNCH" :
                            xcReturn = true;
                            break;
                        default :
                            xcReturn = false;
                            break;
                    } // switch
                }
                else
                {
                    xcReturn = true;
                }
            }
        return xcReturn;
        }

        /// <summary>
        /// True when already connected or when connect() now succeeds; a failed attempt is logged
        /// as a warning and gives false.
        /// </summary>
        public Boolean isValidConnexion()
        {
            Boolean xcReturn = true;
            if (!isServerConnected())
            {
                String strReturn = connect();
                if (strReturn != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxAdmin client connect failed :\n{0}\n{1}",toString(),strReturn));
                    return false;
                }
            }
            return xcReturn;
        }

        /// <summary>
        /// PlateForm is set by connect() from the adx directory's leading character, so connecting
        /// first is required for a meaningful value.
        /// </summary>
        public String getPlatForm()
        {
            if (! isServerConnected())
            {
                String strReturn = connect();
                if (strReturn != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxAdmin client connect failed :\n{0}\n{1}",toString(),strReturn));
                    return strReturn;
                }
            }
            return PlateForm;
        }

        /// <summary>
        /// Downloads adxinstalls.xml through SadFsq as bytes and parses it; a getFile failure
        /// status is returned unchanged with a null document.
        /// </summary>
        public String getAdxInstall(out XmlDocument pstrXmlDoc)
        {
            pstrXmlDoc = null;
            if (! isServerConnected())
            {
                String strReturn = connect();
                if (strReturn != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxAdmin client connect failed :\n{0}\n{1}",toString(),strReturn));
                    return strReturn;
                }
            }
            byte[] data;
            String strReturn1 = _adxSadfsqCli.getFile(_strAdxInstallFile, out data);
            if (strReturn1 == CST_RESPONSE_OK)
            {
                XmlDocument xmlDoc = new XmlDocument();
                MemoryStream ms = new MemoryStream(data);
                try
                {
                    xmlDoc.Load(ms);
                    pstrXmlDoc = xmlDoc;
                    // Rewrites each child of /install/module named like "component.x.servername"
                    // to this client's host name, so the document names the host used to reach it
                    // rather than what the file stored.
                    XmlNodeList nodeList = pstrXmlDoc.SelectNodes ("/install/module/*");
                    foreach (XmlNode node in nodeList) {
                        if (node.LocalName.StartsWith("component.") && node.LocalName.EndsWith(".servername"))
                        {
                            node.InnerText = getHostName();
                        }
                    }
                } catch (Exception E) {
                    _cfgContext.MODULETRACE.error(String.Format("Cannot read AdxInstall.xml from {0}",toString()));
                    _cfgContext.MODULETRACE.error(E);
                    _cfgContext.MODULETRACE.debug(new StreamReader(ms).ReadToEnd());
                    return CST_RESPONSE_NOK;
                }
            }
            return strReturn1;
        }

        /// <summary>
        /// Wraps the XmlDocument overload; if the CAdxInstall constructor throws, the out value
        /// stays null and CST_RESPONSE_NOK is returned.
        /// </summary>
        public String getAdxInstall(out CAdxInstall pAdxInstall)
        {
            pAdxInstall = null;
            XmlDocument _doctmp;
            String strReturn = getAdxInstall(out _doctmp);
            if (strReturn == CST_RESPONSE_OK)
            {
                try
                {
                    pAdxInstall = new CAdxInstall(_doctmp,_cfgContext);
                }
                catch (Exception E)
                {
                    _cfgContext.MODULETRACE.error(String.Format("Cannot read adxinstall.xml from {0}",toString()));
                    _cfgContext.MODULETRACE.error(E);
                    _cfgContext.MODULETRACE.debug(_doctmp);
                    return CST_RESPONSE_NOK;
                }
                Int32 iNbre = pAdxInstall.Components.Count;
            }
            return strReturn;
        }
        /// <summary>
        /// Serializes the document as indented UTF-8, writing an XML declaration only when the
        /// document lacks one so it is not duplicated, then forwards the text as a string.
        /// </summary>
        public String setAdxInstall(XmlDocument pxmlAdxinstall)
        {
            MemoryStream contentOut = new MemoryStream(0);
            XmlTextWriter xmlOut = new XmlTextWriter(contentOut, Encoding.UTF8);

            xmlOut.Formatting = Formatting.Indented;
            if (!(pxmlAdxinstall.FirstChild is XmlDeclaration))
                xmlOut.WriteStartDocument();
            pxmlAdxinstall.WriteContentTo(xmlOut);
            xmlOut.Flush();

            byte[] content = contentOut.ToArray();

            StreamReader contentReader = new StreamReader(contentOut);
            // After Flush the stream position is at the end, so without this rewind ReadToEnd
            // would return an empty string and an empty file would be written.
            contentOut.Seek(0, SeekOrigin.Begin);
            String sContent = contentReader.ReadToEnd();
            contentReader.Close();

            return setAdxInstall(sContent, ENCODING_UTF_8);
        }
        /// <summary>
        /// Connects if needed, copies the current file into the backup folder, then overwrites the
        /// remote file with the given text in the given encoding.
        /// </summary>
        public String setAdxInstall(String pstrXmlAdxinstall, String pstrEncoding)
        {
            if (!isServerConnected())
            {
                String strReturn2 = connect();
                if (strReturn2 != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxAdmin client connect failed :\n{0}\n{1}", toString(), strReturn2));
                    return strReturn2;
                }
            }

            String sStdOut;
            String sStdErr;

            DateTime dt = DateTime.Now;
            // Date and time fields are concatenated without zero padding, so for example day 1 of
            // month 12 and day 11 of month 2 both start the suffix with "112".
            string strBackupSuffix = dt.Day.ToString() + dt.Month + dt.Year + "_" + dt.Hour + dt.Minute + dt.Second;
            string strBackupCmd;

            // Unix gets cp with CST_UNIX_SEP and anything else gets copy with CST_WIN32_SEP; the
            // mkdir output is discarded, so an already existing backup folder does not stop the
            // copy.
            if (PlateForm == ConfigCST.CST_UNIX)
            {
              strBackupCmd = "cp "+_strAdxInstallFile+" "+_strAdxInstallBackupDir+ConfigCST.CST_UNIX_SEP+ADXINSTALL_FILENAME+"."+strBackupSuffix;
             _adxSadfsqCli.runCmd("mkdir " + _strAdxInstallBackupDir, out sStdOut, out sStdErr);
            }
            else
            {
                strBackupCmd = "copy " + _strAdxInstallFile + " " + _strAdxInstallBackupDir + ConfigCST.CST_WIN32_SEP + ADXINSTALL_FILENAME + "." + strBackupSuffix;
                _adxSadfsqCli.runCmd("mkdir " + _strAdxInstallBackupDir, out sStdOut, out sStdErr);
            }
            String strReturn = _adxSadfsqCli.runCmd(strBackupCmd, out sStdOut, out sStdErr);


            strReturn = _adxSadfsqCli.putFile(_strAdxInstallFile, pstrXmlAdxinstall, pstrEncoding);
            if (strReturn != CST_RESPONSE_OK)
            {
                _cfgContext.MODULETRACE.error(String.Format("Could not Write AdxInstall.xml on {0}", toString()));
                _cfgContext.MODULETRACE.debug(strReturn);
                return strReturn;
            }
            return CST_RESPONSE_OK;
        }

        /**
         * set the file actually in use on the server
         * @param pAdxinstall the file to set
         * @return result of the operation
         */
        public String setAdxInstall(CAdxInstall pAdxinstall)
        {
            // Only the Components collection's XML is written back.
            return setAdxInstall(pAdxinstall.Components.toXml());
        }

        /// <summary>
        /// A missing list is not an error: when isFileExist answers neither OK nor an ERR-prefixed
        /// status, an empty &lt;solutions/&gt; document is returned with CST_RESPONSE_OK.
        /// </summary>
        public String getListSolution(out XmlDocument pstrXmlDoc)
        {
            pstrXmlDoc = null;
            if (!isServerConnected())
            {
                String strReturn = connect();
                if (strReturn != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxAdmin client connect failed :\n{0}\n{1}",toString(),strReturn));
                    return strReturn;
                }
            }
            byte[] data;
            // An ERR-prefixed answer from isFileExist is returned as is; if the file exists but
            // getFile fails, the getFile status falls through to the final return.
            String strReturn1 = _adxSadfsqCli.isFileExist(_strAdxListSolutionFile);
            if (!strReturn1.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX ))
            {
                if (strReturn1 == CST_RESPONSE_OK)
                {
                    strReturn1 = _adxSadfsqCli.getFile(_strAdxListSolutionFile, out data);
                    if (strReturn1 == CST_RESPONSE_OK)
                    {
                        XmlDocument xmlDoc = new XmlDocument();
                        MemoryStream ms = new MemoryStream(data);
                        try
                        {
                            xmlDoc.Load(ms);
                            pstrXmlDoc = xmlDoc;
                        }
                        catch (Exception E)
                        {
                            _cfgContext.MODULETRACE.error(String.Format("Cannot read ListSolution.xml from {0}",toString()));
                            _cfgContext.MODULETRACE.error(E);
                            _cfgContext.MODULETRACE.debug(new StreamReader(ms).ReadToEnd());
                            return CST_RESPONSE_NOK;
                        }
                        return CST_RESPONSE_OK;
                    }
                }
                else
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<solutions/>");
                    pstrXmlDoc = xmlDoc;
                    return CST_RESPONSE_OK;
                }
            }
            return strReturn1;
        }
        /// <summary>
        /// Unlike the install wrapper, a constructor failure returns CST_RESPONSE_NOK followed by a
        /// line break and the exception message, so callers testing for exact equality with
        /// CST_RESPONSE_NOK will not match it.
        /// </summary>
        public String getListSolution(out CAdxSolutionList padxSolList)
        { 
            padxSolList = null;
            XmlDocument _doctmp;
            String strReturn = getListSolution(out _doctmp);
            if (strReturn == CST_RESPONSE_OK)
            {
                try
                {
                    padxSolList = new CAdxSolutionList(_doctmp,_cfgContext);
                }
                catch (Exception E)
                {
                    _cfgContext.MODULETRACE.error(String.Format("Cannot read ListSolution.xml from {0}",toString()));
                    _cfgContext.MODULETRACE.error(E);
                    _cfgContext.MODULETRACE.debug(_doctmp);
                    return CST_RESPONSE_NOK + "\r\n" + E.Message;
                }
            }
            return strReturn; 
        }

        /// <summary>
        /// Same serialization as the XmlDocument setAdxInstall: add a declaration only if absent,
        /// rewind, read back as text and send as UTF-8.
        /// </summary>
        public String setListSolution(XmlDocument pxmlListSolution)
        {
            MemoryStream contentOut = new MemoryStream(0);
            XmlTextWriter xmlOut = new XmlTextWriter(contentOut, Encoding.UTF8);

            xmlOut.Formatting = Formatting.Indented;
            if (!(pxmlListSolution.FirstChild is XmlDeclaration))
                xmlOut.WriteStartDocument();
            pxmlListSolution.WriteContentTo(xmlOut);
            xmlOut.Flush();

            byte[] content = contentOut.ToArray();

            StreamReader contentReader = new StreamReader(contentOut);
            contentOut.Seek(0, SeekOrigin.Begin);
            String sContent = contentReader.ReadToEnd();
            contentReader.Close();

            return setListSolution(sContent, ENCODING_UTF_8);
        }
        public String setListSolution(String pstrXmlListSolution, String pstrEncoding)
        {
            if (!isServerConnected())
            {
                String strReturn = connect();
                if (strReturn != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxAdmin client connect failed :\n{0}\n{1}",toString(),strReturn));
                    return strReturn;
                }
            }
            String strReturn1 = null;
            // A backup is made only when the file already exists; a first write skips straight to
            // putFile.
            if (_adxSadfsqCli.isFileExist(_strAdxListSolutionFile) == CST_RESPONSE_OK)
            {
                String sStdOut;
                String sStdErr;

                DateTime dt = DateTime.Now;
                string strBackupSuffix = dt.Day.ToString() + dt.Month + dt.Year + "_" + dt.Hour + dt.Minute + dt.Second;
                string strBackupCmd;
                if (PlateForm == ConfigCST.CST_UNIX)
                {
                  strBackupCmd = "cp " + _strAdxListSolutionFile + " " + _strAdxListSolutionBackupDir
                                   + ConfigCST.CST_UNIX_SEP + ADXLISTSOLUTION_FILENAME + "." + strBackupSuffix;
                    _adxSadfsqCli.runCmd("mkdir " + _strAdxListSolutionBackupDir, out sStdOut, out sStdErr);
                }
                else
                {
                    strBackupCmd = "copy " + _strAdxListSolutionFile + " " + _strAdxListSolutionBackupDir
                                      + ConfigCST.CST_WIN32_SEP + ADXLISTSOLUTION_FILENAME + "." + strBackupSuffix;
                    _adxSadfsqCli.runCmd("mkdir " + _strAdxListSolutionBackupDir, out sStdOut, out sStdErr);
                }
                 // Here a failed backup copy aborts before writing, so the existing list stays
                 // untouched and sStdErr is logged.
                 strReturn1 = _adxSadfsqCli.runCmd(strBackupCmd, out sStdOut, out sStdErr);
                if (strReturn1 != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.error(String.Format("Could not Backup ListSolution.xml on {0}",toString()));
                    _cfgContext.MODULETRACE.debug( sStdErr);
                    return strReturn1;
                }
        }

            strReturn1 = _adxSadfsqCli.putFile(_strAdxListSolutionFile, pstrXmlListSolution, pstrEncoding);
            if (strReturn1 != CST_RESPONSE_OK)
                {
                _cfgContext.MODULETRACE.error(String.Format("Could not Write ListSolution.xml on {0}",toString()));
                _cfgContext.MODULETRACE.debug(strReturn1);
                return strReturn1;
                }
            return CST_RESPONSE_OK;
        }
        public String setListSolution(CAdxSolutionList pAdxListSolution)
        {
            return setListSolution(pAdxListSolution.toXml());
        }

        /// <summary>
        /// Opens both clients when not connected; if SadFsq fails its status is returned, otherwise
        /// a failing AdxdWhat status is returned.
        /// </summary>
        public override String connect()
        {
            if (! isServerConnected())
            {
                String strVar = _adxdWhatCli.connect();
                String strFtp = _adxSadfsqCli.connect();

                if (strFtp == CST_RESPONSE_OK && strVar == CST_RESPONSE_OK)
                {
                    // In global debug mode, each successful open logs the whole call stack so that
                    // the code opening connections can be traced.
                    if (Config.GDEBUG)
                    {
                        System.Diagnostics.StackTrace trace = new System.Diagnostics.StackTrace();
                        Config.GLOBALTRACE.debug("adxadmin open - " + toString());
                        for (int frameCount = 0; frameCount < trace.FrameCount; frameCount++)
                        {
                            Config.GLOBALTRACE.debug(trace.GetFrame(frameCount).GetMethod().Name);
                        }
                    }
                }
                else
                {
                    if (strFtp == CST_RESPONSE_OK)
                    {
                        return strVar;
                    }
                    return strFtp;
                }
            }
            // Runs on both the fresh and the already connected paths, so every successful
            // connect() recomputes all paths from SadFsq's adx directory.
            _strAdxDir = _adxSadfsqCli.StrAdxDir;
            
            // A leading "/" means Unix; anything else, such as a drive-letter path, is treated as
            // Windows, and only that branch copies the 64-bit and WOW6432 flags.
            if (_strAdxDir.StartsWith("/"))
            {
                PlateForm = ConfigCST.CST_UNIX;
                _strAdxDirTmp = _strAdxDir + ConfigCST.CST_UNIX_SEP + ADXTMP_DIR;
                _strAdxInstallDir = _strAdxDir + ConfigCST.CST_UNIX_SEP + ADXINSTALL_DIR;
                _strAdxListSolutionDir = _strAdxDir + ConfigCST.CST_UNIX_SEP + ADXLISTSOLUTION_DIR;
                _strAdxInstallBackupDir = _strAdxInstallDir + ConfigCST.CST_UNIX_SEP + ADXINSTALL_BACKUP_DIR;
                _strAdxListSolutionBackupDir = _strAdxListSolutionDir + ConfigCST.CST_UNIX_SEP + ADXLISTSOLUTION_BACKUP_DIR;
                _strAdxInstallFile = _strAdxInstallDir + ConfigCST.CST_UNIX_SEP + ADXINSTALL_FILENAME;
                _strAdxListSolutionFile = _strAdxListSolutionDir + ConfigCST.CST_UNIX_SEP + ADXLISTSOLUTION_FILENAME;
            }
            else
            {
                PlateForm = ConfigCST.CST_WIN32;
                _strAdxDirTmp = _strAdxDir + ConfigCST.CST_WIN32_SEP + ADXTMP_DIR;
                _strAdxInstallDir = _strAdxDir + ConfigCST.CST_WIN32_SEP + ADXINSTALL_DIR;
                _strAdxListSolutionDir = _strAdxDir + ConfigCST.CST_WIN32_SEP + ADXLISTSOLUTION_DIR;
                _strAdxInstallBackupDir = _strAdxInstallDir + ConfigCST.CST_WIN32_SEP + ADXINSTALL_BACKUP_DIR;
                _strAdxListSolutionBackupDir = _strAdxListSolutionDir + ConfigCST.CST_WIN32_SEP + ADXLISTSOLUTION_BACKUP_DIR;
                _strAdxInstallFile = _strAdxInstallDir + ConfigCST.CST_WIN32_SEP + ADXINSTALL_FILENAME;
                _strAdxListSolutionFile = _strAdxListSolutionDir + ConfigCST.CST_WIN32_SEP + ADXLISTSOLUTION_FILENAME;

                _isWOW6432 = _adxSadfsqCli.IsWOW6432;
                _is64Bits = _adxSadfsqCli.Is64Bits;
                
            }
            return CST_RESPONSE_OK;
        }

        /// <summary>
        /// Closes both clients and then the base connection; when isServerConnected() is false,
        /// nothing is closed and CST_RESPONSE_OK is returned.
        /// </summary>
        public override String deconnect()
        {
            if (isServerConnected())
            {
                _adxdWhatCli.close();
                _adxSadfsqCli.close();
                return base.deconnect();
            }
            return CST_RESPONSE_OK;
        }

        /// <summary>
        /// The password is masked, and the hash code is appended to tell apart instances with
        /// identical settings in the logs.
        /// </summary>
        public override String toString()
        {
            return String.Format(
            "AdxAdmin[@hostname='{0}'][@port='{1}'][@user='{2}'][@pwd='{3}'][@ctx='{4}'] - " + GetHashCode(),
            getHostName(), getPort(), getUser(), "*****",_cfgContext.CONFIGNAME);
        }

        /// <summary>
        /// Requires both clients connected and a non-empty adx directory; _strAdxDir is only set by
        /// connect(), so a new instance reports false until connect() succeeds.
        /// </summary>
        public override Boolean isServerConnected()
        {
            Boolean xc = _adxdWhatCli.isServerConnected();
            Boolean ftp = _adxSadfsqCli.isServerConnected();

            Boolean bReturn = xc && ftp && _strAdxDir != null && _strAdxDir != "";

            return bReturn;
        }

        /// <summary>
        /// base.init runs first so that the clients rebuilt by init() read the host settings after
        /// the base has been reinitialized; the result is always true.
        /// </summary>
        public override Boolean reload()
        {
            _cfgContext.MODULETRACE.debug(String.Format("Reload launched {0}",toString()));
            base.init(_cfgContext);
			init(_cfgContext);
            return true;
        }
    }
}
