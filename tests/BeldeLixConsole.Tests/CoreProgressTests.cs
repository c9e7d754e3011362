/*
 * TwoSteps stands in for a configurator. On launch it writes one trace line, sets a progress
 * document of two steps with statuses ok and warn, and raises ProgressChanged. The test shows
 * AdxFrmProgress as a dialog and answers its closing message box. It then checks the step list,
 * the trace text and that trace updates ran on the test's own thread.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class CoreProgressTests
	{
		public CoreProgressTests() { TestHost.Init(); }

		/// <summary>A configurator of two steps, the second ending in a warning.</summary>
		private class TwoSteps : IAdxConfigurator
		{
			private XmlDocument _progress;
			private MonitoredMemoryTrace _trace = new MonitoredMemoryTrace();
			public event EventHandler ProgressChanged;
			public XmlDocument XmlProgress { get { return _progress; } }
			public string ConfiguratorParameters { get { return "target=SOL1"; } }
			public IMonitoredTrace ConfiguratorTrace { get { return _trace; } }

			public void LaunchConfigurator()
			{
				_trace.info("copying files");
				XmlDocument doc = new XmlDocument();
				doc.LoadXml("<progress><step><task>Copy</task><status>ok</status></step><step><task>Check</task><status>warn</status></step></progress>");
				// The document is stored before the event is raised, so XmlProgress is already
				// filled when handlers read it.
				_progress = doc;
				ProgressChanged(this, EventArgs.Empty);
			}
		}

		[Fact]
		public void RunsTheConfiguratorAndShowsItsSteps()
		{
			AdxFrmProgress frm = new AdxFrmProgress(new TwoSteps(), Config.getConfig());
			// the configurator's trace reaches the window on the window's own thread (Mono crashes in painting otherwise)
			int traced = 0;
			// The thread id of the last text change is kept and compared with the test thread
			// after the dialog closes.
			CoreUi.Find<Control>(frm, "textBox3").TextChanged += delegate { traced = System.Threading.Thread.CurrentThread.ManagedThreadId; };
			// the closing message box, then the dialog itself
			CoreUi.OnModal("MessageBoxForm", f => { f.DialogResult = DialogResult.OK; frm.DialogResult = DialogResult.Cancel; });
			frm.ShowDialog();
			ListView steps = CoreUi.Find<ListView>(frm, "listView1");
			Assert.Equal(2, steps.Items.Count);
			Assert.Equal("Copy", steps.Items[0].Text);
			// A step status of ok shows as Success, and warn shows as Warning.
			Assert.Equal("Success", steps.Items[0].SubItems[1].Text);
			Assert.Equal("Warning", steps.Items[1].SubItems[1].Text);
			Assert.Contains("copying files", frm.StrTrace);
			Assert.Equal(System.Threading.Thread.CurrentThread.ManagedThreadId, traced);
		}
	}
}
