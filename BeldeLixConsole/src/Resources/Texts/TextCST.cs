/*
 * String keys naming the text source types, plus the file extension used for XML text files.
 */
using System;

namespace BeldeLix.Console.Resources.Texts
{
	/**
	 * Constantes.
	 */
	public class TextCST
	{
		public const string CSTTYPEXMLFILE = "xmlfile";
		public const string CSTTEXTXMLFILEEXT = ".xml";

		public const string CSTTYPEPROPERTIESFILE = "propertiesfile";
	}
}
