/*
 * Declares three enums: separate menu and toolbar types, each with Module and Action members, and
 * a panel state that is either Splitted or Single.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace BeldeLix.Console
{
    public enum ConsoleMenuType
    {
        Module,
        Action
    }

    public enum ConsoleToolBarType
    {
        Module,
        Action
    }

    public enum ModulesPanelState
    {
        Splitted,
        Single
    }
}
