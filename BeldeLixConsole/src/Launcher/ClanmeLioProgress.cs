/*
 * Runs an IAdxConfigurator from the console. The constructor takes the module trace and the text
 * helper from the given Config. ProgressLoad subscribes to the configurator's trace and progress
 * events, launches it, and then reports the outcome. endThread waits one second and prints either
 * the end-of-configuration text or the load-error text, depending on whether XmlProgress is set.
 * Trace messages from the configurator are forwarded to the module trace.
 */
#region

using System;
using System.Text;
using System.Threading;
using System.Xml;
using log4net;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

#endregion

namespace BeldeLix.Console.Launcher
{
	public class ClanmeLioProgress
  {
    /// <summary>
    /// Status strings for progress steps, holding the same values as the constants in
    /// CLauncherBase.
    /// </summary>
    public const string CST_STR_STATE_RUN = "run";
    public const string CST_STR_STATE_OK = "ok";
    public const string CST_STR_STATE_KO = "ko";
    public const string CST_STR_STATE_WAIT = "wait";
    public const string CST_STR_STATE_WARN = "warn";

    private readonly Config _cfgConfig;
    private readonly ITrace _traceHelper;
    private readonly IText _txtHelper;

    private string _strTitre = "";

		private readonly StringBuilder _strBufferTrace = new StringBuilder();
		/// <summary>
		/// Builds a new string from the trace buffer on each read.
		/// </summary>
		public string StrTrace {
			get { return _strBufferTrace.ToString(); }
		}

		private readonly IAdxConfigurator _configurator;

		private Thread _configuratorThread;

    private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

    public ClanmeLioProgress(IAdxConfigurator pConfigurator, Config pConfig)
    {
      this._configurator = pConfigurator;
      this._cfgConfig = pConfig;
      // Both helpers are resolved once here from the configuration passed in, and are used by the
      // event handlers and the final messages.
      this._traceHelper = this._cfgConfig.MODULETRACE;
      this._txtHelper = RessourceHelper.getText(this._cfgConfig);
    }

    #region Run ADXCONFIGURATOR level functions

    private void ProgressLoad() {
			// Handlers are attached before LaunchConfigurator so that events raised during the
			// launch are received.
			this._configurator.ConfiguratorTrace.TraceWrited += this.monitorConfigurationTrace;
			this._configurator.ProgressChanged += this.monitorprogress;

			XmlDocument progress = this._configurator.XmlProgress;
			this._configurator.LaunchConfigurator();
			this._configuratorThread = null;

			this.endThread();
		}

    /// <summary>
    /// Procedure d'arret du thread
    /// </summary>
    private void endThread()
    {
      Thread.Sleep(1000);

      /// affichage en fin d'etapes
      if (this._configurator.XmlProgress != null)
      {
        // A non-null progress document after the launch is taken as a finished configuration; a
        // null one prints the load-error text instead.
        System.Console.Out.WriteLine(this._txtHelper.getText("msgEndConfig"));
      }
      else
      {
        System.Console.Out.WriteLine(this._txtHelper.getText("errLoadProgressFile"));
      }
    }
    #endregion
    #region Monitoring trace sender and progress configurator event

    /// <summary>
    /// Listen(delegate) trace writer sender
    /// update global and local logger
    /// </summary>
    private void monitorConfigurationTrace(object sender, TraceWriteEventArgs arg)
    {
      //trace the DLL  trace transmit in Exe trace without duplication if in same logger output
      this._cfgConfig.MODULETRACE.info(arg.StrMessage);
    }
    /// <summary>
    /// Listen(delegate) xmlprogress writer sender
    /// </summary>
    private void monitorprogress(object sender, EventArgs e) {
		}
		#endregion
	}

}
