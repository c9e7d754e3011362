using System;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Modules {
	/// <summary>
	/// Base class for implementing a module. Derived modules set name, text and position in their
	/// constructor, load their config in moduleLoad and build their scope pane in moduleInit after
	/// calling this one, which keeps the console.
	/// </summary>
	public class CModule : IModule {

		#region Members

		protected string _moduleName = "";
		protected string _moduleText = "";
		protected Icon _moduleIcon;
		protected int _position;
		protected Config _moduleConfig;
		protected IConsole _Console;
		protected IModuleScopePane _moduleScopePane;
		protected IMenuEntry[] _moduleMenu;
		protected IToolBarButton[] _moduleToolBar;

		#endregion

		public CModule () {}

		#region Property Access

		public virtual string ModuleName {
			get { return _moduleName; }
			set { _moduleName = value; }
		}

		public virtual string ModuleText {
			get { return _moduleText; }
			set { _moduleText = value; }
		}

		public virtual Icon ModuleIcon {
			get { return _moduleIcon; }
			set { _moduleIcon = value; }
		}

		public virtual int Position {
			get { return _position; }
			set { _position = value; }
		}

		/// <summary>
		/// Modules assign a new array to refresh the bars: each set is passed on to the console.
		/// </summary>
		public virtual IMenuEntry[] ModuleMenu {
			get { return _moduleMenu; }
			set {
				_moduleMenu = value;
				if (_Console != null) _Console.ModuleMenu = value;
			}
		}

		public virtual IToolBarButton[] ModuleToolBar {
			get { return _moduleToolBar; }
			set {
				_moduleToolBar = value;
				if (_Console != null) _Console.ModuleToolBar = value;
			}
		}

		public virtual IModuleScopePane ModuleScopePane {
			get { return _moduleScopePane; }
		}

		#endregion

		#region IModule implementation

		public virtual bool moduleLoad () {
			return true;
		}

		public virtual bool moduleInit (IConsole pConsole) {
			_Console = pConsole;
			return true;
		}

		public virtual bool moduleUnload () {
			return true;
		}

		public virtual bool moduleTerminate () {
			return true;
		}

		/// <summary>
		/// Shows the module's text and the version of its assembly.
		/// </summary>
		public virtual void moduleAbout () {
			MessageBox.Show(ModuleText + "\r\n" + Config.GLOBALTEXTHELPER.getText("lblVersion") + " " + GetType().Assembly.GetName().Version,
				ModuleName, MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		#endregion
	}
}
