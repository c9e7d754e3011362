using System;
using System.Windows.Forms;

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
}
