/*
 * Runs one web-component administration command as a series of numbered steps and reports progress
 * in an XML document that is rebuilt after every state change. The constructor stores the
 * component XML, the command name, the command XML and the controller. It then builds a parameter
 * text, the step list and the first progress document, in that order. launch branches on the
 * command name and calls the step methods in sequence; each later step runs only if the previous
 * one returned "ok". Step methods share one admin connection, which adxadminConnect opens lazily,
 * and send requests through _webCtrl. Per-solution work opens a second connection in
 * _adxAdmSolution. launch closes both connections, either at the end or in its catch handler.
 */
using System;
using System.Xml;
using System.Collections;
using System.Text;
using System.IO;

using log4net;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Traces;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;

using BeldeLix.Console.AdxComponents;


namespace BeldeLix.Console.Webserver.Configurators
{

	//=======================================================================
	public class WebConfigurator : IAdxConfigurator
	{

		//=====================================================[protected properties]
		protected Config _cfgConfig = null;
		/// <summary>
		/// In-memory trace that every step writes its info and error messages to; callers read it
		/// through ConfiguratorTrace.
		/// </summary>
		protected MonitoredMemoryTrace _traceHelper = null;
		/// <summary>
		/// Localized text lookup by key; it must be set before createSteps runs, because the step
		/// labels come from it.
		/// </summary>
		protected Resources.Texts.IText _txtHelper = null;



		/// <summary>
		/// Component description whose document element holds a ./module child with the component
		/// settings; majadxinstall replaces this document, and majsolutionpubs and solutionpub
		/// later read its ./module.
		/// </summary>
		protected XmlDocument _xmlCompWeb = null;
		protected WebCtrl _webCtrl;
		/// <summary>
		/// Command name that selects the step list, the branch taken in launch, the install status
		/// written by majadxinstall and whether solutionpub adds or removes the component.
		/// </summary>
		protected string _strCommand;
		/// <summary>
		/// Request document sent unchanged by setconfig, setx3world, resetcomponent, pooldeldef and
		/// poolsetdef; launch swaps it out during the setconfig and poolsetdef paths.
		/// </summary>
		protected XmlDocument _xmlCommand;
		/// <summary>
		/// Target solution; only the third constructor sets it, and it is read by the delx3world
		/// branch and by solutionpub.
		/// </summary>
		protected IAdxSolution _adxSolpublished;

		/// <summary>
		/// Pool entries (iterated as XmlNode) for poolsetdef to define; only the first constructor
		/// sets this list, otherwise it stays null.
		/// </summary>
		protected ArrayList _lstEntriesPublish;
		/// <summary>
		/// Pool entries for pooldeldef to remove; null unless the first constructor was used.
		/// </summary>
		protected ArrayList _lstEntriesDel;

		/// <summary>
		/// Connection to a solution's application server; it is recreated for each solution, so the
		/// close calls in launch only reach the last one created.
		/// </summary>
		protected AdxAdmin _adxAdmSolution = null;
		/// <summary>
		/// Connection used for every admin request; adxadminConnect creates it once and reuses it
		/// until launch closes it.
		/// </summary>
		protected AdxAdmin _adxAdmAdxInstall = null;

		/// <summary>
		/// Current progress document, replaced as a whole by each createProgressFile call.
		/// </summary>
		protected XmlDocument _xmlProgress;
		protected string _strParameter;

		/// <summary>
		/// Per-step states, parallel to _lstStepText and the same length; values are "wait", "run",
		/// or a step result such as "ok", "ko" or "warn".
		/// </summary>
		protected string[] _lstStepState;
		protected string[] _lstStepText;
		/// <summary>
		/// Index of the step now running; the catch block in launch uses it to mark that step "ko".
		/// </summary>
		protected int _nCurrentStep;


		//=====================================================[public constructor]
		public WebConfigurator(XmlDocument pxmlCompWeb, string pstrCommand, XmlDocument pxmlCommand, ArrayList plstEntryPublish, ArrayList plstEntryDel, WebCtrl pwebCtrl, Config pConfig)
				: this(pxmlCompWeb, pstrCommand, pxmlCommand, (IAdxSolution) null, pwebCtrl, pConfig)
		{
			// These lists are assigned after the chained constructor has already built the steps
			// and the progress file; none of those methods read the lists.
			_lstEntriesPublish = plstEntryPublish;
			_lstEntriesDel = plstEntryDel;
		}
		//=====================================================[public constructor]
		public WebConfigurator(XmlDocument pxmlCompWeb, string pstrCommand, XmlDocument pxmlCommand, WebCtrl pwebCtrl, Config pConfig)
				: this(pxmlCompWeb, pstrCommand, pxmlCommand, (IAdxSolution) null, pwebCtrl, pConfig)
		{
		}
		//=====================================================[public constructor]
		public WebConfigurator(XmlDocument pxmlCompWeb, string pstrCommand, XmlDocument pxmlCommand, IAdxSolution padxSol, WebCtrl pwebCtrl, Config pConfig)
		{
			//--------------------------------------------------------------------------[Config]
			_cfgConfig = pConfig;
			// Text lookup and trace are created first because createSteps needs the text labels.
			_txtHelper = RessourceHelper.getText(_cfgConfig);
			_traceHelper = new MonitoredMemoryTrace();

			//------------------------------------------------------------------[protected properties]
			_xmlCompWeb = pxmlCompWeb;
			_strCommand = pstrCommand;
			_xmlCommand = pxmlCommand;
			_webCtrl = pwebCtrl;
			_adxSolpublished = padxSol;
			// createSteps must run before createProgressFile, which sizes its loop from the step
			// arrays; no outside handler can be subscribed yet, so the first ProgressChanged
			// raised here reaches no external listener.
			createParameters();
			createSteps();
			createProgressFile();
		}
		//=====================================================[createProgressFile]
		public virtual void createProgressFile()
		{
			// The endtime element starts empty and is filled only at the end of launch; every
			// rebuild here resets it to empty.
			StringBuilder lstrBuf = new StringBuilder("<progress><header><endtime/></header>");

			int lnbStep = 0;
			// One step element per entry. For example, setconfig before launch yields three steps:
			// the first has task "setconfig" and status "wait", the other two hold label text with
			// status "wait".
			for (lnbStep = 0; lnbStep < _lstStepState.Length; lnbStep++)
			{
				lstrBuf.Append("<step>");
				lstrBuf.Append("<task>").Append(_lstStepText[lnbStep]).Append("</task>");
				lstrBuf.Append("<status>").Append(_lstStepState[lnbStep]).Append("</status>");
				lstrBuf.Append("</step>");
			}

			lstrBuf.Append("</progress>");

			XmlDocument lxmlRes = new XmlDocument();
			lxmlRes.LoadXml(lstrBuf.ToString());
			// The document is swapped rather than edited, so a caller that kept an earlier
			// XmlProgress reference keeps seeing the old states.
			_xmlProgress = lxmlRes;

			OnProgressChanged(EventArgs.Empty);
		}
		//=====================================================[createParameters]
		public virtual void createParameters()
		{
			// Builds name=value lines separated by CRLF, from the request data first and then from
			// the module settings. For example, a data child <user>adm</user> adds "user=adm\r\n";
			// a null document contributes nothing.
			StringBuilder lstrBuf = new StringBuilder();

			if (_xmlCommand != null)
			{
				// Takes every element directly under the request data; nested elements contribute
				// their full concatenated InnerText.
				XmlNodeList lnlParameters = _xmlCommand.SelectNodes("/x3webadmin/request/data/*");

				foreach (XmlNode lxnParam in lnlParameters)
				{
					lstrBuf.Append(lxnParam.LocalName).Append("=").Append(lxnParam.InnerText).Append("\r\n");
				}
			}

			if (_xmlCompWeb != null)
			{
				XmlNodeList lnlCompWeb = _xmlCompWeb.DocumentElement.SelectNodes("./module/*");

				foreach (XmlNode lxnParam in lnlCompWeb)
				{
					lstrBuf.Append(lxnParam.LocalName).Append("=").Append(lxnParam.InnerText).Append("\r\n");
				}
			}

			_strParameter = lstrBuf.ToString();
		}
		//=====================================================[createSteps]
		public virtual void createSteps()
		{
			// The first step label is the raw command name, followed by localized labels.
			// addx3world gives ["addx3world", lblStepMajPub]; setx3world and any other unlisted
			// command get only the one step.
			ArrayList llstSteps = new ArrayList();
			llstSteps.Add(_strCommand);

			if (_strCommand == "setconfig")
			{
				llstSteps.Add(_txtHelper.getText("lblStepWebAdxinstall"));
				llstSteps.Add(_txtHelper.getText("lblStepMajPubs"));
			}
			else if (_strCommand == "addx3world" || _strCommand == "delx3world")
			{
				llstSteps.Add(_txtHelper.getText("lblStepMajPub"));
			}
			else if (_strCommand == "resetcomponent")
			{
				llstSteps.Add(_txtHelper.getText("lblStepWebAdxinstall"));
			}
			else if (_strCommand == "poolsetdef")
			{
				// poolsetdef drops the command-name step. It has one step, or two when the request
				// nests a delete request, and launch indexes those steps as 0 and 1.
				llstSteps.Clear();

				// A nested /x3webadmin/x3webadmin element marks a pool-delete request; _xmlCommand
				// must be non-null for this command.
				XmlNode lxnDel = _xmlCommand.SelectSingleNode("/x3webadmin/x3webadmin");
				if (lxnDel != null) llstSteps.Add(_txtHelper.getText("lblStepDelPoolWss"));

				llstSteps.Add(_txtHelper.getText("lblStepSetPoolWss"));
			}

			// Text and state arrays are created together so they stay index-aligned; every state
			// starts as "wait".
			_lstStepText = (string[]) llstSteps.ToArray(typeof(string));
			_lstStepState = new string[llstSteps.Count];
			for (int i = 0; i < llstSteps.Count; i++)
			{
				_lstStepState[i] = "wait";
			}
		}


