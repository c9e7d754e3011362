/*
 * Runs configuration, unconfiguration, publication and folder-publication commands for a
 * search-engine component on remote servers, which it reaches through AdxAdmin connections. The
 * constructor turns the component's <module> XML into three things: a key=value parameter text, a
 * list of step labels chosen by command and install status, and a progress XML document.
 * LaunchConfigurator then dispatches to one launch* sequence, which calls step methods that return
 * "ok", "warn" or "ko". Each result is stored in the step-state array at the index that ran, and
 * the progress XML is rebuilt, raising ProgressChanged. The connection to the component's server
 * is opened lazily by the first step that needs it and shared by every later step; both
 * connections are closed when LaunchConfigurator finishes or catches an exception. The labels
 * built by createSteps must keep the same order as the calls in the matching launch* method,
 * because both use the same step indexes.
 */
namespace BeldeLix.Console.Exalead.Configurators
{
	using System;
	using System.IO;
	using System.Xml;
	using System.Collections;
	using System.Text;
	using System.Security.Cryptography;
	using System.Windows.Forms;
	using System.Threading;

	using log4net;

	using BeldeLix.Console;
	using BeldeLix.Console.Configuration;
	using BeldeLix.Console.AdxComponents;
	using BeldeLix.Console.Resources;
	using BeldeLix.Console.Resources.Configuration;
	using BeldeLix.Console.Resources.Texts;
	using BeldeLix.Console.Traces;
	using BeldeLix.Console.Comm;
	using BeldeLix.Console.Comm.Client;

	public partial class ExaleadConfigurator : IAdxConfigurator
	{
		/// <summary>
		/// Raised by OnProgressChanged after every rebuild of the progress document and once more
		/// after the end time is written, so a listener is called several times per step. It runs
		/// on the thread that calls LaunchConfigurator.
		/// </summary>
		public event EventHandler ProgressChanged;

		/// <summary>
		/// Command names compared with _strCommand by the switches and branches below. The three
		/// runtime commands have no case in createSteps or LaunchConfigurator, so for them the
		/// configurator only writes its trace banners and stamps the end time.
		/// </summary>
		public const String CST_COMMAND_CONFIG          = "config";
		public const String CST_COMMAND_UNCONFIG        = "unconfig";
		public const String CST_COMMAND_PUBLISH         = "publish";
		public const String CST_COMMAND_FOLDER_PUBLISH  = "folder_publish";
		public const String CST_COMMAND_UNPUBLISH       = "unpublish";
		public const String CST_COMMAND_ADDRUNTIME      = "addruntime";
		public const String CST_COMMAND_DELRUNTIME      = "delruntime";
		public const String CST_COMMAND_CONFRUNTIME     = "confruntime";

		/// <summary>
		/// Shared settings object. It is handed to the text helper, the server provider, every
		/// AdxAdmin and AdxClient, and the solution and component objects built from XML.
		/// </summary>
		protected Config              _cfgConfig;
		/// <summary>
		/// In-memory trace returned by ConfiguratorTrace. Step methods report their failures here
		/// and return "ko" rather than throwing; only unexpected exceptions reach the catch in
		/// LaunchConfigurator.
		/// </summary>
		protected MonitoredMemoryTrace  _traceHelper;
		protected IText                 _txtHelper;

		/// <summary>
		/// Controller used by majsolutionpubs and majPublication to write a solution back through
		/// SaveSolutionXmlAndJson. Its response is compared with AdxServeur.CST_RESPONSE_OK.
		/// </summary>
		protected ExaleadCtrl                 _exaleadCtrl;

		/// <summary>
		/// Component description rooted at &lt;module&gt;. Every step reads its settings by
		/// child-element name, so a missing element makes SelectSingleNode return null and the
		/// InnerText access throw. majadxinstall replaces this document with the updated
		/// component's XML, so steps that run after it read the new values.
		/// </summary>
		protected XmlDocument  _xmlExalead;
		protected XmlDocument  _xmlExaleadRuntime;
		/// <summary>
		/// Connection to the server that hosts the component. adxadminConnect creates and connects
		/// it on first use, and every later step reuses it. LaunchConfigurator closes it on both
		/// the success path and the exception path.
		/// </summary>
		protected AdxAdmin     _adxAdmAdxInstall;
		/// <summary>
		/// Selects the step list and the branches in majadxinstall, launchPubs, DocPub and
		/// majPublication. launchConfig overwrites it with the unconfig command before one of its
		/// rollbacks, which changes what majadxinstall writes and which end message
		/// LaunchConfigurator logs.
		/// </summary>
		protected String       _strCommand;
		/// <summary>
		/// Set only by the first constructor. Keys are IAdxSolution objects and values are
		/// XmlDocuments holding /dossiers/dossier elements. majFoldPublication reads this list and
		/// _lstSolsFolderCli with the same index i, so both lists must place the same solution at
		/// the same index.
		/// </summary>
		protected SortedList   _lstSolsFolder;
		/// <summary>
		/// Per-solution client settings read by majFoldPublication. Each value is an ArrayList:
		/// items 0 to 3 go to the AdxClient constructor, with item 2 passed through
		/// AdxServeur.cryptPasswd first, and item 4 is the port set on the server object.
		/// </summary>
		protected SortedList   _lstSolsFolderCli;

		/// <summary>
		/// Solution targeted by publish and unpublish. The first constructor passes null, so only
		/// an instance built with the second constructor can run majPublication or DocPub, which
		/// read its Server and ConfigPath.
		/// </summary>
		protected IAdxSolution       _solpublished;
		/// <summary>
		/// Connection to a solution's server. majsolutionpubs replaces it for each published
		/// solution, and whatever instance is left at the end is closed again by
		/// LaunchConfigurator.
		/// </summary>
		protected AdxAdmin                 _adxAdmSolution;

		/// <summary>
		/// Progress document built by createProgressFile. It is replaced rather than updated on
		/// each rebuild, so the end time is written only after the last rebuild.
		/// </summary>
		protected XmlDocument  _xmlProgress;
		protected String       _strParameter;
		/// <summary>
		/// Parallel to _lstStepText and of the same length. Each entry is "wait", "run", "ok",
		/// "warn" or "ko", and is copied into the &lt;status&gt; of the step with the same index.
		/// </summary>
		protected String[]     _lstStepState;
		protected String[]     _lstStepText;
		/// <summary>
		/// Index of the step being run. The catch in LaunchConfigurator marks this index "ko", so
		/// each launch method sets it before calling the step.
		/// </summary>
		protected int          _nCurrentStep;

		/// <summary>
		/// Builds a configurator for folder publication. It chains to the second constructor with a
		/// null solution and no runtime document. Parameters, steps and the first progress document
		/// are therefore built before the two lists are stored; none of those three methods reads
		/// the lists.
		/// </summary>
		public ExaleadConfigurator(XmlDocument   pxmlCompExalead,
								   String        pstrCommand,
								   SortedList    plstSols,
								   SortedList    plstSolsCli,
		                           ExaleadCtrl   pexaCtrl,
								   Config        pConfig) : this(pxmlCompExalead,
							                                   pstrCommand,
							                                   (IAdxSolution)null,
							                                   (XmlDocument)null,
							                                   pexaCtrl,
							                                   pConfig)
		{
			_lstSolsFolder    = plstSols;
			_lstSolsFolderCli = plstSolsCli;
		}

		/// <summary>
		/// Builds a configurator for a single solution, or for the commands that need none. The
		/// order of assignments matters. The text helper must exist before createSteps reads
		/// labels, and _xmlExalead and _strCommand must be set before createParameters and
		/// createSteps. createSteps must also run before createProgressFile, which iterates the
		/// step arrays.
		/// </summary>
		public ExaleadConfigurator(XmlDocument   pxmlCompExalead,
								   String        pstrCommand,
								   IAdxSolution  padxSol,
								   XmlDocument   pxmlCompExaleadRuntime,
								   ExaleadCtrl   pexaCtrl,
								   Config        pConfig)
		{
			_exaleadCtrl = pexaCtrl;
			_cfgConfig    = pConfig;
			_txtHelper    = RessourceHelper.getText(_cfgConfig);
			_traceHelper  = new MonitoredMemoryTrace();

			_xmlExalead=pxmlCompExalead;
			_xmlExaleadRuntime=pxmlCompExaleadRuntime;
			_strCommand=pstrCommand;
			_solpublished=padxSol;

			// Exceptions from these three calls leave the constructor rather than
			// LaunchConfigurator. createSteps throws for the config command with an unknown
			// install status, and any command throws if /module/component.exalead.installstatus is
			// missing.
			createParameters();
			createSteps();
			// This first rebuild raises ProgressChanged while the object is still being
			// constructed, when no outside handler can be attached yet; the null check in
			// OnProgressChanged covers that case.
			createProgressFile();
		}

		///<summary>generate the progress xml file</summary>
		public virtual void createProgressFile()
		{
			// Builds the document as text: a header with an empty <endtime/>, then one <step> per
			// index holding the label in <task> and the state in <status>. Example: with labels A
			// and B both waiting, the result has two <step> elements, each with status "wait".
			StringBuilder bufProgressXml = new StringBuilder("<progress><header><endtime/></header>");
			for (int i=0;i<_lstStepState.Length;i++){
				bufProgressXml.Append("<step>");
				bufProgressXml.Append("<task>").Append(_lstStepText[i]).Append("</task>");
				bufProgressXml.Append("<status>").Append(_lstStepState[i]).Append("</status>");
				bufProgressXml.Append("</step>");
			}
			bufProgressXml.Append("</progress>");

			// A new XmlDocument is assigned to _xmlProgress on every call. A reference obtained
			// earlier from XmlProgress therefore keeps showing the old states.
			XmlDocument xmlProgress = new XmlDocument();
			xmlProgress.LoadXml(bufProgressXml.ToString());
			_xmlProgress=xmlProgress;

			// Every rebuild notifies listeners, including the "run" state written just before a
			// step starts and the result written just after it.
			OnProgressChanged(EventArgs.Empty);
		}

		///<summary>generate the command line parameters for script call</summary>
		public virtual void createParameters()
		{
			// Produces the text returned by ConfiguratorParameters: one name=value line per entry,
			// each ending in CRLF. The first line carries the command under a fixed key. The
			// following lines follow the element children of <module> in document order, using
			// each element's local name and inner text. Example: command "unconfig" with children
			// <a>1</a><b>x</b> gives the fixed-key line with value unconfig, then "a=1" and "b=x".
			StringBuilder builder = new StringBuilder();

			builder.Append("software.sage.typeconfig").Append("=").Append(_strCommand).Append("\r\n");

			XmlNodeList nlstParams = _xmlExalead.SelectNodes("/module/*");
			foreach (XmlNode node in nlstParams){
				builder.Append(node.LocalName).Append("=").Append(node.InnerText).Append("\r\n");
			}

			_strParameter = builder.ToString();
		}

