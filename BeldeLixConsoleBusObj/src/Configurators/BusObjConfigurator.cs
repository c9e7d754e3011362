/*
 * Configures, unconfigures, publishes and unpublishes a BUSOBJ module on remote admin servers, and
 * reports progress as an XML list of steps. The constructor turns the module document into
 * key=value parameter text and picks the version, R2 or R3. It also loads the license key table,
 * builds the step labels for the command and builds the first progress document. launch then runs
 * the command's steps in order. Each step is marked "run", then given its result ("ok", "warn" or
 * "ko"), and the progress XML is rebuilt with ProgressChanged raised after each change. Later
 * steps run only when earlier results allow it. The steps share the adxinstall admin connection
 * opened by adxadminConnect and the solution admin connection, and launch closes both at the end.
 * When a publish fails after the publication document was written, DocPub is run again in
 * unpublish mode to undo it.
 */
#region Using directives


using System;
using System.Collections;
using System.Windows.Forms;
using System.ComponentModel;
using System.Xml;
using System.Security.Cryptography;
using System.Text;
using System.IO;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using BeldeLix.Console.ModulesCommons;
#endregion
namespace BeldeLix.Console.BusObj.Configurators
{
	/// <summary>
	/// Configurateur du module BusObj : configuration, publication et depublication.
	/// </summary>
	public class BusObjConfigurator : Configuration.IAdxConfigurator
	{
		#region Constante
		/// <summary>
		/// Command values compared against _strCommand in createSteps and launch; any other value
		/// produces no steps, so launch traces the default banners and runs no step.
		/// </summary>
		public const string CST_COMMAND_CONFIG = "config";
		public const string CST_COMMAND_UNCONFIG = "unconfig";
		public const string CST_COMMAND_PUBLISH = "publish";
		public const string CST_COMMAND_UNPUBLISH = "unpublish";
		#endregion
		#region Attributs
		/// <summary>
		/// Configuration passed to every helper, connection and controller call; also carries the
		/// BDEBUG switch that enables the built-in license defaults.
		/// </summary>
		protected Config _cfgConfig = null;
		protected MonitoredMemoryTrace			_traceHelper = null;
		protected IText _txtHelper = null;
		
		/// <summary>
		/// Module document whose root is /module and whose child elements are option name/value
		/// pairs; config writes the port and password into it, and majadxinstall replaces it with
		/// the component's serialized form.
		/// </summary>
		protected XmlDocument _xmlBusObj = null;
		/// <summary>
		/// Current command; launch switches it to unpublish while rolling back a failed publish,
		/// which changes both DocPub's behaviour and the closing banner.
		/// </summary>
		protected string _strCommand = "";
		/// <summary>
		/// Solution being published or unpublished; its Server, ConfigPath and Name locate
		/// solution.xml and FOLDERS.xml and identify its entry in the publications file.
		/// </summary>
		protected IAdxSolution _solpublished = null;
		/// <summary>
		/// BI solution node; queried both relative to itself ("./database/type") and with absolute
		/// "/solutionbi/database/..." paths, and copied into the publications file by DocPub.
		/// </summary>
		protected XmlNode _solBipublished = null;
		/// <summary>
		/// License totals over all solutions in the publications file, filled by DocPub: the old
		/// value is the sum before the change and the new value is the sum after it; the license
		/// step uses both.
		/// </summary>
		protected int _nOldNbLic = 0;
		protected int _nNewNbLic = 0;
		/// <summary>
		/// Maps an integer license stage to its encrypted key text; SortedList keeps stages
		/// ascending, which findlicensekey relies on to pick the smallest stage that covers a
		/// count.
		/// </summary>
		protected SortedList _tblLicenceKeys = new SortedList();
		
		
		/// <summary>
		/// Eight positional arguments (indexes 0 to 7) for the AdxClient used by the final publish
		/// step; only the constructor that takes plststrOptionAdxCli sets it.
		/// </summary>
		protected string[] _lststrOptionsAdxCliX3 = null;

		/// <summary>
		/// Version du serveur BusObj : R2 ou R3 
		/// </summary>
		protected string _busobjversion = null;
		/// <summary>
		/// Connection to the admin server of the published solution, created lazily by DocPub,
		/// majApache or pubSolInitSup and reused across steps; majsolutionpubs reassigns it for
		/// each listed solution.
		/// </summary>
		protected AdxAdmin _adxAdmSolution = null;

		/// <summary>
		/// Connection to the admin server that hosts the BUSOBJ component; created once by
		/// adxadminConnect and shared by every step until launch closes it.
		/// </summary>
		protected AdxAdmin _adxAdmAdxInstall = null;

		/// <summary>
		/// Progress document, rebuilt from scratch by every createProgressFile call from the two
		/// step arrays.
		/// </summary>
		protected XmlDocument _xmlProgress = null;
		
		/// <summary>
		/// Parameter text built by createParameters and exposed through ConfiguratorParameters.
		/// </summary>
		protected string _strParameter = null;

		
		/// <summary>
		/// Parallel arrays indexed by step: the state ("wait", "run", "ok", "warn", "ko") and the
		/// label; their order must match the step indexes that launch uses.
		/// </summary>
		protected string[] _lstStepState;
		protected string[] _lstStepText;
		/// <summary>
		/// Index of the step being run; the catch block in launch marks this index "ko" when an
		/// exception escapes.
		/// </summary>
		protected int _nCurrentStep;
		/// <summary>
		/// Controller used to save solutions and to test, export and import registry content on the
		/// remote server.
		/// </summary>
		protected BusObjCtrl _busobjCtrl = null;

		

		#endregion

		/// <summary>
		/// Constructor that also takes the client options needed by the final publish step; the
		/// chained constructor runs first, so parameters, steps and progress are built before these
		/// two fields are assigned.
		/// </summary>
		public BusObjConfigurator(XmlDocument pxmlCompDoc,string pstrCommand,IAdxSolution padxSol,XmlNode padxSolBi,string[] plststrOptionAdxCli,BusObjCtrl pbusobjCtrl, Config pConfig)
		: this(pxmlCompDoc,pstrCommand,padxSol,pbusobjCtrl,pConfig)
		{
			_lststrOptionsAdxCliX3 = plststrOptionAdxCli;			
			_solBipublished = padxSolBi;
		}
		/// <summary>
		/// Constructor without client options; _lststrOptionsAdxCliX3 stays null, and the AdxClient
		/// construction in pubSolInitSup and pubSolInitSupBOv3 depends on it.
		/// </summary>
		public BusObjConfigurator(XmlDocument pxmlCompDoc,string pstrCommand,IAdxSolution padxSol,XmlNode padxSolBi,BusObjCtrl pbusobjCtrl, Config pConfig)
		: this(pxmlCompDoc,pstrCommand,padxSol,pbusobjCtrl,pConfig)
		{			
			_solBipublished = padxSolBi;
		}		
		/// <summary>
		/// Base constructor. The order matters: the text helper must exist before createParameters
		/// traces, the command must be set before createSteps chooses labels, and
		/// createProgressFile needs the step arrays that createSteps fills.
		/// </summary>
		public BusObjConfigurator(XmlDocument pxmlCompDoc,string pstrCommand,IAdxSolution padxSol,BusObjCtrl pbusobjCtrl, Config pConfig)
		{
			_cfgConfig = pConfig;
			_txtHelper = BeldeLix.Console.Resources.RessourceHelper.getText(_cfgConfig);
			_traceHelper = new MonitoredMemoryTrace();
		
			_xmlBusObj = pxmlCompDoc;
			
			_strCommand = pstrCommand;
			
			_solpublished = padxSol;
						
			_busobjCtrl  = pbusobjCtrl;
			
			createParameters();
			
			createSteps();
			createProgressFile();
		}
		/// <summary>
		/// Rebuilds the whole progress document from the step arrays and raises ProgressChanged.
		/// For two steps in state wait it produces
		/// &lt;progress&gt;&lt;header&gt;&lt;endtime/&gt;&lt;/header&gt;&lt;step&gt;&lt;task&gt;L1&lt;/task&gt;&lt;status&gt;wait&lt;/status&gt;&lt;/step&gt;&lt;step&gt;…&lt;/step&gt;&lt;/progress&gt;.
		/// </summary>
		public virtual void createProgressFile()
		{
			StringBuilder strbuProgress = new StringBuilder("<progress><header><endtime/></header>");
			
			for(int i = 0;i<_lstStepState.Length;i++)
			{
				strbuProgress.Append("<step>");
				strbuProgress.Append("<task>").Append(_lstStepText[i]).Append("</task>");
				strbuProgress.Append("<status>").Append(_lstStepState[i]).Append("</status>");
				strbuProgress.Append("</step>");
			}
			strbuProgress.Append("</progress>");
			
			// A fresh document replaces the previous one, so any endtime already written is lost;
			// launch therefore sets endtime only after its last rebuild.
			XmlDocument xmlprg = new XmlDocument();			
			xmlprg.LoadXml(strbuProgress.ToString());
			
			_xmlProgress = xmlprg;
			
			// Raised on every rebuild so that listeners can redisplay the step states.
			OnProgressChanged(EventArgs.Empty);
		}
		/// <summary>
		/// Builds the parameter text, picks the version and fills the license table. The first line
		/// is software.lornetro.typeconfig=&lt;command&gt;, and each child element of /module adds
		/// one more line.
		/// </summary>
		public virtual void createParameters()
		{
			StringBuilder strbuParameter = new StringBuilder();
			
			strbuParameter.Append("software.lornetro.typeconfig").Append("=").Append(_strCommand).Append("\r\n");
			
			// Every child element of /module becomes a name=value line; for example
			// <busobj.cms.version>R3</busobj.cms.version> gives "busobj.cms.version=R3\r\n".
			XmlNodeList xmlListOptions = _xmlBusObj.SelectNodes("/module/*");
			foreach(XmlNode xmlOption in xmlListOptions)
			{
				strbuParameter.Append(xmlOption.LocalName).Append("=").Append(xmlOption.InnerText).Append("\r\n");
			}
			_strParameter = strbuParameter.ToString();

			try
			{
				// R2 ou R3 si il existe. Sinon R2
				_busobjversion = _xmlBusObj.SelectSingleNode("/module/" + CST_BUSOBJCMS_VERSION).InnerText;
			}
			catch
			{
			};
			
			// Any value other than exactly "R3" (including null or "r3") becomes "R2"; the version
			// selects the license key section and the final publish step.
			if(_busobjversion != "R3")
				_busobjversion = "R2";
			
			// License keys come from scripts/BUSOBJ/licensekeys.xml under the local default
			// resources directory.
			string strLicKeysFile = RessourceHelper.getDefaultResourcesDirectory() + Config.PLATFORMSEP + "scripts" + Config.PLATFORMSEP
				+ "BUSOBJ" + Config.PLATFORMSEP + "licensekeys.xml";
			if(File.Exists(strLicKeysFile))
			{
				try
				{
					XmlDocument xmlLicKeys = new XmlDocument();
					xmlLicKeys.Load(strLicKeysFile);


					// Only the keys under the current version's element are read, for example
					// /LicenseKeys/R3/LicenseKey.
					XmlNodeList xmlStageKeys = xmlLicKeys.SelectNodes("/LicenseKeys/" + _busobjversion + "/LicenseKey");
					foreach(XmlNode xmlStageKey in xmlStageKeys)
					{
						// The stage number is stored encrypted and is decrypted here; the key text
						// stays encrypted until it is decrypted into the script command line.
						string strStage = AdxServeur.decryptPasswd(xmlStageKey.SelectSingleNode("./stage").InnerText);
						string strKey = xmlStageKey.SelectSingleNode("./key").InnerText;
						// A stage that does not parse as an integer, a duplicate stage
						// (SortedList.Add throws) or a missing stage/key element all land in the
						// catch below.
						_tblLicenceKeys.Add(int.Parse(strStage),strKey);
					}
				}
				catch(Exception exp)
				{
					// Clearing the table drops any keys added before the failure, so
					// findlicensekey returns "" and the license steps report warn, unless the
					// debug defaults are loaded.
					_tblLicenceKeys.Clear();
					_traceHelper.error(_txtHelper.getText("errLicKeysFileLoad") + " - " + strLicKeysFile);
					_traceHelper.error(exp);
					// The built-in table replaces the file only when the configuration's BDEBUG
					// flag is set; otherwise the table stays empty.
					if(_cfgConfig.BDEBUG)
					{
						chargedefaultlicense();
					}
				}
			}
			else
			{
				_traceHelper.warning(_txtHelper.getText("wngLicKeysFileNotExists") + " - " + strLicKeysFile);
				if(_cfgConfig.BDEBUG)
				{
					chargedefaultlicense();
				}
			}
		}
		
