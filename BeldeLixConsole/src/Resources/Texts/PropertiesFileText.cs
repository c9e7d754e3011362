/*
 * Serves localized texts from a plain "id=text" file. load() fills a Hashtable from the file named
 * by getFilename(), findText() looks ids up in that table and falls back to getNotFoundText(), and
 * release() drops the table.
 */
using System;
using System.IO;
using System.Collections;

using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Resources.Texts
{
	internal class PropertiesFileText : FileText
	{
		private Hashtable _tblTexts;

		public PropertiesFileText(string pstrFileName)
		{
			FileInfo finfo	= new FileInfo(pstrFileName);

			setFilename(pstrFileName);
			open();
		}


		protected override string findText(string pstrTextId)
		{
			if (pstrTextId == null)
			{
				throw new ArgumentNullException();
			}

			string strText="";
			try
			{
				// A missing id yields null from the Hashtable and falls through to
				// getNotFoundText() below.
				strText				= (string)_tblTexts[pstrTextId];
			}
			catch(Exception e)
			{
				Config.GLOBALTRACE.error(string.Format("Error reading message @id='{0}' " +
					"in Properties Text source @filename='{1}'", pstrTextId, getFilename()));
				Config.GLOBALTRACE.error(e);
			}

			if(strText == null)
			{
				strText = getNotFoundText(pstrTextId);
			}

			return strText;
		}

		/// <summary>
		/// Reads "id=text" lines; blank lines and lines starting with '#' or '!' are skipped.
		/// </summary>
		protected override bool load()
		{
			Config.GLOBALTRACE.debug(string.Format("Loading Properties Text source @filename='{0}'",
				getFilename()));

			_tblTexts = new Hashtable();
			foreach (string strLine in File.ReadAllLines(getFilename()))
			{
				string strTrim = strLine.Trim();
				int nSep = strTrim.IndexOf('=');
				// nSep < 1 skips lines without '=' (-1) and lines whose key would be empty (0).
				if (strTrim == "" || strTrim.StartsWith("#") || strTrim.StartsWith("!") || nSep < 1)
				{
					continue;
				}
				// Splits at the first '=': "a = b=c" gives key "a" and text "b=c". A repeated key
				// overwrites the earlier value.
				_tblTexts[strTrim.Substring(0, nSep).Trim()] = strTrim.Substring(nSep + 1).Trim();
			}

			return (true);
		}

		protected override bool release()
		{
			Config.GLOBALTRACE.debug(string.Format("Releasing Properties Text source @filename='{0}'",
				getFilename()));
        	
			// The null check lets release() run again after the table has already been dropped.
			if(_tblTexts!=null)
			{
				_tblTexts.Clear();
				_tblTexts=null;
			}

			return (true);
		}
	}
}
