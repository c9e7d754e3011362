/*
 * Enumerates three edit screen kinds and a NONE value for result panes.
 */
using System;

namespace BeldeLix.Console.AdxAdmin.ResultPanes
{
    public enum AdxAdminScreenType
    {
        EDITADXINSTALL,
        EDITLISTSOL,
        EDITTMPDIR,
        NONE
    }
}
