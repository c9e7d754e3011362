' Sets up, reconfigures or removes a runtime component of a solution. Command-line style flags
' pick the mode. A mode-specific routine then gathers server connections and settings from the
' solution object and the component's module XML into a ServeurMoteur instance. Main opens the
' remaining admin connections and calls that engine's read, configure and update steps in a fixed
' order. The caller constructs SrvRuntime, may read ConfiguratorParameters, then calls
' LaunchConfigurator, which runs Main, closes every admin connection it opened and stamps the
' progress end time. Errors travel as string keys that ErrCode turns into numbers; ErrMess logs
' the matching text and always throws, which ends Main.
Imports System.IO
Imports BeldeLix.Console
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Texts
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Configuration

''' <summary>
''' Holds the state of one configuration run; every gathered setting is handed to the ServeurMoteur
''' instance sm, whose methods are called for the reads and updates of the installation and solution
''' files.
''' </summary>
Public Class SrvRuntime
    Implements IAdxConfigurator

    ' ----- Attributes -----
    Private Cfg As Config
    ''' <summary>
    ''' Created in the constructor and exposed through ConfiguratorTrace; OutPut, ErrMess and the
    ''' help text all write here.
    ''' </summary>
    Private tra As MonitoredMemoryTrace

    ''' <summary>
    ''' Localised texts, used for the "cannot open server" message on every connection failure.
    ''' </summary>
    Private _txtHelper As IText
    ''' <summary>
    ''' Module XML of the runtime component; its /module child elements supply ports, logins, paths
    ''' and the install status that decides between setup, update and drop.
    ''' </summary>
    Private _xmlComposantRuntime As Xml.XmlDocument
    Private _adxSolution As IAdxSolution
    ''' <summary>
    ''' Text built once by createParameters from the arguments and the module XML, returned by
    ''' ConfiguratorParameters.
    ''' </summary>
    Private _strParameter As String
    ''' <summary>
    ''' Admin connection to the server holding the solution; FullParams and DropParams may open it
    ''' early, otherwise Main opens it from the solution's server.
    ''' </summary>
    Private _adxAdmSolution As AdxAdmin
    ''' <summary>
    ''' Admin connection to the runtime server; each parameter routine opens it and Main reuses it
    ''' while it is still connected.
    ''' </summary>
    Private _adxAdmAdxInstall As AdxAdmin
    ''' <summary>
    ''' Admin connection to the database server, opened only when the database component is not
    ''' manually configured.
    ''' </summary>
    Private _adxAdmAdxDatabase As AdxAdmin
    ''' <summary>
    ''' Module controller given to the constructor and passed on only to the engine.
    ''' </summary>
    Private _Ctrl As ModuleCtrl

    ''' <summary>
    ''' Flag and file arguments given to the constructor; Main scans them left to right.
    ''' </summary>
    Private Args() As String
    ''' <summary>
    ''' Set by /S; suppresses OutPut but not the lines written straight to the trace.
    ''' </summary>
    Private bSilentMode As Boolean = False
    Private bWarning As Boolean = False
    Private FicParams As String = ""
    ''' <summary>
    ''' Field used as Main's loop counter.
    ''' </summary>
    Dim i As Integer

    ' Variables runtime
    Private WithEvents sm As ServeurMoteur
    ''' <summary>
    ''' Request server of the runtime machine, set by whichever parameter routine runs and handed to
    ''' sm before the admin connections are checked.
    ''' </summary>
    Private AdxReqSrv As Serveur
    ''' <summary>
    ''' Request server of the folder machine; only FullParams and DropParams set it, while MAIN and
    ''' TEST reuse AdxReqSrv instead.
    ''' </summary>
    Private FldReqSrv As Serveur
    ''' <summary>
    ''' Holds "OK" or an error key such as "ERR_RUNTIME_NOT_ACTIVE" from the last step; compared
    ''' case-insensitively and mapped to a number by ErrCode.
    ''' </summary>
    Private Resu As String              ' mode de returns des fonctions 
    ''' <summary>
    ''' Working folder of this run, built in Main from the temp directory and the runtime's server,
    ''' name and type.
    ''' </summary>
    Private CompoServ As String

    ' ----- Constantes -----
    Const NoCr As String = "NOCR"        ' no return char. after message

    'variable de progression
    Public Event ProgressChanged As EventHandler Implements IAdxConfigurator.ProgressChanged
    ''' <summary>
    ''' Returns Nothing until Main has created sm, so a caller polling progress before that point
    ''' sees no document.
    ''' </summary>
    Public ReadOnly Property XmlProgress As Xml.XmlDocument Implements IAdxConfigurator.XmlProgress
        Get
            If sm IsNot Nothing Then Return sm.Xmlprogress
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Forwards each progress event of the engine with this object as sender, so listeners of the
    ''' configurator need not subscribe to sm.
    ''' </summary>
    Sub catchprogresChange(ByVal sender As Object, ByVal arg As EventArgs) Handles sm.ProgressChanged
        RaiseEvent ProgressChanged(Me, EventArgs.Empty)
    End Sub



    '--------------------------------------------------------------------------------------------------
    ' Extraction des parametres de la command ligne et lancement du traitement
    '--------------------------------------------------------------------------------------------------
    Public Sub Main()
        'init sm
        sm = New ServeurMoteur(tra, _Ctrl, Cfg)
        ' Main builds a fresh engine on every call and clears the three flags that the switches
        ' below may set.
        sm.bDrop = False
        sm.bAdxWrk = False
        sm.bAltern = False

        ' ----- Vérification de la présence d'arguments -----
        If Args.Length > 0 Then
            ' Switches may come in any order, but scanning stops at the first argument that is
            ' neither a switch nor a file reference.
            For i = 0 To Args.Length - 1
                If Args(i)(0) = "/" Then
                    ' Matching goes through UCase, so "/main" equals "/MAIN"; an unknown switch
                    ' goes to ErrMess(1), which throws and ends the run.
                    Select Case UCase(Args(i))
                        ' Help is written and Main returns without error; LaunchConfigurator then
                        ' finds no admin connection to close.
                        Case "/?" : AffAideCommandes() : Exit Sub
                        Case "/S" : bSilentMode = True 'silent mode
                        Case "/FULL" : sm.AdxType = "FULL"
                        Case "/MAIN" : sm.AdxType = "MAIN"
                        ' /TEST is the only type switch that also sets bAltern; when several type
                        ' switches are given, the last one wins.
                        Case "/TEST" : sm.bAltern = True : sm.AdxType = "TEST"
                        Case "/WRK" : sm.bAdxWrk = True
                        Case "/DROP" : sm.bDrop = True
                        Case Else : ErrMess(1)
                    End Select
                ElseIf Args(i)(0) = "@" Then
                    ' Strips the leading "@": "@params.txt" gives the path "params.txt", which
                    ' must exist before loading is tried.
                    FicParams = Right(Args(i), Len(Args(i)) - 1)
                    If Not File.Exists(FicParams) Then
                        ErrMess(2)
                    Else
                        Try
                            LoadParams()
                        Catch ex As Exception
                            ' Any failure while loading the file is reported as incorrect
                            ' parameters, code 1.
                            ErrMess(1)
                        End Try
                    End If
                Else
                    Exit For
                End If
            Next i
        Else
            ' With no arguments at all only the help text is produced and nothing is configured.
            AffAideCommandes()
            Exit Sub
        End If

        ' ---- Get specific command parameters ----
        Try
            ' Drop mode takes precedence over the type switch but still needs one, since the type
            ' later picks the folder server and names the working folder.
            If sm.bDrop Then
                ' Comparing a string with Nothing is true for both an unset and an empty type;
                ' ErrMess throws, so DropParams is not reached.
                If sm.AdxType = Nothing Then Resu = "ERR_ADXTYPE_NOT_SPECIFIED" : ErrMess(ErrCode(Resu), Resu)
                Resu = DropParams()
            Else
                ' Each routine rewrites AdxType in lower case, e.g. /FULL leaves "full", which is
                ' why the later checks in Main apply UCase again.
                Select Case sm.AdxType
                    Case "FULL" : Resu = FullParams()
                    Case "MAIN" : Resu = MainParams()
                    Case "TEST" : Resu = TestParams()
                    ' Reached only when no type switch was given, which gives code 30.
                    Case Else : Resu = "ERR_ADXTYPE_NOT_SPECIFIED"
                End Select
            End If
        Catch gf As IndexOutOfRangeException
            Resu = "ERR_INCORRECT_PARAMETER"
        End Try
        ' Example: if MainParams returns the text "connection refused" from its service-login
        ' test, that is no known key, so ErrCode gives 99 and ErrMess prints the generic abort
        ' text followed by that text.
        If UCase(Resu) <> "OK" Then ErrMess(ErrCode(Resu), Resu)

        ' init sm for admin
        sm.AdxReqSrv = AdxReqSrv

        ' For MAIN and TEST nothing has opened this connection yet, so it is built from the
        ' solution's own server; FULL and DROP arrive here with it already open.
        If _adxAdmSolution Is Nothing Then
            Dim server As Serveur = ServeurProvider.getServeur(_adxSolution.Server, Cfg)
            _adxAdmSolution = New AdxAdmin(server.getHostName(), server.getPort(), server.getUser(), server.getPwd(), Cfg)
        End If
        ' The connected check keeps a connection opened by a parameter routine instead of
        ' reconnecting it.
        If Not _adxAdmSolution.isServerConnected() Then
            Dim sCR As String = _adxAdmSolution.connect()
            If sCR <> AdxServeur.CST_RESPONSE_OK Then
                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(_adxAdmSolution.getHostName())
                tra.error(sCR)
                ' The exception carries no message; the reasons are already in the trace.
                Throw New ApplicationException
            End If
        End If
        sm._adxAdmSolution = _adxAdmSolution

        ' Boolean.Parse accepts only "True" or "False" in any letter case and throws on anything
        ' else; when the value is True, no database connection is made and sm is given none.
        If Not Boolean.Parse(_adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")) Then
            If _adxAdmAdxDatabase Is Nothing Then
                Dim server As Serveur = ServeurProvider.getServeur(_adxSolution.ComponentDatabase.ServerName, Cfg)
                _adxAdmAdxDatabase = New AdxAdmin(server.getHostName(), server.getPort(), server.getUser(), server.getPwd(), Cfg)
            End If
            If Not _adxAdmAdxDatabase.isServerConnected() Then
                Dim sCR As String = _adxAdmAdxDatabase.connect
                If sCR <> AdxServeur.CST_RESPONSE_OK Then
                    tra.error(_txtHelper.getText("errCantOpenServer"))
                    tra.error(_adxAdmAdxDatabase.getHostName())
                    tra.error(sCR)
                    Throw New ApplicationException
                End If
            End If
            sm._adxAdmAdxDatabase = _adxAdmAdxDatabase
        End If

        ' Every parameter routine creates this connection, so normally it is reused here; the
        ' lookup by the module's servername covers the case where it is still Nothing.
        If _adxAdmAdxInstall Is Nothing Then
            Dim server As Serveur = ServeurProvider.getServeur(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.servername").InnerText, Cfg)
            _adxAdmAdxInstall = New AdxAdmin(server.getHostName(), server.getPort(), server.getUser(), server.getPwd, Cfg)
        End If
        If Not _adxAdmAdxInstall.isServerConnected() Then
            Dim sCR As String = _adxAdmAdxInstall.connect()
            If sCR <> AdxServeur.CST_RESPONSE_OK Then
                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(_adxAdmAdxInstall.getHostName())
                tra.error(sCR)
                Throw New ApplicationException
            End If
        End If
        sm._adxAdmAdxInstall = _adxAdmAdxInstall

        ' sm needs the module XML and the solution before ReadAdxInstallsXML and the later steps
        ' run.
        sm._xmlComposantRuntime = _xmlComposantRuntime
        sm._adxSolution = _adxSolution

        ' Example: temp directory "T", separator "/", server "srv1", name "rt1", type "main" gives
        ' "T/Components/srv1_rt1_main"; in drop mode the type keeps the switch's spelling, such as
        ' "FULL". An existing folder is deleted and recreated, so files left by an earlier run
        ' with the same key are removed.
        CompoServ = RessourceHelper.getTempDirectory(Cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & sm.AdxServer & "_" & sm.AdxName & "_" & sm.AdxType
        ' ---- Add compounent folder ----
        If Not Directory.Exists(CompoServ) Then Directory.CreateDirectory(CompoServ) _
            Else Directory.Delete(CompoServ, True) : Directory.CreateDirectory(CompoServ)
        'add script folder
        If Not Directory.Exists(CompoServ & Config.PLATFORMSEP & "Scripts") Then Directory.CreateDirectory(CompoServ & Config.PLATFORMSEP & "Scripts")

        ' The banner goes straight to the trace, so it is written even in silent mode, unlike the
        ' OutPut lines below.
        tra.info("---------------------------------------------------------------------")
        tra.info("Sage Runtime setup " + Date.Now.ToString)
        tra.info("---------------------------------------------------------------------")
        ' Start Message '
        If Not sm.bDrop Then
            Select Case UCase(sm.AdxType)
                Case "MAIN" : tra.info("Starting main process server configuration")
                Case "TEST" : tra.info("Starting TEST main process server configuration")
                Case "FULL" : tra.info("Starting additional process server configuration")
            End Select
            OutPut("") : OutPut("*--- Sage Process server setup ---*")
        Else
            tra.info("Starting runtime deletion")
            OutPut("") : OutPut("*--- Sage Process server deletion ---*")
        End If


        ' Read runtime and solution configuration
        Select Case UCase(sm.AdxType)
            ' MAIN and TEST keep the folders on the runtime machine itself; any other type,
            ' including a drop of a FULL runtime, uses the folder server chosen by FullParams or
            ' DropParams.
            Case "MAIN", "TEST" : sm.FldServer = sm.AdxServer : sm.FLdPlatform = sm.AdxPlatform : sm.FldReqSrv = AdxReqSrv
            Case Else : sm.FldReqSrv = FldReqSrv
        End Select
        ' NoCr only marks the message; OutPut writes it as a separate trace line, just like the
        ' "Ok" that follows.
        OutPut("Reading AdxInstalls on " & sm.AdxServer & "...", NoCr)
        Resu = sm.ReadAdxInstallsXML()
        tra.info("Information from adxinstalls.xml retrieved with success.")
        OutPut("Ok")

        ' check step consistensy
        If sm.bDrop Then
            If sm.bDrop Then OutPut("Runtime deletion.")
            ' Dropping a runtime whose install status is IDLE maps to code 32, "Runtime must be
            ' configured.", and throws before anything is changed.
            If UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) = "IDLE" Then ErrMess(ErrCode("ERR_RUNTIME_NOT_ACTIVE"))
        Else
            If UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) = "ACTIVE" Then tra.info("Process server reconfiguration.")
        End If
        ' The status is compared case-insensitively; bUpdate is true only for UPDATE, which tells
        ' sm that this run updates an existing runtime.
        sm.bUpdate = UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) = "UPDATE"
        If sm.bUpdate Then OutPut("Runtime update.")
        ' For an ACTIVE runtime, adxinstalls.xml is written with the True argument before the
        ' solution is read, and a failure here aborts before configuration starts.
        If UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) = "ACTIVE" Then
            OutPut("Runtime update.")
            Resu = sm.MajAdxInstallsXML(True)
            If UCase(Resu) <> "OK" Then ErrMess(ErrCode(Resu), Resu)
        End If


        OutPut("Reading solution.xml on " & sm.FldServer & "...", NoCr)
        ' Read from the folder server settled above; any result other than OK aborts through
        ' ErrMess.
        Resu = sm.ReadSolutionXML()
        If UCase(Resu) <> "OK" Then ErrMess(ErrCode(Resu), Resu)
        tra.info("Information from solution.xml retrieved with success.")
        OutPut("Ok")

        ' Update adxinstalls.xml. if exception Then warning
        OutPut("Starting configuration :")
        ' The progress file sits in the working folder recreated above, so each run starts without
        ' an old progress file.
        sm.ProgressFile = CompoServ & "\progressfile.xml"
        ' ConfigureRuntime performs the configuration proper; its result follows the same
        ' OK-or-key rule.
        Resu = sm.ConfigureRuntime()
        If UCase(Resu) <> "OK" Then ErrMess(ErrCode(Resu), Resu)

        ' The status written back is "active" after a setup or update and "idle" after a drop, the
        ' value that the drop check above refuses.
        If Not sm.bDrop Then sm.Status = "active" Else sm.Status = "idle"
        OutPut("Updating AdxInstalls.xml on " & sm.AdxServer & "...", NoCr)
        Resu = sm.MajAdxInstallsXML(False)
        ' On failure every step status in the progress XML is set to "ko" before ErrMess throws,
        ' so a progress viewer shows the whole run as failed even though the configuration step
        ' itself returned OK.
        If UCase(Resu) <> "OK" Then
            Dim headerstatus As Xml.XmlNodeList
            headerstatus = sm.Xmlprogress.SelectNodes("/progress/step/status")
            For Each status As Xml.XmlNode In headerstatus
                status.InnerText = "ko"
            Next
            ErrMess(ErrCode(Resu), Resu)
        End If
        tra.info("Update of adxinstalls.xml ok.")
        OutPut("Ok")

        ' Update solution.xml
        OutPut("Updating solution.xml on " & sm.AdxServer & "...", NoCr)
        ' Same handling as for adxinstalls.xml: solution.xml is written only after adxinstalls.xml
        ' succeeded, and a failure marks all steps "ko".
        Resu = sm.MajSolutionXML()
        If UCase(Resu) <> "OK" Then
            Dim headerstatus As Xml.XmlNodeList
            headerstatus = sm.Xmlprogress.SelectNodes("/progress/step/status")
            For Each status As Xml.XmlNode In headerstatus
                status.InnerText = "ko"
            Next
            ErrMess(ErrCode(Resu), Resu)
        End If
        tra.info("Update of solution.xml ok.")
        OutPut("Ok")

        ' The End
        If bWarning Then
            OutPut("Process server setup finished with warnings. Please check trace file.")
            tra.info("[Warning]")
        Else
            OutPut("Process server setup finished.")
            tra.info("[End]")
        End If
    End Sub


    '--------------------------------------------------------------------------------------------------
    ' Stocker les parametres issus du fichier de commandes dans les structures adequates
    '--------------------------------------------------------------------------------------------------
    Private Sub LoadParams()

    End Sub

    '--------------------------------------------------------------------------------------------------
    ' Configuration Main runtime
    '--------------------------------------------------------------------------------------------------
    Private Function MainParams() As String
        ' For MAIN the runtime server and name come from the solution's main runtime component,
        ' while port, service login, serial path, database and HTTP settings come from the module
        ' XML.
        sm.AdxType = "main"
        sm.AdxServer = _adxSolution.ComponentRuntimeMain.ServerName

        ' Opens the admin connection to the runtime server with that server's admin credentials; a
        ' failure is traced and rethrown, which aborts Main.
        AdxReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentRuntimeMain.ServerName, Cfg)
        Try
            _adxAdmAdxInstall = New AdxAdmin(AdxReqSrv.getHostName(), AdxReqSrv.getPort(), AdxReqSrv.getUser(), AdxReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        Dim sCR = _adxAdmAdxInstall.connect
        If Not sCR = AdxServeur.CST_RESPONSE_OK Then
            ' The connection is closed before throwing, so LaunchConfigurator finds it already
            ' closed.
            _adxAdmAdxInstall.close()
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(sCR)
            Throw New ApplicationException
        End If

        ' The platform comes from the admin session, so the connection must have succeeded first.
        sm.AdxPlatform = _adxAdmAdxInstall.PlateForm
        sm.AdxName = _adxSolution.ComponentRuntimeMain.Name
        sm.AdxPort = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxport").InnerText()
        sm.AdxServiceUsr = _xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxserviceusr").InnerText()
        ' The service password is held in the module XML in encoded form and decrypted before it
        ' is given to sm.
        sm.AdxServicePwd = AdxServeur.decryptPasswd(_xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxservicepwd").InnerText())

        ' The service login is tested only for a named account other than LocalSystem, compared in
        ' lower case; VB's And evaluates both sides, which does no harm here.
        If (sm.AdxServiceUsr <> "") And (LCase(sm.AdxServiceUsr) <> "localsystem") Then
            Dim server As Serveur = ServeurProvider.getServeur(_adxSolution.ComponentRuntimeMain.ServerName, Cfg)

            Dim _adxAdmAdxInstallTEST As AdxAdmin
            Try
                ' A throwaway admin session with the service account's credentials checks that the
                ' account can log on; it is closed in every case, and a failure returns the
                ' message or response text instead of throwing.
                _adxAdmAdxInstallTEST = New AdxAdmin(AdxReqSrv.getHostName(), AdxReqSrv.getPort(), sm.AdxServiceUsr, sm.AdxServicePwd, Cfg)
            Catch ex As Exception
                tra.info("! - " & "Error while testing connection to server with user associated to runtime service.")
                Return ex.Message
            End Try

            Dim sCR_ As String = _adxAdmAdxInstallTEST.connect
            If Not sCR_ = AdxServeur.CST_RESPONSE_OK Then
                _adxAdmAdxInstallTEST.close()
                tra.info("! - " & "Error while testing connection to server with user associated to runtime service.")
                Return sCR_
            End If
            _adxAdmAdxInstallTEST.close()
        End If

        sm.AdxSerialPath = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxserialpath").InnerText()
        sm.SolutionName = _adxSolution.Name
        sm.DbHome = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText()
        sm.DbLink = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dblink").InnerText()
        sm.HttpHostPublic = _xmlComposantRuntime.SelectSingleNode("/module/runtime.http.hostnamepublic").InnerText()
        sm.HttpPortPublic = _xmlComposantRuntime.SelectSingleNode("/module/runtime.http.portpublic").InnerText()
        ' These four settings are passed as empty strings for every runtime type.
        sm.AdxdLog = ""
        sm.AdxdTra = ""
        sm.AdxTra = ""
        sm.WebHome = ""
        Return "OK"
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Configuration Test runtime
    '--------------------------------------------------------------------------------------------------
    Private Function TestParams() As String
        ' Same flow as MainParams, except that the runtime name is the "name" attribute of the
        ' module XML's root element instead of the solution's main runtime name.
        sm.AdxType = "test"
        sm.AdxServer = _adxSolution.ComponentRuntimeMain.ServerName

        AdxReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentRuntimeMain.ServerName, Cfg)
        Try
            _adxAdmAdxInstall = New AdxAdmin(AdxReqSrv.getHostName(), AdxReqSrv.getPort(), AdxReqSrv.getUser(), AdxReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        Dim sCR = _adxAdmAdxInstall.connect
        If Not sCR = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmAdxInstall.close()
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(sCR)
            Throw New ApplicationException
        End If

        sm.AdxPlatform = _adxAdmAdxInstall.PlateForm
        sm.AdxName = _xmlComposantRuntime.DocumentElement.Attributes("name").InnerText() 'juste le temps d avoir un vrai adxname
        sm.AdxPort = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxport").InnerText()
        sm.AdxServiceUsr = _xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxserviceusr").InnerText()
        sm.AdxServicePwd = AdxServeur.decryptPasswd(_xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxservicepwd").InnerText())

        If (sm.AdxServiceUsr <> "") And (LCase(sm.AdxServiceUsr) <> "localsystem") Then
            Dim server As Serveur = ServeurProvider.getServeur(_adxSolution.ComponentRuntimeMain.ServerName, Cfg)

            Dim _adxAdmAdxInstallTEST As AdxAdmin
            Try
                _adxAdmAdxInstallTEST = New AdxAdmin(AdxReqSrv.getHostName(), AdxReqSrv.getPort(), sm.AdxServiceUsr, sm.AdxServicePwd, Cfg)
            Catch ex As Exception
                tra.info("! - " & "Error while testing connection to server with user associated to runtime service.")
                Return ex.Message
            End Try

            Dim sCR_ As String = _adxAdmAdxInstallTEST.connect
            If Not sCR_ = AdxServeur.CST_RESPONSE_OK Then
                _adxAdmAdxInstallTEST.close()
                tra.info("! - " & "Error while testing connection to server with user associated to runtime service.")
                Return sCR_
            End If
            _adxAdmAdxInstallTEST.close()
        End If

        sm.AdxSerialPath = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxserialpath").InnerText()
        sm.SolutionName = _adxSolution.Name
        sm.DbHome = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText()
        sm.DbLink = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dblink").InnerText()
        sm.HttpHostPublic = _xmlComposantRuntime.SelectSingleNode("/module/runtime.http.hostnamepublic").InnerText()
        sm.HttpPortPublic = _xmlComposantRuntime.SelectSingleNode("/module/runtime.http.portpublic").InnerText()
        sm.AdxdLog = ""
        sm.AdxdTra = ""
        sm.AdxTra = ""
        sm.WebHome = ""
        Return "OK"
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Configuration Full runtime
    '--------------------------------------------------------------------------------------------------
    Private Function FullParams() As String

        ' For an additional runtime the runtime server comes from the module XML, while the folder
        ' server is the solution's main runtime server, so two admin connections are opened.
        sm.AdxType = "full"
        sm.AdxServer = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.servername").InnerText()

        'recup infos de connexion avec AdxAdmin du composant runtime
        AdxReqSrv = ServeurProvider.getServeur(sm.AdxServer, Cfg)
        Try
            _adxAdmAdxInstall = New AdxAdmin(AdxReqSrv.getHostName(), AdxReqSrv.getPort(), AdxReqSrv.getUser(), AdxReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        Dim sCR = _adxAdmAdxInstall.connect
        If Not sCR = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmAdxInstall.close()
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(sCR)
            Throw New ApplicationException
        End If


        sm.AdxPlatform = _adxAdmAdxInstall.PlateForm
        sm.AdxName = _xmlComposantRuntime.DocumentElement.Attributes("name").InnerText() 'juste le temps d avoir un vrai adxname
        sm.AdxPort = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxport").InnerText()
        sm.AdxServiceUsr = _xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxserviceusr").InnerText()
        sm.AdxServicePwd = AdxServeur.decryptPasswd(_xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxservicepwd").InnerText())

        If (sm.AdxServiceUsr <> "") And (LCase(sm.AdxServiceUsr) <> "localsystem") Then
            Dim server As Serveur = ServeurProvider.getServeur(_adxSolution.ComponentRuntimeMain.ServerName, Cfg)

            Dim _adxAdmAdxInstallTEST As AdxAdmin
            Try
                _adxAdmAdxInstallTEST = New AdxAdmin(AdxReqSrv.getHostName(), AdxReqSrv.getPort(), sm.AdxServiceUsr, sm.AdxServicePwd, Cfg)
            Catch ex As Exception
                tra.info("! - " & "Error while testing connection to server with user associated to runtime service.")
                Return ex.Message
            End Try

            Dim sCR_ As String = _adxAdmAdxInstallTEST.connect
            If Not sCR_ = AdxServeur.CST_RESPONSE_OK Then
                _adxAdmAdxInstallTEST.close()
                tra.info("! - " & "Error while testing connection to server with user associated to runtime service.")
                Return sCR_
            End If
            _adxAdmAdxInstallTEST.close()
        End If

        'recup infos Connexion avec AdxAdmin du composant solution (base / systeme de fichier partage)
        sm.SolutionName = _adxSolution.Name
        ' The solution files are reached through the main runtime server; this connection is the
        ' one Main reuses at its first connection check.
        sm.FldServer = _adxSolution.ComponentRuntimeMain.ServerName
        FldReqSrv = ServeurProvider.getServeur(sm.FldServer, Cfg)
        Try
            _adxAdmSolution = New AdxAdmin(FldReqSrv.getHostName(), FldReqSrv.getPort(), FldReqSrv.getUser(), FldReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        Dim sCR_2 = _adxAdmSolution.connect
        If Not sCR_2 = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.close()
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(sCR_2)
            Throw New ApplicationException
        End If
        ' Unlike the runtime platform, this platform is read from the request server object, not
        ' from the admin session.
        sm.FLdPlatform = FldReqSrv.PlateForm

        'Lecture section Asp
        sm.DbHome = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText()
        sm.DbLink = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dblink").InnerText()
        sm.HttpHostPublic = _xmlComposantRuntime.SelectSingleNode("/module/runtime.http.hostnamepublic").InnerText()
        sm.HttpPortPublic = _xmlComposantRuntime.SelectSingleNode("/module/runtime.http.portpublic").InnerText()

        ' No serial path is used for an additional runtime.
        sm.AdxSerialPath = "" 'pas de sens pour Full
        sm.AdxdLog = ""
        sm.AdxdTra = ""
        sm.AdxTra = ""
        sm.WebHome = ""
        Return "OK"
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Param / drop Full runtime
    '--------------------------------------------------------------------------------------------------
    Private Function DropParams() As String

        ' Drop mode keeps AdxType as the switch set it. It opens the same two connections as
        ' FullParams but reads only the name and service login, leaving port, database and HTTP
        ' settings unset.
        sm.AdxServer = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.servername").InnerText()

        'recup infos de connexion avec AdxAdmin du composant runtime
        AdxReqSrv = ServeurProvider.getServeur(sm.AdxServer, Cfg)
        Try
            _adxAdmAdxInstall = New AdxAdmin(AdxReqSrv.getHostName(), AdxReqSrv.getPort(), AdxReqSrv.getUser(), AdxReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        Dim sCR = _adxAdmAdxInstall.connect
        If Not sCR = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmAdxInstall.close()
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(AdxReqSrv.getHostName())
            tra.error(sCR)
            Throw New ApplicationException
        End If
        sm.AdxPlatform = _adxAdmAdxInstall.PlateForm
        sm.AdxName = _xmlComposantRuntime.DocumentElement.Attributes("name").InnerText() 'juste le temps d avoir un vrai adxname

        'recup infos de connexion avec AdxAdmin du composant solution (base / systeme de fichier partage)
        sm.SolutionName = _adxSolution.Name
        sm.FldServer = _adxSolution.ComponentRuntimeMain.ServerName
        FldReqSrv = ServeurProvider.getServeur(sm.FldServer, Cfg)
        Try
            _adxAdmSolution = New AdxAdmin(FldReqSrv.getHostName(), FldReqSrv.getPort(), FldReqSrv.getUser(), FldReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        Dim sCR1 = _adxAdmSolution.connect
        If Not sCR1 = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.close()
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(sCR1)
            Throw New ApplicationException
        End If
        sm.FLdPlatform = FldReqSrv.PlateForm
        sm.AdxServiceUsr = _xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxserviceusr").InnerText()
        sm.AdxServicePwd = AdxServeur.decryptPasswd(_xmlComposantRuntime.SelectSingleNode("/module/runtime.login.adxservicepwd").InnerText())
        Return "OK"
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Ade en ligne pour la syntaxe de commande
    '--------------------------------------------------------------------------------------------------
    Private Sub AffAideCommandes()

        ' Writes the usage text straight to the trace, so /? shows it even with /S; no state is
        ' changed.
        tra.info("")
        tra.info("*** Sage Runtime setup ***")
        tra.info("") : tra.info("SYNTAX 1 - Main Runtime - MAIN")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvRuntime [/S] /MAIN AdxServer AdxAdminPort AdxAdminUser AdxAdminPwd AdxName AdxPort " & _
                   "AdxServiceUser AdxServicePwd AdxSerialPath SolutionName DbHome DbLink " & _
                   "HttpHostPublic HttpPortPublic")
        tra.info("")
        tra.info("SYNTAX 2 - TEST Main Runtime - MAIN")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvRuntime [/S] /TEST AdxServer AdxAdminPort AdxAdminUser AdxAdminPwd AdxName AdxPort " & _
                   "AdxServiceUser AdxServicePwd AdxSerialPath SolutionName DbHome DbLink " & _
                   "HttpHostPublic HttpPortPublic")
        tra.info("")
        tra.info("SYNTAX 3 - Full Runtime - FULL")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvRuntime [/S] /FULL AdxServer AdxAdminPort AdxAdminUser AdxAdminPwd AdxName " & _
                   "AdxServiceUser AdxServicePwd SolutionName FldServer FldAdminPort FldAdminUser " & _
                   "FldAdminPwd DbHome DbLink HttpHostPublic HttpPortPublic")
        tra.info("")
        tra.info("SYNTAX 4 - Runtime deletion from solution - DROP")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvRuntime [/S] /DROP /FULL AdxServer AdxAdminPort AdxAdminUser AdxAdminPwd AdxName SolutionName " & _
                   "[FldServer FldAdminPort FldAdminUser FldAdminPwd]")
        tra.info("")
        tra.info("SYNTAX 5 - File mode : Parameters are in a file")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvRuntime [/S] [/ALT] { /MAIN | [/DROP] /FULL } @ParamFile")
        tra.info("")
        tra.info("FLAGS")
        tra.info("-------------------------------------------------------------------------------")
        tra.info(" /S             Silent mode")
        tra.info(" /MAIN          Configuration of a main runtime")
        tra.info(" /TEST          Configuration of a TEST main runtime")
        tra.info(" /FULL          Configuration of an additional connexion runtime")
        tra.info(" /DROP          Runtime deletion from a solution.")
        tra.info("")
        tra.info("PARAMETERS")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("AdxServer       Name of the machine where to configure the runtime")
        tra.info("AdxAdminPort    Port number for distant administration on runtime server")
        tra.info("AdxAdminUser    User name for distant administration on runtime server")
        tra.info("AdxAdminPwd     Password for distant administration on runtime server")
        tra.info("AdxName         Logical name of the runtime to configure")
        tra.info("AdxPort         Port number of the runtime service to configure. Ex: 1801")
        tra.info("AdxServiceUser  User name for starting the runtime service")
        tra.info("AdxServicePwd   Password for starting the runtime service")
        tra.info("AdxSerialPath   Path for Sage serial file. Ex : A:\ ")
        tra.info("FldServer       Name of the machine where is installed the application")
        tra.info("FldAdminPort    Port number for distant administration on application server")
        tra.info("FldAdminUser    User name for distant administration on application server")
        tra.info("FldAdminPwd     Password for distant administration on application server")
        tra.info("SolutionName    Solution name (or solution identifier)")
        tra.info("DbHome          Installation path of DBMS client (distant database)")
        tra.info("DbLink          Link with distant database(ODBC data source or SqlNet alias)")
        tra.info("HttpHostPublic  Public server name for runtime server")
        tra.info("HttpPortPublic  Public port number of runtime service")
        tra.info("ParamFile       Name of parameters file (absolute or relative path)")
        tra.info("")

    End Sub


    '--------------------------------------------------------------------------------------------------
    ' PROC       : Progress percentage
    ' PARAMETERS : None
    '--------------------------------------------------------------------------------------------------
    Private Function Progression() As String
        Return "OK"
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Affichage message d'erreur et arret macro
    '--------------------------------------------------------------------------------------------------
    Private Sub ErrMess(ByVal ErrCode As Integer, Optional ByVal ErrStr As String = "")

        ' Turns a numeric code into text, logs it and always throws ApplicationException, so no
        ' caller goes on after it. A code without a case, such as 7, leaves the text Nothing. The
        ' raw error string is added only for code 99, which ErrCode gives to any unknown key.
        Dim ErrText As String = Nothing

        Select Case ErrCode
            Case 1 : ErrText = "Incorrect parameters."
            Case 2 : ErrText = "Inexistent parameters file."
            Case 3 : ErrText = "Error while trying to read Config.xml."
            Case 4 : ErrText = "Component already configured."
            Case 5 : ErrText = "File AdxInstalls.xml not found."
            Case 6 : ErrText = "Could not find module in file adxinstalls.xml."
            Case 10 : ErrText = "Could not find solution in solutions list."
            Case 11 : ErrText = "File ListSolutions.xml not found."
            Case 12 : ErrText = "File Solution.xml not found."
            Case 13 : ErrText = "Could not find database in solution."
            Case 14 : ErrText = "DBMS client install path not specified."
            Case 15 : ErrText = "Network Oracle alias not specified."
            Case 16 : ErrText = "Sql Server ODBC source not specified."
            Case 17 : ErrText = "Have not access rights to remote server."
            Case 18 : ErrText = "Runtime AdxAdmin is not running."
            Case 19 : ErrText = "Unable to detect runtime AdxAdmin."
            Case 20 : ErrText = "File not found."
            Case 21 : ErrText = "Inexistent parameters file for main runtime."
            Case 22 : ErrText = "Database not configured."
            Case 23 : ErrText = "Runtime already configured."
            Case 24 : ErrText = "Runtime not available for update."
            Case 25 : ErrText = "Could not find runtime in solution."
            Case 26 : ErrText = "Could not find application in solution."
            Case 27 : ErrText = "Main folder is mandatory for the first installation."
            Case 28 : ErrText = "Unknown database type."
            Case 29 : ErrText = "There is no main runtime for loading data into database."
            Case 30 : ErrText = "Unspecified runtime type."
            Case 31 : ErrText = "Web Publication Server should be configured."
            Case 32 : ErrText = "Runtime must be configured."
            Case 33 : ErrText = "Cannot remove a main runtime without deleting the solution."
            Case 34 : ErrText = "Application must be configured."
            Case 99 : ErrText = "Problem during configuration. Process is aborted."
        End Select

        ' Outside silent mode the text reaches the trace twice, once through OutPut and once
        ' directly; in silent mode only the direct write remains.
        OutPut(ErrText)
        tra.info(ErrText)
        If ErrStr <> "" And ErrCode = 99 Then
            OutPut("Error code : " & ErrStr)
            tra.info("Error code : " & ErrStr)
        End If
        tra.info("[Error]")
        Throw New ApplicationException
    End Sub

    '--------------------------------------------------------------------------------------------------
    ' Retourne l'erreur au format numerique
    '--------------------------------------------------------------------------------------------------
    Private Function ErrCode(ByVal ErrMess As String) As Integer

        ' Matching is case-insensitive; any unknown string, including a raw server response,
        ' becomes 99. Codes 2, 3 and 21 have no key here, and 2 is passed only directly by Main.
        Select Case UCase(ErrMess)
            Case "ERR_INCORRECT_PARAMETER" : Return 1
            Case "ERR_COMPONENT_ACTIVE" : Return 4
            Case "ERR_FILE_ADXINSTALLS_NOT_FOUND" : Return 5
            Case "ERR_MODULE_NOT_FOUND" : Return 6
            Case "ERR_SOLUTION_NOT_FOUND" : Return 10
            Case "ERR_FILE_LISTSOLUTIONS_NOT_FOUND" : Return 11
            Case "ERR_FILE_SOLUTION_NOT_FOUND" : Return 12
            Case "ERR_DATABASE_NOT_IN_SOLUTION" : Return 13
            Case "ERR_NO_DATABASE_CLIENT" : Return 14
            Case "ERR_NO_DATABASE_ALIAS" : Return 15
            Case "ERR_NO_DATABASE_ODBC" : Return 16
            Case "ERR_NO_ACCESS" : Return 17
            Case "ERR_ADXADMIN_NOT_RUNNING" : Return 18
            Case "ERR_NO_ADXADMIN_FOUND" : Return 19
            Case "ERR_FILE_NOT_FOUND" : Return 20
            Case "ERR_DATABASE_NOT_ACTIVE" : Return 22
            Case "ERR_RUNTIME_NOT_IDLE" : Return 23
            Case "ERR_RUNTIME_NOT_UPDATE" : Return 24
            Case "ERR_RUNTIME_NOT_IN_SOLUTION" : Return 25
            Case "ERR_APPLICATION_NOT_IN_SOLUTION" : Return 26
            Case "ERR_NO_MAIN_FOLDER" : Return 27
            Case "ERR_UNKNOWN_DATABASE_TYPE" : Return 28
            Case "ERR_NO_RUNTIME_FOR_VALFIL" : Return 29
            Case "ERR_ADXTYPE_NOT_SPECIFIED" : Return 30
            Case "ERR_WEB_NOT_ACTIVE" : Return 31
            Case "ERR_RUNTIME_NOT_ACTIVE" : Return 32
            Case "ERR_CANNOT_REMOVE_MAIN" : Return 33
            Case "ERR_APPLICATION_NOT_ACTIVE" : Return 34
            Case Else : Return 99
        End Select

    End Function

    '--------------------------------------------------------------------------------------------------
    ' Fonction d'affichage
    '--------------------------------------------------------------------------------------------------
    Private Sub OutPut(ByVal txt As String, Optional ByVal CR_LF As String = "")

        ' Silent mode drops the message entirely; the NoCr marker and the default marker each
        ' write one trace line, and any other marker writes nothing.
        If bSilentMode Then Exit Sub
        Select Case CR_LF
            Case NoCr : tra.info(txt)
            Case "" : tra.info(txt)
        End Select

    End Sub


    ''' <summary>
    ''' The solution and module XML must be given at once, because createParameters reads both
    ''' before any argument is parsed.
    ''' </summary>
    Sub New(ByVal padxSol As IAdxSolution, ByVal pxmlCompRuntime As Xml.XmlDocument, ByVal pArgs() As String, ByVal pCtrl As ModuleCtrl, ByVal pConfig As Config)
        Me.Cfg = pConfig
        _txtHelper = RessourceHelper.getText(Cfg)
        tra = New MonitoredMemoryTrace
        _adxSolution = padxSol
        _xmlComposantRuntime = pxmlCompRuntime
        Me.Args = pArgs
        _Ctrl = pCtrl

        createParameters()
    End Sub

    ''' <summary>
    ''' Builds key=value lines. Example: arguments "/S" and "/MAIN" give
    ''' "software.adonix.parameters=/S /MAIN " with a trailing space, then the solution name and
    ''' server lines, then one line per child element of /module, its local name followed by "=" and
    ''' its text.
    ''' </summary>
    Sub createParameters()
        Dim buf As New Text.StringBuilder
        buf.Append("software.adonix.parameters").Append("=")
        For Each arg As String In Args
            buf.Append(arg).Append(" ")
        Next
        buf.Append(vbCrLf)
        buf.Append("software.adonix.solutionname").Append("=").Append(_adxSolution.Name).Append(vbCrLf)
        buf.Append("software.adonix.solutionsrv").Append("=").Append(_adxSolution.Server).Append(vbCrLf)
        Dim nodeList = _xmlComposantRuntime.SelectNodes("/module/*")
        For Each node As Xml.XmlNode In nodeList
            buf.Append(node.LocalName).Append("=").Append(node.InnerText).Append(vbCrLf)
        Next
        _strParameter = buf.ToString()
    End Sub

#Region "IAdxConfigurator"

    ''' <summary>
    ''' The text is fixed at construction; the later handling of the arguments does not change it.
    ''' </summary>
    Public ReadOnly Property ConfiguratorParameters() As String Implements IAdxConfigurator.ConfiguratorParameters
        Get
            Return _strParameter
        End Get
    End Property

    ''' <summary>
    ''' Exposes the same trace object written during the run, so a caller can read it during or
    ''' after LaunchConfigurator.
    ''' </summary>
    Public ReadOnly Property ConfiguratorTrace() As IMonitoredTrace Implements IAdxConfigurator.ConfiguratorTrace
        Get
            Return tra
        End Get
    End Property

    ''' <summary>
    ''' Runs Main, then closes each admin connection that was created, whether Main ends normally or
    ''' throws. Exceptions are not rethrown: they are logged as fatal, with the stack trace only
    ''' when Config.GDEBUG is set, so a caller learns of failure from the trace, not from an
    ''' exception.
    ''' </summary>
    Public Sub LaunchConfigurator() Implements IAdxConfigurator.LaunchConfigurator
        Try
            Main()

            'fermeture des connexions
            If Not _adxAdmAdxInstall Is Nothing Then
                _adxAdmAdxInstall.close()
            End If
            If Not _adxAdmSolution Is Nothing Then
                _adxAdmSolution.close()
            End If
            If Not _adxAdmAdxDatabase Is Nothing Then
                _adxAdmAdxDatabase.close()
            End If
            'trace end of runtime process
            If XmlProgress IsNot Nothing Then
                ' The end time is written and a last progress event raised only if Main got as far
                ' as creating the engine.
                XmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = Date.Now.ToShortTimeString
                RaiseEvent ProgressChanged(Me, EventArgs.Empty)
            End If

        Catch ex As Exception
            'fermeture des connexions
            If Not _adxAdmAdxInstall Is Nothing Then
                _adxAdmAdxInstall.close()
            End If
            If Not _adxAdmSolution Is Nothing Then
                _adxAdmSolution.close()
            End If
            If Not _adxAdmAdxDatabase Is Nothing Then
                _adxAdmAdxDatabase.close()
            End If
            Progression()
            ' ErrMess throws an ApplicationException without a message, so ex.Message here is the
            ' framework's default text; the specific error text was already traced by ErrMess.
            tra.fatal("configuration aborted")
            tra.fatal(ex.Message)
            If Config.GDEBUG Then tra.fatal(ex.StackTrace)

            If XmlProgress IsNot Nothing Then
                XmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = Date.Now.ToShortTimeString
                RaiseEvent ProgressChanged(Me, EventArgs.Empty)
            End If
        End Try
    End Sub

#End Region

End Class
