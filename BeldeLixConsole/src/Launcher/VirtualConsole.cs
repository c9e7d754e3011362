/*
 * Implements the console, alert and network-monitor interfaces with members that do nothing, so
 * code that needs an IConsole can run without a window; the panel methods report success.
 */
using System;
using BeldeLix.Console.Modules;
using System.Windows.Forms;


namespace BeldeLix.Console.Launcher
{
	public class CVirtualConsoleNetMon : IConsoleNetActivityMonitor
	{
		public void showMonitor( string pstrMessage ){
		}
		public void hideMonitor(){
		}
	}

	public class CVirtualConsoleAlert : IConsoleAlert
	{
		public void alert( IConsoleAlertIcon pIcon, string pstrMessage ){
		}
		public void closeAlert(){
		}
	}

	public class CVirtualConsole : IConsole
	{
		public string StatusText {
			set {
			}
		}
		public IConsoleAlert FastDialog {
			get {
				// Each read returns a new instance, so two reads never give the same object.
				return new CVirtualConsoleAlert();
			}
		}
		public IConsoleNetActivityMonitor NetMonitor {
			get {
				return new CVirtualConsoleNetMon();
			}
		}
		public IMenuEntry[] ModuleMenu {
			set {  }
		}
		public IToolBarButton[] ModuleToolBar {
			set {  }
		}

		public bool setModulePanel( IModuleResultPane pModuleResult ){
			// Returns true without showing the pane, so callers go on as if it loaded.
			return true;
		}
		public bool unloadModulePanel(){
			return true;
		}
	}

}