		/// <summary>
		/// Replaces the table with five fixed stages, 5, 20, 50, 200 and 500, each mapped to a
		/// stored encrypted key; it is called only when the keys file is missing or unreadable and
		/// BDEBUG is set.
		/// </summary>
		protected void chargedefaultlicense()
		{
			_tblLicenceKeys.Clear();
			_tblLicenceKeys.Add(5,"CRYPT:wvauo2UvawdoVo2vpvgrrrsdoTmvw3vvaWrVpvdovdoVfTo2UdowdoTrvpTccUmwva.vr");
			_tblLicenceKeys.Add(20,"CRYPT:wvauo2UvawdoXdovpvrro2sdoTmvw3vvaWrVpvdovdoVfSfUdowdoTrvpTccUmwva.vr");
			_tblLicenceKeys.Add(50,"CRYPT:wvauo2UvawdoVo2vpumrmsdoTmvw3vvaWrVpvdovdoVfSw3UkwdoTrvpTccUmwva.vr");
			_tblLicenceKeys.Add(200,"CRYPT:wvauo2UvawdoVzkvpualralsdoTmvw3vvaWrVpvdovdoVfTnTmwdoTrvpTccUmwva.vr");
			_tblLicenceKeys.Add(500,"CRYPT:wvauo2UvawdoValvpunrw3sdoTmvw3vvaWrVpvdovdoVfSfSo2wdoTrvpTccUmwva.vr");
		}
		/// <summary>
		/// Chooses the step labels for the command. Publish has five steps: publication document,
		/// HTTP update, link, licenses and init. Unpublish has three: publication document, HTTP
		/// update and licenses. Config has three: configuration, adxinstall and publications.
		/// Unconfig has two. launch addresses steps by these exact indexes.
		/// </summary>
		public virtual void createSteps()
		{
			ArrayList alststrStepText = new ArrayList();
			
			switch(_strCommand)
			{					
				case BusObjConfigurator.CST_COMMAND_PUBLISH:
					alststrStepText.Add(_txtHelper.getText("lblStepMajAddPub"));
					alststrStepText.Add(_txtHelper.getText("lblStepMajHttpd"));
					alststrStepText.Add(_txtHelper.getText("lblStepAddBiLink"));
					alststrStepText.Add(_txtHelper.getText("lblStepAddBoLic"));
					alststrStepText.Add(_txtHelper.getText("lblStepBoSupIni"));
					break;
				case BusObjConfigurator.CST_COMMAND_UNPUBLISH:
					alststrStepText.Add(_txtHelper.getText("lblStepMajDelPub"));
					alststrStepText.Add(_txtHelper.getText("lblStepMajHttpd"));				
					alststrStepText.Add(_txtHelper.getText("lblStepDelBoLic"));
					break;
				case BusObjConfigurator.CST_COMMAND_CONFIG:
					alststrStepText.Add(_txtHelper.getText("lblStepBusObjConf"));
					alststrStepText.Add(_txtHelper.getText("lblStepMajAdxIns"));
					alststrStepText.Add(_txtHelper.getText("lblStepMajPubs"));
					break;
				case BusObjConfigurator.CST_COMMAND_UNCONFIG:
					alststrStepText.Add(_txtHelper.getText("lblStepBusObjUnConf"));
					alststrStepText.Add(_txtHelper.getText("lblStepMajAdxIns"));
					break;
			}
			
			
			// An unknown command leaves both arrays empty, so the progress document has no steps.
			_lstStepText = (string[])alststrStepText.ToArray(typeof(string));
			// Every step starts in state "wait".
			_lstStepState = new string[alststrStepText.Count];
			
			for(int i = 0;i<alststrStepText.Count;i++)
			{
				_lstStepState[i] = "wait";
			}
			
		}
		/// <summary>
		/// Raised after each progress rebuild and once more when launch ends, with or without an
		/// exception.
		/// </summary>
		public event EventHandler ProgressChanged;
		protected virtual void OnProgressChanged(EventArgs e) {		    	
			if (ProgressChanged != null) ProgressChanged(this,e);
		}
		#region getters/setters
		/// <summary>
		/// Progress document as last rebuilt; it is replaced on each rebuild, so holders of an
		/// older reference do not see later states.
		/// </summary>
		public XmlDocument XmlProgress 
		{
			get 
			{
				return _xmlProgress;
			}
		}

		public string ConfiguratorParameters
		{
			get
			{
				return _strParameter;
			}
		}
		/// <summary>
		/// Trace that collects every step's messages, including the messages relayed from the HTTP
		/// sub-configurator.
		/// </summary>
		public IMonitoredTrace ConfiguratorTrace
		{
			get
			{
				return _traceHelper;
			}
		}
		#endregion

		#region procedures
		
		/// <summary>
		/// Entry point of the configurator interface; it delegates to the overridable launch.
		/// </summary>
		public void LaunchConfigurator()
		{
			launch();
		}
		
