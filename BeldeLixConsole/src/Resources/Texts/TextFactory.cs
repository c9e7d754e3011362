/*
 * Builds an IText helper from a type key and one parameter, which must be a string.
 */
using System;

namespace BeldeLix.Console.Resources.Texts
{
	internal class TextFactory
	{
		private TextFactory()
		{
		}
		public static IText getTextHelper(string pstrType, Object pobjParam1)
		{
			IText lobjRet = null;
			// Lowercasing makes the key case-insensitive, so "XmlFile" also matches; a null key
			// throws here.
			switch(pstrType.ToLower())
			{
				case TextCST.CSTTYPEXMLFILE :
					
					// A parameter that is not a string throws InvalidCastException from this cast.
					lobjRet = new XMLFileText((string)pobjParam1);
					break;
					
				case TextCST.CSTTYPEPROPERTIESFILE :
					lobjRet = new PropertiesFileText((string) pobjParam1);
					break;
				
				// Any unrecognised key is rejected rather than returning null.
				default :
					throw new System.ArgumentOutOfRangeException();
			}	
			return lobjRet;				
		}
	}
}
