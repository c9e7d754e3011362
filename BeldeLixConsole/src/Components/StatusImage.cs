using System;

namespace BeldeLix.Console.Components
{
    /// <summary>
    /// Indexes in the accounts list's image list: 0 is the running check, then ok, ko and
    /// warning, in the order the images are added.
    /// </summary>
    public enum StatusImage
    {
        STA_OK = 1,
        STA_KO = 2,
        STA_EXCLAM = 3
    }
}
