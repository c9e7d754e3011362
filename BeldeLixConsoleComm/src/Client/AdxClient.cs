/*
 * Wraps a session with an X3 server for running remote programs and reading runtime settings, on
 * top of the host, port and OS credentials held by AdxServeur. Each constructor stores the X3
 * folder, user, password and language, then calls init, which builds the config with default
 * timeouts, the connection context and a fresh CAdonixClient. Public calls such as sendCallRemote
 * and getInfoFromRuntimeSetting connect on demand through connect, which keeps the connect reply
 * for later setting lookups. Results come back as strings: CST_RESPONSE_OK on success, otherwise
 * an error text built from the server reply or an exception message. setTimeout and reload replace
 * the client and close any open session first.
 */
using System;
using System.Collections;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Configuration;

using com.adonix.x3.comm.client.adonix;
using com.adonix.x3.comm.util;

namespace BeldeLix.Console.Comm.Client
{
    public class AdxClient : AdxServeur, IDisposable
    {
        /// <summary>
        /// X3 session settings that init reads through the getters; a change made through the
        /// setters takes effect only when init runs again, for example through reload.
        /// </summary>
        private String _strX3Folder;
        private String _strX3User;
        private String _strX3Pwd;
        private String _strX3Lang;

        /// <summary>
        /// Built by each init and passed to connect; setTimeout keeps it, so only the timeout
        /// properties change there.
        /// </summary>
        protected CAdonixContext _adxContext;
        protected CAdonixConfig _adxConfig;
        protected CAdonixClient _adxClient;
        /// <summary>
        /// Reply of the latest connect attempt, kept so that getInfoFromRuntimeSetting can read
        /// session settings without a new request.
        /// </summary>
        protected CAdonixReply _adxConnectReply;
        /// <summary>
        /// Argument block of the latest remote call, replaced on every sendCallRemote.
        /// </summary>
        protected CAdonixSpgmArgs _args;

        private readonly String __strTracesChannel = "ADXCLI";
        protected override String _strTracesChannel
        {
            get
            {
                return  __strTracesChannel;
            }
        }

        protected void init(Config pConfig)
        {
            // Both timeouts start at _nTimeoutDefault; setTimeout later rewrites the same two
            // properties.
            _adxConfig = CAdonixConfig.getDefaultConfig(_traceur);
            _adxConfig.setProperty("x3server.timeout.sequence", System.Convert.ToString(_nTimeoutDefault));
            _adxConfig.setProperty("x3server.timeout.reply", System.Convert.ToString(_nTimeoutDefault));

            // Parametres de la session X3
            _adxContext = new CAdonixContext();
            // Host, port and OS credentials come from the base class and the X3 credentials from
            // the fields, which is why the constructors assign those fields before calling init.
            _adxContext.setX3ServerHostname(getHostName());
            _adxContext.setX3ServerPort(getPort());

            _adxContext.setOSUserId(getUser());
            _adxContext.setOSPassword(getPwd());

            _adxContext.setX3Folder(getX3Folder());
            _adxContext.setX3UserId(getX3User());
            _adxContext.setX3Password(getX3Pwd());
            _adxContext.setX3Language(getX3Lang());

            // The session date is taken when init runs, so a long-lived instance keeps that date
            // until init runs again, for example through reload.
            _adxContext.setX3Date(CStringFacilities.getValueTimeStringAAAAMMJJ());
            _adxContext.setX3Date(CStringFacilities.getValueTimeStringAAAAMMJJ());

            _adxContext.setX3SessionWeight(11);

            // An earlier client is disconnected before it is replaced, so repeated init calls from
            // reload do not leave its session open.
            if (_adxClient != null)
            {
                _adxClient.deconnect();
            }
            _adxClient = new CAdonixClient(_traceur, _adxConfig);
        }

        public String getX3Folder()
        {
            return _strX3Folder;
        }
        public String getX3User()
        {
            return _strX3User;
        }
        public String getX3Pwd()
        {
            return _strX3Pwd;
        }
        public String getX3Lang()
        {
            return _strX3Lang;
        }

