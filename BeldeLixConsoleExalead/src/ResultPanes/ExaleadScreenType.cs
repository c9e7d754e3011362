using System;

namespace BeldeLix.Console.Exalead.ResultPanes
{
	/// <summary>
	/// Summary description for ExaleadScreen.
	/// </summary>
	public enum ExaleadScreenType
	{
		/// <summary>
		/// Explicit values are given so the numbers stay fixed even if entries are reordered.
		/// </summary>
		EXALEAD			=0,
		RUNTIMES		=1,
		SERVICES		=2,
		PUBLICATIONS	=3


	}

}
