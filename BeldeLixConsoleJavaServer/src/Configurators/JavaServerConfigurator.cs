/*
 * Runs one administration command ("setconfig", "resetcomponent", "addx3world", "delx3world" or
 * "setx3world") against a Java server component, step by step, and reports its state through a
 * progress XML document. The constructor builds the parameter text, the step labels with their
 * states, and the first progress document. launch picks the step sequence from the command string
 * and marks each step "run" before calling its step method. It then stores the result ("ok", "ko"
 * or "warn") and rebuilds the progress document, which raises ProgressChanged each time. The step
 * methods share _adxAdmAdxInstall, which adxadminConnect opens lazily and reuses, and
 * _xmlCompJavaServer, whose "module" element majadxinstall replaces and later steps read back.
 * During "setconfig", _xmlCommand is overwritten with the server's solution list before
 * majsolutionpubs reads it.
 */
using System;
using System.Text;
using System.Xml;
using System.Collections;

using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources;
using BeldeLix.Console.AdxComponents;
using System.IO;
using BeldeLix.Console.Configuration;


namespace BeldeLix.Console.JavaServer.Configurators{
	internal class JavaServerConfigurator : IAdxConfigurator 
    {
		protected Config      _cfgConfig;        
        protected MonitoredMemoryTrace _traceHelper;
		protected IText		  _txtHelper;

		/// <summary>
		/// Component description whose root element holds a "module" child. Its child elements feed
		/// the parameter text and the server name, and majadxinstall replaces it with the
		/// component's updated XML.
		/// </summary>
		protected XmlDocument _xmlCompJavaServer;
		
		protected JavaServerCtrl _javaserverCtrl ;

		/// <summary>
		/// Selects both the step labels and the sequence launch runs. Any other value yields a
		/// single step that launch never runs, so it stays "wait".
		/// </summary>
		protected string _strCommand;
		/// <summary>
		/// Request document sent to the server. During "setconfig" it is replaced by the reply to
		/// "getx3world", which is why majsolutionpubs also looks under the reply path.
		/// </summary>
		protected XmlDocument _xmlCommand;
		/// <summary>
		/// Solution used by solutionpub for "addx3world" and "delx3world".
		/// </summary>
		protected IAdxSolution _adxSolpublished;
		
		// Connexion SOCKET vers le SERVEUR Adxsadfsqproserv
		protected AdxAdmin    _adxAdmSolution = null;
		/// <summary>
		/// Opened at most once by adxadminConnect and shared by every step. _adxAdmSolution above
		/// is reassigned for each solution touched, and both are closed at the end of launch.
		/// </summary>
		protected AdxAdmin    _adxAdmAdxInstall = null;

		protected XmlDocument _xmlProgress;

		protected String      _strParameter;
			
		/// <summary>
		/// Parallel to _lstStepText and of the same length. Each entry is "wait", "run", "ok", "ko"
		/// or "warn".
		/// </summary>
		protected string[]    _lstStepState;
		protected string[]    _lstStepText;
		/// <summary>
		/// Index of the running step. The catch block in launch marks this entry "ko", and it is 0
		/// if nothing has started yet.
		/// </summary>
		protected int         _nCurrentStep;

        /// <summary>
        /// The order of these calls matters: createParameters reads both XML inputs, createSteps
        /// needs _strCommand and _txtHelper, and createProgressFile needs the two step arrays.
        /// Handlers can only be attached after construction, so outside callers miss the first
        /// ProgressChanged.
        /// </summary>
        public JavaServerConfigurator(XmlDocument pxmlCompJavaServer, string pstrCommand, XmlDocument pxmlCommand, IAdxSolution padxSol, JavaServerCtrl pJavaServerCtrl, Config pConfig)
        {
            _cfgConfig = pConfig;
            
            _txtHelper = RessourceHelper.getText(_cfgConfig);
            _traceHelper = new MonitoredMemoryTrace();
			
			_xmlCompJavaServer = pxmlCompJavaServer;			
			
			_strCommand		= pstrCommand;
			_xmlCommand		= pxmlCommand;
            _javaserverCtrl = pJavaServerCtrl;
			_adxSolpublished= padxSol;

            createParameters();
			createSteps();	
			createProgressFile();
		}


