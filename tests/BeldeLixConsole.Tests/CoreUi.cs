using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Tests
{
	/// <summary>What a user does in the windows under test: start the console, click menus, find controls, answer dialogs.</summary>
	public static class CoreUi
	{
		private static FrmConsole _console;

		/// <summary>The console as it starts with the assemblies of module T (and of the modules pOthers) in its modules folder and the host account
		/// stored; the module as its home view lists it. A console an earlier test left open is closed when the next test begins (TestHost.Init).</summary>
		public static FrmConsole Start<T>(out T pModule, params Type[] pOthers) where T : class, IModule
		{
			StopAll();
			Config cfg = Config.getConfig();
			ServeurProvider.setServeur(new Serveur("localhost", "1818", TestHost.User, TestHost.Password, cfg), cfg);
			string dir = Path.Combine(Config.DEFAULTCONFIGHOME, "modules");
			Directory.CreateDirectory(dir);
			foreach (Type t in pOthers.Concat(new[] { typeof(T) }))
				File.Copy(t.Assembly.Location, Path.Combine(dir, Path.GetFileName(t.Assembly.Location)), true);
			try { _console = new FrmConsole(); }
			finally { Directory.Delete(dir, true); }
			_console.Show();
			pModule = Find<ListView>(_console, "lvHome").Items.Cast<ListViewItem>().Select(i => i.Tag).OfType<T>().First();
			return _console;
		}

		/// <summary>Closes the console the last test started (answering its questions) and stops the answers left waiting.</summary>
		public static void Close()
		{
			if (_console != null && !_console.IsDisposed) using (new Answers()) _console.Close();
			_console = null;
			StopAll();
		}

		/// <summary>The result pane the console shows in its work area; null on the home view.</summary>
		public static IModuleResultPane Pane(Form pConsole)
		{
			return Find<Panel>(pConsole, "panWork").Controls.OfType<IModuleResultPane>().FirstOrDefault();
		}

		/// <summary>The user clicks the component named pName in the console's tree (the module's pane selects it there).</summary>
		public static void Select(IModuleScopePane pScope, string pName)
		{
			pScope.SelectedElement = pScope.Elements.First(e => ((System.Xml.XmlDocument) e.Tag).DocumentElement.GetAttribute("name") == pName);
		}

		/// <summary>Tells the grid that its parameter pKey changed, as the edit dialog does after setValue.</summary>
		public static void Edited(ObdelixComposant pGrid, string pKey)
		{
			typeof(ObdelixComposant).GetMethod("OnValueChanged", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
				.Invoke(pGrid, new object[] { new System.ComponentModel.PropertyChangedEventArgs(pKey) });
		}

		/// <summary>Whether leaving the pane would ask "Changes are not saved".</summary>
		public static bool Modified(object pPane)
		{
			return (bool) typeof(ModulesCommons.ResultPanes.ResultPanelBase).GetField("_bHasModif", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(pPane);
		}

		public static T Find<T>(Control pParent, string pName) where T : Control
		{
			return (T) pParent.Controls.Find(pName, true)[0];
		}

		/// <summary>The menu entry whose tag or text is pTag.</summary>
		public static MenuItem Menu(Menu pMenu, object pTag)
		{
			foreach (MenuItem item in pMenu.MenuItems)
			{
				if (pTag.Equals(item.Tag) || pTag.Equals(item.Text)) return item;
				MenuItem found = Menu(item, pTag);
				if (found != null) return found;
			}
			return null;
		}

		/// <summary>The tree node whose text starts with pText.</summary>
		public static TreeNode Node(TreeNodeCollection pNodes, string pText)
		{
			foreach (TreeNode n in pNodes)
			{
				if (n.Text.StartsWith(pText)) return n;
				TreeNode found = Node(n.Nodes, pText);
				if (found != null) return found;
			}
			return null;
		}

		/// <summary>The text of a message box (Mono's MessageBoxForm).</summary>
		public static string Text(Form m)
		{
			return (string) m.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(m);
		}

		/// <summary>A component folder pName on the host with the admin script (and its family file pFamily, if given); its path.</summary>
		public static string Component(string pName, string pFamily = null)
		{
			string path = Path.Combine(TestHost.AdxDir, pName), adm = Path.Combine(path, "TOOLS/ADXADMIN");
			Directory.CreateDirectory(adm);
			File.Copy(Path.Combine(TestHost.Out, "hostbin/host/TOOLS/ADXADMIN/adxadmin.sh"), Path.Combine(adm, "adxadmin.sh"), true);
			if (pFamily != null) File.WriteAllText(Path.Combine(adm, "family"), pFamily);
			return path;
		}

		/// <summary>The host page of the install picker (and of the wizards that share it): this machine, the host account, Next.</summary>
		public static void Login(Form f)
		{
			Find<TextBox>(f, "textBox1").Text = "localhost";
			Find<TextBox>(f, "textBox3").Text = TestHost.User;
			Find<TextBox>(f, "textBox4").Text = TestHost.Password;
			Find<Button>(f, "button2").PerformClick();
		}

		/// <summary>The wizard's Next with the row named pRow chosen in its list.</summary>
		public static void Pick(Form f, string pRow)
		{
			foreach (ListViewItem item in Find<ListView>(f, "listView1").Items) item.Selected = (item.Text == pRow);
			Find<Button>(f, "button2").PerformClick();
		}

		/// <summary>Answers the next install picker: logs into this machine and picks the component or solution pRow.</summary>
		public static void Install(string pRow) { OnModal("AdxFrmInstallation", f => { Login(f); Pick(f, pRow); }); }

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

		private static readonly List<Timer> Timers = new List<Timer>();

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

	/// <summary>Answers the modal windows as a user does while it lives: a message box Yes (its title kept in Captions), the account form with the
	/// host account, the solution list with its first row, the value dialog with Typed, the language question with its first language; a progress
	/// window whose run has ended is closed (its steps kept in Steps) once no message box shows.</summary>
	public class Answers : IDisposable
	{
		public readonly List<string> Captions = new List<string>();
		/// <summary>The steps of the progress windows closed, as "step=state".</summary>
		public readonly List<string> Steps = new List<string>();
		public string Typed;
		private readonly Timer _timer = CoreUi.NewTimer();

		public Answers(string pTyped = null)
		{
			Typed = pTyped;
			_timer.Interval = 200;
			_timer.Tick += delegate
			{
				Form[] forms = Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToArray();
				Form box = forms.FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
				if (box != null) { Captions.Add(box.Text); box.DialogResult = DialogResult.Yes; }
				else foreach (Form f in forms) Answer(f);
			};
			_timer.Start();
		}

		private void Answer(Form f)
		{
			if (f is AdxFrmProgress && CoreUi.Find<Button>(f, "btCancel").DialogResult == DialogResult.Cancel)
			{
				Steps.AddRange(CoreUi.Find<ListView>(f, "listView1").Items.Cast<ListViewItem>().Select(s => s.Text + "=" + s.SubItems[1].Text));
				f.DialogResult = DialogResult.Cancel;
			}
			else if (f is AdxAccountForm)
			{
				CoreUi.Find<TextBox>(f, "userTextBox").Text = TestHost.User;
				CoreUi.Find<TextBox>(f, "pwdTextBox").Text = TestHost.Password;
				CoreUi.Find<Button>(f, "btOk").PerformClick();
			}
			else if (f is ModulesCommons.Forms.FrmLstSol) { f.Controls.OfType<ListView>().First().Items[0].Selected = true; f.DialogResult = DialogResult.OK; }
			else if (f is Frm_Saisie) { CoreUi.Find<TextBox>(f, "tbValeur").Text = Typed; CoreUi.Find<Button>(f, "btOk").PerformClick(); }
			else if (f.GetType().Name == "FrmLangAsk") { CoreUi.Find<ComboBox>(f, "comboBox1").SelectedIndex = 0; f.DialogResult = DialogResult.OK; }
		}

		public void Dispose() { _timer.Stop(); }
	}
}