		//=====================================================[IAdxConfigurator Members]

		//-----------------------------------------------------[public event ProgressChanged]
		public event EventHandler ProgressChanged;

		//-----------------------------------------------------[OnProgressChanged]
		protected virtual void OnProgressChanged(EventArgs e)
		{
			// The null check avoids invoking an event that has no subscribers.
			if (this.ProgressChanged != null)
			{
				this.ProgressChanged(this, e);
			}
		}
		//-----------------------------------------------------[XmlProgress]
		public XmlDocument XmlProgress
		{
			get { return _xmlProgress; }
		}
		//-----------------------------------------------------[ConfiguratorParameters]
		public string ConfiguratorParameters
		{
			get { return _strParameter; }
		}
		//-----------------------------------------------------[ConfiguratorTrace]
		public IMonitoredTrace ConfiguratorTrace
		{
			get { return _traceHelper; }
		}
		//-----------------------------------------------------[LaunchConfigurator]
		public void LaunchConfigurator()
		{
			// Interface entry point; all the work is in the virtual launch so subclasses can
			// replace it.
			this.launch();
		}

		//-----------------------------------------------------[launch]
		public virtual void launch()
		{
			try
			{
				// Holds the last step result; branches test it for "ok" before starting the next
				// step.
				string lstrResult = "ok";

				//-----------------[DebugLog]
				_traceHelper.info("---------------------------------------------------------------------");
				// The start banner depends on the command; setx3world and poolsetdef fall back to
				// the generic web label.
				if (_strCommand == "setconfig")
				{
					_traceHelper.info(_txtHelper.getText("lblStartProgressWeb"));
				}
				else if (_strCommand == "addx3world" || _strCommand == "delx3world")
				{
					_traceHelper.info(_txtHelper.getText("lblStartMajPubWeb") );
				}
				else if (_strCommand == "resetcomponent")
				{
					_traceHelper.info(_txtHelper.getText("lblStartUnConfigWeb"));
				}
				else
				{
					_traceHelper.info(_txtHelper.getText("lblStartProgressWeb"));
				}
				
				_traceHelper.info("---------------------------------------------------------------------");
				_traceHelper.info(_txtHelper.getText("lblStartProgress") + " " + DateTime.Now.ToString());

				if (_strCommand == "setconfig")
				{
					//----------------------------------------------------------[setconfig]
					_nCurrentStep = 0;
					// Every step follows the same pattern: mark it "run", publish, run the step
					// method, store its return value as the state, then publish again.
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					// setconfig opens the shared admin connection, so the later requests in this
					// branch can use _adxAdmAdxInstall.
					lstrResult = setconfig();
					_lstStepState[_nCurrentStep] = lstrResult;
					createProgressFile();
					
					//----------------------------------------------------------[majdxinstall]
					if (lstrResult == "ok")
					{
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						lstrResult = majadxinstall();
						_lstStepState[_nCurrentStep] = lstrResult;
						createProgressFile();
					}

					//----------------------------------------------------------[majsolutionpubs]
					if (lstrResult == "ok")
					{
						_nCurrentStep = 2;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();

						//---------------[admin command]
						string lstrReply;
						// Fetches the current x3world list and writes the reply into _xmlCommand
						// through the out parameter, replacing the setconfig request.
						// majsolutionpubs finds no request solutions in that reply, so it falls
						// back to the reply path.
						lstrReply = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "getx3world"), out _xmlCommand);
						// Admin requests report success as the literal "OK", while connection
						// calls compare against AdxServeur.CST_RESPONSE_OK; the two checks are
						// kept separate.
						if (lstrReply != "OK")
						{
							_traceHelper.error(_txtHelper.getText("errLoadPubs") + "\r\n" + lstrReply);
							lstrResult = "ko";
						}
						else
						{
							lstrResult = majsolutionpubs();
						}
						
						_lstStepState[_nCurrentStep] = lstrResult;
						createProgressFile();
					}

				}
				else if (_strCommand == "resetcomponent")
				{
					//----------------------------------------------------------[resetcomponent]
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					lstrResult = resetcomponent();
					_lstStepState[_nCurrentStep] = lstrResult;
					createProgressFile();

					//----------------------------------------------------------[majdxinstall]
					if (lstrResult == "ok")
					{
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						lstrResult = majadxinstall();
						_lstStepState[_nCurrentStep] = lstrResult;
						createProgressFile();

					}
				}
				
