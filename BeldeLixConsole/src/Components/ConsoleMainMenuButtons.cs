/*
 * Names the main menu entries of the console. The values are implicit, so they run from 0 to 13 in
 * the order declared, and reordering the members changes their numbers.
 */
using System;
using System.Windows.Forms;

namespace BeldeLix.Console.Components
{
    public enum ConsoleMainMenuButtons
    {
        CONSOLE,
        SETTINGS,
        QUIT,
        ACTION,
        VIEW,
        MODULE_VIEW,
        MODULE_SPLIT,
        MODULE_NOSPLIT,
        TOOLS,
        GLOBALTRACE,
        ACCOUNTS,
        HELP,
        CONSOLE_HELP,
        CONSOLE_ABOUT
    }
}
