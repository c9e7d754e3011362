Imports System.IO
Imports System.Xml
Imports BeldeLix.Console.AdxComponents
Imports Xunit

''' <summary>The jobs of the configurators, run as the Solution module runs them, on a solution whose hosts are this machine.</summary>
Public Class ConfiguratorJobs
    ''' <summary>
    ''' xUnit creates a new instance for each test, so TestHost.Init runs before every test. Each
    ''' test then builds its own SolutionHost in a Using block, which disposes it when the test
    ''' ends.
    ''' </summary>
    Public Sub New()
        TestHost.Init()
    End Sub

    ''' <summary>
    ''' Builds a SrvRuntime from the solution, the component's XML and the flags, together with the
    ''' host's Ctrl and Cfg. It runs the configurator through SolutionHost.Run and returns the trace
    ''' text.
    ''' </summary>
    Private Shared Function Runtime(h As SolutionHost, comp As IAdxComponent, ParamArray args() As String) As String
        Return SolutionHost.Run(New SrvRuntime(h.Sol, comp.toXml(), args, h.Ctrl, h.Cfg))
    End Function

    Private Shared Function Application(h As SolutionHost, ParamArray args() As String) As String
        ' The configurator gets the XML of both the application component and the main runtime.
        Dim conf As New SrvApplication(h.Sol, h.Sol.ComponentApplication.toXml(), h.Sol.ComponentRuntimeMain.toXml(), args, h.Ctrl, h.Cfg)
        Dim trace As String = SolutionHost.Run(conf)
        ' A step whose status is anything other than "ok" or "warn" fails the test, with the trace
        ' as the message, even if the trace ends with "[End]". If the progress has no status
        ' nodes, nothing is asserted here.
        For Each status As XmlNode In conf.XmlProgress.SelectNodes("/progress/step/status")
            Assert.True(status.InnerText = "ok" OrElse status.InnerText = "warn", trace)
        Next
        Return trace
    End Function

    Private Shared Function Database() As String
        ' Tests search this log for the command lines that the configurators ran, such as valfil
        ' and adcrap.
        Return File.ReadAllText(Path.Combine(TestHost.AdxDir, "tmp/database.log"))
    End Function

    <Fact>
    Public Sub RuntimeMainIsConfiguredAndStarted()
        Using h As New SolutionHost("idle", "idle")
            ' The trace is trimmed first so that trailing whitespace does not hide the "[End]"
            ' marker that a finished run leaves at its end.
            Assert.EndsWith("[End]", Runtime(h, h.Sol.ComponentRuntimeMain, "/MAIN").TrimEnd())
            Assert.True(SolutionHost.Listening(h.Port))
            Assert.Equal("active", h.Installed("RUNTIME").SelectSingleNode("component.runtime.installstatus").InnerText)
            ' The runtime's .profile must set ADXDIR to the runtime's own path.
            Assert.Contains("ADXDIR=" & h.Sol.ComponentRuntimeMain.Path, File.ReadAllText(h.Sol.ComponentRuntimeMain.Path & "/.profile"))
        End Using
    End Sub

    <Theory>
    <InlineData("TEST")>
    <InlineData("FULL")>
    Public Sub AdditionalRuntimeIsConfiguredAndStarted(type As String)
        Using h As New SolutionHost("active", "active")
            ' The new runtime has its own port, which is read from its dictionary entry
            ' runtime.adxd.adxport rather than from h.Port.
            Dim rt As IAdxComponent = h.AddRuntime(type)
            Assert.EndsWith("[End]", Runtime(h, rt, "/" & type).TrimEnd())
            Assert.True(SolutionHost.Listening(rt.dictionnaryGet("runtime.adxd.adxport")))
        End Using
    End Sub

    <Fact>
    Public Sub RuntimeDropStopsItAndRemovesItsFiles()
        Using h As New SolutionHost("idle", "idle")
            ' The main runtime is configured first so that the drop has a running runtime and
            ' written files to remove.
            Runtime(h, h.Sol.ComponentRuntimeMain, "/MAIN")
            ' The reference is kept here because, after the drop, the solution no longer holds a
            ' main runtime (checked below), yet its path is still needed for the .profile check.
            Dim rt As IAdxComponent = h.Sol.ComponentRuntimeMain
            rt.Status = CAdxComponentStatus.ACTIVE
            Assert.EndsWith("[End]", Runtime(h, rt, "/MAIN", "/drop").TrimEnd())
            Assert.False(SolutionHost.Listening(h.Port))
            ' the services file line that the configuration added is gone
            Assert.DoesNotContain(" " & h.Port & "/tcp", File.ReadAllText(Path.Combine(TestHost.AdxDir, ".host/etc/services")))
            Assert.False(File.Exists(rt.Path & "/.profile"))
            Assert.Null(h.Sol.ComponentRuntimeMain)
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationIsConfiguredAndItsDataLoaded()
        Using h As New SolutionHost("idle", "idle")
            Runtime(h, h.Sol.ComponentRuntimeMain, "/MAIN")
            Assert.EndsWith("[End]", Application(h, "/valfil").TrimEnd())
            ' The run must have reported some progress.
            Assert.True(SolutionHost.Progressed > 0)
            Assert.Contains("valfil -s X3 ABANK", Database())
            ' After valfil, no ABANK.dat file remains in the X3 folder.
            Assert.False(File.Exists(Path.Combine(h.Dir, "app/X3/FIL/ABANK.dat")))
            Assert.Equal("active", h.Installed("APPLICATION").SelectSingleNode("component.application.installstatus").InnerText)
            ' The active status must be both reported by h.Installed and written to solution.xml.
            Assert.Contains("<component.application.installstatus>active<", File.ReadAllText(Path.Combine(h.Sol.ConfigPath, "solution.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationIsConfiguredWithItsMainRuntime()
        Using h As New SolutionHost("idle", "idle")
            ' Passing "/main" makes the application configurator launch the main runtime
            ' configuration itself, so no Runtime call comes before it.
            Dim trace As String = Application(h, "/valfil", "/main")
            Assert.EndsWith("[End]", trace.TrimEnd())
            Assert.Contains("Launching main runtime configuration", trace)
            Assert.True(SolutionHost.Listening(h.Port))
            Assert.Contains("adcrap -p manager -r X3", Database())
        End Using
    End Sub

    <Fact>
    Public Sub SolutionDropRemovesItsRuntimeAndDescription()
        Using h As New SolutionHost("idle", "idle")
            Application(h, "/valfil", "/main")
            ' The drop runs on a solution whose main runtime was started just above, so the
            ' stopped port and the deleted solution.xml show its effect.
            Assert.EndsWith("[End]", Application(h, "/drop").TrimEnd())
            Assert.False(SolutionHost.Listening(h.Port))
            Assert.False(File.Exists(Path.Combine(h.Sol.ConfigPath, "solution.xml")))
            ' After the drop, h.Installed reports the application back as "idle".
            Assert.Equal("idle", h.Installed("APPLICATION").SelectSingleNode("component.application.installstatus").InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub FolderImportLoadsTheSavedFolder()
        Using h As New SolutionHost("idle", "idle")
            Application(h, "/valfil", "/main")
            ' Builds a saved folder named SVG. ABANK and ACCES each get .dat, .fde and .srf files
            ' whose content is their own file name, plus a .seq file holding 42.
            Dim svg As String = Path.Combine(h.Dir, "app/DEMO/SVG")
            Directory.CreateDirectory(svg)
            For Each t As String In {"ABANK", "ACCES"}
                For Each ext As String In {".dat", ".fde", ".srf"}
                    File.WriteAllText(Path.Combine(svg, t & ext), t & ext)
                Next
                File.WriteAllText(Path.Combine(svg, t & ".seq"), "42" & vbLf)
            Next
            Directory.CreateDirectory(Path.Combine(TestHost.AdxDir, "pgm"))
            ' The AINSTCONS.sh script from the test output's hostbin tree is copied into
            ' AdxDir/pgm, overwriting any earlier copy.
            File.Copy(Path.Combine(TestHost.Out, "hostbin/pgm/AINSTCONS.sh"), Path.Combine(TestHost.AdxDir, "pgm/AINSTCONS.sh"), True)
            File.WriteAllText(Path.Combine(h.Dir, "app/DEMO/PARAM.ini"), String.Join(vbLf, {"ADS", "DOSSIER", "4", "", "#", "ADA", "#", "ADE", "#", ""}))
            ' APL.ini names X3 as mother folder 0, which the FOLDERS.xml check below expects as
            ' MOTH1.
            File.WriteAllText(Path.Combine(h.Dir, "app/DEMO/APL.ini"), "[APL]" & vbLf & "adxmother(0) = ""X3""" & vbLf & "adxlan = ""ENG""" & vbLf)
            ' the folder's old database connection file, which the schema creation removes
            File.WriteAllText(Path.Combine(h.Dir, "app/DEMO/adxodbc"), "")
            ' Runs the import with its positional arguments: folder DEMO, save folder SVG, the
            ' test user and password, and X3 as the reference folder.
            Assert.EndsWith("[End]", Application(h, "/IMPFLD", "DEMO", "SVG", "false", "", "", "", TestHost.User, TestHost.Password, "X3", "", "DEMO", "", "false").TrimEnd())
            Assert.Contains("adcrap -p manager -r X3 -d 400 -i 220 DEMO DEMO", Database())
            Assert.False(File.Exists(Path.Combine(h.Dir, "app/DEMO/adxodbc")))
            ' The ACCES table from the save must be validated in DEMO.
            Assert.Contains("valfil -s DEMO ACCES", Database())
            Assert.Contains("insert into X3.ADOSSIER", Database())
            ' the folder definition script gets the system logon on sqlplus's input, not on its command line
            Assert.DoesNotContain("system/manager @" & Path.Combine(h.Dir, "app/DEMO/SVG/_adxsqldemo.sql"), Database())
            ' the application server lists the folder under the main folder it keeps in FOLDERS.xml
            Assert.Contains("<FOLDER ID=""DEMO"" MOTH1=""X3"">", File.ReadAllText(Path.Combine(h.Dir, "app/FOLDERS.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub HttpOnlyAddsTheSolutionAliasToApache()
        Using h As New SolutionHost("active", "active")
            Dim conf As String = Path.Combine(h.Dir, "apache/conf/httpd.conf")
            Directory.CreateDirectory(Path.GetDirectoryName(conf))
            ' the Listen of a nested conditional block is not the server's port
            File.WriteAllText(conf, "<IfModule ssl_module>" & vbLf & "  <IfModule mod_headers.c>" & vbLf & "  </IfModule>" & vbLf & "  Listen 443" & vbLf & "</IfModule>" & vbLf & "Listen 8080" & vbLf)
            ' Points the application at the fake Apache tree so that the /HTTP step edits the file
            ' written above.
            h.Sol.ComponentApplication.dictionnarySet("application.http.apachedir", Path.Combine(h.Dir, "apache"))
            Assert.EndsWith("[End]", Application(h, "/HTTP").TrimEnd())
            Assert.Contains("Alias ""/Lornetro_" & h.Sol.Name & """", File.ReadAllText(conf))
            ' The saved port is 8080, the top-level Listen, not the 443 inside the nested block.
            Assert.Contains("<application.http.port>8080<", File.ReadAllText(Path.Combine(h.Sol.ConfigPath, "solution.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationUnknownFlagGivesIncorrectParameters()
        Using h As New SolutionHost("idle", "idle")
            ' SrvApplication is run directly rather than through Application, so the per-step
            ' status assertions do not apply to this aborted run.
            Dim trace As String = SolutionHost.Run(New SrvApplication(h.Sol, h.Sol.ComponentApplication.toXml(), h.Sol.ComponentRuntimeMain.toXml(), {"/BOGUS"}, h.Ctrl, h.Cfg))
            Assert.Contains("Incorrect parameters.", trace)
            Assert.Contains("configuration aborted", trace)
        End Using
    End Sub
End Class
