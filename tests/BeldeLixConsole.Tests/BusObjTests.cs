using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.BusObj;
using BeldeLix.Console.BusObj.Configurators;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Components;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class BusObjTests
	{
		private static readonly string BoPath = Path.Combine(TestHost.AdxDir, "BO1");
		private static readonly string SolPath = Path.Combine(TestHost.AdxDir, "SOL1");
		private readonly FrmConsole _console;
		private readonly ModuleBusObj _module;

		public BusObjTests()
		{
			TestHost.Init();
			Config cfg = Config.getConfig();
			ServeurProvider.init(new CVirtualConsole());
			ServeurProvider.setServeur(new Serveur("localhost", "1818", TestHost.User, TestHost.Password, cfg), cfg);
			Directory.CreateDirectory(BoPath);
			Directory.CreateDirectory(SolPath);
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"), "<install><module name=\"BO1\" type=\"BOXI\" family=\"BUSOBJ\">"
				+ "<component.busobj.servername>localhost</component.busobj.servername><component.busobj.path>" + BoPath + "</component.busobj.path>"
				+ "<component.busobj.installstatus>idle</component.busobj.installstatus><busobj.login.adminpwd></busobj.login.adminpwd></module></install>");
			File.WriteAllText(Path.Combine(BoPath, "boworld.xml"), "<boworld><data><solutions/></data></boworld>");
			File.WriteAllText(Path.Combine(SolPath, "solution.xml"), "<solution name=\"SOL1\" type=\"X3\"><label>Demo</label><servername>localhost</servername><configpath>" + SolPath + "</configpath>"
				+ "<module name=\"SOL1\" type=\"X3\" family=\"APPLICATION\"><component.application.installstatus>active</component.application.installstatus>"
				+ "<application.folders.flddirmain>" + SolPath + "/folders/DEMO</application.folders.flddirmain><application.http.apachedir>" + SolPath + "/apache</application.http.apachedir></module>"
				+ "<module name=\"RT1\" type=\"MAIN\" family=\"RUNTIME\"><component.runtime.servername>localhost</component.runtime.servername><runtime.adxd.adxport>1818</runtime.adxd.adxport></module>"
				+ "<module name=\"DB1\" type=\"SQLSERVER\" family=\"DATABASE\"><component.database.servername>localhost</component.database.servername><database.lornetro.sqlbase>x3</database.lornetro.sqlbase></module></solution>");
			File.WriteAllText(Path.Combine(SolPath, "FOLDERS.xml"), "<INFOFOLDERS><ACTUAL><FOLDER ID=\"DEMO\"><LANGS>ENG;FRA</LANGS></FOLDER></ACTUAL><DEFLIC><SESPRI>10</SESPRI><SESSEC>2</SESSEC></DEFLIC></INFOFOLDERS>");
			XmlDocument lst = new XmlDocument();
			lst.LoadXml("<solutions>" + File.ReadAllText(Path.Combine(SolPath, "solution.xml")) + "</solutions>");
			CAdxSolutionList sols = new CAdxSolutionList(lst, cfg);
			ModuleCtrl.getSolutionListDelegate = () => sols;
			File.Delete(Path.Combine(Config.CONFIGHOME, "busobjs.xml"));
			// the console as it starts with the module in its modules folder
			string dir = Path.Combine(Config.DEFAULTCONFIGHOME, "modules");
			Directory.CreateDirectory(dir);
			File.Copy(typeof(ModuleBusObj).Assembly.Location, Path.Combine(dir, "BeldeLixConsoleBusObj.dll"), true);
			try { _console = new FrmConsole(); }
			finally { Directory.Delete(dir, true); }
			_console.Show();
			_module = (ModuleBusObj) CoreUi.Find<ListView>(_console, "lvHome").Items[0].Tag;
		}

		private BusObjScopePane Pane { get { return (BusObjScopePane) _module.ModuleScopePane; } }

		/// <summary>Answers the message boxes in turn (then OK) and closes a progress window once its run ended; returns captions and steps seen.</summary>
		private static List<string> Answer(params DialogResult[] pAnswers)
		{
			List<string> seen = new List<string>();
			Queue<DialogResult> answers = new Queue<DialogResult>(pAnswers);
			Timer timer = new Timer();
			timer.Interval = 200;
			timer.Tick += delegate
			{
				foreach (Form f in new List<Form>(System.Linq.Enumerable.Cast<Form>(Application.OpenForms)))
				{
					if (f.Modal && f.GetType().Name == "MessageBoxForm") { seen.Add(f.Text); f.DialogResult = answers.Count > 0 ? answers.Dequeue() : DialogResult.OK; return; }
				}
				foreach (Form f in new List<Form>(System.Linq.Enumerable.Cast<Form>(Application.OpenForms)))
				{
					if (f.GetType().Name == "AdxFrmProgress" && CoreUi.Find<Button>(f, "btCancel").DialogResult == DialogResult.Cancel)
					{
						foreach (ListViewItem step in CoreUi.Find<ListView>(f, "listView1").Items) seen.Add(step.Text + "=" + step.SubItems[1].Text);
						f.DialogResult = DialogResult.Cancel;
					}
				}
			};
			timer.Start();
			return seen;
		}

		private XmlDocument Add()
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
			Pane.NewBusObj(null, null);
			return Click("BO1");
		}

		/// <summary>Selects the tree node whose text starts with pText and double-clicks it.</summary>
		private XmlDocument Click(string pText, bool pOpen = true)
		{
			TreeNode node = Node(CoreUi.Find<TreeView>(_console, "tvScope").Nodes, pText);
			node.TreeView.SelectedNode = node;
			if (pOpen) ((IModuleScopeElement) node.Tag).moduleScopeElementDoubleClick();
			return (XmlDocument) ((IModuleScopeElement) node.Tag).Tag;
		}

		private static TreeNode Node(TreeNodeCollection pNodes, string pText)
		{
			foreach (TreeNode n in pNodes)
			{
				if (n.Text.StartsWith(pText)) return n;
				TreeNode found = Node(n.Nodes, pText);
				if (found != null) return found;
			}
			return null;
		}

		[Fact]
		public void AddDeleteRefreshKeepTheServerList()
		{
			Add();
			string list = File.ReadAllText(Path.Combine(Config.CONFIGHOME, "busobjs.xml"));
			Assert.Contains("<configpath>" + BoPath + "</configpath>", list);
			Assert.Single(Pane.Elements);
			Pane.RefreshBusObj(null, null);
			Assert.Single(Pane.Elements);
			Click("BO1", false);
			Pane.DelBusObj(null, null);
			Assert.Empty(Pane.Elements);
			Assert.DoesNotContain("BO1", File.ReadAllText(Path.Combine(Config.CONFIGHOME, "busobjs.xml")));
		}
	}
}