		///<summary>generate the step array based on the command and the install context</summary>
		public virtual void createSteps()
		{
			ArrayList lstSteps = new ArrayList();
			// The status is trimmed and upper-cased, so " active " and "Active" both select the
			// ACTIVE list. It is read for every command, so even publication commands need the
			// installstatus element.
			String pstrStepCurrent = _xmlExalead.SelectSingleNode("/module/component.exalead.installstatus").InnerText.Trim().ToUpper();

			// Each list below must match, index for index, the calls made by the launch method for
			// the same case. The IDLE list has nine labels for launchConfig's steps 0 to 8, and
			// ACTIVE has eight for launchReConfig's steps 0 to 7. unconfig has four for
			// launchUnConfig, and each publication command has one label used as step 0.
			switch (_strCommand){

				case CST_COMMAND_FOLDER_PUBLISH :
					lstSteps.Add(_txtHelper.getText("lblStepMajFoldPub"));
					break;
				case CST_COMMAND_PUBLISH :
					lstSteps.Add(_txtHelper.getText("lblStepMajAddPub"));
					break;
				case CST_COMMAND_UNPUBLISH :
					lstSteps.Add(_txtHelper.getText("lblStepMajDelPub"));
					break;
				case CST_COMMAND_CONFIG :
					// IDLE means there is no configuration yet. Its list repeats the restart label
					// because launchConfig restarts the service twice: before the specific
					// configuration and after the admin password change.
					switch (pstrStepCurrent){
						case "IDLE":
							lstSteps.Add(_txtHelper.getText("lblStepExaConfInit"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceConf"));
							lstSteps.Add(_txtHelper.getText("lblStepExaPostinstall"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceRestart"));
							lstSteps.Add(_txtHelper.getText("lblStepExaConfSpe"));
							lstSteps.Add(_txtHelper.getText("lblStepExaAdminPwd"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceRestart"));
							lstSteps.Add(_txtHelper.getText("lblStepMajAdxIns"));
							lstSteps.Add(_txtHelper.getText("lblStepMajPubs"));
							break;
						// ACTIVE is the status majadxinstall writes after a successful
						// configuration. A second config run therefore takes this shorter list,
						// which replaces the initial install and post-install with a license
						// update.
						case "ACTIVE":
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceStop"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceUnConf"));
							lstSteps.Add(_txtHelper.getText("lblStepExaUpdateLic"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceConf"));
							lstSteps.Add(_txtHelper.getText("lblStepExaAdminPwd"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceRestart"));
							lstSteps.Add(_txtHelper.getText("lblStepMajAdxIns"));
							lstSteps.Add(_txtHelper.getText("lblStepMajPubs"));
							break;
						// A command not listed in this switch leaves both step arrays empty.
						case "UPDATE":
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceStop"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceUnConf"));
							lstSteps.Add(_txtHelper.getText("lblStepExaUpdateLic"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceConf"));
							lstSteps.Add(_txtHelper.getText("lblStepExaPostinstall"));
							lstSteps.Add(_txtHelper.getText("lblStepExaAdminPwd"));
							lstSteps.Add(_txtHelper.getText("lblStepExaServiceRestart"));
							lstSteps.Add(_txtHelper.getText("lblStepMajAdxIns"));
							lstSteps.Add(_txtHelper.getText("lblStepMajPubs"));
							break;
						// The same status test in LaunchConfigurator throws the same exception,
						// but this one fires first, from the constructor.
						default:
							throw new ApplicationException(_txtHelper.getText("errIncorrectParam"));
					}
					break;
				case CST_COMMAND_UNCONFIG :
					lstSteps.Add(_txtHelper.getText("lblStepExaServiceStop"));
					lstSteps.Add(_txtHelper.getText("lblStepExaServiceUnConf"));
					lstSteps.Add(_txtHelper.getText("lblStepExaUnConf"));
					lstSteps.Add(_txtHelper.getText("lblStepMajAdxIns"));
					break;
			}

			// Both arrays are built from the same list, so they always have the same length, and
			// every state starts as "wait".
			_lstStepText  = (String[])lstSteps.ToArray(typeof(String));
			_lstStepState = new String[lstSteps.Count];
			for (int i=0;i<lstSteps.Count;i++){
				_lstStepState[i]="wait";
			}
		}

		/// <summary>
		/// Raises ProgressChanged with this instance as sender; the null check covers calls made
		/// before any handler exists. Derived classes can override it to react to progress without
		/// subscribing.
		/// </summary>
		protected virtual void OnProgressChanged(EventArgs e)
		{
			if(ProgressChanged != null)
				ProgressChanged(this, e);
		}

		/// <summary>
		/// Returns the current progress document; see createProgressFile for why a reference kept
		/// from an earlier call can go stale.
		/// </summary>
		public XmlDocument XmlProgress {get{return _xmlProgress;}}

		/// <summary>
		/// The name=value text built once by createParameters in the constructor; later changes to
		/// _xmlExalead do not update it.
		/// </summary>
		public String ConfiguratorParameters{get{return _strParameter;}}

		public IMonitoredTrace ConfiguratorTrace{get{return _traceHelper;}}

		/// <summary>
		/// Runs the command chosen at construction. Step failures come back as "ko" and only stop
		/// the current sequence. Exceptions are caught below instead of being passed to the caller,
		/// so callers learn the outcome from the progress states and the trace.
		/// </summary>
		public void LaunchConfigurator()
		{
			try{
				_traceHelper.info("---------------------------------------------------------------------");
				String strAdxAdminRet;
				switch (_strCommand){
					case CST_COMMAND_CONFIG :
						_traceHelper.info(_txtHelper.getText("lblStartConfigExalead"));
						_traceHelper.info("---------------------------------------------------------------------");
						_traceHelper.info(_txtHelper.getText("lblStartProgress")+" "+DateTime.Now.ToString());
						// The same trimmed, upper-cased status that chose the step list in
						// createSteps chooses the launch method here, so labels and calls line up.
						strAdxAdminRet = _xmlExalead.SelectSingleNode("/module/component.exalead.installstatus").InnerText.Trim().ToUpper();
						switch (strAdxAdminRet){
							case "IDLE":
								launchConfig();
								break;
							case "ACTIVE":
								launchReConfig();
								break;
							case "UPDATE":
								launchUpdate();
								break;
							default:
								throw new ApplicationException(_txtHelper.getText("errIncorrectParam"));
						}
						break;
					case CST_COMMAND_UNCONFIG :
						_traceHelper.info(_txtHelper.getText("lblStartUnconfigExalead"));
						_traceHelper.info("---------------------------------------------------------------------");
						_traceHelper.info(_txtHelper.getText("lblStartProgress")+" "+DateTime.Now.ToString());
						launchUnConfig();
						break;
					// Folder publication shares launchPubs with publish and unpublish; launchPubs
					// picks the actual work from _strCommand.
					case CST_COMMAND_FOLDER_PUBLISH:
						_traceHelper.info(_txtHelper.getText("lblStartMajPubExalead"));
						_traceHelper.info("---------------------------------------------------------------------");
						_traceHelper.info(_txtHelper.getText("lblStartProgress")+" "+DateTime.Now.ToString());
						launchPubs();
						break;
					case CST_COMMAND_PUBLISH:
					case CST_COMMAND_UNPUBLISH:
						_traceHelper.info(_txtHelper.getText("lblStartMajPubExalead"));
						_traceHelper.info("---------------------------------------------------------------------");
						_traceHelper.info(_txtHelper.getText("lblStartProgress")+" "+DateTime.Now.ToString());
						launchPubs();
						break;
				}

				//_adxAdmAdxInstall Deconnexion
				if (_adxAdmAdxInstall!=null) _adxAdmAdxInstall.close();
				// Both connections are closed once, after the whole sequence, because every step
				// reuses them; steps that return early leave them open until this point.
				if (_adxAdmSolution!=null)   _adxAdmSolution.close();

				_traceHelper.info(_txtHelper.getText("lblEndProgress")+" "+DateTime.Now.ToString());
				_traceHelper.info("---------------------------------------------------------------------");
				// Folder publication has no case in this switch, so its run ends with only the
				// generic end-time line and separators. After a failed majadxinstall in
				// launchConfig, _strCommand holds unconfig here, so the unconfig end message is
				// logged.
				switch (_strCommand){
					case CST_COMMAND_CONFIG :
						_traceHelper.info(_txtHelper.getText("lblEndConfigExalead"));
						break;
					case CST_COMMAND_UNCONFIG :
						_traceHelper.info(_txtHelper.getText("lblEndUnconfigExalead"));
						break;
					case CST_COMMAND_PUBLISH:
					case CST_COMMAND_UNPUBLISH:
						_traceHelper.info(_txtHelper.getText("lblEndMajPubExalead"));
						break;
				}
				_traceHelper.info("---------------------------------------------------------------------");
				// The end time is written after the last rebuild, because createProgressFile would
				// reset <endtime> to empty. Listeners are then notified once more.
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText=DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);
			}
			catch (Exception e){
				if (_adxAdmAdxInstall!=null) _adxAdmAdxInstall.close();
				if (_adxAdmSolution!=null)   _adxAdmSolution.close();
				// The step that was running when the exception occurred is marked failed; later
				// steps keep their "wait" state.
				_lstStepState[_nCurrentStep]="ko";
				// Rebuild first, then write the end time, because the rebuild empties <endtime>.
				createProgressFile();
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText=DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);
				_traceHelper.fatal("configuration aborted");
				_traceHelper.fatal(e.Message);
				// The stack trace is added only when the static debug flag Config.GDEBUG is set.
				if (Config.GDEBUG) _traceHelper.fatal(e.StackTrace);
			}
		}

		///<summary>configuration launcher</summary>
		public virtual void launchConfig()
		{
			String retour = "ok";
			_nCurrentStep=0;
			_lstStepState[_nCurrentStep]="run";
			createProgressFile();
			retour=configInit();
			_lstStepState[_nCurrentStep]=retour;
			createProgressFile();
			// A failure of configInit (step 0) ends the sequence without the rollback calls; the
			// else branches below belong to steps 1 to 7. Trace: configInit returns "ok",
			// serviceConf returns "warn" for an expiring license, and postinstall returns "ko".
			// The states become ok, warn, ko and six "wait", then the branch for postinstall runs
			// serviceStop, serviceUnregister and deleteConfig.
			if (retour=="ok" || retour=="warn"){
				_nCurrentStep=1;
				_lstStepState[_nCurrentStep]="run";
				createProgressFile();
				retour=serviceConf();
				_lstStepState[_nCurrentStep]=retour;
				createProgressFile();
				if (retour=="ok" || retour=="warn"){
					_nCurrentStep=2;
					_lstStepState[_nCurrentStep]="run";
					createProgressFile();
					retour=postinstall();
					_lstStepState[_nCurrentStep]=retour;
					createProgressFile();
					if (retour=="ok" || retour=="warn"){
						_nCurrentStep=3;
						_lstStepState[_nCurrentStep]="run";
						createProgressFile();
						retour=serviceRestart();
						_lstStepState[_nCurrentStep]=retour;
						createProgressFile();
						if (retour=="ok" || retour=="warn"){
							_nCurrentStep=4;
							_lstStepState[_nCurrentStep]="run";
							createProgressFile();
							retour=configSpe();
							_lstStepState[_nCurrentStep]=retour;
							createProgressFile();
							if (retour=="ok" || retour=="warn"){
								_nCurrentStep=5;
								_lstStepState[_nCurrentStep]="run";
								createProgressFile();
								retour=adminPwd();
								_lstStepState[_nCurrentStep]=retour;
								createProgressFile();
								if (retour=="ok" || retour=="warn"){
									_nCurrentStep=6;
									_lstStepState[_nCurrentStep]="run";
									createProgressFile();
									retour=serviceRestart();
									_lstStepState[_nCurrentStep]=retour;
									createProgressFile();
									if (retour=="ok" || retour=="warn"){
										_nCurrentStep=7;
										_lstStepState[_nCurrentStep]="run";
										createProgressFile();
										retour=majadxinstall();
										_lstStepState[_nCurrentStep]=retour;
										createProgressFile();
										// majadxinstall returns only "ok" or "ko". When the
										// install registry update succeeds, the component is
										// pushed to every published solution.
										if (retour=="ok"){
											_nCurrentStep=8;
											_lstStepState[_nCurrentStep]="run";
											createProgressFile();
											retour=majsolutionpubs();
											_lstStepState[_nCurrentStep]=retour;
											createProgressFile();
										}
										else{
											// Switching the command to unconfig makes this second
											// majadxinstall call write the idle status before the
											// service is stopped and the configuration deleted.
											// The new command also changes the end message chosen
											// in LaunchConfigurator.
											_strCommand=CST_COMMAND_UNCONFIG;
											retour=majadxinstall();
											retour=serviceStop();
											retour=serviceUnregister();
											retour=deleteConfig();
										}
									}
									else{
										retour=serviceStop();
										retour=serviceUnregister();
										retour=deleteConfig();
									}
								}
								else{
									retour=serviceStop();
									retour=serviceUnregister();
									retour=deleteConfig();
								}
							}
							else{
								retour=serviceStop();
								retour=serviceUnregister();
								retour=deleteConfig();
							}
						}
						else{
							retour=serviceStop();
							retour=serviceUnregister();
							retour=deleteConfig();
						}
					}
					else{
						retour=serviceStop();
						retour=serviceUnregister();
						retour=deleteConfig();
					}
				}
				else{
					// Reached when serviceConf (step 1) fails. The else branches above undo the
					// same way for steps 2 to 6, and the innermost one for step 7.
					retour=serviceStop();
					retour=serviceUnregister();
					retour=deleteConfig();
				}
			}
		}

		/// <summary>
		/// Reconfigures an ACTIVE installation in eight steps: stop, unregister, license update,
		/// register and start, admin password, restart, install registry update, and solution
		/// refresh. It uses the same run/result/rebuild pattern as launchConfig but makes no
		/// rollback. The first result other than "ok" or "warn" (other than "ok" for step 6) ends
		/// the sequence, and later steps stay at "wait".
		/// </summary>
		public virtual void launchReConfig()
		{
			String retour = "ok";
			_nCurrentStep=0;
			_lstStepState[_nCurrentStep]="run";
			createProgressFile();
			retour=serviceStop();
			_lstStepState[_nCurrentStep]=retour;
			createProgressFile();
			if (retour=="ok" || retour=="warn"){
				_nCurrentStep=1;
				_lstStepState[_nCurrentStep]="run";
				createProgressFile();
				retour=serviceUnregister();
				_lstStepState[_nCurrentStep]=retour;
				createProgressFile();
				if (retour=="ok" || retour=="warn"){
					_nCurrentStep=2;
					_lstStepState[_nCurrentStep]="run";
					createProgressFile();
					// updateSerial returns "warn" when the local license file is missing, which
					// lets the reconfiguration continue with the license already on the server.
					retour=updateSerial();
					_lstStepState[_nCurrentStep]=retour;
					createProgressFile();
					if (retour=="ok" || retour=="warn"){
						_nCurrentStep=3;
						_lstStepState[_nCurrentStep]="run";
						createProgressFile();
						retour=serviceConf();
						_lstStepState[_nCurrentStep]=retour;
						createProgressFile();
						if (retour=="ok" || retour=="warn"){
							_nCurrentStep=4;
							_lstStepState[_nCurrentStep]="run";
							createProgressFile();
							retour=adminPwd();
							_lstStepState[_nCurrentStep]=retour;
							createProgressFile();
							if (retour=="ok" || retour=="warn"){
								_nCurrentStep=5;
							   	_lstStepState[_nCurrentStep]="run";
								createProgressFile();
								retour=serviceRestart();
								_lstStepState[_nCurrentStep]=retour;
								createProgressFile();
								if (retour=="ok" || retour=="warn"){
									_nCurrentStep=6;
									_lstStepState[_nCurrentStep]="run";
									createProgressFile();
									retour=majadxinstall();
									_lstStepState[_nCurrentStep]=retour;
									createProgressFile();
									if (retour=="ok"){
										_nCurrentStep=7;
										_lstStepState[_nCurrentStep]="run";
										createProgressFile();
										retour=majsolutionpubs();
										_lstStepState[_nCurrentStep]=retour;
										createProgressFile();
									}
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Removes the configuration in four steps. majadxinstall runs last with the unconfig
		/// command, so the registry status becomes idle only after the service has been stopped,
		/// unregistered and its data deleted.
		/// </summary>
		public virtual void launchUnConfig()
		{
			String retour = "ok";
			_nCurrentStep=0;
			_lstStepState[_nCurrentStep]="run";
			createProgressFile();
			retour=serviceStop();
			_lstStepState[_nCurrentStep]=retour;
			createProgressFile();
			if (retour=="ok" || retour=="warn"){
				_nCurrentStep=1;
				_lstStepState[_nCurrentStep]="run";
				createProgressFile();
				retour=serviceUnregister();
				_lstStepState[_nCurrentStep]=retour;
				createProgressFile();
				if (retour=="ok" || retour=="warn"){
					_nCurrentStep=2;
					_lstStepState[_nCurrentStep]="run";
					createProgressFile();
					retour=deleteConfig();
					_lstStepState[_nCurrentStep]=retour;
					createProgressFile();
					if (retour=="ok" || retour=="warn"){
						_nCurrentStep=3;
						_lstStepState[_nCurrentStep]="run";
						createProgressFile();
						retour=majadxinstall();
						_lstStepState[_nCurrentStep]=retour;
						createProgressFile();
					}
				}
			}
		}

		/// <summary>
		/// Runs the single step 0 of a publication command. Publish and unpublish both go to
		/// majPublication, which branches on the command itself; folder publication goes to
		/// majFoldPublication. For each command LaunchConfigurator sends here, exactly one of the
		/// three tests matches.
		/// </summary>
		public virtual void launchPubs()
		{
			String retour = "ok";
			if (_strCommand==CST_COMMAND_PUBLISH){
				_nCurrentStep=0;
				_lstStepState[_nCurrentStep]="run";
				createProgressFile();
				retour=majPublication();
				_lstStepState[_nCurrentStep]=retour;
				createProgressFile();
			}
			if (_strCommand==CST_COMMAND_UNPUBLISH){
				_nCurrentStep=0;
				_lstStepState[_nCurrentStep]="run";
				createProgressFile();
				retour=majPublication();
				_lstStepState[_nCurrentStep]=retour;
				createProgressFile();
			}
			if (_strCommand==CST_COMMAND_FOLDER_PUBLISH){
				_nCurrentStep=0;
				_lstStepState[_nCurrentStep]="run";
				createProgressFile();
				retour=majFoldPublication();
				_lstStepState[_nCurrentStep]=retour;
				createProgressFile();
			}
		}


		//=============================================================================================================
		///<summary>ADXADMIN Connexion</summary>
		private String adxadminConnect()
		{
			//ADXADMIN connexion
			String retour="";
			if (_adxAdmAdxInstall==null){
				// The server entry is looked up by the name in component.exalead.servername; host,
				// port, user and password all come from that entry.
				Serveur attSrvOrig = ServeurProvider.getServeur(_xmlExalead.SelectSingleNode("/module/component.exalead.servername").InnerText,_cfgConfig);
				try{
					_adxAdmAdxInstall = new AdxAdmin(attSrvOrig.getHostName(),
																 attSrvOrig.getPort(),
																 attSrvOrig.getUser(),
																 attSrvOrig.getPwd(),
																 _cfgConfig);
				}
				catch (Exception exc){
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin"));
					_traceHelper.error(exc.Message);
					// The field stays null after a constructor failure, so the next step tries to
					// connect again.
					return AdxServeur.CST_RESPONSE_NOK;
				}
				
				retour=_adxAdmAdxInstall.connect();
				if (retour!=AdxServeur.CST_RESPONSE_OK){
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin"));
					_traceHelper.error(retour);
				}
				return retour;
			}
			return AdxServeur.CST_RESPONSE_OK;
		}

		///<summary>MAJ du adxinstall</summary>
		public String majadxinstall()
		{
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginAdxInsUpdate"));
			//recup la liste des applis de l'adxinstall
			CAdxInstall attInstAdx=null;
			retour=_adxAdmAdxInstall.getAdxInstall(out attInstAdx);

			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errCanGetAdxInstall"));
				_traceHelper.error(retour);
				return "ko";
			}

			IAdxComponent attComponent = null;
			String pstrCompName = _xmlExalead.SelectSingleNode("/module").Attributes["name"].InnerText;
			foreach (IAdxComponent tmpComp in attInstAdx.Components){
				// The loop has no break, so if several components share the name and the family
				// and type literals, the last one in the list is the one updated.
				if (tmpComp.Name==pstrCompName && tmpComp.Family=="EXALEAD" &&tmpComp.Type=="MASTER") attComponent=tmpComp;
			}
			if (attComponent==null){
				_traceHelper.error(_txtHelper.getText("errCompNotFoundAdxInstall"));
				_traceHelper.error(retour);
				return "ko";
			}

			XmlDocument xmlComp = new XmlDocument();
			// /module is copied into a document of its own so that fromXml receives a document
			// whose root is the module element.
			xmlComp.LoadXml(_xmlExalead.SelectSingleNode("/module").OuterXml);
			attComponent.fromXml(xmlComp);
			// config stores "active" plus the port of the open admin connection, and unconfig
			// stores "idle". Other commands leave the status as read from _xmlExalead. createSteps
			// upper-cases the status, so a stored "active" selects launchReConfig's list on the
			// next config run.
			if (_strCommand==CST_COMMAND_CONFIG){
				attComponent.dictionnarySet("component.exalead.installstatus","active");
				attComponent.dictionnarySet("exalead.adxadmin.port",_adxAdmAdxInstall.getPort());
			}
			else if (_strCommand==CST_COMMAND_UNCONFIG){
				attComponent.dictionnarySet("component.exalead.installstatus","idle");
			}
			// From here on, every step reads the XML returned by toXml after the status was set.
			// majsolutionpubs relies on this when it copies the component into each solution.
			_xmlExalead=attComponent.toXml();

			retour=_adxAdmAdxInstall.setAdxInstall(attInstAdx);

			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errPutAdxInstall"));
				_traceHelper.error(retour);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndAdxInsUpdate"));
			return "ok";
		}

		///<summary>Publication dans les solutions</summary>
		public String DocPub()
		{
			String retour = adxadminConnect();
			String ret = "ok";
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}
			
			Serveur attSrvSolution = ServeurProvider.getServeur(_solpublished.Server,_cfgConfig);
			try{
				_adxAdmSolution = new AdxAdmin(attSrvSolution.getHostName(),
											           attSrvSolution.getPort(),
											           attSrvSolution.getUser(),
											           attSrvSolution.getPwd(),
											           _cfgConfig);
			}
			catch (Exception exc){
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin")+" - ("+attSrvSolution.getHostName()+")");
				_traceHelper.error(exc.Message);
				return "ko";
			}
			
			retour=_adxAdmSolution.connect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin")+" - ("+attSrvSolution.getHostName()+")");
				_traceHelper.error(retour);
				return "ko";
			}

			////CHARGEMENT SOLUTION
			_traceHelper.info(_txtHelper.getText("msgBeginExaleadPub"));

			//lecture de la solutions.xml
			string strConfigFileName = _solpublished.ConfigPath;
			String strConfigDataPath = _xmlExalead.SelectSingleNode("/module/component.exalead.path").InnerText;
			String pstrSep = "";
			// solution.xml is joined with the separator of the solution's server, and the
			// publications file below with that of the component's server, because the two
			// connections may report different platforms. pstrSep is reused in the backup
			// commands.
			if (_adxAdmSolution.PlateForm==ConfigCST.CST_UNIX){
				strConfigFileName += ConfigCST.CST_UNIX_SEP + "solution.xml";
				pstrSep = ConfigCST.CST_UNIX_SEP;
			}
			else{
				strConfigFileName += ConfigCST.CST_WIN32_SEP + "solution.xml";
				pstrSep = ConfigCST.CST_WIN32_SEP;
			}
 			if (_adxAdmAdxInstall.PlateForm==ConfigCST.CST_UNIX){
 				strConfigDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + ConfigCST.CST_UNIX_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
			}
			else{
 				strConfigDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + ConfigCST.CST_WIN32_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
			}


			_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile"));
			byte[] buffXml;
			retour=_adxAdmSolution.AdxSadfsqCli.getFile(strConfigFileName,out buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
				_traceHelper.error(retour);
				return "ko";
			}

			XmlDocument attDocSolution = new XmlDocument();
			try{
				attDocSolution.Load(new MemoryStream(buffXml));
			}
			catch (Exception exc) {
				_traceHelper.error(_txtHelper.getText("errInvalidXml"));
				_traceHelper.error(exc.Message);
				return "ko";
			}
			
			IAdxSolution attSol = new CAdxSolution(_cfgConfig);
			attSol.fromXml(attDocSolution);
			// A second, separately parsed copy of the same file stays unmodified. It is the one
			// written back if saving the publications list fails.
			IAdxSolution attSolOld = new CAdxSolution(_cfgConfig);
			attSolOld.fromXml(attDocSolution);

			//Creation de l'objet bo
			CAdxComponent attCompExa = new CAdxComponent(_xmlExalead,_cfgConfig);

			//lecture du publications.xml
			CAdxSolutionList AdxSolList=null;

			// Without a publications file, the list starts as an empty <solutions/> document, so
			// the first publication creates the file.
			if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strConfigDataPath)==AdxServeur.CST_RESPONSE_OK){
				_traceHelper.info(_txtHelper.getText("msgLoadPubsFile"));
				byte[] buffXmlList;
				retour=_adxAdmAdxInstall.AdxSadfsqCli.getFile(strConfigDataPath,out buffXmlList);
				if (retour!=AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errLoadPubFile"));
					_traceHelper.error(retour);
					return "ko";
				}

				XmlDocument docPubliList = new XmlDocument();
				try{
					docPubliList.Load(new MemoryStream(buffXmlList));
				}
				catch (Exception exc) {
					_traceHelper.error(_txtHelper.getText("errInvalidXml"));
					_traceHelper.error(exc.Message);
					return "ko";
				}
				AdxSolList = new CAdxSolutionList(docPubliList,_cfgConfig);
			}
			else{
				XmlDocument docPubliList = new XmlDocument();
				docPubliList.LoadXml("<solutions/>");
				AdxSolList = new CAdxSolutionList(docPubliList,_cfgConfig);
			}

			//publication ou depublication
			if (_strCommand==CST_COMMAND_PUBLISH){ //publication
				// The component is appended to the solution, and the solution is stored in the
				// list under its name.
				attSol.Components.Add(attCompExa);
				AdxSolList.Add(attSol.Name,attSol);
				if (attDocSolution.SelectSingleNode("/solution/module[@family='WEB']")!=null){
					_traceHelper.warning(_txtHelper.getText("wngBoSolWebPublished"));
					ret = "warn";
				}
			}
			else{ //depublication
				// A component matches on name, type, family and host name. Serveur.getFullHostName
				// is applied to both sides, so a short name and a fully qualified name for the
				// same host compare equal. A missing component only logs a warning: the solution
				// is still saved and removed from the list.
				IAdxComponent attDelComp = null;
				foreach (IAdxComponent attBOComp in attSol.Components){
					if (attBOComp.Name==attCompExa.Name && attBOComp.Type==attCompExa.Type && attBOComp.Family==attCompExa.Family
						&& Serveur.getFullHostName(attBOComp.ServerName,_cfgConfig) == Serveur.getFullHostName(attCompExa.ServerName,_cfgConfig) ){
						attDelComp=attBOComp;
						break;
					}
				}
				if (attDelComp==null){
					_traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
				}
				else{
					attSol.Components.Remove(attDelComp);
				}
				AdxSolList.Remove(attSol.Name);
			}

			//Sauvegarde de la solution.xml
			_traceHelper.info(_txtHelper.getText("msgSaveSolution"));
			// Serializes with an indented UTF-8 writer and an XML declaration, then rewinds the
			// stream and reads it back as a string for putFile.
			MemoryStream memStream = new MemoryStream();
			XmlTextWriter xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
 			xmlWriter.Formatting = Formatting.Indented;
 			xmlWriter.WriteStartDocument();	
			XmlDocument attXmlDoc=attSol.toXml();
			attXmlDoc.WriteContentTo(xmlWriter);
 			xmlWriter.Flush();
 			memStream.ToArray();
			
			StreamReader sr = new StreamReader(memStream);
 			memStream.Seek(0, System.IO.SeekOrigin.Begin);
			string strConfigSource = sr.ReadToEnd();
			sr.Close();

			DateTime dateNow = DateTime.Now;
			// Backup suffix made of day, month, year, hour, minute and second, with no padding and
			// one underscore as the only separator. Example: day 5, month 3, year Y and time
			// 9:07:03 give "53", then Y, then "_973".
			String strConfigDate = dateNow.Day+""+dateNow.Month+""+dateNow.Year+"_"+dateNow.Hour+""+dateNow.Minute+""+dateNow.Second;

			// Only an existing solution.xml is backed up. The mkdir result is overwritten by the
			// copy's result, so an existing backup folder does not stop the run. Only a failed
			// copy returns "ko", and it does so before solution.xml is touched.
			if (_adxAdmSolution.AdxSadfsqCli.isFileExist(strConfigFileName)==AdxServeur.CST_RESPONSE_OK) {
				String pstrRegle;
				String pstrRetour;
				retour = _adxAdmSolution.AdxSadfsqCli.runCmd("mkdir "+_solpublished.ConfigPath+pstrSep+"Solution_Backup",out pstrRetour,out pstrRegle);
				if (_adxAdmSolution.AdxSadfsqCli.PlateForm == ConfigCST.CST_UNIX){
					retour = _adxAdmSolution.AdxSadfsqCli.runCmd("cp "+_solpublished.ConfigPath+pstrSep+"solution.xml"+" "+_solpublished.ConfigPath+pstrSep+"Solution_Backup"+pstrSep+"solution.xml"+strConfigDate,out pstrRetour,out pstrRegle);
				}
				else{
					retour = _adxAdmSolution.AdxSadfsqCli.runCmd("copy "+_solpublished.ConfigPath+pstrSep+"solution.xml"+" "+_solpublished.ConfigPath+pstrSep+"Solution_Backup"+pstrSep+"solution.xml"+strConfigDate,out pstrRetour,out pstrRegle);
				}

				if (retour!=AdxServeur.CST_RESPONSE_OK){
					_traceHelper.error(_txtHelper.getText("errBackupSolution")+"\n"+retour);
					return "ko";
				}
			}

			// The new solution.xml is written before the publications list, which is why the
			// restore below is needed if the second write fails.
			retour=_adxAdmSolution.AdxSadfsqCli.putFile(strConfigFileName,strConfigSource);

			if (retour!=AdxServeur.CST_RESPONSE_OK){
				_traceHelper.error(_txtHelper.getText("errSaveSolution")+"\n"+retour);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgSaveSolution"));
			memStream = new MemoryStream();
			xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
 			xmlWriter.Formatting = Formatting.Indented;
 			xmlWriter.WriteStartDocument();	
			attXmlDoc=AdxSolList.toXml();
			attXmlDoc.WriteContentTo(xmlWriter);
 			xmlWriter.Flush();
 			memStream.ToArray();
			
			sr = new StreamReader(memStream);
 			memStream.Seek(0, System.IO.SeekOrigin.Begin);
			strConfigSource = sr.ReadToEnd();
			sr.Close();

			// On failure, the unchanged solution copy parsed earlier is serialized and written
			// back to solution.xml. The step returns "ko" whether or not that restore succeeds.
			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(strConfigDataPath,strConfigSource);

			if (retour!=AdxServeur.CST_RESPONSE_OK){
				_traceHelper.error(_txtHelper.getText("errSavePubs")+"\n"+retour);
				_traceHelper.info(_txtHelper.getText("msgSaveSolution")+"\n"+retour);
				memStream = new MemoryStream();
				xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
 				xmlWriter.Formatting = Formatting.Indented;
 				xmlWriter.WriteStartDocument();	
				attXmlDoc=attSolOld.toXml();
				attXmlDoc.WriteContentTo(xmlWriter);
 				xmlWriter.Flush();
 				memStream.ToArray();
 				memStream.Seek(0, System.IO.SeekOrigin.Begin);
				sr = new StreamReader(memStream);
				strConfigSource = sr.ReadToEnd();
				sr.Close();
				retour=_adxAdmSolution.AdxSadfsqCli.putFile(strConfigFileName,strConfigSource);
				if (retour!=AdxServeur.CST_RESPONSE_OK){
					_traceHelper.error(_txtHelper.getText("errSaveSolution"));
					_traceHelper.error(retour);
				}
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndExaleadPub"));
			return ret;
		}

		///<summary>pour chaque solution du fichier de publications, met a jour le composant dans sa solution.xml</summary>
		public String majsolutionpubs()
		{
			String ret = "ok";

			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginMajSolsPub"));
			////CHARGEMENT liste des solutions publiées, fichier de management des publications
			String strDataPath = _xmlExalead.SelectSingleNode("/module/component.exalead.path").InnerText;
			if (_adxAdmAdxInstall.PlateForm==ConfigCST.CST_UNIX){
				strDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + ConfigCST.CST_UNIX_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
			}
			else{
				strDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + ConfigCST.CST_WIN32_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
			}


			// isFileExist returns the OK constant when the file exists; any other response is
			// treated as absent.
			if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strDataPath) != AdxServeur.CST_RESPONSE_OK){
				_traceHelper.info(_txtHelper.getText("msgPubsFileNotExist"));
				return "ok";
			}

			_traceHelper.info(_txtHelper.getText("msgLoadPubsFile"));
			byte[] buffXml;
			retour=_adxAdmAdxInstall.AdxSadfsqCli.getFile(strDataPath,out buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errLoadPubFile"));
				_traceHelper.error(retour);
				return "ko";
			}
			
			XmlDocument attDocSolutionLst = new XmlDocument();
			try{
				attDocSolutionLst.Load(new MemoryStream(buffXml));
			}
			catch (Exception exc) {
				_traceHelper.error(_txtHelper.getText("errInvalidXml"));
				_traceHelper.error(exc.Message);
				return "ko";
			}
			
			CAdxSolutionList attSolLst = new CAdxSolutionList(attDocSolutionLst, _cfgConfig);


			//parcours des solutions, une par une
			foreach (IAdxSolution att_Sol in attSolLst.Values){
				//Connexion et authentification ADXADMIN
				Serveur attSrvSolution = ServeurProvider.getServeur(att_Sol.Server,_cfgConfig);
				try{
					_adxAdmSolution = new AdxAdmin(attSrvSolution.getHostName(),
														   attSrvSolution.getPort(),
														   attSrvSolution.getUser(),
														   attSrvSolution.getPwd(),
														   _cfgConfig);
				}
				catch (Exception exc){
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin")+" - ("+attSrvSolution.getHostName()+")");
					_traceHelper.error(exc.Message);
					ret = "warn";
					continue;
				}
				
				retour=_adxAdmSolution.connect();
				if (retour!=AdxServeur.CST_RESPONSE_OK){
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin")+" - ("+attSrvSolution.getHostName()+")");
					_traceHelper.error(retour);
					ret = "warn";
					continue;
				}


				//lecture de la solutions.xml
				string strConfigFileName = att_Sol.ConfigPath;
				String pstrSep = "";
				if (_adxAdmSolution.PlateForm==ConfigCST.CST_UNIX){
					strConfigFileName += ConfigCST.CST_UNIX_SEP + "solution.xml";
					pstrSep = ConfigCST.CST_UNIX_SEP;
				}
				else{
					strConfigFileName += ConfigCST.CST_WIN32_SEP + "solution.xml";
					pstrSep = ConfigCST.CST_WIN32_SEP;
				}				

				_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile")+"("+att_Sol.Name+")");
				byte[] buff;
 				retour=_adxAdmSolution.AdxSadfsqCli.getFile(strConfigFileName,out buff);
				if (retour!=AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
					_traceHelper.error(retour);
					_adxAdmSolution.close();
					ret = "warn";
					continue;
				}

				XmlDocument attDocSolutionSol = new XmlDocument();
				try{
					attDocSolutionSol.Load(new MemoryStream(buff));
				}
				catch (Exception exc) {
					_traceHelper.error(_txtHelper.getText("errInvalidXml"));
					_traceHelper.error(exc.Message);
					_adxAdmSolution.close();
					ret = "warn";
					continue;
				}
				
				CAdxSolution attSol = new CAdxSolution(_cfgConfig);
				attSol.fromXml(attDocSolutionSol);
				CAdxSolution attSolOld = new CAdxSolution(_cfgConfig);
				attSolOld.fromXml(attDocSolutionSol);

				// Built from _xmlExalead, which launchConfig and launchReConfig have just replaced
				// through majadxinstall.
				CAdxComponent attComponent = new CAdxComponent(_xmlExalead,_cfgConfig);
				IAdxComponent attCompFound=null;
				// Same match rule as the unpublish branch of DocPub: name, type, family and fully
				// qualified host name, with the first match winning.
				foreach (IAdxComponent tmpComp in attSol.Components){
					if (tmpComp.Name==attComponent.Name && tmpComp.Type==attComponent.Type && tmpComp.Family==attComponent.Family &&
						Serveur.getFullHostName(tmpComp.ServerName,_cfgConfig) == Serveur.getFullHostName(attComponent.ServerName,_cfgConfig)){
						attCompFound=tmpComp;
						break;
					}
				}
				if (attCompFound==null){
					_traceHelper.error(_txtHelper.getText("errComponentNotFound"));
					_adxAdmSolution.close();
					ret = "warn";
					continue;
				}
				else{
					// The matching component is reloaded from the current XML, and the whole
					// solution is saved through the controller.
					attCompFound.fromXml(_xmlExalead);
					retour=_exaleadCtrl.SaveSolutionXmlAndJson(attSol,_cfgConfig);
					if (retour!=AdxServeur.CST_RESPONSE_OK){
						_traceHelper.error(_txtHelper.getText("errSaveSolution")+"\n"+retour);
						_adxAdmSolution.close();
						ret = "warn";
						continue;
					}
					_adxAdmSolution.close();
				}
			}
			_traceHelper.info(_txtHelper.getText("msgEndMajSolsPub"));
			return ret;
		}

		///<summary> change admin password</summary>
		public String adminPwd()
		{
			String pstrDataPath;
			String pstrCmd;
			String pstrRetour;
			String pstrRegle;
			pstrDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText;

			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaAdminPwd"));

			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd="$SHELL "+_xmlExalead.SelectSingleNode("/module/exalead.tools.path").InnerText   + "/Encrypt.sh "
				+AdxServeur.decryptPasswd(_xmlExalead.SelectSingleNode("/module/exalead.login.adminpwd").InnerText);
				// The security file path uses the platform's separator, e.g. data path /d gives
				// /d/config/ProductSecurity.xml.
				pstrDataPath+="/config/ProductSecurity.xml";
			}else {
				pstrCmd=      _xmlExalead.SelectSingleNode("/module/exalead.tools.path").InnerText   + "\\Encrypt.bat "
				+AdxServeur.decryptPasswd(_xmlExalead.SelectSingleNode("/module/exalead.login.adminpwd").InnerText);
				pstrDataPath+="\\config\\ProductSecurity.xml";
			}

			//Charge Security.xml
			string pstrSourceFile;
			retour = _adxAdmAdxInstall.AdxSadfsqCli.readFile(pstrDataPath, out pstrSourceFile);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errExaGetSecurity"));
				_traceHelper.error(retour);
				return "ko";
			}
			XmlDocument xmlsecurity = new XmlDocument();
			// An unparsable file throws here. The exception reaches LaunchConfigurator's catch,
			// which marks this step "ko".
			xmlsecurity.LoadXml(pstrSourceFile);

			//Recupération du mot de passe encrypté
			retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd, out pstrRetour, out pstrRegle);
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!=""){
				_traceHelper.error(_txtHelper.getText("errExaGetAdminPwd"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour);
				_traceHelper.error(pstrRegle);
				return "ko";
			}

			//maj du fichier ProductSecurity.xml
			xmlsecurity.DocumentElement.Attributes["password"].InnerText=pstrRetour;

			// WriteStartDocument is not called here: WriteContentTo writes the document's own
			// nodes, so the file keeps whatever declaration it had.
			MemoryStream memStream = new MemoryStream(0);
			XmlTextWriter xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
			xmlWriter.Formatting = Formatting.Indented;
			xmlsecurity.WriteContentTo(xmlWriter);
			xmlWriter.Flush();
			memStream.Seek(0,System.IO.SeekOrigin.Begin);
			StreamReader sr = new StreamReader(memStream);
			String buffXml = sr.ReadToEnd();
			sr.Close();

			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(pstrDataPath,buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errExaPutSecurity"));
				_traceHelper.error(retour);
				return "ko";
			}

			// The result of this command is not checked, and the step returns "ok" either way.
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd = "$SHELL "+_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + "/bin/buildgct";
			}
			else{
				pstrCmd = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + "\\bin\\buildgct.exe";
			}

			retour=_adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd, out pstrRetour, out pstrRegle);

			_traceHelper.info(_txtHelper.getText("msgEndExaAdminPwd"));
			return "ok";
		}

		///<summary> paramétrage exalead spécifique à la solution</summary>
		public String configSpe()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaConfigSpe"));
			// Separator of the component's server, used for every path built in this method.
			String pstrSep=(_adxAdmAdxInstall.PlateForm==ConfigCST.CST_UNIX?"/":"\\");

			#region DEPLOIEMENT WEBAPP
			_traceHelper.info(_txtHelper.getText("msgExaPutWebapp"));
			String pstrCmd;
			String pstrRetour;
			String pstrRegle;
			String buffWebAppPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText;
			buffWebAppPath = buffWebAppPath + pstrSep + "SageSearchUI";
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				// On Unix, two command lines are sent: create the folder with its parents, then
				// copy the entries of the webapp folder (the trailing "/." copies its contents
				// rather than the folder itself). On Windows, the folder is created and xcopy runs
				// with /E for subfolders, /H for hidden files, /R for read-only targets and /Y to
				// overwrite without prompting.
				pstrCmd = "mkdir -p "+buffWebAppPath+"\n"
						 +"cp -R "+_xmlExalead.SelectSingleNode("/module/exalead.tools.path").InnerText+pstrSep+"webapp"+pstrSep+". "+buffWebAppPath;
			}
			else{
				pstrCmd = "mkdir "    +buffWebAppPath               +"\r\n"
						+ "xcopy /Q /E /H /Y /R "
						+_xmlExalead.SelectSingleNode("/module/exalead.tools.path").InnerText	+pstrSep
						+"webapp"
						+pstrSep
						+"*.* "+buffWebAppPath;
			}
			retour=_adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
			// A non-OK response or any error-stream text fails the step.
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
				_traceHelper.error(_txtHelper.getText("errExaPutWebapp"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour);
				_traceHelper.error(pstrRegle);
				return "ko";
			}

			// The jar in the tools folder is copied into the data path's javabin folder,
			// overwriting any file of that name (copy /Y on Windows).
			pstrCmd = (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX?"cp ":"copy /Y ")+_xmlExalead.SelectSingleNode("/module/exalead.tools.path").InnerText	+pstrSep
					+ "sage.jar "
					+_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText	+pstrSep
					+ "javabin";
			retour=_adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
				_traceHelper.error(_txtHelper.getText("errExaPutWebapp"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour);
				_traceHelper.error(pstrRegle);
				return "ko";
			}

			#endregion


			#region MAJ Install.xml du .war
			_traceHelper.info(_txtHelper.getText("msgExaFileInstal"));
			XmlDocument xmlinstal = new XmlDocument();
			// A template whose three values are all replaced below. The host comes from
			// component.exalead.servername and the ports are derived from exalead.tools.baseport.
			// Example: base port 10000 gives gatewayPort 10011 and searchAPISearchConfigPort
			// 10010. A non-numeric base port makes int.Parse throw, which LaunchConfigurator turns
			// into a "ko" step.
			xmlinstal.LoadXml("<instal><hostName>search-host.example</hostName><gatewayPort>15011</gatewayPort><searchAPISearchConfigPort>15010</searchAPISearchConfigPort></instal>");
			xmlinstal.SelectSingleNode("/instal/hostName").InnerText = _xmlExalead.SelectSingleNode("/module/component.exalead.servername").InnerText;
			int baseport=int.Parse(_xmlExalead.SelectSingleNode("/module/exalead.tools.baseport").InnerText);
			xmlinstal.SelectSingleNode("/instal/gatewayPort").InnerText=(baseport+11).ToString();
			xmlinstal.SelectSingleNode("/instal/searchAPISearchConfigPort").InnerText=(baseport+10).ToString();

			MemoryStream memStream = new MemoryStream(0);
			XmlTextWriter xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
			xmlWriter.Formatting = Formatting.Indented;
			xmlinstal.WriteContentTo(xmlWriter);
			xmlWriter.Flush();
			memStream.Seek(0,System.IO.SeekOrigin.Begin);
			StreamReader sr = new StreamReader(memStream);
			String buffXml = sr.ReadToEnd();
			sr.Close();

			// Written under the web app folder created above, in war-directory/WEB-INF.
			String pstrFilePath = buffWebAppPath + pstrSep + "war-directory" + pstrSep + "WEB-INF" + pstrSep + "Instal.xml";
			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(pstrFilePath,buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errPutFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			#endregion


			#region MAJ ProductSecurity.xml
			// ProductSecurity.xml is parsed and written back through the same indented UTF-8
			// writer, with no node changed.
			String pstrFileName = "ProductSecurity.xml";
			String pstrContentFile = "";
			XmlDocument xmlDictProp = new XmlDocument();

			pstrFileName          = "ProductSecurity.xml";
			_traceHelper.info(_txtHelper.getText("msgExaUpdFile")+" - "+pstrFileName);
			// The folder name comes from the CST_COMMAND_CONFIG constant, whose value is also the
			// folder's name. Changing that constant would change all five file paths in this
			// method.
			pstrFilePath          = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + pstrSep + CST_COMMAND_CONFIG + pstrSep + pstrFileName;
			pstrContentFile       = "";
			xmlDictProp           = new XmlDocument();

			retour = _adxAdmAdxInstall.AdxSadfsqCli.readFile(pstrFilePath, out pstrContentFile);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errLoadFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			xmlDictProp.LoadXml(pstrContentFile);

			memStream = new MemoryStream(0);
			xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
			xmlWriter.Formatting = Formatting.Indented;
			xmlDictProp.WriteContentTo(xmlWriter);
			xmlWriter.Flush();
			memStream.Seek(0,System.IO.SeekOrigin.Begin);
			sr = new StreamReader(memStream);
			buffXml = sr.ReadToEnd();
			sr.Close();

			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(pstrFilePath,buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errPutFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			#endregion


			#region MAJ Deployment.xml
			pstrFileName          = "Deployment.xml";
			_traceHelper.info(_txtHelper.getText("msgExaUpdFile")+" - "+pstrFileName);
			pstrFilePath          = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + pstrSep + CST_COMMAND_CONFIG + pstrSep + pstrFileName;
			pstrContentFile       = "";
			xmlDictProp              = new XmlDocument();

			retour = _adxAdmAdxInstall.AdxSadfsqCli.readFile(pstrFilePath, out pstrContentFile);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errLoadFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			xmlDictProp.LoadXml(pstrContentFile);

			// XPath needs a prefix bound to the file's namespace to find namespaced elements. The
			// prefix name is local to this manager and need not match the file.
			XmlNamespaceManager xmlnsmanager = new XmlNamespaceManager(xmlDictProp.NameTable);
			xmlnsmanager.AddNamespace("v10","exa:exa.bee.deploy.v10");
			XmlNode xmlHost=xmlDictProp.SelectSingleNode("/v10:DeploymentConfig/v10:Host",xmlnsmanager);
			XmlNode xmlDictRefRole = xmlDictProp.SelectSingleNode("/v10:DeploymentConfig/v10:Host/v10:Role[@name=\"DictionaryBuilder\"]",xmlnsmanager);
			XmlNode xmlnewRole = xmlDictProp.CreateNode(XmlNodeType.Element,"Role","exa:exa.bee.deploy.v10");
			// The new Role element, created in the same namespace, is inserted right after the
			// DictionaryBuilder role. If that role is absent, InsertAfter receives null and places
			// the new element first among Host's children. If Host itself is absent, the call
			// throws.
			xmlHost.InsertAfter(xmlnewRole,xmlDictRefRole);
			xmlnewRole.Attributes.Append(xmlDictProp.CreateAttribute("name"));
			xmlnewRole.Attributes["name"].InnerText="JavaAnalyzer";
			// The role gets two RoleAttribute children, instance 0 and port 0.
			xmlnewRole.InnerXml = "<RoleAttribute name=\"instance\" value=\"0\" />"
								  +"<RoleAttribute name=\"port\" value=\"0\" />";

			memStream = new MemoryStream(0);
			xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
			xmlWriter.Formatting = Formatting.Indented;
			xmlDictProp.WriteContentTo(xmlWriter);
			xmlWriter.Flush();
			memStream.Seek(0,System.IO.SeekOrigin.Begin);
			sr = new StreamReader(memStream);
			buffXml = sr.ReadToEnd();
			sr.Close();

			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(pstrFilePath,buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errPutFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			#endregion



			#region MAJ Analysis.xml
			pstrFileName          = "Analysis.xml";
			_traceHelper.info(_txtHelper.getText("msgExaUpdFile")+" - "+pstrFileName);
			pstrFilePath          = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + pstrSep + CST_COMMAND_CONFIG + pstrSep + pstrFileName;
			pstrContentFile       = "";
			xmlDictProp              = new XmlDocument();

			retour = _adxAdmAdxInstall.AdxSadfsqCli.readFile(pstrFilePath, out pstrContentFile);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errLoadFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			xmlDictProp.LoadXml(pstrContentFile);

			//namespaceManager
			xmlnsmanager = new XmlNamespaceManager(xmlDictProp.NameTable);
			// The custom processor is appended as the last child of the first AnalysisPipeline
			// found, with its name and classId attributes.
			xmlnsmanager.AddNamespace("v10","exa:com.exalead.indexing.analysis.v10");

			//New node
			XmlNode xmlAnalysisPipeline = xmlDictProp.SelectSingleNode("/v10:AnalysisConfigList/v10:AnalysisConfig/v10:AnalysisPipeline",xmlnsmanager);
			XmlNode xmlCustomProcessor = xmlDictProp.CreateNode(XmlNodeType.Element,"CustomDocumentProcessor","exa:com.exalead.indexing.analysis.v10");
			xmlAnalysisPipeline.AppendChild(xmlCustomProcessor);
			xmlCustomProcessor.Attributes.Append(xmlDictProp.CreateAttribute("name"));
			xmlCustomProcessor.Attributes["name"].InnerText="CustomDocumentProcessor.Sage";
			xmlCustomProcessor.Attributes.Append(xmlDictProp.CreateAttribute("classId"));
			xmlCustomProcessor.Attributes["classId"].InnerText="java:fr.sage.cloudview.processors.LanguageProcessor";

			memStream = new MemoryStream(0);
			xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
			xmlWriter.Formatting = Formatting.Indented;
			xmlDictProp.WriteContentTo(xmlWriter);
			xmlWriter.Flush();
			memStream.Seek(0,System.IO.SeekOrigin.Begin);
			sr = new StreamReader(memStream);
			buffXml = sr.ReadToEnd();
			sr.Close();

			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(pstrFilePath,buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errPutFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			#endregion


			#region MAJ SearchLogicList.xml
			pstrFileName = "SearchLogicList.xml";
			_traceHelper.info(_txtHelper.getText("msgExaUpdFile") + " - " + pstrFileName);
			pstrFilePath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + pstrSep + CST_COMMAND_CONFIG + pstrSep + pstrFileName;
			pstrContentFile = "";
			xmlDictProp = new XmlDocument();

			retour = _adxAdmAdxInstall.AdxSadfsqCli.readFile(pstrFilePath, out pstrContentFile);
			if (retour != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errLoadFile") + " - " + pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			xmlDictProp.LoadXml(pstrContentFile);

			//namespaceManager
			xmlnsmanager = new XmlNamespaceManager(xmlDictProp.NameTable);
			// SearchLogicList.xml mixes two namespaces, so both prefixes are registered.
			xmlnsmanager.AddNamespace("v10", "exa:com.exalead.mercury.mami.search.v10");
			xmlnsmanager.AddNamespace("v20", "exa:com.exalead.search.v20");

			//delete a node
			XmlNode xmlCategorySynthesisConfig = xmlDictProp.SelectSingleNode("/v10:SearchLogicList/v10:SearchLogic/v20:CategorySynthesisConfig", xmlnsmanager);
			// If present, the CategorySynthesisConfig element is emptied. Its children are
			// removed, then its content becomes a single space followed by CRLF. The element
			// therefore keeps its attributes and separate start and end tags.
			if(xmlCategorySynthesisConfig != null)
			{
				while(xmlCategorySynthesisConfig.ChildNodes.Count > 0)
				{
					xmlCategorySynthesisConfig.RemoveChild(xmlCategorySynthesisConfig.FirstChild);
				}
				xmlCategorySynthesisConfig.InnerText = " ";
				xmlCategorySynthesisConfig.AppendChild(xmlDictProp.CreateTextNode("\r\n"));
			}

			XmlNode xmlSearchLogic = xmlDictProp.SelectSingleNode("/v10:SearchLogicList/v10:SearchLogic", xmlnsmanager);
			XmlNode xmlRelatedTermsSynthesisConfig = xmlDictProp.SelectSingleNode("/v10:SearchLogicList/v10:SearchLogic/v20:RelatedTermsSynthesisConfig", xmlnsmanager);
			// RelatedTermsSynthesisConfig must be a child of SearchLogic. If it is missing,
			// RemoveChild throws and the step ends in LaunchConfigurator's catch.
			xmlSearchLogic.RemoveChild(xmlRelatedTermsSynthesisConfig);

			XmlNode xmlTextInterpreter = xmlDictProp.SelectSingleNode("/v10:SearchLogicList/v10:SearchLogic/v10:UQLConfig/v10:TextInterpreter", xmlnsmanager);
			XmlNode xmlLemmatizationTextModule = xmlDictProp.CreateNode(XmlNodeType.Element, "LemmatizationTextModule", "exa:com.exalead.mercury.mami.search.v10");
			// A lemmatization module is appended under TextInterpreter with the four attribute
			// values set here.
			xmlTextInterpreter.AppendChild(xmlLemmatizationTextModule);
			xmlLemmatizationTextModule.Attributes.Append(xmlDictProp.CreateAttribute("enableMasculinisation"));
			xmlLemmatizationTextModule.Attributes["enableMasculinisation"].InnerText = "false";
			xmlLemmatizationTextModule.Attributes.Append(xmlDictProp.CreateAttribute("masculineRankingDistance"));
			xmlLemmatizationTextModule.Attributes["masculineRankingDistance"].InnerText = "2";
			xmlLemmatizationTextModule.Attributes.Append(xmlDictProp.CreateAttribute("rankingDistance"));
			xmlLemmatizationTextModule.Attributes["rankingDistance"].InnerText = "1";
			xmlLemmatizationTextModule.Attributes.Append(xmlDictProp.CreateAttribute("enabledByDefaultOnAllWords"));
			xmlLemmatizationTextModule.Attributes["enabledByDefaultOnAllWords"].InnerText = "2";

			XmlNode xmlApproximateTextModule = xmlDictProp.SelectSingleNode("/v10:SearchLogicList/v10:SearchLogic/v10:UQLConfig/v10:TextInterpreter/v10:ApproximateTextModule", xmlnsmanager);
			// Attributes[...] returns null when the attribute is missing, so the approximate
			// module must already carry enabledByDefaultOnAllWords.
			xmlApproximateTextModule.Attributes["enabledByDefaultOnAllWords"].InnerText = "true";


			memStream = new MemoryStream(0);
			xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
			xmlWriter.Formatting = Formatting.Indented;
			xmlDictProp.WriteContentTo(xmlWriter);
			xmlWriter.Flush();
			memStream.Seek(0, System.IO.SeekOrigin.Begin);
			sr = new StreamReader(memStream);
			buffXml = sr.ReadToEnd();
			sr.Close();

			retour = _adxAdmAdxInstall.AdxSadfsqCli.putFile(pstrFilePath, buffXml);
			if (retour != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errPutFile") + " - " + pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}


			#endregion


			#region MAJ SearchUI.xml
			pstrFileName          = "SearchUI.xml";
			_traceHelper.info(_txtHelper.getText("msgExaUpdFile")+" - "+pstrFileName);
			pstrFilePath          = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + pstrSep + CST_COMMAND_CONFIG + pstrSep + pstrFileName;
			pstrContentFile       = "";
			xmlDictProp              = new XmlDocument();

			retour = _adxAdmAdxInstall.AdxSadfsqCli.readFile(pstrFilePath, out pstrContentFile);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errLoadFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			xmlDictProp.LoadXml(pstrContentFile);

			//namespaceManager
			xmlnsmanager = new XmlNamespaceManager(xmlDictProp.NameTable);
			xmlnsmanager.AddNamespace("v10","exa:com.exalead.mercury.mami.searchui.v10");

			//MAJ node
			XmlNode xmlSearchApplication = xmlDictProp.SelectSingleNode("/v10:SearchUIConfig/v10:SearchApplication",xmlnsmanager);
			xmlSearchApplication.Attributes.Append(xmlDictProp.CreateAttribute("war"));
			xmlSearchApplication.Attributes["war"].InnerText="file:///"+buffWebAppPath+pstrSep+"search-ui.war";

			memStream = new MemoryStream(0);
			xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
			xmlWriter.Formatting = Formatting.Indented;
			xmlDictProp.WriteContentTo(xmlWriter);
			xmlWriter.Flush();
			memStream.Seek(0,System.IO.SeekOrigin.Begin);
			sr = new StreamReader(memStream);
			buffXml = sr.ReadToEnd();
			sr.Close();

			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(pstrFilePath,buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errPutFile")+" - "+pstrFilePath);
				_traceHelper.error(retour);
				return "ko";
			}
			#endregion




			_traceHelper.info(_txtHelper.getText("msgEndExaConfigSpe"));
			retour = "ok";

			return retour;
		}

		///<summary>MAJ dynamique des folders</summary>
		public String majFoldPublication()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaPublishFolds"));

			//recup des folders publiables changés
			//parcours des solutions, une par une
			for (int i=0;i<_lstSolsFolder.Count;i++){
				IAdxSolution att_Sol = (IAdxSolution)_lstSolsFolder.GetKey(i);
				XmlDocument attDocFolder = (XmlDocument)_lstSolsFolder.GetByIndex(i);
				XmlNodeList xnList = attDocFolder.SelectNodes("/dossiers/dossier");
				_traceHelper.info(_txtHelper.getText("msgExaPubFoldSolMaj")+" - "+att_Sol.Name);
				foreach (XmlNode xnFold in xnList){
					String strIdFold = xnFold.Attributes["id"].InnerText;
					//contact le search pour changer la propriété
					if (xnFold.Attributes["publiasear"].InnerText != xnFold.Attributes["publiasearorig"].InnerText){
						_traceHelper.info(_txtHelper.getText("msgExaPubFoldMaj")+" - "+strIdFold);
						Serveur Srv = ServeurProvider.getServeur(att_Sol.Server,_cfgConfig);
						ArrayList lstAdxClient = (ArrayList)_lstSolsFolderCli.GetByIndex(i);
						// Item 4 of the client settings sets the port on the server object before
						// the client is built from it.
						Srv.setPort((String)lstAdxClient[4]);
						AdxClient AdxCli = new AdxClient((String)lstAdxClient[0],(String)lstAdxClient[1],AdxServeur.cryptPasswd((String)lstAdxClient[2]),(String)lstAdxClient[3],Srv,_cfgConfig);
						retour=AdxCli.connect();
						if (retour!=AdxServeur.CST_RESPONSE_OK) {
							_traceHelper.error(_txtHelper.getText("errExaSupInit"));
							_traceHelper.error(retour);
							return "ko";
						}
						// The long timeout is set before the remote call.
						AdxCli.setLongTimeout();
						ArrayList lstparam = new ArrayList();
						lstparam.Add(strIdFold);
						lstparam.Add("");
						lstparam.Add("");
						lstparam.Add("");

						ArrayList lstRetour = null;
						// Only the exact value "YES" requests publication; any other value sends
						// the unpublish call.
						if (xnFold.Attributes["publiasear"].InnerText=="YES"){
							retour = AdxCli.sendCallRemote("PATCHASR:PUBLI",lstparam,out lstRetour);
						}
						else{
							retour = AdxCli.sendCallRemote("PATCHASR:DEPUBLI",lstparam,out lstRetour);
						}
						// The client is closed before its result is checked, so every path after
						// the call leaves it closed.
						AdxCli.close();
					
						if (retour!=AdxServeur.CST_RESPONSE_OK) {
							_traceHelper.error(_txtHelper.getText("errExaSupInit"));
							_traceHelper.error(retour);
							return "ko";
						}
						_traceHelper.info(lstRetour[2]);
						_traceHelper.info(lstRetour[3]);
						// Item 1 of the reply must be the string "1"; items 2 and 3 are only
						// written to the trace. The reply must hold at least four items, because
						// items 2 and 3 are read before this check.
						if ((String)lstRetour[1]!="1"){
							_traceHelper.error(_txtHelper.getText("errExaSupInit"));
							_traceHelper.error(retour);
							return "ko";
						}
					}
				}
			}

			_traceHelper.info(_txtHelper.getText("msgEndExaPublishFolds"));
			return "ok";
		}

		///<summary> MAJ dynamique des publs</summary>
		public String majPublication()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			//CHARGEMENT SOLUTION
			_traceHelper.info(_txtHelper.getText("msgBeginExaPublishToSol"));

			// The solution's server comes from _solpublished.Server, so this method needs an
			// instance built with a non-null solution.
			Serveur attSrvSolution = ServeurProvider.getServeur(_solpublished.Server,_cfgConfig);
			try{
				_adxAdmSolution = new AdxAdmin(attSrvSolution.getHostName(),
											           attSrvSolution.getPort(),
											           attSrvSolution.getUser(),
											           attSrvSolution.getPwd(),
											           _cfgConfig);
			}
			catch (Exception exc){
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin")+" - ("+attSrvSolution.getHostName()+")");
				_traceHelper.error(exc.Message);
				return "ko";
			}
			
			retour=_adxAdmSolution.connect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin")+" - ("+attSrvSolution.getHostName()+")");
				_traceHelper.error(retour);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginDocPub"));

			//lecture de la solutions.xml
			string strConfigFileName = _solpublished.ConfigPath;
			String strConfigDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText;
			String pstrSep = "";
			if (_adxAdmSolution.PlateForm==ConfigCST.CST_UNIX){
				strConfigFileName += ConfigCST.CST_UNIX_SEP + "solution.xml";
				pstrSep = ConfigCST.CST_UNIX_SEP;
			}
			else{
				strConfigFileName += ConfigCST.CST_WIN32_SEP + "solution.xml";
				pstrSep = ConfigCST.CST_WIN32_SEP;
			}
			if (_adxAdmAdxInstall.PlateForm==ConfigCST.CST_UNIX){
				strConfigDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + ConfigCST.CST_UNIX_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
			}
			else{
				strConfigDataPath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + ConfigCST.CST_WIN32_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
			}

			_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile"));
			byte[] buffXml;
			retour=_adxAdmSolution.AdxSadfsqCli.getFile(strConfigFileName,out buffXml);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
				_traceHelper.error(retour);
				return "ko";
			}

			XmlDocument attDocSolution = new XmlDocument();
			try{
				attDocSolution.Load(new MemoryStream(buffXml));
			}
			catch (Exception exc) {
				_traceHelper.error(_txtHelper.getText("errInvalidXml"));
				_traceHelper.error(exc.Message);
				return "ko";
			}
			
			IAdxSolution attSol = new CAdxSolution(_cfgConfig);
			attSol.fromXml(attDocSolution);
			IAdxSolution attSolOld = new CAdxSolution(_cfgConfig);
			attSolOld.fromXml(attDocSolution);

			//lecture du publications.xml
			CAdxSolutionList AdxSolList=null;

			if (_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strConfigDataPath)==AdxServeur.CST_RESPONSE_OK){
				_traceHelper.info(_txtHelper.getText("msgLoadPubsFile"));
				byte[] buffXmlList;
				retour=_adxAdmAdxInstall.AdxSadfsqCli.getFile(strConfigDataPath,out buffXmlList);
				if (retour!=AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errLoadPubFile"));
					_traceHelper.error(retour);
					return "ko";
				}

				XmlDocument docPubliList = new XmlDocument();
				try{
					docPubliList.Load(new MemoryStream(buffXmlList));
				}
				catch (Exception exc) {
					_traceHelper.error(_txtHelper.getText("errInvalidXml"));
					_traceHelper.error(exc.Message);
					return "ko";
				}
				AdxSolList = new CAdxSolutionList(docPubliList,_cfgConfig);
			}
			else{
				XmlDocument docPubliList = new XmlDocument();
				docPubliList.LoadXml("<solutions/>");
				AdxSolList = new CAdxSolutionList(docPubliList,_cfgConfig);
			}

			//Creation de l'objet bo
			CAdxComponent attCompExa = new CAdxComponent(_xmlExalead,_cfgConfig);

			//publication ou depublication
			if (_strCommand==CST_COMMAND_PUBLISH){ //publication
				attSol.Components.Add(attCompExa);
				AdxSolList.Add(attSol.Name,attSol);
			}
			else{ //depublication
				IAdxComponent attDelComp = null;
				foreach (IAdxComponent attBOComp in attSol.Components){
					if (attBOComp.Name==attCompExa.Name && attBOComp.Type==attCompExa.Type && attBOComp.Family==attCompExa.Family
						&& Serveur.getFullHostName(attBOComp.ServerName,_cfgConfig) == Serveur.getFullHostName(attCompExa.ServerName,_cfgConfig) ){
						attDelComp=attBOComp;
						break;
					}
				}
				if (attDelComp==null){
					_traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
				}
				else{
					attSol.Components.Remove(attDelComp);
				}
				AdxSolList.Remove(attSol.Name);
			}

			//Sauvegarde de la solution.xml
			retour=_exaleadCtrl.SaveSolutionXmlAndJson(attSol,_cfgConfig);
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				_traceHelper.error(_txtHelper.getText("errSaveSolution")+"\n"+retour);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgSaveSolution"));
			MemoryStream memStream = new MemoryStream();
			XmlTextWriter xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
 			xmlWriter.Formatting = Formatting.Indented;
 			xmlWriter.WriteStartDocument();	
			XmlDocument attXmlDoc=AdxSolList.toXml();
			attXmlDoc.WriteContentTo(xmlWriter);
 			xmlWriter.Flush();
 			memStream.ToArray();
			
			StreamReader sr = new StreamReader(memStream);
 			memStream.Seek(0, System.IO.SeekOrigin.Begin);
			string strConfigSource = sr.ReadToEnd();
			sr.Close();

			retour=_adxAdmAdxInstall.AdxSadfsqCli.putFile(strConfigDataPath,strConfigSource);

			if (retour!=AdxServeur.CST_RESPONSE_OK){
				_traceHelper.error(_txtHelper.getText("errSavePubs")+"\n"+retour);
				_traceHelper.info(_txtHelper.getText("msgSaveSolution")+"\n"+retour);
				memStream = new MemoryStream();
				xmlWriter = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);
 				xmlWriter.Formatting = Formatting.Indented;
 				xmlWriter.WriteStartDocument();	
				attXmlDoc=attSolOld.toXml();
				attXmlDoc.WriteContentTo(xmlWriter);
 				xmlWriter.Flush();
 				memStream.ToArray();
 				memStream.Seek(0, System.IO.SeekOrigin.Begin);
				sr = new StreamReader(memStream);
				strConfigSource = sr.ReadToEnd();
				sr.Close();
				retour=_adxAdmSolution.AdxSadfsqCli.putFile(strConfigFileName,strConfigSource);
				if (retour!=AdxServeur.CST_RESPONSE_OK){
					_traceHelper.error(_txtHelper.getText("errSaveSolution"));
					_traceHelper.error(retour);
				}
				return "ko";
			}


			_traceHelper.info(_txtHelper.getText("msgEndExaPublishToSol"));
			return "ok";
		}

		///<summary>Redemarrage du service</summary>
		public String serviceRestart()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}


			_traceHelper.info(_txtHelper.getText("msgBeginExaServiceRestart"));

			String pstrCmd;
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd = "cd " + _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + "/bin\n"
						 +"./cvinit.sh stop\n./cvinit.sh start";
			}
			else{
				// The Windows service name is a fixed prefix followed by component.exalead.name;
				// checkServiceStarted, serviceStop, serviceConf and serviceUnregister build the
				// same name.
				pstrCmd = "net stop \"Exalead CloudView - "+_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText+"\"\r\n"
						+ "net start \"Exalead CloudView - "+_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText+"\"";
			}
			String pstrRetour;
			String pstrRegle;
			retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
			// Any error-stream text fails the step, even when the command's response is OK.
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
				_traceHelper.error(_txtHelper.getText("errExaServiceRestart"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour);
				_traceHelper.error(pstrRegle);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgWaitExaServiceToStart"));

			System.Threading.Thread.Sleep(60000);
			_traceHelper.info(_txtHelper.getText("msgEndExaServiceRestart"));
			return checkServiceStarted();
		}

