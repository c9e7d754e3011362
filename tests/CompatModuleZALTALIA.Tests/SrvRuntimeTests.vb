Imports System.Xml
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces
Imports Xunit

Public Class SrvRuntimeTests
    Public Sub New()
        TestHost.Init()
    End Sub

    ''' <summary>
    ''' Builds an SrvRuntime for a new solution named SOL, with an empty module element and the
    ''' given arguments, runs it, and returns the text of its in-memory trace.
    ''' </summary>
    Private Shared Function Run(ParamArray args() As String) As String
        Dim cfg As Config = Config.getConfig()
        Dim xml As New XmlDocument
        xml.LoadXml("<module/>")
        Dim rt As New SrvRuntime(New CAdxSolution("SOL", cfg), xml, args, Nothing, cfg)
        rt.LaunchConfigurator()
        Return CType(rt.ConfiguratorTrace, MemoryTrace).getTraceContent()
    End Function

    <Fact>
    Public Sub HelpFlagListsSyntaxAndStops()
        ' The help flag prints the syntax text and then stops without the configuration being
        ' aborted.
        Dim trace As String = Run("/?")
        Assert.Contains("SYNTAX 1 - Main Runtime - MAIN", trace)
        Assert.DoesNotContain("configuration aborted", trace)
    End Sub

    <Fact>
    Public Sub UnknownFlagAbortsAsIncorrectParameters()
        ' An unknown flag makes the run abort even when a valid flag follows it.
        Dim trace As String = Run("/BOGUS", "/MAIN")
        Assert.Contains("Incorrect parameters.", trace)
        Assert.Contains("configuration aborted", trace)
    End Sub
End Class
