using System;

namespace BeldeLix.Console.Solution.ResultPanes
{
    /// <summary>
    /// The value chooses which toolbar button and menu child SolutionCtrl marks.
    /// </summary>
    public enum SolutionScreenType
    {
        SOLUTION,
        RUNTIMES,
        LINKED,
        SCRIPTS,
        FOLDERS,
        PROPERTIES
    };
}
