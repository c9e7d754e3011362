// Stand-in for the application server's search-publication program PATCHASR (labels PUBLI and DEPUBLI), which
// the search-server module calls through the application-server client for one folder of a solution.
// The application-server stand-in runs <ADXDIR>/pgm/PATCHASR.sh (pgm/PATCHASR.sh here: copy it there), which
// hands its arguments to this program: FOLDER (the session's folder), the label, then the call's values
// (folder id, "", "", ""). It finds the solution's FOLDERS.xml under ADXDIR whose root folder is FOLDER and
// that lists the folder, sets the folder's PUBLIASEAR flag (YES for PUBLI, NO for DEPUBLI) and answers
// "1=1" (done) or "1=0" (not found), with a message in value 2 and the folder in value 3.
using System;
using System.IO;
using System.Xml;

namespace BeldeLix.Stubs.ExaleadHostTools
{
	public static class PatchAsr
	{
		public static int Main(string[] args)
		{
			if (args.Length < 3 || (args[1] != "PUBLI" && args[1] != "DEPUBLI"))
			{
				Console.Error.WriteLine("usage: PATCHASR FOLDER PUBLI|DEPUBLI folder");
				return 2;
			}
			string root = args[0], label = args[1], folder = args[2];
			string adxDir = Environment.GetEnvironmentVariable("ADXDIR") ?? ".";
			foreach (string file in Directory.GetFiles(adxDir, "FOLDERS.xml", SearchOption.AllDirectories))
			{
				XmlDocument doc = new XmlDocument();
				try { doc.Load(file); } catch (XmlException) { continue; }
				XmlElement rootFolder = (XmlElement) doc.SelectSingleNode("/INFOFOLDERS/ACTUAL/FOLDER[@ID='" + root + "' and not(@MOTH1) and not(@HIST)]");
				XmlElement target = (XmlElement) doc.SelectSingleNode("/INFOFOLDERS/ACTUAL/FOLDER[@ID='" + folder + "']");
				if (rootFolder == null || target == null) continue;
				XmlElement flag = (XmlElement) target.SelectSingleNode("PUBLIASEAR") ?? (XmlElement) target.AppendChild(doc.CreateElement("PUBLIASEAR"));
				flag.InnerText = label == "PUBLI" ? "YES" : "NO";
				doc.Save(file);
				Console.WriteLine("1=1");
				Console.WriteLine("2=" + (label == "PUBLI" ? "Folder published on the search server" : "Folder unpublished from the search server"));
				Console.WriteLine("3=" + folder);
				return 0;
			}
			Console.WriteLine("1=0");
			Console.WriteLine("2=Folder " + folder + " not found in the solution of " + root);
			Console.WriteLine("3=" + folder);
			return 0;
		}
	}
}
