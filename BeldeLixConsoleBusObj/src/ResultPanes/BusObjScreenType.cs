using System;
namespace BeldeLix.Console.BusObj.ResultPanes
{
	/// <summary>
	/// Description résumée de BusObjScreenType.
	/// </summary>
	public enum BusObjScreenType 
	{
		/// <summary>
		/// Objects screen; PUBLICATIONS lists published output.
		/// </summary>
		BUSOBJ,
		PUBLICATIONS
	};
}