		/// <summary>
		/// Rebuilds the whole document from the step arrays on every call. For "resetcomponent" it
		/// yields two step elements: the first has task "resetcomponent" and status "wait", and the
		/// second has the localized label. Each rebuild empties endtime, so launch fills it only
		/// after its last rebuild.
		/// </summary>
		public virtual void createProgressFile()
		{
			StringBuilder sbProgress = new StringBuilder("<progress><header><endtime/></header>");
			for (int i = 0; i < _lstStepState.Length; i++)
			{
				sbProgress.Append("<step>");
					sbProgress.Append("<task>").Append(_lstStepText[i]).Append("</task>");
					sbProgress.Append("<status>").Append(_lstStepState[i]).Append("</status>");
				sbProgress.Append("</step>");	
			}
			sbProgress.Append("</progress>");

			XmlDocument xmlProgress = new XmlDocument();
			xmlProgress.LoadXml(sbProgress.ToString());

			_xmlProgress = xmlProgress;

			// Every state change goes through here, so this is the single point where listeners
			// are told about progress.
			OnProgressChanged(System.EventArgs.Empty);
		}

		/// <summary>
		/// Produces one "name=value" line per child element, joined with CRLF: request data
		/// children first, then module children. For example, &lt;port&gt;1234&lt;/port&gt; gives
		/// "port=1234\r\n". If both documents are null, the result is an empty string.
		/// </summary>
		public virtual void createParameters()
		{
			StringBuilder sb = new StringBuilder();
			if (_xmlCommand != null)
			{
				XmlNodeList xList = _xmlCommand.SelectNodes("/x3webadmin/request/data/*");
				foreach(XmlNode node in xList)
				{
					sb.Append(node.LocalName).Append("=").Append(node.InnerText).Append("\r\n");
				}
			}
			if (_xmlCompJavaServer != null)
			{
				// Assumes the component document has a root element; only the direct children of
				// "module" are read.
				XmlNodeList xList = _xmlCompJavaServer.DocumentElement.SelectNodes("./module/*");
				foreach(XmlNode node in xList)
				{
					sb.Append(node.LocalName).Append("=").Append(node.InnerText).Append("\r\n");
				}
			}
			_strParameter = sb.ToString();
		}

		/// <summary>
		/// The first label is always the command name itself, and localized labels follow. The step
		/// counts are 3 for "setconfig", 2 for "addx3world", "delx3world" and "resetcomponent", and
		/// 1 otherwise. These must match the highest _nCurrentStep that launch uses for each
		/// command.
		/// </summary>
		public virtual void createSteps()
		{
			ArrayList alist = new ArrayList();
			alist.Add(_strCommand);

			if (_strCommand == "setconfig")
			{
				alist.Add(_txtHelper.getText("lblStepJavaServerAdxinstall"));
				alist.Add(_txtHelper.getText("lblStepMajPubs"));
			}
			if (_strCommand == "addx3world" || _strCommand == "delx3world") 
			{
				alist.Add(_txtHelper.getText("lblStepMajPub"));
			}
			if (_strCommand == "resetcomponent")
			{
				alist.Add(_txtHelper.getText("lblStepJavaServerAdxinstall"));
			}
			
			_lstStepText = (string[])alist.ToArray(typeof(string));

			// All steps start as "wait"; any step skipped after a failure keeps this state.
			_lstStepState = new string[alist.Count];
			for (int i = 0; i < alist.Count; i++)
			{
				_lstStepState[i] = "wait";
			}
		}
			
		#region Evenement ProgressChanged
			
		public event System.EventHandler ProgressChanged;

		/// <summary>
		/// The null check skips raising the event when no handler is attached.
		/// </summary>
		protected virtual void OnProgressChanged(System.EventArgs e)
		{
			if (ProgressChanged != null)
				ProgressChanged(this, e);
		}
		#endregion

		public XmlDocument XmlProgress 
		{ 
			get{ return _xmlProgress; }
		}

		public String ConfiguratorParameters 
		{ 
			get{ return _strParameter; }
		}

		public IMonitoredTrace ConfiguratorTrace { get { return _traceHelper; } }

		public void LaunchConfigurator()
		{
			// Public entry point from the configurator interface; all the work happens in launch.
			launch();
		}

