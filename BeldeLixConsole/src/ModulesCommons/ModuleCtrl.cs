/*
 * Groups the remote work that module controllers share. Calls go through a host account (Serveur)
 * and a connection (SadFsq or AdxAdmin), and results come back as strings:
 * AdxServeur.CST_RESPONSE_OK or an error text. chargeServeur fills in a missing account before
 * loadAdxInstall reads a host's install list; loadServer, the picker feeds and the version lookups
 * build on these two. AdxAdminRequest writes an XML request to the host's temporary folder, runs
 * the component's admin script on it and parses the reply, and getXmlValueFromComponent merges two
 * such replies into one parameter dictionary. The registry helpers run reg.exe on Windows hosts
 * and answer key-not-found on Unix hosts. Static helpers choose icons and titles from resources.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.ModulesCommons
{
	/// <summary>
	/// Gives the solutions known to the console (set by the Solution module).
	/// </summary>
	public delegate CAdxSolutionList getSolutionList();

	/// <summary>
	/// Base of the module controllers: accounts and installs of the hosts, the component admin
	/// requests (x3webadmin), the solution description, the remote registry, icons and titles.
	/// </summary>
	public class ModuleCtrl
	{
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Solutions of the console; SolutionCtrl sets it.
		/// </summary>
		public static getSolutionList getSolutionListDelegate;

		/// <summary>
		/// This console's mark in the lock files it writes.
		/// </summary>
		private static readonly string CST_LOCK_OWNER = Environment.MachineName + "/" + Environment.UserName + "/" + System.Diagnostics.Process.GetCurrentProcess().Id;

		protected IConsole _console;
		protected IModule _module;
		protected IModuleScopePane _scopePane;
		protected Config _cfgConfig;
		protected ITrace _traceHelper;
		protected IText _textHelper;

		public ModuleCtrl(IModule pModule, IModuleScopePane pScopePane, Config pConfig)
		{
			_module = pModule;
			_scopePane = pScopePane;
			_cfgConfig = pConfig;
			// The console comes from ServeurProvider and may be null; the methods that use it
			// check for null first.
			_console = ServeurProvider.Console;
			// Errors from loadAdxInstall and GetItemSolutionDelegate are written to this trace.
			_traceHelper = pConfig.MODULETRACE;
			_textHelper = RessourceHelper.getText(pConfig);
		}

		#region accounts and installs
		public bool chargeServeur(Serveur psrv, Config pConfig)
		{
			// Uses the account dialog's own title and description and saves what the user enters.
			return chargeServeur(psrv, true, null, null, pConfig);
		}

		/// <summary>
		/// Asks the account through AdxAccountForm when port, user or password is missing; false
		/// when the dialog is left without OK. Only with pbSave is the account kept as the host's
		/// (its password when the user chooses so).
		/// </summary>
		public bool chargeServeur(Serveur psrv, bool pbSave, string pstrTitle, string pstrDesc, Config pConfig)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// When port, user and password are all filled in, the account is used as it is: no
			// dialog, nothing saved, and the result is true.
			if ((psrv.getPort() == null || psrv.getPort() == "") ||
				(psrv.getUser() == null || psrv.getUser() == "") ||
				(psrv.getPwd() == null || psrv.getPwd() == ""))
			{
				AdxAccountForm wfrmAccount = new AdxAccountForm(psrv, pbSave, pConfig);
				if (pstrTitle != null) wfrmAccount.Title = pstrTitle;
				if (pstrDesc != null) wfrmAccount.Description = pstrDesc;
				if (wfrmAccount.ShowDialog() != DialogResult.OK)
				{
					return false;
				}
				// The account is stored with its password only when saving is asked for and the
				// user ticked the option in the dialog.
				if (pbSave && wfrmAccount.BSavePwd)
				{
					ServeurProvider.setServeur(psrv, pConfig);
				}
				else if (pbSave)
				{
					// Otherwise a copy with an empty password is stored, and the password is then
					// put back on psrv so the current session can still use it.
					string wpwd = psrv.getPwd();
					psrv.setPwd("");
					ServeurProvider.setServeur(psrv, pConfig);
					psrv.setPwd(wpwd);
				}
			}
			return true;
		}

		/// <summary>
		/// Reads the host's adxinstalls.xml; the reason of a failure goes to the status bar.
		/// </summary>
		public bool loadAdxInstall(out CAdxInstall padxInstall, Serveur psrv)
		{
			padxInstall = null;
			// This AdxAdmin connection exists only for this read.
			AdxAdmin adm = new AdxAdmin(psrv, _cfgConfig);
			string strRet = adm.connect();
			if (strRet == AdxServeur.CST_RESPONSE_OK)
			{
				strRet = adm.getAdxInstall(out padxInstall);
			}
			// close is called whether or not connect succeeded.
			adm.close();
			// strRet holds the first failure, from connect or from getAdxInstall. It is traced and
			// shown in the status bar when a console exists.
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(strRet);
				if (_console != null) _console.StatusText = strRet;
				return false;
			}
			return true;
		}

		/// <summary>
		/// Puts in the server document (&lt;x name type=family&gt;&lt;servername/&gt;...) the
		/// host's component of that name and family, as its ./module child.
		/// </summary>
		public virtual bool loadServer(XmlDocument pxmlServer)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// The host is looked up by the text of the ./servername child.
			Serveur srv = ServeurProvider.getServeur(pxmlServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
			CAdxInstall adxInstall;
			// Short-circuit: the install list is read only after the account step returns true.
			if (!chargeServeur(srv, _cfgConfig) || !loadAdxInstall(out adxInstall, srv))
			{
				return false;
			}
			string strName = pxmlServer.DocumentElement.Attributes["name"].InnerText;
			string strFamily = pxmlServer.DocumentElement.Attributes["type"].InnerText;
			IAdxComponent comp = null;
			// The first component whose name and family both match is taken; type is not compared.
			foreach (IAdxComponent ic in adxInstall.Components)
			{
				if (ic.Name == strName && ic.Family == strFamily)
				{
					comp = ic;
					break;
				}
			}
			if (comp == null)
			{
				MessageBox.Show(_textHelper.getText("errComponentNotFound"), strName, MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			// Any earlier ./module child is removed, so after the append the document holds
			// exactly one module.
			if (pxmlServer.DocumentElement.SelectSingleNode("./module") != null)
			{
				pxmlServer.DocumentElement.RemoveChild(pxmlServer.DocumentElement.SelectSingleNode("./module"));
			}
			// The host's name is put on the component before its XML is taken.
			comp.ServerName = srv.getHostName();
			// ImportNode with deep copy is needed because the component's XML belongs to another
			// document.
			pxmlServer.DocumentElement.AppendChild(pxmlServer.ImportNode(comp.toXml().DocumentElement, true));
			return true;
		}

		/// <summary>
		/// Picker feed: the components of a host of the given families (and types, if any).
		/// </summary>
		public ArrayList GetItemComponentDelegate(Serveur psrv, string[] pstrFamilies, string[] pstrTypes)
		{
			ArrayList lstRet = new ArrayList();
			CAdxInstall adxInstall;
			if (!loadAdxInstall(out adxInstall, psrv))
			{
				// Returns null rather than an empty list when the install list cannot be read, so
				// a caller can tell a failure apart from no match.
				return null;
			}
			foreach (IAdxComponent comp in adxInstall.Components)
			{
				// A null family list accepts every family. For types, both null and empty accept
				// every type. Example: families {"F"} with types {} keeps every component of
				// family F.
				if ((pstrFamilies == null || Array.IndexOf(pstrFamilies, comp.Family) >= 0)
					&& (pstrTypes == null || pstrTypes.Length == 0 || Array.IndexOf(pstrTypes, comp.Type) >= 0))
				{
					lstRet.Add(comp);
				}
			}
			return lstRet;
		}

		/// <summary>
		/// Picker feed: the solutions of a host (its listsolutions.xml).
		/// </summary>
		public ArrayList GetItemSolutionDelegate(Serveur psrv)
		{
			AdxAdmin adm = new AdxAdmin(psrv, _cfgConfig);
			CAdxSolutionList lst = null;
			string strRet = adm.connect();
			if (strRet == AdxServeur.CST_RESPONSE_OK)
			{
				strRet = adm.getListSolution(out lst);
			}
			// close runs on both paths. A failure is traced and gives null, but unlike
			// loadAdxInstall it does not touch the status bar.
			adm.close();
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(strRet);
				return null;
			}
			// A new list is built from the solution list's values.
			return new ArrayList(lst.Values);
		}

		public string nullOrValue(string pstrValue)
		{
			// Blank or whitespace-only text gives null; other text is returned as it is,
			// untrimmed. Example: "  " gives null, " a " gives " a ".
			return (pstrValue == null || pstrValue.Trim() == "") ? null : pstrValue;
		}
		#endregion

		#region admin requests
		public XmlDocument getXmlRequest(XmlDocument pxmlServer, string pstrRequestId)
		{
			XmlDocument xmlReq = new XmlDocument();
			// The request document has a root x3webadmin, one request element carrying the id
			// attribute, and an empty data element.
			xmlReq.LoadXml("<x3webadmin><request id=\"" + pstrRequestId + "\"><data/></request></x3webadmin>");
			return xmlReq;
		}

		/// <summary>
		/// Path of the component of a server document (./module/component.&lt;family&gt;.path, or
		/// ./configpath of a saved server list entry that has no module yet).
		/// </summary>
		private static string getComponentPath(XmlDocument pxmlServer)
		{
			// The document element may be the module itself, or it may hold a ./module child.
			XmlNode xmlModule = pxmlServer.DocumentElement.Name == "module" ? pxmlServer.DocumentElement : pxmlServer.DocumentElement.SelectSingleNode("./module");
			// With no module, the path is the text of ./configpath.
			if (xmlModule == null) return pxmlServer.DocumentElement.SelectSingleNode("./configpath").InnerText;
			// The family is lower-cased to name the path element. Example: family "Web" reads
			// ./component.web.path.
			return xmlModule.SelectSingleNode("./component." + xmlModule.Attributes["family"].InnerText.ToLower() + ".path").InnerText;
		}

		/// <summary>
		/// The component's admin script run on the request file, its reply in the reply file.
		/// </summary>
		public virtual string getAdxAdminRequestCommandContent(XmlDocument pxmlServer, string pstrDistantRep, string pstrPlateform,
			string pstrReqFile, string pstrReplyFile, string pstrOutFile, string pstrErrFile, string pstrLogFile)
		{
			string strPath = getComponentPath(pxmlServer);
			// A Unix host gets forward slashes and the .sh script; any other platform gets
			// backslashes and the .cmd script.
			string strAdmin = (pstrPlateform == ConfigCST.CST_UNIX)
				? strPath + "/TOOLS/ADXADMIN/adxadmin.sh"
				: strPath + "\\TOOLS\\ADXADMIN\\adxadmin.cmd";
			// The component path is passed as both -t and -d. The log folder is the folder passed
			// in, which AdxAdminRequest sets to the host's temporary folder. Standard output and
			// standard error are redirected to the out and err files.
			return strAdmin + " -l " + _textHelper.getLang() + " -t " + strPath + " -d " + strPath +
				" -p " + pstrReqFile + " -r " + pstrReplyFile + " -n 100 " + " -dir_log " + pstrDistantRep +
				" 1> " + pstrOutFile + " 2> " + pstrErrFile;
		}

		/// <summary>
		/// Puts the request on the host, runs the admin script and reads its reply; OK, or the
		/// error of the transfer, the command or the reply.
		/// </summary>
		public string AdxAdminRequest(XmlDocument pxmlServer, AdxServeur pSrv, XmlDocument pxmlRequest, out XmlDocument pxmlReply)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			pxmlReply = null;
			// pSrv must be a SadFsq; anything else throws InvalidCastException here.
			SadFsq fsq = (SadFsq)pSrv;
			// An open connection is reused, otherwise one is opened. It is never closed here: the
			// caller owns it, and getXmlValueFromComponent closes it in finally.
			string strRet = fsq.isServerConnected() ? AdxServeur.CST_RESPONSE_OK : fsq.connect();
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				return strRet;
			}
			string strSep = fsq.PlateForm == ConfigCST.CST_UNIX ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP;
			// A random number in the base name keeps different requests in the same temporary
			// folder apart. Example: base <tmp><sep>adxadmin<n> gives adxadmin<n>_req.xml,
			// _rep.xml, .out, .err and .log.
			string strBase = fsq.StrAdxDirTmp + strSep + "adxadmin" + Config.RANDOM_GENERATOR.Next();
			string strReq = strBase + "_req.xml", strRep = strBase + "_rep.xml";
			string strOut = strBase + ".out", strErr = strBase + ".err", strLog = strBase + ".log";

			// If the upload fails, nothing is run on the host.
			strRet = fsq.putFile(strReq, pxmlRequest.OuterXml, AdxServeur.ENCODING_UTF_8);
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				return strRet;
			}
			string strStdOut, strStdErr, strReply = null;
			// A refused request still writes its reply (with its error), so the reply is read first.
			string strCmd = fsq.runCmd(getAdxAdminRequestCommandContent(pxmlServer, fsq.StrAdxDirTmp, fsq.PlateForm, strReq, strRep, strOut, strErr, strLog), out strStdOut, out strStdErr);
			strRet = fsq.readFile(strRep, out strReply, AdxServeur.ENCODING_UTF_8);
			// These four files are removed before any result is examined, so they are gone whether
			// the request succeeds or fails.
			foreach (string strFile in new string[] { strReq, strRep, strOut, strErr })
			{
				fsq.delFile(strFile);
			}
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				// When the reply cannot be read, the command's error takes precedence over the
				// read error, and the script's stderr, if any, follows on a new line.
				return (strCmd != AdxServeur.CST_RESPONSE_OK ? strCmd : strRet) + (strStdErr != null && strStdErr != "" ? "\r\n" + strStdErr : "");
			}
			try
			{
				pxmlReply = new XmlDocument();
				// A reply that is not XML gives the INVALID_REPLY message with the error prefix
				// and a null pxmlReply.
				pxmlReply.LoadXml(strReply);
			}
			catch (XmlException e)
			{
				pxmlReply = null;
				return CommCST.CST_ERR_MESSAGE_PREFIX + "INVALID_REPLY " + e.Message;
			}
			// A well-formed reply can still carry /x3webadmin/reply/error. In that case pxmlReply
			// stays set and the error text is returned with the prefix.
			XmlNode xmlError = pxmlReply.SelectSingleNode("/x3webadmin/reply/error");
			if (xmlError != null)
			{
				return CommCST.CST_ERR_MESSAGE_PREFIX + xmlError.InnerText;
			}
			return AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		/// Locks the component for this console: a lock file in its folder on its host, refused
		/// while another console holds it.
		/// </summary>
		public string AdxAdminLock(XmlDocument pxmlServer, SadFsq pSadFsq)
		{
			return adminLock(getComponentPath(pxmlServer), pSadFsq, true);
		}

		public string AdxAdminLock(IAdxComponent pComponent, SadFsq pSadFsq)
		{
			return adminLock(pComponent.Path, pSadFsq, true);
		}

		public string AdxAdminUnLock(XmlDocument pxmlServer, SadFsq pSadFsq)
		{
			return adminLock(getComponentPath(pxmlServer), pSadFsq, false);
		}

		public string AdxAdminUnLock(IAdxComponent pComponent, SadFsq pSadFsq)
		{
			return adminLock(pComponent.Path, pSadFsq, false);
		}

		/// <summary>
		/// The lock file, named CST_LOCK_FILENAME, sits in the component folder and holds the owner
		/// mark machine/user/process id.
		/// </summary>
		private string adminLock(string pstrPath, SadFsq pSadFsq, bool pbLock)
		{
			// The connection is opened only if needed and is left open for the caller.
			string strRet = pSadFsq.isServerConnected() ? AdxServeur.CST_RESPONSE_OK : pSadFsq.connect();
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				return strRet;
			}
			string strFile = pstrPath + (pSadFsq.PlateForm == ConfigCST.CST_UNIX ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP) + ConfigCST.CST_LOCK_FILENAME;
			string strOwner;
			// A lock file with a different non-empty mark refuses both lock and unlock, naming the
			// holder. A missing or empty file, or this console's own mark, lets the call go on.
			// Because the mark includes the process id, another run on the same machine and
			// account counts as another owner.
			if (pSadFsq.readFile(strFile, out strOwner) == AdxServeur.CST_RESPONSE_OK && strOwner.Trim() != "" && strOwner.Trim() != CST_LOCK_OWNER)
			{
				return _textHelper.getText("errComponentLocked") + " (" + strOwner.Trim() + ")";
			}
			if (pbLock)
			{
				// Locking writes this console's mark over any earlier one, so locking twice
				// succeeds.
				return pSadFsq.putFile(strFile, CST_LOCK_OWNER);
			}
			// Unlocking deletes the file only if it exists; a missing file gives OK.
			return pSadFsq.isFileExist(strFile) == AdxServeur.CST_RESPONSE_OK ? pSadFsq.delFile(strFile) : AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		/// The component's parameter definitions (getrepository) with the values of its
		/// configuration (getconfig, kept in the server document as ./getconfig until a panel
		/// drops it) as value_current, value_init, changed and updated.
		/// </summary>
		public virtual XmlDocument getXmlValueFromComponent(XmlDocument pxmlServer)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			Serveur srv = ServeurProvider.getServeur(pxmlServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
			// A new connection for this call; AdxAdminRequest opens it, and finally closes it on
			// every path, including exceptions.
			SadFsq fsq = new SadFsq(srv, _cfgConfig);
			try
			{
				XmlDocument xmlDico;
				// The getrepository reply is the document that is returned, with values added to
				// its param elements.
				string strRet = AdxAdminRequest(pxmlServer, fsq, getXmlRequest(pxmlServer, "getrepository"), out xmlDico);
				if (strRet != AdxServeur.CST_RESPONSE_OK)
				{
					// Failures throw ApplicationException here instead of returning an error
					// string.
					throw new ApplicationException(_textHelper.getText("errCommandLaunch") + "(getrepository)\r\n" + strRet);
				}
				// A ./getconfig element already in the server document is reused. Only when it is
				// absent is getconfig requested and its reply data copied in, so a second call on
				// the same document skips that request.
				XmlNode xmlValues = pxmlServer.DocumentElement.SelectSingleNode("./getconfig");
				if (xmlValues == null)
				{
					XmlDocument xmlConfig;
					strRet = AdxAdminRequest(pxmlServer, fsq, getXmlRequest(pxmlServer, "getconfig"), out xmlConfig);
					if (strRet != AdxServeur.CST_RESPONSE_OK)
					{
						throw new ApplicationException(_textHelper.getText("errCommandLaunch") + "(getconfig)\r\n" + strRet);
					}
					xmlValues = pxmlServer.DocumentElement.AppendChild(pxmlServer.CreateElement("getconfig"));
					xmlValues.InnerXml = xmlConfig.SelectSingleNode("/x3webadmin/reply/data").InnerXml;
				}
				foreach (XmlNode xmlParam in xmlDico.SelectNodes("/x3webadmin/reply/data/params/param"))
				{
					// The value is the first element anywhere under getconfig whose name equals
					// the param id.
					XmlNode xmlValue = xmlValues.SelectSingleNode(".//" + xmlParam.Attributes["id"].Value);
					string strValue = xmlValue == null ? "" : xmlValue.InnerText;
					// The ./default child is preferred; ./valueinit is used when there is none.
					XmlNode xmlDefault = xmlParam.SelectSingleNode("./default") ?? xmlParam.SelectSingleNode("./valueinit");
					string strDefault = xmlDefault == null ? "" : xmlDefault.InnerText;
					// Example: value "" with default "8080" gives value_current 8080, value_init
					// "" and changed True. Value "9000" gives value_current 9000, value_init 9000
					// and changed False.
					bool bFromDefault = strValue == "" && strDefault != "";
					setChild(xmlParam, "value_current", bFromDefault ? strDefault : strValue);
					setChild(xmlParam, "value_init", strValue);
					setChild(xmlParam, "changed", bFromDefault.ToString());
					// updated always starts as False at load time.
					setChild(xmlParam, "updated", bool.FalseString);
				}
				return xmlDico;
			}
			finally
			{
				fsq.close();
			}
		}

		private static void setChild(XmlNode pxmlNode, string pstrName, string pstrValue)
		{
			// An existing child is reused, so calling this again on the same param overwrites its
			// text instead of adding a second child.
			XmlNode xmlChild = pxmlNode.SelectSingleNode("./" + pstrName) ?? pxmlNode.AppendChild(pxmlNode.OwnerDocument.CreateElement(pstrName));
			xmlChild.InnerText = pstrValue;
		}

		/// <summary>
		/// The datatype of a parameter: prefix/datatypes/datatype[@id] named by the parameter's
		/// datatype (attribute or child), the datatype the parameter holds itself, or free text.
		/// </summary>
		public virtual XmlNode GetDatatypeForParam(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config pConfig)
		{
			// The datatype attribute takes precedence over a ./datatype child.
			XmlNode xmlType = pxmlNodeParam.Attributes["datatype"] ?? pxmlNodeParam.SelectSingleNode("./datatype");
			if (xmlType != null)
			{
				// A datatype element that holds its own ./type child is the datatype itself and is
				// returned as it is.
				if (xmlType.SelectSingleNode("./type") != null)
				{
					return xmlType;
				}
				// Otherwise its trimmed text is an id, looked up under pstrPrefix/datatypes.
				XmlNode xmlDatatype = pxmlDocDico.SelectSingleNode(pstrPrefix + "/datatypes/datatype[@id='" + xmlType.InnerText.Trim() + "']");
				if (xmlDatatype != null)
				{
					return xmlDatatype;
				}
			}
			// The fallback is a string datatype with type A and format K:250X, built in a new
			// document on each call.
			XmlDocument xmlString = new XmlDocument();
			xmlString.LoadXml("<datatype id=\"string\"><type>A</type><format>K:250X</format></datatype>");
			return xmlString.DocumentElement;
		}

		/// <summary>
		/// The Apache folders of the parameter's host as a choice list (type ME).
		/// </summary>
		public XmlNode GetDatatypeForParamApachedir(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config pConfig)
		{
			XmlNode xmlServer = pxmlNodeParam.SelectSingleNode("./servername");
			if (xmlServer == null)
			{
				// A param with no ./servername child gets its usual datatype.
				return GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, pConfig);
			}
			Serveur srv = ServeurProvider.getServeur(xmlServer.InnerText, _cfgConfig);
			if (!chargeServeur(srv, _cfgConfig))
			{
				// If the account dialog is left without OK, the result is null.
				return null;
			}
			SadFsq fsq = new SadFsq(srv, _cfgConfig);
			Hashtable tblDirs = new Hashtable();
			string strRet = fsq.connect();
			if (strRet == AdxServeur.CST_RESPONSE_OK)
			{
				strRet = ApachedirList(fsq, tblDirs, pConfig);
			}
			// close runs whether or not connect succeeded.
			fsq.close();
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				// A failure is shown in a message box titled with the node id, and the result is
				// null.
				MessageBox.Show(strRet, pstrNodeId, MessageBoxButtons.OK, MessageBoxIcon.Error);
				return null;
			}
			// The lower-cased language code becomes the element name of each option's label.
			string strLang = _textHelper.getLang().ToLower();
			StringBuilder sb = new StringBuilder("<datatype><type>ME</type><format>K:250X</format>");
			// Each option's value is the folder and its label is the table key, both XML-escaped.
			// Hashtable order is not defined, so the order of the options is not fixed.
			foreach (string strKey in tblDirs.Keys)
			{
				sb.Append("<option value=\"" + System.Security.SecurityElement.Escape((string)tblDirs[strKey]) + "\"><" + strLang + ">" + System.Security.SecurityElement.Escape(strKey) + "</" + strLang + "></option>");
			}
			XmlDocument xmlDoc = new XmlDocument();
			xmlDoc.LoadXml(sb.Append("</datatype>").ToString());
			return xmlDoc.DocumentElement;
		}

		/// <summary>
		/// The Apache installations of the host: name → folder. On Unix the folders holding
		/// conf/httpd.conf or apache2.conf; on Windows the Apache Software Foundation registry keys.
		/// </summary>
		public string ApachedirList(SadFsq pSadfsqCli, Hashtable ptblValues, Config pConfig)
		{
			if (pSadfsqCli.PlateForm == ConfigCST.CST_UNIX)
			{
				string strOut, strErr;
				// The shell loop prints each candidate folder that holds conf/httpd.conf or
				// apache2.conf. The final true gives the command a zero status even when the last
				// test fails.
				string strRet = pSadfsqCli.runCmd("for d in /etc/apache2 /etc/httpd /usr/local/apache2 /opt/apache2 /opt/httpd; do [ -f $d/conf/httpd.conf -o -f $d/apache2.conf ] && echo $d; done; true", out strOut, out strErr);
				if (strRet != AdxServeur.CST_RESPONSE_OK)
				{
					return strRet + "\r\n" + strErr;
				}
				foreach (string strDir in strOut.Split(new char[] { '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries))
				{
					// On Unix the folder is both the name and the value.
					ptblValues[strDir.Trim()] = strDir.Trim();
				}
				return AdxServeur.CST_RESPONSE_OK;
			}
			ArrayList lstKeys;
			// On Windows each subkey of the Apache key is a version. Its first ServerRoot value
			// becomes the entry "Apache <version>"; a version with no readable ServerRoot is
			// skipped.
			string strResp = GetRegistrySubKeys(pSadfsqCli, "SOFTWARE\\Apache Software Foundation\\Apache", out lstKeys);
			if (strResp != AdxServeur.CST_RESPONSE_OK)
			{
				return strResp;
			}
			foreach (string strVersion in lstKeys)
			{
				ArrayList lstRoot;
				if (GetRegistryValue(pSadfsqCli, "SOFTWARE\\Apache Software Foundation\\Apache\\" + strVersion, "ServerRoot", out lstRoot) == AdxServeur.CST_RESPONSE_OK && lstRoot.Count > 0)
				{
					ptblValues["Apache " + strVersion] = lstRoot[0];
				}
			}
			return AdxServeur.CST_RESPONSE_OK;
		}
		#endregion

		#region solution, services, rights, versions
		/// <summary>
		/// Writes the solution description (solution.xml, and solution.json beside it) to its
		/// ConfigPath on its host.
		/// </summary>
		public string SaveSolutionXmlAndJson(IAdxSolution padxSol, Config pConfig)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			// The host comes from the solution's Server; no account dialog is offered here.
			Serveur srv = ServeurProvider.getServeur(padxSol.Server, pConfig);
			SadFsq fsq = new SadFsq(srv, pConfig);
			string strRet = fsq.connect();
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				return strRet;
			}
			string strSep = fsq.PlateForm == ConfigCST.CST_UNIX ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP;
			XmlDocument xmlSol = padxSol.toXml();
			StringWriter sw = new StringWriter();
			XmlTextWriter xtw = new XmlTextWriter(sw);
			// The XML is written indented through a StringWriter before it is uploaded.
			xtw.Formatting = Formatting.Indented;
			xmlSol.WriteTo(xtw);
			strRet = fsq.putFile(padxSol.ConfigPath + strSep + "solution.xml", sw.ToString(), AdxServeur.ENCODING_UTF_8);
			// The JSON file is written only after the XML file succeeds; the first error is
			// returned after close.
			if (strRet == AdxServeur.CST_RESPONSE_OK)
			{
				strRet = fsq.putFile(padxSol.ConfigPath + strSep + "solution.json", toJson(xmlSol.DocumentElement), AdxServeur.ENCODING_UTF_8);
			}
			fsq.close();
			return strRet;
		}

		/// <summary>
		/// JSON form of an element: its attributes and children as members, text as a string.
		/// Children of the same name become an array.
		/// </summary>
		private static string toJson(XmlNode pxmlNode)
		{
			// A leaf is an element with no attributes whose first child is not an element. It
			// becomes a JSON string with backslash, quote, CR and LF escaped. Example: <a>x"y</a>
			// gives "x\"y".
			if (pxmlNode.Attributes.Count == 0 && !(pxmlNode.HasChildNodes && pxmlNode.FirstChild.NodeType == XmlNodeType.Element))
			{
				return "\"" + pxmlNode.InnerText.Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("\r", "\\r").Replace("\n", "\\n") + "\"";
			}
			ArrayList lstMembers = new ArrayList();
			foreach (XmlAttribute xmlAttr in pxmlNode.Attributes)
			{
				// Attributes become "@name" members, with only backslash and quote escaped.
				lstMembers.Add("\"@" + xmlAttr.Name + "\":\"" + xmlAttr.Value.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"");
			}
			ArrayList lstDone = new ArrayList();
			foreach (XmlNode xmlChild in pxmlNode.ChildNodes)
			{
				// Child elements are grouped by name, in order of first appearance; text nodes
				// next to element children are not written.
				if (xmlChild.NodeType != XmlNodeType.Element || lstDone.Contains(xmlChild.Name)) continue;
				lstDone.Add(xmlChild.Name);
				XmlNodeList xmlSame = pxmlNode.SelectNodes("./" + xmlChild.Name);
				if (xmlSame.Count == 1)
				{
					lstMembers.Add("\"" + xmlChild.Name + "\":" + toJson(xmlChild));
					continue;
				}
				ArrayList lstItems = new ArrayList();
				foreach (XmlNode xmlItem in xmlSame) lstItems.Add(toJson(xmlItem));
				// A repeated name becomes an array. Example: <s><c>1</c><c>2</c></s> gives
				// {"c":["1","2"]}.
				lstMembers.Add("\"" + xmlChild.Name + "\":[" + String.Join(",", (string[])lstItems.ToArray(typeof(string))) + "]");
			}
			// Attribute members come before child members.
			return "{" + String.Join(",", (string[])lstMembers.ToArray(typeof(string))) + "}";
		}

		/// <summary>
		/// OK when the service runs on the host, else the reason.
		/// </summary>
		public string isServiceStarted(string pstrService, string pstrHost)
		{
			Serveur srv = ServeurProvider.getServeur(pstrHost, _cfgConfig);
			if (!chargeServeur(srv, _cfgConfig))
			{
				// If the account dialog is left without OK, the connection-failure text is
				// returned.
				return _textHelper.getText("errConnectEchec");
			}
			SadFsq fsq = new SadFsq(srv, _cfgConfig);
			string strRet = fsq.connect();
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				return strRet;
			}
			string strOut, strErr;
			bool bUnix = fsq.PlateForm == ConfigCST.CST_UNIX;
			// On Unix, ps lists command names and grep -x keeps only whole-line matches. On
			// Windows, sc query reports the service's state.
			strRet = fsq.runCmd(bUnix ? "ps -e -o comm= | grep -x '" + pstrService + "'" : "sc query \"" + pstrService + "\"", out strOut, out strErr);
			// The connection is closed before the output is examined.
			fsq.close();
			// On Unix any output counts as running; on Windows the output must contain RUNNING.
			// Otherwise the message names the service, followed by stderr.
			bool bStarted = bUnix ? strOut.Trim() != "" : strOut.IndexOf("RUNNING") >= 0;
			return bStarted ? AdxServeur.CST_RESPONSE_OK : (_textHelper.getText("errServiceNotStarted") + " " + pstrService + "\r\n" + strErr);
		}

		/// <summary>
		/// OK when the account of the connection has administrator rights on its Windows host.
		/// </summary>
		public static string isUserAdmin(SadFsq pSadfsqCli, Config pConfig)
		{
			string strOut, strErr;
			// net session fails when the account lacks administrator rights. Any failure is
			// reported as missing rights, followed by stderr.
			string strRet = pSadfsqCli.runDosCmd("net session", out strOut, out strErr);
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				return RessourceHelper.getText(pConfig).getText("errUserNotAdmin") + "\r\n" + strErr;
			}
			return AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		/// The version of the component as its host's adxinstalls.xml holds it now.
		/// </summary>
		public bool getComponentVersion(IAdxComponent pComponent, out string pstrVersion, bool pbDisplay, Config pConfig)
		{
			pstrVersion = null;
			Serveur srv = ServeurProvider.getServeur(pComponent.ServerName, pConfig);
			CAdxInstall adxInstall;
			// When pbDisplay is set and a console exists, a wait alert stays up for the whole
			// lookup and is closed afterwards.
			if (pbDisplay && _console != null) _console.FastDialog.alert(IConsoleAlertIcon.Wait, _textHelper.getText("msgLoadVersion"));
			// Short-circuit: each step runs only if the one before it returned true.
			bool bOk = chargeServeur(srv, pConfig) && loadAdxInstall(out adxInstall, srv) && findVersion(adxInstall, pComponent, out pstrVersion);
			if (pbDisplay && _console != null) _console.FastDialog.closeAlert();
			return bOk;
		}

		private static bool findVersion(CAdxInstall padxInstall, IAdxComponent pComponent, out string pstrVersion)
		{
			pstrVersion = null;
			foreach (IAdxComponent comp in padxInstall.Components)
			{
				// Name, family and type must all match. A match whose version is null gives false.
				if (comp.Name == pComponent.Name && comp.Family == pComponent.Family && comp.Type == pComponent.Type)
				{
					pstrVersion = comp.Version;
					return pstrVersion != null;
				}
			}
			return false;
		}

		public bool getWebServerVersion(IAdxComponent pComponent, out string pstrVersion, bool pbDisplay, Config pConfig)
		{
			// The three version lookups share this one install-list read.
			return getComponentVersion(pComponent, out pstrVersion, pbDisplay, pConfig);
		}

		public bool getReportVersion(IAdxComponent pComponent, out string pstrVersion, bool pbDisplay, Config pConfig)
		{
			return getComponentVersion(pComponent, out pstrVersion, pbDisplay, pConfig);
		}

		public bool getRuntimeVersion(IAdxComponent pComponent, out string pstrVersion, bool pbDisplay, Config pConfig)
		{
			return getComponentVersion(pComponent, out pstrVersion, pbDisplay, pConfig);
		}
		#endregion

		#region remote registry (Windows hosts)
		/// <summary>
		/// Runs reg.exe on the host; on a Unix host there is no registry: the key is not found.
		/// </summary>
		private string regCommand(SadFsq pSadfsqCli, string pstrArgs, out string pstrOut)
		{
			// pstrOut is empty on every failure path.
			pstrOut = "";
			if (pSadfsqCli.PlateForm == ConfigCST.CST_UNIX)
			{
				return _textHelper.getText("errRegistryKeyNotFound");
			}
			string strErr;
			string strRet = pSadfsqCli.runDosCmd("reg " + pstrArgs, out pstrOut, out strErr);
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				// When stderr contains ERROR, the message starts with the key-not-found text;
				// AdxRegTest relies on that prefix to treat a missing key as no error.
				return (strErr.IndexOf("ERROR") >= 0 ? _textHelper.getText("errRegistryKeyNotFound") + " " : "") + strRet + "\r\n" + strErr;
			}
			return AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		/// The value of a registry value in both views, each entry tagged with its view ("32  " or
		/// "64  ") and a 4-character separator before the value.
		/// </summary>
		public string AdxRegRead(SadFsq pSadfsqCli, ArrayList plstValues, string pstrKey, string pstrValue, Config pConfig)
		{
			string strResult = null;
			// Both registry views are queried. The first failing view's error is kept and returned
			// only when neither view added a value. Example: 32 fails and 64 gives C:\d, so the
			// list gets "64   :  C:\d" and the result is OK.
			foreach (string strView in new string[] { "32", "64" })
			{
				string strOut;
				string strRet = regCommand(pSadfsqCli, "query \"HKLM\\" + pstrKey + "\" /v \"" + pstrValue + "\" /reg:" + strView, out strOut);
				if (strRet != AdxServeur.CST_RESPONSE_OK)
				{
					strResult = strResult ?? strRet;
					continue;
				}
				foreach (string strValue in regValues(strOut, pstrValue))
				{
					plstValues.Add(strView.PadRight(4) + " :  " + strValue);
				}
			}
			return plstValues.Count > 0 ? AdxServeur.CST_RESPONSE_OK : strResult;
		}

		private static ArrayList regValues(string pstrOut, string pstrValue)
		{
			ArrayList lst = new ArrayList();
			foreach (string strLine in pstrOut.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
			{
				string strTrim = strLine.Trim();
				// reg query prints value lines as name, REG_ type, then data. The part before REG_
				// must equal pstrValue, ignoring case, and nType > 0 requires a name before the
				// type. Example: "ServerRoot    REG_SZ    C:\d" gives "C:\d"; a value with no data
				// gives "".
				int nType = strTrim.IndexOf("REG_");
				if (nType > 0 && String.Compare(strTrim.Substring(0, nType).Trim(), pstrValue, true) == 0)
				{
					int nVal = strTrim.IndexOf(' ', nType);
					lst.Add(nVal < 0 ? "" : strTrim.Substring(nVal).Trim());
				}
			}
			return lst;
		}

		public string GetRegistryValue(SadFsq pSadfsqCli, string pstrKey, string pstrValue, out ArrayList plstValues)
		{
			plstValues = new ArrayList();
			string strOut;
			// No /reg option here, so reg uses its default view.
			string strRet = regCommand(pSadfsqCli, "query \"HKLM\\" + pstrKey + "\" /v \"" + pstrValue + "\"", out strOut);
			if (strRet == AdxServeur.CST_RESPONSE_OK)
			{
				plstValues = regValues(strOut, pstrValue);
			}
			return strRet;
		}

		public string GetRegistrySubKeys(SadFsq pSadfsqCli, string pstrKey, out ArrayList plstKeys)
		{
			plstKeys = new ArrayList();
			string strOut;
			string strRet = regCommand(pSadfsqCli, "query \"HKLM\\" + pstrKey + "\"", out strOut);
			if (strRet == AdxServeur.CST_RESPONSE_OK)
			{
				// Subkey lines start with the full key path, and the rest of the line is the
				// subkey name. Example: key SOFTWARE\K and line HKEY_LOCAL_MACHINE\SOFTWARE\K\2.4
				// give 2.4, matched ignoring case.
				string strPrefix = "HKEY_LOCAL_MACHINE\\" + pstrKey + "\\";
				foreach (string strLine in strOut.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
				{
					if (strLine.Trim().StartsWith(strPrefix, StringComparison.OrdinalIgnoreCase))
					{
						plstKeys.Add(strLine.Trim().Substring(strPrefix.Length));
					}
				}
			}
			return strRet;
		}

		/// <summary>
		/// Whether a value exists under the key; its lines go to the list. A missing key is no error.
		/// </summary>
		public string AdxRegTest(SadFsq pSadfsqCli, ArrayList plstValues, string pstrKey, string pstrValue, out bool pbExists, Config pConfig)
		{
			pbExists = false;
			string strOut;
			string strRet = regCommand(pSadfsqCli, "query \"HKLM\\" + pstrKey + "\"", out strOut);
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				// A missing key gives OK with pbExists false; any other failure is returned.
				return strRet.StartsWith(_textHelper.getText("errRegistryKeyNotFound")) ? AdxServeur.CST_RESPONSE_OK : strRet;
			}
			// Every non-blank output line is added to the list, whether or not it names the value.
			plstValues.AddRange(strOut.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries));
			pbExists = regValues(strOut, pstrValue).Count > 0;
			return AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		/// Imports a .reg text on the host.
		/// </summary>
		public string AdxRegImp(SadFsq pSadfsqCli, string pstrRegText, Config pConfig)
		{
			if (pSadfsqCli.PlateForm == ConfigCST.CST_UNIX)
			{
				return _textHelper.getText("errRegistryKeyNotFound");
			}
			// The .reg text goes to a randomly named file in the host's temporary folder, written
			// as UTF-16. The file is deleted whether or not the import succeeded.
			string strFile = pSadfsqCli.StrAdxDirTmp + ConfigCST.CST_WIN32_SEP + "imp" + Config.RANDOM_GENERATOR.Next() + ".reg";
			string strRet = pSadfsqCli.putFile(strFile, pstrRegText, "UTF-16");
			string strOut;
			if (strRet == AdxServeur.CST_RESPONSE_OK)
			{
				strRet = regCommand(pSadfsqCli, "import \"" + strFile + "\"", out strOut);
			}
			pSadfsqCli.delFile(strFile);
			return strRet;
		}

		/// <summary>
		/// Exports a key of the given view (/x64 or /x86) and brings the .reg file here.
		/// </summary>
		public string AdxRegExp(SadFsq pSadfsqCli, string pstrKey, string pstrView, out string pstrLocalRegFile, Config pConfig)
		{
			pstrLocalRegFile = null;
			string strFile = pSadfsqCli.StrAdxDirTmp + ConfigCST.CST_WIN32_SEP + "exp" + Config.RANDOM_GENERATOR.Next() + ".reg";
			string strOut;
			// A view ending in 86 exports the 32-bit view; any other view exports the 64-bit one.
			// /y overwrites an existing file.
			string strRet = regCommand(pSadfsqCli, "export \"HKLM\\" + pstrKey + "\" \"" + strFile + "\" /y /reg:" + (pstrView.EndsWith("86") ? "32" : "64"), out strOut);
			if (strRet != AdxServeur.CST_RESPONSE_OK)
			{
				return strRet;
			}
			// The local copy goes to the console's temporary folder under the same file name.
			// Backslashes become slashes so GetFileName finds the name whatever the local
			// separator is.
			pstrLocalRegFile = RessourceHelper.getTempDirectory(pConfig) + Config.PLATFORMSEP + Path.GetFileName(strFile.Replace('\\', '/'));
			strRet = pSadfsqCli.getFile(strFile, pstrLocalRegFile);
			// The remote file is deleted after the download, and the download's result is
			// returned.
			pSadfsqCli.delFile(strFile);
			return strRet;
		}
		#endregion

		#region icons and titles
		public static Icon getProductIcon(string pstrType, bool pbSmall, Config pConfig)
		{
			// The file name is the lower-cased type, then 16 or 32, then .ico; a null type uses
			// solution. Example: "Web" with pbSmall gives web16.ico.
			return (Icon)RessourceHelper.getResource(ResourceTypes.ICON, (pstrType == null ? "solution" : pstrType.ToLower()) + (pbSmall ? "16" : "32") + ".ico", pConfig);
		}

		public static Icon getProductIconSmall(string pstrType, Config pConfig)
		{
			return getProductIcon(pstrType, true, pConfig);
		}

		public static Icon getProductIconLarge(string pstrType, Config pConfig)
		{
			return getProductIcon(pstrType, false, pConfig);
		}

		public static string getProductLabel(string pstrType, Config pConfig)
		{
			string strLabel = RessourceHelper.getText(pConfig).getText("lblProduct" + pstrType);
			// A label starting with "@" is treated as missing, and the type itself is shown
			// instead.
			return strLabel.StartsWith("@") ? pstrType : strLabel;
		}

		/// <summary>
		/// Icon of a component by family, type and state: &lt;family&gt;16[_&lt;state&gt;].ico.
		/// </summary>
		public static Icon getComponentIco(string pstrFamily, string pstrType, CAdxComponentStatus pStatus, Config pConfig)
		{
			// ACTIVE adds no suffix; any other state adds its lower-cased name. Example: IDLE
			// gives <family>16_idle.ico.
			string strState = pStatus == CAdxComponentStatus.ACTIVE ? "" : "_" + pStatus.ToString().ToLower();
			return (Icon)RessourceHelper.getResource(ResourceTypes.ICON, pstrFamily.ToLower() + "16" + strState + ".ico", pConfig);
		}

		public static Icon getComponentIco(IAdxComponent pComponent, Config pConfig)
		{
			return getComponentIco(pComponent.Family, pComponent.Type, pComponent.Status, pConfig);
		}

		/// <summary>
		/// "&lt;family label&gt; &lt;type&gt; on &lt;server&gt;".
		/// </summary>
		public static string getComponentTitle(string pstrFamily, string pstrType, string pstrServer, Config pConfig)
		{
			IText txt = RessourceHelper.getText(pConfig);
			string strFamily = txt.getText("lblFamily" + pstrFamily);
			// Example: family F, type T, server S gives "<label of F> T <motOn text> S". An empty
			// type or server leaves its part out.
			return (strFamily.StartsWith("@") ? pstrFamily : strFamily) + (pstrType != null && pstrType != "" ? " " + pstrType : "")
				+ (pstrServer != null && pstrServer != "" ? " " + txt.getText("motOn") + " " + pstrServer : "");
		}

		public static string getComponentTitle(IAdxComponent pComponent, Config pConfig)
		{
			// A null component gives an empty title.
			return pComponent == null ? "" : getComponentTitle(pComponent.Family, pComponent.Type, pComponent.ServerName, pConfig);
		}

		/// <summary>
		/// The state of an installstatus text, whatever its case (idle, update, active).
		/// </summary>
		public static CAdxComponentStatus convertStatus(string pstrStatus)
		{
			// The text is trimmed and compared ignoring case. Null or unrecognized text gives
			// UNKNOW, and " Active " gives ACTIVE.
			switch ((pstrStatus ?? "").Trim().ToLower())
			{
				case "idle": return CAdxComponentStatus.IDLE;
				case "update": return CAdxComponentStatus.UPDATE;
				case "active": return CAdxComponentStatus.ACTIVE;
				default: return CAdxComponentStatus.UNKNOW;
			}
		}
		#endregion
	}
}
