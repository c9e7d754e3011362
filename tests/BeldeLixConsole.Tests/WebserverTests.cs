using System.IO;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Webserver;
using Xunit;

namespace BeldeLix.Console.Tests
{
	/// <summary>A console that shows result panes as the main window does: load, then launch.</summary>
	public class WebTestConsole : IConsole
	{
		public IModuleResultPane Pane;
		public string StatusText { set { } }
		public IConsoleAlert FastDialog { get { return new CVirtualConsoleAlert(); } }
		public IConsoleNetActivityMonitor NetMonitor { get { return new CVirtualConsoleNetMon(); } }
		public IMenuEntry[] ModuleMenu { set { } }
		public IToolBarButton[] ModuleToolBar { set { } }
		public bool setModulePanel(IModuleResultPane pPane)
		{
			if (Pane != null && !Pane.release()) return false;
			Pane = pPane;
			if (pPane != null && pPane.load()) { pPane.ResultPane.CreateControl(); pPane.launch(); }
			return true;
		}
		public bool unloadModulePanel() { return setModulePanel(null); }
	}

	/// <summary>The scope tree's section of the main window: it keeps the elements and the selection.</summary>
	public class WebTestScope : IModuleScopePane
	{
		public IModuleScopeElement[] Elements { get; set; }
		public IToolBarButton[] ScopeSmallToolBar { get; set; }
		public IModuleScopeElement SelectedElement { get; set; }
		public IConsole Console { get; set; }
		public bool scopePaneInit(IModuleScopePane pContainer) { return true; }
		public bool scopePaneLoad() { return true; }
		public bool scopePaneUnload() { return true; }
		public bool scopePaneTerminate() { return true; }
	}

	public class WebserverTests
	{
		private readonly WebTestConsole _console = new WebTestConsole();
		private readonly ModuleWebServer _module = new ModuleWebServer();
		private readonly string _path = Path.Combine(TestHost.AdxDir, "WEB1");

		public WebserverTests()
		{
			TestHost.Init();
			Directory.CreateDirectory(Path.Combine(_path, "TOOLS/ADXADMIN"));
			File.Copy(Path.Combine(TestHost.Out, "hostbin/host/TOOLS/ADXADMIN/adxadmin.sh"), Path.Combine(_path, "TOOLS/ADXADMIN/adxadmin.sh"), true);
			if (Directory.Exists(Path.Combine(_path, "TOOLS/ADXADMIN/state"))) Directory.Delete(Path.Combine(_path, "TOOLS/ADXADMIN/state"), true);
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install><module name=\"WEB1\" type=\"APACHE\" family=\"WEB\">"
				+ "<component.web.servername>localhost</component.web.servername><component.web.path>" + _path + "</component.web.path>"
				+ "<component.web.version>V15</component.web.version><component.web.installstatus>idle</component.web.installstatus></module></install>");
			ServeurProvider.init(_console);
			ServeurProvider.setServeur(new Serveur("localhost", "1818", TestHost.User, TestHost.Password, Config.getConfig()), Config.getConfig());
			File.Delete(_module.CST_WEB_FILE);
			_module.moduleLoad();
			_module.moduleInit(_console);
			_module.ModuleScopePane.scopePaneInit(new WebTestScope());
			_module.ModuleScopePane.scopePaneLoad();
		}

		/// <summary>Adds WEB1 through the install picker, as the "new web server" button does; it opens on its configuration pane.</summary>
		private void AddWeb1()
		{
			CoreUi.OnModal("AdxFrmInstallation", f =>
			{
				CoreUi.Find<TextBox>(f, "textBox1").Text = "localhost";
				CoreUi.Find<TextBox>(f, "textBox3").Text = TestHost.User;
				CoreUi.Find<TextBox>(f, "textBox4").Text = TestHost.Password;
				CoreUi.Find<Button>(f, "button2").PerformClick();
				CoreUi.Find<ListView>(f, "listView1").Items[0].Selected = true;
				CoreUi.Find<Button>(f, "button2").PerformClick();
			});
			_module.WebScopePane.NewWebServer(null, null);
		}

