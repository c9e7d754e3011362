using System;

namespace BeldeLix.Console.Launcher
{
	/// <summary>
	/// Result of a configurator run, from its step statuses. MonitorConfigurator keeps the highest
	/// value, so the order is one of severity: the launchers accept SUCCESS (2) and WARNING (3);
	/// steps left waiting or running, failed steps and unknown statuses rank above them.
	/// </summary>
	public enum ERROR_CODE
	{
		SUCCESS = 2,
		WARNING = 3,
		WAIT = 4,
		WORK = 5,
		FAILURE = 6,
		ERROR = 7
	}
}
