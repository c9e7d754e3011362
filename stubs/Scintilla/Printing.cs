// Stand-in for the Scintilla printing classes (ScintillaNET's PrintDocument and PageSettings).
// Only what the console calls: the document is built on the editor and given page settings; nothing prints it.
namespace Scintilla.Printing
{
	public class PageSettings : System.Drawing.Printing.PageSettings
	{
	}

	/// <summary>Print document of an editor control.</summary>
	public class PrintDocument : System.Drawing.Printing.PrintDocument
	{
		private readonly ScintillaControl _editor;

		public PrintDocument(ScintillaControl pEditor)
		{
			_editor = pEditor;
		}
	}
}