		/// <summary>Answers every message box with pAnswer and closes the progress dialog behind the closing one; stop it when done.</summary>
		private static Timer Answer(DialogResult pAnswer)
		{
			Timer timer = new Timer();
			timer.Interval = 200;
			timer.Tick += delegate
			{
				Form[] forms = new System.Collections.Generic.List<Form>(System.Linq.Enumerable.Cast<Form>(Application.OpenForms)).ToArray();
				if (System.Array.Exists(forms, f => f.GetType().Name == "MessageBoxForm"))
					foreach (Form f in forms)
						f.DialogResult = f.GetType().Name == "MessageBoxForm" ? pAnswer : DialogResult.Cancel;
			};
			timer.Start();
			return timer;
		}

		private static void Click(Control pPane, string pMethod)
		{
			pPane.GetType().GetMethod(pMethod, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public)
				.Invoke(pPane, new object[] { null, System.EventArgs.Empty });
		}

		private string InstallValue(string pKey)
		{
			XmlDocument inst = new XmlDocument();
			inst.Load(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"));
			return inst.SelectSingleNode("//module[@name='WEB1']/" + pKey).InnerText;
		}

		[Fact]
		public void ConfigureSendsTheGridAndUnconfigureResets()
		{
			AddWeb1();
			Control pane = (Control)_console.Pane;
			CommonControls.ObdelixComposant grid = CoreUi.Find<CommonControls.ObdelixComposant>(pane, "obdelixComposant1");
			Assert.Equal("8124", grid.getValue("all.apache.apacheport"));
			grid.setValue("all.apache.apacheport", "8200");
			Timer t = Answer(DialogResult.Yes);
			Click(pane, "configure_ButtonClick");
			Assert.Equal("active", InstallValue("component.web.installstatus"));
			Assert.Equal("8200", InstallValue("web.http.port"));
			Assert.Contains("8200", File.ReadAllText(Path.Combine(_path, "TOOLS/ADXADMIN/state/config.xml")));

			Click((Control)_console.Pane, "unconfigure_ButtonClick");
			t.Stop();
			Assert.Equal("idle", InstallValue("component.web.installstatus"));
			Assert.False(File.Exists(Path.Combine(_path, "TOOLS/ADXADMIN/state/config.xml")));
		}

		/// <summary>Clicks button pIndex of the pane's toolbar pBar (its ButtonClick handler is pHandler).</summary>
		private static void ToolClick(Control pPane, string pBar, int pIndex, string pHandler)
		{
			ToolBar bar = CoreUi.Find<ToolBar>(pPane, pBar);
			pPane.GetType().GetMethod(pHandler, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
				.Invoke(pPane, new object[] { bar, new ToolBarButtonClickEventArgs(bar.Buttons[pIndex]) });
		}

		[Fact]
		public void ServicesStartStopAndRestart()
		{
			AddWeb1();
			_module.WebCtrl.loadServicesResultPane((XmlDocument)_module.WebScopePane.Elements[0].Tag);
			Control pane = (Control)_console.Pane;
			ListView list = CoreUi.Find<ListView>(pane, "listView1");
			Assert.Equal("apache", list.Items[0].SubItems[1].Text);
			Assert.Equal("Stopped", list.Items[0].SubItems[2].Text);
			foreach (int button in new int[] { 0, 2, 1 })
			{
				list.Items[0].Selected = true;
				ToolClick(pane, "toolBar1", button, "ToolBar1ButtonClick");
				Assert.Equal(button == 1 ? "Stopped" : "Started", list.Items[0].SubItems[2].Text);
			}
		}

		[Fact]
		public void AddOpenDeleteAndRefreshWebServers()
		{
			AddWeb1();
			XmlDocument webs = new XmlDocument();
			webs.Load(_module.CST_WEB_FILE);
			Assert.Equal(_path, webs.SelectSingleNode("/webservers/webserver[@name='WEB1']/configpath").InnerText);
			Assert.True(File.Exists(Path.Combine(_path, "lock.lck")));
			Assert.IsType<Webserver.ResultPanes.WebServerPanel>(_console.Pane);

			_module.WebScopePane.RefreshWebServer(null, null);
			Assert.Single(_module.WebScopePane.Elements);
			_module.WebScopePane.SelectedElement = _module.WebScopePane.Elements[0];
			_module.WebScopePane.DelWebServer(null, null);
			webs.Load(_module.CST_WEB_FILE);
			Assert.Equal(0, webs.DocumentElement.ChildNodes.Count);
		}
	}
}
