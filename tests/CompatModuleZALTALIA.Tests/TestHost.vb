Imports System.IO

''' <summary>
''' One HOME and one stand-in host folder for the whole test run, set before Config is first touched
''' (Config reads HOME once, in its static constructor).
''' </summary>
Public NotInheritable Class TestHost
    Public Shared ReadOnly Root As String
    Public Shared ReadOnly AdxDir As String
    Public Const User As String = "tester"
    Public Const Password As String = "s3cret"
    ''' <summary>The build's output folder (out/ at the top of the checkout).</summary>
    Public Shared ReadOnly Out As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(TestHost).Assembly.Location), "../../../out"))

    Shared Sub New()
        Root = Path.Combine(Path.GetTempPath(), "beldelix-vbtests-" & Guid.NewGuid().ToString("N"))
        AdxDir = Path.Combine(Root, "adxdir")
        Directory.CreateDirectory(Path.Combine(AdxDir, "inst"))
        Environment.SetEnvironmentVariable("HOME", Path.Combine(Root, "home"))
        Environment.SetEnvironmentVariable("BELDELIX_HOST_ADXDIR", AdxDir)
        Environment.SetEnvironmentVariable("BELDELIX_HOST_USER", User)
        Environment.SetEnvironmentVariable("BELDELIX_HOST_PASSWORD", Password)
        Environment.SetEnvironmentVariable("BELDELIX_STUBS", Out)
    End Sub

    Public Shared Sub Init()
    End Sub
End Class
