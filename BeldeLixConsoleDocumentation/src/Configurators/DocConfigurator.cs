/*
 * Runs one configuration command for a documentation component on a remote server and reports
 * progress as an XML document. The constructor reads the component's module XML, builds a
 * key=value parameter string, derives the list of steps for the command and publishes a first
 * progress document with every step in "wait". launch then runs the steps in order. The steps
 * share one admin connection and edit the remote httpd.conf, run help compilers, update the
 * install descriptor, or update the solution and publication files. The progress document is
 * rebuilt before and after each step. Step results are the strings "ok", "warn" and "ko": a "warn"
 * still lets the next step run, while a "ko" stops the remaining steps, which stay in "wait".
 */
namespace BeldeLix.Console.Documentation.Configurators {
	using System;
	using System.Text;

	using BeldeLix.Console.AdxComponents;
	using BeldeLix.Console.Comm;
	using BeldeLix.Console.Comm.Client;
	using BeldeLix.Console.Resources;
	using BeldeLix.Console.Resources.Configuration;
	using BeldeLix.Console.Traces;

	using BeldeLix.Console.Configuration;
	using System.Xml;

	/// <summary>
	/// Callers reach it through IAdxConfigurator. The working methods are public or virtual, so a
	/// subclass can replace step creation, progress building or the whole launch sequence.
	/// </summary>
	public class DocConfigurator : IAdxConfigurator {
		/// <summary>
		/// Marker lines are computed once in the constructor from the module name attribute.
		/// AddApache writes them and delApache compares trimmed config lines against them, so both
		/// must produce exactly the same text.
		/// </summary>
		public readonly string strTopHeader;
		public readonly string strBottomHeader;
		/// <summary>
		/// Command names are compared by exact, case-sensitive equality in createSteps, launch and
		/// majadxinstall. Any other value yields no steps, and launch then only writes the trace
		/// and the end time.
		/// </summary>
		public const string CST_COMMAND_CONFIG = "config";
		public const string CST_COMMAND_UNCONFIG = "unconfig";
		public const string CST_COMMAND_COMPRESS = "compress";
		public const string CST_COMMAND_EXPAND = "expand";
		public const string CST_COMMAND_PUBLISH = "publish";
		public const string CST_COMMAND_UNPUBLISH = "unpublish";

		/// <summary>
		/// Used only to save a changed solution through SaveSolutionXmlAndJson.
		/// </summary>
		protected DocumentationCtrl _documentationCtrl;
		protected Config _cfgConfig;
		/// <summary>
		/// In-memory trace exposed as ConfiguratorTrace; every step reports its messages, warnings
		/// and errors here.
		/// </summary>
		protected MonitoredMemoryTrace _traceHelper;
		protected BeldeLix.Console.Resources.Texts.IText _txtHelper;

		/// <summary>
		/// Module XML of the component. AddApache writes the computed web URL into it and
		/// majadxinstall replaces it with the updated component's XML, so steps that run later read
		/// those changed values.
		/// </summary>
		protected XmlDocument _xmlDocumentation;

		protected string _strCommand;

		/// <summary>
		/// Solution the component is published to or withdrawn from; only DocPub reads it.
		/// </summary>
		protected IAdxSolution _solpublished;

		/// <summary>
		/// Connection to each solution's server in turn while majsolutionpubs loops, or to the
		/// published solution's server in DocPub. launch closes it at the end if it is set.
		/// </summary>
		protected AdxAdmin _adxAdmSolution;
		/// <summary>
		/// Connection to the documentation server, opened lazily by adxadminConnect and shared by
		/// every step.
		/// </summary>
		protected AdxAdmin _adxAdmAdxInstall;

		/// <summary>
		/// Current progress document, replaced as a whole by each createProgressFile call.
		/// </summary>
		protected XmlDocument _xmlProgress;
		protected string _strParameter;

		/// <summary>
		/// Parallel arrays indexed by step number: the display text and the status ("wait", "run",
		/// "ok", "warn" or "ko").
		/// </summary>
		protected string[] _lstStepState;
		protected string[] _lstStepText;
		/// <summary>
		/// Index of the step being run. The catch block in launch marks this entry "ko" when an
		/// exception escapes.
		/// </summary>
		protected int _nCurrentStep;

