using System;
using System.Collections;
using System.Reflection;
using System.Text;

namespace BeldeLix.Console.Launcher
{
	/// <summary>
	/// Command-line parser for the launchers. Switches start with '-' or '/' and name a property
	/// of the target by its CommandLineSwitch name or its CommandLineAlias (aliases are
	/// case-sensitive: -a and -A differ). A value follows ':' or '=', or is the next token unless
	/// that token is itself a switch; double quotes keep ';', '=' and blanks inside a value.
	/// Properties are set in command-line order, since their setters do the work. string, int and
	/// bool properties are handled; a bool switch without value is true. Tokens that name no
	/// switch (such as /debug, which Config reads) are left alone.
	/// </summary>
	public class Parser
	{
		private string _commandLine;
		private object _target;
		private Hashtable _names = new Hashtable(StringComparer.OrdinalIgnoreCase);
		private Hashtable _aliases = new Hashtable();

		/// <summary>
		/// pCommandLine is a whole command line: its first token, the program, is skipped.
		/// </summary>
		public Parser(string pCommandLine, object pTarget)
		{
			_commandLine = pCommandLine;
			_target = pTarget;
			foreach (PropertyInfo prop in pTarget.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public))
			{
				CommandLineSwitchAttribute sw = (CommandLineSwitchAttribute) Attribute.GetCustomAttribute(prop, typeof(CommandLineSwitchAttribute), true);
				if (sw == null) continue;
				_names[sw.Name] = prop;
				foreach (CommandLineAliasAttribute al in Attribute.GetCustomAttributes(prop, typeof(CommandLineAliasAttribute), true))
				{
					_aliases[al.Alias] = prop;
				}
			}
		}

		public void Parse()
		{
			ArrayList tokens = Split(_commandLine);
			for (int i = 1; i < tokens.Count; i++)
			{
				string token = (string) tokens[i];
				string value = null;
				PropertyInfo prop = FindSwitch(token, out value);
				if (prop == null) continue;
				if (value == null && prop.PropertyType != typeof(bool) && i + 1 < tokens.Count)
				{
					string dummy;
					if (FindSwitch((string) tokens[i + 1], out dummy) == null)
					{
						value = (string) tokens[++i];
					}
				}
				if (prop.PropertyType == typeof(bool))
				{
					prop.SetValue(_target, value == null || value == "" || bool.Parse(value), null);
				}
				else if (prop.PropertyType == typeof(int))
				{
					prop.SetValue(_target, int.Parse(value), null);
				}
				else
				{
					prop.SetValue(_target, value ?? "", null);
				}
			}
		}

		/// <summary>
		/// The property a token names, with the value attached to it after ':' or '=', if any.
		/// </summary>
		private PropertyInfo FindSwitch(string pToken, out string pValue)
		{
			pValue = null;
			if (pToken.Length < 2 || (pToken[0] != '-' && pToken[0] != '/')) return null;
			string name = pToken.TrimStart('-', '/');
			int sep = name.IndexOfAny(new char[] { ':', '=' });
			if (sep >= 0)
			{
				pValue = name.Substring(sep + 1);
				name = name.Substring(0, sep);
			}
			PropertyInfo prop = (PropertyInfo) _aliases[name];
			return prop != null ? prop : (PropertyInfo) _names[name];
		}

		/// <summary>
		/// Tokens split on blanks outside double quotes; the quotes themselves are dropped.
		/// </summary>
		private static ArrayList Split(string pCommandLine)
		{
			ArrayList tokens = new ArrayList();
			StringBuilder current = null;
			bool quoted = false;
			foreach (char c in pCommandLine)
			{
				if (c == '"')
				{
					quoted = !quoted;
					if (current == null) current = new StringBuilder();
				}
				else if (char.IsWhiteSpace(c) && !quoted)
				{
					if (current != null) tokens.Add(current.ToString());
					current = null;
				}
				else
				{
					if (current == null) current = new StringBuilder();
					current.Append(c);
				}
			}
			if (current != null) tokens.Add(current.ToString());
			return tokens;
		}
	}
}
