// Stand-in for the application server's own folder bookkeeping on its host (this machine): the folder list
// <application path>/FOLDERS.xml (/INFOFOLDERS/ACTUAL/FOLDER[@ID] with MOTH1, VERSION, RELEASE, PATCH, UPDATE,
// LANGS) and each folder's publication copy <application path>/X3_PUB/<folder>.
// - The runtime listener (adxd -s, the application server's process) keeps FOLDERS.xml of its application (the
//   A: volume of its adxvolumes) while that application is configured with it as main runtime: once the file is
//   missing (the application configuration deletes it) it is written again with the main folder (the last part
//   of application.folders.flddirmain) in the main runtime's language (runtime.adxd.adxlan).
// - The programs pgm/AINSTCONS.sh (INIT_CONSOLE <folder>) and pgm/VALCSTWEB.sh (CREFOLDERS) run it as
//   `adxd.exe -p <session folder> <label> [folder]`: the application is the configured one of this host
//   (inst/adxinstalls.xml) whose main folder is the session's; the folder (for CREFOLDERS every folder directory
//   of that application with an APL.ini not listed yet) is listed with its mother (adxmother(0)) and language
//   (adxlan) from its APL.ini, and gets its publication copy. INIT_CONSOLE answers 0=<folder>, 1=1 (done) or 0,
//   2=<its trace file>.
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace BeldeLix.Stubs.HostTools
{
	static class AppServer
	{
		/// <summary>The application's path, main folder and its language when it is configured; null otherwise.</summary>
		static string[] Application(string pPath)
		{
			XmlDocument sol = new XmlDocument();
			try { sol.Load(Path.Combine(pPath, "solution.xml")); } catch (Exception) { return null; }
			string status = Value(sol, "APPLICATION", "component.application.installstatus"), main = Value(sol, "APPLICATION", "application.folders.flddirmain");
			if (status.ToLower() != "active" || main == "") return null;
			return new[] { pPath.TrimEnd('/'), main.TrimEnd('/').Substring(main.TrimEnd('/').LastIndexOf('/') + 1).ToUpper(), Value(sol, "RUNTIME'][@type='MAIN", "runtime.adxd.adxlan"),
				Value(sol, "RUNTIME'][@type='MAIN", "component.runtime.path").TrimEnd('/') };
		}

		static string Value(XmlDocument pDoc, string pFamily, string pKey)
		{
			XmlNode node = pDoc.SelectSingleNode("//module[@family='" + pFamily + "']/" + pKey);
			return node == null ? "" : node.InnerText.Trim();
		}

		/// <summary>Keeps FOLDERS.xml of the application whose main runtime is pRuntime (its directory) while it runs.</summary>
		public static void Keep(string pRuntime)
		{
			while (true)
			{
				try
				{
					string volumes = Path.Combine(pRuntime, "adxvolumes");
					Match a = File.Exists(volumes) ? Regex.Match(File.ReadAllText(volumes), "^A:(.*)$", RegexOptions.Multiline) : Match.Empty;
					string[] app = a.Success ? Application(a.Groups[1].Value.Trim()) : null;
					if (app != null && app[3] == pRuntime.TrimEnd('/') && !File.Exists(Path.Combine(app[0], "FOLDERS.xml"))) Folders(app).Save(Path.Combine(app[0], "FOLDERS.xml"));
				}
				catch (Exception) { }
				System.Threading.Thread.Sleep(200);
			}
		}

		/// <summary>The application's folder list, with its main folder first when the file is missing.</summary>
		static XmlDocument Folders(string[] pApp)
		{
			XmlDocument doc = new XmlDocument();
			string file = Path.Combine(pApp[0], "FOLDERS.xml");
			if (File.Exists(file)) doc.Load(file);
			else
			{
				doc.LoadXml("<INFOFOLDERS><ACTUAL/></INFOFOLDERS>");
				Add(doc, pApp[1], null, pApp[2]);
			}
			return doc;
		}

		static void Add(XmlDocument pDoc, string pFolder, string pMother, string pLangs)
		{
			XmlNode actual = pDoc.SelectSingleNode("/INFOFOLDERS/ACTUAL");
			XmlNode old = actual.SelectSingleNode("FOLDER[@ID='" + pFolder + "']");
			if (old != null) actual.RemoveChild(old);
			XmlElement folder = (XmlElement) actual.AppendChild(pDoc.CreateElement("FOLDER"));
			folder.SetAttribute("ID", pFolder);
			if (!string.IsNullOrEmpty(pMother)) folder.SetAttribute("MOTH1", pMother);
			foreach (string child in new[] { "VERSION", "RELEASE", "PATCH", "UPDATE", "LANGS" }) folder.AppendChild(pDoc.CreateElement(child));
			folder["LANGS"].InnerText = pLangs;
		}

		/// <summary>Lists one folder of the application from its APL.ini and makes its publication copy.</summary>
		static void Register(XmlDocument pDoc, string[] pApp, string pFolder)
		{
			string apl = File.ReadAllText(Path.Combine(pApp[0], pFolder, "APL.ini"));
			Match mother = Regex.Match(apl, "^adxmother\\(0\\) *= *\"([^\"]*)\"", RegexOptions.Multiline), lan = Regex.Match(apl, "^adxlan *= *\"([^\"]*)\"", RegexOptions.Multiline);
			XmlNode main = pDoc.SelectSingleNode("//FOLDER[@ID='" + pApp[1] + "']/LANGS");
			string langs = lan.Success ? lan.Groups[1].Value : main != null ? main.InnerText : pApp[2];
			Add(pDoc, pFolder, mother.Success && mother.Groups[1].Value != pFolder ? mother.Groups[1].Value : pApp[1], langs);
			string pub = Path.Combine(pApp[0], "X3_PUB", pFolder);
			Directory.CreateDirectory(pub);
			File.WriteAllText(Path.Combine(pub, "index.htm"), "<html><body>" + pFolder + " (" + langs + ")</body></html>\n");
		}

		/// <summary>A program call: pArgs = -p, session folder, label, values.</summary>
		public static int Program(string[] pArgs)
		{
			string adxDir = Environment.GetEnvironmentVariable("ADXDIR") ?? ".", label = pArgs[2], folder = pArgs.Length > 3 ? pArgs[3] : "";
			XmlDocument inst = new XmlDocument();
			inst.Load(Path.Combine(adxDir, "inst/adxinstalls.xml"));
			bool done = false;
			foreach (XmlNode path in inst.SelectNodes("//module[@family='APPLICATION']/component.application.path"))
			{
				string[] app = Application(path.InnerText.Trim());
				if (app == null || app[1] != pArgs[1]) continue;
				XmlDocument doc = Folders(app);
				if (label == "INIT_CONSOLE" && File.Exists(Path.Combine(app[0], folder, "APL.ini")))
				{
					Register(doc, app, folder);
					done = true;
				}
				else if (label == "CREFOLDERS")
				{
					foreach (string dir in Directory.GetDirectories(app[0]))
						if (File.Exists(Path.Combine(dir, "APL.ini")) && doc.SelectSingleNode("//FOLDER[@ID='" + Path.GetFileName(dir) + "']") == null) Register(doc, app, Path.GetFileName(dir));
					done = true;
				}
				else continue;
				doc.Save(Path.Combine(app[0], "FOLDERS.xml"));
				break;
			}
			if (label != "INIT_CONSOLE") return done ? 0 : 1;
			string trace = Path.Combine(adxDir, "tmp", "INIT_CONSOLE_" + folder + ".tra");
			File.WriteAllText(trace, done ? "Folder " + folder + " initialised\n" : "Folder " + folder + " not found in an application of " + pArgs[1] + "\n");
			Console.WriteLine("0=" + folder);
			Console.WriteLine("1=" + (done ? "1" : "0"));
			Console.WriteLine("2=" + trace);
			return 0;
		}
	}
}