        public void setX3Folder(String pstrX3Folder)
        {
            _strX3Folder = pstrX3Folder;
        }
        public void setX3User(String pstrX3User)
        {
            _strX3User = pstrX3User;
        }
        public void setX3Pwd(String pstrX3Pwd)
        {
            _strX3Pwd = pstrX3Pwd;
        }
        public void setX3Lang(String pstrX3Lang)
        {
            _strX3Lang = pstrX3Lang;
        }

        /// <summary>
        /// Passes the server object's host, port, OS user and password to the base and stores the
        /// X3 settings before init, because init reads them through the getters.
        /// </summary>
        public AdxClient(String pstrX3Folder, String pstrX3User, String pstrX3Passwd, String pstrX3lang, Serveur pServeur, Config pConfig)
            : base(pServeur.getHostName(), pServeur.getPort(), pServeur.getUser(), pServeur.getPwd(), pConfig)
        {
            this._strX3Folder = pstrX3Folder;
            this._strX3User = pstrX3User;
            this._strX3Pwd = pstrX3Passwd;
            this._strX3Lang = pstrX3lang;

            init(pConfig);
        }
        /// <summary>
        /// Takes host and port as strings and passes no OS user or password to the base.
        /// </summary>
        public AdxClient(String pstrX3Folder, String pstrX3User, String pstrX3Passwd, String pstrX3lang, String pstrHostName, String pstrPort, Config pConfig)
            : base(pstrHostName, pstrPort, pConfig)
        {
            this._strX3Folder = pstrX3Folder;
            this._strX3User = pstrX3User;
            this._strX3Pwd = pstrX3Passwd;
            this._strX3Lang = pstrX3lang;

            init(pConfig);
        }

        /// <summary>
        /// Passes an OS user but no OS password to the base.
        /// </summary>
        public AdxClient(String pstrX3Folder, String pstrX3User, String pstrX3Passwd, String pstrX3lang, String pstrHostName, String pstrPort, String pstrUser, Config pConfig)
            : base(pstrHostName, pstrPort, pstrUser, pConfig)
        {
            this._strX3Folder = pstrX3Folder;
            this._strX3User = pstrX3User;
            this._strX3Pwd = pstrX3Passwd;
            this._strX3Lang = pstrX3lang;

            init(pConfig);
        }

        /// <summary>
        /// Passes both OS user and OS password to the base.
        /// </summary>
        public AdxClient(String pstrX3Folder, String pstrX3User, String pstrX3Passwd, String pstrX3lang, String pstrHostName, String pstrPort, String pstrUser, String pstrPwd, Config pConfig)
            : base(pstrHostName, pstrPort, pstrUser, pstrPwd, pConfig)
        {
            this._strX3Folder = pstrX3Folder;
            this._strX3User = pstrX3User;
            this._strX3Pwd = pstrX3Passwd;
            this._strX3Lang = pstrX3lang;

            init(pConfig);
        }

        public void setTimeout(int pnTimeOut)
        {
            // The session is closed and the client rebuilt, so the new client is created from the
            // updated config; the context is kept, and the next call that checks isServerConnected
            // opens a new session.
            _adxClient.deconnect();
            _adxConfig.setProperty("x3server.timeout.sequence", System.Convert.ToString(pnTimeOut));
            _adxConfig.setProperty("x3server.timeout.reply", System.Convert.ToString(pnTimeOut));

            _adxClient = new CAdonixClient(_traceur, _adxConfig);
        }
        public void setLongTimeout()
        {
            setTimeout(_nTimeoutLong);
        }
        public void setDefaultTimeout()
        {
            setTimeout(_nTimeoutDefault);
        }

        /// <summary>
        /// Demande une variable de contexte d'execution (variable Runtime Setting) a la connexion adxserv
        /// La  session n'etant pas connectee la fonction s'en charge.
        /// </summary>
        /// <param name="pstrSessionParamId">
        /// C'est le param_num de la variable de contexte d'execution qu'il faut remonter.
        /// </param>
        public String getInfoFromRuntimeSetting(String pstrSessionParamId)
        {
            String strRet;
            // When no session is open, connect runs first and its error text is returned in place
            // of a setting value.
            if (!isServerConnected())
            {
                strRet = this.connect();
                if (strRet != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxClient client connect failed :\n{0}\n{1}", this.toString(), strRet));
                    return strRet;
                }
            }

            // An empty string is returned when the kept connect reply carries no session settings.
            String strInfo = "";
            if (_adxConnectReply.hasSessionSettings())
            {
                strInfo = _adxConnectReply.getSessionSettingValue(pstrSessionParamId);
            }

            return strInfo;
        }

