/*
 * Defines four toolbar buttons with explicit integer values 0 to 3.
 */
namespace BeldeLix.Console.Webserver{
    using System;

    public enum ModuleWebStdScopeToolBarButtons {
        Import = 0,
        Del = 1,
        Refresh = 2,
        Help = 3
    }
}