		/// <summary>
		/// Each block below only advances to its next step when the previous one returned "ok". A
		/// "ko" or "warn" leaves the remaining steps at "wait". The command comparisons are not
		/// exclusive in form, but each command string matches exactly one block.
		/// </summary>
		public virtual	void launch()
		{
			try
			{
				// The step methods return lower-case "ok", "ko" or "warn", while the controller's
				// request results are compared with upper-case "OK".
				string strFlagRetour = "ok";
				_traceHelper.info("---------------------------------------------------------------------");
				if (_strCommand == "setconfig")
				{
					_traceHelper.info(_txtHelper.getText("lblStartProgressJavaServer"));
				}
				else if (_strCommand == "addx3world" || _strCommand == "delx3world")
				{
					_traceHelper.info(_txtHelper.getText("lblStartMajPubJavaServer"));
				}
				else if (_strCommand == "resetcomponent")
				{
					_traceHelper.info(_txtHelper.getText("lblStartUnConfigJavaServer"));
				}
				else
				{
					_traceHelper.info(_txtHelper.getText("lblStartProgressJavaServer"));
				}
				_traceHelper.info("---------------------------------------------------------------------");
				_traceHelper.info(_txtHelper.getText("lblStartProgress") + " " + DateTime.Now.ToString());
				
				string strRetour;
				if (_strCommand == "setconfig")
				{
					// 1  - Parametrage configuration JavaServer
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					strFlagRetour = setconfig();
					_lstStepState[_nCurrentStep] = strFlagRetour;
					createProgressFile();
					if (strFlagRetour == "ok")
					{
						// 2  - Mise a jour de adxinstall
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strFlagRetour = majadxinstall();
						_lstStepState[_nCurrentStep] = strFlagRetour;
						createProgressFile();
					}
					if (strFlagRetour == "ok")
					{
						// 3  - Mise a jour des solutions publiees sur le serveur
						_nCurrentStep = 2;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						// This point is reached only after setconfig succeeded, and that required
						// adxadminConnect to succeed, so _adxAdmAdxInstall is set. The reply lands
						// in _xmlCommand, replacing the original request.
						strRetour = _javaserverCtrl.AdxAdminRequest(_xmlCompJavaServer, _adxAdmAdxInstall.AdxSadfsqCli, _javaserverCtrl.getXmlRequest(_xmlCompJavaServer, "getx3world"), out _xmlCommand);
						if (strRetour == "OK")
						{
							strFlagRetour = majsolutionpubs();
						}
						else
						{
							_traceHelper.error(_txtHelper.getText("errLoadPubs") + "\r\n" + strRetour);
							// A failed solution-list request counts as "ko" for this step, unlike
							// the per-solution problems inside majsolutionpubs, which give "warn".
							strFlagRetour = "ko";
						}
						_lstStepState[_nCurrentStep] = strFlagRetour;
						createProgressFile();
					}		
				}

				if (_strCommand == "resetcomponent")
				{
					// 1  - Reinitialisation du composant JavaServer
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					// resetcomponent sends the request unchanged. majadxinstall then takes its
					// non-"setconfig" branch, which marks the component idle and clears its port.
					strFlagRetour = resetcomponent();
					_lstStepState[_nCurrentStep] = strFlagRetour;
					createProgressFile();
					if (strFlagRetour == "ok")
					{
						// 2  - Mise a jour de adxinstall
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strFlagRetour = majadxinstall();
						_lstStepState[_nCurrentStep] = strFlagRetour;
						createProgressFile();
					}		
				}

				if (_strCommand == "delx3world")
				{
					// 1 - Recuperer la liste des solutions publiees du composant -> set
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					// For deletion the same request-sending method as for adding runs first. The
					// component is then removed from the published solution file in solutionpub.
					strFlagRetour = setx3world();
					_lstStepState[_nCurrentStep] = strFlagRetour;
					createProgressFile();
					if (strFlagRetour == "ok")
					{
						// 2 - Mise a jour de la solution sur le serveur
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strFlagRetour = solutionpub();
						_lstStepState[_nCurrentStep] = strFlagRetour;
						createProgressFile();
					}
				}
				
				if (_strCommand == "setx3world" || _strCommand == "addx3world")
				{
					// 1 - Recuperer la liste des solutions publiees du composant -> set
					_nCurrentStep = 0;
					_lstStepState[_nCurrentStep] = "run";
					createProgressFile();
					strFlagRetour = setx3world();
					_lstStepState[_nCurrentStep] = strFlagRetour;
					createProgressFile();
					// "setx3world" has a single step and stops after sending the request.
					if ((_strCommand != "setx3world") && strFlagRetour == "ok")
					{
						// 2 - Mise a jour de la solution sur le serveur
						_nCurrentStep = 1;
						_lstStepState[_nCurrentStep] = "run";
						createProgressFile();
						strFlagRetour = solutionpub();
						_lstStepState[_nCurrentStep] = strFlagRetour;
						createProgressFile();
					}
				}
				

				// Both connections are closed here on the normal path and again in the catch
				// block, because either may have been opened by a step.
				if (_adxAdmAdxInstall != null)
				{
					_adxAdmAdxInstall.close();
				}
				if (_adxAdmSolution != null)
				{
					_adxAdmSolution.close();
				}
				_traceHelper.info(_txtHelper.getText("lblEndProgress") + " " + DateTime.Now.ToString());
				_traceHelper.info("---------------------------------------------------------------------");
				if (_strCommand == "setconfig")
				{
					_traceHelper.info(_txtHelper.getText("lblEndProgressJavaServer"));
				}
				else if (_strCommand == "addx3world" || _strCommand == "delx3world")
				{
					_traceHelper.info(_txtHelper.getText("lblEndMajPubJavaServer"));
				}
				else if (_strCommand == "resetcomponent")
				{
					_traceHelper.info(_txtHelper.getText("lblEndUnConfigJavaServer"));
				}
				else
				{
					_traceHelper.info(_txtHelper.getText("lblEndProgressJavaServer"));
				}
				_traceHelper.info("---------------------------------------------------------------------");
				// Set after the last createProgressFile, since each rebuild would empty endtime
				// again.
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();
				OnProgressChanged(System.EventArgs.Empty);	
				
				
			}
			catch (Exception e)
			{
				// Any exception from a step, such as a missing XML node dereferenced in a step
				// method, ends up here. The remaining steps are abandoned.
				if (_adxAdmAdxInstall != null)
				{
					_adxAdmAdxInstall.close();
				}
				if (_adxAdmSolution != null)
				{
					_adxAdmSolution.close();
				}
				// Only the step that was running is marked "ko"; earlier steps keep their results
				// and later ones stay "wait".
				_lstStepState[_nCurrentStep] = "ko";
				createProgressFile();
				
				// Termine
				_xmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = DateTime.Now.ToShortTimeString();
				OnProgressChanged(System.EventArgs.Empty);
				
				_traceHelper.fatal("configuration aborted");
				_traceHelper.fatal( e.Message);
				// The stack trace is written only when the global debug flag is on; the message is
				// always traced.
				if (Config.GDEBUG)
				{
					_traceHelper.fatal(e.StackTrace);
				}
			}
		}

