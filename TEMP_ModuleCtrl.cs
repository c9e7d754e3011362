// TEMPORARY (vb branch only): signatures the Visual Basic part 002 calls on ModuleCtrl, so that it compiles
// until the real class is written in 007_BeldeLixConsole/src/ModulesCommons/ModuleCtrl.cs. Replace this file then.
using System;
using System.Collections;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.ModulesCommons
{
	public class ModuleCtrl
	{
		public string AdxRegImp(SadFsq psadfsq, string pstrRegText, Config pConfig) { throw new NotImplementedException(); }

		public string AdxRegTest(SadFsq psadfsq, ArrayList plstValues, string pstrRegKey, string pstrValueName, out bool pbExists, Config pConfig) { throw new NotImplementedException(); }

		public string SaveSolutionXmlAndJson(IAdxSolution padxSolution, Config pConfig) { throw new NotImplementedException(); }
	}
}
