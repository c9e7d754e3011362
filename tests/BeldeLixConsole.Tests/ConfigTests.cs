/*
 * Checks that configuration, texts and traces keep and return what they are given.
 * Config.getConfig leaves config.xml under home/.brightleaf/console with English as the language.
 * A module config named cfgtest is read from its own file in that folder, and its keys follow the
 * element path. Text lookups fall back to @ plus the id, and a second language is read from a file
 * beside the first. Memory and file traces keep the lines written to them.
 */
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
			// Called first so that the console folder exists before cfgtest.xml is written into
			// it.
			Config.getConfig();
			File.WriteAllText(Path.Combine(dir, "cfgtest.xml"), "<config><cfgtest><alpha><beta>one</beta></alpha></cfgtest></config>");
			Config cfg = Config.getConfig("cfgtest");
			// The key maps element by element: config.cfgtest.alpha.beta is the beta element
			// inside alpha inside cfgtest.
			Assert.Equal("one", cfg.getValue("config.cfgtest.alpha.beta"));
			// gamma is a new key; saveConfig must add it to the file.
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

			// another language is read from its own file beside the first
			string dir = Directory.CreateDirectory(Path.Combine(TestHost.Root, "languages")).FullName;
			foreach (string lang in new[] { "Eng", "Fra" })
				File.WriteAllText(Path.Combine(dir, lang + ".xml"), "<NewDataSet><txts><txt id=\"lblVersion\">" + lang + "</txt></txts></NewDataSet>");
			BeldeLix.Console.Resources.Texts.IText texts = (BeldeLix.Console.Resources.Texts.IText) typeof(RessourceHelper).Assembly
				.GetType("BeldeLix.Console.Resources.Texts.TextFactory").GetMethod("getTextHelper").Invoke(null, new object[] { "xmlfile", Path.Combine(dir, "Eng.xml") });
			Assert.True(texts.setLang("Fra"));
			Assert.Equal("Fra", texts.getText("lblVersion"));
		}

		[Fact]
		public void TracesKeepWhatTheyAreGiven()
		{
			Config.getConfig();
			MemoryTrace mem = (MemoryTrace) TraceFactory.getTrace("memory");
			// At level 0 the error line is expected to be kept.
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
