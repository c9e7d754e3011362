using System;

using System.Xml;

using BeldeLix.Console.Modules;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Traces;


namespace BeldeLix.Console.Configuration {
  /// <summary>
  /// Contract for a configuration module whose progress is reported as an XML document.
  /// </summary>
  public interface IAdxConfigurator {

    // launchs the config module
    void LaunchConfigurator();

    // allows to be informed of the configuration progress
    event EventHandler ProgressChanged;
    /// <summary>
    /// Read after ProgressChanged fires to obtain the current progress state.
    /// </summary>
    XmlDocument XmlProgress { get; }

    // configurator specific command line parameters
    string ConfiguratorParameters { get; }
    IMonitoredTrace ConfiguratorTrace { get; }

  }
}
