/*
 * Names two result-pane screen kinds: file editor and directory file viewer.
 */
using System;

namespace BeldeLix.Console.ModulesCommons.ResultPanes
{
	public enum CommonScreenType { FILEEDITOR, DIRECTORYFILEVIEWER };
}
