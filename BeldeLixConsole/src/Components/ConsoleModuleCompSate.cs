/*
 * Lists three component states whose implicit values are 0, 1 and 2 in the order declared.
 */
using System;
using System.Windows.Forms;
using BeldeLix.Console.Modules;

namespace BeldeLix.Console.Components
{
    public enum ConsoleModuleCompSate
    {
        Open,
        Close,
        Inactive
    }
}
