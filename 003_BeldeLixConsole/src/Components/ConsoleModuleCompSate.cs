using System;
using BeldeLix.Console.Wingsys.Treeview;
using BeldeLix.Console.Helpers;
using System.Windows.Forms;
using BeldeLix.Console.Wingsys;
using BeldeLix.Log;
using BeldeLix.Console.Modules;
using BeldeLix.Telerik.WinControls.UI;

namespace BeldeLix.Console.Components
{
    /// <summary>
    /// Open is zero, so a default-initialised state reads as Open, not Inactive.
    /// </summary>
    public enum ConsoleModuleCompSate
    {
        Open,
        Close,
        Inactive
    }
}
