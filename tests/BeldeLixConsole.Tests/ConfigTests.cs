using System.IO;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class ConfigTests
	{
		public ConfigTests() { TestHost.Init(); }

		[Fact]
		public void FreshHomeGetsDefaultGlobalConfig()
		{
			Config cfg = Config.getConfig();
			string file = Path.Combine(TestHost.Root, "home/.brightleaf/console/config.xml");
			Assert.True(File.Exists(file));
			Assert.Equal("Eng", cfg.getValue("config.global.resources.language.lang"));
		}

		[Fact]
		public void ModuleConfigReadsItsFileAndSavesWhatWasSet()
		{
			string dir = Path.Combine(TestHost.Root, "home/.brightleaf/console");
			Config.getConfig();
			File.WriteAllText(Path.Combine(dir, "cfgtest.xml"), "<config><cfgtest><alpha><beta>one</beta></alpha></cfgtest></config>");
			Config cfg = Config.getConfig("cfgtest");
			Assert.Equal("one", cfg.getValue("config.cfgtest.alpha.beta"));
			cfg.addValue("config.cfgtest.alpha.gamma", "two");
			Assert.True(cfg.saveConfig());
			Assert.Contains("<gamma>two</gamma>", File.ReadAllText(Path.Combine(dir, "cfgtest.xml")));
		}

		[Fact]
		public void TextsComeFromTheLanguageFileAndUnknownIdsShowAsId()
		{
			Config cfg = Config.getConfig();
			Assert.Equal("Version", RessourceHelper.getText(cfg).getText("lblVersion"));
			Assert.Equal("@noSuchText", RessourceHelper.getText(cfg).getText("noSuchText"));
		}

		[Fact]
		public void TracesKeepWhatTheyAreGiven()
		{
			Config.getConfig();
			MemoryTrace mem = (MemoryTrace) TraceFactory.getTrace("memory");
			mem.setLevel(0);
			mem.error("memory line");
			Assert.Contains("memory line", mem.getTraceContent());

			string file = Path.Combine(TestHost.Root, "trace.tra");
			ITrace ft = TraceFactory.getTrace("file", file);
			ft.setLevel(0);
			ft.error("file line");
			Assert.Contains("file line", File.ReadAllText(file));
		}
	}
}