		/// <summary>
		/// Resolves the server named in the module's "component.serverjava.servername" child and
		/// opens the shared admin connection. The connection is opened at most once per
		/// configurator; later calls return CST_RESPONSE_OK and reuse it.
		/// </summary>
		private string adxadminConnect()
		{
			string strRetour = "";
			if (_adxAdmAdxInstall == null)
			{
				Serveur svr = ServeurProvider.getServeur(_xmlCompJavaServer.DocumentElement.SelectSingleNode("./module/component.serverjava.servername").InnerText, _cfgConfig );
				_adxAdmAdxInstall = new AdxAdmin(svr.getHostName(), svr.getPort(), svr.getUser(), svr.getPwd(), _cfgConfig );
				strRetour = _adxAdmAdxInstall.connect();
				if (strRetour != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin"));
					_traceHelper.error( strRetour);
				}
				return strRetour;
			}
			else
			{
				return AdxServeur.CST_RESPONSE_OK;
			}
		}

		/// <summary>
		/// Sends the original request document to the server through the controller. Any reply
		/// other than "OK" is traced and turned into "ko".
		/// </summary>
		public string setconfig()
		{
			string strRetour = adxadminConnect();
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko"; 
			}
			_traceHelper.info(_txtHelper.getText("msgBeginSetConfig"));
			XmlDocument xmlRetour = null;
			strRetour = 
				_javaserverCtrl.AdxAdminRequest(_xmlCompJavaServer
											  , _adxAdmAdxInstall.AdxSadfsqCli
											  , _xmlCommand
											  , out xmlRetour);
			if (strRetour != "OK")
			{
				_traceHelper.error(_txtHelper.getText("errSetConfig"));
				_traceHelper.error( strRetour );
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndSetConfig"));
			return "ok";
		}
		
		/// <summary>
		/// Same request flow as setconfig with different messages. It serves "setx3world",
		/// "addx3world" and "delx3world" as their first step.
		/// </summary>
		public string setx3world()
		{
			string strRetour = adxadminConnect();
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko"; 
			}
			_traceHelper.info(_txtHelper.getText("msgBeginAdxSol"));
			XmlDocument xmlRetour = null;
			strRetour = 
				_javaserverCtrl.AdxAdminRequest(_xmlCompJavaServer
											  , _adxAdmAdxInstall.AdxSadfsqCli
											  , _xmlCommand
											  , out xmlRetour);
			if (strRetour != "OK")
			{
				_traceHelper.error(_txtHelper.getText("errAdxSol"));
				_traceHelper.error( strRetour);
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndAdxSol"));
			return "ok";
		}

