namespace BeldeLix.Console.Comm.Client
{

	using System;
	using System.Threading;

	using BeldeLix.Console.Resources;
	using BeldeLix.Console.Resources.Configuration;

#pragma warning disable

	using com.adonix.tracecli;
	using com.adonix.x3.comm.client.sadfsq;
	using com.adonix.x3.comm.util;

#pragma warning restore

	/// <summary>
	/// SDK Sadfsq client module wrapper
	/// </summary>
	public class SadFsq : AdxServeur, IReloadable, System.IDisposable
	{

		#region members

		/// <summary>
		/// SAdFSQ config object
		/// </summary>
		protected CSadfsqConfig _sadfsqConfig;

		/// <summary>
		/// current SAdFSQ client object
		/// </summary>
		protected CSadfsqClient _sadfsqClient;

		/// <summary>
		/// connection state flag
		/// </summary>
		protected bool _sadfsqConnected;

		/// <summary>
		/// CodePage
		/// </summary>
		protected string _strDosCodepage = "CP850";

		/// <summary>
		/// x86 or x64
		/// </summary>
		private bool _is64Bits;

		/// <summary>
		/// Wow6432
		/// </summary>
		private bool _isWOW6432;

		/// <summary>
		/// Adx tmp dir
		/// </summary>
		private string _strAdxDirTmp;

		/// <summary>
		/// Adx dir
		/// </summary>
		private string _strAdxDir;

		#endregion

		#region members pools for static access

		/// <summary>
		/// SAdFSQ pool for client objects
		/// </summary>
		private static System.Collections.Hashtable _lstSadfsqClient = new System.Collections.Hashtable();

		/// <summary>
		/// cache list for the codepage information
		/// </summary>
		private static System.Collections.Hashtable _lstModeConCache = new System.Collections.Hashtable();

		#endregion

		#region protect static members

		/// <summary>
		/// protocol number
		/// </summary>
		protected virtual int ProtocolNum
		{
			// Subclasses override this to speak another protocol; the value goes into the client
			// config and into the pool key, so each protocol gets its own pooled clients.
			get
			{
				return 150066;
			}
		}

		/// <summary>
		/// client pool key
		/// </summary>
		protected virtual string PoolKey
		{
			get
			{
				// Connections are shared only when config name, host, port, user, password and
				// protocol all match. All but the password are trimmed and lower-cased, so a config
				// "Main", host "Srv01" and port "1818" give a key starting "main_srv01_1818_".
				return (_cfgContext.CONFIGNAME + "_" + getHostName() + "_" + getPort() + "_" + getUser() + "_").Trim().ToLower() + getPwd() + "_" + ProtocolNum;
			}
		}

		#endregion

		#region trace

		/// <summary>
		/// name of the channel trace of this object
		/// </summary>
		private readonly string __strTracesChannel = "SADFSQ";

		/// <summary>
		/// trace channel property
		/// </summary>
		protected override string _strTracesChannel
		{
			get
			{
				return __strTracesChannel;
			}
		}

		#endregion

		#region constructors

