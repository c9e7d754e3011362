using System.IO;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class ConfigTests
	{
		public ConfigTests() { TestHost.Init(); }

		[Fact]
		public void GlobalConfigIsWrittenOnFreshHome()
		{
			Config cfg = Config.getConfig();
			Assert.NotNull(cfg);
			Assert.True(File.Exists(Path.Combine(TestHost.Root, "home/.brightleaf/console/config.xml")));
		}
	}
}
