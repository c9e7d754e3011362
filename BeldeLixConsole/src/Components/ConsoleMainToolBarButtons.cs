/*
 * Sets explicit numbers for the toolbar buttons. The values 1, 4 and 8 are skipped, so no member
 * matches them.
 */
using System;
using System.Windows.Forms;

namespace BeldeLix.Console.Components
{
    public enum ConsoleMainToolBarButtons
    {
        HOME = 0,
        MODULES = 2,
        MODULES_SPLIT = 3,
        SETTINGS = 5,
        GLOBALTRACE = 6,
        QUIT = 7,
        HELP = 9
    }
}