		/// <summary>
		/// Same request flow again for "resetcomponent"; on failure it reuses the setconfig error
		/// text.
		/// </summary>
		public string resetcomponent()
		{
			string strRetour = adxadminConnect();
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko"; 
			}
			_traceHelper.info(_txtHelper.getText("msgBeginResetComponent"));
			XmlDocument xmlRetour = null;
			strRetour = 
				_javaserverCtrl.AdxAdminRequest(_xmlCompJavaServer
											  , _adxAdmAdxInstall.AdxSadfsqCli
											  , _xmlCommand
											  , out xmlRetour);
			if (strRetour != "OK")
			{
				_traceHelper.error(_txtHelper.getText("errSetConfig"));
				_traceHelper.error( strRetour );
				return "ko";
			}

			_traceHelper.info(_txtHelper.getText("msgEndResetComponent"));
			return "ok";
		}

		/// <summary>
		/// Updates the component's entry in the installation description on the admin server and
		/// mirrors it into _xmlCompJavaServer. The "getrepository" reply is a parameter dictionary
		/// that maps console keys to request element names. These are used to copy the port values
		/// from the request.
		/// </summary>
		public string majadxinstall()
		{
			_traceHelper.info(_txtHelper.getText("msgBeginAdxInsUpdate"));
			string strRetour = adxadminConnect();
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko"; 
			}
			XmlDocument xmlRetour = null;


			strRetour = 
				_javaserverCtrl.AdxAdminRequest(_xmlCompJavaServer
											  , _adxAdmAdxInstall.AdxSadfsqCli
											  , _javaserverCtrl.getXmlRequest(_xmlCompJavaServer, "getrepository")
											  , out   xmlRetour);
			if (strRetour != "OK")
			{
				_traceHelper.error(_txtHelper.getText("errLoadDict"));
				_traceHelper.error( strRetour );
				return "ko";
			}
			
