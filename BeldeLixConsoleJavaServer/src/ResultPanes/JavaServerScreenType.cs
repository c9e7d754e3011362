/*
 * Enumerates three screen kinds, numbered 0, 1 and 2 in declaration order.
 */
using System;

namespace BeldeLix.Console.JavaServer.ResultPanes
{
    public enum JavaServerScreenType
    {

        JAVASERVER,
        SERVICES,
        PUBLICATIONS,

    }
}
