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
			// Mono now and then paints the progress dialog's help link with a link region it has not measured (ArgumentNullException in
			// LinkLabelPainter.Draw), or fails a drawing call (GDI+ InvalidParameter): with no handler Mono ends the application (every
			// window closed under the running job). Only such paint glitches are let pass; a repaint follows.
			System.Windows.Forms.Application.ThreadException += (s, e) => { if (!e.Exception.StackTrace.Contains("WmPaint")) throw e.Exception; };
		}

		public static void Init() { }
	}
}
