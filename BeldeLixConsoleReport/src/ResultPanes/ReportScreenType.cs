/*
 * Names the three report-server screens, in toolbar order three to five.
 */
using System;

namespace BeldeLix.Console.Report.ResultPanes
{
    public enum ReportScreenType
    {
        REPORT,
        SERVICES,
        FOLDERS
    };
}
