namespace BeldeLix.Console.Documentation
{
	/// <summary>
	/// Documentation du module de documentation
	/// </summary>
	public class DocumentationCST
	{
		#region Cst

		/// <summary>
		/// Désactivation du module par configuration
		/// </summary>
		public static readonly string CST_MODULE_DOC_ENABLED_KEY = "config.{0}.module.enabled";

		/// <summary>
		/// Documentation des documentations
		/// </summary>
		public static readonly string CST_MODULE_DICTIONARY_DOCUMENTATION_KEY = "config.{0}.resources.dictionary.documentation";

		/// <summary>
		/// Surcharge du nom de fichier de documentation des documentations
		/// </summary>
		public static readonly string CST_DEFAULT_DICTIONARY_DOCUMENTATION_FILE = "doc_dict.xml";

		/// <summary>
		/// Désactive le bouton de réinitialisation du serveur de documentation à partir de son contexte
		/// </summary>
		public static readonly string CST_MODULE_DOC_FORCERESET_ENABLED_KEY = "config.{0}.configuration.resetenabled";
		#endregion
	}
}
