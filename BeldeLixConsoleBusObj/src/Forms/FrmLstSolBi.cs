using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.Forms;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources;

namespace BeldeLix.Console.BusObj.Forms
{
	public class FrmLstSolBi : FrmLstSol
	{
		#region "Constructeur"
		public FrmLstSolBi(CAdxSolutionList plstSols, Config pConfig) : base(plstSols, pConfig)
		{
		}
		#endregion

		#region "Méthode"
		/**
		 * Méthode: void chargeSolutions(ICollection)
		 * Classe: FrmLstSolBi
		 * Description: chargement de la liste des solutions
		 * Paramètre(s) I: pLstSol: solutions à charger
		 * Paramètre(s) O: (RAS) 
		 * Retour: (RAS) 
		 * Exception: (RAS) 
		 */
		protected override void chargeSolutions(ICollection pLstSol)
		{
			int imgIndex;
			ListViewItem item;
			foreach (IAdxSolution obdelixSol in pLstSol)
			{
				// Every solution adds its own image, even when types repeat. The returned index
				// ties the item to that image, and SmallImageList must already exist.
				imgIndex = listView1.SmallImageList.Images.Add((Bitmap)ModuleCtrl.getProductIcon(obdelixSol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
				item = new ListViewItem(new string[]{obdelixSol.Name, obdelixSol.Label, ""},imgIndex);
				// The solution object is kept on the item so a selection can be mapped back to it.
				item.Tag = obdelixSol;
				listView1.Items.Add(item);
			}
			// Sorting runs once after all items are added; an empty collection still reaches this
			// call.
			listView1.Sort();
		}
		#endregion
		}
}
