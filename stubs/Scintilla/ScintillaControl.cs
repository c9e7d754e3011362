// Stand-in for the Scintilla editor control (ScintillaNET, native SciLexer.dll), which can't be had here.
// A plain multi-line text box with the members the console calls; the SciTE configuration is read
// (languages by file extension) but no syntax colouring is drawn.
using System.Windows.Forms;
using Scintilla.Configuration;

namespace Scintilla
{
	/// <summary>The editor control: a plain text box.</summary>
	public class ScintillaControl : TextBox
	{
		private readonly string _lexerPath;

		/// <summary>pLexerPath names SciLexer.dll for the real control; kept, not loaded.</summary>
		public ScintillaControl(string pLexerPath)
		{
			_lexerPath = pLexerPath;
			Multiline = true;
			AcceptsReturn = true;
			AcceptsTab = true;
			WordWrap = false;
			ScrollBars = ScrollBars.Both;
			Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 9F);
		}

		public ScintillaConfig Configuration { get; set; }

		/// <summary>Language whose colouring the real control would use.</summary>
		public string ConfigurationLanguage { get; set; }

		public object LegacyConfiguration { get; set; }

		/// <summary>When on, a new line takes the leading blanks of the line it breaks.</summary>
		public bool SmartIndentingEnabled { get; set; }

		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			base.OnKeyPress(e);
			if (e.Handled || !SmartIndentingEnabled || e.KeyChar != '\r') return;
			string before = Text.Substring(0, SelectionStart);
			string line = before.Substring(before.LastIndexOf('\n') + 1);
			string indent = line.Substring(0, line.Length - line.TrimStart(' ', '\t').Length);
			SelectedText = "\r\n" + indent;
			e.Handled = true;
		}
	}
}
