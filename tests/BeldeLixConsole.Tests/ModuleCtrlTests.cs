/*
 * Exercises the module controller against the local admin daemon set up by TestHost: admin
 * requests and locks on a seeded WEB component, server login, install loading and solution saving,
 * and also the install picker dialog, which lists one family of the host's components. Each test
 * class calls TestHost.Init in its constructor before it touches Config or ServeurProvider. Tests
 * that read the install list first write inst/adxinstalls.xml themselves, so the list is always
 * the one the test just wrote. Modal dialogs are answered by CoreUi.OnModal handlers, which are
 * registered before the click or call that opens them.
 */
using System.IO;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	/// <summary>
	/// Each test gets a fresh instance, so the provider reset and server registration in the
	/// constructor run again before every test.
	/// </summary>
	public class ModuleCtrlTests
	{
		private readonly Config _cfg;
		private readonly ModuleCtrl _ctrl;

		/// <summary>
		/// The order matters: the provider is given a console before a server is registered. The
		/// server is registered on port 1818 with the test account, so every later
		/// getServeur("localhost") in these tests returns it.
		/// </summary>
		public ModuleCtrlTests()
		{
			TestHost.Init();
			_cfg = Config.getConfig();
			ServeurProvider.init(new CVirtualConsole());
			ServeurProvider.setServeur(new Serveur("localhost", "1818", TestHost.User, TestHost.Password, _cfg), _cfg);
			// The controller is built with null for both of its first two arguments; only its
			// configuration is passed.
			_ctrl = new ModuleCtrl(null, null, _cfg);
		}

		/// <summary>A WEB component folder seeded with the admin script, and its server document.</summary>
		private XmlDocument SeedWebComponent(string name)
		{
			// The name and the component path are put unescaped into attributes and elements, so
			// they must hold no quote or angle bracket.
			string path = CoreUi.Component(name, "WEB");
			XmlDocument srv = new XmlDocument();
			srv.LoadXml("<webserver name=\"" + name + "\" type=\"WEB\"><servername>localhost</servername><module name=\"" + name
				+ "\" type=\"APACHE\" family=\"WEB\"><component.web.path>" + path + "</component.web.path></module></webserver>");
			return srv;
		}

		private SadFsq Fsq()
		{
			// A new admin client is built for each request, from the server the constructor
			// registered.
			return new SadFsq(ServeurProvider.getServeur("localhost", _cfg), _cfg);
		}

		[Fact]
		public void AdminRequestsKeepTheComponentState()
		{
			// A setconfig request stores port 8124. The getconfig that follows must return it, and
			// the merged parameter view must show it as value_current of the all.apache.apacheport
			// param.
			XmlDocument srv = SeedWebComponent("web1");
			// reply is declared in the same statement as req and is reused as the out target of
			// every request below.
			XmlDocument req = _ctrl.getXmlRequest(srv, "setconfig"), reply;
			req.SelectSingleNode("//data").InnerXml = "<all.apache.apacheport>8124</all.apache.apacheport>";
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminRequest(srv, Fsq(), req, out reply));
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminRequest(srv, Fsq(), _ctrl.getXmlRequest(srv, "getconfig"), out reply));
			Assert.Equal("8124", reply.SelectSingleNode("//all.apache.apacheport").InnerText);

			XmlDocument merged = _ctrl.getXmlValueFromComponent(srv);
			Assert.Equal("8124", merged.SelectSingleNode("/x3webadmin/reply/data/params/param[@id='all.apache.apacheport']/value_current").InnerText);

			// Starting the apache service with empty params must leave getservices reporting
			// status run for it.
			req = _ctrl.getXmlRequest(srv, "start");
			req.SelectSingleNode("//data").InnerXml = "<services><service id=\"apache\" params=\"\"/></services>";
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminRequest(srv, Fsq(), req, out reply));
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminRequest(srv, Fsq(), _ctrl.getXmlRequest(srv, "getservices"), out reply));
			Assert.Equal("run", reply.SelectSingleNode("//service[@id='apache']/state/@status").Value);

			// A request id the component does not know gives a message that starts with the error
			// prefix instead of the OK response.
			Assert.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX, _ctrl.AdxAdminRequest(srv, Fsq(), _ctrl.getXmlRequest(srv, "nosuchrequest"), out reply));
		}

		[Fact]
		public void LockOfAComponentHeldByAnotherConsoleIsRefused()
		{
			XmlDocument srv = SeedWebComponent("web2");
			// The lock file lives in the web2 component folder under the host's admin directory.
			string lockFile = Path.Combine(TestHost.AdxDir, "web2/lock.lck");
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminLock(srv, Fsq()));
			Assert.True(File.Exists(lockFile));
			// Rewriting the file with another console's owner makes the next lock attempt fail.
			// Deleting the file lets the lock be taken again, and unlocking removes it.
			File.WriteAllText(lockFile, "otherhost/someone/1");
			Assert.NotEqual(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminLock(srv, Fsq()));
			File.Delete(lockFile);
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminLock(srv, Fsq()));
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.AdxAdminUnLock(srv, Fsq()));
			Assert.False(File.Exists(lockFile));
		}

		[Fact]
		public void StoredAccountLoadsInstallAndSolutionIsSavedOnItsHost()
		{
			// The install file lists a single APPLICATION module, so Components[0] below is APP1.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"),
				"<install><module name=\"APP1\" type=\"X3\" family=\"APPLICATION\"><component.application.path>/p</component.application.path></module></install>");
			// an application-server login is not kept: the host's admin-daemon account stays as it was
			Serveur login = ServeurProvider.getServeur("localhost", _cfg);
			// Port 1801 and an empty password leave the login incomplete. The handler registered
			// next types the password into the account form and confirms it when chargeServeur
			// opens the form.
			login.setPort("1801");
			login.setPwd("");
			CoreUi.OnModal("AdxAccountForm", f => { CoreUi.Find<TextBox>(f, "pwdTextBox").Text = TestHost.Password; CoreUi.Find<Button>(f, "btOk").PerformClick(); });
			Assert.True(_ctrl.chargeServeur(login, false, "", "", _cfg));
			Serveur srv = ServeurProvider.getServeur("localhost", _cfg);
			Assert.Equal("1818", srv.getPort());
			// This overload gets the server the provider holds now, which still carries port 1818.
			Assert.True(_ctrl.chargeServeur(srv, _cfg));
			CAdxInstall inst;
			Assert.True(_ctrl.loadAdxInstall(out inst, srv));
			IAdxComponent app = (IAdxComponent) inst.Components[0];
			Assert.Equal("APP1", app.Name);

			// The folder is created first because saving writes solution.xml and solution.json
			// into ConfigPath.
			string dir = Path.Combine(TestHost.AdxDir, "SOL1");
			Directory.CreateDirectory(dir);
			CAdxSolution sol = new CAdxSolution("SOL1", _cfg);
			sol.Server = "localhost";
			sol.ConfigPath = dir;
			sol.ComponentApplication = app;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, _ctrl.SaveSolutionXmlAndJson(sol, _cfg));
			XmlDocument written = new XmlDocument();
			written.Load(Path.Combine(dir, "solution.xml"));
			// Reading the written XML back into a new solution must give its application component
			// the /p path again.
			IAdxSolution back = new CAdxSolution(_cfg).fromXml(written);
			Assert.Equal("/p", back.ComponentApplication.Path);
			Assert.True(File.Exists(Path.Combine(dir, "solution.json")));
		}
	}
}