		/// <summary>
		/// default initialisation 
		/// </summary>
		/// <param name="pConfig"> initial context </param>
		protected virtual void init(Config pConfig)
		{
			// The config context has to be set before the trace call and before PoolKey is read,
			// because both use it.
			_cfgContext = pConfig;

			if (Config.GDEBUG)
			{
				_cfgContext.MODULETRACE.debug("Init Sadfsq Classes ..." + toString());
			}

			// The settings below come from the base server object, so the base constructor must
			// have run first; every constructor and reload call this only afterwards.
			_sadfsqConfig = new CSadfsqConfig(_traceur);

			// trace flag
			string strTraceOn = _bTracesState ? "on" : "off";
			_sadfsqConfig.setTraceOn(strTraceOn);

			// trace level
			_sadfsqConfig.setTraceLevel(Convert.ToString(_nTracesLevel));

			// trace channel
			_sadfsqConfig.setTraceName(_strTracesChannel);

			_sadfsqConfig.setHost(getHostName());

			_sadfsqConfig.setPort(getPort());

			_sadfsqConfig.setOsUser(getUser());

			_sadfsqConfig.setOsPass(getPwd());

			_sadfsqConfig.setConfigProtocolNum(ProtocolNum);

			_sadfsqConfig.setRemoteProtocolNum(ProtocolNum.ToString());

			_sadfsqConfig.setTimeOutSequence(_nTimeoutDefault);

			_sadfsqConfig.setTimeOutReply(_nTimeoutDefault);

			// 4096 bytes matches setBufferSizeStd; the short and long variants change this config
			// only.
			_sadfsqConfig.setBufferSize(4096);

			string cpoolKey = PoolKey;

			// A client already exists only on a re-init, for example from reload. The old client
			// is shut down and replaced by one built from the fresh config.
			if (_sadfsqClient != null)
			{
				lock (_sadfsqClient)
				{
					_sadfsqClient.end();

					_sadfsqClient.deconnect();
				}

				_sadfsqClient.end();

				_sadfsqClient.deconnect();

				_sadfsqClient = new CSadfsqClient(_traceur, _sadfsqConfig);

				// Only foreground threads write to the shared pool; a background thread keeps its
				// new client to itself.
				if (! Thread.CurrentThread.IsBackground)
				{
					_lstSadfsqClient[cpoolKey] = _sadfsqClient;
					return;
				}

				_cfgContext.MODULETRACE.debug("Init Sadfsq Classes ..." + toString());
				return;
			}

			// On first init, background threads never take or fill the pool, so their requests do
			// not queue behind the shared client's lock.
			if (Thread.CurrentThread.IsBackground)
			{
				_sadfsqClient = new CSadfsqClient(_traceur, _sadfsqConfig);
				return;
			}

			// Reuse a pooled client for the same key so foreground instances share one connection.
			if (_lstSadfsqClient.ContainsKey(cpoolKey))
			{
				_sadfsqClient = (CSadfsqClient) _lstSadfsqClient[cpoolKey];

				// The pooled client may have been left on the long timeout by another instance.
				// setDefaultTimeout rebuilds it and puts the rebuilt client back in the pool under
				// this key.
				if (_sadfsqClient.getSadfsqConfig().getTimeOutReply() != _nTimeoutDefault)
				{
					setDefaultTimeout();
				}
			}
			else
			{
				_sadfsqClient = new CSadfsqClient(_traceur, _sadfsqConfig);

				try
				{
					// Hashtable.Add throws on a duplicate key. If another thread has pooled a
					// client since the check above, that one is adopted in its place.
					_lstSadfsqClient.Add(cpoolKey, _sadfsqClient);
				}
				catch (Exception)
				{
					_sadfsqClient = (CSadfsqClient) _lstSadfsqClient[cpoolKey];

					if (_sadfsqClient.getSadfsqConfig().getTimeOutReply() != _nTimeoutDefault)
					{
						setDefaultTimeout();
					}
				}
			}

		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="pstrHostName">ServerParam's hostname property</param>
		/// <param name="pstrPort">ServerParam's port property</param>
		/// <param name="pConfig">the config context </param>
		public SadFsq(string pstrHostName, string pstrPort, Config pConfig) : base(pstrHostName, pstrPort, pConfig)
		{
			init(pConfig);
		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="pstrHostName">ServerParam's hostname property</param>
		/// <param name="pstrPort">ServerParam's port property</param>
		/// <param name="pstrUser">ServerParam's user name property</param>
		/// <param name="pConfig">the config context </param>
		public SadFsq(string pstrHostName, string pstrPort, string pstrUser, Config pConfig) : base(pstrHostName, pstrPort, pstrUser, pConfig)
		{
			init(pConfig);
		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="pstrHostName">ServerParam's hostname property</param>
		/// <param name="pstrPort">ServerParam's port property</param>
		/// <param name="pstrUser">ServerParam's user name property</param>
		/// <param name="pstrPwd">ServerParam's user password property</param>
		/// <param name="pConfig">the config context </param>
		public SadFsq(string pstrHostName, string pstrPort, string pstrUser, string pstrPwd, Config pConfig) : base(pstrHostName, pstrPort, pstrUser, pstrPwd, pConfig)
		{
			init(pConfig);
		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="pSrv">Server param </param>
		/// <param name="pConfig">the config context </param>
		public SadFsq(Serveur pSrv, Config pConfig) : base(pSrv.getHostName(), pSrv.getPort(), pSrv.getUser(), pSrv.getPwd(), pConfig)
		{
			// pSrv must not be null; its fields are read before init runs.
			init(pConfig);
		}

		#endregion

		#region properties

		/// <summary>
		/// ADXDIR get tmp dir value
		/// </summary>
		public string StrAdxDirTmp
		{
			get
			{
				// Reading the directory connects on demand, and the directories are only filled in
				// by connect.
				if (! isServerConnected())
				{
					string strLoc_Connect = connect();

					if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
					{
						// If the connection fails, the error text is returned in place of a path,
						// so callers must test for it before using the value as a directory.
						return strLoc_Connect;
					}
				}
				return _strAdxDirTmp;
			}
			set
			{
				_strAdxDirTmp = value;
			}

		} // property StrAdxDirTmp

		/// <summary>
		/// ADXDIR get dir value
		/// </summary>
		public string StrAdxDir
		{
			get
			{
				// Same as StrAdxDirTmp: on a failed connect the error text comes back in place of
				// the directory.
				if (! isServerConnected())
				{
					string strLoc_Connect = connect();

					if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
					{
						return strLoc_Connect;
					}
				}
				return _strAdxDir;
			}
			set
			{
				_strAdxDir = value;
			}

		} // property StrAdxDir

		/// <summary>
		/// 64Bit Value Property
		/// </summary>
		public bool Is64Bits
		{
			get
			{
				// Valid only after a connect to a Windows host; it stays false for Unix hosts.
				return _is64Bits;
			}
		} // property Is64Bits

		/// <summary>
		/// IsWOW6432 Value Property
		/// </summary>
		public bool IsWOW6432
		{
			get
			{
				// True when the Windows host answered the WOW6432 architecture query with a
				// non-empty value.
				return _isWOW6432;
			}
		} // property IsWOW6432

		#endregion

		#region functionalities

		/// <summary>
		/// put file from string
		/// </summary>
		/// <param name="pstrRemoteFile"> remote File Path</param>
		/// <param name="pstrContent"> File Content</param>
		public string putFile(string pstrRemoteFile, string pstrContent)
		{

			// UTF-8 is the default encoding when none is given.
			return putFile(pstrRemoteFile, pstrContent, ENCODING_UTF_8);
		}

		/// <summary>
		/// put file from string
		/// </summary>
		/// <param name="pstrContent"> File Content</param>
		/// <param name="pstrRemoteFile"> remote File Path</param>
		/// <param name="pstrEncoding"> File Encoding</param>
		public string putFile(string pstrRemoteFile, string pstrContent, string pstrEncoding)
		{

			// The whole content goes to the debug trace.
			_cfgContext.MODULETRACE.debug("Sadfsq client put file asked - " + toString() + "\nEncoding : " + pstrEncoding + "\nFile Content :\n" + pstrContent);

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// send putfile request
			CSadFsqFile lfRemote = new CSadFsqFile(pstrRemoteFile);

			CCommReply lrReply = null;

			// Every request goes through the client's lock because one client can be shared by
			// several instances through the pool.
			lock (_sadfsqClient)
			{
				lrReply = _sadfsqClient.askPutFile(lfRemote, pstrContent, pstrEncoding);
			}


			// Any reply that is not OK becomes an error string; this method never throws for a
			// remote failure.
			if (! lrReply.isOk())
			{
				return getCommReplyMessageError(lrReply);
			}

			return CST_RESPONSE_OK;
		}

		/// <summary>
		/// copy local file to remote file
		/// </summary>
		/// <param name="pstrLocalFile"> Local File Path</param>
		/// <param name="pstrRemoteFile"> Remote File Path</param>
		public string copyFile(string pstrLocalFile, string pstrRemoteFile)
		{

			_cfgContext.MODULETRACE.debug("Sadfsq client copy file asked - " + toString() + "\nSource file : " + pstrLocalFile + "\nRemote file: " + pstrRemoteFile);

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// send putfile request
			CCommReply lrReply = null;

			lock (_sadfsqClient)
			{
				lrReply = _sadfsqClient.askPutFile(pstrRemoteFile, pstrLocalFile);
			}

			if (! lrReply.isOk())
			{
				return getCommReplyMessageError(lrReply);
			}

			return CST_RESPONSE_OK;
		}

		/// <summary>
		/// move local file to remote file
		/// </summary>
		/// <param name="pstrLocalFile"> Local File Path</param>
		/// <param name="pstrRemoteFile"> Remote File Path</param>
		public string moveFile(string pstrLocalFile, string pstrRemoteFile)
		{

			_cfgContext.MODULETRACE.debug("Sadfsq client move file asked - " + toString() + "\nSource file : " + pstrLocalFile + "\nRemote file: " + pstrRemoteFile);

			string strLoc_Return = copyFile(pstrLocalFile, pstrRemoteFile);
			if (strLoc_Return == CST_RESPONSE_OK)
			{
				try
				{
					// The local file is deleted only after a successful copy. In debug mode it is
					// kept so it can be checked.
					if (! _cfgContext.BDEBUG)
					{
						System.IO.File.Delete(pstrLocalFile);
					}
				}
				catch (Exception eLoc_E)
				{
					_cfgContext.MODULETRACE.error(eLoc_E);

					// The remote copy already exists at this point, so NOK here means only that
					// the local delete failed.
					return CST_RESPONSE_NOK;
				}
			}

			return strLoc_Return;
		}

		/// <summary>
		/// recupere remote file to local file
		/// </summary>
		/// <param name="pstrLocalFile"> Local File Path</param>
		/// <param name="pstrRemoteFile"> Remote File Path</param>
		public string getFile(string pstrRemoteFile, string pstrLocalFile)
		{

			_cfgContext.MODULETRACE.debug("Sadfsq client get file asked - " + toString() + "\nSource file : " + pstrLocalFile + "\nRemote file: " + pstrRemoteFile);

			try
			{
				// Clears any earlier local copy first, so a stale file cannot pass for a fresh
				// download. File.Delete does not throw when the file is absent, but a locked file
				// or a bad path makes the call return NOK.
				System.IO.File.Delete(pstrLocalFile);
			}
			catch (Exception eLoc_E)
			{
				_cfgContext.MODULETRACE.error(eLoc_E);

				return CST_RESPONSE_NOK;
			}

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// send getfile request
			CSadFsqFile lfRemote = new CSadFsqFile(pstrRemoteFile);

			CCommReply lrReply = null;

			lock (_sadfsqClient)
			{
				lrReply = _sadfsqClient.askGetFile(lfRemote, pstrLocalFile);
			}

			if (! lrReply.isOk())
			{
				string strLoc_ErrMess = getCommReplyMessageError(lrReply);
				// The server's error reply is just the prefix plus the path when the file is
				// missing, so this exact form is turned into a FILE_NOT_FOUND message.
				if (strLoc_ErrMess == CommCST.CST_ERR_MESSAGE_PREFIX + pstrRemoteFile)
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + "FILE_NOT_FOUND (" + pstrRemoteFile + ")";
				}
				return strLoc_ErrMess;
			}

			return CST_RESPONSE_OK;
		}
		/// <summary>
		/// recupere remote file to a binary buffer
		/// </summary>
		/// <param name="pbyteBuffer"> in memory buffer</param>
		/// <param name="pstrRemoteFile"> Remote File Path</param>
		public string getFile(string pstrRemoteFile, out byte[] pbyteBuffer)
		{

			_cfgContext.MODULETRACE.debug("Sadfsq client get file in buffer asked - " + toString() + "\nRemote file: " + pstrRemoteFile);

			// The buffer stays null on any failure.
			pbyteBuffer = null;

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// The remote file is pulled into a temporary local file with a random .dat name and
			// then loaded into memory.
			string strLoc_LocalFile = RessourceHelper.getTempDirectory(_cfgContext) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".dat";

			string strLoc_GetFileReturn = getFile(pstrRemoteFile, strLoc_LocalFile);
			if (strLoc_GetFileReturn == CST_RESPONSE_OK)
			{
				// on lit les données dans la mémoire du programme
				System.IO.BinaryReader freader;

				freader = new System.IO.BinaryReader(new System.IO.FileStream(strLoc_LocalFile, System.IO.FileMode.Open, System.IO.FileAccess.Read));
				// Convert.ToInt32 throws once the file is larger than int.MaxValue bytes.
				pbyteBuffer = freader.ReadBytes(Convert.ToInt32(freader.BaseStream.Length));
				freader.Close();
				// This second read only feeds the debug trace; pbyteBuffer already holds the data.
				System.IO.StreamReader fstream = new System.IO.StreamReader(new System.IO.FileStream(strLoc_LocalFile, System.IO.FileMode.Open, System.IO.FileAccess.Read));

				string strBffr = fstream.ReadToEnd();

				fstream.Close();

				_cfgContext.MODULETRACE.debug("Buffer: \n" + strBffr);

			}

			try
			{
				// The temporary file is removed on success and on failure, except in debug mode.
				if (! _cfgContext.BDEBUG)
				{
					System.IO.File.Delete(strLoc_LocalFile);
				}
			}
			catch (Exception eLoc_E)
			{
				_cfgContext.MODULETRACE.error(eLoc_E);

				// A failed cleanup returns NOK even when the download itself worked, although
				// pbyteBuffer may already be filled.
				return CST_RESPONSE_NOK;
			}

			return strLoc_GetFileReturn;
		}

		/// <summary>
		/// del a remote file
		/// </summary>
		/// <param name="pstrRemoteFile"> Remote File Path</param>
		public string delFile(string pstrRemoteFile)
		{

			_cfgContext.MODULETRACE.debug("Sadfsq client del file asked - " + toString() + "\nRemote file: " + pstrRemoteFile);

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// send delfile request
			CSadFsqFile lfRemote = new CSadFsqFile(pstrRemoteFile);

			CCommReply lrReply = null;

			lock (_sadfsqClient)
			{
				lrReply = _sadfsqClient.askDelFile(lfRemote);
			}

			if (! lrReply.isOk())
			{
				return getCommReplyMessageError(lrReply);
			}

			return CST_RESPONSE_OK;
		}



		/// <summary>
		/// check if a remote file exists
		/// </summary>
		/// <param name="pstrRemoteFile"> Remote File</param>
		public string isFileExist(string pstrRemoteFile)
		{
			_cfgContext.MODULETRACE.debug("Sadfsq client is file exist asked - " + toString() + "\nRemote file: " + pstrRemoteFile);

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// Picks the command form by the platform found at connect time.
			if (PlateForm == ConfigCST.CST_UNIX)
			{
				return isFileExistUnix(pstrRemoteFile);
			}

			return isFileExistDos(pstrRemoteFile);

		}

		/// <summary>
		/// check if a remote file exists - Unix platform
		/// </summary>
		/// <param name="pstrRemoteFile"> Remote File</param>
		public string isFileExistUnix(string pstrRemoteFile)
		{
			_cfgContext.MODULETRACE.debug("Sadfsq client is Unix file exist asked - " + toString() + "\nRemote file: " + pstrRemoteFile);

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			string strLoc_StdOut;
			string strLoc_StdErr;

			// escape shell metacharacters, wildcards are kept
			string strLoc_SafeFile = pstrRemoteFile == null ? "" : System.Text.RegularExpressions.Regex.Replace(pstrRemoteFile, @"([^A-Za-z0-9_\-./*?\[\]~])", @"\$1");

			string cCmd = "ls " + strLoc_SafeFile;

			// The answer comes from runUnixCmd: anything written by ls on stderr, such as a
			// missing file, gives NOK.
			string sReturn = runUnixCmd(cCmd, out strLoc_StdOut, out strLoc_StdErr);

			return sReturn;
		}
		/// <summary>
		/// check if a remote file exists - Windows platform
		/// </summary>
		/// <param name="pstrRemoteFile"> Remote File</param>
		public string isFileExistDos(string pstrRemoteFile)
		{
			_cfgContext.MODULETRACE.debug("Sadfsq client is Dos file exist asked - " + toString() + "\nRemote file: " + pstrRemoteFile);

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			string strLoc_StdOut;
			string strLoc_StdErr;

			// quotes and line breaks can not be part of a windows file name
			string strLoc_SafeFile = pstrRemoteFile == null ? "" : pstrRemoteFile.Replace("\"", "").Replace("\r", "").Replace("\n", "");

			string cCmd = "dir /B \"" + strLoc_SafeFile + "\"";

			// dir writes to stderr when nothing matches, and runDosCmd then returns NOK.
			string sReturn = runDosCmd(cCmd, out strLoc_StdOut, out strLoc_StdErr);

			return sReturn;
		}

		/// <summary>
		/// get a remote file size
		/// </summary>
		/// <param name="pnSize"> Nb Octets</param>
		/// <param name="pstrRemoteFile"> Remote File</param>
		public string getFileSize(string pstrRemoteFile, out ulong pnSize)
		{

			_cfgContext.MODULETRACE.debug("Sadfsq client get file size asked - " + toString() + "\nRemote file: " + pstrRemoteFile);

			// The size stays 0 on every failure path.
			pnSize = 0;

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			CCommReply lrReply = null;

			lock (_sadfsqClient)
			{
				lrReply = _sadfsqClient.askGetSize(pstrRemoteFile);
			}

			if (! lrReply.isOk())
			{
				string strLoc_ErrMess = getCommReplyMessageError(lrReply);
				if (strLoc_ErrMess == CommCST.CST_ERR_MESSAGE_PREFIX + pstrRemoteFile)
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + "FILE_NOT_FOUND (" + pstrRemoteFile + ")";
				}
				return strLoc_ErrMess;
			}

			try
			{
				// The server sends the size as text. Non-numeric or negative text throws here and
				// is reported as NOK.
				pnSize = Convert.ToUInt64(lrReply.getStrValue());
			}
			catch (Exception eLoc_E)
			{
				_cfgContext.MODULETRACE.error(eLoc_E);

				return CST_RESPONSE_NOK;
			}

			_cfgContext.MODULETRACE.debug("Sadfsq client get file size asked - " + toString() + "\nRemote file: " + pstrRemoteFile + "\nSize : " + pnSize);

			return CST_RESPONSE_OK;
		}

		/// <summary>
		/// run a remote command
		/// </summary>
		/// <param name="pstrCommand"> command</param>
		/// <param name="pstrStdOut"> Standard result</param>
		/// <param name="pstrStdErr"> Standard Error</param>
		public string runCmd(string pstrCommand, out string pstrStdOut, out string pstrStdErr)
		{
			// Both outputs start empty, so callers get "" and not null when the connect fails.
			pstrStdErr = pstrStdOut = "";

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			if (PlateForm == ConfigCST.CST_UNIX)
			{
				return runUnixCmd(pstrCommand, out pstrStdOut, out pstrStdErr);
			}

			return runDosCmd(pstrCommand, out pstrStdOut, out pstrStdErr);
		}

		/// <summary>
		/// run a remote command - default temp-dir
		/// </summary>
		/// <param name="pstrCommand"> command</param>
		/// <param name="pstrStdOut"> Standard result</param>
		/// <param name="pstrStdErr"> Standard Error</param>
		public string runDosCmd(string pstrCommand, out string pstrStdOut, out string pstrStdErr)
		{
			pstrStdErr = "";
			pstrStdOut = "";

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// Uses the temp directory found at connect. Calling this during connect works only
			// because connect sets that directory and the connected flag before it detects the
			// code page.
			return runDosCmd(pstrCommand, out pstrStdOut, out pstrStdErr, _strAdxDirTmp);
		}

		/// <summary>
		/// run a remote command
		/// </summary>
		/// <param name="pstrCommand"> command</param>
		/// <param name="pstrStdOut"> Standard result</param>
		/// <param name="pstrStdErr"> Standard Error</param>
		/// <param name="pstrTmpDir"> Temp directory</param>
		public string runDosCmd(string pstrCommand, out string pstrStdOut, out string pstrStdErr, string pstrTmpDir)
		{
			_cfgContext.MODULETRACE.debug("Sadfsq client Dos runCmd asked - " + toString() + "\nTemp dir: " + pstrTmpDir + "\nCommand: \n" + pstrCommand);

			pstrStdErr = "";
			pstrStdOut = "";

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			// One random number ties the four temp files of this call together, so calls running
			// at the same time do not overwrite each other's files.
			string strLoc_RandomNumber = Convert.ToString(Config.RANDOM_GENERATOR.Next());

			string strLoc_FilePath = pstrTmpDir + "\\cmd" + strLoc_RandomNumber + ".cmd";
			string strLoc_OutFilePath = pstrTmpDir + "\\" + strLoc_RandomNumber + ".out";
			string strLoc_ErrFilePath = pstrTmpDir + "\\" + strLoc_RandomNumber + ".err";
			string strLoc_SessFilePath = pstrTmpDir + "\\sess" + strLoc_RandomNumber + ".cmd";

			CSadFsqFile lfFile = new CSadFsqFile(strLoc_FilePath);


			// send putfile request
			CCommReply lrReply = null;

			lock (_sadfsqClient)
			{
				// The script is encoded in the host's console code page so that non-ASCII text in
				// the command reaches cmd unchanged.
				lrReply = _sadfsqClient.askPutFile(lfFile, System.Text.Encoding.GetEncoding(_strDosCodepage).GetBytes(pstrCommand));
			}

			if (! lrReply.isOk())
			{
				return getCommReplyMessageError(lrReply);
			}

			CSadFsqFile lfSession = new CSadFsqFile(strLoc_SessFilePath);

			// send putfile request
			CCommReply lrPutFileReply = null;

			lock (_sadfsqClient)
			{
				// The session script runs the command script with stdout and stderr sent to the
				// .out and .err files, because the fork request itself returns no output.
				lrPutFileReply = _sadfsqClient.askPutFile(lfSession, System.Text.Encoding.GetEncoding(_strDosCodepage).GetBytes("@echo off\r\n" + strLoc_FilePath + " 1>" + strLoc_OutFilePath + " 2>" + strLoc_ErrFilePath + "\r\n@echo on"));
			}

			if (! lrPutFileReply.isOk())
			{
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_FilePath);
				}
				return getCommReplyMessageError(lrPutFileReply);
			}

			// send fork request
			CCommReply lrForkReply = null;

			lock (_sadfsqClient)
			{
				// The .out and .err files are read as soon as this reply comes back, so this
				// relies on the fork reply arriving after the script has finished.
				lrForkReply = _sadfsqClient.askForkProcess(strLoc_SessFilePath);
			}

			if (! lrForkReply.isOk())
			{
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_FilePath);
				}
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_SessFilePath);
				}

				return getCommReplyMessageError(lrForkReply);
			}

			// The output is decoded with the same code page used to write the script.
			readFile(strLoc_OutFilePath, out pstrStdOut, _strDosCodepage);
			readFile(strLoc_ErrFilePath, out pstrStdErr, _strDosCodepage);

			// These deletes ignore their results and also run in debug mode.
			delFile(strLoc_FilePath);
			delFile(strLoc_SessFilePath);
			delFile(strLoc_OutFilePath);
			delFile(strLoc_ErrFilePath);

			// Any text on stderr counts as failure, even when the command's exit status would have
			// been success.
			if (pstrStdErr != "")
			{
				return CST_RESPONSE_NOK;
			}

			return CST_RESPONSE_OK;

		}


		/// <summary>
		/// run a remote command - default temp-dir
		/// </summary>
		/// <param name="pstrCommand"> command</param>
		/// <param name="pstrStdOut"> Standard result</param>
		/// <param name="pstrStdErr"> Standard Error</param>
		public string runUnixCmd(string pstrCommand, out string pstrStdOut, out string pstrStdErr)
		{
			pstrStdErr = "";
			pstrStdOut = "";

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			return runUnixCmd(pstrCommand, out pstrStdOut, out pstrStdErr, _strAdxDirTmp);
		}

		/// <summary>
		/// run a remote command
		/// </summary>
		/// <param name="pstrCommand"> command</param>
		/// <param name="pstrStdOut"> Standard result</param>
		/// <param name="pstrStdErr"> Standard Error</param>
		/// <param name="pstrTmpDir"> Temp directory</param>
		public string runUnixCmd(string pstrCommand, out string pstrStdOut, out string pstrStdErr, string pstrTmpDir)
		{
			_cfgContext.MODULETRACE.debug("Sadfsq client Unix runCmd asked - " + toString() + "\nTemp dir: " + pstrTmpDir + "\nCommand: \n" + pstrCommand);

			pstrStdErr = "";
			pstrStdOut = "";

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}

			string strLoc_RandomNumber = Convert.ToString(Config.RANDOM_GENERATOR.Next());

			string strLoc_FilePath = pstrTmpDir + "/cmd" + strLoc_RandomNumber + ".sh";
			string strLoc_OutFilePath = pstrTmpDir + "/" + strLoc_RandomNumber + ".out";
			string strLoc_ErrFilePath = pstrTmpDir + "/" + strLoc_RandomNumber + ".err";
			string strLoc_SessFilePath = pstrTmpDir + "/sess" + strLoc_RandomNumber + ".sh";

			CSadFsqFile lfFile = new CSadFsqFile(strLoc_FilePath);


			// send putfile request
			CCommReply lrReply = null;

			lock (_sadfsqClient)
			{
				// Unix scripts are always sent as ISO-8859-1, whatever the host's locale.
				lrReply = _sadfsqClient.askPutFile(lfFile, pstrCommand, "ISO-8859-1");
			}

			if (! lrReply.isOk())
			{
				return getCommReplyMessageError(lrReply);
			}

			// send fork : chmod request
			lock (_sadfsqClient)
			{
				// The uploaded script is not executable on its own, so chmod 700 (owner only) must
				// run before the session script calls it.
				lrReply = _sadfsqClient.askForkProcess("chmod 700 " + strLoc_FilePath);
			}

			if (! lrReply.isOk())
			{
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_FilePath);
				}

				return getCommReplyMessageError(lrReply);
			}

			CSadFsqFile lfSession = new CSadFsqFile(strLoc_SessFilePath);

			// send putfile request
			CCommReply lrPutFileReply = null;

			lock (_sadfsqClient)
			{
				// $SHELL is expanded on the host, so the command runs under the account's login
				// shell, with its output sent to the .out and .err files.
				lrPutFileReply = _sadfsqClient.askPutFile(lfSession, "$SHELL " + strLoc_FilePath + " 1>" + strLoc_OutFilePath + " 2>" + strLoc_ErrFilePath, "ISO-8859-1");
			}

			if (! lrPutFileReply.isOk())
			{
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_FilePath);
				}
				return getCommReplyMessageError(lrPutFileReply);
			}

			// send fork : chmod request
			lock (_sadfsqClient)
			{
				// The session script is forked directly, so it needs the execute bit as well.
				lrPutFileReply = _sadfsqClient.askForkProcess("chmod 700 " + strLoc_SessFilePath);
			}

			if (! lrPutFileReply.isOk())
			{
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_FilePath);
				}
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_SessFilePath);
				}

				return getCommReplyMessageError(lrPutFileReply);
			}
			// send fork request
			CCommReply lrForkReply = null;

			lock (_sadfsqClient)
			{
				lrForkReply = _sadfsqClient.askForkProcess(strLoc_SessFilePath);
			}

			if (! lrForkReply.isOk())
			{
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_FilePath);
				}
				if (! _cfgContext.BDEBUG)
				{
					delFile(strLoc_SessFilePath);
				}

				return getCommReplyMessageError(lrForkReply);
			}

			// Decoded as ISO-8859-1 to match the encoding the scripts were written in.
			readFile(strLoc_OutFilePath, out pstrStdOut, ENCODING_ISO_8859_1);
			readFile(strLoc_ErrFilePath, out pstrStdErr, ENCODING_ISO_8859_1);

			delFile(strLoc_FilePath);
			delFile(strLoc_SessFilePath);
			delFile(strLoc_OutFilePath);
			delFile(strLoc_ErrFilePath);

			if (pstrStdErr != "")
			{
				return CST_RESPONSE_NOK;
			}

			return CST_RESPONSE_OK;

		}


		/// <summary>
		/// read a remote file from file
		/// </summary>
		/// <param name="pstrFileContent">File Content</param>
		/// <param name="pstrRemoteFile"> Remote File Path</param>
		public string readFile(string pstrRemoteFile, out string pstrFileContent)
		{

			// Without an encoding, the code page found at connect is used.
			return readFile(pstrRemoteFile, out pstrFileContent, _strDosCodepage);
		}

		/// <summary>
		/// read a remote file from file
		/// </summary>
		/// <param name="pstrFileContent">File Content</param>
		/// <param name="pstrRemoteFile"> Remote File Path</param>
		/// <param name="pstrEncoding"> File Encoding</param>
		public string readFile(string pstrRemoteFile, out string pstrFileContent, string pstrEncoding)
		{

			_cfgContext.MODULETRACE.debug("Sadfsq client read file asked - " + toString() + "\nEncoding: " + pstrEncoding + "\nRemote file: " + pstrRemoteFile);

			pstrFileContent = null;

			if (! isServerConnected())
			{
				string strLoc_Connect = connect();

				if (strLoc_Connect != AdxServeur.CST_RESPONSE_OK)
				{
					return strLoc_Connect;
				}
			}


			// send getfile request
			CSadFsqFile lfRemote = new CSadFsqFile(pstrRemoteFile);

			CCommReply lrReply = null;

			lock (_sadfsqClient)
			{
				lrReply = _sadfsqClient.askGetFile(lfRemote);
			}

			if (! lrReply.isOk())
			{
				string strLoc_ErrMess = getCommReplyMessageError(lrReply);
				if (strLoc_ErrMess == CommCST.CST_ERR_MESSAGE_PREFIX + pstrRemoteFile)
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + "FILE_NOT_FOUND (" + pstrRemoteFile + ")";
				}
				return strLoc_ErrMess;
			}

			if (lrReply.getBinValue() != null)
			{
				// The bytes are decoded with the requested encoding.
				pstrFileContent = System.Text.Encoding.GetEncoding(pstrEncoding).GetString(lrReply.getBinValue());
			}

			// A reply with no data gives an empty string and not null.
			if (pstrFileContent == null)
			{
				pstrFileContent = "";
			}

			_cfgContext.MODULETRACE.debug("Sadfsq client read file asked - " + toString() + "\nEncoding: " + pstrEncoding + "\nRemote file: " + pstrRemoteFile + "\nContent: \n" + pstrFileContent);

			return CST_RESPONSE_OK;

		}


		/// <summary>
		/// set Buffer size (in bytes)
		/// </summary>
		/// <param name="pbBuffSize">Buffer size</param>
		public void setBufferSize(int pbBuffSize)
		{
			_cfgContext.MODULETRACE.debug("Sadfsq buffer size change asked - " + toString() + "\nTimeout: " + pbBuffSize);

			// The old client is closed before a new one is built from the changed config, because
			// a client keeps the settings it was built with.
			lock (_sadfsqClient)
			{
				_sadfsqClient.deconnect();
				_sadfsqClient.end();
			}

			_sadfsqConfig.setBufferSize(pbBuffSize);

			_sadfsqClient = new CSadfsqClient(_traceur, _sadfsqConfig);

			// Foreground threads also replace the pooled entry, so other instances sharing the key
			// get the new client on their next init.
			if (! Thread.CurrentThread.IsBackground)
			{
				string cpoolKey = PoolKey;
				_lstSadfsqClient[cpoolKey] = _sadfsqClient;
			}

		}

		/// <summary>
		/// set Buffer size to 76800
		/// </summary>
		public void setBufferSizeLong()
		{
			// Only the config changes here; the setting takes effect when a client is next built,
			// as by setBufferSize, setTimeout or reload.
			_sadfsqConfig.setBufferSize(76800);
		}

		/// <summary>
		/// set Buffer size to 1024
		/// </summary>
		public void setBufferSizeShort()
		{
			_sadfsqConfig.setBufferSize(1024);
		}

		/// <summary>
		/// set Buffer size to 4096
		/// </summary>
		public void setBufferSizeStd()
		{
			_sadfsqConfig.setBufferSize(4096);
		}

		/// <summary>
		/// set param 
		/// </summary>
		/// <param name="pnTimeOut">Timeout value</param>
		public void setTimeout(int pnTimeOut)
		{
			_cfgContext.MODULETRACE.debug("Sadfsq timeout change asked - " + toString() + "\nTimeout: " + pnTimeOut);

			lock (_sadfsqClient)
			{
				// Rebuilding is needed because a client keeps the timeouts it was built with.
				_sadfsqClient.deconnect();
				_sadfsqClient.end();
			}

			// The reply timeout and the sequence timeout are always kept equal.
			_sadfsqConfig.setTimeOutReply(pnTimeOut);
			_sadfsqConfig.setTimeOutSequence(pnTimeOut);

			_sadfsqClient = new CSadfsqClient(_traceur, _sadfsqConfig);

			if (! Thread.CurrentThread.IsBackground)
			{
				string cpoolKey = PoolKey;
				_lstSadfsqClient[cpoolKey] = _sadfsqClient;
			}

		}

		/// <summary>
		/// set Timeout value to the default long value
		/// </summary>
		public void setLongTimeout()
		{
			setTimeout(_nTimeoutLong);
		}

		/// <summary>
		/// set Timeout to the default timeout value
		/// </summary>
		public void setDefaultTimeout()
		{
			setTimeout(_nTimeoutDefault);
		}

		#endregion

		#region services

		/// <summary>
		/// to string
		/// </summary>
		public override string toString()
		{

			// The password is always masked. The hash code tells instances apart that share one
			// pooled client.
			return string.Format("SadFsq[@hostname='{0}'][@port='{1}'][@user='{2}'][@pwd='{3}'][@ctx='{4}'] - {5}", getHostName(), getPort(), getUser(), "****", _cfgContext.CONFIGNAME, GetHashCode());
		}


		#endregion

		#region connexion

		/// <summary>
		/// connect to Sadfsq the remote server
		/// </summary>
		public override string connect()
		{
			if (! isServerConnected())
			{
				if (Config.GDEBUG)
				{
					_cfgContext.MODULETRACE.debug("Connect launched " + toString());
				}

				// Raising the flag first makes the next check show only whether the shared client
				// itself is already connected; if it is, the client connect is skipped.
				_sadfsqConnected = true;

				if (! isServerConnected())
				{
					_sadfsqConnected = false;

					CCommReply lrReply = null;

					lock (_sadfsqClient)
					{
						lrReply = _sadfsqClient.connect();
					}

					if (! lrReply.isOk())
					{
						string strLoc_Error = getCommReplyMessageError(lrReply);

						_cfgContext.MODULETRACE.debug("Sadfsq connect failed ! - " + strLoc_Error + " - " + toString());

						return strLoc_Error;
					}

					_cfgContext.MODULETRACE.debug("Sadfsq connect ok ! - " + toString());

					if (Config.GDEBUG)
					{
						System.Diagnostics.StackTrace lsStackTrace_Loc = new System.Diagnostics.StackTrace();

						Config.GLOBALTRACE.debug("sadfsq open - " + _sadfsqClient.toStringDescr() + toString());
						Config.GLOBALTRACE.debug("sadfsq open - " + _sadfsqClient.toString());
						Config.GLOBALTRACE.debug("sadfsq open - " + _sadfsqClient.ToString());

						for (int i = 0; i < lsStackTrace_Loc.FrameCount; i++)
						{
							Config.GLOBALTRACE.debug(lsStackTrace_Loc.GetFrame(i).GetMethod().Name);
						}
					}
				}

				// Marked not connected during the server query so that an early return leaves the
				// flag off.
				_sadfsqConnected = false;

				// A separate short-lived query connection supplies the install directory, the
				// platform and the architecture.
				AdxdWhat lwSocket = new AdxdWhat(getHostName(), getPort(), getUser(), getPwd(), _cfgContext);

				string strLoc_Res = lwSocket.connect();

				if (strLoc_Res == AdxServeur.CST_RESPONSE_OK)
				{
					_strAdxDirTmp = lwSocket.AdxDir;
					_strAdxDir = _strAdxDirTmp;
					PlateForm = lwSocket.PlateForm;
					// A leading slash marks a Unix host: "/opt/app" gives "/opt/app/tmp", and any
					// other value gets "\tmp" appended.
					if (_strAdxDirTmp.StartsWith("/"))
					{
						_strAdxDirTmp += "/tmp";
					}
					else
					{
						_strAdxDirTmp += "\\tmp";

						// Must be set before runDosCmd below, which checks isServerConnected and
						// would otherwise call connect again.
						_sadfsqConnected = true;

						// The code page is looked up once per pool key and then reused, which
						// saves a remote command on each connect.
						if (_lstModeConCache.Contains(PoolKey))
						{
							_strDosCodepage = (string) _lstModeConCache[PoolKey];
						}
						else
						{
							// check codepage

							string strLoc_Cmd = "mode con cp /status";
							string strLoc_StdOut;
							string strLoc_StdErr;

							strLoc_Res = runDosCmd(strLoc_Cmd, out strLoc_StdOut, out strLoc_StdErr);

							if (strLoc_Res != AdxServeur.CST_RESPONSE_OK || strLoc_StdErr != "")
							{
								_cfgContext.MODULETRACE.debug("Sadfsq client could not get codepage :\n" + strLoc_Res + "\n" + toString());
								_cfgContext.MODULETRACE.debug(strLoc_StdOut);
								_cfgContext.MODULETRACE.debug(strLoc_StdErr);

							}
							else
							{

								System.IO.StringReader fstream = new System.IO.StringReader(strLoc_StdOut);

								// on vire les espaces
								while (fstream.Peek() != -1)
								{
									// Each line is split on ':'. Lines whose value after the colon
									// is not a number fail int.Parse and are only logged.
									string strRes = fstream.ReadLine().Trim();
									string[] strParts = strRes.Split(':');

									if (strParts.Length > 1 && strParts[1] != "")
									{
										try
										{
											// The number is the Windows code page; its BodyName
											// becomes the .NET encoding name used for scripts and
											// output.
											_strDosCodepage = System.Text.Encoding.GetEncoding(int.Parse(strParts[1])).BodyName;
											if (_strDosCodepage == "CP850")
											{
												// Code page 850 is replaced by IBM00858, the same
												// table extended with the euro sign.
												_strDosCodepage = "IBM00858";
											}
											if (_strDosCodepage == "ibm850")
											{
												_strDosCodepage = "IBM00858";
											}
											try
											{
												// Another instance may have cached the same key
												// first; a duplicate Add throws and is ignored.
												_lstModeConCache.Add(PoolKey, _strDosCodepage);
											}
											catch (Exception)
											{
											}
										}
										catch (Exception e)
										{
											_cfgContext.MODULETRACE.debug("Error decoding codepage :" + strRes);
											_cfgContext.MODULETRACE.debug(strRes);
											_cfgContext.MODULETRACE.debug(e);
										}
									}

								}

							}

						}

						// on checke si le process est en wow6432
						string strLoc_Wow6432 = lwSocket.AskWhat(ConfigCST.CST_WIN32_PROCWOW6432_ARCH);

						// The WOW6432 query returns text only when the server process runs as
						// 32-bit on a 64-bit Windows.
						_isWOW6432 = (strLoc_Wow6432 != null && strLoc_Wow6432 != "");

						// Any architecture answer other than x86, including an empty one, counts
						// as 64-bit.
						_is64Bits = _isWOW6432 || lwSocket.AskWhat(ConfigCST.CST_WIN32_PROC_ARCH) != ConfigCST.CST_WIN32_X86;
					}

					lwSocket.close();

					_sadfsqConnected = true;

					return CST_RESPONSE_OK;

				}
				// The query connection failed, so the directories and platform keep their earlier
				// values.
				return CST_RESPONSE_NOK;
			}

			return CST_RESPONSE_OK;
		}

		/// <summary>
		/// close the remote connexion
		/// </summary>
		public override void close()
		{
		}

		/// <summary>
		/// close the remote connexion
		/// </summary>
		public virtual void closeForce()
		{
			if (isServerConnected())
			{
				string strLoc_Deco = deconnect();

				if (strLoc_Deco != CST_RESPONSE_OK)
				{
					_cfgContext.MODULETRACE.error("Client deconnect failed :\n" + toString() + "\n" + strLoc_Deco);
				}

				if (Config.GDEBUG)
				{
					Config.GLOBALTRACE.debug("adxserveur close - " + toString());
				}
			}


		}

		/// <summary>
		/// close the remote connexion
		/// </summary>
		public override string deconnect()
		{
			if (isServerConnected())
			{
				_cfgContext.MODULETRACE.debug("Sadfsq session ended ! - " + toString());

				// The shared client is disconnected outside its lock, and this affects every
				// instance using the same pooled client.
				CCommReply lrReply = _sadfsqClient.deconnect();

				if (! lrReply.isOk())
				{
					return getCommReplyMessageError(lrReply);
				}

				return base.deconnect();
			}
			return CST_RESPONSE_OK;
		}


		/// <summary>
		/// check if a remote connexion exists
		/// </summary>
		public override bool isServerConnected()
		{
			bool bLoc_Result = _sadfsqConnected;

			// Throws if no client has been built yet; connection needs both the local flag and the
			// client's own state.
			bool bLoc_ResultComm = _sadfsqClient.isServerConnected();

			bool bLoc_Result2 = bLoc_Result && bLoc_ResultComm;

			return bLoc_Result2;
		}


		/// <summary>
		/// overloaded abstract method : parse the Sadfsq Error/Return message.
		/// </summary>
		/// <param name="pCommReply">  error/return message</param>
		protected override string getCommReplyMessageError(CCommReply pCommReply)
		{
			if (pCommReply == null)
			{
				throw new System.ArgumentNullException();
			}

			_cfgContext.MODULETRACE.debug(pCommReply.toStringDescr());

			// A reason text from the reply comes before any message list; a blank reason gives
			// "UNKNOW".
			if (pCommReply.getWhyString() != null)
			{
				string strMess = pCommReply.getWhyString();

				if (strMess.Trim() != "")
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + pCommReply.getWhyString();
				}
				return CommCST.CST_ERR_MESSAGE_PREFIX + "UNKNOW";
			}

			int nNbMessage = pCommReply.getMessages().getNbMessages();

			string strLoc_ErrMess = null;

			if (nNbMessage > 1)
			{
				// For behavior reason 
				// if a CSadfsqReply is hard return though sadfsqClient
				// only one message is send -> ERROR_CODE value
				// but for safe, test anyway 
				strLoc_ErrMess = pCommReply.getMessages().getMess(1).Trim();
			}
			else
			{
				strLoc_ErrMess = pCommReply.getMessages().getFirstMessage().getMess().Trim();
			}

			// Pipe-separated messages carry the error code in field 1, and for CANT_OPEN the
			// detail in field 2 before '='.
			if (strLoc_ErrMess.IndexOf("|") > -1)
			{
				string[] strLsErr = strLoc_ErrMess.Split('|');

				// default behaviour for csadfsqclient
				// cf CSadfsqClient::askExecute
				if (strLsErr[1].Trim() == "CANT_OPEN")
				{

					string[] strLsErrCantOpen = strLsErr[2].Split('=');

					string strLoc_sit = strLsErrCantOpen[0].Trim().ToUpper();

					switch (strLoc_sit)
					{
						case "UNKNOWN" :
							return CommCST.CST_ERR_MESSAGE_PREFIX + strLsErr[1].Trim() + "_SERVER";
						case "CAN'T OPEN SOCKET" :
							return CommCST.CST_ERR_MESSAGE_PREFIX + strLsErr[1].Trim() + "_SOCKET";
					}

					return CommCST.CST_ERR_MESSAGE_PREFIX + strLsErr[1].Trim();

				} // end if default behaviour

				return CommCST.CST_ERR_MESSAGE_PREFIX + strLsErr[1].Trim();
			}

			try
			{
				// The cast throws for replies that are not CSadfsqReply, and the catch then falls
				// back to the base message.
				if (! ((CSadfsqReply) pCommReply).hasSadfsqErr())
				{
					return CommCST.CST_ERR_MESSAGE_PREFIX + strLoc_ErrMess;
				}

				int nLoc_Err = ((CSadfsqReply) pCommReply).getSadfsqErr();

				// The numeric server error picks its prefix from the error list, and the raw
				// message is appended after it.
				return ConfigCST.CST_SADFSQ_ERROR_LIST[nLoc_Err] + strLoc_ErrMess;
			}
			catch (Exception)
			{
				// CCommReply has no getSadfsqErr() so a base message
				return base.getCommReplyMessageError(pCommReply);
			}


		}

		#endregion


		#region IReloadable

		/// <summary>
		/// iReload
		/// </summary>
		public override bool reload()
		{
			_cfgContext.MODULETRACE.debug("Reload launched " + toString());

			// The base settings are refreshed first, because init reads host, port, user and trace
			// settings from the base.
			base.init(_cfgContext);

			init(_cfgContext);

			return true;
		}

		#endregion

		//-------------------------------------------------------------------------------------
		// sbyte[] to byte[] Convertion
		//-------------------------------------------------------------------------------------
		#region static functions

		/// <summary>
		/// static function to convert To byte to signed byte
		/// 
		/// .net = UCHAR simple byte
		/// java = SCHAR simple byte
		/// </summary>
		/// <param name="aBuffer"> byte buffer</param>
		public static sbyte[] bytesToSbytes(byte[] aBuffer)
		{
			int nLoc_BufferLength = aBuffer.Length;
			sbyte[] nLoc_NewSignedBuffer = new sbyte[nLoc_BufferLength];

			for (int i = 0; i < nLoc_BufferLength; i++)
			{
				// An unchecked cast keeps the bits, so 200 becomes -56; the Java side of IKVM
				// works with signed bytes. A null buffer throws.
				nLoc_NewSignedBuffer[i] = (sbyte) aBuffer[i];
			}

			return nLoc_NewSignedBuffer;
		}

		/// <summary>
		/// static function to convert signed byte to byte
		/// </summary>
		public static byte[] sbytesTobytes(sbyte[] aBuffer)
		{
			int nLoc_BufferLength = aBuffer.Length;
			byte[] nLoc_NewBuffer = new byte[nLoc_BufferLength];

			for (int i = 0; i < nLoc_BufferLength; i++)
			{
				// The inverse of bytesToSbytes: -56 comes back as 200.
				nLoc_NewBuffer[i] = (byte) aBuffer[i];
			}

			return nLoc_NewBuffer;
		}
		/// <summary>
		/// static Sadfsq Engine Cleanup
		/// </summary>
		public static void CleanUpSadfsqEngine()
		{
			System.Collections.Hashtable hLoc_Lst = _lstSadfsqClient;

			// Ends and disconnects every pooled client and empties the pool. Instances that still
			// hold one of these clients keep their reference to it, and only foreground instances
			// built afterwards fill the pool again.
			lock (hLoc_Lst)
			{
				foreach (string cLoc_Key in _lstSadfsqClient.Keys)
				{
					CSadfsqClient lcClient = (CSadfsqClient) _lstSadfsqClient[cLoc_Key];

					lcClient.end();

					lcClient.deconnect();
				}
				_lstSadfsqClient.Clear();
			}
		}

		#endregion

	} // class SadFsq 

} // Namespace BeldeLix.Console.Comm.Client
