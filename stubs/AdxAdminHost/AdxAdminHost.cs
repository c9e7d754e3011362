// Stand-in for the component admin script (<component>/TOOLS/ADXADMIN/adxadmin.sh) on a remote host.
// Here this machine is the host: the seed script stubs/host/TOOLS/ADXADMIN/adxadmin.sh runs this program
// (out/hostbin/adxadmin.exe) with the script's own arguments:
//   adxadmin.sh -l <lang> -t <component path> -d <component path> -p <request file> -r <reply file> [-n 100] [-dir_log <dir>]
// It reads the x3webadmin request  <x3webadmin><request id="..."><data>...</data></request></x3webadmin>
// and writes the reply             <x3webadmin><reply id="..." status="ok"><data>...</data></reply></x3webadmin>
// or, when the request fails,      <x3webadmin><reply id="..." status="error"><error>message</error></reply></x3webadmin>
// (the message also goes to stderr and the exit code is 1).
// The component's state is kept in <component path>/TOOLS/ADXADMIN/state/*.xml; what was set is what is got.
// The parameter definitions and services come from seed/<FAMILY>.xml next to this program; the family is read
// from <component path>/TOOLS/ADXADMIN/family if present, else from the module of $ADXDIR/inst/adxinstalls.xml
// whose component.<family>.path is the component path.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace BeldeLix.Stubs.AdxAdminHost
{
	/// <summary>A request the component refuses; answered as an error reply.</summary>
	class AdminError : Exception
	{
		public AdminError(string message) : base(message) { }
	}

	static class Program
	{
		static int Main(string[] args)
		{
			Dictionary<string, string> opts = new Dictionary<string, string>();
			for (int i = 0; i + 1 < args.Length; i += 2)
				opts[args[i]] = args[i + 1];
			string reqFile, replyFile, dir;
			opts.TryGetValue("-p", out reqFile);
			opts.TryGetValue("-r", out replyFile);
			if (!opts.TryGetValue("-d", out dir)) opts.TryGetValue("-t", out dir);
			if (reqFile == null || replyFile == null || dir == null)
			{
				Console.Error.WriteLine("usage: adxadmin.sh -l <lang> -t <component path> -d <component path> -p <request file> -r <reply file> [-n <n>] [-dir_log <dir>]");
				return 2;
			}

			string id = "";
			XmlDocument reply = new XmlDocument();
			XmlElement root = reply.CreateElement("x3webadmin");
			reply.AppendChild(root);
			XmlElement rep = reply.CreateElement("reply");
			root.AppendChild(rep);
			int rc = 0;
			try
			{
				XmlDocument req = new XmlDocument();
				req.Load(reqFile);
				XmlElement request = req.SelectSingleNode("/x3webadmin/request") as XmlElement;
				if (request == null) throw new AdminError("not an x3webadmin request: " + reqFile);
				id = request.GetAttribute("id");
				XmlElement data = request["data"] ?? req.CreateElement("data");
				XmlElement outData = reply.CreateElement("data");
				new Component(dir).Answer(id, data, outData);
				rep.SetAttribute("id", id);
				rep.SetAttribute("status", "ok");
				rep.AppendChild(outData);
			}
			catch (Exception e)
			{
				rep.SetAttribute("id", id);
				rep.SetAttribute("status", "error");
				rep.AppendChild(reply.CreateElement("error")).InnerText = e.Message;
				Console.Error.WriteLine(e.Message);
				rc = 1;
			}
			using (XmlTextWriter w = new XmlTextWriter(replyFile, new UTF8Encoding(false)))
				reply.Save(w);
			return rc;
		}
	}

	/// <summary>One installed component: its seed (by family) and its state files.</summary>
	class Component
	{
		readonly string _dir;
		readonly string _stateDir;

		public Component(string dir)
		{
			_dir = Path.GetFullPath(dir).TrimEnd('/');
			_stateDir = Path.Combine(_dir, "TOOLS/ADXADMIN/state");
		}

		/// <summary>Fills outData with the answer to the request id, changing the state as asked.</summary>
		public void Answer(string id, XmlElement data, XmlElement outData)
		{
			XmlDocument doc = outData.OwnerDocument;
			switch (id)
			{
				case "getrepository":
					foreach (XmlNode n in Seed("repository").ChildNodes) outData.AppendChild(doc.ImportNode(n, true));
					break;
				case "getconfig":
					// Every parameter of the repository, at its default until set; then anything else that was set.
					XmlElement config = Load("config");
					foreach (XmlElement p in Seed("repository").SelectNodes("params/param"))
					{
						XmlNode def = p["default"] ?? p["valueinit"];
						outData.AppendChild(doc.CreateElement(p.GetAttribute("id"))).InnerText = def != null ? def.InnerText : "";
					}
					foreach (XmlElement v in config.SelectNodes("*"))
					{
						XmlNode old = outData[v.LocalName];
						if (old != null) old.InnerText = v.InnerText; else outData.AppendChild(doc.ImportNode(v, true));
					}
					break;
				case "setconfig":
					XmlElement cfg = Load("config");
					foreach (XmlElement v in data.SelectNodes("*"))
					{
						XmlNode old = cfg[v.LocalName];
						if (old != null) cfg.RemoveChild(old);
						cfg.AppendChild(cfg.OwnerDocument.ImportNode(v, true));
					}
					Save("config", cfg);
					break;
				case "resetcomponent":
					File.Delete(StateFile("config"));
					break;
				case "getservices":
					XmlElement states = Load("services");
					XmlElement services = doc.CreateElement("services");
					outData.AppendChild(services);
					foreach (XmlElement s in Seed("services").SelectNodes("service"))
					{
						XmlElement svc = (XmlElement)services.AppendChild(doc.ImportNode(s, true));
						XmlElement st = ById(states, "service", s.GetAttribute("id"));
						string status = st != null ? st.GetAttribute("status") : "stop";
						XmlElement state = (XmlElement)svc.AppendChild(doc.CreateElement("state"));
						state.SetAttribute("status", status);
						state.AppendChild(doc.CreateElement("info")).InnerText = (status == "run" ? "running" : "stopped")
							+ (st != null && st.GetAttribute("params") != "" ? " (" + st.GetAttribute("params") + ")" : "");
					}
					break;
				case "start":
				case "stop":
					XmlElement svcStates = Load("services");
					XmlElement known = Seed("services");
					foreach (XmlElement s in data.SelectNodes("services/service"))
					{
						string sid = s.GetAttribute("id");
						if (ById(known, "service", sid) == null) throw new AdminError("unknown service: " + sid);
						XmlElement st = ById(svcStates, "service", sid) ?? (XmlElement)svcStates.AppendChild(svcStates.OwnerDocument.CreateElement("service"));
						st.SetAttribute("id", sid);
						st.SetAttribute("status", id == "start" ? "run" : "stop");
						st.SetAttribute("params", id == "start" ? s.GetAttribute("params") : "");
					}
					Save("services", svcStates);
					break;
				case "getx3world":
				case "getadxsols":
					XmlNode sols = Load(id.Substring(3)).SelectSingleNode("solutions");
					outData.AppendChild(sols != null ? doc.ImportNode(sols, true) : doc.CreateElement("solutions"));
					break;
				case "setx3world":
				case "setadxsols":
					XmlElement world = Load(id.Substring(3));
					world.RemoveAll();
					XmlNode given = data.SelectSingleNode("solutions");
					world.AppendChild(given != null ? world.OwnerDocument.ImportNode(given, true) : world.OwnerDocument.CreateElement("solutions"));
					Save(id.Substring(3), world);
					break;
				case "poolgetrepository":
					foreach (XmlNode n in Seed("poolrepository").ChildNodes) outData.AppendChild(doc.ImportNode(n, true));
					break;
				case "poolgetdef":
				case "poolgetstate":
					Seed("poolrepository");
					XmlElement adm = (XmlElement)outData.AppendChild(doc.CreateElement("admreply"));
					foreach (XmlElement e in Load("pools").SelectNodes("entries"))
					{
						XmlElement copy = (XmlElement)doc.ImportNode(e, id == "poolgetdef");
						if (id == "poolgetdef") { copy.RemoveAttribute("state"); copy.RemoveAttribute("prevstate"); }
						else copy.RemoveAttribute("prevstate");
						adm.AppendChild(copy);
					}
					break;
				case "poolsetdef":
					Seed("poolrepository");
					XmlElement defs = Load("pools");
					foreach (XmlElement e in data.SelectNodes("entries"))
					{
						string eid = e.GetAttribute("id");
						if (eid == "") throw new AdminError("pool entry without id");
						XmlElement old = ById(defs, "entries", eid);
						XmlElement def = (XmlElement)defs.OwnerDocument.ImportNode(e, true);
						def.SetAttribute("state", old != null ? old.GetAttribute("state") : PoolStopped);
						if (old != null) defs.ReplaceChild(def, old); else defs.AppendChild(def);
					}
					Save("pools", defs);
					break;
				case "pooldeldef":
				case "poolstart":
				case "poolstop":
				case "poollock":
				case "poolunlock":
					Seed("poolrepository");
					XmlElement pools = Load("pools");
					foreach (XmlElement e in data.SelectNodes("entries"))
					{
						XmlElement entry = ById(pools, "entries", e.GetAttribute("id"));
						if (entry == null) throw new AdminError("unknown pool entry: " + e.GetAttribute("id"));
						if (id == "pooldeldef") pools.RemoveChild(entry);
						else if (id == "poollock")
						{
							if (entry.GetAttribute("state") != PoolLocked) entry.SetAttribute("prevstate", entry.GetAttribute("state"));
							entry.SetAttribute("state", PoolLocked);
						}
						else if (id == "poolunlock")
						{
							entry.SetAttribute("state", entry.GetAttribute("prevstate") != "" ? entry.GetAttribute("prevstate") : PoolStopped);
							entry.RemoveAttribute("prevstate");
						}
						else entry.SetAttribute("state", id == "poolstart" ? PoolStarted : PoolStopped);
					}
					Save("pools", pools);
					break;
				default:
					throw new AdminError("unknown request id: '" + id + "'");
			}
		}

		// Pool states as the web-services pane reads them: 1 stopped, 11 started, 6 locked.
		const string PoolStopped = "1", PoolStarted = "11", PoolLocked = "6";

		static XmlElement ById(XmlElement parent, string name, string id)
		{
			foreach (XmlElement e in parent.SelectNodes(name))
				if (e.GetAttribute("id") == id) return e;
			return null;
		}

		string StateFile(string name)
		{
			return Path.Combine(_stateDir, name + ".xml");
		}

		/// <summary>Root element of a state file (an empty one when the file is not there yet).</summary>
		XmlElement Load(string name)
		{
			XmlDocument d = new XmlDocument();
			if (File.Exists(StateFile(name))) d.Load(StateFile(name));
			else d.AppendChild(d.CreateElement(name));
			return d.DocumentElement;
		}

		void Save(string name, XmlElement root)
		{
			Directory.CreateDirectory(_stateDir);
			root.OwnerDocument.Save(StateFile(name));
		}

		/// <summary>A section of the family's seed: repository, services or poolrepository.</summary>
		XmlElement Seed(string section)
		{
			string family = Family();
			string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed", family + ".xml");
			if (!File.Exists(file)) throw new AdminError("no admin seed for component family " + family);
			XmlDocument d = new XmlDocument();
			d.Load(file);
			XmlElement e = d.DocumentElement[section];
			if (e == null) throw new AdminError("component family " + family + " has no " + section);
			return e;
		}

		string Family()
		{
			string marker = Path.Combine(_dir, "TOOLS/ADXADMIN/family");
			if (File.Exists(marker)) return File.ReadAllText(marker).Trim().ToUpperInvariant();
			string adxdir = Environment.GetEnvironmentVariable("ADXDIR");
			string installs = adxdir == null ? null : Path.Combine(adxdir, "inst/adxinstalls.xml");
			if (installs != null && File.Exists(installs))
			{
				XmlDocument d = new XmlDocument();
				d.Load(installs);
				foreach (XmlElement m in d.SelectNodes("//module[@family]"))
					foreach (XmlElement k in m.SelectNodes("*[starts-with(name(),'component.')]"))
						if (k.LocalName.EndsWith(".path") && k.InnerText.Trim() != "" && Path.GetFullPath(k.InnerText.Trim()).TrimEnd('/') == _dir)
							return m.GetAttribute("family").ToUpperInvariant();
			}
			throw new AdminError("component family unknown for " + _dir + ": no module with this path in $ADXDIR/inst/adxinstalls.xml and no TOOLS/ADXADMIN/family file");
		}
	}
}
