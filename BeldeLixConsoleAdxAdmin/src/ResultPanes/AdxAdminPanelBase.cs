/*
 * Declares an internal panel base type holding no state, with only an empty parameterless
 * constructor.
 */
using System.Windows.Forms;
using System;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
namespace BeldeLix.Console.AdxAdmin.ResultPanes
{
	internal class AdxAdminPanelBase
	{		
		public AdxAdminPanelBase()
		{
		}
	}
}
