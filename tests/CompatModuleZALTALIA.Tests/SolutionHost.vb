Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Launcher
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Resources.Configuration

''' <summary>
''' A solution whose hosts are this machine (the stand-in host): its database, application and main runtime in
''' ADXDIR/inst/adxinstalls.xml, their folders under a fresh folder (runtime and database client seeded with the
''' host tool stand-ins of out/hostbin, the main folder with one table), solution.xml at its ConfigPath.
''' </summary>
Public Class SolutionHost
    Implements IDisposable

    Public ReadOnly Cfg As Config = Config.getConfig()
    Public ReadOnly Ctrl As ModuleCtrl
    Public ReadOnly Sol As CAdxSolution
    Public ReadOnly Dir As String
    Public ReadOnly Port As String
    Private ReadOnly _ports As New List(Of String)

    Public Sub New(appStatus As String, rtStatus As String)
        ServeurProvider.init(New CVirtualConsole())
        ServeurProvider.setServeur(New Serveur("localhost", "1818", TestHost.User, TestHost.Password, Cfg), Cfg)
        Ctrl = New ModuleCtrl(Nothing, Nothing, Cfg)
        ' A six-character slice of a new GUID gives each instance its own folder under the shared
        ' root, so tests in one run don't write over each other's files.
        Dir = Path.Combine(TestHost.Root, "sol" & Guid.NewGuid().ToString("N").Substring(0, 6))
        ' The port is taken before any component is built, because Comp appends it to every
        ' component name and the solution name uses it too.
        Port = NewPort()
        ' This becomes Dir/oracle/bin, and Dir/oracle is the database home given to both the
        ' database component and each runtime's ODBC settings.
        Seed("oracle/bin", "sqlplus", "imp", "impdp")
        For Each d As String In {"app/X3_PUB", "app/X3/FIL", "app/X3/FILPLATSYS", "app/X3/FILPLAT"}
            Directory.CreateDirectory(Path.Combine(Dir, d))
        Next
        For Each ext As String In {".dat", ".fde", ".ora"}
            File.WriteAllText(Path.Combine(Dir, "app/X3/FILPLAT/ABANK" & ext), "ABANK" & ext)
        Next
        For Each t As String In {"ADOSSIER", "ADOSACT", "ADOSDIM"}
            ' a folder table description: 4 header lines, the number of fields, then name, type, -, dimension
            File.WriteAllText(Path.Combine(Dir, "app/X3/FILPLATSYS/" & t & ".srf"), t)
            ' For ADOSSIER the header lines are the name and three "1" lines, the field count is
            ' 1, and the single field is DOSSIER with type 4 and dimension 1.
            File.WriteAllText(Path.Combine(Dir, "app/X3/FILPLATSYS/" & t & ".ora"), t & vbLf & "1" & vbLf & "1" & vbLf & "1" & vbLf & "1" & vbLf & "DOSSIER" & vbTab & "4" & vbTab & "0" & vbTab & "1" & vbTab & vbLf)
        Next

        ' With a port of 40123 the solution is SOL40123, and its components are DB40123, APP40123
        ' and RTMAIN40123.
        Sol = New CAdxSolution("SOL" & Port, Cfg)
        ' ConfigPath is Dir/app, which is where Save writes solution.xml.
        Sol.Server = "localhost" : Sol.Label = "Solution" : Sol.ConfigPath = Path.Combine(Dir, "app")
        ' The arguments after the folder are key/value pairs, and the SQL system password is
        ' stored already passed through cryptPasswd.
        Sol.ComponentDatabase = Comp("DATABASE", "ORACLE", "DB", "active", "db",
            "component.database.manualconf", "False", "component.database.platform", "UNIX", "database.software.dbhome", Path.Combine(Dir, "oracle"),
            "database.adonix.orasid", "X3", "database.software.oraport", "1521", "database.software.sqlsystempwd", AdxServeur.cryptPasswd("manager"))
        ' appStatus becomes component.application.installstatus, so each test chooses the state
        ' the application starts from.
        Sol.ComponentApplication = Comp("APPLICATION", "X3", "APP", appStatus, "app",
            "application.folders.flddirmain", Path.Combine(Dir, "app/X3"), "application.folders.fldlegislation", "FRA",
            "application.http.apachedir", "", "application.http.hostnamepublic", "localhost", "application.http.portpublic", "80",
            "application.http.alias", "", "application.http.port", "", "application.http.url", "")
        Sol.ComponentRuntimeMain = Runtime("MAIN", rtStatus, Port)
        Save()
    End Sub

    Private Function NewPort() As String
        ' Port 0 lets the system pick a free loopback port, and the listener is stopped at once so
        ' that a runtime can bind that port later.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : _ports.Add(CType(l.LocalEndpoint, IPEndPoint).Port.ToString()) : l.Stop()
        Return _ports(_ports.Count - 1)
    End Function

    Private Function Runtime(type As String, status As String, rtPort As String) As IAdxComponent
        ' Each runtime gets its own rt folder, for example rtMAIN/bin with adxd and valfil,
        ' rtMAIN/ebin with adcrap, and an empty rtMAIN/tmp.
        Seed("rt" & type & "/bin", "adxd", "valfil") : Seed("rt" & type & "/ebin", "adcrap")
        Directory.CreateDirectory(Path.Combine(Dir, "rt" & type & "/tmp"))
        Dim c As IAdxComponent = Comp("RUNTIME", type, "RT" & type, status, "rt" & type,
            "runtime.adxd.adxport", rtPort, "runtime.adxd.adxlan", "ENG", "runtime.login.adxserviceusr", TestHost.User,
            "runtime.login.adxservicepwd", AdxServeur.cryptPasswd(TestHost.Password), "runtime.adxd.adxserialpath", Path.Combine(Dir, "serial"),
            "runtime.odbc.dbhome", Path.Combine(Dir, "oracle"), "runtime.odbc.dblink", "", "runtime.http.hostnamepublic", "localhost", "runtime.http.portpublic", "80")
        ' Comp named the component after the solution's port, so the name is reset to this
        ' runtime's own port, for example RTTEST40200 for a TEST runtime on 40200.
        c.Name = "RT" & type & rtPort
        Return c
    End Function

    ''' <summary>An additional runtime (TEST or FULL) of the solution, idle.</summary>
    Public Function AddRuntime(type As String) As IAdxComponent
        Dim c As IAdxComponent = Runtime(type, "idle", NewPort())
        ' The component is linked and added before Save, so both XML files list it.
        c.Solution = Sol
        Sol.Components.Add(c)
        Save()
        Return c
    End Function

    ''' <summary>Writes the host's adxinstalls.xml and the solution.xml of the solution's components.</summary>
    Public Sub Save()
        ' adxinstalls.xml is rebuilt from every current component each time, so repeated saves
        ' replace the file rather than add to it.
        Dim inst As New CAdxInstall(Cfg)
        For Each c As IAdxComponent In Sol.Components
            inst.Components.Add(c)
        Next
        inst.toXml().Save(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"))
        Sol.toXml().Save(Path.Combine(Sol.ConfigPath, "solution.xml"))
    End Sub

    ''' <summary>True while a listener answers on the port.</summary>
    Public Shared Function Listening(rtPort As String) As Boolean
        Try
            ' the runtime listener greets each connection (a killed one may still let the system connect)
            Using c As New TcpClient()
                ' A refused connection throws SocketException, a read that gets no byte within 5
                ' seconds throws IOException, and a peer that closes without sending makes
                ' ReadByte return -1; each of these gives False.
                c.Connect(IPAddress.Loopback, CInt(rtPort))
                c.ReceiveTimeout = 5000
                Return c.GetStream().ReadByte() >= 0
            End Using
        Catch ex As SocketException
            Return False
        Catch ex As IOException
            Return False
        End Try
    End Function

    Private Sub Seed(folder As String, ParamArray tools() As String)
        Directory.CreateDirectory(Path.Combine(Dir, folder))
        For Each t As String In tools
            ' File.Copy does not overwrite, so each folder can be seeded only once per instance.
            File.Copy(Path.Combine(TestHost.Out, "hostbin", t), Path.Combine(Dir, folder, t))
            ' chmod 755 makes the copied tool executable, and WaitForExit makes sure the mode is
            ' set before the code goes on.
            Process.Start("chmod", "755 " & Path.Combine(Dir, folder, t)).WaitForExit()
        Next
    End Sub

    Private Function Comp(family As String, type As String, name As String, status As String, folder As String, ParamArray kv() As String) As IAdxComponent
        Dim c As New CAdxComponent(Cfg)
        c.Family = family : c.Type = type : c.Name = name & Port
        c.ServerName = "localhost" : c.Path = Path.Combine(Dir, folder) : c.Version = "V150"
        ' The status key is built from the family in lower case, for example DATABASE gives
        ' component.database.installstatus.
        c.dictionnarySet("component." & family.ToLower() & ".installstatus", status)
        ' kv must hold an even number of entries, because a key with no value after it makes kv(i
        ' + 1) go out of range.
        For i As Integer = 0 To kv.Length - 1 Step 2
            c.dictionnarySet(kv(i), kv(i + 1))
        Next
        Return c
    End Function

    ''' <summary>The adxinstalls.xml module of a family on the host.</summary>
    Public Function Installed(family As String) As XmlNode
        Dim doc As New XmlDocument()
        ' The file is read from disk on every call, so the result shows what the code under test
        ' last wrote. The XPath returns the first module of that family, or Nothing if there is
        ' none.
        doc.Load(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"))
        Return doc.SelectSingleNode("//module[@family='" & family & "']")
    End Function

    ''' <summary>Progress reports (ProgressChanged) of the last run.</summary>
    Public Shared Progressed As Integer

    ''' <summary>Runs the configurator as the Solution module does; returns its trace.</summary>
    Public Shared Function Run(conf As BeldeLix.Console.Configuration.IAdxConfigurator) As String
        ' Progressed is shared, so it is reset here and then counts only the events raised by this
        ' configurator.
        Progressed = 0
        AddHandler conf.ProgressChanged, Sub(sender, e) Progressed += 1
        conf.LaunchConfigurator()
        ' The configurator's trace has to be a MemoryTrace, otherwise this cast throws.
        Return CType(conf.ConfiguratorTrace, BeldeLix.Console.Traces.MemoryTrace).getTraceContent()
    End Function

    ''' <summary>Stops the runtime listener a job started (found by its port).</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The pipeline lists every process, keeps only those whose command line ends in "adxd.exe
        ' -s" followed by a recorded port, drops grep's own line and prints the pid. For example,
        ' ports 40123 and 40200 give the pattern "adxd.exe -s (40123|40200)$".
        Dim p As New ProcessStartInfo("/bin/sh", "-c ""ps -eo pid,args | grep -E 'adxd.exe -s (" & String.Join("|", _ports) & ")$' | grep -v grep | awk '{print $1}'""")
        p.UseShellExecute = False : p.RedirectStandardOutput = True
        Using ps As Process = Process.Start(p)
            ' There is one pid per line, and empty entries are dropped, so when nothing matches,
            ' no process is killed.
            For Each pid As String In ps.StandardOutput.ReadToEnd().Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Process.GetProcessById(CInt(pid)).Kill()
            Next
        End Using
    End Sub
End Class
