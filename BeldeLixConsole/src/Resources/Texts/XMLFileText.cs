/*
 * Serves localized texts from an XML file whose name starts with the language code. The
 * constructor takes the language from the file name, and load() rebuilds the path for the current
 * language before parsing. findText() answers ids by XPath, and any failure or unusable text turns
 * into getNotFoundText().
 */
using System;
using System.IO;
using System.Xml;

using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Resources.Texts
{
	internal class XMLFileText : FileText
	{		
		/// <summary>
		/// The id is inserted between single quotes, so an id containing an apostrophe makes the
		/// XPath invalid; the catch then yields the not-found text.
		/// </summary>
		private static readonly string XMLENTRYFORMAT="/NewDataSet/txts/txt[@id='{0}']";

		private XmlDocument _xmlDoc;

		public XMLFileText(string pstrFileName)
		{
			FileInfo		finfo	= new FileInfo(pstrFileName);
			
			setFilename(finfo.FullName);
			// The language is the name up to its first dot, so "eng.xml" gives "eng". A name
			// without a dot makes IndexOf return -1, and Substring then throws.
			setLang(finfo.Name.Substring(0,finfo.Name.IndexOf(".")));

			open();
		}


		protected override string findText(string pstrTextId)
		{
			if (pstrTextId == null)
			{
				throw new ArgumentNullException();
			}

			string strText=null;
			string strXPATH = string.Format(XMLENTRYFORMAT,pstrTextId);
			try
			{
				XmlNode nodeEnr;
				nodeEnr = _xmlDoc.SelectSingleNode(strXPATH);
				if(nodeEnr!=null)
				{
					strText				= nodeEnr.InnerText;
					// Counts braces by splitting: "Hi {0}" splits into 2 parts on '{', giving one
					// opening brace. Texts with unequal counts are replaced by the not-found text.
					int nbOpeningVar	= strText.Split('{').Length - 1;
					int nbClosingVar	= strText.Split('}').Length - 1;
					
					if(nbOpeningVar != nbClosingVar)
					{
						Config.GLOBALTRACE.error(string.Format("Invalid text '{2}' with @id='{0}' " +
							"in XML Text source @filename='{1}'", pstrTextId, getFilename(), strText));
						strText = getNotFoundText(pstrTextId);
					}
				}
			}
			catch(Exception e)
			{
				Config.GLOBALTRACE.error(string.Format("Error reading message @id='{0}' " +
					"in XML Text source @filename='{1}'", pstrTextId, getFilename()));
				Config.GLOBALTRACE.error(e);
			}

			if(strText == null)
			{
				strText = getNotFoundText(pstrTextId);
			}

			return strText;
		}

		protected override bool release()
		{
			Config.GLOBALTRACE.debug(string.Format("Releasing XML Text source @filename='{0}'",
				getFilename()));
        	
			_xmlDoc=null;

			return (true);
		}

		protected override bool load()
		{
			// The file is the working language's, beside the current one: "eng.xml" becomes
			// "fra.xml" once the language is "fra".
			FileInfo finfo = new FileInfo(getFilename());
			setFilename(Path.Combine(finfo.DirectoryName, getLang() + finfo.Name.Substring(finfo.Name.IndexOf("."))));
			Config.GLOBALTRACE.debug(string.Format("Loading XML Text source @filename='{0}'",
				getFilename()));

			_xmlDoc=new XmlDocument();
			// With no resolver, external resources such as DTDs or entities referenced by the file
			// are not fetched during Load.
			_xmlDoc.XmlResolver = null;
			_xmlDoc.Load(getFilename());

			return (true);
		}

	}
}
