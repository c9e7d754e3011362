/*
 * Queries an adxwhat service for named server values, such as ADXDIR and processor architecture
 * settings, using the host, port and OS credentials held by AdxServeur. init builds the adxwhat
 * config from the base trace and connection settings with short timeouts, then creates the client.
 * There is no separate handshake: connect asks for ADXDIR and two architecture values, and the
 * session counts as open when the ADXDIR answer lacks the error prefix, at which point PlateForm
 * is set. AskWhat connects on demand and stores successful answers in a cache shared by every
 * instance. deconnect ends and recreates the client, then defers to the base.
 */
using System;

using System.Collections;

using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Configuration;

using com.adonix.x3.comm.client.adxwhat;
using com.adonix.x3.comm.util;

namespace BeldeLix.Console.Comm.Client
{
    public class AdxdWhat : AdxServeur, IDisposable
    {
        /// <summary>
        /// Empty until a connect gets an ADXDIR answer without the error prefix; after that,
        /// AskWhat answers ADXDIR from this field without a server call.
        /// </summary>
        private String _strAdxDir = "";
        public String AdxDir
        {
            get { return _strAdxDir; }
        }

        protected CAdxwhatConfig _adxdWhatConfig;
        protected CAdxwhatClient _adxdWhatClient;
        /// <summary>
        /// The only input to isServerConnected; connect sets it around its own queries and leaves
        /// it set only on success.
        /// </summary>
        protected Boolean _adxdWhatConnected;

        private readonly String __strTracesChannel = "ADXDWHAT";
        protected override String _strTracesChannel
        {
            get
            {
                return  __strTracesChannel;
            }
        }

        protected void init(Config pConfig)
        {
            // _cfgContext is assigned first because toString, used in the debug line, reads its
            // CONFIGNAME.
            this._cfgContext = pConfig;
            if (Config.GDEBUG == true)
            {
                this._cfgContext.MODULETRACE.debug("Init AdxdWhat Classes ..." + toString());
            }

            _adxdWhatConfig = new CAdxwhatConfig(_traceur);

            // Tracing follows the base trace state and level, under this class's channel name.
            _adxdWhatConfig.setTraceOn((_bTracesState == true) ? "on" : "off");
            _adxdWhatConfig.setTraceLevel(System.Convert.ToString(_nTracesLevel));
            _adxdWhatConfig.setTraceName(_strTracesChannel);

            _adxdWhatConfig.setHost(getHostName());
            _adxdWhatConfig.setPort(getPort());
            _adxdWhatConfig.setOsUser(getUser());
            _adxdWhatConfig.setOsPass(getPwd());

            // Both timeouts use the short value, unlike AdxClient, which starts at the default
            // one.
            _adxdWhatConfig.setTimeOutSequence(_nTimeoutShort);
            _adxdWhatConfig.setTimeOutReply(_nTimeoutShort);

            // A client left by an earlier init is ended before it is replaced, because reload
            // calls init again.
            if (_adxdWhatClient != null)
            {
                _adxdWhatClient.end();
            }

            _adxdWhatClient = new CAdxwhatClient(_traceur, _adxdWhatConfig);
        }

        public AdxdWhat(String pstrHostName, String pstrPort, String pstrUser, String pstrPwd, Config pConfig) : 
            base(pstrHostName, pstrPort, pstrUser, pstrPwd, pConfig)
        {
            init(pConfig);
        }

        /// <summary>
        /// Static, so every instance shares it; entries are only added, never removed.
        /// </summary>
        private static Hashtable _lstWhatAskCache = new Hashtable();

        public String AskWhat(String pstrVar)
        {
            // A null name throws ArgumentNullException before any tracing or lookup.
            if (pstrVar == null)
            {
                throw new ArgumentNullException();
            }
            if (Config.GDEBUG == true)
            {
                _cfgContext.MODULETRACE.debug("AskWhat for " + pstrVar + " - " + toString());
            }

            // ADXDIR is answered locally once a connect has stored a non-empty value.
            if (pstrVar == CommCST.CST_ADXDIR && AdxDir != "")
            {
                return AdxDir;
            }

            // Look in cache ...
            String strCacheKey =
                _cfgContext.CONFIGNAME + "_" +
                getHostName() + "_" +
                getPort() + "_" +
                getUser() + "_" +
                getPwd() + "_" +
                pstrVar;
            // The cache is read only while connected. A disconnected instance first runs connect,
            // which itself calls AskWhat, before the cache is used; the ADXDIR answer that connect
            // checks always comes from the server, so a server that stopped is seen as stopped.
            if (isServerConnected() && pstrVar != CommCST.CST_ADXDIR && _lstWhatAskCache.ContainsKey(strCacheKey))
            {
                // The key joins config name, host, port, user, password and variable name with
                // underscores, so instances with the same settings share answers.
                return (String)_lstWhatAskCache[strCacheKey];
            }

            // Reached only when the cache missed or was skipped; connect sets the flag itself, so
            // AskWhat calls made from connect skip this step and do not recurse.
            if (!isServerConnected())
            {
                String strRet;
                strRet = this.connect();
                if (strRet != CST_RESPONSE_OK)
                {
                    return strRet;
                }
            }

            CCommReply lReply = null;
            try
            {
                // The network monitor is shown with host, port and user before each server query.
                ServeurProvider.Console.NetMonitor.showMonitor(String.Format("{0} ({1}) - {2}", getHostName(), getPort(), getUser()));

                lReply = _adxdWhatClient.askAdxWhat(pstrVar);

                if (lReply.isOk())
                {
                    String stRet = lReply.getStrValue();
                    _cfgContext.MODULETRACE.debug("AskWhat for \"" + pstrVar + "\" = \"" + stRet + "\" - " + toString());

                    // Only successful answers are cached, so an error reply is asked again next
                    // time. Hashtable.Add throws on a duplicate key and that exception is ignored,
                    // so a key stored in between by another call keeps its first value.
                    if (!_lstWhatAskCache.ContainsKey(strCacheKey))
                    {
                        try
                        {
                            _lstWhatAskCache.Add(strCacheKey, stRet);
                        }
                        catch (Exception) { }
                    }

                    return stRet;
                }
                // A failed reply returns its error text; an exception instead returns
                // ERR_COMM_FAILURE after tracing.
                return getCommReplyMessageError(lReply);
            }
            catch (Exception e)
            {
                _cfgContext.MODULETRACE.error("AdxdWhat invoke error ! " + this.toString());
                _cfgContext.MODULETRACE.error(e);
                return CommCST.ERR_COMM_FAILURE;
            }
        }

