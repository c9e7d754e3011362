' Prepares a remote runtime server for one named service in three steps: registry settings, a
' services-file port entry, and an env.bat batch file. Each function builds its content locally,
' then hands it to the remote client objects reached through _adxAdmAdxInstall. Registry text is
' built in memory; the services file and env.bat go through a per-component Scripts folder under
' the temp directory, keyed by server, name and type. All three read the class's shared fields
' (service name, port, runtime directory, database type and home, cfg) and branch on ORACLE versus
' SQLSERVER and on the FULL type. They do not call one another and report through string codes
' rather than exceptions.
Option Strict Off
Option Explicit On

Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Comm
Imports BeldeLix.console.Comm.Client
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces
Imports System.Text
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32

Partial Public Class ServeurMoteur

    Private Function SetupRegistry() As String
        Dim KeyContent As String, TmpString As String, StrRes As String
        Dim KeyName As String, KeyValue As String
        Dim UserServicePwd As String
        Dim AdxEnvOra As String, Env As String
        Dim ValAmp As String, Cmd As String, Repbin As String

        Dim AEnv As StringWriter
        Dim srvWINDIR As String
        Dim value As Object

        Dim strComponentTmpPath As String
        strComponentTmpPath = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"

        Tra.info("Starting registry update process. (LibAdmAdonix.SetupRegistry)")
        Dim value_ADXNOAR As Object
        Dim tmpClient As String
        Dim srvDbPath As String
        Dim srvWebPath As String
        Dim srvEnvPath As String
        Dim srvDbPlatform As String
        Dim srvADXDIR As String
        tmpClient = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp

        srvADXDIR = _AdxDir
        srvWebPath = _WebHome
        srvEnvPath = _DbHome
        If Not _bNTiers Then
            srvDbPlatform = _DbDir
        Else
            srvDbPlatform = _DbDir
        End If

        ' WINDIR is asked of the remote server, not read locally, because the SHELL value must be
        ' a cmd.exe path on the target machine. An answer starting with the error prefix aborts
        ' before any registry text is built.
        srvWINDIR = _adxAdmAdxInstall.AdxdWhatCli.AskWhat("WINDIR")
        If srvWINDIR.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX) Then
            ' en cas d'erreur renvoyer le message d'erreur
            Tra.error("Error while retrieving value for WINDIR : " & srvWINDIR & ". (LibAdmAdonix.SetupRegistry)")
            SetupRegistry = "ERR_ADDING_SERVICE"
            Exit Function
        End If
        Repbin = srvWINDIR & "\system32\cmd.exe"
        Cmd = Repbin
        ' The .reg text is assembled in memory, and every value line has the form "NAME"="VALUE".
        ' Backslashes in path-like values are doubled because .reg string values treat a backslash
        ' as an escape, so D:\rt is written as D:\\rt.
        AEnv = New StringWriter()
        AEnv.WriteLine(RegistryHeader)
        AEnv.WriteLine()
        ' The key uses the upper-cased service name, so names differing only in case write to the
        ' same key.
        AEnv.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\ADONIX\X3RUNTIME\" & UCase(_AdxName) & "]")
        ' ADXHSD is written with an empty value only for the FULL type. UCase makes the comparison
        ' case-insensitive here and in the checks below.
        If UCase(_AdxType) = "FULL" Then
            KeyName = "ADXHSD" : KeyValue = ""
            AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        End If
        KeyName = "ADXORAOPT" : KeyValue = "2"
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        ' DBTYP is written only for the two recognised database types. Any other _DbType gets no
        ' DBTYP line and no database-specific entries in the Select further down.
        If UCase(_DbType) = "SQLSERVER" Then
            KeyName = "DBTYP" : KeyValue = "SQLS7"
            AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        ElseIf UCase(_DbType) = "ORACLE" Then
            KeyName = "DBTYP" : KeyValue = "ORACLE"
            AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        End If
        KeyName = "NLS_SORT" : KeyValue = "BINARY"
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        If _AdxServiceUsr = "" Then
            KeyName = "UserService" : KeyValue = "localsystem"
            AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        Else
            KeyName = "UserService" : KeyValue = _AdxServiceUsr
            KeyValue = KeyValue.Replace("\", "\\")
            AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        End If

        ' Encryption runs only for passwords longer than one character, and the first six
        ' characters of the encrypted string are dropped. If the password is empty or one
        ' character, or if encryption or Substring throws, UserServicePwd stays Nothing. The key
        ' is then still written, with an empty value. The Catch also clears _AdxServicePwd, so
        ' later uses of that field on this object see it empty.
        Try
            If _AdxServicePwd.Length > 1 Then
                UserServicePwd = AdxServeur.cryptPasswd(_AdxServicePwd)
                UserServicePwd = UserServicePwd.Substring(6, UserServicePwd.Length - 6)
            End If
        Catch e As Exception
            _AdxServicePwd = ""
        End Try
        KeyName = "UserServicePwd" : KeyValue = UserServicePwd
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))

        KeyName = "SIZREQ" : KeyValue = "1400"
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        KeyName = "X3WEBHOME" : KeyValue = srvWebPath
        KeyValue = KeyValue.Replace("\", "\\")
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        ' Database-specific entries: ORACLE gets home, SID, both versions, LOCAL and NLS_LANG.
        ' SQLSERVER gets the tool path, database name, data source and instance.
        Select Case UCase(_DbType)
            Case "ORACLE"
                KeyName = "ORACLE_HOME" : KeyValue = srvEnvPath
                KeyValue = KeyValue.Replace("\", "\\")
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                KeyName = "ORACLE_SID" : KeyValue = _OraSid
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                KeyName = "ORACLE_VER" : KeyValue = _DbVer
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                KeyName = "ORACLE_SVER" : KeyValue = _DbSVer
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                ' For an n-tier install, LOCAL carries the database link and TNS_ADMIN points at
                ' the runtime directory. A local install writes an empty LOCAL and no TNS_ADMIN.
                If _bNTiers Then
                    KeyName = "LOCAL" : KeyValue = _DbLink
                    AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                    KeyName = "TNS_ADMIN" : KeyValue = srvADXDIR
                    KeyValue = KeyValue.Replace("\", "\\")
                    AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                Else
                    KeyName = "LOCAL" : KeyValue = ""
                    AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))

                End If
                KeyName = "NLS_LANG" : KeyValue = "AMERICAN_AMERICA.AL32UTF8"
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
            Case "SQLSERVER"
                KeyName = "SQLS7_OSQL" : KeyValue = srvEnvPath
                KeyValue = KeyValue.Replace("\", "\\")
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                KeyName = "SQLS7_SID" : KeyValue = _SqlBase
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                KeyName = "DATASOURCE" : KeyValue = _DbLink
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                ' Instance names like SRV\INST contain a backslash, hence the escaping. _SqlBase
                ' and _DbLink are written as they are.
                KeyName = "SQL_INSTANCE" : KeyValue = _SqlInstance
                KeyValue = KeyValue.Replace("\", "\\")
                AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        End Select
        KeyName = "Port" : KeyValue = _AdxPort
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        KeyName = "Service" : KeyValue = _AdxName
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        KeyName = "SHELL" : KeyValue = Cmd
        KeyValue = KeyValue.Replace("\", "\\")
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        ' Derived path example: with _AdxDir D:\rt, TMPDIR becomes D:\\rt\\Tmp in the .reg text.
        KeyName = "TMPDIR" : KeyValue = srvADXDIR & "\Tmp"
        KeyValue = KeyValue.Replace("\", "\\")
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        KeyName = "STUSIZE" : KeyValue = "3"
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        KeyName = "PERFCNT" : KeyValue = ""
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))

        ' The module parameter yields a configuration key, not the setting itself. ADXSDC is
        ' written only for the FULL type, and only when that key exists and its value, trimmed and
        ' upper-cased, is TRUE or ON. A missing key or any other value writes nothing.
        value = cfg.getModuleParameter(CST_MODULE_RUNTIME_USEADXSDC_ENABLED_KEY)
        If (UCase(Me.AdxType) = "FULL") Then
            If (cfg.containsKey(value)) Then
                Select Case cfg.getValue(value).Trim().ToUpper()
                    Case "TRUE", "ON"
                        KeyName = "ADXSDC" : KeyValue = ""
                        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
                End Select
            End If
        End If

        ' ADXNOAR follows the same TRUE/ON rule but applies to every type and is written as 1.
        value_ADXNOAR = cfg.getModuleParameter(CST_MODULE_RUNTIME_ADXNOAR_ENABLED_KEY)
        If (cfg.containsKey(value_ADXNOAR)) Then
            Select Case cfg.getValue(value_ADXNOAR).Trim().ToUpper()
                Case "TRUE", "ON"
                    KeyName = "ADXNOAR" : KeyValue = "1"
                    AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
            End Select
        End If

        KeyName = "ADXGEN" : KeyValue = "TRUE"
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))

        ' PATH starts with the database binaries (bin for ORACLE, binn for SQLSERVER), then the
        ' runtime bin, ebin and lib, then a literal %PATH% so the existing path is kept at
        ' expansion. Example: _DbHome C:\db and _AdxDir D:\rt give
        ' C:\db\bin;D:\rt\bin;D:\rt\ebin;D:\rt\lib;%PATH% before escaping.
        TmpString = _DbHome
        Select Case UCase(_DbType)
            Case "ORACLE"
                TmpString = TmpString & "\bin" & ";"
            Case "SQLSERVER"
                TmpString = TmpString & "\binn" & ";"
        End Select

        ValAmp = TmpString & _AdxDir & "\bin;" & _AdxDir & "\ebin;" & _AdxDir & "\lib;%PATH%"
        KeyName = "PATH" : KeyValue = ValAmp
        KeyValue = KeyValue.Replace("\", "\\")
        AEnv.WriteLine(Chr(34) & KeyName & Chr(34) & "=" & Chr(34) & KeyValue & Chr(34))
        ' Closing a StringWriter keeps its buffer, so ToString below still returns the full text.
        AEnv.Close()

        ' The whole .reg text is imported remotely in one call. Any response other than the OK
        ' constant is logged and returned unchanged to the caller.
        StrRes = _Ctrl.AdxRegImp(_adxAdmAdxInstall.AdxSadfsqCli, AEnv.ToString(), cfg)


        If (StrRes <> AdxServeur.CST_RESPONSE_OK) Then
            Tra.error("Error in distant registry configuration : " & StrRes & ". (LibAdmAdonix.SetupRegistry)" & vbNewLine & Env & CrLf & KeyContent)
            Return StrRes
        End If

        Tra.info("Distant registry configuration finished. (LibAdmAdonix.SetupRegistry)")

        Return "OK"

    End Function

    ''' <summary>
    ''' Ensures the remote services file maps the service name to its port over tcp. The file is
    ''' downloaded into the Scripts temp folder, rewritten as servicesnew, and uploaded only when no
    ''' exact entry already exists.
    ''' </summary>
    Private Function UpdServicesFile() As String
        Dim LineServices As String, Copieservices As Boolean, ServicesFilePath As String, updateis2RequestedImp As Boolean
        Dim AdxTempConfig As String, GetServiceOk As Boolean, PortAlreadyUsed As Boolean
        Dim TabPort() As String, ReadSrv As StreamReader, WriteSrv As StreamWriter, LineSeparator As String, StrRes As String
        Dim strComponentTmpPath As String
        Dim warningOnUpdate As Boolean = False

        strComponentTmpPath = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"

        ' The path and line separator follow the runtime platform. UNIX uses /etc/services with
        ' LF; otherwise the file under the remote WINDIR is used with CRLF, so rewritten lines
        ' keep the file's native endings.
        If UCase(_AdxPlatform) = "UNIX" Then
            ServicesFilePath = "/etc/services"
            LineSeparator = ControlChars.Lf
        Else
            StrRes = _adxAdmAdxInstall.AdxdWhatCli.AskWhat("WINDIR")
            If StrRes.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX) Then
                ' en cas d'erreur renvoyer le message d'erreur
                Tra.error("Error while retrieving value for WINDIR : " & StrRes & ". (LibAdmAdonix.UpdServicesFile)")
                Return "ERR_ADDING_SERVICE"
            End If
            ServicesFilePath = StrRes & "\system32\drivers\etc\Services"
            LineSeparator = CrLf
        End If

        'Copy the server's Services file to the local temporary folder
        StrRes = _adxAdmAdxInstall.AdxSadfsqCli.getFile(ServicesFilePath, strComponentTmpPath & Config.PLATFORMSEP & "services")
        If (StrRes <> AdxServeur.CST_RESPONSE_OK) Then
            Tra.error("Error while retrieving Services file : " & StrRes & ". (LibAdmAdonix.UpdServicesFile)")
            Return "ERR_ADDING_SERVICE"
        End If
        ' Both streams use ISO-8859-1, a single-byte encoding, so every byte of lines that are
        ' copied through keeps its value even when it is not ASCII.
        ReadSrv = New StreamReader(strComponentTmpPath & Config.PLATFORMSEP & "services", Encoding.GetEncoding("ISO-8859-1"))

        WriteSrv = New StreamWriter(strComponentTmpPath & Config.PLATFORMSEP & "servicesnew", False, Encoding.GetEncoding("ISO-8859-1"))
        LineServices = ReadSrv.ReadLine()
        While Not LineServices Is Nothing
            ' Splitting on an empty separator array splits on whitespace, and RemoveEmptyEntries
            ' drops runs of spaces. For example, "x3   1800/tcp  # note" gives x3, 1800/tcp, #,
            ' note. Lines with fewer than two tokens, such as blank lines, are copied untouched.
            TabPort = LineServices.Split(New Char() {}, System.StringSplitOptions.RemoveEmptyEntries)

            If TabPort.Length > 1 Then
                ' There are four cases, shown with name x3 and port 1801. "x3 1801/tcp" is kept
                ' and marks the entry as present. "x3 1800/tcp" is dropped, so the line appended
                ' later replaces it. "other 1801/tcp" is dropped and flagged as a port conflict.
                ' Anything else is copied.
                If _AdxName = TabPort(0).Trim() AndAlso TabPort(1).Trim() = _AdxPort & "/tcp" Then
                    'If Service is in the file and port is the same
                    GetServiceOk = True
                    WriteSrv.Write(LineServices & LineSeparator)
                ElseIf _AdxName = TabPort(0).Trim() Then
                    Tra.warning("Service name already used in Services file : " & _AdxName & ". Port assigned to service will be updated.(LibAdmAdonix.UpdServicesFile)")
                ElseIf TabPort(1).Trim() = _AdxPort & "/tcp" Then
                    PortAlreadyUsed = True
                    Tra.error("Port number already used in Services file : " & LineServices & ". (LibAdmAdonix.UpdServicesFile)")
                Else
                    WriteSrv.Write(LineServices & LineSeparator)
                End If
            Else
                WriteSrv.Write(LineServices & LineSeparator)
            End If

            LineServices = ReadSrv.ReadLine()

        End While
        ReadSrv.Close()
        ' A new line is appended only when no exact entry was found and no other name holds the
        ' port.
        If Not GetServiceOk Then
            If Not PortAlreadyUsed Then
                WriteSrv.Write(_AdxName & "    " & _AdxPort & "/tcp    #Adonix Solution" & _adxSolution.Name & LineSeparator)
            End If
        End If
        WriteSrv.Flush()
        WriteSrv.Close()

        ' On a port conflict the function returns after servicesnew is written but before any
        ' upload, so the remote file is left unchanged.
        If (PortAlreadyUsed) Then
            Return "ERR_ADDING_SERVICE"
        End If

        ' The upload happens only when the file changed. A failed upload is downgraded to a
        ' warning and reported through WNG_UPDATE_SERVICE_FILE instead of an error.
        If Not GetServiceOk Then
            StrRes = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(strComponentTmpPath & Config.PLATFORMSEP & "servicesnew", ServicesFilePath)
            If StrRes <> AdxServeur.CST_RESPONSE_OK Then
                Tra.warning("Could not update Services file, using port number instead of service name to start service . (LibAdmAdonix.UpdServicesFile)")
                warningOnUpdate = True
            End If
        End If

        If Not warningOnUpdate Then
            Tra.info("Services file updated with success. (LibAdmAdonix.UpdServicesFile)")
            Return "OK"
        Else
            Tra.info("Services file updated with warnings. (LibAdmAdonix.UpdServicesFile)")
            Return "WNG_UPDATE_SERVICE_FILE"

        End If

    End Function

    ''' <summary>
    ''' Writes env.bat into the Scripts temp folder with SET lines that mirror the registry values,
    ''' then copies it to bin\env.bat under the runtime directory on the server. The copy response
    ''' is returned as is.
    ''' </summary>
    Private Function GenEnvNT() As String
        Dim KeyName As String, KeyValue As String
        Dim AEnv As StreamWriter
        Dim strComponentTmpPath As Object, strLowPerf As String
        Dim tmpClient As String, strEnvSup As String, Env As String, NormEnvPath As String, StrRes As String
        Dim value_ADXNOAR As Object
        Dim srvADXDIR As String
        Dim srvEnvPath As String
        Dim value As Object

        strComponentTmpPath = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"

        srvADXDIR = _AdxDir
        srvEnvPath = _DbHome
        AEnv = New StreamWriter(strComponentTmpPath & Config.PLATFORMSEP & "env.bat", False, Codage_8859_1)

        AEnv.WriteLine("@echo off")
        ' ADXDIR is set first because later lines such as TMPDIR and REP_TMP refer to %ADXDIR%,
        ' and the batch expands each line when it runs.
        AEnv.WriteLine("SET ADXDIR=" & srvADXDIR)
        AEnv.WriteLine("SET ADXGEN=TRUE")

        ' Same TRUE/ON rule as in SetupRegistry, but here the flags are written as 1.
        value = cfg.getModuleParameter(CST_MODULE_RUNTIME_USEADXSDC_ENABLED_KEY)
        If (UCase(Me.AdxType) = "FULL") Then
            If (cfg.containsKey(value)) Then
                Select Case cfg.getValue(value).Trim().ToUpper()
                    Case "TRUE", "ON"
                        AEnv.WriteLine("SET ADXSDC=1")
                End Select
            End If
        End If

        value_ADXNOAR = cfg.getModuleParameter(CST_MODULE_RUNTIME_ADXNOAR_ENABLED_KEY)
        If (cfg.containsKey(value_ADXNOAR)) Then
            Select Case cfg.getValue(value_ADXNOAR).Trim().ToUpper()
                Case "TRUE", "ON"
                    AEnv.WriteLine("SET ADXNOAR=1")

            End Select
        End If

        ' LOWPERF defaults to 0. It becomes 1 only if the runtime XML has the node and its
        ' trimmed, lower-cased text is "true". Any exception while reading it leaves 0.
        strEnvSup = "0"
        If _xmlComposantRuntime.SelectSingleNode("/module/runtime.system.lowperformance") IsNot Nothing Then
            Try
                strLowPerf = _xmlComposantRuntime.SelectSingleNode("/module/runtime.system.lowperformance").InnerText.Trim().ToLower()
                If strLowPerf = "true" Then
                    strEnvSup = "1"
                End If
            Catch e As Exception

            End Try
        End If
        AEnv.WriteLine("SET LOWPERF=" & strEnvSup)
        AEnv.WriteLine("SET TMPDIR=%ADXDIR%\tmp")
        AEnv.WriteLine("SET SHELL=%SystemRoot%\System32\CMD.exe")
        AEnv.WriteLine("")

        ' AE_SERVICE carries the port number and AE_SERVICE_NAME the service name.
        AEnv.WriteLine("SET AE_SERVICE=" & _AdxPort)
        AEnv.WriteLine("SET AE_SERVICE_NAME=" & _AdxName)

        AEnv.WriteLine("SET AE_SERVICE_DEST=C:\WINNT\System32\")
        AEnv.WriteLine("SET AE_SERVICE_FORMAT=ADXD.bat")
        AEnv.WriteLine("")

        ' PATH has the same order as the registry PATH, but batch values need no backslash
        ' escaping. For other database types no PATH line is written.
        Select Case UCase(_DbType)
            Case "ORACLE"
                AEnv.WriteLine("SET PATH=" & srvEnvPath & "\bin;" & srvADXDIR & "\bin;" & srvADXDIR & "\ebin;" & srvADXDIR & "\lib;%PATH%")
                AEnv.WriteLine("SET ORACLE_SID=" & _OraSid)
                If _bNTiers Then
                    AEnv.WriteLine("SET LOCAL=" & _DbLink)
                    AEnv.WriteLine("SET TNS_ADMIN=" & srvADXDIR)
                Else ' local installation
                    AEnv.WriteLine("SET LOCAL=")
                End If
                ' The separator follows the database platform, not the runtime platform: / for
                ' UNIX, \ otherwise.
                If UCase(_DbPlatform) = "UNIX" Then
                    AEnv.WriteLine("SET DBSEP_PATH=/")
                Else
                    AEnv.WriteLine("SET DBSEP_PATH=\")
                End If
                AEnv.WriteLine("SET ORACLE_HOME=" & srvEnvPath)
                AEnv.WriteLine("set NLS_LANG=AMERICAN_AMERICA.AL32UTF8")
            Case "SQLSERVER"
                AEnv.WriteLine("SET PATH=" & srvEnvPath & "\binn;" & srvADXDIR & "\bin;" & srvADXDIR & "\ebin;" & srvADXDIR & "\lib;%PATH%")
                AEnv.WriteLine("SET DATASOURCE=" & _DbLink)
                AEnv.WriteLine("SET SQLS7_SID=" & _SqlBase)
                AEnv.WriteLine("SET SQLS7_OSQL=" & srvEnvPath)
        End Select
        AEnv.WriteLine("SET STUSIZE=3")
        AEnv.WriteLine("SET NLS_SORT=BINARY")

        If UCase(_AdxType) = "FULL" Then
            AEnv.WriteLine("SET ADXHSD=")
        End If
        AEnv.WriteLine("SET DOSS_REF=" & GetRacineFolder())
        AEnv.WriteLine("SET DBVER=" & _DbVer)
        Select Case UCase(_DbType)
            Case "ORACLE"
                AEnv.WriteLine("SET EXE_SQL=" & Chr(34) & srvEnvPath & "\bin\sqlplus" & Chr(34))

                ' Data and index directories come from the solution's database component
                ' dictionary.
                AEnv.WriteLine("SET DATA_PATH=" & _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirdat"))
                AEnv.WriteLine("SET INDEX_PATH=" & _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradiridx"))
                AEnv.WriteLine("SET REP_TMP=%ADXDIR%\tmp")
                AEnv.WriteLine("SET MAX_SIZE=8191")
            Case "SQLSERVER"
                AEnv.WriteLine("set EXE_OSQL=" & Chr(34) & srvEnvPath & "\Binn\osql" & Chr(34))
                ' DB_NAM joins the database server name and instance with a backslash, for example
                ' SRV and INST give SRV\INST.
                AEnv.WriteLine("set DB_NAM=" & _adxSolution.ComponentDatabase.ServerName & "\" & _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance"))
                AEnv.WriteLine("set REP_TMP=" & Chr(34) & "%ADXDIR%\tmp" & Chr(34))
                AEnv.WriteLine("set REP_RUN=" & Chr(34) & "%ADXDIR%" & Chr(34))
                AEnv.WriteLine("set REP_DAT=" & _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqldirdat"))
        End Select
        ' Closing flushes the writer, so the local env.bat is complete before it is copied.
        AEnv.Close()

        ' The remote copy response is returned whether it succeeded or not, so callers compare it
        ' with CST_RESPONSE_OK rather than with "OK".
        StrRes = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(strComponentTmpPath & Config.PLATFORMSEP & "env.bat", _AdxDir & "\bin\env.bat")

        If StrRes = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("Transfer of file env.bat ok. (LibAdmAdonix.GenEnvNT)")
        Else
            Tra.error("Error while transfering file env.bat : " & StrRes & ". (LibAdmAdonix.GenEnvNT)")
        End If
        Return StrRes

    End Function

End Class
