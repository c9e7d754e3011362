using System;
using System.Windows.Forms;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;

namespace BeldeLix.Console.Tests
{
	/// <summary>What a user does in the windows under test: click menus, find controls, answer dialogs.</summary>
	public static class CoreUi
	{
		public static T Find<T>(Control pParent, string pName) where T : Control
		{
			return (T) pParent.Controls.Find(pName, true)[0];
		}

		public static MenuItem Menu(Menu pMenu, object pTag)
		{
			foreach (MenuItem item in pMenu.MenuItems)
			{
				if (pTag.Equals(item.Tag)) return item;
				MenuItem found = Menu(item, pTag);
				if (found != null) return found;
			}
			return null;
		}

		/// <summary>Acts once on the next modal window whose type is named pTypeName (Mono's message box is MessageBoxForm).</summary>
		public static Timer OnModal(string pTypeName, Action<Form> pAct)
		{
			Timer timer = NewTimer();
			timer.Interval = 300;
			timer.Tick += delegate
			{
				foreach (Form f in Application.OpenForms)
				{
					if (f.Modal && f.GetType().Name == pTypeName) { timer.Stop(); pAct(f); return; }
				}
			};
			timer.Start();
			return timer;
		}

		private static readonly System.Collections.Generic.List<Timer> Timers = new System.Collections.Generic.List<Timer>();

		/// <summary>A dialog-answering timer, stopped by StopAll when its test ended without the dialog.</summary>
		public static Timer NewTimer()
		{
			Timer timer = new Timer();
			Timers.Add(timer);
			return timer;
		}

		/// <summary>Stops the answers a test before left waiting, so that they don't answer this test's dialogs.</summary>
		public static void StopAll()
		{
			foreach (Timer timer in Timers) timer.Stop();
			Timers.Clear();
		}

		public static void WaitFor(Func<bool> pDone)
		{
			DateTime end = DateTime.Now.AddSeconds(30);
			while (!pDone() && DateTime.Now < end) { Application.DoEvents(); System.Threading.Thread.Sleep(50); }
		}
	}

	/// <summary>What the main window does for one module: keeps its tree selection, shows its result pane in a window.</summary>
	public class TestConsole : IConsole, IModuleScopePane
	{
		public IModuleResultPane Pane;
		private readonly Form _window = new Form();
		public IModuleScopeElement[] Elements { get; set; }
		public IToolBarButton[] ScopeSmallToolBar { get; set; }
		public IModuleScopeElement SelectedElement { get; set; }
		public IConsole Console { get { return this; } set { } }
		public bool scopePaneInit(IModuleScopePane p) { return true; }
		public bool scopePaneLoad() { return true; }
		public bool scopePaneUnload() { return true; }
		public bool scopePaneTerminate() { return true; }
		public string StatusText { set { } }
		public IConsoleAlert FastDialog { get { return new CVirtualConsoleAlert(); } }
		public IConsoleNetActivityMonitor NetMonitor { get { return new CVirtualConsoleNetMon(); } }
		public IMenuEntry[] ModuleMenu { set { } }
		public IToolBarButton[] ModuleToolBar { set { } }
		public bool setModulePanel(IModuleResultPane p)
		{
			if (!unloadModulePanel()) return false;
			if (p == null || !p.load()) return p == null;
			Pane = p;
			_window.Controls.Add(p.ResultPane);
			_window.Show();
			p.launch();
			return true;
		}
		public bool unloadModulePanel()
		{
			if (Pane != null && !Pane.release()) return false;
			_window.Controls.Clear();
			Pane = null;
			return true;
		}
	}
}