        /// <summary>
        /// Cette fonction peut-etre surcharger par les filles si besoin de prepare des params differents
        /// en fonction du programme X3 a executer
        /// </summary>
        protected virtual String lstPrepareRemotePGMCallParams(String pstrX3PGM, ArrayList plstX3Values)
        {
            // The base version returns null; subclasses override it to prepare parameters for a
            // specific X3 program.
            return null;
        }

        /// <summary>
        /// Execute en appel remote une fonction serveur 4gen
        /// </summary>
        public String sendCallRemote(String pstrX3PGM, ArrayList plstX3Values)
        {
            // Same call with the returned values discarded.
            ArrayList lstBackVars = null;
            return sendCallRemote(pstrX3PGM, plstX3Values, out lstBackVars);
        }

        /// <summary>
        /// Execute en appel remote une fonction serveur 4gen
        /// </summary>
        public String sendCallRemote(String pstrX3PGM, ArrayList plstX3Values, out ArrayList plstBackVars)
        {
            // The output list starts as a copy of the inputs, so values the program does not
            // return keep their sent value and the caller's list is left unchanged.
            plstBackVars = new ArrayList(plstX3Values.ToArray());

            if (!isServerConnected())
            {
                String strRet;
                strRet = this.connect();
                if (strRet != CST_RESPONSE_OK)
                {
                    _cfgContext.MODULETRACE.warning(String.Format("AdxClient client connect failed :\n{0}\n{1}", this.toString(), strRet));
                    return strRet;
                }
            }

            // Preparation des params
            _args = new CAdonixSpgmArgs(_traceur, null, pstrX3PGM, _adxClient.getRemoteProtocolNum());
            // Each String is declared with code 122 and sent as is, and each Int32 with code 46
            // and sent as its decimal text. A value of any other type adds nothing, so the server
            // receives fewer parameters than the list holds, and a null element throws
            // NullReferenceException from GetType.
            foreach (Object objValue in plstX3Values)
            {
                if (objValue.GetType() == typeof(String))
                {
                    _args.addOneParamDef(1, 1, 250, 122);
                    _args.addOneParamValue(122, (String)objValue);
                }
                else if (objValue.GetType() == typeof(System.Int32))
                {
                    _args.addOneParamDef(1, 1, 250, 46);
                    _args.addOneParamValue(46, System.Convert.ToString(objValue));
                }
            }

            // Execution de l'appel remote
            CAdonixReply lReply = this._adxClient.sendActionCallRemote(_args);

            // Verifier qu'il n'y a pas d'erreur du serveur middle
            if (!lReply.isOk())
            {
                String strMessage="";

                // Messages are appended until the text built so far contains " in the not loaded
                // resource ", and any later ones are dropped. For messages A, B (holding that
                // phrase) and C, the result is A and B, each followed by CRLF, then the reply
                // error text.
                for (int i = 0; i < lReply.getNbMessages(); i++)
                {
                    if (strMessage.IndexOf(" in the not loaded resource ") == -1)
                    {
                        strMessage += lReply.getCleanMess(i) + "\r\n";
                    }
                }
                return strMessage+ getCommReplyMessageError(lReply);
            }

            // Recuperation et verif de la reponse du PGM X3
            CAdonixSpgmResult lPGMRet = lReply.getSpgmResult();
            // A program-level error is only traced, and the caller gets the fixed code PGM_ERROR
            // after the error prefix instead of the server text.
            if (lPGMRet.hasErr())
            {
                _cfgContext.MODULETRACE.error("PGM error : " + lReply.toStringDescrFull());
                _cfgContext.MODULETRACE.error("PGM error : " + lPGMRet.toStringDescr());
                return (CommCST.CST_ERR_MESSAGE_PREFIX + "PGM_ERROR");
            }

            // Recuperation des variables de retour
            if (lPGMRet.hasReturnedParams())
            {
                // Each returned value is written at the index given by its parameter number, so
                // that number must lie within the input list's range or the ArrayList indexer
                // throws ArgumentOutOfRangeException. With inputs ["a", 5] and a return for
                // parameter 1, the output becomes ["a", returned text].
                for (int i = 0; i < lPGMRet.getNbParams(); i++)
                {
                    CStructParam lParam = (CStructParam)lPGMRet.getTblParam().get(i);
                    lParam.getResu().getValue();
                    String lstrValue = lParam.getValue();
                    
                    plstBackVars[lParam.getParamNum()] = lstrValue;
                }
            }

            return CST_RESPONSE_OK;
        }

