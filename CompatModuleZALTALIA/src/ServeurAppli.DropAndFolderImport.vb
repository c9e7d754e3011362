' Reads the HTTP port from a remote httpd.conf, drives the deletion of the main runtime, removes
' generated application files on the remote server and starts a folder import. All remote file
' access and commands go through _adxAdmSolution.AdxSadfsqCli, whose responses are compared with
' Client.AdxServeur.CST_RESPONSE_OK. Local working copies go under the temp directory's Components
' folder, in subfolders named from the _Fld and _Adx fields. Each routine returns a status code
' string ("OK", "WNG_..." or "ERR_...") instead of throwing, and logs through Tra.
Imports System.IO
Imports System.Xml
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces

Partial Public Class ServeurAppli

#Region "Recuperation du port http (avant suppression runtime, pour lancement messages d'erreur)"
    ''' <summary>
    ''' Checks &lt;dir&gt;/conf/httpd.conf first and then &lt;dir&gt;/httpd.conf on the remote
    ''' server, downloads the one found into the local Scripts folder and scans it. It returns the
    ''' port text, or "WNG_CANT_FIND_HTTP_PORT" when neither file exists, the download fails or no
    ''' usable Listen line is found.
    ''' </summary>
    Public Function recupHttpPort(ByVal pstrHttpDir As String) As String

        Dim _separateurs As String
        Dim _FileName As String
        Dim _FileNameBackup As String
        Dim _adxFileHttpd As StreamReader
        Dim _File As Object
        Dim _strHttpPort As String = ""
        Dim _boolHttpPort As Boolean = False
        Dim _strPathFileName As String
        Dim _strReadLine As String
        Dim _result As String

        ' The remote path separator follows the remote platform, while the local copy path below
        ' uses Config.PLATFORMSEP.
        If _adxAdmSolution.AdxSadfsqCli.PlateForm = ConfigCST.CST_UNIX Then
            _separateurs = "/"
        Else
            _separateurs = "\"
        End If

        ' _File holds a local directory path even though it is declared as Object.
        _File = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"
        _FileNameBackup = _File & Config.PLATFORMSEP & "httpd.conf"

        _FileName = "Apache2"
        _boolHttpPort = False
        _strHttpPort = ""  '(VerifPrerequis.recupHttpPort)

        _strPathFileName = pstrHttpDir & _separateurs & "conf" & _separateurs & "httpd.conf"

        _result = _adxAdmSolution.AdxSadfsqCli.isFileExist(_strPathFileName)

        ' The second location is tried only when the conf subfolder has no httpd.conf.
        If _result <> Client.AdxServeur.CST_RESPONSE_OK Then

            _strPathFileName = pstrHttpDir & _separateurs & "httpd.conf"

            _result = _adxAdmSolution.AdxSadfsqCli.isFileExist(_strPathFileName)

            If _result <> Client.AdxServeur.CST_RESPONSE_OK Then
                Tra.warning("Could not find file httpd.conf : " & _result & ". (VerifPrerequis.recupHttpPort)")
                Return "WNG_CANT_FIND_HTTP_PORT"
            End If

        End If

        _result = _adxAdmSolution.AdxSadfsqCli.getFile(_strPathFileName, _FileNameBackup)

        If _result <> Client.AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Could not retrieve file httpd.conf : " & _result & ". (VerifPrerequis.recupHttpPort)")
            Return "WNG_CANT_FIND_HTTP_PORT"
        End If

        Tra.info("File httpd.conf retrieved. (VerifPrerequis.recupHttpPort)")

        ' Keeps a ".bak" copy beside the downloaded file, overwriting any earlier one; the scan
        ' below reads the downloaded file itself.
        File.Copy(_FileNameBackup, _FileNameBackup & ".bak", True)

        ' The reader uses the encoding held in Codage_8859_1.
        _adxFileHttpd = New StreamReader(_FileNameBackup, Codage_8859_1)

        ' Peek returns -1 at end of stream, so the loop stops there unless a Listen line ends it
        ' first.
        While _adxFileHttpd.Peek() >= 0
            _strReadLine = _adxFileHttpd.ReadLine()

            'Suppression du bloc conditionnel
            If LTrim(_strReadLine).IndexOf("<If") = 0 Then
                ' Every line from an opening "<If..." up to its matching "</If..." is skipped,
                ' counting nested openings, so a Listen inside such a block is never used. This
                ' also covers <IfModule> and <IfDefine>, whose closers start with "</If". The
                ' closing line itself falls through to the Listen test and fails it.
                Dim _depth As Integer = 1
                Do
                    _strReadLine = _adxFileHttpd.ReadLine()
                    If LTrim(_strReadLine).IndexOf("<If") = 0 Then
                        _depth += 1
                    ElseIf LTrim(_strReadLine).IndexOf("</If") = 0 Then
                        _depth -= 1
                    End If
                Loop While _depth > 0
            End If

            ' Only the first Listen line outside a conditional block counts. Right drops the 7
            ' characters of "Listen ". "Listen 80" gives "80", and "Listen host:8080" gives
            ' "host:8080", which the colon branch cuts to "8080". Both branches leave the loop.
            If LTrim(_strReadLine).IndexOf("Listen ") = 0 Then
                _strHttpPort = Right(LTrim(_strReadLine), LTrim(_strReadLine).Length - 7)
                _strHttpPort = _strHttpPort.Trim
                If _strHttpPort.IndexOf(":") = -1 Then
                    Exit While
                Else
                    _strHttpPort = _strHttpPort.Substring(_strHttpPort.IndexOf(":") + 1)
                End If
                Exit While
            End If
        End While

        _adxFileHttpd.Close()

        ' Empty when no Listen line was found, or when one had nothing after the keyword.
        If _strHttpPort = "" Then
            Tra.warning("Could not retrieve http port number in httpd.conf. (VerifPrerequis.recupHttpPort)")
            Return "WNG_CANT_FIND_HTTP_PORT"
        End If

        Tra.info("Http port number retrieved : " & _strHttpPort & ". (VerifPrerequis.recupHttpPort)")

        Return _strHttpPort
    End Function
