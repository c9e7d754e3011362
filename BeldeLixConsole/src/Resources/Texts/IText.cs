namespace BeldeLix.Console.Resources.Texts
{
	/// <summary>
	/// Source of localized texts.
	/// </summary>
	public interface IText
	{
		/// <summary>
		/// Language codes such as "eng", matching the language file names.
		/// </summary>
		bool	setLang(string pstrLang);
		string	getLang();
		string	getText(string pstrTextID);
	}
}
