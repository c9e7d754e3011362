/*
 * Wraps a server connection with settings read from configuration and with its own trace channel.
 * On construction, and again on reload, init resolves the protocol, three timeouts and the trace
 * host, port, level and on/off state, each looked up first in the context Config, then in the
 * global Config, then taken from a CommCST default. The resolved trace settings then build a
 * CTraceCli and open one channel on it, which deconnect later closes and destroys. connect,
 * isServerConnected and deconnect are virtual hooks that return fixed results here, and PlateForm,
 * close and Dispose go through them. Passwords passed to setPwd are stored in their prefixed
 * encrypted form.
 */
using System;
using com.adonix.tracecli;
using com.adonix.x3.comm.util;
using com.adonix.util.reply;
using com.adonix.util.encoder;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources;

namespace BeldeLix.Console.Comm.Client
{
	public class AdxServeur : Serveur, BeldeLix.Console.Resources.IReloadable, System.IDisposable
	{
		/// <summary>
		/// connect and deconnect return this on success. PlateForm and close compare results
		/// against it by string value, so any other text is treated as an error message.
		/// </summary>
		public static readonly string CST_RESPONSE_OK = "OK";
		public static readonly string CST_RESPONSE_NOK = "NOK";
		public static readonly string ENCODING_UTF_8 = "UTF-8";
		public static readonly string ENCODING_ISO_8859_1 = "ISO-8859-1";
		/// <summary>
		/// Rebuilt by every call to init, including the one made by reload.
		/// </summary>
		protected CTraceCli _traceur = null;
		/// <summary>
		/// Channel opened on _traceur, named by _strTracesChannel and set to _nTracesLevel.
		/// </summary>
		protected ITracer _iTracer = null;
		protected string _strProtocol;
		/// <summary>
		/// The short and default timeouts fall back to CST_DEFAULT_COMM_TIMEOUT, and the long
		/// timeout falls back to CST_DEFAULT_COMM_LONG_TIMEOUT.
		/// </summary>
		protected int _nTimeoutShort;
		protected int _nTimeoutLong;
		protected int _nTimeoutDefault;
		protected string _strTracesHost;
		protected int _nTracesPort;
		protected int _nTracesLevel;
		protected bool _bTracesState;
		private readonly string __strTracesChannel = "ADXSERVER";
		/// <summary>
		/// Subclasses can override this to rename the channel. init reads it from within the base
		/// constructor, so an override runs before the derived constructor body has executed.
		/// </summary>
		protected virtual string _strTracesChannel
		{
			get
			{
				return __strTracesChannel;
			}
		}

		/// <summary>
		/// Setting this changes only the field. The CTraceCli built by init keeps the bool it was
		/// given, and the next reload overwrites the field from configuration.
		/// </summary>
		public bool TraceState
		{
			get
			{
				return _bTracesState;
			}
			set
			{
				_bTracesState = value;
			}
		}