#End Region
#Region "Suppression runtime main"
    ''' <summary>
    ''' Starts the deletion of the main runtime through a SrvRuntime configurator run with the
    ''' "/WRK", "/MAIN", "/DROP" options plus the server's host, port, user and password. It then
    ''' reads the step statuses from XmlProgress. It returns "OK", "WNG_ON_MAIN_RUNTIME_DROP" or
    ''' "ERR_ON_MAIN_RUNTIME_DROP". If setting up or launching the run throws, it returns
    ''' "ERR_ON_MAIN_RUNTIME_INSTALL".
    ''' </summary>
    Private Function DeleteMainRuntime() As String
        Dim _result As String
        Dim _xpath As String
        Dim _processDir As String
        Dim _strProcessFile As String
        Dim xml As String
        Dim _nb As Integer = 0
        Dim _runtimeSolutionSrv As SrvRuntime
        Dim nodelist As XmlNodeList
        Dim _strProgressValue As String
        Dim objExcept As Exception
        Dim _node As XmlNode
        Dim state As String
        _processDir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _AdxName & "_MAIN"

        'Lecture du progressfile

        _strProcessFile = _processDir & Config.PLATFORMSEP & "progressfile.xml"
        ' The working folder is always emptied by a recursive delete and then recreated, so
        ' nothing from an earlier run stays in it.
        If Not Directory.Exists(_processDir) Then
            Directory.CreateDirectory(_processDir)
        Else
            Directory.Delete(_processDir, True)
            Directory.CreateDirectory(_processDir)
        End If

        Try

            ' The server is looked up from the main runtime component's ServerName and is kept in
            ' the _FldReqSrv field.
            _FldReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentRuntimeMain.ServerName, cfg)

            _runtimeSolutionSrv = New SrvRuntime(_adxSolution, _xmlComposantRuntime, New String() {"/WRK", "/MAIN", "/DROP", _FldReqSrv.getHostName, _FldReqSrv.getPort, _FldReqSrv.getUser, _FldReqSrv.getPwd, _AdxName, _SolutionName}, _Ctrl, CType(cfg, Config))
            ' The handler is attached before LaunchConfigurator, so trace lines written during the
            ' run reach MonitorRuntimeTrace.
            AddHandler _runtimeSolutionSrv.ConfiguratorTrace.TraceWrited, AddressOf MonitorRuntimeTrace

            Tra.info("Execution order of runtime deletion ok. (LibAdmLornetro.DeleteMainRuntime)")
            ' XmlProgress is read as soon as this call returns, so the step statuses must be there
            ' by then.
            _runtimeSolutionSrv.LaunchConfigurator()
        Catch objExcept
            Tra.error("Error in execution order of runtime deletion. (LibAdmLornetro.DeleteMainRuntime)")
            _result = "ERR_ON_MAIN_RUNTIME_INSTALL"
            GoTo Return_Value
        End Try

        _strProgressValue = "[End]"
        ' Selects every status element under every step. An empty list leaves "[End]" in place, so
        ' a progress document without steps counts as success.
        nodelist = _runtimeSolutionSrv.XmlProgress.SelectNodes("/progress/step/status")

        ' A status that is not "ok" decides the result: "warn" sets the warning marker unless an
        ' earlier step already cleared it, and "ko", "wait", "run" or an unknown value clears it for
        ' good. So "ko" then "warn", like "warn" then "ko", gives an error. "[End]" survives only
        ' when every step is "ok".
        For Each _node In nodelist
            state = _node.InnerText
            If _node.InnerText = "ko" Then
                _strProgressValue = ""
            ElseIf _node.InnerText = "wait" Then
                _strProgressValue = ""
            ElseIf _node.InnerText = "run" Then
                _strProgressValue = ""
            ElseIf _node.InnerText = "warn" Then
                If _strProgressValue <> "" Then
                    _strProgressValue = "[Warning]"
                End If
            ElseIf _node.InnerText = "ok" Then
            Else
                _strProgressValue = ""
                Tra.error("Unknow status : """ & _node.InnerText & """ (LibAdmLornetro.ConfigureMainRuntime)")
            End If
        Next

        ' After the loop the value is exactly "[End]", "[Warning]" or "", so these tests choose
        ' among those three cases.
        If _strProgressValue.IndexOf("[End]") <> -1 Then   'Retour du moteur sans erreur
            Tra.info("Main runtime deleted from solution with success. (LibAdmLornetro.DeleteMainRuntime)")
            Tra.info("---------------------------------------------------------------------")
            Tra.info("Runtime setup finished with status : Ok")
            Tra.info("---------------------------------------------------------------------")
            _result = "OK"
        ElseIf _strProgressValue.IndexOf("[Warning]") <> -1 Then   'Retour du moteur sans erreur mais avec message warning
            Tra.warning("Warning while deleting main runtime. (LibAdmLornetro.DeleteMainRuntime)")
            Tra.info("---------------------------------------------------------------------")
            Tra.info("Runtime setup finished with status : Warning")
            Tra.info("---------------------------------------------------------------------")
            _result = "WNG_ON_MAIN_RUNTIME_DROP"
        Else
            Tra.error("Error while deleting main runtime. (LibAdmLornetro.DeleteMainRuntime)")
            Tra.info("---------------------------------------------------------------------")
            Tra.info("Runtime setup finished with status : Error")
            Tra.info("---------------------------------------------------------------------")
            _result = "ERR_ON_MAIN_RUNTIME_DROP"
        End If

Return_Value:
        Return _result

    End Function
#End Region

#Region "Suppression des fichiers d'application"
    ''' <summary>
    ''' Wraps the value in single quotes and turns each embedded quote into '\'' (close quote,
    ''' escaped quote, reopen), so a POSIX shell reads the path literally. For example, /opt/o'k
    ''' becomes '/opt/o'\''k'.
    ''' </summary>
    Private Shared Function QuoteUnixPath(ByVal value As String) As String
        Return "'" & Replace(value, "'", "'\''") & "'"
    End Function

    ''' <summary>
    ''' Deletes files on the remote server with rm on UNIX or del on WIN32/WIN64, then calls
    ''' ConfigureHttpServer. A failed step only sets the warning flag, and the next deletions still
    ''' run. It returns "OK" when nothing failed and "WNG_CLEAN_FILES" otherwise.
    ''' </summary>
    Private Function CleanApplicationFiles() As String
        Dim strCommand As String
        Dim strCommandResult As String
        Dim strCommandError As String
        Dim result As String
        Dim WarningOnCleanFiles As Boolean = False

        Select Case UCase(_FldPlatform)
            Case "UNIX"
                ' Only the directory is quoted. The /_*.* part stays outside the quotes, so the
                ' shell still expands the wildcard. On Windows the whole pattern is quoted and del
                ' expands it itself.
                strCommand = "rm " & QuoteUnixPath(_FldDirMain) & "/FILPLAT/_*.*"
            Case "WIN32", "WIN64"
                strCommand = "del """ & _FldDirMain & "\FILPLAT\_*.*"""
        End Select

        result = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strCommandResult, strCommandError)

        ' Any text on the error stream counts as a failure even when runCmd reports OK. For
        ' example, rm prints an error when no file matches the pattern.
        If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
            Tra.warning("Could not delete files _*.* in FILPLAT directory on server : " & result & ". (LibAdmLornetro.CleanApplicationFiles)" & vbCrLf & strCommandError)
            WarningOnCleanFiles = True
        End If

        '------------------------------------------------------------------------'

        Select Case UCase(_FldPlatform)
            Case "UNIX"
                strCommand = "rm " & QuoteUnixPath(_FldDirMain) & "/FILPLATSYS/_*.*"
            Case "WIN32", "WIN64"
                strCommand = "del """ & _FldDirMain & "\FILPLATSYS\_*.*"""
        End Select

        result = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strCommandResult, strCommandError)

        If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
            Tra.warning("Could not delete files _*.* in FILPLATSYS directory on server : " & result & ". (LibAdmLornetro.CleanApplicationFiles)" & vbCrLf & strCommandError)
            WarningOnCleanFiles = True
        End If

        '------------------------------------------------------------------------'

        Select Case UCase(_FldPlatform)
            Case "UNIX"
                ' .users and .passwd are deleted without an existence check, so a missing file is
                ' reported as a warning.
                strCommand = "rm " & QuoteUnixPath(_FldDirMain) & "/.users"
            Case "WIN32", "WIN64"
                strCommand = "del """ & _FldDirMain & "\.users"""
        End Select

        result = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strCommandResult, strCommandError)

        If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
            Tra.warning("Could not delete file .users : " & result & ". (LibAdmLornetro.CleanApplicationFiles)" & vbCrLf & strCommandError)
            WarningOnCleanFiles = True
        End If

        '------------------------------------------------------------------------'

        Select Case UCase(_FldPlatform)
            Case "UNIX"
                strCommand = "rm " & QuoteUnixPath(_FldDirMain) & "/.passwd"
            Case "WIN32", "WIN64"
                strCommand = "del """ & _FldDirMain & "\.passwd"""
        End Select

        result = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strCommandResult, strCommandError)

        If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
            Tra.warning("Could not delete file .passwd : " & result & ". (LibAdmLornetro.CleanApplicationFiles)" & vbCrLf & strCommandError)
            WarningOnCleanFiles = True
        End If

        '------------------------------------------------------------------------'

        Select Case UCase(_FldPlatform)
            Case "UNIX"
                ' Here strCommand holds a plain path for isFileExist. X3APPLI.ini is deleted only
                ' when it exists, so its absence raises no warning.
                strCommand = _FldDirMain & "/X3APPLI.ini"
            Case "WIN32", "WIN64"
                strCommand = _FldDirMain & "\X3APPLI.ini"
        End Select

        result = _adxAdmSolution.AdxSadfsqCli.isFileExist(strCommand)

        If result = Client.AdxServeur.CST_RESPONSE_OK Then
            Select Case UCase(_FldPlatform)
                Case "UNIX"
                    strCommand = "rm " & QuoteUnixPath(_FldDirMain) & "/X3APPLI.ini"
                Case "WIN32", "WIN64"
                    strCommand = "del """ & _FldDirMain & "\X3APPLI.ini"""
            End Select

            result = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strCommandResult, strCommandError)

            If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
                Tra.warning("Could not delete file X3APPLI.ini : " & result & ". (LibAdmLornetro.CleanApplicationFiles)" & vbCrLf & strCommandError)
                WarningOnCleanFiles = True
            End If
        End If

        '------------------------------------------------------------------------'

        Select Case UCase(_FldPlatform)
            Case "UNIX"
                ' FOLDERS.xml lives under _FldDir, not under _FldDirMain like the other targets.
                strCommand = "rm " & QuoteUnixPath(_FldDir) & "/FOLDERS.xml"
            Case "WIN32", "WIN64"
                strCommand = "del """ & _FldDir & "\FOLDERS.xml"""
        End Select

        result = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strCommandResult, strCommandError)

        If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
            Tra.warning("Could not delete file FOLDERS.xml : " & result & ". (LibAdmLornetro.CleanApplicationFiles)" & vbCrLf & strCommandError)
            WarningOnCleanFiles = True
        End If

        '------------------------------------------------------------------------'

        Select Case UCase(_FldPlatform)
            Case "UNIX"
                ' The same existence check as for X3APPLI.ini, so a missing X3.new is not a
                ' warning.
                strCommand = _FldDirMain & "/X3.new"
            Case "WIN32", "WIN64"
                strCommand = _FldDirMain & "\X3.new"
        End Select

        result = _adxAdmSolution.AdxSadfsqCli.isFileExist(strCommand)

        If result = Client.AdxServeur.CST_RESPONSE_OK Then
            Select Case UCase(_FldPlatform)
                Case "UNIX"
                    strCommand = "rm " & QuoteUnixPath(_FldDirMain) & "/X3.new"
                Case "WIN32", "WIN64"
                    strCommand = "del """ & _FldDirMain & "\X3.new"""
            End Select

            result = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strCommandResult, strCommandError)

            If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
                Tra.warning("Could not delete file X3.new : " & result & ". (LibAdmLornetro.CleanApplicationFiles)" & vbCrLf & strCommandError)
                WarningOnCleanFiles = True
            End If
        End If

        '------------------------------------------------------------------------'

        result = ConfigureHttpServer()
        ' strCommandError still holds the text from the last runCmd above. That case already set
        ' the flag, so only the ConfigureHttpServer result can add a warning here.
        If (result <> Client.AdxServeur.CST_RESPONSE_OK) OrElse (strCommandError <> "") Then
            WarningOnCleanFiles = True
        End If

        If WarningOnCleanFiles = False Then
            Tra.info("File cleaning process performed with success. (LibAdmLornetro.CleanApplicationFiles)")
            Return "OK"
        Else
            Tra.info("File cleaning process performed with warnings. (LibAdmLornetro.CleanApplicationFiles)")
            Return "WNG_CLEAN_FILES"
        End If

    End Function
#End Region

#Region "Lancement de l'import du dossier en batch"
    ''' <summary>
    ''' Builds the list of import step names, with four data steps only when _bValfil is set and the
    ''' folder definition step always. It sets every step to "wait", writes the progress file, and
    ''' then calls ThreadImpFld directly on the calling thread. It returns "OK" whatever that run
    ''' produced.
    ''' </summary>
    Public Function ImportDossier() As String
        Dim _lstStep As ArrayList = New ArrayList
        If _bValfil Then
            _lstStep.Add("Folder scripts generation")
            _lstStep.Add("Database user creation")
            _lstStep.Add("Srf files generation")
            _lstStep.Add("Data loading into database")
        End If

        _lstStep.Add("Folder definition generation")

        ' Each ToArray call returns a new array, so the state array can be changed without
        ' touching the step texts.
        _lstStepText = _lstStep.ToArray(GetType(String))

        _lstStepState = _lstStep.ToArray(GetType(String))

        ' There are five steps when _bValfil is set and one otherwise.
        For i = 0 To _lstStep.Count - 1
            _lstStepState(i) = "wait"
        Next i
        ' Called only after both arrays are filled and every state is "wait", before the import
        ' itself runs.
        Call createProgressFile()

        Call ThreadImpFld()

        ImportDossier = "OK"
    End Function
#End Region

End Class