			CAdxInstall adxInst = null;
			// Loads the server's installation description; the component entry is edited in this
			// object and written back at the end.
			strRetour = _adxAdmAdxInstall.getAdxInstall(out adxInst);
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errCanGetAdxInstall"));
				_traceHelper.error( strRetour );
				return "ko";
			}
			IAdxComponent adxComp = null;
			// The component is matched by the module's "name" attribute and the family
			// "SERVERJAVA". The loop has no break, so if several entries match, the last one wins.
			string strTmp = _xmlCompJavaServer.DocumentElement.SelectSingleNode("./module").Attributes["name"].InnerText; 
			foreach(IAdxComponent comp in adxInst.Components)
			{
				if (comp.Name == strTmp && comp.Family == "SERVERJAVA")
				{
					adxComp = comp;
				}
			}
			if (adxComp == null )
			{
				_traceHelper.error(_txtHelper.getText("errCompNotFoundAdxInstall"));
				_traceHelper.error( strRetour );
				return "ko";
			}
			if (_strCommand == "setconfig")
			{
				// Only "setconfig" activates the component. "resetcomponent" takes the else branch
				// below.
				adxComp.dictionnarySet("component.serverjava.installstatus", "active");

                // The "adxd.port" mapping is required. Suppose its param has id "p1": the value is
                // read from /x3webadmin/request/data/p1. If that element is missing from the
                // request, InnerText throws, and launch records "ko".
                XmlNode xnode = xmlRetour.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='adxd.port']");
				if (xnode == null)
				{
					_traceHelper.error(_txtHelper.getText("errNotValidDict") + "adxd.port");
					return "ko";
				}
				XmlNode xinput = _xmlCommand.SelectSingleNode("/x3webadmin/request/data/" + xnode.Attributes["id"].InnerText);
				if (adxComp.dictionnaryContainsKey("all.host.port"))
				{
					adxComp.dictionnarySet("all.host.port"   , xinput.InnerText);
				}
				else
				{
					adxComp.dictionnaryAdd("all.host.port", xinput.InnerText);
				}

				// The HTTP port mapping is optional; without it, "all.host.httpport" is left
				// untouched.
				xnode = xmlRetour.SelectSingleNode("/x3webadmin/reply/data/params/param[consolemapping='http.port']");
				if (xnode != null)
				{
					xinput = _xmlCommand.SelectSingleNode("/x3webadmin/request/data/" + xnode.Attributes["id"].InnerText);
					if (adxComp.dictionnaryContainsKey("all.host.httpport"))
					{
						adxComp.dictionnarySet("all.host.httpport", xinput.InnerText);
					}
					else
					{
						adxComp.dictionnaryAdd("all.host.httpport", xinput.InnerText);
					}
				}

			}
			else
			{
				// On reset the component is marked idle and its port cleared. The key is added
				// empty if it did not exist yet.
				adxComp.dictionnarySet("component.serverjava.installstatus", "idle");
				if (adxComp.dictionnaryContainsKey("all.host.port"))
				{
					adxComp.dictionnarySet("all.host.port", "");
				}
				else
				{
					adxComp.dictionnaryAdd("all.host.port", "");
				}
			}
			
			// maj _xmlCompJavaServer
			XmlDocument xmlModule = adxComp.toXml();
			// The old "module" is replaced by the component's current XML. This lets
			// majsolutionpubs and solutionpub copy the updated component into solution files. The
			// replacement happens before setAdxInstall, so it remains even if that write fails.
			if (_xmlCompJavaServer.DocumentElement.SelectSingleNode("./module") != null)
			{
				_xmlCompJavaServer.DocumentElement.RemoveChild(_xmlCompJavaServer.DocumentElement.SelectSingleNode("./module"));

			}
			XmlNode node = _xmlCompJavaServer.ImportNode(xmlModule.DocumentElement, true);
			_xmlCompJavaServer.DocumentElement.AppendChild(node);
			
			strRetour = _adxAdmAdxInstall.setAdxInstall(adxInst);
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errPutAdxInstall"));
				_traceHelper.error( strRetour );
				return "ko";
			}
			_traceHelper.info(_txtHelper.getText("msgEndAdxInsUpdate"));
			return "ok";
		}

		/// <summary>
		/// Copies the updated component into every solution listed in _xmlCommand. Each solution's
		/// file is fetched over its own connection and saved back through the controller. A problem
		/// with one solution sets "warn" and moves on to the next. The result is "ok" if every
		/// solution succeeded, "warn" otherwise, and "ko" only if the shared connection fails.
		/// </summary>
		public string majsolutionpubs()
		{
			string retour = "ok";
			string strRetour = adxadminConnect();
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko"; 
			}

			_traceHelper.info(_txtHelper.getText("msgBeginMajSolsPub"));
			XmlNodeList xList = _xmlCommand.SelectNodes("/x3webadmin/request/data/solutions/solution");
			// Under "setconfig", _xmlCommand holds the "getx3world" reply, so the solutions are
			// under reply rather than request.
			if (xList.Count == 0)
			{
				xList = _xmlCommand.SelectNodes("/x3webadmin/reply/data/solutions/solution");
			}
			foreach(XmlNode node in xList)
			{
				string  strNameSol = "";
				// The "name" attribute is preferred and "id" is the fallback; the host is chosen
				// the same way, from "servername" first and then the application-server
				// connection.
				if (node.Attributes["name"] != null)
				{
					strNameSol = node.Attributes["name"].InnerText;
				}
				else
				{
					strNameSol = node.Attributes["id"].InnerText;
				}
				_traceHelper.info(_txtHelper.getText("msgMajSolsPub") + " - " + strNameSol);

				string strHostAppli = null;
				if (node.SelectSingleNode("./servername") != null)
				{
					strHostAppli = node.SelectSingleNode("./servername").InnerText;
				}
				else
				{
					strHostAppli = node.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText;
				}
				Serveur svr = ServeurProvider.getServeur(strHostAppli, _cfgConfig );
				try
				{
					// A new connection object replaces the previous one each iteration; every path
					// below closes it before continuing.
					_adxAdmSolution  = new AdxAdmin(svr.getHostName(), svr.getPort(), svr.getUser(), svr.getPwd(), _cfgConfig);
				}
				catch (Exception e)
				{
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + svr.getHostName() + ")" );
					_traceHelper.error( e.Message);
					retour = "warn";
					continue;
				}
					
				strRetour = _adxAdmSolution.connect();
				if (strRetour != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmSolution.close();
					_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + svr.getHostName() + ")" );
					_traceHelper.error(strRetour);
					retour = "warn";
					continue;
				}

				CAdxSolutionList lstAdxSolution = null;
				strRetour = _adxAdmSolution.getListSolution(out lstAdxSolution);
				if (strRetour != AdxServeur.CST_RESPONSE_OK)
				{
					_adxAdmSolution.close();
					_traceHelper.error(_txtHelper.getText("errCanGetListSolution") + " - (" + svr.getHostName() + ")" );
					_traceHelper.error(strRetour);
					retour = "warn";
					continue;	
				}
				
				IAdxSolution adxSol = null;
				// No break here, so if several solutions share the name, the last match is used.
				foreach(IAdxSolution solItem in lstAdxSolution.Values)
				{
					if (solItem.Name == strNameSol)
					{
						adxSol = solItem;
					}
				}
				if (adxSol == null)
				{
					_adxAdmSolution.close();
					_traceHelper.error(_txtHelper.getText("errCantVerifySolutionList") + " - (" + strNameSol + ")" );
					retour = "warn";
					continue;	
				}
				
				// The file path is the solution's config directory plus "solution.xml", joined
				// with the separator of the remote server's platform.
				string strPath = adxSol.ConfigPath;
				if (_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
				{
					strPath += ConfigCST.CST_UNIX_SEP + "solution.xml";
				}
				else
				{
					strPath += ConfigCST.CST_WIN32_SEP + "solution.xml";
				}

				// 3 - modifier solution (+ sauvegarde)
				
				_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + adxSol.Name + ")"); 
				byte[] arrContent = null;
				strRetour = _adxAdmSolution.AdxSadfsqCli.getFile(strPath, out arrContent);
				if (strRetour != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
					_traceHelper.error( strRetour);
					_adxAdmSolution.close();
					retour = "warn";
					continue;	
				}
				XmlDocument xmlAdSol = new XmlDocument();
				// Clearing the resolver stops XmlDocument from fetching external DTDs or entities
				// while the downloaded file is parsed.
				xmlAdSol.XmlResolver = null;
				try
				{
					xmlAdSol.Load(new System.IO.MemoryStream(arrContent));
				}
				catch(Exception e)
				{
					_traceHelper.error(_txtHelper.getText("errInvalidXml"));
					_traceHelper.error( e.Message);
					_adxAdmSolution.close();
					retour = "warn";
					continue;	
				}
				
				CAdxSolution adxSolSvr = new CAdxSolution(_cfgConfig);
				adxSolSvr.fromXml(xmlAdSol);
				CAdxSolution adxSol2 = new CAdxSolution(_cfgConfig);
				adxSol2.fromXml(xmlAdSol);
				
				CAdxComponent adxComp = new CAdxComponent(_cfgConfig);
				XmlDocument xml = new XmlDocument();
				xml.LoadXml(_xmlCompJavaServer.DocumentElement.SelectSingleNode("./module").OuterXml);
				adxComp.fromXml(xml);
				IAdxComponent adxCompModify = null;
				foreach(IAdxComponent c in adxSolSvr.Components)
				{
					// A component is identified by name, type and family, with both server names
					// passed through Serveur.getFullHostName before the comparison.
					if (c.Name == adxComp.Name && c.Type == adxComp.Type && c.Family == adxComp.Family && Serveur.getFullHostName(c.ServerName, _cfgConfig) == Serveur.getFullHostName(adxComp.ServerName, _cfgConfig))
					{
						adxCompModify = c;
						break;
					}
				}

				//remplacement du component modifie
				XmlDocument xmlComposantSave = new XmlDocument();
				xmlComposantSave.LoadXml(_xmlCompJavaServer.DocumentElement.SelectSingleNode("./module").OuterXml);

				// A solution that lacks the component gets a copy of the module appended. An
				// existing one is overwritten in place from the same XML.
				if (adxCompModify == null)
				{
					_traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
					_adxAdmSolution.close();
					adxCompModify = new CAdxComponent(_cfgConfig);
					adxCompModify.fromXml(xmlComposantSave);
					adxSolSvr.Components.Add(adxCompModify);
				}
				else
				{
					adxCompModify.fromXml(xmlComposantSave);
				}
				
				// Sauvegarde
				strRetour = _javaserverCtrl.SaveSolutionXmlAndJson(adxSolSvr, _cfgConfig);

				if (strRetour != AdxServeur.CST_RESPONSE_OK)
				{
					_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + strRetour);
					_adxAdmSolution.close();
					retour = "warn";
					continue;	
				}
				_adxAdmSolution.close();
			}
			_traceHelper.info(_txtHelper.getText("msgEndMajSolsPub"));
			return retour;
		}		
		/// <summary>
		/// Applies "addx3world" or "delx3world" to the single solution in _adxSolpublished. The
		/// solution file is fetched from that solution's server, the component is added,
		/// overwritten or removed, and the file is saved through the controller. Failures after the
		/// shared connection is open return "warn" immediately, and only the shared connection
		/// failing gives "ko".
		/// </summary>
		public string solutionpub()
		{
			string retour = "ok";
			string strRetour = adxadminConnect();
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				return "ko"; 
			}

			_traceHelper.info(_txtHelper.getText("msgBeginMajSolPub"));

			string  strNameSol =  _adxSolpublished.Name;
			
			_traceHelper.info(_txtHelper.getText("msgMajSolPub") + " - " + strNameSol);

			string strHostAppli = _adxSolpublished.Server;
			Serveur svr = ServeurProvider.getServeur(strHostAppli, _cfgConfig );
			try
			{
				_adxAdmSolution  = new AdxAdmin(svr.getHostName(), svr.getPort(), svr.getUser(), svr.getPwd(), _cfgConfig);
			}
			catch (Exception e)
			{
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + svr.getHostName() + ")" );
				_traceHelper.error( e.Message);
				retour = "warn";
				return retour;
			}

			strRetour = _adxAdmSolution.connect();
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				_adxAdmSolution.close();
				_traceHelper.error(_txtHelper.getText("errConnectAdxAdmin") + " - (" + svr.getHostName() + ")" );
				_traceHelper.error(strRetour);
				retour = "warn";
				return retour;
			}


			IAdxSolution adxSol = _adxSolpublished;
			string strPath = adxSol.ConfigPath;
			if (_adxAdmSolution.PlateForm == ConfigCST.CST_UNIX)
			{
				strPath += ConfigCST.CST_UNIX_SEP + "solution.xml";
			}
			else
			{
				strPath += ConfigCST.CST_WIN32_SEP + "solution.xml";
			}

			// 3 - modifier solution (+ sauvegarde)
				
			_traceHelper.info(_txtHelper.getText("msgLoadSolutionFile") + "(" + adxSol.Name + ")"); 
			byte[] arrContent = null;
			strRetour = _adxAdmSolution.AdxSadfsqCli.getFile(strPath, out arrContent);
			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errCanGetSolution"));
				_traceHelper.error( strRetour);
				_adxAdmSolution.close();
				retour = "warn";
				return retour;
			}
			XmlDocument xmlAdSol = new XmlDocument();
			xmlAdSol.XmlResolver = null;
			try
			{
				xmlAdSol.Load(new System.IO.MemoryStream(arrContent));
			}
			catch(Exception e)
			{
				_traceHelper.error(_txtHelper.getText("errInvalidXml"));
				_traceHelper.error( e.Message);
				_adxAdmSolution.close();
				retour = "warn";
				return retour;
			}
				
			CAdxSolution adxSolSvr = new CAdxSolution(_cfgConfig);
			adxSolSvr.fromXml(xmlAdSol);
			CAdxSolution adxSol2 = new CAdxSolution(_cfgConfig);
			adxSol2.fromXml(xmlAdSol);
				
			CAdxComponent adxComp = new CAdxComponent(_cfgConfig);
			XmlDocument xml = new XmlDocument();
			xml.LoadXml(_xmlCompJavaServer.DocumentElement.SelectSingleNode("./module").OuterXml);
			adxComp.fromXml(xml);

			IAdxComponent adxCompModify = null;
			foreach(IAdxComponent c in adxSolSvr.Components)
			{
				if (c.Name == adxComp.Name && c.Type == adxComp.Type && c.Family == adxComp.Family && Serveur.getFullHostName(c.ServerName, _cfgConfig) == Serveur.getFullHostName(adxComp.ServerName, _cfgConfig))
				{
					adxCompModify = c;
					break;
				}
			}
			XmlDocument xmlComposantSave = new XmlDocument();
			xmlComposantSave.LoadXml(_xmlCompJavaServer.DocumentElement.SelectSingleNode("./module").OuterXml);
					
			// A delete with no matching component only logs a warning. The unchanged solution is
			// still saved below.
			if (adxCompModify == null)
			{
				if (_strCommand == "addx3world")
				{
					adxCompModify = new CAdxComponent(_cfgConfig);
					adxCompModify.fromXml(xmlComposantSave);
					adxSolSvr.Components.Add(adxCompModify);;
				}
				else
				{
					_traceHelper.warning(_txtHelper.getText("errComponentNotFound"));
				}
			}
			else
			{
				// Adding overwrites an existing match from the module XML; deleting removes it
				// from the solution's component list.
				if (_strCommand == "addx3world")
				{
					adxCompModify.fromXml(xmlComposantSave);
				}
				else
				{
					adxSolSvr.Components.Remove(adxCompModify);
				}
			}
				
			// Sauvegarde
			strRetour = _javaserverCtrl.SaveSolutionXmlAndJson(adxSolSvr, _cfgConfig);

			if (strRetour != AdxServeur.CST_RESPONSE_OK)
			{
				_traceHelper.error(_txtHelper.getText("errSaveSolution") + "\n" + strRetour);
				_adxAdmSolution.close();
				retour = "warn";
				return retour;
			}
			_adxAdmSolution.close();
			// "ok" is returned only after the save succeeded.
			_traceHelper.info(_txtHelper.getText("msgEndMajSolPub"));
			return retour;
		}


	}

}
