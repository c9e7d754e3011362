Imports System.IO

''' <summary>
''' One HOME and one stand-in host folder for the whole test run, set before Config is first touched
''' (Config reads HOME once, in its static constructor).
''' </summary>
Public NotInheritable Class TestHost
    Public Shared ReadOnly Root As String

    Shared Sub New()
        Root = Path.Combine(Path.GetTempPath(), "beldelix-vbtests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "adxdir"))
        Environment.SetEnvironmentVariable("HOME", Path.Combine(Root, "home"))
        Environment.SetEnvironmentVariable("BELDELIX_HOST_ADXDIR", Path.Combine(Root, "adxdir"))
    End Sub

    Public Shared Sub Init()
    End Sub
End Class