		/// <summary>
		/// Resolves each parameter independently, so one bad value does not affect the others. Each
		/// Config builds its own key through getModuleParameter, so the context and global lookups
		/// may use different key strings for the same constant. Error messages always name the
		/// context key, even when the global value was the one at fault.
		/// </summary>
		protected void init(Config pConfig)
		{
			_cfgContext = pConfig;
			Config lConfGlob = Config.getConfig();
			// The protocol is taken verbatim from whichever source has it, with no validation.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_PROTOCOL_KEY)))
			{
				_strProtocol = _cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_PROTOCOL_KEY));
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_PROTOCOL_KEY)))
			{
				_strProtocol = lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_PROTOCOL_KEY));
			}
			else
			{
				// The fallback message is logged only in debug mode, whereas a parse failure below
				// is logged in every mode.
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_PROTOCOL_KEY)));
				}

				_strProtocol = CommCST.CST_DEFAULT_COMM_PROTOCOL;
			}

			// If the context holds a value that does not parse, for example "abc", Convert.ToInt32
			// throws and the default is used directly. The global Config is not consulted in that
			// case; it is only reached when the context lacks the key altogether.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)))
			{
				try
				{
					_nTimeoutShort = System.Convert.ToInt32(_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)));
					_nTimeoutShort = CommCST.CST_DEFAULT_COMM_TIMEOUT;
				}
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)))
			{
				try
				{
					_nTimeoutShort = System.Convert.ToInt32(lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)));
				}
				catch (Exception lex)
				{
					// Logs the global value that failed but the key name built from the context
					// Config.
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)));
					_nTimeoutShort = CommCST.CST_DEFAULT_COMM_TIMEOUT;
				}
			}
			else
			{
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_SHORT_KEY)));
				}

				_nTimeoutShort = CommCST.CST_DEFAULT_COMM_TIMEOUT;
			}

			// Same three-level lookup as the short timeout, but with the long-timeout default.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)))
			{
				try
				{
					_nTimeoutLong = System.Convert.ToInt32(_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)));
					_nTimeoutLong = CommCST.CST_DEFAULT_COMM_LONG_TIMEOUT;
				}
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)))
			{
				try
				{
					_nTimeoutLong = System.Convert.ToInt32(lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)));
					_nTimeoutLong = CommCST.CST_DEFAULT_COMM_LONG_TIMEOUT;
				}
			}
			else
			{
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_LONG_KEY)));
				}

				_nTimeoutLong = CommCST.CST_DEFAULT_COMM_LONG_TIMEOUT;
			}

			// Shares CST_DEFAULT_COMM_TIMEOUT with the short timeout, so both end up equal when
			// neither is configured.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)))
			{
				try
				{
					_nTimeoutDefault = System.Convert.ToInt32(_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)));
					_nTimeoutDefault = CommCST.CST_DEFAULT_COMM_TIMEOUT;
				}
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)))
			{
				try
				{
					_nTimeoutDefault = System.Convert.ToInt32(lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)));
					_nTimeoutDefault = CommCST.CST_DEFAULT_COMM_TIMEOUT;
				}
			}
			else
			{
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY)));
				}

				_nTimeoutDefault = CommCST.CST_DEFAULT_COMM_TIMEOUT;
			}

			// The trace host is copied as given, with no parsing step and so no error path.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_HOST_KEY)))
			{
				_strTracesHost = _cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_HOST_KEY));
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_HOST_KEY)))
			{
				_strTracesHost = lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_HOST_KEY));
			}
			else
			{
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_HOST_KEY)));
				}

				_strTracesHost = CommCST.CST_DEFAULT_COMM_TRACES_HOST;
			}

			// Convert.ToInt32 also throws OverflowException for a value outside the int range,
			// such as "99999999999". The general catch turns that into the default port as well.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)))
			{
				try
				{
					_nTracesPort = System.Convert.ToInt32(_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)));
					_nTracesPort = CommCST.CST_DEFAULT_COMM_TRACES_PORT;
				}
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)))
			{
				try
				{
					_nTracesPort = System.Convert.ToInt32(lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)));
					_nTracesPort = CommCST.CST_DEFAULT_COMM_TRACES_PORT;
				}
			}
			else
			{
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_PORT_KEY)));
				}

				_nTracesPort = CommCST.CST_DEFAULT_COMM_TRACES_PORT;
			}

			// The trace level is handed to newChanel at the end of init.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)))
			{
				try
				{
					_nTracesLevel = System.Convert.ToInt32(_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					_cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)));
					_nTracesLevel = CommCST.CST_DEFAULT_COMM_TRACES_LEVEL;
				}
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)))
			{
				try
				{
					_nTracesLevel = System.Convert.ToInt32(lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)));
				}
				catch (Exception lex)
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)),
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)));
					pConfig.MODULETRACE.error(lex);
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)));
					_nTracesLevel = CommCST.CST_DEFAULT_COMM_TRACES_LEVEL;
				}
			}
			else
			{
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_LEVEL_KEY)));
				}

				_nTracesLevel = CommCST.CST_DEFAULT_COMM_TRACES_LEVEL;
			}

			// Matching is case-insensitive: "TRUE" or "On" gives true, "off" or "False" gives
			// false. Anything else, such as "yes", is logged as an error and replaced by the
			// default state.
			if (_cfgContext.containsKey(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY)))
			{
				string lstrTmp = _cfgContext.getValue(_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY));
				if (string.Compare(lstrTmp, "on", true) == 0 || string.Compare(lstrTmp, "true", true) == 0)
				{
					_bTracesState = true;
				}
				else if (string.Compare(lstrTmp, "off", true) == 0 || string.Compare(lstrTmp, "false", true) == 0)
				{
					_bTracesState = false;
				}
				else
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					lstrTmp,
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY)));
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY)));
					_bTracesState = CommCST.CST_DEFAULT_COMM_TRACES_STATES;
				}
			}
			else if (lConfGlob.containsKey(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY)))
			{
				// A null value compares unequal to all four words without throwing, so it also
				// lands in the error branch.
				string lstrTmp = lConfGlob.getValue(lConfGlob.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY));
				if (string.Compare(lstrTmp, "on", true) == 0 || string.Compare(lstrTmp, "true", true) == 0)
				{
					_bTracesState = true;
				}
				else if (string.Compare(lstrTmp, "off", true) == 0 || string.Compare(lstrTmp, "false", true) == 0)
				{
					_bTracesState = false;
				}
				else
				{
					pConfig.MODULETRACE.error(string.Format("Wrong parameter value {0} format for parameter {1}",
					lstrTmp,
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY)));
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY)));
					_bTracesState = CommCST.CST_DEFAULT_COMM_TRACES_STATES;
				}
			}
			else
			{
				if (Config.GDEBUG)
				{
					pConfig.MODULETRACE.debug(string.Format("Using default parameter value for parameter {0}",
					_cfgContext.getModuleParameter(ConfigCST.CST_MODULE_COMM_TRACES_STATE_KEY)));
				}

				_bTracesState = CommCST.CST_DEFAULT_COMM_TRACES_STATES;
			}

			// Must run after every setting above is resolved, because the tracer and its channel
			// are built from them. A reload therefore yields a fresh tracer reflecting the new
			// values.
			_traceur = new CTraceCli(pConfig.CONFIGNAME, _bTracesState, _strTracesHost, _nTracesPort);
			_iTracer = _traceur.newChanel(_strTracesChannel, _nTracesLevel);
		}

		/// <summary>
		/// All three constructors hand their connection arguments to the base class, then run init
		/// on the same Config.
		/// </summary>
		public AdxServeur(string pstrHostName, string pstrPort, Config pConfig) : base(pstrHostName, pstrPort, pConfig)
		{
			init(pConfig);
		}

		public AdxServeur(string pstrHostName, string pstrPort, string pstrUser, Config pConfig) : base(pstrHostName, pstrPort, pstrUser, pConfig)
		{
			init(pConfig);
		}

		public AdxServeur(string pstrHostName, string pstrPort, string pstrUser, string pstrPwd, Config pConfig) : base(pstrHostName, pstrPort, pstrUser, pstrPwd, pConfig)
		{
			init(pConfig);
		}

		/// <summary>
		/// Turns a failed reply into a prefixed error code. A non-blank why-string wins outright,
		/// and a blank one gives "UNKNOW". Otherwise the message text is used: the whole text when
		/// it has no '|', else its second '|' field. For example, "X|CANT_OPEN|Unknown=host" yields
		/// the prefix plus "CANT_OPEN_SERVER".
		/// </summary>
		protected virtual string getCommReplyMessageError(CCommReply pCommReply)
		{
			if (pCommReply == null)
			{
				throw new System.ArgumentNullException();
			}

			// Logs the full reply description at debug level before any branch returns.
			_cfgContext.MODULETRACE.debug((String) (((CReply) pCommReply).toStringDescr()));
			if (pCommReply.getWhyString() != null)
			{
				string lstrTmp = pCommReply.getWhyString();
				if (lstrTmp.Trim() != "")
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + pCommReply.getWhyString();
				}
				else
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + "UNKNOW";
				}
			}

			// With more than one message the entry fetched by getMess(1) is used; otherwise the
			// first message is used.
			int lnNbMess = ((CReply) pCommReply).getMessages().getNbMessages();
			string lstrMessage = null;
			if (lnNbMess > 1)
			{
				lstrMessage = ((CReply) pCommReply).getMessages().getMess(1).Trim();
			}
			else
			{
				lstrMessage = ((CReply) pCommReply).getMessages().getFirstMessage().getMess().Trim();
			}

			// A '|' guarantees that Split returns at least two parts, so lstrArr[1] exists.
			if (lstrMessage.IndexOf("|") > -1)
			{
				string[] lstrArr = lstrMessage.Split(new char[]{'|'});
				if (lstrArr[1].Trim() == "CANT_OPEN")
				{
					string[] lstrArrTmp = lstrArr[2].Split(new char[]{'='});
					// Compares only the text before the first '=' in the third field, trimmed and
					// upper-cased. So "Can't open socket=..." maps to the "_SOCKET" suffix.
					switch (lstrArrTmp[0].Trim().ToUpper())
					{
						case "UNKNOWN":
							return CommCST.CST_ERR_MESSAGE_PREFIX + lstrArr[1].Trim() + "_SERVER";
						case "CAN'T OPEN SOCKET":
							return CommCST.CST_ERR_MESSAGE_PREFIX + lstrArr[1].Trim() + "_SOCKET";
						default:
							return CommCST.CST_ERR_MESSAGE_PREFIX + lstrArr[1].Trim();
					}
				}
				else
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + lstrArr[1].Trim();
				}
			}
			else
			{
				return CommCST.CST_ERR_MESSAGE_PREFIX + lstrMessage;
			}
		}

		/// <summary>
		/// Encrypts before the base class stores the password. A value already carrying the
		/// "CRYPT:" prefix passes through unchanged, so calling setPwd again does not encrypt
		/// twice.
		/// </summary>
		public override void setPwd(string pstrPwd)
		{
			base.setPwd(cryptPasswd(pstrPwd));
		}

		/// <summary>
		/// Null is returned as null. Plain text is encrypted into the prefixed form, and text
		/// already starting with "CRYPT:" is returned as is.
		/// </summary>
		public static string cryptPasswd(string pstrPassword)
		{
			string lstrTmp = pstrPassword;
			if (pstrPassword != null && !pstrPassword.StartsWith("CRYPT:"))
			{
				lstrTmp = CCrypton.X3CryptPrefixedString(pstrPassword);
			}

			return lstrTmp;
		}

		/// <summary>
		/// Reverses cryptPasswd. Only "CRYPT:"-prefixed text is decrypted; null and plain text come
		/// back unchanged.
		/// </summary>
		public static string decryptPasswd(string pstrPassword)
		{
			string lstrTmp = pstrPassword;
			if (pstrPassword != null && pstrPassword.StartsWith("CRYPT:"))
			{
				lstrTmp = CCrypton.X3DecryptPrefixedString(pstrPassword);
			}

			return lstrTmp;
		}

		/// <summary>
		/// The getter connects on demand before delegating. If connect fails, its error text is
		/// returned in place of the platform value, so callers must be ready to receive a message
		/// here.
		/// </summary>
		public override string PlateForm
		{
			get
			{
				// isServerConnected returns true in this class, so this branch is reached only
				// when a subclass overrides it.
				if (!isServerConnected())
				{
					string lstrTmp = this.connect();
					if (lstrTmp != CST_RESPONSE_OK)
					{
						this._cfgContext.MODULETRACE.warning(string.Format("Client connect failed :\n{0}\n{1}",
						this.toString(), lstrTmp));
						return lstrTmp;
					}
				}

				return base.PlateForm;
			}

			set
			{
				base.PlateForm = value;
			}
		}

		/// <summary>
		/// In debug mode, logs this server and the method name of every stack frame, recording
		/// which call path opened the connection. It returns CST_RESPONSE_OK in every case.
		/// </summary>
		public virtual string connect()
		{
			if (Config.GDEBUG)
			{
				System.Diagnostics.StackTrace lUtil = new System.Diagnostics.StackTrace();
				Config.GLOBALTRACE.debug("adxserveur open - " + this.toString());
				for (int c = 0; c < lUtil.FrameCount; c++)
				{
					Config.GLOBALTRACE.debug(lUtil.GetFrame(c).GetMethod().Name);
				}
			}

			return CST_RESPONSE_OK;
		}

		/// <summary>
		/// Here disconnecting only tears down the trace channels: they are closed first, then
		/// destroyed.
		/// </summary>
		public virtual string deconnect()
		{
			_traceur.closeAllChanels();
			_traceur.destroyAllChanels();
			return CST_RESPONSE_OK;
		}

		/// <summary>
		/// Calls deconnect only when isServerConnected reports a connection. A failure is logged
		/// rather than thrown, so close and Dispose never raise on a failed deconnect.
		/// </summary>
		public virtual void close()
		{
			if (isServerConnected())
			{
				string lstrTmp = deconnect();
				if (lstrTmp != CST_RESPONSE_OK)
				{
					this._cfgContext.MODULETRACE.error(string.Format("Client deconnect failed :\n{0}\n{1}",
					this.toString(), lstrTmp));
				}

				// The debug close message is written only on the connected path.
				if (Config.GDEBUG)
				{
					Config.GLOBALTRACE.debug("adxserveur close - " + this.toString());
				}
			}
		}

		/// <summary>
		/// Because this returns true, close always calls deconnect and PlateForm never calls
		/// connect, unless a subclass overrides it.
		/// </summary>
		public virtual bool isServerConnected()
		{
			return true;
		}

		/// <summary>
		/// Re-runs init on the Config kept from construction, so all settings and the tracer are
		/// rebuilt. It reports true in every case.
		/// </summary>
		public virtual bool reload()
		{
			_cfgContext.MODULETRACE.debug(string.Format("Reload launched {0}",
			this.toString()));
			init(_cfgContext);
			return true;
		}

		/// <summary>
		/// Returns false in this class.
		/// </summary>
		public virtual bool hasChanged()
		{
			return false;
		}

		/// <summary>
		/// Delegates to close, so disposing an instance tears down its trace channels through
		/// deconnect.
		/// </summary>
		public virtual void Dispose()
		{
			close();
		}
	}
}
