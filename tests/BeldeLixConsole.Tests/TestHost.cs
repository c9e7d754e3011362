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
		/// <summary>The build's output folder (out/ at the top of the checkout).</summary>
		public static readonly string Out = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(TestHost).Assembly.Location), "../../../out"));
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
			Environment.SetEnvironmentVariable("BELDELIX_STUBS", Out);
			// the program's own start: its handler of Mono's paint glitches (FrmConsole's static constructor), also for tests that open no console
			System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(FrmConsole).TypeHandle);
		}

		/// <summary>Called first by each test: the console an earlier test left open is closed, its answers stopped.</summary>
		public static void Init() { CoreUi.Close(); }
	}
}
