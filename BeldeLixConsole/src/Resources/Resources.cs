/*
 * Declares the resource kind enumeration, numbered 0 to 4, and the IReloadable contract for
 * reloading and change checks.
 */
using System;

using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Resources
{
	public enum ResourceTypes:int{ICON=0, IMAGE=1, TRACE=2, TEXTHELPER=3, HELP=4}

	public interface IReloadable
	{
		bool reload();
		bool hasChanged();
	}

}
