/*
 * Two property attributes: one holds a command-line switch name and description, the other an
 * alias. Each only stores its constructor arguments and returns them through read-only properties.
 */
using System;

namespace BeldeLix.Console.Launcher
{
	[AttributeUsage(AttributeTargets.Property)]
	public class CommandLineSwitchAttribute : Attribute
	{
		private string m_name = "";
		private string m_description = "";

		public CommandLineSwitchAttribute(string name, string description)
		{
			m_name = name;
			m_description = description;
		}

		public string Name
		{
			get { return m_name; }
		}

		public string Description
		{
			get { return m_description; }
		}
	}

	[AttributeUsage(AttributeTargets.Property)]
	public class CommandLineAliasAttribute : Attribute
	{
		protected string m_Alias = "";

		public CommandLineAliasAttribute(string @alias)
		{
			m_Alias = @alias;
		}

		public string Alias
		{
			get { return m_Alias; }
		}
	}
}
