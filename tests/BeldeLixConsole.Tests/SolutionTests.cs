using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Components;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Solution;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class SolutionTests
	{
		private readonly Config _cfg;
		private static readonly string Inst = Path.Combine(TestHost.AdxDir, "inst");

		public SolutionTests()
		{
			TestHost.Init();
			_cfg = Config.getConfig();
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), "<solutions/>");
			File.WriteAllText(Path.Combine(Inst, "listsolutions.xml"), "<solutions/>");
			File.WriteAllText(Path.Combine(Inst, "adxinstalls.xml"), "<install>"
				+ Module("APP1", "X3", "APPLICATION", "application", "", "idle")
				+ Module("RUN1", "MAIN", "RUNTIME", "runtime", "<runtime.adxd.adxport>1801</runtime.adxd.adxport>", "idle")
				+ Module("DB1", "ORACLE", "DATABASE", "database", "<database.software.dbver>11</database.software.dbver><database.adonix.orasid>SID1</database.adonix.orasid>"
					+ "<database.adonix.oradirscr>" + Path.Combine(TestHost.AdxDir, "DB1/scripts") + "</database.adonix.oradirscr>", "active")
				+ "</install>");
		}

		private static string Module(string name, string type, string family, string f, string more, string status)
		{
			string path = Path.Combine(TestHost.AdxDir, name);
			Directory.CreateDirectory(path);
			return "<module name=\"" + name + "\" type=\"" + type + "\" family=\"" + family + "\"><component." + f + ".servername>localhost</component." + f
				+ ".servername><component." + f + ".path>" + path + "</component." + f + ".path><component." + f + ".version>V150</component." + f
				+ ".version><component." + f + ".platform>UNIX</component." + f + ".platform><component." + f + ".installstatus>" + status + "</component." + f
				+ ".installstatus>" + more + "</module>";
		}

		/// <summary>The console as it starts with the Solution module in its modules folder; the host account is stored.</summary>
		private static FrmConsole Start(out ModuleSolution mod)
		{
			string dir = Path.Combine(Config.DEFAULTCONFIGHOME, "modules");
			Directory.CreateDirectory(dir);
			File.Copy(typeof(ModuleSolution).Assembly.Location, Path.Combine(dir, "BeldeLixConsoleSolution.dll"), true);
			FrmConsole frm;
			try { frm = new FrmConsole(); }
			finally { Directory.Delete(dir, true); }
			frm.Show();
			ServeurProvider.setServeur(new Serveur("localhost", "1818", TestHost.User, TestHost.Password, Config.getConfig()), Config.getConfig());
			mod = (ModuleSolution) CoreUi.Find<ListView>(frm, "lvHome").Items[0].Tag;
			return frm;
		}

		[Fact]
		public void ModuleLoadsAndListsTheSolutionsOfSolutionsXml()
		{
			File.WriteAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml"), "<solutions><solution name=\"S1\" type=\"X3\"><label>First</label><comment/>"
				+ "<servername>localhost</servername><configpath>/x</configpath></solution></solutions>");
			ModuleSolution mod;
			FrmConsole frm = Start(out mod);
			Assert.Equal("First [ID : S1]", mod.ModuleScopePane.Elements[0].ElementText);
			frm.Close();
		}
		/// <summary>The text of a message box (Mono's MessageBoxForm).</summary>
		private static string Text(Form m)
		{
			return (string) m.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(m);
		}

		/// <summary>The wizard's Next with the row named pRow chosen in its list.</summary>
		private static void Pick(Form f, string pRow)
		{
			ListView list = CoreUi.Find<ListView>(f, "listView1");
			foreach (ListViewItem item in list.Items) item.Selected = (item.Text == pRow);
			CoreUi.Find<Button>(f, "button2").PerformClick();
		}

		private static void Login(Form f)
		{
			CoreUi.Find<TextBox>(f, "textBox1").Text = "localhost";
			CoreUi.Find<TextBox>(f, "textBox3").Text = TestHost.User;
			CoreUi.Find<TextBox>(f, "textBox4").Text = TestHost.Password;
			CoreUi.Find<Button>(f, "button2").PerformClick();
		}

		/// <summary>Runs the new solution wizard through its steps and names the solution pName; the text of a refusal, if any.</summary>
		private string NewSolution(ModuleSolution mod, string pName)
		{
			string refused = null;
			CoreUi.OnModal("NewSolutionWizard", f =>
			{
				Login(f);
				Pick(f, "APP1");
				Pick(f, "RUN1");
				CoreUi.Find<Button>(f, "button2").PerformClick();
				Login(f);
				Pick(f, "DB1");
				f.Controls.Find("txtName", true)[0].Text = pName;
				CoreUi.OnModal("MessageBoxForm", m => { refused = Text(m); m.Close(); f.Close(); });
				CoreUi.Find<Button>(f, "button2").PerformClick();
			});
			((SolutionScopePane) mod.ModuleScopePane).NewSolution(null, EventArgs.Empty);
			return refused;
		}

		[Fact]
		public void NewSolutionWizardWritesTheSolutionOnTheHostAndInTheList()
		{
			ModuleSolution mod;
			FrmConsole frm = Start(out mod);
			Assert.Null(NewSolution(mod, "SOL_1"));
			XmlDocument list = new XmlDocument();
			list.Load(Path.Combine(Inst, "listsolutions.xml"));
			Assert.NotNull(list.SelectSingleNode("//solution[@name='SOL_1']"));
			Assert.True(File.Exists(Path.Combine(TestHost.AdxDir, "APP1/solution.xml")));
			Assert.True(mod.getSolutionList().Contains("SOL_1"));
			Assert.Contains("SOL_1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "solutions.xml")));
			frm.Close();
		}

		[Fact]
		public void NewSolutionNameOutsideTheRuleIsRefused()
		{
			ModuleSolution mod;
			FrmConsole frm = Start(out mod);
			Assert.Contains("20 characters", NewSolution(mod, "bad-name"));
			Assert.False(mod.getSolutionList().Contains("bad-name"));
			frm.Close();
		}
	}
}
