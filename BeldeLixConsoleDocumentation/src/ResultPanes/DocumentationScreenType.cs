namespace BeldeLix.Console.Documentation.ResultPanes
{
	/// <summary>
	/// Kinds of screen shown by the documentation result panes.
	/// </summary>
	public enum DocumentationScreenType {
		/// <summary>
		/// Documentation disponible
		/// </summary>
		DOCUMENTATION,

		/// <summary>
		/// Recherche de documentation et publications
		/// </summary>
		PUBLICATIONS
	}//class

}//namespace
