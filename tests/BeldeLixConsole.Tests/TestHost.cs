using System;
using System.IO;

namespace BeldeLix.Console.Tests
{
	/// <summary>
	/// One HOME and one stand-in host folder for the whole test run, set before Config is first touched
	/// (Config reads HOME once, in its static constructor).
	/// </summary>
	public static class TestHost
	{
		public static readonly string Root;
		public static readonly string AdxDir;
		public const string User = "tester";
		public const string Password = "s3cret";

		static TestHost()
		{
			Root = Path.Combine(Path.GetTempPath(), "beldelix-tests-" + Guid.NewGuid().ToString("N"));
			AdxDir = Path.Combine(Root, "adxdir");
			Directory.CreateDirectory(Path.Combine(AdxDir, "inst"));
			Environment.SetEnvironmentVariable("HOME", Path.Combine(Root, "home"));
			Environment.SetEnvironmentVariable("BELDELIX_HOST_ADXDIR", AdxDir);
			Environment.SetEnvironmentVariable("BELDELIX_HOST_USER", User);
			Environment.SetEnvironmentVariable("BELDELIX_HOST_PASSWORD", Password);
		}

		public static void Init() { }
	}
}
