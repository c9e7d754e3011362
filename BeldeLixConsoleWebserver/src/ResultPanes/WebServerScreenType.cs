/*
 * Defines four screen kinds, numbered 0 to 3, so integer casts map directly.
 */
namespace BeldeLix.Console.Webserver.ResultPanes{
    using System;

    public enum WebServerScreenType {
        WEBSERVER = 0,
        SERVICES = 1,
        FOLDERS = 2,
        WEBSERVICES = 3
    }
}
