// Stand-in for the Scintilla configuration classes (ScintillaNET's ScintillaConfig and SciTE properties).
// Reads a SciTE .properties file (key=value lines, $(key) references, '\' continuations) and finds
// the language of a file extension from its lexer.<patterns>=<language> entries.
using System.Collections;
using System.IO;
using System.Text.RegularExpressions;
using Scintilla.Configuration.SciTE;

namespace Scintilla.Configuration
{
	/// <summary>Editor configuration built from SciTE properties.</summary>
	public class ScintillaConfig
	{
		private readonly SciTEProperties _properties;

		public ScintillaConfig(SciTEProperties pProperties)
		{
			_properties = pProperties;
		}
	}
}

namespace Scintilla.Configuration.SciTE
{
	/// <summary>The key/value set of SciTE .properties files.</summary>
	public class SciTEProperties
	{
		private readonly Hashtable _values = new Hashtable();

		public void Load(FileInfo pFile)
		{
			string pending = "";
			foreach (string raw in File.ReadAllLines(pFile.FullName))
			{
				string line = pending + raw.Trim();
				pending = "";
				if (line.EndsWith("\\")) { pending = line.TrimEnd('\\'); continue; }
				if (line.Length == 0 || line.StartsWith("#")) continue;
				int eq = line.IndexOf('=');
				if (eq > 0) _values[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
			}
		}

		private string Expand(string pValue, int pDepth)
		{
			if (pValue == null || pDepth > 10) return pValue;
			return Regex.Replace(pValue, @"\$\(([^)]+)\)", m => Expand((string)_values[m.Groups[1].Value], pDepth + 1) ?? "");
		}

		/// <summary>The language whose lexer.* file patterns match "*.ext", or null.</summary>
		public string GetLanguageFromExtension(string pExtension)
		{
			foreach (DictionaryEntry entry in _values)
			{
				string key = (string)entry.Key;
				if (!key.StartsWith("lexer.")) continue;
				foreach (string pattern in Expand(key.Substring(6), 0).Split(';'))
				{
					if (string.Compare(pattern.Trim(), "*." + pExtension, true) == 0) return Expand((string)entry.Value, 0);
				}
			}
			return null;
		}
	}
}