				else if (_strCommand == "delx3world")
				{
					// delx3world checks that no WSS pool definition still refers to the target
					// solution before it removes the association.
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					
					XmlDocument lxmlSession = null;
					XmlDocument lxmlPoolDef = null;
					
					
					_traceHelper.info(_txtHelper.getText("msgWssPoolDefsVerif"));
				
					lstrResult = adxadminConnect(); // open ADX
					// If the connection fails, step 0 is marked "ko" and nothing else runs; the
					// error has already been traced by adxadminConnect.
					if (lstrResult != AdxServeur.CST_RESPONSE_OK) 
					{
						lstrResult = "ko";
						_lstStepState[_nCurrentStep] = lstrResult;
						createProgressFile();
					}
					else
					{
						// poolgetrepository returns the parameter dictionary that maps console
						// names to the element names used in pool entries.
						lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "poolgetrepository"), out lxmlSession);
						if (lstrResult == "OK")
						{
							lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "poolgetdef"), out lxmlPoolDef);
							if (lstrResult == "OK")
							{
								// The id attribute of the parameter mapped to solution.id is the
								// element name under which each pool entry stores its solution.
								XmlNode tmp_xmlNode = lxmlSession.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='solution.id']");
								string tmp_string_id = tmp_xmlNode.Attributes["id"].InnerText;
								// Builds a predicate from that name and the solution name. If the
								// mapping id is "X" and the solution is "SOL1", the path ends in
								// entries[X='SOL1']. A match means a pool still uses the solution.
								if (lxmlPoolDef.SelectSingleNode("/x3webadmin/reply/data/admreply/entries["+tmp_string_id+"='"+_adxSolpublished.Name+"']") == null) 
								{
									// demande de suppression de l'association (x3world/solution/composant/web), alors que x3world/solution/composant/wss n'existe pas !
									// on ne peut pas le supprimer via la methode majsolutionpubs, qui agit sur la solution. ici, il n'y a splus de solution
									lstrResult = setx3world();
									// setx3world sends the delete request; solutionpub then
									// removes the component from the solution file, because the
									// command is not addx3world.
									_lstStepState[_nCurrentStep] = lstrResult;
									createProgressFile();
									if (lstrResult == "ok")
									{
										_nCurrentStep = 1;
										_lstStepState[_nCurrentStep] = "run";
										createProgressFile();
										lstrResult = solutionpub();
										_lstStepState[_nCurrentStep] = lstrResult;
										createProgressFile();
									}
								}
								else
								{
									// l'association à suppimer existe encore, il faut d'abord supprimer le pool
									_traceHelper.error(_txtHelper.getText("errWssPoolInSolVerif"));
									lstrResult = "ko";
									_lstStepState[_nCurrentStep] = lstrResult;
									createProgressFile();
								}
							}
							else
							{
								// error while getPoolDef
								_traceHelper.error(_txtHelper.getText("errWssPoolDefsVerif") + "\r\n" + lstrResult);
								lstrResult = "ko";
								_lstStepState[_nCurrentStep] = lstrResult;
								createProgressFile();
							}
						}
						else
						{
							// error while getPoolRepository
							_traceHelper.error(_txtHelper.getText("errWssPoolDicVerif") + "\r\n" + lstrResult);
							lstrResult = "ko";
							_lstStepState[_nCurrentStep] = lstrResult;
							createProgressFile();
						}
					}
					
				}
				
				
				else if (_strCommand == "setx3world" || _strCommand == "addx3world")
				{
					//----------------------------------------------------------[setx3world]
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					lstrResult = setx3world();
					_lstStepState[_nCurrentStep] = lstrResult;
					createProgressFile();
					
					
					//----------------------------------------------------------[majsolutionpub]
					if (_strCommand != "setx3world" && lstrResult == "ok")
					{
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						lstrResult = solutionpub();
						_lstStepState[_nCurrentStep] = lstrResult;
						createProgressFile();
					}
				}
				
				else if (_strCommand == "poolsetdef")
				{
				  // When there is no nested delete request, lstrResult is still "ok" from its
				  // initial value, so poolsetdef runs as step 0.
				  _nCurrentStep = 0;
                                        //----------------------------------------------------------[pooldeldef]
			          XmlNode lxnDel = _xmlCommand.SelectSingleNode("/x3webadmin/x3webadmin");
			          if (lxnDel != null) 
			          {
			    			// TRAITEMENT PREALABLE DECONNEXION DES WSS
	
			    			XmlDocument lxd = _xmlCommand;
			    			_xmlCommand = new XmlDocument();
			    			_xmlCommand.LoadXml(lxd.SelectSingleNode("/x3webadmin/x3webadmin").OuterXml);
				
                                        _lstStepState[_nCurrentStep] = "run";
                                        createProgressFile();
					lstrResult = pooldeldef();
                                        _lstStepState[_nCurrentStep] = lstrResult;
					createProgressFile();
					// After the delete step, the set step uses index 1, which matches the two
					// labels createSteps produced.
					_nCurrentStep += 1;
			    	
			    			
					// Restores the full request and detaches the nested delete element, so
					// poolsetdef sends only the set part.
					_xmlCommand = lxd;
					_xmlCommand.SelectSingleNode("/x3webadmin").RemoveChild(lxd.SelectSingleNode("/x3webadmin/x3webadmin") );
			          }
					
					//----------------------------------------------------------[poolsetdef]
					if (lstrResult == "ok")
					{
            			_lstStepState[_nCurrentStep] = "run";
            			createProgressFile();
        				lstrResult = poolsetdef();
            			_lstStepState[_nCurrentStep] = lstrResult;
        				createProgressFile();
        				_nCurrentStep += 1;
					}
				}
				
				// Normal-path cleanup; the catch block repeats it for the failure path.
				if (_adxAdmAdxInstall != null) _adxAdmAdxInstall.close();
				if (_adxAdmSolution != null) _adxAdmSolution.close();

				_traceHelper.info(_txtHelper.getText("lblEndProgress")
										 + " " + DateTime.Now.ToString());

                _traceHelper.info("---------------------------------------------------------------------");
				if (_strCommand == "setconfig")
				{
					_traceHelper.info(_txtHelper.getText("lblEndProgressWeb"));
				}
				else if (_strCommand == "addx3world" || _strCommand == "delx3world")
				{
					_traceHelper.info(_txtHelper.getText("lblEndMajPubWeb") );
				}
				else if (_strCommand == "resetcomponent")
				{
					_traceHelper.info(_txtHelper.getText("lblEndUnConfigWeb"));
				}
				else
				{
					_traceHelper.info(_txtHelper.getText("lblEndProgressWeb"));
				}
				_traceHelper.info("---------------------------------------------------------------------");

				// The end time is stamped after the last createProgressFile, since every rebuild
				// would clear it; the event is raised again so listeners see the stamp.
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);
			}
			catch (Exception e)
			{
				if (_adxAdmAdxInstall != null) _adxAdmAdxInstall.close();
				if (_adxAdmSolution != null) _adxAdmSolution.close();
				_lstStepState[_nCurrentStep] = "ko";
				createProgressFile();

				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();
				OnProgressChanged(EventArgs.Empty);

				_traceHelper.fatal("configuration aborted");
				_traceHelper.fatal(e.Message);
				// The stack trace is written only when the global debug flag is on; the message is
				// always traced.
				if (Config.GDEBUG)
				{
					_traceHelper.fatal(e.StackTrace);
				}
			}
		}

		//-----------------------------------------------------[adxadminConnect]
		private string adxadminConnect()
		{
			// Lazily opens the shared admin connection and returns its connect result. The field
			// is assigned before connect, so once it exists, whether or not connect succeeded,
			// later calls take the else branch and return CST_RESPONSE_OK without reconnecting.
			string lstrResult = "";

			if (_adxAdmAdxInstall == null)
			{
				// The host comes from the module setting component.web.servername and is resolved
				// through ServeurProvider, which also supplies the port and credentials.
				Serveur lsrvAdxInstall = ServeurProvider.getServeur(_xmlCompWeb.DocumentElement.SelectSingleNode("./module/component.web.servername").InnerText, _cfgConfig);
				_adxAdmAdxInstall = new AdxAdmin(lsrvAdxInstall.getHostName(), lsrvAdxInstall.getPort(), lsrvAdxInstall.getUser(), lsrvAdxInstall.getPwd(), _cfgConfig);
	
				lstrResult = _adxAdmAdxInstall.connect();   

				if (lstrResult != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin"));
					_traceHelper.error(lstrResult);
				}

				return lstrResult;
			}
			else
			{
				return AdxServeur.CST_RESPONSE_OK;
			}
		}

		//-----------------------------------------------------[pooldeldef]
		public string pooldeldef()
		{
			//----------------[open connection]
			string lstrResult = adxadminConnect();
    		// Removes pool definitions. With a null or empty delete list, it returns "ok" without
    		// sending anything.
    		if (lstrResult != AdxServeur.CST_RESPONSE_OK) return "ko";
    		
    		if (_lstEntriesDel != null && _lstEntriesDel.Count > 0)
    		{
    		    // TRAITEMENT PREALABLE DECONNEXION DES WSS
    		    //-------------------------[Probleme de déconnexion des WSS]
                if (!majPoolSupv(_lstEntriesDel, "pooldeldef") ) return "ko";
    		
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgBeginPoolDelDef"));
    	
    			//------------------[admin command]
    			XmlDocument lxdReply = null;
    			lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out lxdReply);
    			if (lstrResult != "OK")
    			{
    				_traceHelper.error(_txtHelper.getText("errPoolDelDef"));
    				_traceHelper.error(lstrResult);
    				return "ko";
    			}
    	
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgEndPoolDelDef"));
    		}

			return "ok";
		}
		
		
    //-----------------------------------------------------[majPoolSupv]
    public bool majPoolSupv(ArrayList plstEntries, string pstrMode)
    {
        // Updates pool supervision on each entry's application server and returns false at the
        // first failure. Entries already handled stay updated.
        string lstrResult;
        
			// ON TRAITE TOUT SAUF V14 et WSS V15r4
			string lstrWebVersion = _xmlCompWeb.DocumentElement.SelectSingleNode("./module/component.web.version").InnerText;

			// Web versions beginning with V14, 14, V15, 15 or V5 are skipped, and so is an empty
			// or null list; those cases return true at the end. For example, "V15R4" starts with
			// "V15" and is skipped.
			if (!lstrWebVersion.StartsWith("V14")
    			&& !lstrWebVersion.StartsWith("14")
    			&& !lstrWebVersion.StartsWith("V15")
    			&& !lstrWebVersion.StartsWith("15")
    			&& !lstrWebVersion.StartsWith("V5")
    			&& plstEntries != null
    			&& plstEntries.Count > 0
    		)
    		{
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgBeginSupPool"));
    			
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgRecupPub"));

    			//------------------[liste des wss et mode de connexion]
			    XmlDocument lxdReplyPubs = null;
			    XmlDocument lxdReplySolReply = null;
			    XmlDocument lxdWssRepository = null;
			    XmlDocument lxdWebRespository = null;
			    XmlDocument lxdConfig = null;
			    
			    // Four admin requests run in order: x3world list, WSS pool repository, web
			    // repository and web config. Each runs only if the previous one returned "OK"; the
			    // msgWebDict line is traced either way.
			    lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "getx3world"), out lxdReplyPubs);
                if (lstrResult == "OK")
                {
        			//------------------[Info]
        			_traceHelper.info(_txtHelper.getText("msgLoadRepositoryWSSPool"));

                    lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "poolgetrepository"), out lxdWssRepository);
                }
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgWebDict"));
                if (lstrResult == "OK")
                {
                    lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "getrepository"), out lxdWebRespository);
                }
                if (lstrResult == "OK")
                {
                    lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "getconfig"), out lxdConfig);
                }
                if (lstrResult == "OK")
                {
				    bool lblnRes = true;

    		        foreach (XmlNode lxnEntry in plstEntries )
    		        {
			            string lstrFolder;
			            string lstrHost;
                        string lstrPort;
			            string lstrLogFolder;
			            string lstrUser = "";
			            string lstrPassword = "";
			            string lstrPoolName;
			            string lstrSrvInfo;
						string lstrIdSol;
						string lstrVersSolSup;
						

    		            // Each entry field is read in two hops: find the repository param with the
    		            // given consolemapping, take its id, then read the entry child with that
    		            // name. If the id is "A", the value is the text of the entry's ./A.
    		            lstrIdSol = lxnEntry.SelectSingleNode("./"+lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='solution.id']").Attributes["id"].InnerText).InnerText;
						lstrFolder = lxnEntry.SelectSingleNode("./"+lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='sol.folder']").Attributes["id"].InnerText).InnerText;
						lstrHost = lxnEntry.SelectSingleNode("./"+lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='sol.srv.hostname']").Attributes["id"].InnerText).InnerText;
						// The default applies when the solution element has no versolsup
						// attribute; because it starts with "14v.", such entries fail the version
						// test below and are skipped.
						lstrVersSolSup = "14v.001";
						if (lxdReplyPubs.SelectSingleNode("/x3webadmin/reply/data/solutions/solution[@id='"+lstrIdSol+"']").Attributes["versolsup"]!=null)
						{
							lstrVersSolSup = lxdReplyPubs.SelectSingleNode("/x3webadmin/reply/data/solutions/solution[@id='"+lstrIdSol+"']").Attributes["versolsup"].InnerText;
						}

    		            // A folder written as "server@folder" carries its own server. For example,
    		            // "app1@X3" gives server "app1" and folder "X3"; without "@", the entry's
    		            // host is used.
    		            if (lstrFolder.Contains("@"))
				        {
						    string[] lstrInfos = lstrFolder.Split('@');
						    lstrSrvInfo = lstrInfos[0];
						    lstrFolder = lstrInfos[1];
				        }
				        else
				        {
				            lstrSrvInfo = lstrHost;
				        }
				        
				        CAdxSolutionList llstSolutions = ModulesCommons.ModuleCtrl.getSolutionListDelegate();
				        
				        
				        // on ne met pas à jour le pool d'une solution
				        // sur un autre serveur que le serveur home !
				        if (!lstrVersSolSup.StartsWith("14v.") 
				          && !lstrVersSolSup.StartsWith("15v.000") 
				          && !lstrVersSolSup.StartsWith("15v.001") 
				          && !lstrVersSolSup.StartsWith("15v.002") 
				          && !lstrVersSolSup.StartsWith("15v.003") 
				          && !lstrVersSolSup.StartsWith("15v.004") 
				          && llstSolutions.Contains(lstrIdSol) 
				          && Serveur.getFullHostName( ((IAdxSolution)llstSolutions[lstrIdSol]).Server, _cfgConfig) == Serveur.getFullHostName( lstrSrvInfo, _cfgConfig)
				            )
				        {
					        lstrPort = lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='sol.srv.port']").Attributes["id"].InnerText).InnerText;
    			            lstrLogFolder = lxnEntry.SelectSingleNode("./"+lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='sol.folder.lang']").Attributes["id"].InnerText).InnerText;
    			            lstrUser = lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='pool.username']").Attributes["id"].InnerText).InnerText;
    			            // The password is the only optional field and becomes empty when its
    			            // node is missing; the other lookups throw on a missing node, which
    			            // ends the run in the catch block of launch.
    			            lstrPassword = (lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='pool.password']").Attributes["id"].InnerText) != null) ?
    			                lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='pool.password']").Attributes["id"].InnerText).InnerText : "";
    			            // -------------------[open ADX via AppliFileServ]
    						Serveur lserSrv =ServeurProvider.getServeur(lstrSrvInfo, _cfgConfig);
    						// The server's port is replaced with the entry's sol.srv.port value
    						// before the client connects.
    						lserSrv.setPort(lstrPort);
    						AdxClient lacCli = new AdxClient(lstrFolder, lstrUser, lstrPassword, lstrLogFolder, lserSrv, _cfgConfig);

    						lstrResult = lacCli.connect();
    						if (lstrResult != AdxServeur.CST_RESPONSE_OK)
    						{
    							_traceHelper.error(
    							        _txtHelper.getText("errConnectEchec") 
    							        + "\r\n" 
    							        + lstrIdSol + " - " 
    							        + lstrFolder 
    							        + "@" + lserSrv.getHostName() 
    							        + "/" 
    							        + lserSrv.getUser() 
    							        + " - " 
    							        + lstrUser 
    							        + " - " 
    							        + lstrLogFolder +" " 
    							        + "\r\n" 
    							        + lstrResult);
    							lblnRes = false;
    							// A failed connection stops the loop, and the method returns
    							// false.
    							break;
    						}
    						
    						lstrPoolName = lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='pool.alias']").Attributes["id"].InnerText).InnerText;
    						
				            //----------------[admin command]
    						string lstrSrvDemo = lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='pool.lib']").Attributes["id"].InnerText).InnerText;
    						
    						string lstrPoolMin = lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='pool.initsize']").Attributes["id"].InnerText).InnerText;
    						
    						string lstrPoolMax = lxnEntry.SelectSingleNode("./" + lxdWssRepository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='pool.maxsize']").Attributes["id"].InnerText).InnerText;
    						
    						string lstrAppliWeb = _xmlCompWeb.DocumentElement.Attributes["name"].InnerText;
    						
    						string lstrHostGestionUser;
    						string lstrHostPublicGestionUser;
    						string lstrPortGestionUser;
    						string lstrPortPublicGestionUser;

    						// If the web repository has no Apache port mapping, the
    						// user-management host and port come from the solution's http element
    						// in the x3world reply. Otherwise they come from the web config, found
    						// by mapped element name at any depth.
    						if (lxdWebRespository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='all.apache.apacheport']") == null)
    						{
    							lstrHostGestionUser = lxdReplyPubs.SelectSingleNode( "/x3webadmin/reply/data/solutions/solution[@id='" + lstrIdSol + "']/http" ).Attributes["hostname"].InnerText;
    							lstrHostPublicGestionUser = lxdReplyPubs.SelectSingleNode( "/x3webadmin/reply/data/solutions/solution[@id='" + lstrIdSol + "']/http" ).Attributes["hostnamepublic"].InnerText;
    						
    	                        lstrPortGestionUser = lxdReplyPubs.SelectSingleNode( "/x3webadmin/reply/data/solutions/solution[@id='" + lstrIdSol + "']/http" ).Attributes["portnum"].InnerText;
    							lstrPortPublicGestionUser = lxdReplyPubs.SelectSingleNode( "/x3webadmin/reply/data/solutions/solution[@id='" + lstrIdSol + "']/http" ).Attributes["portpublicof"].InnerText;
    						}
    						else
    						{
    							lstrHostGestionUser = lxdConfig.SelectSingleNode("//"+lxdWebRespository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='all.apache.apachehost']" ).Attributes["id"].InnerText).InnerText;
    							lstrHostPublicGestionUser = lxdConfig.SelectSingleNode("//"+lxdWebRespository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='all.apache.apachepublichost']" ).Attributes["id"].InnerText).InnerText;

                                lstrPortGestionUser = lxdConfig.SelectSingleNode("//"+lxdWebRespository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='all.apache.apacheport']" ).Attributes["id"].InnerText).InnerText;
    							lstrPortPublicGestionUser = lxdConfig.SelectSingleNode("//"+lxdWebRespository.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='all.apache.apachepublicport']" ).Attributes["id"].InnerText).InnerText;
    						}
	                        ArrayList llstParams = new ArrayList();

	                        ArrayList reply = null;
                            string lstrRemoteFunction;
	                        
	                        if (pstrMode == "poolsetdef")
	                        {
						      // The define call takes 14 arguments in this fixed order. Ports and
						      // pool sizes are sent as integers, and a value that does not parse
						      // becomes 0; for example, "abc" is sent as 0.
						      lstrRemoteFunction = "ADEFPOOLWS:POOLWS";
						      llstParams.Add(lstrPoolName);
						      llstParams.Add(lstrSrvDemo);
						      llstParams.Add(lstrIdSol);
						      llstParams.Add(lstrFolder);
						      llstParams.Add(lstrAppliWeb);
						      llstParams.Add(lstrHostGestionUser);
						      llstParams.Add(lstrHostPublicGestionUser);
						      try { llstParams.Add(int.Parse(lstrPortPublicGestionUser)); } catch (Exception) { llstParams.Add(0);}
						      try { llstParams.Add(int.Parse(lstrPortGestionUser)); } catch (Exception) { llstParams.Add(0);}
						      try { llstParams.Add(int.Parse(lstrPoolMin)); } catch (Exception) { llstParams.Add(0); }
						      try { llstParams.Add(int.Parse(lstrPoolMax)); } catch (Exception) { llstParams.Add(0); }
						      llstParams.Add(lstrUser);
						      llstParams.Add(lstrPassword);
						      llstParams.Add(lstrLogFolder);
	                        }
	                        else
	                        {
					          // The remove call takes six arguments; the last two are always an
					          // empty string and 0.
					          lstrRemoteFunction = "ADEFPOOLWS:SUPPOOLWS";
						      llstParams.Add(lstrIdSol);
						      llstParams.Add(lstrFolder);
						      llstParams.Add(lstrAppliWeb);
						      llstParams.Add(lstrPoolName);
						      llstParams.Add("");
						      llstParams.Add(0);
	                        }

						    lstrResult = lacCli.sendCallRemote(lstrRemoteFunction, llstParams, out reply);
						    // The client is closed right after the call, before its result is
						    // checked.
						    lacCli.close();
						    if (lstrResult != AdxServeur.CST_RESPONSE_OK)
						    {
							    _traceHelper.error(
							            _txtHelper.getText("errMajSupvWss")
							                + "\r\n" 
							                + lstrIdSol + " - " 
							                + lstrFolder + "@" 
							                + lserSrv.getHostName() + "/" 
							                + lserSrv.getUser() + " - " 
							                + lstrUser + " - " 
							                + lstrLogFolder + " " 
							                + "\r\n" 
							                + lstrResult);
							    lblnRes = false;
							    break;
						    }
						    // In remove mode, the call also needs reply[5] to equal "2"; otherwise
						    // reply[4] is traced as the error text and the loop stops.
						    if (pstrMode != "poolsetdef" && ((string) reply[5]) != "2")
						    {
							    _traceHelper.error(
							            _txtHelper.getText("errMajSupvWss")
							                + "\r\n" 
							                + lstrIdSol + " - " 
							                + lstrFolder + "@" 
							                + lserSrv.getHostName() + "/" 
							                + lserSrv.getUser() + " - " 
							                + lstrPoolName + " - " 
							                + lstrAppliWeb + " " 
							                + "\r\n");
							    _traceHelper.error((string)reply[4]);
							    lblnRes = false;
							    break;
						    }
				        }
    		        }

    		        return lblnRes;
    		    }
    		    else
    		    {
    		        // error while getPubs || getPoolRepository || getRepository || getConfig
    		        _traceHelper.error(_txtHelper.getText("errMajSupvWss"));
    		        _traceHelper.error(lstrResult);
    		        return false;
    		    }
    		    
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgEndSupPool"));
    		}
    		
    		// Reached only when the version or list test skipped all processing.
    		return true;
    }


		//-----------------------------------------------------[poolsetdef]
		public string poolsetdef()
		{
			//----------------[open ADX]
			string lstrResult = adxadminConnect();
    		if (lstrResult != AdxServeur.CST_RESPONSE_OK) return "ko";

			
    		// With a null or empty publish list, it returns "ok" without sending the request.
    		if (_lstEntriesPublish != null && _lstEntriesPublish.Count > 0)
    		{
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgBeginPoolSetDef"));
    	
    			//------------------[admin command]
    			XmlDocument lxdReply = null;
    			// Unlike pooldeldef, the admin request goes first and the supervision update
    			// follows, so a supervision failure leaves the sent definitions in place.
    			lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out lxdReply);
    			if (lstrResult != "OK")
    			{
    				_traceHelper.error(_txtHelper.getText("errPoolSetDef"));
    				_traceHelper.error(lstrResult);
    				return "ko";
    			}
    			
    			if (!majPoolSupv(_lstEntriesPublish, "poolsetdef") ) return "ko";
    	
    			//------------------[Info]
    			_traceHelper.info(_txtHelper.getText("msgEndPoolSetDef"));
    		}
    		
			return "ok";
		}

		//-----------------------------------------------------[setconfig]
		public string setconfig()
		{
			//----------------[open ADX]
			string lstrResult = adxadminConnect();
    		if (lstrResult != AdxServeur.CST_RESPONSE_OK) return "ko";

			
			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgBeginSetConfig"));
	
			//------------------[admin command]
			XmlDocument lxdReply = null;
			// Sends the command document unchanged; only the "OK" status is checked, and the reply
			// is not read.
			lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out lxdReply);
			if (lstrResult != "OK")
			{
				_traceHelper.error(_txtHelper.getText("errSetConfig"));
				_traceHelper.error(lstrResult);
				return "ko";
			}
	
			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgEndSetConfig"));
			
			return "ok";
		}

		//-----------------------------------------------------[setx3world]
		public string setx3world()
		{
			//----------------[open ADX]
			string lstrResult = adxadminConnect();
    		if (lstrResult != AdxServeur.CST_RESPONSE_OK) return "ko";
			
			
			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgBeginAdxSol"));
    	
			//------------------[admin command]
			XmlDocument lxdReply = null;
			// Same request flow as setconfig, with its own messages; both setx3world and
			// addx3world use it, and so does delx3world after its pool check.
			lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out lxdReply);
			if (lstrResult != "OK")
			{
				_traceHelper.error(_txtHelper.getText("errAdxSol"));
				_traceHelper.error(lstrResult);
				return "ko"; ;
			}
	
			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgEndAdxSol"));
			
			return "ok";
		}

		//-----------------------------------------------------[resetcomponent]
		public string resetcomponent()
		{
			//----------------[open ADX]
			string lstrResult = adxadminConnect();
    		if (lstrResult != AdxServeur.CST_RESPONSE_OK) return "ko";

			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgBeginResetComponent"));
	
			//------------------[admin command]
			XmlDocument lxdReply = null;
			// Sends the reset request unchanged and reports "ko" on any status other than "OK".
			lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _xmlCommand, out lxdReply);
			if (lstrResult != "OK")
			{
				_traceHelper.error(_txtHelper.getText("errSetConfig"));
				_traceHelper.error(lstrResult);
				return "ko";
			}
	
			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgEndResetComponent"));
			
			return "ok";
		}

		//-----------------------------------------------------[majadxinstall]
		public string majadxinstall()
		{
			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgBeginAdxInsUpdate"));
	
			//----------------[open ADX]
			string lstrResult = adxadminConnect();
    		if (lstrResult != AdxServeur.CST_RESPONSE_OK) return "ko";

			//----------------[getDico]
			CAdxInstall lobjInstall = null;
			// Loads the install dictionary from the admin server, changes one component in it and
			// writes it back with setAdxInstall.
			lstrResult = _adxAdmAdxInstall.getAdxInstall(out lobjInstall);
			if (lstrResult != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errCanGetAdxInstall"));
				_traceHelper.error(lstrResult);
				return "ko";
			}

			IAdxComponent lopaAdxInstallComp = null;
			string lstrCompName = _xmlCompWeb.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText;
			// The component is matched by module name and family WEB; the loop does not stop
			// early, so if several match, the last one is used.
			foreach (IAdxComponent lopaTemp in lobjInstall.Components)
			{
				if (lopaTemp.Name == lstrCompName && lopaTemp.Family == "WEB")
				{
					lopaAdxInstallComp = lopaTemp;
				}
			}
			if (lopaAdxInstallComp == null)
			{
				_traceHelper.error(_txtHelper.getText("errCompNotFoundAdxInstall"));
				_traceHelper.error(lstrResult);
				return "ko";
			}
			
			//-----------------[update]
			if (_strCommand == "setconfig")
			{
				lopaAdxInstallComp.dictionnarySet("component.web.installstatus", "active");
			}
			else
			{
				lopaAdxInstallComp.dictionnarySet("component.web.installstatus", "idle");
			}
			// Set and add are chosen by key presence, so the port is written whether or not the
			// key already exists.
			if (lopaAdxInstallComp.dictionnaryContainsKey("web.adxadmin.port") )
			{
				lopaAdxInstallComp.dictionnarySet("web.adxadmin.port", _adxAdmAdxInstall.getPort());
			}
			else
			{
				lopaAdxInstallComp.dictionnaryAdd("web.adxadmin.port", _adxAdmAdxInstall.getPort());
			}

			string lstrHttpPort = "";
			XmlDocument lxdRepositoryTableDico = null;
			XmlDocument lxdConfigTableDico = null;

			
			// A repository embedded in the component XML under ./getrepository is used instead of
			// asking the server, and the status is forced to "OK".
			if (_xmlCompWeb.DocumentElement.SelectSingleNode("./getrepository") != null)
			{
				lxdRepositoryTableDico = new XmlDocument();
				lxdRepositoryTableDico.AppendChild(lxdRepositoryTableDico.ImportNode(
                 _xmlCompWeb.DocumentElement.SelectSingleNode("./getrepository/x3webadmin"), true));
				lstrResult = "OK";

			}else{
				lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "getrepository"	), out lxdRepositoryTableDico);
			}

          if (lstrResult != "OK")
			{
				// These failures throw instead of returning "ko"; the catch block in launch marks
				// the step "ko".
				throw new ApplicationException(_txtHelper.getText("errCommandLaunch") + "(getrepository)" + "\r\n" + lstrResult);
			}
			// The HTTP port is looked up only when the repository maps all.apache.apacheport;
			// otherwise an empty string is stored.
			if (lxdRepositoryTableDico.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='all.apache.apacheport']") != null)
			{
				lstrResult = _webCtrl.AdxAdminRequest(_xmlCompWeb, _adxAdmAdxInstall.AdxSadfsqCli, _webCtrl.getXmlRequest(_xmlCompWeb, "getconfig"), out lxdConfigTableDico);
				if (lstrResult != "OK")
				{
					throw new ApplicationException(_txtHelper.getText("errCommandLaunch") + "(getconfig)" + "\r\n" + lstrResult);
				}
				
				lstrHttpPort = lxdConfigTableDico.SelectSingleNode("//" + lxdRepositoryTableDico.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='all.apache.apacheport']" ).Attributes["id"].InnerText).InnerText;
			}

			if (lopaAdxInstallComp.dictionnaryContainsKey("web.http.port") )
			{
				lopaAdxInstallComp.dictionnarySet("web.http.port", lstrHttpPort);
			}
			else
			{
				lopaAdxInstallComp.dictionnaryAdd("web.http.port", lstrHttpPort);
			}

			// The component XML is rebuilt from the updated component, and its module child is
			// refreshed. Later steps, such as majsolutionpubs in the setconfig path, then read the
			// new values from ./module.
			_xmlCompWeb = lopaAdxInstallComp.toXml();
			if (_xmlCompWeb.DocumentElement.SelectSingleNode("./module") != null)
			{
				_xmlCompWeb.DocumentElement.RemoveChild(_xmlCompWeb.DocumentElement.SelectSingleNode("./module"));
			}
			
			XmlNode lxnModule= _xmlCompWeb.ImportNode(((IAdxComponent) lopaAdxInstallComp).toXml().DocumentElement, true);
			_xmlCompWeb.DocumentElement.AppendChild(lxnModule);

			lstrResult = _adxAdmAdxInstall.setAdxInstall(lobjInstall);
			if (lstrResult != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errPutAdxInstall"));
				_traceHelper.error(lstrResult);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndAdxInsUpdate"));
			return "ok";
		}

		//-----------------------------------------------------[majsolutionpubs]
		public string majsolutionpubs()
		{
			// Returns "ok" only if every solution was updated; any solution that fails is skipped
			// and the result becomes "warn".
			string lstrResult = "ok";
			
			//----------------[open ADX]
			string lstrResponse = adxadminConnect();
    		if (lstrResponse != AdxServeur.CST_RESPONSE_OK) return "ko";

			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgBeginMajSolsPub"));

			//------------------[list of solutions]
			XmlNodeList lnlSolutions = _xmlCommand.SelectNodes("/x3webadmin/request/data/solutions/solution");
			// An empty request list falls back to the reply layout, which is the shape of the
			// getx3world reply that launch places in _xmlCommand.
			if (lnlSolutions.Count == 0)
			{
				lnlSolutions = _xmlCommand.SelectNodes("/x3webadmin/reply/data/solutions/solution");
			}
			
			foreach (XmlNode lxnSolution in lnlSolutions )
			{
				string lstrIdSolution = lxnSolution.Attributes["id"].InnerText;
				
				//------------------[Info]
				_traceHelper.info(_txtHelper.getText("msgMajSolsPub") + " - " + lstrIdSolution);

				// The server is taken from the connection flagged applisrv='yes'; if none exists,
				// the lookup throws and launch aborts.
				string lstrHostName = lxnSolution.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText;
				Serveur lserServeur = ServeurProvider.getServeur(lstrHostName, _cfgConfig);
				
				try 
				{
					// The field is overwritten for each solution, so each iteration closes its own
					// connection before moving on.
					_adxAdmSolution = new AdxAdmin(lserServeur.getHostName(), lserServeur.getPort(), lserServeur.getUser(), lserServeur.getPwd(), _cfgConfig);
				}
				catch (Exception e) 
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + lserServeur.getHostName() + ")" );
					_traceHelper.error(e.Message);
					lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
					continue;
				}
				lstrResponse = _adxAdmSolution.connect();
				if (lstrResponse != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmSolution.close();
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + lserServeur.getHostName() + ")" );
					_traceHelper.error(lstrResponse);
					lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
					continue;
				}

				//---------------------------------------------------------[find solution]
				
				CAdxSolutionList lobjSolutionList = null;
				lstrResponse = _adxAdmSolution.getListSolution(out  lobjSolutionList);
				if (lstrResponse != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmSolution.close();
					_traceHelper.error(_txtHelper.getText("errCanGetListSolution") + " - (" + lserServeur.getHostName() + ")");
					_traceHelper.error(lstrResponse);
					lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
					continue;
				}

				IAdxSolution lopaSolution = null;
				// Matches by solution name; if several match, the last one is used.
				foreach (IAdxSolution lopaTemp in lobjSolutionList.Values)
				{
					if (lopaTemp.Name == lstrIdSolution)
					{
						lopaSolution = lopaTemp;
					}
				}
				if (lopaSolution == null)
				{
					_adxAdmSolution.close();
					_traceHelper.error(_txtHelper.getText("errCantVerifySolutionList") + " - (" + lstrIdSolution + ")");
					lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
					continue;
				}

				//---------------------------------------------------------[get solution.xml]
				string lstrSolFile = lopaSolution.ConfigPath;
				// The path separator follows the platform that the admin server reports.
				if (_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
				{
					lstrSolFile += ConfigCST.CST_UNIX_SEP + "solution.xml";
				}
				else
				{
					lstrSolFile += ConfigCST.CST_WIN32_SEP + "solution.xml";
				}

				//------------------[Info]
				_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + lopaSolution.Name + ")");
				byte[] lbytFile = null;
				lstrResponse = _adxAdmSolution.AdxSadfsqCli.getFile(lstrSolFile, out lbytFile);
				if (lstrResponse != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
					_traceHelper.error(lstrResponse);
					_adxAdmSolution.close();
					lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
					continue;
				}

				XmlDocument lxdSolXml = new XmlDocument();
				try
				{
					// Parses the downloaded solution.xml bytes; bad XML skips this solution with
					// "warn" and does not stop the loop.
					lxdSolXml.Load(new MemoryStream(lbytFile));
				}
				catch (Exception e)
				{
					_traceHelper.error(_txtHelper.getText("errInvalidXml"));
					_traceHelper.error(e.Message);
					_adxAdmSolution.close();
					lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
					continue;
				}

				//------------------------------------------------------[fill [CAdxSolutionList/CAdxSolution]]

				CAdxSolution lobjLocalSol = new CAdxSolution(_cfgConfig);
				lobjLocalSol.fromXml(lxdSolXml);
				
				CAdxSolution lobjSubSol = new CAdxSolution(_cfgConfig);
				lobjSubSol.fromXml(lxdSolXml);

				CAdxComponent lobjSubComp = new CAdxComponent(_cfgConfig);
				XmlDocument lxdDocument = new XmlDocument();
				lxdDocument.LoadXml(_xmlCompWeb.DocumentElement.SelectSingleNode("./module").OuterXml);
				lobjSubComp.fromXml(lxdDocument);

				string lstrxmlComp = _xmlCompWeb.OuterXml;

				IAdxComponent lobjLocalComp = null;
				foreach (IAdxComponent lobjTemp in lobjLocalSol.Components )
				{
					// A component is the same one only if name, type and family match and both
					// server names resolve to the same full host name.
					if (lobjTemp.Name == lobjSubComp.Name && lobjTemp.Type == lobjSubComp.Type 
						&& lobjTemp.Family == lobjSubComp.Family && 
						Serveur.getFullHostName(lobjTemp.ServerName, _cfgConfig) == Serveur.getFullHostName(lobjSubComp.ServerName, _cfgConfig))
					{
						lobjLocalComp = lobjTemp;
						break;
					}
				}

				XmlDocument lxdDocumentUpd = new XmlDocument();
				lxdDocumentUpd.LoadXml(_xmlCompWeb.DocumentElement.SelectSingleNode("./module").OuterXml);
				
				// A component missing from the solution is added from the module XML, with a
				// warning; an existing one is overwritten from the same XML.
				if (lobjLocalComp == null)
				{
					_traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
					_adxAdmSolution.close();
					lobjLocalComp = new CAdxComponent(_cfgConfig);
					lobjLocalComp.fromXml(lxdDocumentUpd);
					lobjLocalSol.Components.Add(lobjLocalComp);
				}
				else
				{
					lobjLocalComp.fromXml(lxdDocumentUpd);
				}

				// Saving goes through the controller, which writes the solution in both XML and
				// JSON forms.
				lstrResponse = _webCtrl.SaveSolutionXmlAndJson(lobjLocalSol, _cfgConfig);
				if (lstrResponse != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + lstrResponse );
					_adxAdmSolution.close();
					lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
					continue;
				}
				
				_adxAdmSolution.close();

			}

			_traceHelper.info(_txtHelper.getText("msgEndMajSolsPub"));

			return lstrResult;
		}

		//-----------------------------------------------------[solutionpub]
		public string solutionpub()
		{
			// Publishes to the single target solution; every failure after the shared connection
			// returns "warn" at once, and only a failed shared connection returns "ko".
			string lstrResult = "ok";
			
			//----------------[open ADX]
			string lstrResponse = adxadminConnect();
    		if (lstrResponse != AdxServeur.CST_RESPONSE_OK) return "ko";

			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgBeginMajSolPub"));

			string lstrIdSolution = _adxSolpublished.Name;
			
			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgMajSolPub") + " - " + lstrIdSolution);

			string lstrHostName = _adxSolpublished.Server;
			Serveur lserServeur = ServeurProvider.getServeur(lstrHostName, _cfgConfig);
			
			try 
			{
				_adxAdmSolution = new AdxAdmin(lserServeur.getHostName(), lserServeur.getPort(), lserServeur.getUser(), lserServeur.getPwd(), _cfgConfig);
			}
			catch (Exception e) 
			{
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + lserServeur.getHostName() + ")" );
				_traceHelper.error(e.Message);
				lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
				return lstrResult;
			}
			lstrResponse = _adxAdmSolution.connect();
			if (lstrResponse != AdxServeur.CST_RESPONSE_OK)
			{
				_adxAdmSolution.close();

				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + lserServeur.getHostName() + ")" );
				_traceHelper.error(lstrResponse);
				lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
				return lstrResult;
			}

			//---------------------------------------------------------[find solution]
			IAdxSolution lopaSolution = _adxSolpublished;

			//---------------------------------------------------------[get solution.xml]
			string lstrSolFile = lopaSolution.ConfigPath;
			if (_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
			{
				lstrSolFile += ConfigCST.CST_UNIX_SEP + "solution.xml";
			}
			else
			{
				lstrSolFile += ConfigCST.CST_WIN32_SEP + "solution.xml";
			}

			//------------------[Info]
			_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + lopaSolution.Name + ")");
			byte[] lbytFile = null;
			lstrResponse = _adxAdmSolution.AdxSadfsqCli.getFile(lstrSolFile, out lbytFile);
			if (lstrResponse != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
				_traceHelper.error(lstrResponse);
				_adxAdmSolution.close();
				lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
				return lstrResult;
			}

			XmlDocument lxdSolXml = new XmlDocument();
			try
			{
				lxdSolXml.Load(new MemoryStream(lbytFile));
			}
			catch (Exception e)
			{
				_traceHelper.error(_txtHelper.getText("errInvalidXml"));
				_traceHelper.error(e.Message);
				_adxAdmSolution.close();
				lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
				return lstrResult;
			}

			//------------------------------------------------------[fill [CAdxSolutionList/CAdxSolution]]

			CAdxSolution lobjLocalSol = new CAdxSolution(_cfgConfig);
			lobjLocalSol.fromXml(lxdSolXml);
			
			CAdxSolution lobjSubSol = new CAdxSolution(_cfgConfig);
			lobjSubSol.fromXml(lxdSolXml);

			CAdxComponent lobjSubComp = new CAdxComponent(_cfgConfig);
			XmlDocument lxdDocument = new XmlDocument();
			lxdDocument.LoadXml(_xmlCompWeb.DocumentElement.SelectSingleNode("./module").OuterXml);
			lobjSubComp.fromXml(lxdDocument);

			string lstrxmlComp = _xmlCompWeb.OuterXml;

			IAdxComponent lobjLocalComp = null;
			foreach (IAdxComponent lobjTemp in lobjLocalSol.Components )
			{
				if (lobjTemp.Name == lobjSubComp.Name && lobjTemp.Type == lobjSubComp.Type 
					&& lobjTemp.Family == lobjSubComp.Family 
					&& 
					Serveur.getFullHostName(lobjTemp.ServerName, _cfgConfig) == Serveur.getFullHostName(lobjSubComp.ServerName, _cfgConfig)
				)
				{
					lobjLocalComp = lobjTemp;
					break;
				}
			}

			XmlDocument lxdDocumentUpd = new XmlDocument();
			lxdDocumentUpd.LoadXml(_xmlCompWeb.DocumentElement.SelectSingleNode("./module").OuterXml);
			
			// addx3world adds the component or refreshes it from the module XML. For any other
			// command, an existing component is removed, and a missing one only produces a
			// warning; the solution is saved in every case.
			if (lobjLocalComp == null)
			{
				if (_strCommand == "addx3world")
				{
    				lobjLocalComp = new CAdxComponent(_cfgConfig);
    				lobjLocalComp.fromXml(lxdDocumentUpd);
    				lobjLocalSol.Components.Add(lobjLocalComp);
				}
				else
				{
					_traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
				}
			}
			else
			{
				if (_strCommand == "addx3world")
				{
					lobjLocalComp.fromXml(lxdDocumentUpd);
				}else{
					lobjLocalSol.Components.Remove(lobjLocalComp);
				}
			}


			// The save runs even when nothing changed, for example when a delete finds no
			// component.
			lstrResponse = _webCtrl.SaveSolutionXmlAndJson(lobjLocalSol, _cfgConfig);
			if (lstrResponse != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + lstrResponse );
				_adxAdmSolution.close();
				lstrResult = "warn"; // il peut avoir plusieurs serveurs pour les installs multiserv
				return lstrResult;
			}
			
			_adxAdmSolution.close();
			_traceHelper.info(_txtHelper.getText("msgEndMajSolPub"));

			return lstrResult;
		}

	}


}