		/// <summary>
		/// Runs the steps for _strCommand. Each step follows the same pattern: mark "run", rebuild,
		/// call the step, store its result, rebuild. Observers therefore see both the running state
		/// and the outcome. Any exception is caught at the end, the current step is marked "ko",
		/// and both connections are closed.
		/// </summary>
		public virtual void launch()
		{	
			try
			{				
				string strCptRet = "ok";
				_traceHelper.info("---------------------------------------------------------------------");
				switch (_strCommand)
				{
					case CST_COMMAND_PUBLISH:
						_traceHelper.info(_txtHelper.getText("lblStartMajPubBusObj"));
						break;

					case CST_COMMAND_UNPUBLISH:
						_traceHelper.info(_txtHelper.getText("lblStartMajPubBusObj"));
						break;

					case CST_COMMAND_CONFIG:
						_traceHelper.info(_txtHelper.getText("lblStartProgressBusObj"));
						break;

					case CST_COMMAND_UNCONFIG:
						_traceHelper.info(_txtHelper.getText("lblStartUnConfigBusObj"));
						break;
					default:
						_traceHelper.info(_txtHelper.getText("lblStartProgressBusObj"));
						break;
				}
				_traceHelper.info("---------------------------------------------------------------------");
				_traceHelper.info(_txtHelper.getText("lblStartProgress") + " " + DateTime.Now);
				
				// Config runs three steps and unconfig runs two. adxinstall is updated when the
				// configuration step returns "ok" or "warn". The publications update runs only for
				// config and only when the adxinstall step itself returned "ok".
				if(_strCommand == CST_COMMAND_CONFIG || _strCommand == CST_COMMAND_UNCONFIG)
				{
					_nCurrentStep = 0;				
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					strCptRet = config();
					_lstStepState[_nCurrentStep] = strCptRet;
					createProgressFile();
					
					if(strCptRet == "ok" || strCptRet == "warn")
					{
						_nCurrentStep = 1;				
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();					
						strCptRet = majadxinstall();
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();					
					}
					// strCptRet still holds the most recent result here; when step 0 failed it is
					// "ko", so step 2 is skipped as well.
					if(strCptRet == "ok" && _strCommand == CST_COMMAND_CONFIG)
					{
						_nCurrentStep = 2;				
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strCptRet = majsolutionpubs();
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();
					}
				}
				else if(_strCommand == CST_COMMAND_PUBLISH)
				{
					// bCptF stays true while publication is progressing without failure. bCptPub
					// is true once DocPub has written the publication and may need undoing. Both
					// flags are cleared after a rollback so that the later branches do not roll
					// back twice.
					bool bCptF = true;
					bool bCptPub = false;
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					// DocPub also stores the license totals before and after adding this solution,
					// which step 3 consumes.
					strCptRet = DocPub(out _nOldNbLic,out _nNewNbLic);
					_lstStepState[_nCurrentStep] = strCptRet;
					createProgressFile();
					
					
					// A "warn" from DocPub still counts as published.
					if(strCptRet != "ko")
					{
						bCptPub = true;
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strCptRet = majApache();
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();
					}
					else bCptF = false;
					
					if(strCptRet != "ko" && bCptF != false)
					{
						_nCurrentStep = 2;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strCptRet = pubAddLink();
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();
					}
					else if(bCptPub)
					{
						// Rollback after a failed HTTP update: switching the command makes DocPub
						// remove the component and the publication entry. Its result is ignored,
						// and the totals it recomputes overwrite the stored ones.
						_strCommand = CST_COMMAND_UNPUBLISH;
						DocPub(out _nOldNbLic,out _nNewNbLic);
						bCptF = bCptPub = false;
					}
					
					// License step: the key for the old total is removed, then the key for the new
					// total is added. For example, going from 20 to 45 removes the stage-20 key
					// and adds the stage-50 key.
					if(strCptRet != "ko" && bCptF != false)
					{
						_nCurrentStep = 3;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strCptRet = pubDelLicence(_nOldNbLic);
						if(strCptRet == "ok" || strCptRet == "warn")
						{
							// If the add returns "ok", the step reports the removal's result, so a
							// "warn" from the removal is kept. A "warn" from the add is reported
							// as is, and a "ko" from the add stops the publication.
							string strCptRetPub = strCptRet;
							strCptRet = pubAddLicence(_nNewNbLic);
							if(strCptRet == "ok")
							{
								strCptRet = strCptRetPub;
							}
							else if(strCptRet == "ko")
							{
								bCptF = false;
							}
						}
						else
						{
							// A failed removal skips the add entirely and stops the publication.
							bCptF = false;
						}
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();
					}
					else if(bCptPub)
					{
						_strCommand = CST_COMMAND_UNPUBLISH;
						DocPub(out _nOldNbLic,out _nNewNbLic);
						bCptF = bCptPub = false;
					}
					
					if(strCptRet != "ko" && bCptF != false)
					{
						_nCurrentStep = 4;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						// R2 uses the remote call whose trace file is read back, and R3 uses the
						// call that returns a status code.
						if(_busobjversion == "R2")
							strCptRet = pubSolInitSup();
						else
							strCptRet = pubSolInitSupBOv3();
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();
					}
					else if(bCptPub)
					{
						_strCommand = CST_COMMAND_UNPUBLISH;
						DocPub(out _nOldNbLic,out _nNewNbLic);
						bCptF = bCptPub = false;
					}
					
					// en cas d'erreur on commence a tout retirer.
					if(strCptRet == "ko")
					{
						// bCptF can still be true here only when the last step (init) ran and
						// returned "ko", since every earlier failure cleared it; the rollback's
						// own result becomes the final value.
						if(bCptF)
						{
							_strCommand = CST_COMMAND_UNPUBLISH;
							strCptRet = DocPub(out _nOldNbLic,out _nNewNbLic);
						}
					}
				}
				else if(_strCommand == CST_COMMAND_UNPUBLISH)
				{
					// Unpublish: DocPub removes the entry, the HTTP update runs when that returned
					// "ok" or "warn", and the license step runs unless the most recent result is
					// "ko".
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					strCptRet = DocPub(out _nOldNbLic,out _nNewNbLic);	
					_lstStepState[_nCurrentStep] = strCptRet;
					createProgressFile();
					
					if(strCptRet == "ok" || strCptRet == "warn")
					{
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strCptRet = majApache();	
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();
					}
					
					
					if(strCptRet != "ko")
					{
						_nCurrentStep = 2;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strCptRet = pubDelLicence(_nOldNbLic);
						if(strCptRet == "ok" || strCptRet == "warn")
						{
							string strCptRetSup = strCptRet;
							strCptRet = pubAddLicence(_nNewNbLic);
							// Here a "warn" or "ko" from the add is kept; the removal's "warn" is
							// reported only when the add returned "ok".
							if(strCptRetSup == "warn" && strCptRet == "ok")
							{
								strCptRet = strCptRetSup;
							}
						}
						_lstStepState[_nCurrentStep] = strCptRet;
						createProgressFile();
					}
				}
				// Both connections are closed but the fields keep their references.
				if(_adxAdmAdxInstall != null)
				{
					_adxAdmAdxInstall.close();
				}
				if(_adxAdmSolution != null)
				{
					_adxAdmSolution.close();
				}
				_traceHelper.info(_txtHelper.getText("lblEndProgress") + " " + DateTime.Now);
				_traceHelper.info("---------------------------------------------------------------------");
				// The closing banner follows _strCommand, which reads unpublish after a publish
				// rollback.
				switch (_strCommand)
				{
					case CST_COMMAND_PUBLISH:
						_traceHelper.info(_txtHelper.getText("lblEndMajPubBusObj"));
						break;

					case CST_COMMAND_UNPUBLISH:
						_traceHelper.info(_txtHelper.getText("lblEndMajPubBusObj"));
						break;

					case CST_COMMAND_CONFIG:
						_traceHelper.info(_txtHelper.getText("lblEndProgressBusObj"));
						break;

					case CST_COMMAND_UNCONFIG:
						_traceHelper.info(_txtHelper.getText("lblEndUnConfigBusObj"));
						break;
					default:
						_traceHelper.info(_txtHelper.getText("lblEndProgressBusObj"));
						break;
				}
				_traceHelper.info("---------------------------------------------------------------------");
				// Endtime is written after the last rebuild, because each rebuild creates a
				// document with an empty endtime.
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);
			}
			catch(Exception exp)
			{	
				// Failure path: connections are closed, the step in progress is marked "ko", and
				// endtime and the event are still produced so listeners see the run end.
				if(_adxAdmAdxInstall != null)
				{
					_adxAdmAdxInstall.close();
				}
				if(_adxAdmSolution != null)
				{
					_adxAdmSolution.close();
				}
				_lstStepState[_nCurrentStep] = "ko";
				createProgressFile();
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);
				_traceHelper.fatal("configuration aborted");
				_traceHelper.fatal(exp.Message);
				// The stack trace is traced only when the global debug flag is set.
				if(Config.GDEBUG)
				{
					_traceHelper.fatal(exp.StackTrace);
				}
			}
		}

		/// <summary>
		/// connexion au module adxadmin
		/// </summary>
		/// <returns></returns>
		private string adxadminConnect()
		{
			// Returns the adxadmin response code. The connection to the component's admin server
			// is created only on first need. While the field is non-null the method returns OK
			// without contacting the server, so methods that close the connection and set it to
			// null force a new one on the next call.
			string strCptRet = "";
			if(_adxAdmAdxInstall == null)
			{
				// The server comes from the module option component.busobj.servername, resolved
				// through ServeurProvider with the current configuration.
				Serveur sAdxAdminServer = ServeurProvider.getServeur(_xmlBusObj.SelectSingleNode("/module/" +CST_C_ADXSERVERNAME +"").InnerText,_cfgConfig);
				
				try
				{
					_adxAdmAdxInstall = new Comm.Client.AdxAdmin(sAdxAdminServer.getHostName(),sAdxAdminServer.getPort(),sAdxAdminServer.getUser(),sAdxAdminServer.getPwd(),_cfgConfig);
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") );
					_traceHelper.error(exp.Message);
					// A constructor exception is reported as NOK and leaves the field null, so the
					// next call tries again.
					return AdxServeur.CST_RESPONSE_NOK;
				}
				// The connect result is returned as is; any value other than OK makes the callers
				// return "ko".
				strCptRet = _adxAdmAdxInstall.connect();
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin")  );
					_traceHelper.error(strCptRet);
				}
				return strCptRet;
			}
			return AdxServeur.CST_RESPONSE_OK;
		}
		
		
		/// <summary>
		/// Configuration step, returning "ok" or "ko". It reads adxinstall from the admin server
		/// and finds the component with the module's name in family BUSOBJ. It copies the admin
		/// port into the module options. For the config command, when the stored password differs
		/// from the installed one, it changes the administrator password with a remote script.
		/// </summary>
		public string config()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginConfigBusObj"));

			#region Recuperation des params d'ecoute ADXSERVER
			CAdxInstall cadxIns = null;
			strCptRet = _adxAdmAdxInstall.getAdxInstall(out cadxIns);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				_adxAdmAdxInstall.close();
				_traceHelper.error(_txtHelper.getText("errCanGetAdxInstall") );
				_traceHelper.error(strCptRet);
				return "ko";
			}
			IAdxComponent busobjCompAdxIns = null;
			// The name and family come from attributes of /module; a missing attribute throws and
			// ends in launch's catch.
			string strComponentName = _xmlBusObj.SelectSingleNode("/module").Attributes["name"].InnerText ;
			string strComponentFamily = _xmlBusObj.SelectSingleNode("/module").Attributes["family"].InnerText ;
            
			// The first component with the same name and family "BUSOBJ" is used.
			foreach(IAdxComponent componentAdxIns in cadxIns.Components)
			{
				if(componentAdxIns.Name == strComponentName 
				   && componentAdxIns.Family == "BUSOBJ")
				{
					busobjCompAdxIns = componentAdxIns;
					break;
				}
			}
			if(busobjCompAdxIns == null)
			{
				_traceHelper.error(_txtHelper.getText("errComponentNotFound") );
				return "ko";
			}

			// The admin port is stored in the module document, so majadxinstall writes it into
			// adxinstall.
			_xmlBusObj.SelectSingleNode("/module/" +CST_C_ADXPORT +"").InnerText = _adxAdmAdxInstall.getPort();
			#endregion
			#region Changement du mot de passe de l'administrateur
			// The stored encrypted texts are compared, the module's value after trimming. Unconfig
			// never changes the password.
			if(_xmlBusObj.SelectSingleNode("/module/" +CST_C_LOGINPASSWORD +"").InnerText.Trim() != busobjCompAdxIns.dictionnaryGet(CST_C_LOGINPASSWORD) && _strCommand == CST_COMMAND_CONFIG)
			{
				// Decrypting and re-encrypting gives the stored form that is written back only
				// once the change has succeeded.
				string strXmlPwd = AdxServeur.decryptPasswd(_xmlBusObj.SelectSingleNode("/module/" +CST_C_LOGINPASSWORD +"").InnerText.Trim());
				string strCryptedPwd = AdxServeur.cryptPasswd(strXmlPwd);			
				
				// Recuperation du script de mise a jour du mot de passe :
				string strDefaultResourcesDirectory = RessourceHelper.getDefaultResourcesDirectory();

				// The script scripts/BUSOBJ/passwdchange.js is taken from the local resources
				// directory and copied into the admin server's temp directory.
				string strFilePath = strDefaultResourcesDirectory + Config.PLATFORMSEP + "scripts" + Config.PLATFORMSEP
				                                     + "BUSOBJ" + Config.PLATFORMSEP ;
				
				string strFileName = "passwdchange.js";
				{
					string strBusObjPwdSrcScript_Local = strFilePath + strFileName;
					
					// On envoie le script de mise a jour du mot de passe :
					string strSep = "\\";
					// The remote path separator follows the admin server's platform, not the local
					// one.
					if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
					{
						strSep = "/";
					}
					string strTempForConfigPath = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp + strSep;	
					string strBusObjPwdSrcScript_Remote = strTempForConfigPath + strFileName;
					
					strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(strBusObjPwdSrcScript_Local,strBusObjPwdSrcScript_Remote);
					if(strCptRet != AdxServeur.CST_RESPONSE_OK)
					{
						_adxAdmAdxInstall.close();
						_traceHelper.error(_txtHelper.getText("errBusObjPwdScrPut") + " - " + strBusObjPwdSrcScript_Remote);
						_traceHelper.error(strCptRet);
						return "ko";
					}
					
					// The current password is the one recorded on the installed component,
					// decrypted for the command line.
					string strCurPwd = AdxServeur.decryptPasswd(busobjCompAdxIns.dictionnaryGet(CST_C_LOGINPASSWORD));
					// Both passwords are placed inside double quotes on the command line; a value
					// containing a quote is refused with "ko" before anything runs.
					if(!isQuotableCmdArg(strXmlPwd) || !isQuotableCmdArg(strCurPwd))
					{
						_traceHelper.error(_txtHelper.getText("errBusObjPwdScrExec") + " - " + strBusObjPwdSrcScript_Remote);
						return "ko";
					}
					
					// On l'execute le script de changement du mot de passe
					string strCmd = "";
					// On a 64-bit server without the WOW6432 flag, the SysWOW64 cscript is called
					// explicitly; otherwise cscript is resolved from the path.
					if( _adxAdmAdxInstall.Is64Bits && ! _adxAdmAdxInstall.IsWOW6432 )
					{
						strCmd = "%Windir%\\SysWOW64\\cscript " + strBusObjPwdSrcScript_Remote + " /NewPassword \"" + strXmlPwd + "\" /Password \"" + strCurPwd + "\"" ;
					}
					else
					{
						strCmd = "cscript " + strBusObjPwdSrcScript_Remote + " /NewPassword \"" + strXmlPwd + "\" /Password \"" + strCurPwd + "\"" ;
					}
					string strCmdOutput = "";
					string strLogContent = "";
					
					_traceHelper.info(_txtHelper.getText("msgBusObjPwdScrExec") + " - " + strBusObjPwdSrcScript_Remote);
					if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
					{
						// On Unix the script is first made executable, with both commands chained
						// by ';'.
						strCmd = "chmod 755 "+ strBusObjPwdSrcScript_Remote+";" + strCmd  ;
					}
					strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd,out strCmdOutput,out strLogContent);
					// Any output on the error stream counts as failure, even when runCmd itself
					// returns OK.
					if(strCptRet != AdxServeur.CST_RESPONSE_OK || strLogContent != "" )
					{
						_traceHelper.error(_txtHelper.getText("errBusObjPwdScrExec") + " - " + strBusObjPwdSrcScript_Remote);
						_traceHelper.error(strCptRet);
						_traceHelper.error(strLogContent);
						return "ko";
					}
					
					// On recupere le log sur le serveur ADXSERVER
					
					string strScriptLogContent = "";
					// The script writes its log next to itself: .../passwdchange.js gives
					// .../passwdchange.log.
					string strScriptLog_Remote = strBusObjPwdSrcScript_Remote.Replace(".js",".log");
					strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.readFile(strScriptLog_Remote,out strScriptLogContent,AdxServeur.ENCODING_ISO_8859_1 );
					if(strCptRet != AdxServeur.CST_RESPONSE_OK)
					{
						_adxAdmAdxInstall.close();
						_traceHelper.error(_txtHelper.getText("errBusObjScrGetLog") + " - " + strScriptLog_Remote );
						_traceHelper.error(strCptRet);
						return "ko";
					}
					
					// On teste le resultat de l'execution du script :
					if(strScriptLogContent.IndexOf("Successfully changed password") == -1)
					{
						
						// L'execution du script a echoue :
						_traceHelper.error(_txtHelper.getText("wngBusObjScrLog") + " - " + strScriptLog_Remote );	
						return "ko";					
					}
					else
					{
						// The new password is recorded in the module options, so majadxinstall
						// persists it in adxinstall.
						_xmlBusObj.SelectSingleNode("/module/" +CST_C_LOGINPASSWORD +"").InnerText = strCryptedPwd;
					}
					_traceHelper.info(_txtHelper.getText("msgBusObjScrPwdOk"));
				}
			}
			#endregion
			_traceHelper.info(_txtHelper.getText("msgEndConfigBusObj"));
			return "ok";
		}
		/// <summary>
		/// Pushes the current module options into every solution listed in the publications file.
		/// For each listed solution it connects to that solution's admin server, loads
		/// solution.xml, finds the matching BUSOBJ component, reloads the component from the module
		/// document and saves the solution. The first failure stops the loop with "ko".
		/// </summary>
		public string majsolutionpubs()
		{			
			string strResult = "ok";

			
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginMajSolsPub"));

			string strFilePath = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH +"").InnerText;

			if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
			{
				// The publications file is the deploy path option joined with the publish file
				// name, using the separator of the adxinstall server's platform.
				strFilePath = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH +"").InnerText + ConfigCST.CST_UNIX_SEP + BusObjCST.CST_PUBLISH_FILENAME;
			}
			else
			{
				strFilePath = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH +"").InnerText  + ConfigCST.CST_WIN32_SEP + BusObjCST.CST_PUBLISH_FILENAME ;
			}


			if(_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strFilePath) != AdxServeur.CST_RESPONSE_OK)
			{	
				// No publications file means nothing is published yet, which counts as success.
				_traceHelper.info(_txtHelper.getText("msgPubsFileNotExist"));
				return "ok";
			}

			_traceHelper.info(_txtHelper.getText("msgLoadPubsFile") );
			
			byte[] btContent = null;
			strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.getFile(strFilePath,out btContent);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{	
				_traceHelper.error(_txtHelper.getText("errLoadPubFile") );
				_traceHelper.error(strCptRet);
				return "ko";
			}
			XmlDocument xmlBoworld = new XmlDocument();
			try
			{													
				
				xmlBoworld.Load(new MemoryStream(btContent));
			}
			catch(Exception exp)
			{
				_traceHelper.error(_txtHelper.getText("errInvalidXml") );	
				_traceHelper.error(exp.Message);
				return "ko";
			}
			
			// Each entry carries the id, host and path attributes that DocPub writes.
			XmlNodeList xmlListSols = xmlBoworld.SelectNodes("/boworld/data/solutions/solution");
			foreach(XmlNode xmlSol in xmlListSols)
			{	
				_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + xmlSol.Attributes["id"].InnerText + ")");
				Serveur sSolServer = ServeurProvider.getServeur(xmlSol.Attributes["host"].InnerText,_cfgConfig);
				
				try
				{
					// A new connection for each listed solution replaces the field; each
					// successful iteration closes it and sets it to null.
					_adxAdmSolution = new Comm.Client.AdxAdmin(sSolServer.getHostName(),sSolServer.getPort(),sSolServer.getUser(),sSolServer.getPwd(),_cfgConfig);;
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + sSolServer.getHostName() +")" );
					_traceHelper.error(exp.Message);								
					strResult = "ko";
					break;
				}
				strCptRet = _adxAdmSolution.connect();
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{	
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + sSolServer.getHostName() + ")");
					_traceHelper.error(strCptRet);
					strResult = "ko";
					break;
				}
				
				string strSolutionFilePath = xmlSol.Attributes["path"].InnerText ;
				if(_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
				{
					strSolutionFilePath = strSolutionFilePath + ConfigCST.CST_UNIX_SEP + "solution.xml" ;
				}
				else
				{
					strSolutionFilePath = strSolutionFilePath  + ConfigCST.CST_WIN32_SEP + "solution.xml"  ;
				}
				
				byte[] btSolContent = null;
				strCptRet = _adxAdmSolution.AdxSadfsqCli.getFile(strSolutionFilePath,out btSolContent);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{	
					_traceHelper.error(_txtHelper.getText("errCanGetSolution") );
					_traceHelper.error(strCptRet);
					_adxAdmSolution.close();
					_adxAdmSolution = null;
					strResult = "ko";
					break;
				}
				XmlDocument xmlSolContent = new XmlDocument();
				try
				{
					xmlSolContent.Load(new MemoryStream(btSolContent));
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errInvalidXml") );
					_traceHelper.error(exp.Message);
					_adxAdmSolution.close();
					_adxAdmSolution = null;
					strResult = "ko";
					break;
				}
				
				// Creation de la solution
				CAdxSolution adxSolution = new CAdxSolution(_cfgConfig);
				adxSolution.fromXml(xmlSolContent);
				
				// Creation de la solution
				CAdxSolution adxSolution_Tmp = new CAdxSolution(_cfgConfig);
				adxSolution_Tmp.fromXml(xmlSolContent);
				
				// Creation du composant busobj
				CAdxComponent compBusObj = new CAdxComponent(_xmlBusObj,_cfgConfig);

				// Mise a jour de la solution
				IAdxComponent compBusObjTmp = null;
				foreach (IAdxComponent compImported in adxSolution.Components)
				{
					// All four must match; server names are expanded to full host names first, so
					// a short name and a full name of the same host compare equal.
					if( compImported.Name == compBusObj.Name  
						&& compImported.Type == compBusObj.Type 
						&& compImported.Family == compBusObj.Family 
						&& Serveur.getFullHostName( compImported.ServerName,_cfgConfig) == Serveur.getFullHostName(compBusObj.ServerName,_cfgConfig))
					{
						compBusObjTmp = compImported;
						break;
					}
				}
				if(compBusObjTmp == null)
				{		
					_traceHelper.error(_txtHelper.getText("errComponentNotFound") );
					_adxAdmSolution.close();
					_adxAdmSolution = null;
					strResult = "ko";
					break;
				}
				
				// The solution's existing component object is reloaded from the module document
				// before saving, so the saved solution carries the current options.
				compBusObjTmp.fromXml(_xmlBusObj);
				
				// Sauvegarde de la solution
				strCptRet = _busobjCtrl.SaveSolutionXmlAndJson((IAdxSolution) adxSolution, _cfgConfig);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{	
					_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + strCptRet );
					_adxAdmSolution.close();
					_adxAdmSolution = null;
					strResult = "ko";
					break;
				}
				
				_adxAdmSolution.close();
				_adxAdmSolution = null;
			}
			_traceHelper.info(_txtHelper.getText("msgEndMajSolsPub"));
			return strResult;
		}

		/// <summary>
		/// Writes the module options into the component entry of adxinstall and sets its install
		/// status. It returns "ko" when the connection, the read, the component search or the write
		/// fails.
		/// </summary>
		public string majadxinstall()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgBeginAdxInsUpdate") );
			
			
			// Mise a jour d'adxinstall
			CAdxInstall cadxIns = null;
			strCptRet = _adxAdmAdxInstall.getAdxInstall(out cadxIns);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{	
				_traceHelper.error(_txtHelper.getText("errCanGetAdxInstall"));
				_traceHelper.error(strCptRet);
				return "ko";
			}

			IAdxComponent compBoInAdxIns = null;
			string strComponentName = _xmlBusObj.SelectSingleNode("/module").Attributes["name"].InnerText ;
            
			// There is no break, so when several components match, the last one is updated.
			foreach(IAdxComponent compBoInTmp in cadxIns.Components)
			{
				if(compBoInTmp.Name == strComponentName 
				   && compBoInTmp.Family == "BUSOBJ")
				{
					compBoInAdxIns = compBoInTmp;
				}
			}
			if(compBoInAdxIns == null)
			{
				_traceHelper.error(_txtHelper.getText("errCompNotFoundAdxInstall") );
				_traceHelper.error(strCptRet);
				return "ko";
			}
			else
			{
				XmlDocument xmlCloneXmlBusObj = new XmlDocument();
				// The /module element is copied into a document of its own, and the component is
				// loaded from that copy.
				xmlCloneXmlBusObj.LoadXml(_xmlBusObj.SelectSingleNode("/module").OuterXml );
				compBoInAdxIns.fromXml(xmlCloneXmlBusObj);
				// valorisation des champs installation/deinstallation pour eviter de re deployer les JARs:
				if(_strCommand == CST_COMMAND_CONFIG)
					compBoInAdxIns.dictionnarySet("component.busobj.installstatus","active");
				else if(_strCommand == CST_COMMAND_UNCONFIG)
					compBoInAdxIns.dictionnarySet("component.busobj.installstatus", "idle");
				// From here on the module document is the component's serialized form, which later
				// steps in the same run read.
				_xmlBusObj = compBoInAdxIns.toXml();
				
				// The whole adxinstall object, including the updated component, is written back.
				strCptRet = _adxAdmAdxInstall.setAdxInstall(cadxIns);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{	
					_traceHelper.error(_txtHelper.getText("errPutAdxInstall"));
					_traceHelper.error(strCptRet);
					return "ko";
				}
				_traceHelper.info(_txtHelper.getText("msgEndAdxInsUpdate"));
			}
			return "ok";
		}
		/// <summary>
		/// Link step of publish: a BI database of type "ORACLE" gets a tnsnames entry, and any
		/// other type gets an ODBC data source. The sub-method's result is returned as is.
		/// </summary>
		public string pubAddLink()
		{			
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginBoAddLink") );
			
			if(_solBipublished.SelectSingleNode("./database/type").InnerText == "ORACLE")
			{
				// Ajout d'un dblink oracle :
				strCptRet = pubAddLinkORA();
			}
			else
			{
				// Ajout/Mise a jour d'une source SQL
				strCptRet = pubAddLinkSQL();
			}
			
			_traceHelper.info(_txtHelper.getText("msgEndBoAddLink") );
			return strCptRet;
		}
		
		/// <summary>
		/// Creates an ODBC data source for the BI database on the admin server. It picks the driver
		/// from the database version, checks that the driver DLL exists, and returns "warn" when
		/// the DSN name already exists. Otherwise it imports a .reg text that defines the DSN.
		/// </summary>
		public string pubAddLinkSQL()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginBoAddLinkSql") );
			
			// Getting the odbc driver's name provided by the installation software given the database version 
			string strODBCDriver = "SQL Server";
			// Getting the Windows Dir :
			string strWinDirCmd = _adxAdmAdxInstall.AdxdWhatCli.AskWhat("WINDIR");
			if(strWinDirCmd.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX) )
			{
				_traceHelper.error(_txtHelper.getText("errBoWinDirGet"));
				_traceHelper.error(strWinDirCmd);
				return "ko";
			}
			
			// The database version of the published solution's database component selects the
			// driver: "8" or "2000" gives SQLSRV32.dll, "9" gives SQLNCLI.dll, and "10" or "11"
			// give SQLNCLI10/11.dll. Any other version keeps the "SQL Server" name, and the
			// existence check below is then made on the bare Windows directory.
			string strSqlDriverFile = _solpublished.ComponentDatabase.dictionnaryGet("database.software.dbver");
			//Update the driver name regarding the database version
			if(strSqlDriverFile == "8" || strSqlDriverFile == "2000")
			{
				strODBCDriver = "SQL Server";
				strWinDirCmd = strWinDirCmd +  "\\System32\\SQLSRV32.dll";
			}
			else if(strSqlDriverFile == "9")
			{
				strODBCDriver = "SQL Native Client" ;
				strWinDirCmd = strWinDirCmd +  "\\System32\\SQLNCLI.dll";
			}
			else if(strSqlDriverFile == "10")
			{
				strODBCDriver = "SQL Server Native Client 10.0" ;
				strWinDirCmd = strWinDirCmd +  "\\System32\\SQLNCLI10.dll";
			}
			else if(strSqlDriverFile == "11")
			{
				strODBCDriver = "SQL Server Native Client 11.0";
				strWinDirCmd = strWinDirCmd + "\\System32\\SQLNCLI11.dll";
			}
			
			strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.isFileExistDos(strWinDirCmd);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errBoGetOdbcList") );
				_traceHelper.error(strWinDirCmd + " - " + strCptRet);
				return "ko";
			}
			// Backslashes are doubled because .reg string values escape them;
			// C:\Windows\System32\SQLNCLI10.dll becomes C:\\Windows\\System32\\SQLNCLI10.dll.
			strWinDirCmd = strWinDirCmd.Replace("\\","\\\\");
			
			// Verification de la presence de l'odbc :
			ArrayList hLKeysOdbcList = new ArrayList();
			bool bFound = false;
			string strODBCDSNName = _solBipublished.SelectSingleNode("/solutionbi/database/dblink").InnerText;
			// The verbatim @"\\" is already the escaped form, so host "db1" with instance "X3" is
			// written as db1\\X3 and stored in the registry as db1\X3.
			string strODBCServer = _solBipublished.SelectSingleNode("/solutionbi/database/host").InnerText + @"\\" + _solBipublished.SelectSingleNode("/solutionbi/database/instance").InnerText;
			
			// Checks whether the DSN name is already listed under the ODBC Data Sources key of the
			// remote registry.
			strCptRet = _busobjCtrl.AdxRegTest(
				_adxAdmAdxInstall.AdxSadfsqCli,
				hLKeysOdbcList,
				@"SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources",
				strODBCDSNName,
				out bFound,
				_cfgConfig
			);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK )
			{
				_traceHelper.error(_txtHelper.getText("errBoGetOdbcList") );
				_traceHelper.error(strCptRet);
				return "ko";
			}
			
			// An existing DSN is left untouched; "warn" still lets publication continue.
			if(bFound)
			{
				_traceHelper.warning(_txtHelper.getText("wngBoOdbcExist") );
				return "warn";
			}
			
			// Creation des cles :
			string strOdbcReg = "Windows Registry Editor Version 5.00\r\n";
			strOdbcReg += "\r\n";
			// Creation de la section ODBC
			strOdbcReg += @"[HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources]" + "\r\n";
			strOdbcReg += @"""" + strODBCDSNName +  @"""=""" + strODBCDriver + @"""" + "\r\n";
			strOdbcReg += "\r\n";
			// Creation de la source ODBC
			strOdbcReg += @"[HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" + strODBCDSNName + "]\r\n";
			strOdbcReg += @"""Driver""=""" + strWinDirCmd + @"""" + "\r\n";
			strOdbcReg += @"""Server""=""" + strODBCServer + @"""" + "\r\n";
			strOdbcReg += @"""Database""=""" + _solBipublished.SelectSingleNode("/solutionbi/database/name").InnerText + @"""" + "\r\n";
			strOdbcReg += @"""LastUser""=""sa""" + "\r\n";
			
			// The controller imports the text into the remote registry through the file client.
			strCptRet = _busobjCtrl.AdxRegImp(_adxAdmAdxInstall.AdxSadfsqCli,strOdbcReg, _cfgConfig);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errBoPutOdbc") );
				_traceHelper.error(strCptRet);
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgEndBoAddLinkSql") );
			return "ok";
		}

		/// <summary>
		/// Adds a tnsnames entry for the BI database. The registry under SOFTWARE\ORACLE is
		/// exported for the x64 and then the x86 view. Every ORACLE_HOME or TNS_ADMIN line in an
		/// export yields a directory whose tnsnames.ora is updated. The method returns "ko" only
		/// when no such line was found in either view.
		/// </summary>
		public string pubAddLinkORA()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginBoAddLinkOra") );

			// Recuperation du chemin tnsnames.ora
			string strODBCDSNName = _solBipublished.SelectSingleNode("/solutionbi/database/dblink").InnerText;
			string strOraServer = _solBipublished.SelectSingleNode("/solutionbi/database/host").InnerText;
			string strOraListen = _solBipublished.SelectSingleNode("/solutionbi/database/port").InnerText;
			string strOraInstance = _solBipublished.SelectSingleNode("/solutionbi/database/name").InnerText;

			string strOraHomePath;
			
			bool bFinded = false;

			string[] lststrSubPrefix;
			{
				lststrSubPrefix = new string[2];
				lststrSubPrefix[0] = "/x64";
				lststrSubPrefix[1] = "/x86";
			}
			foreach(string strSubPrefix in lststrSubPrefix)
			{

				// AdxRegExp returns in strOraHomePath the path of the exported registry file,
				// which is then read with a local StreamReader.
				strCptRet = _busobjCtrl.AdxRegExp(_adxAdmAdxInstall.AdxSadfsqCli,@"SOFTWARE\ORACLE",strSubPrefix, out strOraHomePath, _cfgConfig);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					// An export failure is traced only in debug mode, and the next view is tried.
					if(_cfgConfig.BDEBUG)
					{
						_traceHelper.error(_txtHelper.getText("errGetOraHomeBo"));
						_traceHelper.error(strCptRet);
					}
				}
				if(strCptRet == AdxServeur.CST_RESPONSE_OK && strOraHomePath != null && strOraHomePath.Trim() != "")
				{
					using(StreamReader regFile_Reader = new StreamReader(strOraHomePath))
					{
						string strLine;
						while((strLine = regFile_Reader.ReadLine() )!=null)
						{
							// test de la presence de la clef
							if(strLine.StartsWith(@"""ORACLE_HOME""="))
							{
								bFinded = true;
								_traceHelper.info(_txtHelper.getText("msgBoOraFound") );
								_traceHelper.info(strLine);
								// The prefix "ORACLE_HOME"=" is 15 characters long.
								// "ORACLE_HOME"="C:\\ora\\db" gives C:\\ora\\db", then C:\ora\db
								// after removing the trailing quote and unescaping, then
								// C:\ora\db\network\admin.
								string strOraNewPath = strLine.Substring(15);
								strOraNewPath = strOraNewPath.TrimEnd(new char[] {'\"'}).Replace(@"\\",@"\");
								strOraNewPath = strOraNewPath + "\\network\\admin";
								strCptRet = addOraLinkPath(strOraNewPath,_adxAdmAdxInstall.AdxSadfsqCli);
							}
							else if(strLine.StartsWith(@"""TNS_ADMIN""="))
							{
								bFinded = true;
								_traceHelper.info(_txtHelper.getText("msgBoOraFound") );
								_traceHelper.info(strLine);
								// The prefix "TNS_ADMIN"=" is 13 characters long; the directory is
								// used as is, without the network\admin suffix.
								string strOraNewPath = strLine.Substring(13);
								strOraNewPath = strOraNewPath.TrimEnd(new char[] {'\"'}).Replace(@"\\",@"\");							
								strCptRet = addOraLinkPath(strOraNewPath,_adxAdmAdxInstall.AdxSadfsqCli);
							}
						}
					}
				}
				else
				{
					continue;
				}
			}
			if(!bFinded)
			{
				_traceHelper.error(_txtHelper.getText("errFindOraHomeBo") );
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndBoAddLinkOra") );
			return "ok";
			
		}

		/// <summary>
		/// Fonction qui change le fichier tnsnames.ora
		/// </summary>
		/// <returns></returns>
		private string addOraLinkPath(string pstrPath,SadFsq psadfsqClient)

		{			
			string strCptRet = "";
			string strTnsnames = "";
			string strODBCDSNName = _solBipublished.SelectSingleNode("/solutionbi/database/dblink").InnerText;
			
			string strOraServer = _solBipublished.SelectSingleNode("/solutionbi/database/host").InnerText;
			string strOraListen = _solBipublished.SelectSingleNode("/solutionbi/database/port").InnerText;
			string strOraInstance = _solBipublished.SelectSingleNode("/solutionbi/database/name").InnerText;
			
			if(psadfsqClient.isFileExist(pstrPath + "\\tnsnames.ora" ) == AdxServeur.CST_RESPONSE_OK)
			{
				strCptRet = psadfsqClient.getFile(pstrPath + "\\tnsnames.ora",RessourceHelper.getTempDirectory(_cfgConfig) + "\\tnsnames.ora");
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errBoGetOraTns")  );
					_traceHelper.error(pstrPath + "\\tnsnames.ora");
					_traceHelper.error(strCptRet);
					return "ko";
				}
				else
				{
					using(StreamReader regFile_Reader = new StreamReader(RessourceHelper.getTempDirectory(_cfgConfig) + "\\tnsnames.ora"))
					{
						string strLine;
						while((strLine = regFile_Reader.ReadLine() )!= null)
						{
							// test de la presence de la clef
							if(strLine.StartsWith(strODBCDSNName))
							{
								_traceHelper.warning(_txtHelper.getText("msgBoOraTnsFound") );
								_traceHelper.warning(pstrPath + "\\tnsnames.ora");
								_traceHelper.warning(strLine);
								return "warn";
							}
						}
						regFile_Reader.BaseStream.Seek(0,SeekOrigin.Begin);
						strTnsnames = regFile_Reader.ReadToEnd();
					}
				}
			}
			
			// The appended entry is alias = (DESCRIPTION = (ADDRESS_LIST = (ADDRESS = (PROTOCOL =
			// TCP)(HOST = host)(PORT = port))) (CONNECT_DATA = (SERVICE_NAME = database name))).
			strTnsnames += "\r\n";
			strTnsnames += strODBCDSNName + " = \r\n";
			strTnsnames += "  (DESCRIPTION = \r\n";
			strTnsnames += "    (ADDRESS_LIST = \r\n";
			strTnsnames += "      (ADDRESS = (PROTOCOL = TCP)(HOST = " + strOraServer + ")(PORT = " + strOraListen +")) \r\n";
			strTnsnames += "    ) \r\n";
			strTnsnames += "    (CONNECT_DATA = \r\n";
			strTnsnames += "      (SERVICE_NAME = " + strOraInstance + ") \r\n";
			strTnsnames += "    ) \r\n";
			strTnsnames += "  ) \r\n\r\n";
			
			// The whole file is written back in ISO-8859-1.
			strCptRet = psadfsqClient.putFile(pstrPath + "\\tnsnames.ora",strTnsnames,AdxServeur.ENCODING_ISO_8859_1);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errBoputOraTns")  );
				_traceHelper.error(pstrPath + "\\tnsnames.ora");
				_traceHelper.error(strCptRet);
				return "ko";
			}
			return "ok";
		}
			
		/// <summary>
		/// Link removal: loads the publications file and, when no entry's BI database node matches
		/// the query, dispatches to the ORACLE or SQL removal by database type. Both of those only
		/// connect and trace, then return "ok".
		/// </summary>
		public string pubDelLink()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgBeginBoDelLink") );
			strCptRet = "ok";
			// on teste au prealable
			string strFilePath = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH +"").InnerText;

			if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
			{
				strFilePath = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH +"").InnerText + ConfigCST.CST_UNIX_SEP + BusObjCST.CST_PUBLISH_FILENAME;
			}
			else
			{
				strFilePath = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH +"").InnerText  + ConfigCST.CST_WIN32_SEP + BusObjCST.CST_PUBLISH_FILENAME ;
			}

			_traceHelper.info(_txtHelper.getText("msgLoadPubsFile") );
			
			byte[] btContent = null;
			strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.getFile(strFilePath,out btContent);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{	
				_traceHelper.error(_txtHelper.getText("errLoadPubFile") );
				_traceHelper.error(strCptRet);
				return "ko";
			}
			
			XmlDocument xmlBoworldContent = new XmlDocument();
			try
			{
				xmlBoworldContent.Load(new MemoryStream(btContent));
			}
			catch(Exception exp)
			{
				_traceHelper.error(_txtHelper.getText("errInvalidXml") );
				_traceHelper.error(exp.Message);
				return "ko";
			}
			
			string strDBLinkName = _solBipublished.SelectSingleNode("/solutionbi/database/dblink").InnerText;
			XmlNodeList xmlListeSols = xmlBoworldContent.SelectNodes("/boworld/data/solutions/solution/solutionbis/solutionbi/database[dblink='']");
			// Any match is taken as the link still being in use, so nothing is removed.
			if(xmlListeSols.Count > 0)
			{
				// Un seul des cas est possible : il existe deja une solution qui l'utilise :
				_traceHelper.info(_txtHelper.getText("msgDbLinkInUse") );
			}
			else
			{
				// Aucune solution utilise ce dblink :
				_traceHelper.info(_txtHelper.getText("msgDbLinkNotUsed") );
				// On test le type de source :
				if(_solBipublished.SelectSingleNode("./database/type").InnerText == "ORACLE")
				{
					strCptRet = pubDelLinkORA();
				}
				else
				{
					strCptRet = pubDelLinkSQL();
				}	
			}
			_traceHelper.info(_txtHelper.getText("msgEndBoDelLink") );
			return strCptRet;
			
		}
		
		public string pubDelLinkORA()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgBeginBoDelLinkOra") );
			// Pas de traitement actuellement.
			_traceHelper.info(_txtHelper.getText("msgEndBoDelLinkOra") );
			return "ok";
		}
		public string pubDelLinkSQL()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginBoDelLinkSql") );
			_traceHelper.info(_txtHelper.getText("msgEndBoDelLinkSql") );
			return "ok";
		}
		/// <summary>
		/// Adds the BUSOBJ license key for pnNbLic sessions by running scriptlicensekey.js on the
		/// admin server with /Command add. It returns "warn" when no key is available or when the
		/// log lacks the success phrase, and "ko" on any transfer, command or log-read failure.
		/// </summary>
		public string pubAddLicence(int pnNbLic)
		{
			int nNbLic = pnNbLic;
			
			
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginBoAddLic"));
			
			// 5 licences minimum
			if(nNbLic > 5)
			{
				// On recupere la licence associee au nombre de digit
				string strStageKey = findlicensekey(nNbLic);
				
				// "" is returned only when the table is empty.
				if(strStageKey == "")
				{
					_traceHelper.warning(_txtHelper.getText("wngLicKeyNotFound") );
					return "warn";
				}
				
				// On recupere le script
				string strDefaultResourcesDirectory = RessourceHelper.getDefaultResourcesDirectory();
			
				
				strDefaultResourcesDirectory += Config.PLATFORMSEP + "scripts" + Config.PLATFORMSEP
				                      + "BUSOBJ" + Config.PLATFORMSEP;
				string strAddLicFile   = strDefaultResourcesDirectory + "scriptlicensekey.js";
				string strSep = "\\";
				if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
				{
					strSep = "/";
				}
				string strTempForConfigPath = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp + strSep;	
				string strAddLicFile_Remote = strTempForConfigPath + "scriptlicensekey.js";
				
				// On envoie le script :				
				strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(strAddLicFile,strAddLicFile_Remote);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmAdxInstall.close();
					_traceHelper.error(_txtHelper.getText("errBusObjLicScrPut")  );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				
				// The admin password from the module options is decrypted and passed quoted; a
				// value containing a quote is refused.
				string strAdminPwd = AdxServeur.decryptPasswd(_xmlBusObj.SelectSingleNode("/module/" +CST_C_LOGINPASSWORD +"").InnerText.Trim());
				if(!isQuotableCmdArg(strAdminPwd))
				{
					_traceHelper.error(_txtHelper.getText("errBusObjLicScrExec")  );
					return "ko";
				}
				
				// On l'execute le script :
				string strCmd = "";
				if( _adxAdmAdxInstall.Is64Bits && ! _adxAdmAdxInstall.IsWOW6432)
				{
					// The key is decrypted straight into the command line, unquoted.
					strCmd = "%Windir%\\SysWOW64\\cscript " + strAddLicFile_Remote + " /Command add /License " + AdxServeur.decryptPasswd(strStageKey) + " /Password \"" + strAdminPwd + "\"";
				}
				else
				{
					strCmd = "cscript " + strAddLicFile_Remote + " /Command add /License " + AdxServeur.decryptPasswd(strStageKey) + " /Password \"" + strAdminPwd + "\"";
				}	
				
								
				string strScriptOutput = "";
				string strScriptError = "";
				
				_traceHelper.info(_txtHelper.getText("msgBusObjLicScrExec")  );
				strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd,out strScriptOutput,out strScriptError);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK || strScriptError != "" )
				{
					_traceHelper.error(_txtHelper.getText("errBusObjLicScrExec")  );
					_traceHelper.error(strCptRet);
					_traceHelper.error(strScriptError);
					return "ko";
				}
				
				// On recupere le log sur le serveur ADXSERVER
				StringReader scriptlogReader = new StringReader(strScriptOutput);
				string strLine = null;
				string strRemoteLogFile = null;
				while((strLine = scriptlogReader.ReadLine() )!=null)
				{
					// The first output line containing ".log" is taken whole as the log file name
					// and appended to the remote temp directory.
					if(strLine.IndexOf(".log") >-1)
					{
						strRemoteLogFile = strLine;
						break;
					}
				}
				if(strRemoteLogFile == null)
				{
					_adxAdmAdxInstall.close();
					_traceHelper.error(_txtHelper.getText("errBusObjScrGetLog")  );
					return "ko";
				}
			  				
				string strScriptLogContent = "";
				string strScriptLog_Remote = strTempForConfigPath + strRemoteLogFile;
				strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.readFile(strScriptLog_Remote,out strScriptLogContent,AdxServeur.ENCODING_ISO_8859_1 );
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmAdxInstall.close();
					_traceHelper.error(_txtHelper.getText("errBusObjScrGetLog") + " - file://" + _adxAdmAdxInstall.getHostName() + "/" + strScriptLog_Remote  );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				// On teste le resultat de l'execution du script :
				if(strScriptLogContent.IndexOf("Added License Key") == -1)
				{
					_adxAdmAdxInstall.close();
					_traceHelper.warning(_txtHelper.getText("errBusObjScrLog") + " - file://" + _adxAdmAdxInstall.getHostName() + "/" + strScriptLog_Remote);												
					_adxAdmAdxInstall = null;
					return "warn";
				}
				_traceHelper.info(_txtHelper.getText("msgBusObjScrLicOk") );
			}	
			
			
			_traceHelper.info(_txtHelper.getText("msgEndBoAddLic"));
			return "ok";
		}
		/// <summary>
		/// Removes the license key for pnNbLic sessions; it mirrors pubAddLicence with /Command
		/// remove, the "Removed License Key" success phrase, and a chmod before running on Unix.
		/// </summary>
		public string pubDelLicence(int pnNbLic)
		{
			int nNbLic = pnNbLic;
			
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
            _traceHelper.info(_txtHelper.getText("msgBeginBoDelLic"));
			// A previous total of 5 or less has no key to remove and returns "ok" at once.
			if(nNbLic > 5)
			{				
				// On recupere la licence associee au nombre de digit
				string strStageKey = findlicensekey(nNbLic);
				
				if(strStageKey == "")
				{
					_traceHelper.warning(_txtHelper.getText("wngLicKeyNotFound") );
					return "warn";
				}
				
				// Recuperation du script :
				string strDefaultResourcesDirectory = RessourceHelper.getDefaultResourcesDirectory();
			
				strDefaultResourcesDirectory += Config.PLATFORMSEP + "scripts" + Config.PLATFORMSEP
				                      + "BUSOBJ" + Config.PLATFORMSEP;
				string strDelLicFile = strDefaultResourcesDirectory + "scriptlicensekey.js";
				string strSep = "\\";
				if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
				{
					strSep = "/";
				}
				string strTempForConfigPath = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp + strSep;	
				string strDelLicFile_Remote = strTempForConfigPath + "scriptlicensekey.js";

				
				// On envoie le script :				
				strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(strDelLicFile,strDelLicFile_Remote);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmAdxInstall.close();
					_traceHelper.error(_txtHelper.getText("errBusObjLicScrPut")  );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				
				string strAdminPwd = AdxServeur.decryptPasswd(_xmlBusObj.SelectSingleNode("/module/" +CST_C_LOGINPASSWORD +"").InnerText.Trim());
				if(!isQuotableCmdArg(strAdminPwd))
				{
					_traceHelper.error(_txtHelper.getText("errBusObjLicScrExec") );
					return "ko";
				}
				
				// On l'execute le script :
				string strCmd = "";
				if( _adxAdmAdxInstall.Is64Bits && ! _adxAdmAdxInstall.IsWOW6432)
				{
					strCmd = "%Windir%\\SysWOW64\\cscript " + strDelLicFile_Remote + " /Command remove /License " + AdxServeur.decryptPasswd(strStageKey) + " /Password \"" + strAdminPwd + "\"";
				}
				else
				{
					strCmd = "cscript " + strDelLicFile_Remote + " /Command remove /License " + AdxServeur.decryptPasswd(strStageKey) + " /Password \"" + strAdminPwd + "\"";
				}
				
				string strScriptOutput = "";
				string strScriptError = "";
				
				_traceHelper.info(_txtHelper.getText("msgBusObjLicScrExec") );
				if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
				{
					strCmd = "chmod 755 "+ strDelLicFile_Remote+";" + strCmd  ;
				}
				strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd,out strScriptOutput,out strScriptError);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK || strScriptError != "" )
				{
					_traceHelper.error(_txtHelper.getText("errBusObjLicScrExec") );
					_traceHelper.error(strCptRet);
					_traceHelper.error(strScriptError);
					return "ko";
				}
				
				// On recupere le log sur le serveur ADXSERVER
				StringReader scriptlogReader = new StringReader(strScriptOutput);
				string strLine = null;
				string strRemoteLogFile = null;
				while((strLine = scriptlogReader.ReadLine() )!=null)
				{
					if(strLine.IndexOf(".log") >-1)
					{
						strRemoteLogFile = strLine;
						break;
					}
				}
				if(strRemoteLogFile == null)
				{
					_adxAdmAdxInstall.close();
					_traceHelper.error(_txtHelper.getText("errBusObjScrGetLog") );
					return "ko";
				}
				string strScriptLogContent = "";
				string strScriptLog_Remote = strTempForConfigPath + strRemoteLogFile;
					
				strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.readFile(strScriptLog_Remote,out strScriptLogContent,AdxServeur.ENCODING_ISO_8859_1 );
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmAdxInstall.close();
					_traceHelper.error(_txtHelper.getText("errBusObjScrGetLog") + " - file://" + _adxAdmAdxInstall.getHostName() + "/" + strScriptLog_Remote );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				
				// On teste le resultat de l'execution du script :
				if(strScriptLogContent.IndexOf("Removed License Key") == -1)
				{
					
					// A missing success phrase closes and drops the connection and reports "warn",
					// which the launch sequences treat as non-fatal.
					_adxAdmAdxInstall.close();
					_traceHelper.warning(_txtHelper.getText("errBusObjScrLog") + " - file://" + _adxAdmAdxInstall.getHostName() + "/" + strScriptLog_Remote);												
					_adxAdmAdxInstall = null;
					return "warn";
				}
				_traceHelper.info(_txtHelper.getText("msgBusObjScrLicOk") );
			}	

			
			_traceHelper.info(_txtHelper.getText("msgEndBoDelLic"));
			return "ok";
		}

		
		/// <summary>
		/// Final publish step for R2. It connects a client built from the eight options and calls
		/// PATCHABI:MAJBIAR with three empty arguments, which must return exactly three values. It
		/// then reads the trace file named by the third value through the solution admin server.
		/// Success requires a line containing "BIAR File Imported successfully".
		/// </summary>
		public string pubSolInitSup()
		{
			#region 1- connexion ADXADMIN
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			#endregion
			#region 2- envoie de l'ordre a ADXCLI
			_traceHelper.info(_txtHelper.getText("msgBeginBoSupInit") );
			AdxClient adxCli = null;
			try
			{
				// Options 0 to 7 are passed positionally; a null option array throws inside the
				// try and ends as "ko".
				adxCli = new AdxClient(
					_lststrOptionsAdxCliX3[0],
					_lststrOptionsAdxCliX3[1],
					_lststrOptionsAdxCliX3[2],
					_lststrOptionsAdxCliX3[3],
					_lststrOptionsAdxCliX3[4],
					_lststrOptionsAdxCliX3[5],
					_lststrOptionsAdxCliX3[6],
					_lststrOptionsAdxCliX3[7],
					_cfgConfig);
			
				strCptRet = adxCli.connect();			
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{	
					_traceHelper.error(_txtHelper.getText("errBoSupInit")  );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				// The remote call can take a long time, so the longer timeout is set before it.
				adxCli.setLongTimeout();
				
				ArrayList altstrArgCallRemote = new ArrayList();
				// le profil
				altstrArgCallRemote.Add("");
				// le user
				altstrArgCallRemote.Add("");
				// le mot de passe
				altstrArgCallRemote.Add("");
			
				ArrayList altstrArgRetourCallRemote = null;
				strCptRet = adxCli.sendCallRemote("PATCHABI:MAJBIAR",altstrArgCallRemote,out altstrArgRetourCallRemote);
				// A missing result or a count other than three is failure; the translated message
				// is traced only when the call itself returned OK.
				if(strCptRet != AdxServeur.CST_RESPONSE_OK || altstrArgRetourCallRemote == null || altstrArgRetourCallRemote.Count != 3)
				{
					adxCli.close();
					_traceHelper.error(_txtHelper.getText("errBoSupInit")  );
					if(strCptRet != AdxServeur.CST_RESPONSE_OK)
					{
						_traceHelper.error(strCptRet);
					}
					else
					{
						_traceHelper.error(_txtHelper.getText("errBoSupInitTra"));
					}
					return "ko";
				}
				adxCli.close();
				#endregion
				#region 3- lecture du resultat de l'envoie
				Serveur serveurAdxadmin = ServeurProvider.getServeur(_solpublished.Server,_cfgConfig);
				// The solution admin connection is reused when an earlier step opened it, and
				// reconnected only when it reports no server connection.
				if(_adxAdmSolution == null)
				{
					try
					{
						_adxAdmSolution = new Comm.Client.AdxAdmin(serveurAdxadmin.getHostName(),serveurAdxadmin.getPort(),serveurAdxadmin.getUser(),serveurAdxadmin.getPwd(),_cfgConfig);;
					}
					catch(Exception exp)
					{
						_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurAdxadmin.getHostName() + ")");
						_traceHelper.error(exp.Message);
						return "ko";
					}
				}
				//si la connexion au serveur est fermee
				if(!_adxAdmSolution.isServerConnected())
				{
					strCptRet = _adxAdmSolution.connect();
					if(strCptRet != AdxServeur.CST_RESPONSE_OK)
					{	
						_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurAdxadmin.getHostName() + ")");
						_traceHelper.error(strCptRet);
						return "ko";
					}
				}
				string strTraceFilePath = (string)altstrArgRetourCallRemote[2];
				// The returned path may carry a prefix separated by '@'; the text after the first
				// '@' is kept, so "host@/dir/file" becomes "/dir/file".
				if(strTraceFilePath.IndexOf("@") != -1)
				{
					strTraceFilePath = strTraceFilePath.Split('@')[1];
				}
				strCptRet = _adxAdmSolution.AdxSadfsqCli.isFileExist(strTraceFilePath);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errSupTrace") + " - (" + altstrArgRetourCallRemote[2] + ")");
					_traceHelper.error(strCptRet);
					return "ko";					
				}

				string strTraceFileContent = null;
				StringReader oTraceFileContentReader = null;
				bool boTraceContentOk = false;
				
				strCptRet = _adxAdmSolution.AdxSadfsqCli.readFile(strTraceFilePath,out strTraceFileContent);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errReadSupTrace") + " - (" + altstrArgRetourCallRemote[2] + ")");
					_traceHelper.error(strCptRet);
					return "ko";						
				}
				else
				{
					oTraceFileContentReader = new StringReader(strTraceFileContent);
					
					// The trace is scanned line by line until the success phrase is found or Peek
					// reports the end.
					while(oTraceFileContentReader.Peek() !=-1)
					{
						string strLine = oTraceFileContentReader.ReadLine();
						if(strLine.IndexOf("BIAR File Imported successfully") != -1)
						{
							boTraceContentOk = true;
							break;
						}
					}
					if(boTraceContentOk)
					{
						_traceHelper.info(_txtHelper.getText("msgBoSupInitok"));
	                    _traceHelper.info(string.Format(_txtHelper.getText("_SB_MSG_TraceFile"),"file://" + _adxAdmSolution.getHostName() + "/" + altstrArgRetourCallRemote[2]) );
					}
					else
					{
						_traceHelper.error(_txtHelper.getText("errBoSupInit")  );
						_traceHelper.error(string.Format(_txtHelper.getText("_SB_MSG_TraceFile"),"file://" + _adxAdmSolution.getHostName() + "/" + altstrArgRetourCallRemote[2]) );
						return "ko";
					}
				}
				#endregion
			
			}
			catch(Exception exp)
			{
				// Any exception closes the client if it was created and reports "ko".
				if(adxCli != null)
				{
					adxCli.close();
				}
				_traceHelper.error(_txtHelper.getText("errBoSupInitEx")  );
				_traceHelper.error(exp.Message);
			
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgEndBoSupInit"));
			return "ok";
		}
		#region comportement pour la nouvelle v3 busobj
		/// <summary>
		/// Final publish step for R3: calls PATCHABI:MAJBIARV3 with two empty arguments and three
		/// "vide" arguments, and expects five return values. Value 2 is the status: "1" means ok,
		/// "2" means warn and anything else means ko. Value 4 is the message and value 3 the trace
		/// path, shown as a link on the solution admin host that earlier publish steps opened.
		/// </summary>
		public string pubSolInitSupBOv3()
		{
			#region 1- connexion ADXADMIN
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			#endregion
			#region 2- envoie de l'ordre a ADXCLI
			_traceHelper.info(_txtHelper.getText("msgBeginBoSupInit") );
			AdxClient adxCli = null;
			try
			{
				adxCli = new AdxClient(
					_lststrOptionsAdxCliX3[0],
					_lststrOptionsAdxCliX3[1],
					_lststrOptionsAdxCliX3[2],
					_lststrOptionsAdxCliX3[3],
					_lststrOptionsAdxCliX3[4],
					_lststrOptionsAdxCliX3[5],
					_lststrOptionsAdxCliX3[6],
					_lststrOptionsAdxCliX3[7],
					_cfgConfig
				);
			
				strCptRet = adxCli.connect();			
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{	
					_traceHelper.error(_txtHelper.getText("errBoSupInit")  );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				adxCli.setLongTimeout();
				
				ArrayList altstrArgCallRemote = new ArrayList();
				// le profil
				altstrArgCallRemote.Add("");
				// le user
				altstrArgCallRemote.Add("");		
				// le compte rendu
				altstrArgCallRemote.Add("vide");
				// le chemin du proc stockee
				altstrArgCallRemote.Add("vide");
				// le chemin des logs
				altstrArgCallRemote.Add("vide");
			
				ArrayList altstrArgRetourCallRemote = null;
				strCptRet = adxCli.sendCallRemote("PATCHABI:MAJBIARV3",altstrArgCallRemote,out altstrArgRetourCallRemote);
				// Fewer or more than five returned values count as failure, like a failed call.
				if(strCptRet != AdxServeur.CST_RESPONSE_OK || altstrArgRetourCallRemote == null || altstrArgRetourCallRemote.Count != 5)
				{
					adxCli.close();
					_traceHelper.error(_txtHelper.getText("errBoSupInit")  );
					if(strCptRet != AdxServeur.CST_RESPONSE_OK)
					{
						_traceHelper.error(strCptRet);
					}
					else
					{
						_traceHelper.error(_txtHelper.getText("errBoSupInitTra"));
					}
					return "ko";
				}
				adxCli.close();
				#endregion
				#region 3- lecture du resultat de l'envoie
				if((string)altstrArgRetourCallRemote[2] == "1")
				{
					_traceHelper.info(altstrArgRetourCallRemote[4]);
					_traceHelper.info(string.Format(_txtHelper.getText("_GL_MSG_SeeTrace"),"file://" + _adxAdmSolution.getHostName() + "/" + altstrArgRetourCallRemote[3]) );
				}
				else if((string)altstrArgRetourCallRemote[2] == "2")
				{
					_traceHelper.warning(altstrArgRetourCallRemote[4]);
					_traceHelper.warning(string.Format(_txtHelper.getText("_GL_MSG_SeeTrace"),"file://" + _adxAdmSolution.getHostName() + "/" + altstrArgRetourCallRemote[3]) );
					return "warn";
				}
				else
				{
					_traceHelper.error(altstrArgRetourCallRemote[4]);
					_traceHelper.error(string.Format(_txtHelper.getText("_GL_MSG_SeeTrace"),"file://" + _adxAdmSolution.getHostName() + "/" + altstrArgRetourCallRemote[3]) );
					return "ko";
				}
				#endregion
			
			}
			catch(Exception exp)
			{
				if(adxCli != null)
				{
					adxCli.close();
				}
				_traceHelper.error(_txtHelper.getText("errBoSupInitEx")  );
				_traceHelper.error(exp.Message);
			
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgEndBoSupInit"));
			return "ok";
		}
		#endregion
		#region Mise a jour du serveur http pour les solutions ws et bi
		/// <summary>
		/// HTTP server step. It loads the published solution's solution.xml and requires
		/// application.http.apachedir to be set. It runs the application server sub-configurator
		/// restricted to the "/HTTP" component filter, relaying its traces. It returns "ko" if any
		/// sub-step is "ko", else "warn" if any is "warn", else "ok".
		/// </summary>
		public string majApache()
		{
			string strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			Serveur serveurAdxadmin = ServeurProvider.getServeur(_solpublished.Server,_cfgConfig);
			if(_adxAdmSolution == null)
			{
				try
				{
					_adxAdmSolution = new Comm.Client.AdxAdmin(serveurAdxadmin.getHostName(),serveurAdxadmin.getPort(),serveurAdxadmin.getUser(),serveurAdxadmin.getPwd(),_cfgConfig);;
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurAdxadmin.getHostName() + ")");
					_traceHelper.error(exp.Message);
					return "ko";
				}
			}
			// connect is called on every entry, even when the connection object already exists.
			strCptRet = _adxAdmSolution.connect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurAdxadmin.getHostName() + ")");
				_traceHelper.error(strCptRet);
				return "ko";
			}
			
			_traceHelper.info(_txtHelper.getText("msgBeginBoHttpMaj") );
			
			string strFilePath = _solpublished.ConfigPath;
			
			if(_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
			{
				strFilePath = strFilePath + ConfigCST.CST_UNIX_SEP + "solution.xml" ;
			}
			else
			{
				strFilePath = strFilePath  + ConfigCST.CST_WIN32_SEP + "solution.xml"  ;
			}

			_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") );
				
			byte[] btSolContent = null;
			strCptRet = _adxAdmSolution.AdxSadfsqCli.getFile(strFilePath,out btSolContent);
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errCanGetSolution") );
				_traceHelper.error(strCptRet);
				return "ko";
			}
			XmlDocument xmlSolContent = new XmlDocument();
			try
			{
				xmlSolContent.Load(new MemoryStream(btSolContent));
			}
			catch(Exception exp)
			{
				_traceHelper.error(_txtHelper.getText("errInvalidXml") );
				_traceHelper.error(exp.Message);
				return "ko";
			}
			// Creation de la solution
			CAdxSolution cAdxSolution = new CAdxSolution(_cfgConfig);
			cAdxSolution.fromXml(xmlSolContent);
			
			// Creation de la solution
			CAdxSolution cAdxSolution_Tmp = new CAdxSolution(_cfgConfig);
			cAdxSolution_Tmp.fromXml(xmlSolContent);
			
			// An empty HTTP directory on the application component means there is no HTTP server
			// to update, so the step fails.
			if(cAdxSolution.ComponentApplication.dictionnaryGet("application.http.apachedir") == "")
			{
				_traceHelper.error(_txtHelper.getText("errApachSrvRequire") );
				return	"ko";
			}
			
			try
			{
				IAdxComponent adxComponentAppli = cAdxSolution.ComponentApplication;
				IAdxComponent adxComponentRuntime = cAdxSolution.ComponentRuntimeMain;
				
				
				string[] lststrComponentFilter = {"/HTTP"};
				
				// The sub-configurator receives the solution, the serialized application and main
				// runtime components, and the filter. It runs synchronously inside this step.
				CompatModule.ZALTALIA.SrvApplication srvAppliCompat_HttpMaj = new CompatModule.ZALTALIA.SrvApplication((IAdxSolution)cAdxSolution, adxComponentAppli.toXml(), adxComponentRuntime.toXml(),lststrComponentFilter, (ModuleCtrl)_busobjCtrl, _cfgConfig);
				// Subscribing before launching makes every message of the nested run appear in
				// this configurator's trace.
				srvAppliCompat_HttpMaj.ConfiguratorTrace.TraceWrited += new EventTraceWriteHandler(monitorConfigurationTrace);
				srvAppliCompat_HttpMaj.LaunchConfigurator();
				
				
				XmlNodeList xmlNodeSteps = srvAppliCompat_HttpMaj.XmlProgress.SelectNodes("/progress/step");
				
				bool bCptKO = false;
				bool bCptWARN = false;
				
				// Every step is checked, so a "ko" anywhere wins over any "warn", whatever their
				// order.
				foreach(XmlNode xmlNodeStep in xmlNodeSteps)
				{										
					string strStepTask = xmlNodeStep.SelectSingleNode("./task").InnerText;
					string strStepStatus = xmlNodeStep.SelectSingleNode("./status").InnerText;
					
					if(strStepStatus == "ko")
					{
						bCptKO = true;	
					}
					else if(strStepStatus == "warn")
					{
						bCptWARN = true;	
					}
				}
				if(bCptKO)
				{
					_traceHelper.error(_txtHelper.getText("errBoHttpMaj")  );
					return "ko";
				}
				else if(bCptWARN)
				{
					_traceHelper.warning(_txtHelper.getText("warnBoHttpMaj")  );
					return "warn";
				}
				else
				{					
					_traceHelper.info(_txtHelper.getText("msgOkBoHttpMaj")  );
				}
			}
			catch(Exception exp)
			{
				_traceHelper.error(_txtHelper.getText("errBoHttpMaj")  + "\r\n" + _txtHelper.getText("errProgressEchec") + "\r\n" + exp.Message);
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgEndBoHttpMaj") );
			return "ok";
		}
		#endregion
		/// <summary>
		/// Relays each message of the nested configurator into this trace at info level.
		/// </summary>
		private void monitorConfigurationTrace(object sender,TraceWriteEventArgs arg)
		{
			_traceHelper.info(arg.StrMessage);
		}
		/// <summary>
		/// Updates solution.xml and the publications file for publish or unpublish. It sets
		/// pnNbOldLic to the sum of "nb" over all entries before the change, and pnNbNewLic to that
		/// sum after adding or removing this solution. It returns "ok", "warn" (secondary sessions
		/// unreadable or a WEB module present) or "ko".
		/// </summary>
		public string DocPub(out int pnNbOldLic,out int pnNbNewLic)
		{
			// Outputs start at zero, so every early "ko" return leaves both totals at 0.
			pnNbOldLic = 0;
			pnNbNewLic = 0;
			
			string strCptRet = "ok";
			string strCptRetPrinc = "ok";

			#region Connexion au serveur ADXADMIN de la solution
			
			strCptRet = adxadminConnect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko";
			}
			
			Serveur serveurAdxadmin = ServeurProvider.getServeur(_solpublished.Server,_cfgConfig);
			if(_adxAdmSolution == null)
			{
				try
				{
					_adxAdmSolution = new Comm.Client.AdxAdmin(serveurAdxadmin.getHostName(),serveurAdxadmin.getPort(),serveurAdxadmin.getUser(),serveurAdxadmin.getPwd(),_cfgConfig);
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurAdxadmin.getHostName() + ")");
					_traceHelper.error(exp.Message);
					return "ko";
				}
			}
			strCptRet = _adxAdmSolution.connect();
			if(strCptRet != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + serveurAdxadmin.getHostName() + ")");
				_traceHelper.error(strCptRet);
				return "ko";
			}
			#endregion
						
			_traceHelper.info(_txtHelper.getText("msgBeginDocPub"));
			
			string strFilePath = _solpublished.ConfigPath;
			string strSolFoldersPath = _solpublished.ConfigPath;
			string strPubFile_Path = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH +"").InnerText;

			// solution.xml and FOLDERS.xml use the solution server's platform, while the
			// publications file uses the adxinstall server's platform, because they can be on
			// different machines.
			if(_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
			{
				strFilePath = _solpublished.ConfigPath + ConfigCST.CST_UNIX_SEP + "solution.xml" ;	
				strSolFoldersPath = _solpublished.ConfigPath + ConfigCST.CST_UNIX_SEP + "FOLDERS.xml";
			}
			else
			{
				strFilePath = _solpublished.ConfigPath  + ConfigCST.CST_WIN32_SEP + "solution.xml"  ;
				strSolFoldersPath = _solpublished.ConfigPath  + ConfigCST.CST_WIN32_SEP + "FOLDERS.xml"  ;
			}
			if(_adxAdmAdxInstall.PlateForm == ConfigCST.CST_UNIX)
			{
				strPubFile_Path = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH  +"").InnerText + ConfigCST.CST_UNIX_SEP + BusObjCST.CST_PUBLISH_FILENAME;
			}
			else
			{
				strPubFile_Path = _xmlBusObj.SelectSingleNode("/module/" +CST_C_DEPLOYPATH  +"").InnerText  + ConfigCST.CST_WIN32_SEP + BusObjCST.CST_PUBLISH_FILENAME ;
			}
			
			{
				#region Recuperation de la solution

				_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") );
				
				byte[] btSolContent = null;
				strCptRet = _adxAdmSolution.AdxSadfsqCli.getFile(strFilePath,out btSolContent);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errCanGetSolution") );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				XmlDocument xmlSolContent = new XmlDocument();
				try
				{
					xmlSolContent.Load(new MemoryStream(btSolContent));
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errInvalidXml") );
					_traceHelper.error(exp.Message);
					return "ko";
				}

				// Creation de la solution
				CAdxSolution adxSolution = new CAdxSolution(_cfgConfig);
				adxSolution.fromXml(xmlSolContent);
				
				// Creation de la solution
				CAdxSolution adxSolution_Tmp = new CAdxSolution(_cfgConfig);
				adxSolution_Tmp.fromXml(xmlSolContent);
				#endregion
				#region Recuperation des folders;
				
				_traceHelper.info(_txtHelper.getText("msgLoadFolders"));
				byte[] btSolFoldersContent = null;
				strCptRet = _adxAdmSolution.AdxSadfsqCli.getFile(strSolFoldersPath,out btSolFoldersContent);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errCanGetFolders") );
					_traceHelper.error(strCptRet);
					return "ko";
				}
				XmlDocument xmlSolFoldersContent = new XmlDocument();
				try
				{
					xmlSolFoldersContent.Load(new MemoryStream(btSolFoldersContent));
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errInvalidXml") );
					_traceHelper.error(exp.Message);
					return "ko";
				}
				int nSessionsPrincipal = 0;
				try
				{
					// The primary session count is required: a missing or non-numeric SESPRI
					// returns "ko".
					nSessionsPrincipal = int.Parse(xmlSolFoldersContent.SelectSingleNode("INFOFOLDERS/DEFLIC/SESPRI").InnerText.Trim());
				}
				catch(Exception exp)
				{
					_traceHelper.error(_txtHelper.getText("errLoadLicsPrimary")   );
					_traceHelper.error(exp.Message);
					return "ko";
				}
				int nSessionsSecondaire = 0;
				try
				{
					// The secondary count is optional: on failure it stays 0 and the step ends as
					// "warn".
					nSessionsSecondaire = int.Parse(xmlSolFoldersContent.SelectSingleNode("INFOFOLDERS/DEFLIC/SESSEC").InnerText.Trim());
				}
				catch(Exception exp)
				{
					_traceHelper.warning(_txtHelper.getText("warnLoadLicsSecondary") );
					_traceHelper.warning(exp.Message);
					strCptRetPrinc = "warn";
				}

				XmlDocument xmlBoworldPub = null;

				// Without a publications file an empty
				// <boworld><data><solutions/></data></boworld> skeleton is used, so the first
				// publication creates the file.
				if(_adxAdmAdxInstall.AdxSadfsqCli.isFileExist(strPubFile_Path) == AdxServeur.CST_RESPONSE_OK)
				{
					// on charge la solution
					_traceHelper.info(_txtHelper.getText("msgLoadPubsFile"));
					
					byte[] btPubContent = null;
					strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.getFile(strPubFile_Path,out btPubContent);
					if(strCptRet != AdxServeur.CST_RESPONSE_OK)
					{	
						_traceHelper.error(_txtHelper.getText("errLoadPubFile"));
						_traceHelper.error(strCptRet);
						return "ko";
					}
					XmlDocument xmlBoworld = new XmlDocument();
					try
					{
						xmlBoworld.Load(new MemoryStream(btPubContent));
					}
					catch(Exception exp)
					{
						_traceHelper.error(_txtHelper.getText("errInvalidXml")  );
						_traceHelper.error(exp.Message);
						return "ko";
					}
					xmlBoworldPub = xmlBoworld;
				}
				else
				{
					XmlDocument xmlBlank = new XmlDocument();
					xmlBlank.LoadXml("<boworld><data><solutions/></data></boworld>");
					xmlBoworldPub = xmlBlank;
				}
				#endregion
				#region Creation du composant pour la solution
				CAdxComponent compBusObj = new CAdxComponent(_xmlBusObj,_cfgConfig);
				#endregion
				// mise a jour de la solution
				#region Traitement publication
				if(_strCommand == CST_COMMAND_PUBLISH)
				{
					// ajout du composant busobj a la solution
					adxSolution.Components.Add(compBusObj);
					
					// ajout de la solution a celle deja presente dans boworld						
					XmlDocument xmlNewSol = new XmlDocument();

					// nombre de licences de la solution publiee
					int nNewNbLic = nSessionsPrincipal + nSessionsSecondaire;

					// calcul ancien nombre de licence
					XmlNodeList xmlListSols = xmlBoworldPub.SelectNodes("/boworld/data/solutions/solution");
					foreach(XmlNode xmlSol in xmlListSols)
					{
						try
						{
							// An entry whose nb does not parse (or is missing) only traces a
							// warning and adds nothing to the total.
							pnNbOldLic += int.Parse(xmlSol.Attributes["nb"].InnerText);
						}
						catch(Exception)
						{
							_traceHelper.warning(_txtHelper.getText("wngBoworldReadLic") + " - " + xmlSol.Attributes["id"].InnerText);
						}
					}
					pnNbNewLic = pnNbOldLic + nNewNbLic;

					xmlNewSol.LoadXml(
						"<solution id='" + _solpublished.Name + "'" +
						" host='" + _solpublished.Server + "'" +
						" path='" + _solpublished.ConfigPath + "'" +
						" nb='" + nNewNbLic + "'" +
						">" 
						+ "<proxypass>/businessobjects/</proxypass>" 
						+ "<solutionbis/>"
						+ "</solution>"
						);

					// The BI node belongs to another document, so it is imported (deep) before
					// being appended under solutionbis.
					xmlNewSol.SelectSingleNode("/solution/solutionbis").AppendChild(xmlNewSol.ImportNode(_solBipublished,true));
					// The new entry is imported into the publications document for the same
					// reason, then appended to the solutions list.
					xmlBoworldPub.SelectSingleNode("/boworld/data/solutions").AppendChild(xmlBoworldPub.ImportNode(xmlNewSol.DocumentElement,true));
					
					// A solution with a WEB module is still published, but the result becomes
					// "warn".
					if(xmlSolContent.SelectSingleNode("/solution/module[@family='WEB']") != null)
					{
						_traceHelper.warning(_txtHelper.getText("wngBoSolWebPublished")  );
						strCptRetPrinc = "warn";
					}
				}
				else
				{
					// suppression
					// on recherche le composant busobj
					IAdxComponent compBusObjTmp = null;
					foreach (IAdxComponent compImported in adxSolution.Components)
					{
						if( compImported.Name == compBusObj.Name  
						   && compImported.Type == compBusObj.Type 
						   && compImported.Family == compBusObj.Family 
						   && Serveur.getFullHostName( compImported.ServerName,_cfgConfig) == Serveur.getFullHostName(compBusObj.ServerName,_cfgConfig))
						{
							compBusObjTmp = compImported;
							break;
						}
					}
					// A missing component only warns; the publication entry is still removed
					// below.
					if(compBusObjTmp == null)
					{		
						_traceHelper.warning(_txtHelper.getText("errComponentNotFound") );
					}
					else
					{
						// sinon on le retire
						adxSolution.Components.Remove(compBusObjTmp);
					}
					
					// recuperation anciennes sessions de la sol
					int nPubSolNbLic = 0;
									
					// calcul ancien nombre de licence
					XmlNodeList xmlListSols = xmlBoworldPub.SelectNodes("/boworld/data/solutions/solution");
					foreach(XmlNode xmlSol in xmlListSols)
					{
						try
						{
							pnNbOldLic += int.Parse(xmlSol.Attributes["nb"].InnerText);
						}
						catch(Exception)
						{
							_traceHelper.warning(_txtHelper.getText("wngBoworldReadLic") + " - " + xmlSol.Attributes["id"].InnerText);
						}
					}
					
					// Mises a jour du fichier BoWorld
					// Suppression de la solution
					XmlNodeList xmlListSolsPub = xmlBoworldPub.SelectNodes("/boworld/data/solutions/solution[@id='" + _solpublished.Name + "']");
					foreach(XmlNode xmlSolPub in xmlListSolsPub)
					{
						string strSolHost = Serveur.getFullHostName (xmlSolPub.Attributes["host"].InnerText ,_cfgConfig);
						// Both the host attribute and the published solution's Server are expanded
						// to full host names, so an entry is removed when they name the same
						// server.
						if(strSolHost == Serveur.getFullHostName(_solpublished.Server,_cfgConfig))
						{
							// recup de l'information
							try
							{
								// The nb of the removed entry is kept to compute the new total; if
								// it does not parse it stays 0, and when several entries match,
								// the last parsed value is used.
								nPubSolNbLic = int.Parse(xmlSolPub.Attributes["nb"].InnerText);
							}
							catch(Exception)
							{
								
							}
							// sinon on le retire
							xmlSolPub.ParentNode.RemoveChild(xmlSolPub);
						}
					}

					// on calcule le nouveau nombre de licence pour boworld
					pnNbNewLic = pnNbOldLic - nPubSolNbLic;
				}
				#endregion
				// solution.xml is saved before the publications file; if the publications write
				// fails, the solution is restored below.
				strCptRet = _busobjCtrl.SaveSolutionXmlAndJson((IAdxSolution) adxSolution, _cfgConfig);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + strCptRet );
					return "ko";
				}
				_traceHelper.info(_txtHelper.getText("msgSaveSolution"));
				// Sauvegarde du fichier BoWorld
				#region Enregistrement boworld.xml
				MemoryStream mypubXml = new MemoryStream();
				// The publications document is serialized as indented UTF-8 with a declaration
				// into memory, then read back as a string for putFile.
				XmlTextWriter writerpubXml = new XmlTextWriter(mypubXml, System.Text.Encoding.UTF8);
				writerpubXml.Formatting = Formatting.Indented;
				writerpubXml.WriteStartDocument();
				
				XmlDocument pubContent = new XmlDocument();
				// Only the root element is copied, so the output carries just the declaration
				// written by WriteStartDocument.
				pubContent.AppendChild(pubContent.ImportNode(xmlBoworldPub.DocumentElement,true));
				pubContent.WriteContentTo(writerpubXml);
				writerpubXml.Flush();
				byte[] bytes = mypubXml.ToArray( );
				StreamReader xmlpubReader = new StreamReader(mypubXml);
				// The stream is rewound because writing left its position at the end.
				mypubXml.Seek(0,SeekOrigin.Begin);
				string xmlpubSource = xmlpubReader.ReadToEnd();
				xmlpubReader.Close();
				writerpubXml.Close();

				strCptRet = _adxAdmAdxInstall.AdxSadfsqCli.putFile(strPubFile_Path,xmlpubSource);
				if(strCptRet != AdxServeur.CST_RESPONSE_OK)
				{	
					_traceHelper.error(_txtHelper.getText("errSavePubs") + "\n" + strCptRet );
					_traceHelper.info(_txtHelper.getText("msgSaveSolution") + "\n" + strCptRet );
					
					// restauration de la solution d'origine
					MemoryStream mySolXml = new MemoryStream();
					XmlTextWriter writerSolXml = new XmlTextWriter(mySolXml, System.Text.Encoding.UTF8);
					writerSolXml.Formatting = Formatting.Indented;
					writerSolXml.WriteStartDocument();
					
					// The second parse of the original bytes was never modified, so it serializes
					// the solution as it was before this call.
					XmlDocument xmlSolBackup = adxSolution_Tmp.toXml();
					xmlSolBackup.WriteContentTo(writerSolXml);
					writerSolXml.Flush();				
				
					mySolXml.ToArray();
					
					mySolXml.Seek(0,SeekOrigin.Begin);
					StreamReader xmlSolReader = new StreamReader(mySolXml);
					string xmlSolStr = xmlSolReader.ReadToEnd();
					xmlSolReader.Close();
					writerSolXml.Close();
					
					// The original solution.xml is written back through the solution server's
					// client; the method returns "ko" whether or not the restore succeeds.
					strCptRet = _adxAdmSolution.AdxSadfsqCli.putFile(strFilePath,xmlSolStr);
					if(strCptRet != AdxServeur.CST_RESPONSE_OK)
					{	
						_traceHelper.error(_txtHelper.getText("errSaveSolution") );
						_traceHelper.error(strCptRet);
					}
					return "ko";
				}
				#endregion
				_traceHelper.info(_txtHelper.getText("msgEndDocPub")  );
				// "warn" when the secondary count was unreadable or a WEB module was found,
				// otherwise "ok".
				return strCptRetPrinc;
			}
		}

		/// <summary>
		/// Returns the encrypted key for the smallest stage not below pNb, scanning the ascending
		/// keys. With stages 5, 20, 50, 200 and 500: 45 gives the stage-50 key and 20 gives the
		/// stage-20 key. A count above the largest stage, such as 700, gets the largest stage's
		/// key. An empty table gives "".
		/// </summary>
		protected string findlicensekey(int pNb)
		{
			if(_tblLicenceKeys.Count == 0) 
			{
				return ""; 
			}
			
			foreach(int stagenumber in _tblLicenceKeys.Keys)
			{
				if(pNb<= stagenumber) 
				{ 
					return (string)_tblLicenceKeys[stagenumber]; 
				}
			}

			return  (string)_tblLicenceKeys.GetByIndex(_tblLicenceKeys.Count-1);
						
		}
		
		/// <summary>
		/// Indique si une valeur peut etre passee entre guillemets sur une ligne de commande.
		/// </summary>
		private static bool isQuotableCmdArg(string pstrValue)
		{
			// null is accepted; any string containing a double quote is rejected, since the value
			// would be placed between double quotes on the command line.
			return pstrValue == null || pstrValue.IndexOf('"') == -1;
		}
		#endregion
		#region Constantes
		/// <summary>
		/// Names of option elements under /module; createParameters, config, DocPub and the path
		/// helpers build their XPath queries from them.
		/// </summary>
		const string CST_BUSOBJCMS_VERSION = "busobj.cms.version";
		const string CST_C_ADXSERVERNAME = "component.busobj.servername";
		const string CST_C_LOGINPASSWORD = "busobj.login.adminpwd";
		const string CST_C_ADXPORT = "busobj.adxadmin.port";
		const string CST_C_DEPLOYPATH = "component.busobj.path";
		#endregion
	}
}