namespace BeldeLix.Console.Tests
{
	using BeldeLix.Console.CommonControls;
	using BeldeLix.Console.Resources;

	/// <summary>
	/// Runs the install picker in ITEM mode for the REPORT family and walks through its pages with
	/// repeated clicks of button2.
	/// </summary>
	public class InstallPickerTests
	{
		public InstallPickerTests() { TestHost.Init(); }

		[Fact]
		public void PickerListsOneFamilyOfTheHostAndReturnsTheChosenComponent()
		{
			Config cfg = Config.getConfig();
			ServeurProvider.init(new CVirtualConsole());
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install>"
				+ "<module name=\"R1\" type=\"V6\" family=\"REPORT\"><component.report.installstatus>active</component.report.installstatus></module>"
				+ "<module name=\"W1\" type=\"APACHE\" family=\"WEB\"><component.web.installstatus>idle</component.web.installstatus></module></install>");
			// a module's picker proposes the admin-daemon port of the global settings
			cfg.addValue(cfg.getModuleParameter(CommCST.CST_MODULE_ADXD_PORT), "1819");
			// The port was set on the global configuration, while the picker runs with the report
			// configuration. So 1819 in textBox2 shows that the picker reads the global value.
			Config report = Config.getConfig("report");
			ModuleCtrl ctrl = new ModuleCtrl(null, null, report);
			AdxFrmInstallation frm = new AdxFrmInstallation(AdxFrmInstallation.InstallationType.ITEM, null,
				new AdxFrmInstallation.GetItemComponentDelegate(ctrl.GetItemComponentDelegate), new string[] { "REPORT" }, null, false, true, report);
			frm.Show();
			Assert.Equal("1819", CoreUi.Find<TextBox>(frm, "textBox2").Text);
			CoreUi.Find<TextBox>(frm, "textBox1").Text = "localhost";
			// an emptied port is refused with its message, on the host page
			CoreUi.Find<TextBox>(frm, "textBox2").Text = "";
			string box = null;
			// The handler records the message box text and closes the box so the click can return.
			CoreUi.OnModal("MessageBoxForm", f => { box = CoreUi.Text(f); f.Close(); });
			// Each click of button2 acts on the current page: this one is refused for the empty
			// port, the next lists the host's components, and the last confirms the selection.
			CoreUi.Find<Button>(frm, "button2").PerformClick();
			Assert.Contains(RessourceHelper.getText(cfg).getText("errPortRequired"), box);
			CoreUi.Find<TextBox>(frm, "textBox2").Text = "1818";
			CoreUi.Find<TextBox>(frm, "textBox3").Text = TestHost.User;
			CoreUi.Find<TextBox>(frm, "textBox4").Text = TestHost.Password;
			CoreUi.Find<Button>(frm, "button2").PerformClick();
			ListView list = CoreUi.Find<ListView>(frm, "listView1");
			// Only R1 is listed, because W1 is of family WEB and the picker was given only REPORT.
			Assert.Equal(1, list.Items.Count);
			list.Items[0].Selected = true;
			CoreUi.Find<Button>(frm, "button2").PerformClick();
			Assert.Equal(DialogResult.OK, frm.DialogResult);
			Assert.Equal("R1", ((IAdxComponent) frm.SelectedObject).Name);
			frm.Close();
		}
	}
}