		///<summary> lancement du post install</summary>
		public String postinstall()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaPostInstall"));

			String pstrCmd;
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd = "cd " + _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + "/bin\n"
						 +"./postinstall.sh --numberOfIndexSlices="+_xmlExalead.SelectSingleNode("/module/exalead.tools.slices").InnerText;
			}
			else{
				pstrCmd = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText+"\\bin\\postinstall.exe --numberOfIndexSlices="+_xmlExalead.SelectSingleNode("/module/exalead.tools.slices").InnerText;
			}
			String pstrRetour;
			String pstrRegle;
			retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
				_traceHelper.error(_txtHelper.getText("errExaPostInstall"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour);
				_traceHelper.error(pstrRegle);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndExaPostInstall"));
			return "ok";
		}

		///<summary> verifie si le service demarre bien</summary>
		public String checkServiceStarted()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgCheckIfExaServiceStarted"));

			String pstrCmd;
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd= "cd " + _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + "/bin\n"
						+"./cvinit.sh status";
			}
			else{
				// net start with no argument lists the running services, one per line.
				pstrCmd= "net start";

			}
			String pstrRetour;
			String pstrRegle;
			retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
				_traceHelper.error(_txtHelper.getText("errLoadExaleadServices"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour);
				_traceHelper.error(pstrRegle);
				return "ko";
			}
			StringReader sr = new StringReader(pstrRetour);
			bool Ok = false;
			// Each line is trimmed before the equality test, so a name surrounded by spaces
			// matches. A service whose name ends in idx10 does not match component name idx1,
			// because the test is equality, not prefix.
			while (sr.Peek() != -1){
				String ligne = sr.ReadLine().Trim();
				if (ligne=="Exalead CloudView - "+_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText){
					Ok=true;
				}
			}
			if (!Ok){
				// The error is logged only when _cfgConfig.BDEBUG is set, because serviceStop
				// expects "ko" when the service is already stopped.
				if (_cfgConfig.BDEBUG) _traceHelper.error(_txtHelper.getText("errExaServiceNotStarted"));
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgExaServiceStarted"));
			_traceHelper.info(_txtHelper.getText("msgEndCheckIfExaServiceStarted"));
			return "ok";
		}

		///<summary> Update serial</summary>
		public String updateSerial()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaLicUpdt"));

			if (_xmlExalead.SelectSingleNode("/module/exalead.tools.serialpath").InnerText.Trim()!=""){
				// The local path is always joined with a backslash, whatever platform the server
				// runs.
				String pstrLicFile = _xmlExalead.SelectSingleNode("/module/exalead.tools.serialpath").InnerText.Trim() +"\\license.txt";
				if (!System.IO.File.Exists(pstrLicFile)){
					_traceHelper.warning(_txtHelper.getText("errExaLicNotFound")+" - "+pstrLicFile);
					return "warn";
				}

				_traceHelper.info(_txtHelper.getText("msgExaLicCopy"));

				String pstrLicFilePath = _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + (_adxAdmAdxInstall.PlateForm==ConfigCST.CST_UNIX?"/":"\\") + "license.txt";

				String pstrCmd;
				String pstrRetour;
				String pstrRegle;
				// Example: data path /d gives "cp /d/license.txt /d/license.txt.sav". A failed
				// backup stops the step before the license is replaced.
				pstrCmd = (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX?"cp ":"copy /Y ")+pstrLicFilePath+" "+pstrLicFilePath+".sav";

				retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
				if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
					_traceHelper.error(_txtHelper.getText("errExaBackupLic"));
					_traceHelper.error(retour);
					_traceHelper.error(pstrRetour);
					_traceHelper.error(pstrRegle);
					return "ko";
				}

				retour = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(pstrLicFile,pstrLicFilePath);
				if (retour!=AdxServeur.CST_RESPONSE_OK) {
					_traceHelper.error(_txtHelper.getText("errExaPutLic"));
					_traceHelper.error(retour);
					return "ko";
				}
			}

			_traceHelper.info(_txtHelper.getText("msgEndExaLicUpdt"));

			return "ok";
		}

		///<summary> service config</summary>
		public String serviceConf()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaServiceConfig"));

			String pstrCmd;
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd= "cd " + _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + "/bin\n"
						+"./cvinit.sh start";
			}
			else{
				pstrCmd= _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText+"\\bin\\registerservice.exe "
						+"-name \"Exalead CloudView - "+_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText+"\""
						+" -command "+_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText+"\\bin\\cvd.exe";
				// A service user other than localsystem (compared case-insensitively) is added to
				// the command, with its password decrypted from exalead.login.servicepwd.
				if (_xmlExalead.SelectSingleNode("/module/exalead.login.serviceusr").InnerText.ToLower()!="localsystem"){
 					pstrCmd+=" -user \""+_xmlExalead.SelectSingleNode("/module/exalead.login.serviceusr").InnerText+"\""
							 +" -password \""+AdxServeur.decryptPasswd(_xmlExalead.SelectSingleNode("/module/exalead.login.servicepwd").InnerText)+"\"";
				}
				pstrCmd+="\r\n"
						+ "net start \"Exalead CloudView - "+_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText+"\"";
			}
			String pstrRetour;
			String pstrRegle;
			retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
			String ret="ok";
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
				// The license-expiry text turns the failure into a warning even when the response
				// itself was not OK.
				if (pstrRegle.IndexOf("exa.exe: license expires in")!=-1){
					_traceHelper.warning(pstrRegle);
					ret="warn";
				}
				else {
					_traceHelper.error(_txtHelper.getText("errExaServiceConfig"));
					_traceHelper.error(retour);
					_traceHelper.error(pstrRetour);
					_traceHelper.error(pstrRegle);
					return "ko";
				}
			}
			_traceHelper.info(_txtHelper.getText("msgWaitExaServiceToStart"));
			System.Threading.Thread.Sleep(60000);
			_traceHelper.info(_txtHelper.getText("msgEndExaServiceConfig"));
			String TestSrv;
			TestSrv = checkServiceStarted();
			if (TestSrv!="ok") return TestSrv;
			return ret;
		}

		///<summary>Desinstalle Exalead</summary>
		public String serviceUnregister()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaServiceDelete"));
			String buffCmd;
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				// On Unix serviceConf registers no service (cvinit.sh only starts it): nothing to unregister.
				_traceHelper.info(_txtHelper.getText("msgEndExaServiceDelete"));
				return "ok";
			}
			buffCmd=_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText+"\\bin\\unregisterservice.exe";
			if  (_adxAdmAdxInstall.AdxSadfsqCli.isFileExistDos(buffCmd) == AdxServeur.CST_RESPONSE_OK){
				buffCmd+=" -name \"Exalead CloudView - "+_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText+"\"";
				String pstrRetour;
				String pstrRegle;
				//execution de la ligne de commande
				retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(buffCmd,out pstrRetour,out pstrRegle);
				if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
					if (pstrRegle.IndexOf("exa.exe: license expires in")!=-1 || pstrRegle.IndexOf("Error schService")!=-1){
						_traceHelper.warning(pstrRegle);
						return "warn";
					}
					else {
						_traceHelper.error(_txtHelper.getText("errExaServiceDelete"));
						_traceHelper.error(retour);
						_traceHelper.error(pstrRetour);
						_traceHelper.error(pstrRegle);
						return "ko";
					}
				}
			}

			_traceHelper.info(_txtHelper.getText("msgEndExaServiceDelete"));
			return "ok";
		}

		///<summary>arrete le service</summary>
		public String serviceStop()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaServiceStop"));

			if (checkServiceStarted()=="ok") {

				String pstrCmd;
				if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
					pstrCmd= "cd " + _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText + "/bin\n"
						    +"./cvinit.sh stop";
				}
				else{
					pstrCmd= "net stop \"Exalead CloudView - "+_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText+"\"";
				}
				String pstrRetour;
				String pstrRegle;
				retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
				if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
					_traceHelper.error(_txtHelper.getText("errExaServiceStop"));
					_traceHelper.error(retour);
					_traceHelper.error(pstrRetour);
					_traceHelper.error(pstrRegle);
					return "ko";
				}

				_traceHelper.info(_txtHelper.getText("msgWaitExaServiceToStop"));

				System.Threading.Thread.Sleep(60000);
				_traceHelper.info(_txtHelper.getText("msgEndExaServiceStop"));

			}

			if (checkServiceStarted()=="ok"){
				return "ko";
			}
			return "ok";
		}

		///<summary>delete exalead configuration</summary>
		public String deleteConfig()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgBeginExaConfigDelete"));

			String pstrCmd;
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd= "cd " + _xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText+"\n";
				pstrCmd+="rm -rf *";
			}
			else{
				String pstrRetour;
				String pstrRegle;
				retour=_adxAdmAdxInstall.AdxSadfsqCli.runCmd("mkdir "+_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText,out pstrRetour,out pstrRegle);
				pstrRetour=null; pstrRegle=null;

				pstrCmd ="rmdir /S /Q "+_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText+"\r\n";
				pstrCmd+="mkdir "+_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText+"\r\n";
			}
			String pstrRetour1;
			String pstrRegle1;
			retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour1,out pstrRegle1);
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle1!="") {
				_traceHelper.error(_txtHelper.getText("errExaServiceConfigDelete"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour1);
				_traceHelper.error(pstrRegle1);
				return "ko";
			}
			String pstrRetour2;
			String pstrRegle2;
			_adxAdmAdxInstall.AdxSadfsqCli.runCmd("mkdir "+_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText,out pstrRetour2,out pstrRegle2);
			
			_traceHelper.info(_txtHelper.getText("msgEndExaConfigDelete"));
			return "ok";
		}

		///<summary>initialisation d'une config exalead</summary>
		public String configInit()
		{
			//ADXADMIN connexion
			String retour = adxadminConnect();
			if (retour!=AdxServeur.CST_RESPONSE_OK){
				return "ko";
			}
			retour=serviceStop();
			if (retour!="ok") return retour;
			retour=serviceUnregister();
			retour=deleteConfig();
			if (retour!="ok") return retour;

			_traceHelper.info(_txtHelper.getText("msgBeginExaConfig"));

			String pstrLicFilePath = "license.txt";
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrLicFilePath = _xmlExalead.SelectSingleNode("/module/exalead.files.toolpath").InnerText + "/license.txt";
			}
			else{
				pstrLicFilePath = _xmlExalead.SelectSingleNode("/module/exalead.files.toolpath").InnerText + "\\license.txt";
			}

			//Charge le fichier de license
			_traceHelper.info(_txtHelper.getText("msgExaLicChecking"));
			String pstrCmd;
			String pstrRetour;
			String pstrRegle;
			if (_xmlExalead.SelectSingleNode("/module/exalead.tools.serialpath").InnerText.Trim()!=""){
				String pstrLicFile = _xmlExalead.SelectSingleNode("/module/exalead.tools.serialpath").InnerText.Trim() +"\\license.txt";
				// A missing local license only logs warnings and falls back to the default server
				// path, which is checked below.
				if (!System.IO.File.Exists(pstrLicFile)){
					_traceHelper.warning(_txtHelper.getText("errExaLicNotFound")+" - "+pstrLicFile);
					_traceHelper.warning(_txtHelper.getText("errExaLicDefault")+" - "+pstrLicFilePath);
				}
				else{
					_traceHelper.info(_txtHelper.getText("msgExaLicCopy"));
					pstrLicFilePath = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp + (_adxAdmAdxInstall.PlateForm==ConfigCST.CST_UNIX?"/":"\\") + "license.txt";
					retour = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(pstrLicFile,pstrLicFilePath);
					if (retour!=AdxServeur.CST_RESPONSE_OK) {
						_traceHelper.error(_txtHelper.getText("errExaPutLic"));
						_traceHelper.error(retour);
						return "ko";
					}
				}
			}
			// Whichever license path was chosen must exist on the server, or the step fails before
			// the installer runs.
			retour = _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(pstrLicFilePath);
			if (retour!=AdxServeur.CST_RESPONSE_OK) {
				_traceHelper.error(_txtHelper.getText("errExaLicNotFound")+" - "+pstrLicFilePath);
				_traceHelper.error(retour);
				return "ko";
			}

			//lancement de la configuration Exalead
			if (_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX){
				pstrCmd = "cd "
							+_xmlExalead.SelectSingleNode("/module/exalead.files.toolpath").InnerText+"\n";
				// The placeholders are filled out of order: {3} is the admin connection's host
				// name, {4} the component name and {5} the license path. Within each branch the
				// platform test always gives the same extension: "sh" here and "bat" below.
				pstrCmd +=
							string.Format(
							"install.{0} -data {1} -port {2} -license {5} -host {3} -instance {4}"
							,_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX?"sh":"bat"
							,_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText
							,_xmlExalead.SelectSingleNode("/module/exalead.tools.baseport").InnerText
							,_adxAdmAdxInstall.getHostName()
							,_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText
							,pstrLicFilePath
							);
			}
			else{
				// The first command line switches to the drive of the tool path, taken as its
				// first character, so tool path D:\tools gives "D:". Example final line:
				// "install.bat -data D:\data -port 10000 -license D:\tools\license.txt -host srv1
				// -instance idx1".
				pstrCmd =  _xmlExalead.SelectSingleNode("/module/exalead.files.toolpath").InnerText.Substring(0,1)+":\r\n";
				pstrCmd += "cd "
							+_xmlExalead.SelectSingleNode("/module/exalead.files.toolpath").InnerText+"\r\n";
				pstrCmd +=
							string.Format(
							"install.{0} -data {1} -port {2} -license {5} -host {3} -instance {4}"
							,_adxAdmAdxInstall.getPlatForm()==ConfigCST.CST_UNIX?"sh":"bat"
							,_xmlExalead.SelectSingleNode("/module/exalead.files.datapath").InnerText
							,_xmlExalead.SelectSingleNode("/module/exalead.tools.baseport").InnerText
							,_adxAdmAdxInstall.getHostName()
							,_xmlExalead.SelectSingleNode("/module/component.exalead.name").InnerText
							,pstrLicFilePath
							);
			}
			retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(pstrCmd,out pstrRetour,out pstrRegle);
			// Error-stream text from the installer fails the step, and launchConfig then ends
			// without running its rollback calls.
			if (retour!=AdxServeur.CST_RESPONSE_OK || pstrRegle!="") {
				_traceHelper.error(_txtHelper.getText("errExaConfig"));
				_traceHelper.error(retour);
				_traceHelper.error(pstrRetour);
				_traceHelper.error(pstrRegle);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndExaConfig"));

			return "ok";
		}
	}
}