		/// <summary>
		/// Order matters here. _xmlDocumentation, _strCommand and _txtHelper must be set before the
		/// markers, parameters and steps are built, and createSteps must run before
		/// createProgressFile, which reads the step arrays. A module without a name attribute makes
		/// the constructor throw. For compress and expand, a module without a doc.files.language
		/// child does too.
		/// </summary>
		public DocConfigurator(XmlDocument pxmlCompDoc, string pstrCommand, IAdxSolution padxSol, DocumentationCtrl pdocCtrl, Config pConfig) {
			_documentationCtrl = pdocCtrl;
			_cfgConfig = pConfig;
			_txtHelper = RessourceHelper.getText(_cfgConfig);
			_traceHelper = new MonitoredMemoryTrace();
			_xmlDocumentation = pxmlCompDoc;
			_strCommand = pstrCommand;
			_solpublished = padxSol;
			strTopHeader = GetSectionHeader();
			strBottomHeader = GetSectionBottom();

			createParameters();
			createSteps();
			createProgressFile();
		}
		/// <summary>
		/// Rebuilds the whole progress document from the step arrays and then raises
		/// ProgressChanged. Because the document is rebuilt, endtime always starts empty. Example:
		/// two steps in "ok" and "run" give a progress element holding an empty endtime header,
		/// then two step elements whose status texts are ok and run.
		/// </summary>
		public virtual void createProgressFile() {
			StringBuilder bufProgressFile = new StringBuilder("<progress><header><endtime/></header>");
			for (int n = 0; n < _lstStepState.Length; n++) {
				bufProgressFile.Append("<step>");
				bufProgressFile.Append("<task>").Append(_lstStepText[n]).Append("</task>");
				bufProgressFile.Append("<status>").Append(_lstStepState[n]).Append("</status>");
				bufProgressFile.Append("</step>");
			}
			bufProgressFile.Append("</progress>");
			XmlDocument xmlProgressFile = new XmlDocument();
			xmlProgressFile.LoadXml(bufProgressFile.ToString());
			// The field is replaced rather than the old document edited, so a reference taken
			// earlier from XmlProgress keeps the old state. Handlers should read XmlProgress again
			// on each ProgressChanged.
			_xmlProgress = xmlProgressFile;
			OnProgressChanged(EventArgs.Empty);
		}
		/// <summary>
		/// Builds CRLF-separated key=value lines. The first line holds the command under
		/// software.lornetro.typeconfig, then comes one line per child element of /module with its
		/// local name and inner text, in document order. Example: command "config" and a module
		/// holding &lt;a&gt;x&lt;/a&gt;&lt;b&gt;y&lt;/b&gt; give
		/// "software.lornetro.typeconfig=config\r\na=x\r\nb=y\r\n".
		/// </summary>
		public virtual void createParameters() {
			StringBuilder bufParameters = new StringBuilder();
			bufParameters.Append("software.lornetro.typeconfig").Append("=").Append(_strCommand).Append("\r\n");
			XmlNodeList lstNodes = _xmlDocumentation.SelectNodes("/module/*");
			foreach (XmlNode nodDoc in lstNodes) {
				bufParameters.Append(nodDoc.LocalName).Append("=").Append(nodDoc.InnerText).Append("\r\n");
			}
			_strParameter = bufParameters.ToString();
		}
		/// <summary>
		/// launch advances _nCurrentStep through these labels in this exact order, so adding,
		/// removing or reordering a step here must be matched there. Step counts: publish and
		/// unpublish 1, config 3, unconfig 2, expand 3 plus one per language, compress 2 plus one
		/// per language. An unknown command gives an empty list.
		/// </summary>
		public virtual void createSteps() {
			System.Collections.ArrayList arrStep = new System.Collections.ArrayList();
			string[] lstLanguage = null;
			switch (_strCommand) {
				case CST_COMMAND_PUBLISH:
					arrStep.Add(_txtHelper.getText("lblStepMajAddPub"));
					break;
				case CST_COMMAND_UNPUBLISH:
					arrStep.Add(_txtHelper.getText("lblStepMajDelPub"));
					break;
				case CST_COMMAND_CONFIG:
					arrStep.Add(_txtHelper.getText("lblStepDocApache"));
					arrStep.Add(_txtHelper.getText("lblStepMajAdxIns"));
					arrStep.Add(_txtHelper.getText("lblStepMajPubs"));
					break;
				case CST_COMMAND_UNCONFIG:
					arrStep.Add(_txtHelper.getText("lblStepDocApache"));
					arrStep.Add(_txtHelper.getText("lblStepMajAdxIns"));
					break;
				case CST_COMMAND_EXPAND:
					arrStep.Add(_txtHelper.getText("lblStepDocApache"));
					// Blanks and outer semicolons are trimmed before splitting, so "FRA;ENG;"
					// gives FRA and ENG and expand gets five steps. launch splits the same text
					// the same way to keep indices aligned. An empty value still yields one entry,
					// the empty string.
					lstLanguage = _xmlDocumentation.SelectSingleNode("/module/doc.files.language").InnerText.Trim().Trim(';').Split(';');
					foreach (string strLang in lstLanguage) {
						arrStep.Add(_txtHelper.getText("lblStepExpDoc") + " - " + strLang);
					}
					arrStep.Add(_txtHelper.getText("lblStepMajAdxIns"));
					arrStep.Add(_txtHelper.getText("lblStepMajPubs"));
					break;
				case CST_COMMAND_COMPRESS:
					arrStep.Add(_txtHelper.getText("lblStepDocApache"));
					lstLanguage = _xmlDocumentation.SelectSingleNode("/module/doc.files.language").InnerText.Trim().Trim(';').Split(';');
					foreach (string strLang in lstLanguage) {
						arrStep.Add(_txtHelper.getText("lblStepCompDoc") + " - " + strLang);
					}
					arrStep.Add(_txtHelper.getText("lblStepMajAdxIns"));
					break;
			}

			_lstStepText = (string[])arrStep.ToArray(typeof(string));
			// The state array always has the same length as the text array.
			_lstStepState = new string[arrStep.Count];
			for (int n = 0; n < arrStep.Count; n++) {
				_lstStepState[n] = "wait";
			}
		}

		/// <summary>
		/// Raised after every progress rebuild and once more after the end time is filled in.
		/// Handlers run synchronously on the thread calling launch.
		/// </summary>
		public event EventHandler ProgressChanged;
		protected virtual void OnProgressChanged(EventArgs e) {
			if (ProgressChanged != null) {
				ProgressChanged(this, e);
			}
		}

