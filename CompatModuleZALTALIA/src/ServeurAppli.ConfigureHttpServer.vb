' Rewrites the Apache httpd.conf for one solution. It finds the file under _ApacheDir on the
' application server and downloads a local working copy. It strips this solution's earlier alias
' block and any MPM block, then appends a fresh alias block, with a reverse-proxy section for the
' first BUSOBJ component, and, when enabled, an MPM tuning block. The edited copy is pushed back
' to the remote path it came from, and the application component XML gets the alias, port, URL and
' BO proxy values; on Windows the Apache service is then stopped and started. Marker comment lines
' bracket each generated block so a later run can find and remove it, so the filter pass must run
' before the appends, which reopen the local file in append mode.
#Region "Imports"
Imports System.Reflection
Imports System.Resources
Imports System.Xml
Imports System.Xml.XPath
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports System.IO
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.AdxComponents

#End Region

Partial Public Class ServeurAppli

#Region "Members"


#Region "Solution members"
#End Region

#Region "Foler members"
#End Region

#Region "Apache members"
#End Region

#Region "Chars used"
#End Region

#Region "High level Members"
#End Region

#End Region


#Region "Http server configuration"
    ''' <summary>
    ''' Returns a status string: "OK", "WNG_CONFIGURE_HTTP" when it finished with warnings, or
    ''' "WNG_CANT_CONFIGURE_HTTP" when it stopped before publishing. Exceptions from the local file
    ''' work (File.Copy, File.Delete, the stream constructors) are not caught here and reach the
    ''' caller. Fields read: _ApacheDir (trimmed in place), _SolutionName, _FldDir, _FldPlatform and
    ''' _bDrop. Fields written: _HttpPort, _HttpAlias and _xmlComposantApplication.
    ''' </summary>
    Private Function ConfigureHttpServer() As String

        ' MessError is handed to runCmd in the restart step and checked after each call; any
        ' non-empty text there is treated as a failed command.
        Dim MessError As String

        Dim CmdMess As String
        Dim CmdOutput As String
        Dim CmdResult As String


        ' Separator for paths on the application server, chosen from the server's platform. It is
        ' separate from Config.PLATFORMSEP, which builds the local working paths, and from
        ' LineSep, which follows _FldPlatform. Example: on UNIX, _FldDir "/data/PROD" gives the
        ' published folder "/data/PROD/X3_PUB".
        Dim LocalSlashChar As String

        If CType(_adxAdmSolution.AdxSadfsqCli, AdxServeur).PlateForm = ConfigCST.CST_UNIX Then
            LocalSlashChar = "/"
        Else
            LocalSlashChar = "\"
        End If

        ' cmp holds the application component's settings. BOCmp stays Nothing unless a BUSOBJ
        ' component is found, and that Nothing test later decides whether the BO elements of the
        ' component XML are filled or blanked.
        Dim cmp As IAdxComponent
        Dim BOCmp As IAdxComponent
        Dim SolutionCmp As IAdxComponent

        ' ApacheConfigDir ends up holding the full remote path of httpd.conf, and the same path is
        ' used both to fetch the file and to publish it back.
        Dim ApacheRunConfigDir As String
        Dim ApacheConfigDir As String
        Dim BOProxyPass As String

        Dim ApacheRunConfigName As String

        Dim ApacheServiceName As String

        Dim LineSep As String

        ' Local working folder under the temp directory. For example, server srv1, folder PROD and
        ' type X give temp\Components\srv1_PROD_APPLICATION_X\Scripts. httpd.conf is edited there,
        ' with its .bak and .tmp siblings beside it.
        ApacheRunConfigDir = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP + _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType + Config.PLATFORMSEP + "Scripts"
        ApacheRunConfigName = ApacheRunConfigDir + Config.PLATFORMSEP + "httpd.conf"

        ' Default Windows service name; the restart step replaces it with "Apache2.2" when
        ' bin\httpd.exe is found under the Apache directory.
        ApacheServiceName = "Apache2"

        ' Set by any non-fatal problem, such as an unparsable setting or a failed service stop or
        ' start. It changes the final result to "WNG_CONFIGURE_HTTP" without stopping the run.
        Dim bWarningError As Boolean

        bWarningError = False

        'Get composant apache
        BOCmp = Nothing
        BOProxyPass = Nothing
        ' The component is built only to read its key/value settings; everything taken from cmp
        ' below (the MPM switch and the tuning numbers) comes from the dictionary loaded by
        ' fromXml.
        cmp = CAdxComponentFactory.getAdxComponentFromType("APPLICATION", True, cfg)
        cmp.fromXml(_xmlComposantApplication)

        ' Line ending for every line written to httpd.conf, including lines copied through from
        ' the old file, since ReadLine strips the original endings. The whole file ends up with LF
        ' on UNIX and CR LF elsewhere.
        If UCase(_FldPlatform) = "UNIX" Then
            LineSep = vbLf
        Else
            LineSep = CrLf
        End If


        ' One trailing separator is dropped so the paths built below never hold a doubled one. For
        ' example, "C:\Apache2\" becomes "C:\Apache2", and the first probe is
        ' "C:\Apache2\conf\httpd.conf".
        If _adxAdmSolution.PlateForm = "UNIX" Then
            If _ApacheDir.EndsWith("/") Then _ApacheDir = _ApacheDir.Substring(0, _ApacheDir.Length - 1)
        Else

            If _ApacheDir.EndsWith("\") Then _ApacheDir = _ApacheDir.Substring(0, _ApacheDir.Length - 1)
        End If

        'Récupération fichier httpd.conf
        ApacheConfigDir = _ApacheDir + LocalSlashChar & "conf" & LocalSlashChar & "httpd.conf"
        ' Two locations are probed in order: conf/httpd.conf under the Apache directory, then
        ' httpd.conf directly in it. If neither exists, nothing has been changed yet and the
        ' method stops with "WNG_CANT_CONFIGURE_HTTP".
        CmdResult = _adxAdmSolution.AdxSadfsqCli.isFileExist(ApacheConfigDir)

        If CmdResult <> AdxServeur.CST_RESPONSE_OK Then
            ApacheConfigDir = _ApacheDir + LocalSlashChar + "httpd.conf"
            CmdResult = _adxAdmSolution.AdxSadfsqCli.isFileExist(ApacheConfigDir)
            If CmdResult <> AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Could not find file httpd.conf : " & CmdResult & ". (LibAdmLornetro.ConfigureHttpServer)")
                Return "WNG_CANT_CONFIGURE_HTTP"
            End If
        End If

        ' Fetches the remote file to the local working path. Every edit below works on this local
        ' copy, and the server's file is replaced only by copyFile near the end, so any return
        ' before that leaves the server as it was.
        CmdResult = _adxAdmSolution.AdxSadfsqCli.getFile(ApacheConfigDir, ApacheRunConfigName)
        If CmdResult <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Could not retrieve file httpd.conf : " & CmdResult & ". (LibAdmLornetro.ConfigureHttpServer)")
            Return "WNG_CANT_CONFIGURE_HTTP"
        End If
        Tra.info("File httpd.conf retrieved. (LibAdmLornetro.ConfigureHttpServer)")

        'Récupération du port HTTP d'apache.
        System.IO.File.Copy(ApacheRunConfigName, ApacheRunConfigName & ".bak", True)

        ' The .bak copy is taken first (overwritten on each run), so it holds the file exactly as
        ' downloaded. recupHttpPort reads the port from the Apache directory; a result starting
        ' with "WNG_" counts as failure and stops the run before the local file is rewritten.
        _HttpPort = recupHttpPort(_ApacheDir)

        If _HttpPort.StartsWith("WNG_") Then Return "WNG_CANT_CONFIGURE_HTTP"

        ' The original is moved to .tmp and deleted, so the writer below starts an empty file;
        ' append mode creates the file when it is missing. The .tmp copy is the source for the
        ' filter pass.
        System.IO.File.Copy(ApacheRunConfigName, ApacheRunConfigName & ".tmp", True)
        System.IO.File.Delete(ApacheRunConfigName)

        Dim srApacheRunConfig As StreamReader
        Dim swApacheRunConfig As StreamWriter
        ' Reading and writing with the same Codage_8859_1 encoding lets the lines that are kept
        ' pass through as read.
        srApacheRunConfig = New StreamReader(ApacheRunConfigName & ".tmp", Codage_8859_1)
        swApacheRunConfig = New StreamWriter(ApacheRunConfigName, True, Codage_8859_1)

        Dim bApacheMpm As Boolean
        bApacheMpm = False
        ' The MPM block is written only when application.http.mpm_config parses as Boolean true
        ' ("True", any case). A missing key or a false value leaves bApacheMpm False. An
        ' unparsable value also leaves it False, because TryParse yields False, but it raises the
        ' warning flag.
        If cmp.dictionnaryContainsKey("application.http.mpm_config") Then
            If Not Boolean.TryParse(cmp.dictionnaryGet("application.http.mpm_config"), bApacheMpm) Then
                Tra.warning("Error parsing application.http.mpm_config value " & cmp.dictionnaryGet("application.http.mpm_config") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                bWarningError = True
            End If
        End If

        'Suppression des anciens alias dans le fichier de conf
        Dim bSuppressLine As Boolean = False
        ' bSuppressLine is true inside this solution's alias block and bSuppressMPM inside any MPM
        ' block; a line is copied only when both are false. Unlike the alias block, the MPM block
        ' is removed whatever solution wrote it.
        Dim bSuppressMPM As Boolean = False

        Dim SrcLine As String

        ' Worked pass with _SolutionName "PROD": the START line for PROD, an Alias line and the
        ' END line for PROD produce one empty line. The START line is dropped because its flag is
        ' set before the write test. The END line clears the flag and is blanked, so it is written
        ' as an empty line.
        Do While srApacheRunConfig.Peek <> -1
            SrcLine = srApacheRunConfig.ReadLine

            ' The marker and the solution name must be on the same line for the block to count as
            ' this solution's; alias blocks of other solutions are copied through unchanged.
            If SrcLine.IndexOf("A_D_O_N_I_X_Solution_Alias_START") <> -1 Then
                If SrcLine.IndexOf(_SolutionName) <> -1 Then
                    bSuppressLine = True
                End If
            End If

            If SrcLine.IndexOf("A_D_O_N_I_X_MPM_START") <> -1 Then
                bSuppressMPM = True
            End If

            ' The END marker is tested only while suppressing, so a lone END line for this
            ' solution outside any block is copied as it is.
            If bSuppressLine Then
                If SrcLine.IndexOf("A_D_O_N_I_X_Solution_Alias_END") <> -1 Then
                    If SrcLine.IndexOf(_SolutionName) <> -1 Then
                        bSuppressLine = False
                        SrcLine = ""
                    End If
                End If
            End If

            ' This test runs whether or not an MPM block is open, so every MPM END line is
            ' replaced by an empty line in the output.
            If SrcLine.IndexOf("A_D_O_N_I_X_MPM_END") <> -1 Then
                bSuppressMPM = False
                SrcLine = ""
            End If

            If bSuppressLine = False And bSuppressMPM = False Then
                swApacheRunConfig.Write(SrcLine & LineSep)
            End If
        Loop

        ' Closing both streams here flushes the rewritten file and releases the .tmp file so it
        ' can be deleted.
        srApacheRunConfig.Close()
        swApacheRunConfig.Close()

        System.IO.File.Delete(ApacheRunConfigName & ".tmp")

        ' A flag still set after the last line means a START marker had no matching END, so
        ' everything after it was dropped from the local copy. Returning here keeps that truncated
        ' copy off the server, and the .bak file still holds the downloaded original.
        If bSuppressLine OrElse bSuppressMPM Then
            'An error occured
            Return "WNG_CANT_CONFIGURE_HTTP"
        End If


        'Traitement sur la solution
        If Not _bDrop Then

            'Ecriture des balises alias par solution
            _HttpAlias = "/Lornetro_" & _SolutionName

            ' The alias comes from the solution name; "PROD" gives "/Lornetro_PROD". The writer
            ' reopens the filtered file in append mode, so the new block goes after all kept
            ' lines. Because the old block was removed first, there is one block per solution
            ' after each run.
            swApacheRunConfig = New StreamWriter(ApacheRunConfigName, True, Codage_8859_1)

            swApacheRunConfig.Write(LineSep)
            swApacheRunConfig.Write("#A_D_O_N_I_X_Solution_Alias_START : " & _SolutionName & " #" & LineSep)
            swApacheRunConfig.Write("#" & LineSep)
            ' e.g. Alias "/Lornetro_PROD" "D:\folders\PROD\X3_PUB".
            swApacheRunConfig.Write("Alias """ & _HttpAlias & """ """ & _FldDir & LocalSlashChar & "X3_PUB""" & LineSep)

            ' Only the first component whose Family is "BUSOBJ" gets a proxy section (Exit For).
            ' With none, BOCmp and BOProxyPass stay Nothing and only the Alias and Directory
            ' sections are written.
            For Each SolutionCmp In _adxSolution.Components
                If SolutionCmp.Family = "BUSOBJ" Then
                    BOCmp = SolutionCmp
                    BOProxyPass = "/businessobjects/"

                    ' The proxy modules are loaded only when mod_proxy is not already loaded, so a
                    ' configuration that already loads them does not get duplicate LoadModule
                    ' lines.
                    swApacheRunConfig.Write("#" & LineSep)
                    swApacheRunConfig.Write("<IfModule !mod_proxy.c>" & LineSep)
                    swApacheRunConfig.Write("    LoadModule proxy_module modules/mod_proxy.so" & LineSep)
                    swApacheRunConfig.Write("    LoadModule proxy_connect_module modules/mod_proxy_connect.so" & LineSep)
                    swApacheRunConfig.Write("    LoadModule proxy_http_module modules/mod_proxy_http.so" & LineSep)
                    swApacheRunConfig.Write("    LoadModule proxy_ftp_module modules/mod_proxy_ftp.so" & LineSep)
                    swApacheRunConfig.Write("</IfModule>" & LineSep)

                    swApacheRunConfig.Write("<IfModule mod_proxy.c>" & LineSep)
                    ' The Location form depends on busobj.cms.version. A missing key, the value
                    ' "R2" or a blank value give the plain "/businessobjects/" Location, proxied
                    ' to the backend's /businessobjects/. Any other non-blank value gives the form
                    ' nested under the alias.
                    If BOCmp.dictionnaryContainsKey("busobj.cms.version") Then
                        If BOCmp.dictionnaryGet("busobj.cms.version") <> "R2" Then
                            If BOCmp.dictionnaryGet("busobj.cms.version").Trim() <> "" Then
                                ' The location is nested under HttpAlias, e.g.
                                ' "/Lornetro_PROD/businessobjects/", and is proxied to the
                                ' backend root. This is why the reverse and cookie rewrites
                                ' follow.
                                BOProxyPass = HttpAlias + BOProxyPass
                                swApacheRunConfig.Write("    <Location " & BOProxyPass & ">" & LineSep)
                                swApacheRunConfig.Write("        AddDefaultCharset Off" & LineSep)
                                swApacheRunConfig.Write("        ProxyPass http://" & SolutionCmp.ServerName & ":" & SolutionCmp.dictionnaryGet("busobj.tomcat.port") & "/" & LineSep)
                                swApacheRunConfig.Write("        ProxyPassReverse http://" & SolutionCmp.ServerName & ":" & SolutionCmp.dictionnaryGet("busobj.tomcat.port") & "/" & LineSep)
                                ' Worked example: a backend cookie for "bo1:8080" is rewritten to
                                ' the host name and HttpPort, such as "appsrv:80". Its path "/"
                                ' becomes the nested Location, so the browser sends it back
                                ' through the proxy.
                                swApacheRunConfig.Write("        ProxyPassReverseCookieDomain """ & SolutionCmp.ServerName & ":" & SolutionCmp.dictionnaryGet("busobj.tomcat.port") & """ """ & _adxAdmSolution.getHostName() & ":" & HttpPort & """" & LineSep)
                                swApacheRunConfig.Write("        ProxyPassReverseCookiePath ""/"" """ & BOProxyPass & """" & LineSep)
                            Else
                                swApacheRunConfig.Write("    <Location " & BOProxyPass & ">" & LineSep)
                                swApacheRunConfig.Write("        AddDefaultCharset Off" & LineSep)
                                swApacheRunConfig.Write("        ProxyPass http://" & BOCmp.ServerName & ":" & BOCmp.dictionnaryGet("busobj.tomcat.port") & "/businessobjects/" & LineSep)
                            End If
                        Else
                            swApacheRunConfig.Write("    <Location " & BOProxyPass & ">" & LineSep)
                            swApacheRunConfig.Write("        AddDefaultCharset Off" & LineSep)
                            swApacheRunConfig.Write("        ProxyPass http://" & BOCmp.ServerName & ":" & BOCmp.dictionnaryGet("busobj.tomcat.port") & "/businessobjects/" & LineSep)
                        End If
                    Else
                        swApacheRunConfig.Write("    <Location " & BOProxyPass & ">" & LineSep)
                        swApacheRunConfig.Write("        AddDefaultCharset Off" & LineSep)
                        swApacheRunConfig.Write("        ProxyPass http://" & BOCmp.ServerName & ":" & BOCmp.dictionnaryGet("busobj.tomcat.port") & "/businessobjects/" & LineSep)
                    End If
                    ' Every branch above opens exactly one Location, which this closes before the
                    ' outer IfModule.
                    swApacheRunConfig.Write("    </Location>" & LineSep)
                    swApacheRunConfig.Write("</IfModule>" & LineSep)
                    swApacheRunConfig.Write("#" & LineSep)
                    Exit For
                End If
            Next


            swApacheRunConfig.Write("#" & LineSep)
            ' Grants access to the published X3_PUB folder; the path must match the Alias target
            ' written above, for example "D:\folders\PROD\X3_PUB". EnableSendfile Off is added
            ' only when _FldPlatform is UNIX.
            swApacheRunConfig.Write("   <Directory """ & _FldDir & LocalSlashChar & "X3_PUB"">" & LineSep)
            swApacheRunConfig.Write("      Options Indexes FollowSymlinks MultiViews" & LineSep)
            swApacheRunConfig.Write("      AllowOverride None" & LineSep)
            swApacheRunConfig.Write("      Order allow,deny" & LineSep)
            swApacheRunConfig.Write("      Allow from all" & LineSep)
            swApacheRunConfig.Write("      AddType text/x-component .htc" & LineSep)
            If UCase(_FldPlatform) = "UNIX" Then
                swApacheRunConfig.Write("      EnableSendfile Off" & LineSep)
            End If
            swApacheRunConfig.Write("      AddDefaultCharset Off" & LineSep)
            swApacheRunConfig.Write("   </Directory>" & LineSep)
            swApacheRunConfig.Write("#" & LineSep)
            ' The END marker repeats the solution name just as the START marker does, which lets
            ' the filter pass of a later run find and drop this whole block.
            swApacheRunConfig.Write("#A_D_O_N_I_X_Solution_Alias_END : " & _SolutionName & " #" & LineSep)
            ' Closing here flushes the alias block before the MPM section reopens the same file in
            ' append mode.
            swApacheRunConfig.Close()

            Tra.info("Solution alias added to file httpd.conf. (LibAdmLornetro.ConfigureHttpServer)")

        End If
        'fin du if not _bdrop

        If bApacheMpm Then

            ' Defaults apply when a key is absent, and are restored when a value is present but
            ' does not parse.
            Dim ApacheMPMStartServer As Integer = 5
            ' Prefork-module values, read from application.http.mpm_prefork.* keys.
            Dim ApacheMPMMinSpareServers As Integer = 5
            Dim ApacheMPMMaxSpareServers As Integer = 10
            Dim ApacheMPMServerLimit As Integer = 256
            Dim ApacheMPMMaxClients As Integer = 256
            Dim ApacheMPMMaxRequestPerChild As Integer = 10000

            ' Worker-module values, read from application.http.mpm_worker.* keys in the same way
            ' as the prefork ones.
            Dim ApacheWKStartServer As Integer = 3
            Dim ApacheWKMinSpareThreads As Integer = 75
            Dim ApacheWKMaxSpareThreads As Integer = 250
            Dim ApacheWKMaxClients As Integer = 400
            Dim ApacheWKServerLimit As Integer = 16
            Dim ApacheWKThreadsPerChild As Integer = 25
            Dim ApacheWKMaxRequestPerChild As Integer = 10000

            ' Each setting follows the same pattern. A missing key keeps the initial value and a
            ' valid integer replaces it. A failed parse makes TryParse set the variable to 0, so
            ' the initial value is put back and the warning flag is raised; for example, "abc" for
            ' maxclients gives 0, then 256.
            If cmp.dictionnaryContainsKey("application.http.mpm_prefork.startservers") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_prefork.startservers"), ApacheMPMStartServer) Then
                    Tra.warning("Error parsing application.http.mpm_prefork.startservers value " & cmp.dictionnaryGet("application.http.mpm_prefork.startservers") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheMPMStartServer = 5
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_prefork.minspareservers") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_prefork.minspareservers"), ApacheMPMMinSpareServers) Then
                    Tra.warning("Error parsing application.http.mpm_prefork.minspareservers value " & cmp.dictionnaryGet("application.http.mpm_prefork.minspareservers") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheMPMMinSpareServers = 5
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_prefork.maxspareservers") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_prefork.maxspareservers"), ApacheMPMMaxSpareServers) Then
                    Tra.warning("Error parsing application.http.mpm_prefork.maxspareservers value " & cmp.dictionnaryGet("application.http.mpm_prefork.maxspareservers") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheMPMMaxSpareServers = 10
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_prefork.serverlimit") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_prefork.serverlimit"), ApacheMPMServerLimit) Then
                    Tra.warning("Error parsing application.http.mpm_prefork.serverlimit value " & cmp.dictionnaryGet("application.http.mpm_prefork.serverlimit") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheMPMServerLimit = 256
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_prefork.maxclients") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_prefork.maxclients"), ApacheMPMMaxClients) Then
                    Tra.warning("Error parsing application.http.mpm_prefork.maxclients value " & cmp.dictionnaryGet("application.http.mpm_prefork.maxclients") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheMPMMaxClients = 256
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_prefork.maxrequestsperchild") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_prefork.maxrequestsperchild"), ApacheMPMMaxRequestPerChild) Then
                    Tra.warning("Error parsing application.http.mpm_prefork.maxrequestsperchild value " & cmp.dictionnaryGet("application.http.mpm_prefork.maxrequestsperchild") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheMPMMaxRequestPerChild = 10000
                    bWarningError = True
                End If
            End If

            '##################################################################################################################
            ' Worker configuration
            If cmp.dictionnaryContainsKey("application.http.mpm_worker.startservers") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_worker.startservers"), ApacheWKStartServer) Then
                    Tra.warning("Error parsing application.http.mpm_worker.startserverss value " & cmp.dictionnaryGet("application.http.mpm_worker.startservers") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWKStartServer = 3
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_worker.minsparethreads") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_worker.minsparethreads"), ApacheWKMinSpareThreads) Then
                    Tra.warning("Error parsing application.http.mpm_worker.minsparethreads value " & cmp.dictionnaryGet("application.http.mpm_worker.minsparethreads") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWKMinSpareThreads = 75
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_worker.maxsparethreads") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_worker.maxsparethreads"), ApacheWKMaxSpareThreads) Then
                    Tra.warning("Error parsing application.http.mpm_worker.maxsparethreads value " & cmp.dictionnaryGet("application.http.mpm_worker.maxsparethreads") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWKMaxSpareThreads = 250
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_worker.maxclients") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_worker.maxclients"), ApacheWKMaxClients) Then
                    Tra.warning("Error parsing application.http.mpm_worker.maxclients value " & cmp.dictionnaryGet("application.http.mpm_worker.maxclients") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWKMaxClients = 400
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_worker.serverlimit") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_worker.serverlimit"), ApacheWKServerLimit) Then
                    Tra.warning("Error parsing application.http.mpm_worker.serverlimit value " & cmp.dictionnaryGet("application.http.mpm_worker.serverlimit") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWKServerLimit = 16
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_worker.threadsperchild") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_worker.threadsperchild"), ApacheWKThreadsPerChild) Then
                    Tra.warning("Error parsing application.http.mpm_worker.threadsperchild value " & cmp.dictionnaryGet("application.http.mpm_worker.threadsperchild") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWKThreadsPerChild = 25
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_worker.maxrequestsperchild") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_worker.maxrequestsperchild"), ApacheWKMaxRequestPerChild) Then
                    Tra.warning("Error parsing application.http.mpm_worker.maxrequestsperchild value " & cmp.dictionnaryGet("application.http.mpm_worker.maxrequestsperchild") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWKMaxRequestPerChild = 10000
                    bWarningError = True
                End If
            End If


            ' Values for the mpm_winnt module. No reset follows a failed parse of
            ' maxrequestsperchild, because TryParse leaves 0, which is already its initial value.
            Dim ApacheWNTThreadLimit As Integer = 1920
            Dim ApacheWNTThreadsPerChild As Integer = 64
            Dim ApacheWNTMaxRequestPerChild As Integer = 0


            If cmp.dictionnaryContainsKey("application.http.mpm_winnt.threadlimit") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_winnt.threadlimit"), ApacheWNTThreadLimit) Then
                    Tra.warning("Error parsing application.http.mpm_winnt.threadlimit value " & cmp.dictionnaryGet("application.http.mpm_winnt.threadlimit") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWNTThreadLimit = 1920
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_winnt.threadsperchild") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_winnt.threadsperchild"), ApacheWNTThreadsPerChild) Then
                    Tra.warning("Error parsing application.http.mpm_winnt.threadsperchild value " & cmp.dictionnaryGet("application.http.mpm_winnt.threadsperchild") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    ApacheWNTThreadsPerChild = 64
                    bWarningError = True
                End If
            End If

            If cmp.dictionnaryContainsKey("application.http.mpm_winnt.maxrequestsperchild") Then
                If Not Integer.TryParse(cmp.dictionnaryGet("application.http.mpm_winnt.maxrequestsperchild"), ApacheWNTMaxRequestPerChild) Then
                    Tra.warning("Error parsing application.http.mpm_winnt.maxrequestsperchild value " & cmp.dictionnaryGet("application.http.mpm_winnt.maxrequestsperchild") & "  (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    bWarningError = True
                End If
            End If


            ' The MPM block is appended after the alias block, or after the filtered content alone
            ' when _bDrop is set. It holds all three module sections; Apache applies only the
            ' section whose IfModule test matches the MPM it has loaded.
            swApacheRunConfig = New StreamWriter(ApacheRunConfigName, True, Codage_8859_1)

            swApacheRunConfig.Write(LineSep)
            ' These marker texts must stay identical to the ones the filter pass searches for.
            ' Otherwise the next run cannot remove this block and appends a second copy.
            swApacheRunConfig.Write("#A_D_O_N_I_X_MPM_START " & LineSep)
            swApacheRunConfig.Write("#" & LineSep)
            swApacheRunConfig.Write("<IfModule prefork.c> " & LineSep)
            swApacheRunConfig.Write(vbTab & "StartServers " & ApacheMPMStartServer & LineSep)
            swApacheRunConfig.Write(vbTab & "MinSpareServers " & ApacheMPMMinSpareServers & LineSep)
            swApacheRunConfig.Write(vbTab & "MaxSpareServers " & ApacheMPMMaxSpareServers & LineSep)
            swApacheRunConfig.Write(vbTab & "ServerLimit " & ApacheMPMServerLimit & LineSep)
            swApacheRunConfig.Write(vbTab & "MaxClients " & ApacheMPMMaxClients & LineSep)
            swApacheRunConfig.Write(vbTab & "MaxRequestsPerChild " & ApacheMPMMaxRequestPerChild & LineSep)
            swApacheRunConfig.Write("</IfModule> " & LineSep)

            swApacheRunConfig.Write("<IfModule worker.c> " & LineSep)
            swApacheRunConfig.Write("  StartServers " & ApacheWKStartServer & LineSep)
            swApacheRunConfig.Write("  MinSpareThreads " & ApacheWKMinSpareThreads & LineSep)
            swApacheRunConfig.Write("  MaxSpareThreads " & ApacheWKMaxSpareThreads & LineSep)
            swApacheRunConfig.Write("  MaxClients " & ApacheWKMaxClients & LineSep)
            swApacheRunConfig.Write("  ServerLimit " & ApacheWKServerLimit & LineSep)
            swApacheRunConfig.Write("  ThreadsPerChild " & ApacheWKThreadsPerChild & LineSep)
            swApacheRunConfig.Write("  MaxRequestsPerChild " & ApacheWKMaxRequestPerChild & LineSep)
            swApacheRunConfig.Write("</IfModule> " & LineSep)

            swApacheRunConfig.Write("<IfModule mpm_winnt.c> " & LineSep)
            swApacheRunConfig.Write(vbTab & "ThreadLimit " & ApacheWNTThreadLimit & LineSep)
            swApacheRunConfig.Write(vbTab & "ThreadsPerChild " & ApacheWNTThreadsPerChild & LineSep)
            swApacheRunConfig.Write(vbTab & "MaxRequestsPerChild " & ApacheWNTMaxRequestPerChild & LineSep)
            swApacheRunConfig.Write("</IfModule> " & LineSep)
            swApacheRunConfig.Write("#" & LineSep)
            swApacheRunConfig.Write("#A_D_O_N_I_X_MPM_END " & LineSep)
            swApacheRunConfig.Close()

            Tra.info("MPM Configuration added to file httpd.conf. (LibAdmLornetro.ConfigureHttpServer)")

        End If
        'Fin du if bApacheMpm

        'publication dez la conf sur le serveur
        CmdResult = _adxAdmSolution.AdxSadfsqCli.copyFile(ApacheRunConfigName, ApacheConfigDir)

        ' Publishes the local copy over the remote file it was fetched from. A failure here
        ' returns before the component XML is updated, so _HttpPort (and _HttpAlias, unless
        ' _bDrop) have changed in memory while the XML keeps the earlier values.
        If CmdResult <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when sending file httpd.conf on application server : " + CmdResult + ". (LibAdmLornetro.ConfigureHttpServer)")
            Return "WNG_CANT_CONFIGURE_HTTP"
        End If

        'Mise à jour composant BO
        If Not BOCmp Is Nothing Then
            ' Each BO element is created under the document element when missing, then set. For
            ' example, server "bo1" with busobj.cms.port "6400" gives "bo1:6400". BOProxyPass is
            ' "/businessobjects/" or the alias-nested path, depending on the branch taken above.
            If _xmlComposantApplication.SelectSingleNode("/module/application.bo.proxypass") Is Nothing Then _xmlComposantApplication.DocumentElement.AppendChild(_xmlComposantApplication.CreateElement("application.bo.proxypass"))
            _xmlComposantApplication.SelectSingleNode("/module/application.bo.proxypass").InnerText = BOProxyPass
            If _xmlComposantApplication.SelectSingleNode("/module/application.bo.systeme") Is Nothing Then _xmlComposantApplication.DocumentElement.AppendChild(_xmlComposantApplication.CreateElement("application.bo.systeme"))
            _xmlComposantApplication.SelectSingleNode("/module/application.bo.systeme").InnerText = BOCmp.ServerName & ":" & BOCmp.dictionnaryGet("busobj.cms.port")
        Else
            ' With no BUSOBJ component, or when _bDrop skipped the search, both BO elements are
            ' set to empty text, so values from an earlier run do not stay.
            If _xmlComposantApplication.SelectSingleNode("/module/application.bo.proxypass") Is Nothing Then _xmlComposantApplication.DocumentElement.AppendChild(_xmlComposantApplication.CreateElement("application.bo.proxypass"))
            _xmlComposantApplication.SelectSingleNode("/module/application.bo.proxypass").InnerText = ""
            If _xmlComposantApplication.SelectSingleNode("/module/application.bo.systeme") Is Nothing Then _xmlComposantApplication.DocumentElement.AppendChild(_xmlComposantApplication.CreateElement("application.bo.systeme"))
            _xmlComposantApplication.SelectSingleNode("/module/application.bo.systeme").InnerText = ""
        End If

        'Mise à jour composant Apache
        _xmlComposantApplication.SelectSingleNode("/module/application.http.alias").InnerText = _HttpAlias
        ' Unlike the BO elements, the alias, port and URL elements are not created here. They must
        ' already exist under /module; otherwise SelectSingleNode returns Nothing and setting
        ' InnerText throws.
        _xmlComposantApplication.SelectSingleNode("/module/application.http.port").InnerText = _HttpPort
        ' e.g. "appsrv:80/Lornetro_PROD". When _bDrop is set, _HttpAlias keeps whatever value
        ' the field already held.
        _xmlComposantApplication.SelectSingleNode("/module/application.http.url").InnerText = _adxAdmSolution.getHostName() + ":" + _HttpPort + _HttpAlias

        'Stop et start du servier apache
        Select Case UCase(_FldPlatform)
            ' On Windows the service is restarted so the new httpd.conf takes effect. The name
            ' "Apache2.2" is used when bin\httpd.exe exists under the Apache directory, otherwise
            ' "Apache2".
            Case "WIN32", "WIN64"

                'recup apache 2.2 si présent
                CmdResult = _adxAdmSolution.AdxSadfsqCli.isFileExistDos(_ApacheDir + LocalSlashChar + "bin" + LocalSlashChar + "httpd.exe")
                If CmdResult = AdxServeur.CST_RESPONSE_OK Then
                    ApacheServiceName = "Apache2.2"
                End If

                ' The start is tried even when the stop fails. Either failure, or any error text
                ' left in MessError, only sets the warning flag.
                CmdMess = "net stop " + ApacheServiceName
                CmdResult = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdMess, CmdOutput, MessError)

                If CmdResult <> AdxServeur.CST_RESPONSE_OK OrElse MessError <> "" Then
                    'Warning
                    Tra.warning("Error while stopping service " & ApacheServiceName & " : " & CmdResult & ". (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    bWarningError = True
                Else
                    'Info
                    Tra.info("Service " & ApacheServiceName & " stopped. (LibAdmLornetro.ConfigureHttpServer)")
                End If

                CmdMess = "net start " + ApacheServiceName
                CmdResult = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdMess, CmdOutput, MessError)

                If CmdResult <> AdxServeur.CST_RESPONSE_OK OrElse MessError <> "" Then
                    'Warning
                    Tra.warning("Error while starting service " & ApacheServiceName & " : " & CmdResult & ". (LibAdmLornetro.ConfigureHttpServer)" & vbCrLf & MessError)
                    bWarningError = True
                Else
                    'Info
                    Tra.info("Service " & ApacheServiceName & " started. (LibAdmLornetro.ConfigureHttpServer)")
                End If


            ' On UNIX no command is run. The warning asks for a manual restart but does not set
            ' bWarningError, so the result can still be "OK". Any other _FldPlatform value skips
            ' the restart without a message.
            Case "UNIX"
                'Warning
                Tra.warning("Apache server listener should be restarted manually. (LibAdmLornetro.ConfigureHttpServer)")
        End Select

        ' "OK" only when nothing above raised a warning. "WNG_CONFIGURE_HTTP" reports that
        ' httpd.conf was published and the component XML updated despite warnings.
        If Not bWarningError Then
            Tra.info("Apache web publication server configured with success. (LibAdmLornetro.ConfigureHttpServer)")
            Return "OK"
        Else
            Tra.info("Apache web publication server configured with warnings. (LibAdmLornetro.ConfigureHttpServer)")
            Return "WNG_CONFIGURE_HTTP"
        End If

    End Function
#End Region

End Class
