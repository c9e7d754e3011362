Imports System.IO
Imports Xunit

''' <summary>The jobs of the configurators, run as the Solution module runs them, on a solution whose hosts are this machine.</summary>
Public Class ConfiguratorJobs
    Public Sub New()
        TestHost.Init()
    End Sub

    <Fact>
    Public Sub RuntimeMainIsConfiguredAndStarted()
        Using h As New SolutionHost("idle", "idle")
            Dim trace As String = SolutionHost.Run(New SrvRuntime(h.Sol, h.Sol.ComponentRuntimeMain.toXml(), {"/MAIN"}, h.Ctrl, h.Cfg))
            Assert.Contains("[End]", trace)
        End Using
    End Sub
End Class