        public override bool reload()
        {
            if (Config.GDEBUG == true)
            {
                _cfgContext.MODULETRACE.debug(String.Format("Reload launched {0}", this.toString()));
            }
            // base.init runs before this.init, which rebuilds the config and client from the base
            // settings; true is returned in every case.
            base.init(_cfgContext);
            this.init(_cfgContext);
            return true;
        }

        /// <summary>
        /// Ouvre la session adxwhat
        /// </summary>
        public override String connect()
        {
            if (!isServerConnected())
            {
                if (Config.GDEBUG == true)
                {
                    _cfgContext.MODULETRACE.debug(String.Format("Connect launched {0}", this.toString()));
                }

                // The flag is set during the three queries so that AskWhat does not call connect
                // again, then cleared until ADXDIR is known to be valid.
                _adxdWhatConnected = true;
                String stRet = this.AskWhat(CommCST.CST_ADXDIR);
                String stArch = this.AskWhat(ConfigCST.CST_WIN32_PROC_ARCH);
                String stArchw6432 = this.AskWhat(ConfigCST.CST_WIN32_PROCWOW6432_ARCH);
                _adxdWhatConnected = false;

                // An error answer leaves AdxDir empty, so a later AskWhat for ADXDIR goes back to
                // the server.
                _strAdxDir = stRet.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX) ? "" : stRet;

                if (!stRet.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX))
                {
                    // A leading slash gives Unix. Otherwise, an architecture equal to
                    // CST_WIN32_X86 gives Win64 when the WOW6432 answer is non-empty and Win32
                    // when it is null or empty, and any other architecture text, including an
                    // error text, gives Win64.
                    if (stRet.StartsWith("/"))
                    {
                        PlateForm = ConfigCST.CST_UNIX;
                    }
                    else
                    {
                        if (stArch == ConfigCST.CST_WIN32_X86)
                        {
                            if (stArchw6432 != null && stArchw6432 != "")
                            {
                                PlateForm = ConfigCST.CST_WIN64;
                            }
                            else
                            {
                                PlateForm = ConfigCST.CST_WIN32;
                            }
                        }
                        else
                        {
                            PlateForm = ConfigCST.CST_WIN64;
                        }
                    }

                    this._adxdWhatConnected = true;
                    _cfgContext.MODULETRACE.debug(String.Format("AdxdWhat connect ok ! - {2},{1} - {0}", this.toString(), stRet, this.PlateForm));
                    return CST_RESPONSE_OK;
                }

                _cfgContext.MODULETRACE.debug(String.Format("AdxdWhat connect failed ! - {1} - {0}", this.toString(), stRet));
                return stRet;
            }
            return CST_RESPONSE_OK;
        }

        /// <summary>
        /// Indique si la session est valide
        /// </summary>
        public override bool isServerConnected()
        {
            // Reflects only the flag; no request reaches the server.
            return (this._adxdWhatConnected == true && true == true);
        }

        /// <summary>
        /// Close connection to server
        /// </summary>
        public override String deconnect()
        {
            // Both branches end the current client, build a new one from the same config and
            // return the result of the base deconnect; only the connected branch logs the end and
            // clears the flag.
            if (isServerConnected())
            {
                _cfgContext.MODULETRACE.debug(String.Format("AdxdWhat session ended ! - {0}", this.toString()));
                _adxdWhatClient.end();
                _adxdWhatConnected = false;
                _adxdWhatClient = new CAdxwhatClient(_traceur, _adxdWhatConfig);
                return base.deconnect();
            }
            if (Config.GDEBUG == true)
            {
                Config.GLOBALTRACE.debug("adxdwhat non ouvert ????");
            }
            _adxdWhatClient.end();
            _adxdWhatClient = new CAdxwhatClient(_traceur, _adxdWhatConfig);
            return base.deconnect();
        }

        public override String toString()
        {
            // Passwords are masked, and the hash code tells apart instances that have the same
            // settings.
            return String.Format("AdxdWhat[@hostname='{0}'][@port='{1}'][@user='{2}'][@pwd='{3}'][@ctx='{4}'] - {5}"
                , getHostName(), getPort(), getUser(), "***"
                , _cfgContext.CONFIGNAME, GetHashCode()
            );
        }
    }
}