		#region IAdxConfigurator - Membres
		/// <summary>
		/// Returns whichever progress document is current at the moment of the call.
		/// </summary>
		public XmlDocument XmlProgress {
			get {
				return _xmlProgress;
			}
		}
		/// <summary>
		/// Built once in the constructor; it is not rebuilt when later steps change the module XML.
		/// </summary>
		public string ConfiguratorParameters {
			get {
				return _strParameter;
			}
		}
		public IMonitoredTrace ConfiguratorTrace {
			get {
				return _traceHelper;
			}
		}
		/// <summary>
		/// Delegates to the virtual launch. Exceptions from the steps are caught there and reported
		/// through the trace and progress document, not rethrown.
		/// </summary>
		public void LaunchConfigurator() {
			launch();
		}
		#endregion
		public virtual void launch() {
			try {
				string strResponse = "ok";

				//========================================================
				//trace
				//========================================================
				_traceHelper.info("---------------------------------------------------------------------");
				switch (_strCommand) {
					case CST_COMMAND_PUBLISH:
						_traceHelper.info(_txtHelper.getText("lblStartMajPubDoc"));
						break;
					case CST_COMMAND_UNPUBLISH:
						_traceHelper.info(_txtHelper.getText("lblStartMajPubDoc"));
						break;
					case CST_COMMAND_CONFIG:
						_traceHelper.info(_txtHelper.getText("lblStartProgressDoc"));
						break;
					case CST_COMMAND_UNCONFIG:
						_traceHelper.info(_txtHelper.getText("lblStartUnConfigDoc"));
						break;
					case CST_COMMAND_EXPAND:
						_traceHelper.info(_txtHelper.getText("lblStartExpandDoc"));
						break;
					case CST_COMMAND_COMPRESS:
						_traceHelper.info(_txtHelper.getText("lblStartCompressDoc"));
						break;
					default:
						_traceHelper.info(_txtHelper.getText("lblStartProgressDoc"));
						break;
				}
				_traceHelper.info("---------------------------------------------------------------------");
				_traceHelper.info(_txtHelper.getText("lblStartProgress") + " " + System.DateTime.Now.ToString());
				//========================================================

				if (_strCommand == CST_COMMAND_CONFIG || _strCommand == CST_COMMAND_UNCONFIG) {
					//========================================================
					//chemin de la doc dans la conf apache
					//========================================================
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					// majapache stores the computed web URL in _xmlDocumentation, and
					// majadxinstall saves that XML, so this step must stay first.
					strResponse = majapache();
					_lstStepState[_nCurrentStep] = strResponse;
					createProgressFile();
					//===========================================
					//mise a jour de la liste des composants dispo
					//===========================================  
					if (strResponse == "ok" || strResponse == "warn") {
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						// majadxinstall replaces _xmlDocumentation with the stored component's
						// XML, which majsolutionpubs then copies into each solution.
						strResponse = majadxinstall();
						_lstStepState[_nCurrentStep] = strResponse;
						createProgressFile();
					}
					//===========================================
					//mise a jour des publications
					//===========================================  
					if (strResponse == "ok" && _strCommand == CST_COMMAND_CONFIG) {
						_nCurrentStep = 2;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strResponse = majsolutionpubs();
						_lstStepState[_nCurrentStep] = strResponse;
						createProgressFile();
					}
					//===========================================
				} else if (_strCommand == CST_COMMAND_COMPRESS || _strCommand == CST_COMMAND_EXPAND) {
					//========================================================
					//chemin de la doc dans la conf apache
					//========================================================
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					strResponse = majapache();
					_lstStepState[_nCurrentStep] = strResponse;
					createProgressFile();
					//========================================================
					//programme générique de décharge de la doc
					//(on suppose que la génération se fait par hhc.exe)
					//istorage.exe pour un CHM_compilé
					//hh.exe pour un CHM_compressé
					//========================================================
					string[] lstLanguage = _xmlDocumentation.SelectSingleNode("/module/doc.files.language").InnerText.Trim().Trim(';').Split(';');
					foreach (string strLang in lstLanguage) {
						// Once a language step returns "ko", the remaining languages are skipped
						// and keep "wait". compress and expand return "warn" when their command
						// fails, so only a failed connection stops this loop.
						if (strResponse == "ok" || strResponse == "warn") {
							_nCurrentStep++;
							_lstStepState[_nCurrentStep] = "run";
							createProgressFile();
							if (_strCommand == CST_COMMAND_COMPRESS) {
								strResponse = compress(strLang);
							} else if (_strCommand == CST_COMMAND_EXPAND) {
								strResponse = expand(strLang);
							}
							_lstStepState[_nCurrentStep] = strResponse;
							createProgressFile();
						}
					}
					//===========================================
					//mise a jour de la liste des composants dispo
					//===========================================  
					if (strResponse == "ok" || strResponse == "warn") {
						// The index follows the last language step, matching createSteps when
						// every language ran. If one was skipped, this block is skipped too,
						// because strResponse is "ko".
						_nCurrentStep++;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strResponse = majadxinstall();
						_lstStepState[_nCurrentStep] = strResponse;
						createProgressFile();
					}
					//===========================================
					//mise a jour des publications
					//===========================================  
					if (strResponse == "ok" && _strCommand == CST_COMMAND_EXPAND) {
						_nCurrentStep++;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strResponse = majsolutionpubs();
						_lstStepState[_nCurrentStep] = strResponse;
						createProgressFile();
					}
					//===========================================
				} else if (_strCommand == CST_COMMAND_PUBLISH) {
					//========================================================
					//mise a jour des publications
					//========================================================
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					// DocPub handles both publish and unpublish and chooses by _strCommand.
					strResponse = DocPub();
					_lstStepState[_nCurrentStep] = strResponse;
					createProgressFile();
				} else if (_strCommand == CST_COMMAND_UNPUBLISH) {
					//========================================================
					//mise a jour des publications
					//========================================================
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					strResponse = DocPub();
					_lstStepState[_nCurrentStep] = strResponse;
					createProgressFile();
				}

				//==================================
				//fermeture des ports
				//==================================
				if (_adxAdmAdxInstall != null) {
					_adxAdmAdxInstall.close();
				}
				if (_adxAdmSolution != null) {
					_adxAdmSolution.close();
				}

				//========================================================
				//trace
				//========================================================
				_traceHelper.info(_txtHelper.getText("lblEndProgress") + " " + System.DateTime.Now.ToString());
				_traceHelper.info("---------------------------------------------------------------------");
				switch (_strCommand) {
					case CST_COMMAND_PUBLISH:
						_traceHelper.info(_txtHelper.getText("lblEndMajPubDoc"));
						break;
					case CST_COMMAND_UNPUBLISH:
						_traceHelper.info(_txtHelper.getText("lblEndMajPubDoc"));
						break;
					case CST_COMMAND_CONFIG:
						_traceHelper.info(_txtHelper.getText("lblEndProgressDoc"));
						break;
					case CST_COMMAND_UNCONFIG:
						_traceHelper.info(_txtHelper.getText("lblEndUnConfigDoc"));
						break;
					case CST_COMMAND_EXPAND:
						_traceHelper.info(_txtHelper.getText("lblEndExpandDoc"));
						break;
					case CST_COMMAND_COMPRESS:
						_traceHelper.info(_txtHelper.getText("lblEndCompressDoc"));
						break;
					default:
						_traceHelper.info(_txtHelper.getText("lblEndProgressDoc"));
						break;
				}
				_traceHelper.info("---------------------------------------------------------------------");
				// The end time is written after the last createProgressFile call because each
				// rebuild clears it. The extra ProgressChanged announces completion.
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = System.DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);
				//========================================================
			} catch (Exception exception) {
				//==================================
				//fermeture des ports
				//==================================
				if (_adxAdmAdxInstall != null) {
					_adxAdmAdxInstall.close();
				}
				if (_adxAdmSolution != null) {
					_adxAdmSolution.close();
				}
				// Marks the step that was running when the exception escaped as "ko"; later steps
				// keep "wait". The exception message goes to the trace, and the stack trace only
				// when Config.GDEBUG is set.
				_lstStepState[_nCurrentStep] = "ko";
				createProgressFile();
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = System.DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);
				_traceHelper.fatal("configuration aborted");
				_traceHelper.fatal(exception.Message);
				if (Config.GDEBUG) {
					_traceHelper.fatal(exception.StackTrace);
				}
			}
		}
		//-- PRIVATE METHOD
		#region adxadminConnect()
		private string adxadminConnect() {
			// Opens the documentation server connection on first use, with the server named by
			// component.doc.servername; every step shares that one session. Once the field is set,
			// calls return OK at once. Returns AdxServeur.CST_RESPONSE_NOK when the AdxAdmin
			// object cannot be created, otherwise the reply of connect().
			string strResponse = "";
			if (_adxAdmAdxInstall == null) {
				Serveur serveurDB = ServeurProvider.getServeur(_xmlDocumentation.SelectSingleNode("/module/component.doc.servername").InnerText, _cfgConfig);
				try {
					_adxAdmAdxInstall = new AdxAdmin(serveurDB.getHostName(), serveurDB.getPort(), serveurDB.getUser(), serveurDB.getPwd(), _cfgConfig);
				} catch (Exception exception) {
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin"));
					_traceHelper.error(exception.Message);
					return AdxServeur.CST_RESPONSE_NOK;
				}
				strResponse = _adxAdmAdxInstall.connect();
				if (strResponse != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin"));
					_traceHelper.error(strResponse);
					return strResponse;
				}
				return strResponse;
			} else {
				return AdxServeur.CST_RESPONSE_OK;
			}
		}
		#endregion
		/// <summary>
		/// Builds one shell argument with CR and LF removed, so a value cannot begin a new command
		/// line. On Unix it wraps the value in single quotes and turns each embedded quote into
		/// '\'' (a'b becomes 'a'\''b'). On Windows it wraps the value in double quotes and drops
		/// embedded double quotes (a"b becomes "ab"). Null gives an empty quoted argument.
		/// </summary>
		private static string quoteCmdArg(string pstrValue, bool pbUnix) {
			string strValue = (pstrValue == null ? "" : pstrValue).Replace("\r", "").Replace("\n", "");
			if (pbUnix) {
				return "'" + strValue.Replace("'", "'\\''") + "'";
			}
			return "\"" + strValue.Replace("\"", "") + "\"";
		}
		/// <summary>
		/// Removes this module's block from the remote httpd.conf under doc.files.apachedir. It
		/// copies the file to a .sav beside it (a failed copy is only traced), downloads it to a
		/// local temp file, rebuilds it without the lines from strTopHeader through
		/// strBottomHeader, and uploads it in ISO-8859-1. With an empty apachedir nothing is
		/// touched and "ok" is returned.
		/// </summary>
		public string delApache() {
			string resCode;
			string strToken, strErr;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginDelApachePub"));
			if (_xmlDocumentation.SelectSingleNode("/module/doc.files.apachedir").InnerText != "") {
				string strApacheDir = _xmlDocumentation.SelectSingleNode("/module/doc.files.apachedir").InnerText;
				string strConfFileRemote = strApacheDir;
				// A number from Config.RANDOM_GENERATOR gives each download its own local file
				// name.
				string strTmpFileLocal = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".dat";
				string strCmdSav = "";
				string strNewLine;
				if (_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX) {
					strNewLine = "\n";
					strConfFileRemote += ConfigCST.CST_UNIX_SEP + "conf" + ConfigCST.CST_UNIX_SEP + "httpd.conf";
					strCmdSav = "cp " + quoteCmdArg(strConfFileRemote, true) + " " + quoteCmdArg(strConfFileRemote + ".sav", true);
				} else {
					strNewLine = "\r\n";
					strConfFileRemote += ConfigCST.CST_WIN32_SEP + "conf" + ConfigCST.CST_WIN32_SEP + "httpd.conf";
					strCmdSav = "copy " + quoteCmdArg(strConfFileRemote, false) + " " + quoteCmdArg(strConfFileRemote + ".sav", false);
				}

				//Sauvegarde du fichier de conf httpd
				_traceHelper.info(_txtHelper.getText("msgApacheConfBackup"));
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmdSav, out strToken, out strErr);
				if (resCode != AdxServeur.CST_RESPONSE_OK || strErr != "") {
					_traceHelper.error(_txtHelper.getText("errApacheConfBackup"));
					_traceHelper.error(resCode);
					_traceHelper.error(strErr);
				}

				//Lecture du fichier de conf dans un fichier temporaire
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.getFile(strConfFileRemote, strTmpFileLocal);
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errApacheGetConf"));
					_traceHelper.error(resCode);
					return "ko";
				}
				//lecture du fichier temporaire + memorisation en mémoire
				//ecriture sur le serveur
				System.Text.StringBuilder bufNewConfFile = new System.Text.StringBuilder();
				try {
					bool bWriteConf = true;
					using (System.IO.StreamReader fileReader = new System.IO.StreamReader(strTmpFileLocal, true)) {
						while (fileReader.Peek() >= 0) {
							// Lines are trimmed before the comparison and written back trimmed, so
							// indentation across the whole file is lost. Line endings become those
							// of the server platform. If a top marker has no matching bottom
							// marker, every line after it is dropped. The marker lines themselves
							// are never written.
							string strLineSource = fileReader.ReadLine().Trim();
							if (strLineSource == strTopHeader) {
								bWriteConf = false;
							} else if (strLineSource == strBottomHeader) {
								bWriteConf = true;
							} else if (bWriteConf) {
								bufNewConfFile.Append(strLineSource).Append(strNewLine);
							}
						}
					}
				} catch (Exception exception) {
					_traceHelper.error(_txtHelper.getText("errApacheReadConf"));
					_traceHelper.error(exception);
					return "ko";
				}
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.putFile(strConfFileRemote, bufNewConfFile.ToString(), AdxServeur.ENCODING_ISO_8859_1);
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errApachePutConf"));
					_traceHelper.error(resCode);
					return "ko";
				}
			}

			_traceHelper.info(_txtHelper.getText("msgEndDelApachePub"));
			return "ok";
		}
		/// <summary>
		/// The marker embeds the module's name attribute, so each documentation module owns its own
		/// block, and removing one leaves the others in place.
		/// </summary>
		public string GetSectionHeader() {
			return "#A_D_O_N_I_X_" + "Documentation" + "_Alias_START : " + _xmlDocumentation.SelectSingleNode("/module").Attributes["name"].InnerText + " #";
		}
		public string GetSectionBottom() {
			return "#A_D_O_N_I_X_" + "Documentation" + "_Alias_END : " + _xmlDocumentation.SelectSingleNode("/module").Attributes["name"].InnerText + " #";
		}
		/// <summary>
		/// Appends a fresh block for this module to the end of the remote httpd.conf, after the
		/// same backup and download as delApache. majapache calls delApache first, so repeated
		/// configuration does not pile up blocks. The method then derives the public URL and stores
		/// it in the module XML.
		/// </summary>
		public string AddApache() {
			string resCode;
			string strToken, strSep, strErr;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginAddApachePub"));
			if (_xmlDocumentation.SelectSingleNode("/module/doc.files.apachedir").InnerText != "") {
				string strApacheDir = _xmlDocumentation.SelectSingleNode("/module/doc.files.apachedir").InnerText;
				string strConfFileRemote = strApacheDir;
				string strTmpFileLocal = RessourceHelper.getTempDirectory(_cfgConfig) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".dat";
				string strCmdSav = "";
				string strNewLine;
				if (_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX) {
					strSep = ConfigCST.CST_UNIX_SEP;
					strNewLine = "\n";
					strConfFileRemote += ConfigCST.CST_UNIX_SEP + "conf" + ConfigCST.CST_UNIX_SEP + "httpd.conf";
					strCmdSav = "cp " + quoteCmdArg(strConfFileRemote, true) + " " + quoteCmdArg(strConfFileRemote + ".sav", true);
				} else {
					strSep = ConfigCST.CST_WIN32_SEP;
					strNewLine = "\r\n";
					strConfFileRemote += ConfigCST.CST_WIN32_SEP + "conf" + ConfigCST.CST_WIN32_SEP + "httpd.conf";
					strCmdSav = "copy " + quoteCmdArg(strConfFileRemote, false) + " " + quoteCmdArg(strConfFileRemote + ".sav", false);
				}

				//Sauvegarde du fichier de conf httpd
				_traceHelper.info(_txtHelper.getText("msgApacheConfBackup"));
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmdSav, out strToken, out strErr);
				if (resCode != AdxServeur.CST_RESPONSE_OK || strErr != "") {
					_traceHelper.error(_txtHelper.getText("errApacheConfBackup"));
					_traceHelper.error(resCode);
					_traceHelper.error(strErr);
				}

				//Lecture du fichier de conf dans un fichier temporaire
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.getFile(strConfFileRemote, strTmpFileLocal);
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errApacheGetConf"));
					_traceHelper.error(resCode);
					return "ko";
				}
				//lecture du fichier temporaire + memorisation en mémoire
				//insertion des nouvelles parties
				//ecriture sur le serveur
				System.Text.StringBuilder bufNewConfFile = new System.Text.StringBuilder();
				try {
					using (System.IO.StreamReader fileReader = new System.IO.StreamReader(strTmpFileLocal, true)) {
						bufNewConfFile.Append(fileReader.ReadToEnd());
					}
				} catch (Exception exception) {
					_traceHelper.error(_txtHelper.getText("errApacheReadConf"));
					_traceHelper.error(exception);
					return "ko";
				}
				// The block sits between the two marker lines. It maps the URL path /AdxDoc_<name>
				// to component.doc.path and opens that directory for reading.
				bufNewConfFile.Append(strNewLine).Append(strNewLine);
				bufNewConfFile.Append(strTopHeader).Append(strNewLine);
				bufNewConfFile.Append("#").Append(strNewLine);
				bufNewConfFile.Append("Alias /AdxDoc_").Append(_xmlDocumentation.SelectSingleNode("/module").Attributes["name"].InnerText).Append(" ").
					Append("\"").Append(_xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText).Append("\"").Append(strNewLine);
				bufNewConfFile.Append("#").Append(strNewLine);
				bufNewConfFile.Append("   <Directory \"").Append(_xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText).Append("\">").Append(strNewLine);
				bufNewConfFile.Append("      AddDefaultCharset Off").Append(strNewLine);
				bufNewConfFile.Append("      Options Indexes FollowSymlinks MultiViews").Append(strNewLine);
				bufNewConfFile.Append("      AllowOverride None").Append(strNewLine);
				bufNewConfFile.Append("      Order allow,deny").Append(strNewLine);
				bufNewConfFile.Append("      Allow from all").Append(strNewLine);
				bufNewConfFile.Append("   </Directory>").Append(strNewLine);
				bufNewConfFile.Append("#").Append(strNewLine);
				//on tente de capter aussi les majuscules
				string strDocL4GDirectory = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText;
				// The separator is added only when missing, so "D:\doc" and "D:\doc\" both give
				// "D:\doc\*\L4G", a wildcard over the L4G subfolder of every folder below the
				// path.
				if (!strDocL4GDirectory.EndsWith(strSep)) {
					strDocL4GDirectory += strSep;
				}
				strDocL4GDirectory = strDocL4GDirectory + "*" + strSep + "L4G";
				// The LoadModule line sits inside a negated IfModule, so the module is loaded only
				// when it is not loaded already.
				bufNewConfFile.Append("   <IfModule !mod_speling.c>").Append(strNewLine);
				bufNewConfFile.Append("       LoadModule speling_module modules/mod_speling.so").Append(strNewLine);
				bufNewConfFile.Append("   </IfModule>").Append(strNewLine);
				bufNewConfFile.Append("   <Directory \"").Append(strDocL4GDirectory).Append("\">").Append(strNewLine);
				bufNewConfFile.Append("      CheckSpelling On").Append(strNewLine);
				bufNewConfFile.Append("      AddDefaultCharset Off").Append(strNewLine);
				bufNewConfFile.Append("      Options Indexes FollowSymlinks MultiViews").Append(strNewLine);
				bufNewConfFile.Append("      AllowOverride None").Append(strNewLine);
				bufNewConfFile.Append("      Order allow,deny").Append(strNewLine);
				bufNewConfFile.Append("      Allow from all").Append(strNewLine);
				bufNewConfFile.Append("   </Directory>").Append(strNewLine);
				bufNewConfFile.Append("#").Append(strNewLine);
				bufNewConfFile.Append(strBottomHeader).Append(strNewLine);
				bufNewConfFile.Append(strNewLine).Append(strNewLine);
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.putFile(strConfFileRemote, bufNewConfFile.ToString(), AdxServeur.ENCODING_ISO_8859_1);
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errApachePutConf"));
					_traceHelper.error(resCode);
					return "ko";
				}

				//reconstruction du lien vers le serveur
				string strWebPathURL;
				strWebPathURL = "/AdxDoc_" + _xmlDocumentation.SelectSingleNode("/module").Attributes["name"].InnerText;
				string strRelativePort = "";
				using (System.IO.StringReader reader = new System.IO.StringReader(bufNewConfFile.ToString())) {
					while (reader.Peek() > -1) {
						string strLine = reader.ReadLine().Trim();
						if (strLine.StartsWith("Listen ")) {
							strLine = strLine.Substring(7).Trim();
							strRelativePort = strLine.Split()[0];
							if (strRelativePort.IndexOf(':') > -1) {
								strRelativePort = strRelativePort.Split(':')[1];
							}
							strRelativePort = ":" + strRelativePort;
						}
					}
				}
				strWebPathURL = "http://" + _adxAdmAdxInstall.getHostName() + strRelativePort + strWebPathURL;
				_xmlDocumentation.SelectSingleNode("/module/doc.files.clientwebaccessurl").InnerText = strWebPathURL;
				if (_xmlDocumentation.SelectSingleNode("/module/doc.files.accesspath").InnerText == null || _xmlDocumentation.SelectSingleNode("/module/doc.files.accesspath").InnerText.Trim() == "") {
					_xmlDocumentation.SelectSingleNode("/module/doc.files.accesspath").InnerText = strWebPathURL;
				}
			}

			_traceHelper.info(_txtHelper.getText("msgEndAddApachePub"));
			return "ok";
		}
		/// <summary>
		/// On a Unix host nothing is run: a warning is traced and "warn" is returned. On Windows
		/// the service name depends on whether bin\httpd.exe exists under apachedir: present means
		/// Apache2.2, absent means Apache2. Stop and start are sent as two lines of one command.
		/// Any error output gives "warn", which launch treats as non-fatal.
		/// </summary>
		public string RestartApache() {
			string resCode;
			string strToken, strErr;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginReloadApache"));
			//relancer Apache
			if (_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX) {
				_traceHelper.warning(_txtHelper.getText("warnApacheUnixReload"));

				return "warn";
			} else {
				//stop et restart du service
				//on essaye apache2.2 puis apache2
				string strCmd;
				if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExistDos(_xmlDocumentation.SelectSingleNode("/module/doc.files.apachedir").InnerText + "\\" + "bin" + "\\" + "httpd.exe") == AdxServeur.CST_RESPONSE_OK) {
					strCmd = "net stop Apache2.2" + "\r\n" +
						"net start Apache2.2";
				} else {
					strCmd = "net stop Apache2" + "\r\n" +
						"net start Apache2";
				}
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd, out strToken, out strErr);
				if (resCode != AdxServeur.CST_RESPONSE_OK || strErr != "") {
					_traceHelper.warning(_txtHelper.getText("warnApacheWin32Reload"));
					_traceHelper.warning(resCode);
					_traceHelper.warning(strErr);
					return "warn";
				}
			}
			_traceHelper.info(_txtHelper.getText("msgEndReloadApache"));
			return "ok";
		}
		/// <summary>
		/// Groups the web server work into step 0. Unconfig only removes the block, while the other
		/// commands remove and then re-add it. The restart runs only when the previous call gave
		/// "ok", so a "ko" from delApache skips both later calls. With no apachedir configured, the
		/// step reports "ok" without touching the server.
		/// </summary>
		public string majapache() {
			string resCode;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			if (_xmlDocumentation.SelectSingleNode("/module/doc.files.apachedir").InnerText != "") {
				_traceHelper.info(_txtHelper.getText("msgBeginMajApachePub"));

				resCode = delApache();
				// For unconfig the add is skipped, which leaves the file without any block for
				// this module.
				if (_strCommand != CST_COMMAND_UNCONFIG && resCode == "ok") {
					resCode = AddApache();
				}
				if (resCode == "ok") {
					resCode = RestartApache();
				}

				_traceHelper.info(_txtHelper.getText("msgEndMajApachePub"));
			} else {
				_traceHelper.info(_txtHelper.getText("msgNoDocApache"));
				resCode = "ok";
			}

			return resCode;
		}
		/// <summary>
		/// Copies the updated module into every solution listed in the publication file stored
		/// beside the documentation. No file means nothing is published yet, and the result is
		/// "ok". For each solution it connects to that solution's server, reads solution.xml under
		/// ConfigPath, finds the matching component, refreshes it from _xmlDocumentation and saves
		/// it through _documentationCtrl. A failure on one solution sets the result to "warn" and
		/// moves on; "ko" comes only from reaching or reading the publication list.
		/// </summary>
		public string majsolutionpubs() {
			string strResult = "ok";
			string resCode;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginMajSolsPub"));
			string xmlPathFile = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText;
			if (_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX) {
				xmlPathFile = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText + ConfigCST.CST_UNIX_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME;
			} else {
				xmlPathFile = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText + ConfigCST.CST_WIN32_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME;
			}
			if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(xmlPathFile) != AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.info(_txtHelper.getText("msgPubsFileNotExist"));
				return "ok";
			}

			_traceHelper.info(_txtHelper.getText("msgLoadPubsFile"));
			byte[] bufFileContent = null;
			//lecture du fichier de solutions
			resCode = _adxAdmAdxInstall.AdxSadfsqCli.getFile(xmlPathFile, out bufFileContent);
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errLoadPubFile"));
				_traceHelper.error(resCode);
				return "ko";
			}
			//chargement du fichier de liste des solutions sous forme xml
			XmlDocument xmlSolList = new XmlDocument();
			// With XmlResolver set to null, the parser does not fetch external resources named in
			// the downloaded file.
			xmlSolList.XmlResolver = null;
			try {
				xmlSolList.Load(new System.IO.MemoryStream(bufFileContent));
			} catch (Exception exception) {
				_traceHelper.error(_txtHelper.getText("errInvalidXml"));
				_traceHelper.error(exception.Message);
				return "ko";
			}
			//création de la liste des solutions
			CAdxSolutionList adxSolList = new CAdxSolutionList(xmlSolList, _cfgConfig);
			//mise a jour de toutes les solutions de cette liste
			foreach (IAdxSolution adxSolItem in adxSolList.Values) {
				// _adxAdmSolution is reassigned on every pass. Once connect has succeeded, each
				// path closes it before moving to the next solution.
				Serveur serveurDBSol = ServeurProvider.getServeur(adxSolItem.Server, _cfgConfig);
				try {
					_adxAdmSolution = new AdxAdmin(serveurDBSol.getHostName(), serveurDBSol.getPort(), serveurDBSol.getUser(), serveurDBSol.getPwd(), _cfgConfig);
				} catch (Exception exception) {
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurDBSol.getHostName() + ")");
					_traceHelper.error(exception.Message);
					strResult = "warn";
					continue;
				}
				resCode = _adxAdmSolution.connect();
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurDBSol.getHostName() + ")");
					_traceHelper.error(resCode);
					strResult = "warn";
					continue;
				}
				string strSolPath = adxSolItem.ConfigPath;
				if (_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX) {
					strSolPath += ConfigCST.CST_UNIX_SEP + "solution.xml";
				} else {
					strSolPath += ConfigCST.CST_WIN32_SEP + "solution.xml";
				}

				//chargement du fichier de la solutions sous forme xml
				_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + adxSolItem.Name + ")");
				bufFileContent = null;
				resCode = _adxAdmSolution.AdxSadfsqCli.getFile(strSolPath, out bufFileContent);
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					//le fichier n'existe pas/maj impossible
					_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
					_traceHelper.error(resCode);
					_adxAdmSolution.close();
					strResult = "warn";
					continue;
				}
				//chargement du fichier de la solutions sous forme xml
				XmlDocument xmlSol = new XmlDocument();
				xmlSol.XmlResolver = null;
				try {
					xmlSol.Load(new System.IO.MemoryStream(bufFileContent));
				} catch (Exception exception) {
					_traceHelper.error(_txtHelper.getText("errInvalidXml"));
					_traceHelper.error(exception.Message);
					_adxAdmSolution.close();
					strResult = "warn";
					continue;
				}
				CAdxSolution adxSolContent = new CAdxSolution(_cfgConfig);
				adxSolContent.fromXml(xmlSol);
				CAdxSolution adxSolUpdated = new CAdxSolution(_cfgConfig);
				adxSolUpdated.fromXml(xmlSol);

				//==============
				//mise à jour du composant de la solution
				//==============
				CAdxComponent adxComp = new CAdxComponent(_xmlDocumentation, _cfgConfig);
				//==============
				//on cherche le composant dans la solution
				//==============
				IAdxComponent adxCompItem = null;
				foreach (IAdxComponent adxCompTmp in adxSolContent.Components) {
					// Host names are compared after Serveur.getFullHostName, so a short name and a
					// fully qualified name for the same host still match.
					if (adxCompTmp.Name == adxComp.Name &&
						adxCompTmp.Type == adxComp.Type &&
						adxCompTmp.Family == adxComp.Family &&
						Serveur.getFullHostName(adxCompTmp.ServerName, _cfgConfig) == Serveur.getFullHostName(adxComp.ServerName, _cfgConfig)) {
						adxCompItem = adxCompTmp;
						break;
					}
				}
				//==============
				//on fait la maj si le composant à été trouvé sinon on ignore
				//==============
				if (adxCompItem == null) {
					_traceHelper.error(_txtHelper.getText("errComponentNotFound"));
					_adxAdmSolution.close();
					strResult = "warn";
					continue;
				} else {
					//==================================================================================================
					//==============
					//mise à jour du composant trouvé
					//==============
					adxCompItem.fromXml(_xmlDocumentation);
					resCode = _documentationCtrl.SaveSolutionXmlAndJson(adxSolContent, _cfgConfig);
					if (resCode != AdxServeur.CST_RESPONSE_OK) {
						_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + resCode);
						_adxAdmSolution.close();
						strResult = "warn";
						continue;
					}
					_adxAdmSolution.close();
				}
			}

			_traceHelper.info(_txtHelper.getText("msgEndMajSolsPub"));
			return strResult;
		}
		/// <summary>
		/// Writes the module's current values into the install descriptor on the documentation
		/// server. The component is matched by the module name attribute and family "DOC". The loop
		/// does not stop at a match, so the last match is used. The command then sets a status:
		/// config "active", unconfig "idle", expand doc.files.bexpanded "True"; compress sets
		/// nothing extra.
		/// </summary>
		public string majadxinstall() {
			string resCode;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginAdxInsUpdate"));

			CAdxInstall adxInstall = null;
			resCode = _adxAdmAdxInstall.getAdxInstall(out adxInstall);
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errCanGetAdxInstall"));
				_traceHelper.error(resCode);
				return "ko";
			}
			//chargement de l'objet SOURCE du composant à modifier/supprimer
			IAdxComponent adxComp = null;
			string strsrc = _xmlDocumentation.SelectSingleNode("/module").Attributes["name"].InnerText;
			foreach (IAdxComponent adxNextComp in adxInstall.Components) {
				if ((adxNextComp.Name == strsrc) && (adxNextComp.Family == "DOC")) {
					adxComp = adxNextComp;
				}
			}
			//le composant DOC n'est pas trouve
			if (adxComp == null) {
				_traceHelper.error(_txtHelper.getText("errCompNotFoundAdxInstall"));
				_traceHelper.error(resCode);
				return "ko";
			}

			//mise à jour de l'objet
			XmlDocument xmlTemp = new XmlDocument();
			// /module is copied into a document of its own, so fromXml receives a document whose
			// root is the module element.
			xmlTemp.LoadXml(_xmlDocumentation.SelectSingleNode("/module").OuterXml);
			adxComp.fromXml(xmlTemp);
			if (_strCommand == CST_COMMAND_CONFIG) {
				adxComp.dictionnarySet("component.doc.installstatus", "active");
			} else if (_strCommand == CST_COMMAND_UNCONFIG) {
				adxComp.dictionnarySet("component.doc.installstatus", "idle");
			} else if (_strCommand == CST_COMMAND_EXPAND) {
				adxComp.dictionnarySet("doc.files.bexpanded", bool.TrueString);
			}
			// Replacing _xmlDocumentation here makes later steps, such as majsolutionpubs, copy
			// the status values just set.
			_xmlDocumentation = adxComp.toXml();
			// adxComp is the entry taken from adxInstall.Components, so its changes are part of
			// the descriptor written back here.
			resCode = _adxAdmAdxInstall.setAdxInstall(adxInstall);
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errPutAdxInstall"));
				_traceHelper.error(resCode);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndAdxInsUpdate"));
			return "ok";
		}
		//-- Class-specific methods
		public string compress(string pstrLang) {
			// Compiles the help for one language folder with the hhc.exe found in that folder. It
			// passes the project file named after doc.files.chm, with ".chm" replaced by ".hhp".
			// On Windows the script first switches to the drive given by the path's first
			// character. Example: path D:\doc, language FRA and help.chm give the lines D:, then
			// cd "D:\doc\FRA", then "D:\doc\FRA\hhc.exe" "help.hhp". A failed call, any error
			// output, or HHC5010 in the output gives "warn", and that output is traced.
			string resCode;
			string strToken, strErr;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginCompress"));
			string strCmd = "";
			//le compresse est change de directory car il y a un probleme de demarrage sinon
			// A Unix host takes its own separator and shell lines, as the other steps do.
			bool bUnix = _adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX;
			string strSep = bUnix ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP;
			string chmdir = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText + strSep + pstrLang;
			strCmd = (bUnix ? "" : chmdir.Substring(0, 1) + ":\r\n") +
				"cd " + quoteCmdArg(chmdir, bUnix) + (bUnix ? "\n" : " \r\n") +
				quoteCmdArg(chmdir + strSep + "hhc.exe", bUnix) + " " +
				quoteCmdArg(_xmlDocumentation.SelectSingleNode("./module/doc.files.chm").InnerText.Replace(".chm", ".hhp"), bUnix);
			// The longer timeout covers the compile, and the default is restored right after the
			// call, before the result is checked.
			_adxAdmAdxInstall.AdxSadfsqCli.setLongTimeout();
			resCode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd, out strToken, out strErr);
			_adxAdmAdxInstall.AdxSadfsqCli.setDefaultTimeout();
			if (resCode != AdxServeur.CST_RESPONSE_OK || strErr != "" || strToken.IndexOf("HHC5010") > -1) {
				_traceHelper.warning(_txtHelper.getText("warnDocExpan"));
				_traceHelper.warning(resCode);
				_traceHelper.warning(strErr);
				if (strToken.IndexOf("HHC5010") > -1) {
					_traceHelper.warning(strToken);
				}
				return "warn";
			}

			_traceHelper.info(_txtHelper.getText("msgEndCompress"));
			return "ok";
		}
		public string expand(string pstrLang) {
			string resCode;
			string strToken, strErr;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExpand"));
			string strCmd = "";
			bool bUnix = _adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX;
			string strSep = bUnix ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP;
			string chmdir = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText + strSep + pstrLang;
			string strCd = (bUnix ? "" : chmdir.Substring(0, 1) + ":\r\n") + "cd " + quoteCmdArg(chmdir, bUnix) + (bUnix ? "\n" : " \r\n");
			if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(chmdir + strSep + "istorage.exe") == AdxServeur.CST_RESPONSE_OK) {
				strCmd = strCd +
					quoteCmdArg(chmdir + strSep + "istorage.exe", bUnix) + " " +
					quoteCmdArg(_xmlDocumentation.SelectSingleNode("./module/doc.files.chm").InnerText, bUnix);
			} else {
				strCmd = strCd +
					quoteCmdArg(chmdir + strSep + "hh.exe", bUnix) + " -decompile " + quoteCmdArg(chmdir, bUnix) + " " +
					quoteCmdArg(_xmlDocumentation.SelectSingleNode("./module/doc.files.chm").InnerText, bUnix);
			}
			_adxAdmAdxInstall.AdxSadfsqCli.setLongTimeout();
			resCode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd, out strToken, out strErr);
			_adxAdmAdxInstall.AdxSadfsqCli.setDefaultTimeout();
			if (resCode != AdxServeur.CST_RESPONSE_OK || strErr != "") {
				_traceHelper.warning(_txtHelper.getText("warnDocExpan"));
				_traceHelper.warning(resCode);
				_traceHelper.warning(strErr);
				return "warn";
			}

			_traceHelper.info(_txtHelper.getText("msgEndExpand"));
			return "ok";
		}
		/// <summary>
		/// Adds the component to the published solution, or removes it, and updates the publication
		/// list beside the documentation to match. It needs both connections: the documentation
		/// server holds the list file and the solution's server holds solution.xml. A missing list
		/// file starts from an empty &lt;solutions/&gt; list. Publish appends the component and
		/// registers the solution under its name. Unpublish removes the matching component, only
		/// warning if it is absent, and unregisters the solution.
		/// </summary>
		public string DocPub() {
			string resCode;

			//lornetro-adminserveur : ouverture
			resCode = adxadminConnect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				return "ko";
			}

			//lornetro-adminserveur: ouverture
			Serveur serveurDB = ServeurProvider.getServeur(_solpublished.Server, _cfgConfig);
			try {
				_adxAdmSolution = new AdxAdmin(serveurDB.getHostName(), serveurDB.getPort(), serveurDB.getUser(), serveurDB.getPwd(), _cfgConfig);
			} catch (Exception exception) {
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurDB.getHostName() + ")");
				_traceHelper.error(exception.Message);
				return "ko";
			}
			resCode = _adxAdmSolution.connect();
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurDB.getHostName() + ")");
				_traceHelper.error(resCode);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginDocPub"));
			string strSolPath = _solpublished.ConfigPath;
			string xmlPathFile = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText;
			if (_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX) {
				strSolPath += ConfigCST.CST_UNIX_SEP + "solution.xml";
			} else {
				strSolPath += ConfigCST.CST_WIN32_SEP + "solution.xml";
			}
			if (_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX) {
				xmlPathFile = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText + ConfigCST.CST_UNIX_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME;
			} else {
				xmlPathFile = _xmlDocumentation.SelectSingleNode("/module/component.doc.path").InnerText + ConfigCST.CST_WIN32_SEP + DocumentationCtrl.CST_PUBLISH_FILENAME;
			}

			_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile"));
			byte[] bufFileContent = null;
			resCode = _adxAdmSolution.AdxSadfsqCli.getFile(strSolPath, out bufFileContent);
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				//le fichier n'existe pas/maj impossible
				_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
				_traceHelper.error(resCode);
				return "ko";
			}

			XmlDocument xmlSol = new XmlDocument();
			xmlSol.XmlResolver = null;
			try {
				xmlSol.Load(new System.IO.MemoryStream(bufFileContent));
			} catch (Exception exception) {
				_traceHelper.error(_txtHelper.getText("errInvalidXml"));
				_traceHelper.error(exception.Message);
				return "ko";
			}
			CAdxSolution adxSolContent = new CAdxSolution(_cfgConfig);
			adxSolContent.fromXml(xmlSol);
			// A second parse of the same bytes keeps an untouched copy of the solution, written
			// back below if saving the publication list fails.
			CAdxSolution adxSolUpdated = new CAdxSolution(_cfgConfig);
			adxSolUpdated.fromXml(xmlSol);

			CAdxSolutionList adxPubs = null;
			if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(xmlPathFile) == AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.info(_txtHelper.getText("msgLoadPubsFile"));
				bufFileContent = null;
				resCode = _adxAdmAdxInstall.AdxSadfsqCli.getFile(xmlPathFile, out bufFileContent);
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errLoadPubFile"));
					_traceHelper.error(resCode);
					return "ko";
				}
				XmlDocument xmlSolList = new XmlDocument();
				xmlSolList.XmlResolver = null;
				try {
					xmlSolList.Load(new System.IO.MemoryStream(bufFileContent));
				} catch (Exception exception) {
					_traceHelper.error(_txtHelper.getText("errInvalidXml"));
					_traceHelper.error(exception.Message);
					return "ko";
				}
				adxPubs = new CAdxSolutionList(xmlSolList, _cfgConfig);
			} else {
				XmlDocument xmlSolList = new XmlDocument();
				xmlSolList.LoadXml("<solutions/>");
				adxPubs = new CAdxSolutionList(xmlSolList, _cfgConfig);
			}

			//==============
			//mise à jour du composant de la solution
			//==============
			CAdxComponent adxComp = new CAdxComponent(_xmlDocumentation, _cfgConfig);
			//==============
			//Ajouter le composant dans la publication
			//ou le supprimer
			//==============
			if (_strCommand == CST_COMMAND_PUBLISH) {
				adxSolContent.Components.Add(adxComp);
				adxPubs.Add(adxSolContent.Name, adxSolContent);
			} else {
				//recherche du composant pour effacement dans la sol
				IAdxComponent adxCompItem = null;
				foreach (IAdxComponent adxCompTmp in adxSolContent.Components) {
					if (adxCompTmp.Name == adxComp.Name &&
						adxCompTmp.Type == adxComp.Type &&
						adxCompTmp.Family == adxComp.Family &&
						Serveur.getFullHostName(adxCompTmp.ServerName, _cfgConfig) == Serveur.getFullHostName(adxComp.ServerName, _cfgConfig)) {
						adxCompItem = adxCompTmp;
						break;
					}
				}
				//on fait la maj si le composant à été trouvé sinon on ignore
				if (adxCompItem == null) {
					_traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
				} else {
					adxSolContent.Components.Remove(adxCompItem);
				}
				//la solution sans composants est déréférencée de la liste de solutions
				adxPubs.Remove(adxSolContent.Name);
			}

			//==============
			//enregistrement de la solution modifiée
			//==============
			resCode = _documentationCtrl.SaveSolutionXmlAndJson(adxSolContent, _cfgConfig);
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + resCode);
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgSaveSolution"));

			//enregistrement du fichier de solutions Pubs figées (single)
			System.IO.MemoryStream mmXMLTemp = new System.IO.MemoryStream();
			// Serializes the list into memory as indented UTF-8 with an XML declaration. The
			// stream is rewound before reading because writing leaves its position at the end.
			System.Xml.XmlTextWriter xmlWriteTemp = new System.Xml.XmlTextWriter(mmXMLTemp, System.Text.Encoding.UTF8);
			xmlWriteTemp.Formatting = System.Xml.Formatting.Indented;
			xmlWriteTemp.WriteStartDocument();
			XmlDocument xmlSolListContent = adxPubs.toXml();
			xmlSolListContent.WriteContentTo(xmlWriteTemp);
			xmlWriteTemp.Flush();
			byte[] myArr = mmXMLTemp.ToArray();
			System.IO.StreamReader reader = new System.IO.StreamReader(mmXMLTemp);
			mmXMLTemp.Seek(0, System.IO.SeekOrigin.Begin);
			string sXML = reader.ReadToEnd();
			reader.Close();
			xmlWriteTemp.Close();
			resCode = _adxAdmAdxInstall.AdxSadfsqCli.putFile(xmlPathFile, sXML);
			if (resCode != AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errSavePubs") + "\n" + resCode);
				_traceHelper.info(_txtHelper.getText("msgSaveSolution") + "\n" + resCode);

				//enregistrement du fichier de solution modifiee (Warning : pas de back up !)
				mmXMLTemp = new System.IO.MemoryStream();
				xmlWriteTemp = new System.Xml.XmlTextWriter(mmXMLTemp, System.Text.Encoding.UTF8);
				xmlWriteTemp.Formatting = System.Xml.Formatting.Indented;
				xmlWriteTemp.WriteStartDocument();
				XmlDocument xmlSolContentOld = adxSolUpdated.toXml();
				xmlSolContentOld.WriteContentTo(xmlWriteTemp);
				xmlWriteTemp.Flush();
				myArr = mmXMLTemp.ToArray();
				mmXMLTemp.Seek(0, System.IO.SeekOrigin.Begin);
				reader = new System.IO.StreamReader(mmXMLTemp);
				sXML = reader.ReadToEnd();
				reader.Close();
				xmlWriteTemp.Close();
				resCode = _adxAdmSolution.AdxSadfsqCli.putFile(strSolPath, sXML);
				if (resCode != AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errSaveSolution"));
					_traceHelper.error(resCode);
				}
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndDocPub"));
			return "ok";
		}
	}
}