        public override String toString()
        {
            // Passwords are shown as ***, and the hash code tells apart instances that have the
            // same settings.
            return String.Format("AdxClient[@hostname='{0}'][@port='{1}'][@user='{2}'][@pwd='{3}'][@x3folder='{4}'][@x3user='{5}'][@x3pwd='{6}'][@x3lang='{7}'][@ctx='{8}'] - {9}"
                , getHostName(), getPort(), getUser(), "***"
                , getX3Folder(), getX3User(), "***", getX3Lang()
                , _cfgContext.CONFIGNAME, GetHashCode()
            );
        }

        public override String connect()
        {
            try
            {
                // When a session is already open, CST_RESPONSE_OK is returned without a new
                // handshake and _adxConnectReply keeps the earlier reply.
                if (!isServerConnected())
                {
                    // The connect call receives a new reply object and its result replaces it, so
                    // _adxConnectReply holds the reply of this attempt, even when the attempt
                    // fails.
                    _adxConnectReply = new CAdonixReply(_traceur, 1, 1);
                    _adxConnectReply = _adxClient.connect(_adxContext, _adxConnectReply);
                    if (!_adxConnectReply.isOk())
                    {
                        String strMessage="";
                        
                        // Same filtering as in sendCallRemote, but here the reply error text comes
                        // first and the messages follow.
                        for (int i = 0; i < _adxConnectReply.getNbMessages(); i++)
                        {
                            if (strMessage.IndexOf(" in the not loaded resource ") == -1)
                            {
                                strMessage += _adxConnectReply.getCleanMess(i) + "\r\n";
                            }
                        }                        
                        return getCommReplyMessageError(_adxConnectReply) + "\r\n" + strMessage + "\r\n";
                    }

                    // Debug stack trace to see where connection are opened ...
                    if (Config.GDEBUG == true)
                    {
                        System.Diagnostics.StackTrace lstack = new System.Diagnostics.StackTrace();
                        Config.GLOBALTRACE.debug("adxcli open - " + this.toString());
                        for (int i = 0; i < lstack.FrameCount; i++)
                        {
                            Config.GLOBALTRACE.debug(lstack.GetFrame(i).GetMethod().Name);
                        }
                    }
                    
                }
                return CST_RESPONSE_OK;
            }
            catch (Exception e)
            {
                // Any exception, including one raised by the debug tracing, is logged and its
                // message is returned in place of CST_RESPONSE_OK.
                _cfgContext.MODULETRACE.error(e);
                return e.Message;
            }
        }

        public override String deconnect()
        {
            // A client with no open session counts as success; only a failed server disconnect
            // produces an error text.
            if (isServerConnected())
            {
                CCommReply  lDepReply = _adxClient.deconnect();
                if (!lDepReply.isOk())
                {
                    return getCommReplyMessageError(lDepReply);
                }
            }
            return CST_RESPONSE_OK;
        }

        /// <summary>
        /// Indique si la session est valide
        /// </summary>
        public override bool isServerConnected()
        {
            // The connection state comes only from the current CAdonixClient, so replacing the
            // client in setTimeout or init changes the answer.
            return this._adxClient.isServerConnected();
        }

        public override bool reload()
        {
            _cfgContext.MODULETRACE.debug(String.Format("Reload launched {0}", this.toString()));
            // base.init runs before this.init, which reads host, port and user through the base
            // getters to rebuild the context; the old client is disconnected inside init, and true
            // is returned in every case.
            base.init(_cfgContext);
            this.init(this._cfgContext);
            return true;
        }
    }
}
