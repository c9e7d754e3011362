' Sets up, deletes, imports folders into, or configures web publication for an application
' component of a solution, and exposes this to a host through IAdxConfigurator. The constructor
' stores the solution model and the two component XML documents, then builds a key=value parameter
' string. LaunchConfigurator runs Main, which parses switches from Args and fills a ServeurAppli
' through one of the *Params functions. Main then opens admin connections to the solution,
' database and runtime servers, checks each component's install status and hands the actual work
' to ServeurAppli. Every failure surfaces as an exception (ErrMess always throws), which
' LaunchConfigurator catches to close connections, write a fatal trace and stamp the progress end
' time.
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Comm
Imports System.IO
Imports System.Text
Imports System.Xml
Imports BeldeLix.Console
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Resources.Texts
Imports BeldeLix.Console.Resources.Configuration


Public Class SrvApplication
    Implements BeldeLix.Console.Configuration.IAdxConfigurator

#Region "Variables Configurator"

    ''' <summary>
    ''' Configuration object passed to every ServeurProvider lookup and AdxAdmin connection, and
    ''' handed to ServeurAppli.
    ''' </summary>
    Dim Cfg As Config
    ''' <summary>
    ''' Trace created in the constructor and shared with ServeurAppli; ConfiguratorTrace exposes it
    ''' to the host, and all user-visible output of this class is written to it.
    ''' </summary>
    Dim tra As Traces.MonitoredMemoryTrace

    Private _txtHelper As IText
    Private _xmlComposantApplication As XmlDocument
    Private _xmlComposantRuntime As XmlDocument
    Private _adxSolution As IAdxSolution
    ''' <summary>
    ''' Parameter text built once by createParameters and returned as-is by ConfiguratorParameters.
    ''' </summary>
    Private _strParameter As String
    ''' <summary>
    ''' Admin connection to the solution server; Main creates it on first use, and ServeurAppli
    ''' receives it as both its solution and its install connection.
    ''' </summary>
    Private _adxAdmSolution As AdxAdmin
    ''' <summary>
    ''' Admin connection to the application server, opened by whichever *Params function Main
    ''' dispatches to; LaunchConfigurator closes it together with the three others on success and on
    ''' failure.
    ''' </summary>
    Private _adxAdmAdxInstall As AdxAdmin
    ''' <summary>
    ''' Database server connection; it stays Nothing when the database component is marked for
    ''' manual configuration.
    ''' </summary>
    Private _adxAdmAdxDatabase As AdxAdmin
    Private _adxAdmAdxRuntime As AdxAdmin

    Private _Ctrl As ModuleCtrl


    ''' <summary>
    ''' Created at the start of Main, so it is Nothing before LaunchConfigurator runs; WithEvents
    ''' lets catchprogresChange relay its progress events.
    ''' </summary>
    Private WithEvents sa As ServeurAppli

#End Region

    Private Args() As String
    ''' <summary>
    ''' Loop index kept as a field on purpose: after the argument loop in Main it points at the
    ''' first positional argument, which ParamsImportFld reads from by offset.
    ''' </summary>
    Private i As Integer
    Private filename As String

    Private FicParams As String = ""
    Private FicMainParams As String
    ''' <summary>
    ''' Set by /S; makes OutPut return without writing anything.
    ''' </summary>
    Private bSilentMode As Boolean = False
    Private bManualConf As Boolean = False

    Private bWarning As Boolean = False

    ''' <summary>
    ''' Server descriptors resolved by the *Params functions and copied into ServeurAppli after
    ''' dispatch.
    ''' </summary>
    Private FldReqSrv As Serveur
    Private DbReqSrv As Serveur

    ''' <summary>
    ''' Reply of the latest step: "OK" in any case means success, and any other value is an error
    ''' key that ErrCode turns into a message number.
    ''' </summary>
    Private Resu As String
    Private CompoServ As String
    ''' <summary>
    ''' Marker passed to OutPut; it currently produces the same full trace line as an empty marker.
    ''' </summary>
    Private Const NoCr As String = "NOCR"

    ''' <summary>
    ''' Runs one whole job and throws on the first failure. It parses switches, fills ServeurAppli,
    ''' opens and checks server connections, prepares a clean work folder and validates component
    ''' statuses. It then runs configuration or import and updates or deletes solution.xml. The mode
    ''' flags set here decide every later branch.
    ''' </summary>
    Public Sub Main()

        ' Defaults describe a plain application setup: scripts on, with no main runtime, deletion,
        ' import or web publication.
        sa = New ServeurAppli(tra, _Ctrl, Cfg)
        sa.bAdxMain = False
        sa.bDrop = False
        sa.bImportFld = False
        sa.bConfigHttp = False
        sa.bScripts = True

        If Args.Length > 0 Then
            ' Switches apply in order, so later ones override earlier ones: "/MAIN /HTTP" ends
            ' with bAdxMain False because /HTTP resets it, whereas "/HTTP /MAIN" leaves it True.
            For i = 0 To Args.Length - 1
                ' The first character classifies an argument: "/" is a switch, "@" a parameters
                ' file, and anything else stops the loop.
                If Args(i)(0) = "/" Then
                    Select Case UCase(Args(i))
                        ' Help request prints the syntax and returns without contacting any
                        ' server.
                        Case "/?"
                            AffAideCommandes()
                            Exit Sub
                        Case "/S"
                            bSilentMode = True
                        Case "/M"
                            bManualConf = True
                        Case "/MAIN"
                            sa.bAdxMain = True
                        Case "/VALFIL"
                            sa.bValfil = True
                        ' Deletion implies the main-runtime flag and turns scripts off, which
                        ' sends the dispatch below to DropParams.
                        Case "/DROP"
                            sa.bDrop = True
                            sa.bAdxMain = True
                            sa.bScripts = False
                        ' /IMPFLD and /IMPFLDDEF both select folder import; they differ only in
                        ' whether data loading (bValfil) is requested.
                        Case "/IMPFLD"
                            sa.bImportFld = True
                            sa.bAdxMain = False
                            sa.bValfil = True
                            sa.bScripts = False
                        Case "/IMPFLDDEF"
                            sa.bImportFld = True
                            sa.bAdxMain = False
                            sa.bValfil = False
                            sa.bScripts = False
                        ' Web publication only: with scripts off, the later "bConfigHttp And Not
                        ' bScripts" tests treat the run as an HTTP-only job.
                        Case "/HTTP"
                            sa.bConfigHttp = True
                            sa.bValfil = False
                            sa.bAdxMain = False
                            sa.bScripts = False
                        Case "/NOSVGDATA"
                            sa.NoSVGData = True
                        Case "/HISTO"
                            sa.Histo = True
                        Case "/MODETEST"
                            sa.ModeTest = True
                        Case "/NOSUPERV"
                            sa.NoSuperv = True
                        Case "/USEDBIMP"
                            sa.UseDBImp = True
                        Case "/VIEW"
                            sa.DoView = True
                        Case Else
                            ' An unknown switch throws through ErrMess, so nothing after it is
                            ' parsed.
                            ErrMess(1)
                    End Select
                ElseIf Args(i)(0) = "@" Then
                    ' An @file that directly follows /MAIN is the main-runtime parameters file;
                    ' AndAlso keeps Args(i - 1) from being read when i is 0.
                    If i > 0 AndAlso UCase(Args(i - 1)) = "/MAIN" Then
                        ' Strips the leading @: "@main.par" becomes "main.par".
                        FicMainParams = Right(Args(i), Len(Args(i)) - 1)
                        If Not File.Exists(FicMainParams) Then
                            ErrMess(21)
                        Else
                            sa.AdxFicParams = FicMainParams
                        End If
                    Else
                        ' Any other @file is the application parameters file; an exception while
                        ' loading it is reported as incorrect parameters (code 1).
                        FicParams = Right(Args(i), Len(Args(i)) - 1)
                        If Not File.Exists(FicParams) Then
                            ErrMess(2)
                        Else
                            Try
                                LoadParams()
                            Catch ex As Exception
                                ErrMess(1)
                            End Try
                        End If
                    End If
                Else
                    ' Leaves i on the first positional argument for ParamsImportFld.
                    Exit For
                End If
            Next
        Else
            ' With no arguments at all, only the help text is written.
            AffAideCommandes()
            Exit Sub
        End If



        ' The test order sets the priority: import wins over deletion, deletion over scripts, and
        ' scripts over HTTP. Any exception inside, such as a failed connect, a missing XML node or
        ' too few positional arguments, becomes ERR_INCORRECT_PARAMETER and so message code 1.
        Try
            If sa.bImportFld Then
                Resu = ParamsImportFld()
            ElseIf sa.bDrop Then
                Resu = DropParams()
            ElseIf sa.bScripts Then
                Resu = Params()
            ElseIf sa.bConfigHttp Then
                Resu = HttpParams()
            Else
                Resu = Params()
            End If
        Catch ex As Exception
            Resu = "ERR_INCORRECT_PARAMETER"
        End Try

        ' A non-OK reply is converted to a message number and ErrMess throws, ending Main here.
        If UCase(Resu) <> "OK" Then
            ErrMess(ErrCode(Resu), Resu)
        End If

        sa.FldReqSrv = FldReqSrv
        ' DropParams does not set DbReqSrv, so deletion keeps ServeurAppli's value untouched.
        If Not sa.bDrop Then
            sa.DbReqSrv = DbReqSrv
        End If

        ' Same pattern for all three servers below: create the connection if Nothing, connect it
        ' if not connected, and on any reply other than CST_RESPONSE_OK trace the host and reply,
        ' then throw.
        If _adxAdmSolution Is Nothing Then
            Dim srvSol As Serveur = ServeurProvider.getServeur(_adxSolution.Server, Cfg)
            _adxAdmSolution = New AdxAdmin(srvSol.getHostName(), srvSol.getPort(), srvSol.getUser(), srvSol.getPwd(), Cfg)
        End If

        If Not _adxAdmSolution.isServerConnected() Then

            Dim rep As String = _adxAdmSolution.connect
            If rep <> AdxServeur.CST_RESPONSE_OK Then
                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(_adxAdmSolution.getHostName())
                tra.error(rep)
                Throw New ApplicationException()
            End If
        End If

        ' Serveur solution
        sa._adxAdmSolution = _adxAdmSolution

        ' ServeurAppli's install connection is the solution server connection, not the
        ' _adxAdmAdxInstall opened by the *Params function.
        sa._adxAdmAdxInstall = _adxAdmSolution

        ' Si gestion configuration manuelle, pas de serveur BD
        If Boolean.Parse(_adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")) = False Then
            ' When Params or ParamsImportFld already opened and connected this connection it is
            ' reused here; after DropParams or HttpParams it is still Nothing and is created now.
            If _adxAdmAdxDatabase Is Nothing Then
                Dim srvDB As Serveur = ServeurProvider.getServeur(_adxSolution.ComponentDatabase.ServerName, Cfg)
                _adxAdmAdxDatabase = New AdxAdmin(srvDB.getHostName(), srvDB.getPort(), srvDB.getUser(), srvDB.getPwd(), Cfg)
            End If
            If Not _adxAdmAdxDatabase.isServerConnected() Then
                Dim rep As String = _adxAdmAdxDatabase.connect()
                If rep <> AdxServeur.CST_RESPONSE_OK Then
                    tra.error(_txtHelper.getText("errCantOpenServer"))
                    tra.error(_adxAdmAdxDatabase.getHostName())
                    tra.error(rep)
                    Throw New ApplicationException()
                End If
            End If
            sa._adxAdmAdxDatabase = _adxAdmAdxDatabase
        End If


        ' Connection to the server hosting the main runtime component named in the solution.
        If _adxAdmAdxRuntime Is Nothing Then
            Dim srvRT As Serveur = ServeurProvider.getServeur(_adxSolution.ComponentRuntimeMain.ServerName, Cfg)
            _adxAdmAdxRuntime = New AdxAdmin(srvRT.getHostName(), srvRT.getPort(), srvRT.getUser(), srvRT.getPwd(), Cfg)
        End If

        If Not _adxAdmAdxRuntime.isServerConnected() Then
            Dim rep As String = _adxAdmAdxRuntime.connect()
            If rep <> AdxServeur.CST_RESPONSE_OK Then
                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(_adxAdmAdxRuntime.getHostName())
                tra.error(rep)
                Throw New ApplicationException()
            End If
        End If
        sa._adxAdmAdxRuntime = _adxAdmAdxRuntime

        sa._xmlComposantApplication = _xmlComposantApplication
        sa._xmlComposantRuntime = _xmlComposantRuntime
        sa._adxSolution = _adxSolution

        ' Per-component work folder under the temp directory: server SRV1, name APP and type T
        ' give <temp>/Components/SRV1_APP_APPLICATION_T.
        CompoServ = Resources.RessourceHelper.getTempDirectory(Cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & sa.FldServer & "_" & sa.FldName & "_APPLICATION_" & sa.FldType
        ' An existing folder is deleted recursively and recreated, so every run starts from an
        ' empty work area; the Scripts subfolder is then recreated inside it.
        If Not Directory.Exists(CompoServ) Then
            Directory.CreateDirectory(CompoServ)
        Else
            Directory.Delete(CompoServ, True)
            Directory.CreateDirectory(CompoServ)
        End If
        If Not Directory.Exists(CompoServ & Config.PLATFORMSEP & "Scripts") Then
            Directory.CreateDirectory(CompoServ & Config.PLATFORMSEP & "Scripts")
        End If

        tra.info("")
        tra.info("---------------------------------------------------------------------")
        tra.info("Sage Application setup " & Date.Now().ToString())
        tra.info("---------------------------------------------------------------------")


        ' The banner follows the same priority as the parameter dispatch, so the label matches the
        ' function that filled ServeurAppli.
        If sa.bImportFld Then
            tra.info("Starting folder import")
            OutPut("")
            OutPut("*--- Sage Folder Import ---*")
        ElseIf sa.bDrop Then
            tra.info("Starting application deletion")
            OutPut("")
            OutPut("*--- Sage Application deletion ---*")
        ElseIf sa.bScripts Then
            tra.info("Starting application configuration")
            OutPut("")
            OutPut("*--- Sage Application setup ---*")
        ElseIf sa.bConfigHttp Then
            tra.info("Starting web publication server configuration")
            OutPut("")
            OutPut("*--- Sage Web Publication Server setup ---*")
        End If


        ' Web publication cannot proceed without a web server directory; ApacheDir comes from the
        ' application component document.
        If sa.bConfigHttp And sa.ApacheDir = "" Then
            ErrMess(ErrCode("ERR_UNKNOWN_HTTP_DIR"))
        End If


        ' Deletion, import and HTTP-only runs need solution.xml before the status checks; plain
        ' setup reads it further down instead.
        If (sa.bDrop Or sa.bImportFld) Or (sa.bConfigHttp And Not sa.bScripts) Then

            OutPut("Reading solution.xml on " & sa.FldServer & "...", NoCr)
            Resu = sa.ReadSolutionXml()
            tra.info("Information from solution.xml retrieved with success.")
            OutPut("Ok")

        End If

        ' Every mode reads the application component's adxinstalls entry from the application
        ' server before checking its status.
        OutPut("Application : reading adxinstalls on " & sa.FldServer & "...", NoCr)
        Resu = sa.ReadAdxInstallsXml(sa.FldReqSrv, sa.FldName, "APPLICATION", "")
        tra.info("Information from adxinstalls.xml on application server retrieved with success.")
        OutPut("Ok")

        ' Status rules: import and HTTP-only need an ACTIVE application, deletion refuses an IDLE
        ' one, and setup refuses an ACTIVE one, so setup passes for IDLE, UPDATE or any other
        ' status. The installstatus node must exist; otherwise SelectSingleNode returns Nothing
        ' and InnerText throws.
        If sa.bImportFld Or (sa.bConfigHttp And Not sa.bScripts) Then

            If UCase(_xmlComposantApplication.SelectSingleNode("/module/component.application.installstatus").InnerText) <> "ACTIVE" Then
                ErrMess(ErrCode("ERR_APPLICATION_NOT_ACTIVE"))
            End If

        ElseIf sa.bDrop Then

            OutPut("Application deletion.")

            If UCase(_xmlComposantApplication.SelectSingleNode("/module/component.application.installstatus").InnerText) = "IDLE" Then
                ErrMess(ErrCode("ERR_APPLICATION_NOT_ACTIVE"))
            End If

        Else

            If UCase(_xmlComposantApplication.SelectSingleNode("/module/component.application.installstatus").InnerText) = "ACTIVE" Then
                ErrMess(ErrCode("ERR_COMPONENT_ACTIVE"))
            End If

        End If

        ' An UPDATE status switches ServeurAppli to update mode, which also changes the runtime
        ' status rule applied with /MAIN.
        If UCase(_xmlComposantApplication.SelectSingleNode("/module/component.application.installstatus").InnerText) = "UPDATE" Then
            sa.bUpdate = True
            OutPut("Application update.")
        Else
            sa.bUpdate = False
        End If

        ' The comparison ignores case: "srv1" and "SRV1" count as the same machine, so bNTiers is
        ' False unless the forcedblink setting below forces it.
        If UCase(sa.FldServer) <> UCase(sa.DbServer) Then
            sa.bNTiers = True
        Else
            sa.bNTiers = False
        End If

        ' Only "ON" or "TRUE", in any case, force the remote-database mode; any other value, or an
        ' absent node, keeps the server comparison result.
        If Not _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink") Is Nothing Then
            Select Case UCase(_xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink").InnerText)
                Case "ON", "TRUE"
                    sa.bNTiers = True
                Case Else

            End Select
        End If

        ' A database on another machine needs a client installation path when scripts or data
        ' loading will run.
        If (sa.bScripts Or sa.bValfil) And sa.bNTiers And sa.DbHome = "" Then
            ErrMess(ErrCode("ERR_NO_DATABASE_CLIENT"))
        End If

        OutPut("Database : reading adxinstalls on " & sa.DbServer & "...", NoCr)
        Resu = sa.ReadAdxInstallsXml(sa.DbReqSrv, sa.DbName, "DATABASE", "")
        tra.info("Information from adxinstalls.xml on data server retrieved with success.")
        OutPut("Ok")

        ' Boolean.Parse accepts only True or False (any case, surrounding spaces allowed); any
        ' other manualconf value throws and ends the run through LaunchConfigurator's handler.
        sa.DbManualConf = Boolean.Parse(_adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf"))
        sa.DbStatus = _adxSolution.ComponentDatabase.dictionnaryGet("component.database.installstatus").ToUpper()
        sa.DbType = _adxSolution.ComponentDatabase.Type
        sa.DbPlatform = _adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform").ToUpper()

        ' The type is compared without case; each of the two recognized type strings pulls its own
        ' connection settings and internal password, and any other type sets none of them here.
        If UCase(sa.DbType) = "ORACLE" Then
            sa.OraSid = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.orasid")
            sa.OraDirDat = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirdat")
            sa.OraPort = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.oraport")
            sa.SqlInternalPwd = AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.orainternalpwd"))
        ElseIf UCase(sa.DbType) = "SQLSERVER" Then
            sa.SqlBase = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlbase")
            sa.SqlInstance = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance")
            sa.SqlInternalPwd = AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd"))
        End If
        tra.info("Information from adxinstalls.xml retrieved with success.")
        OutPut("Ok")

        ' The database component must be ACTIVE in every mode; this is checked only after its
        ' properties have been copied.
        If UCase(_adxSolution.ComponentDatabase.dictionnaryGet("component.database.installstatus")) <> "ACTIVE" Then
            ErrMess(ErrCode("ERR_DATABASE_NOT_ACTIVE"))
        End If

        ' Every mode except HTTP-only reads the main runtime's adxinstalls entry.
        If Not (sa.bConfigHttp And Not sa.bScripts) Then

            OutPut("Main runtime : reading adxinstalls on " & sa.FldServer & "...", NoCr)
            Resu = sa.ReadAdxInstallsXml(sa.FldReqSrv, sa.AdxName, "RUNTIME", "main")
            tra.info("Information from adxinstalls.xml on main runtime server retrieved with success.")
            OutPut("Ok")

            If sa.bScripts Then

                ' In script mode, the only blocking case is data loading (/VALFIL) without /MAIN
                ' on a runtime that is not ACTIVE. In VB the comparison binds tighter than Not, so
                ' Not negates the whole equality.
                If Not UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) = "ACTIVE" And Not sa.bAdxMain And sa.bValfil Then

                    ErrMess(ErrCode("ERR_NO_RUNTIME_FOR_VALFIL"))

                End If

            Else

                ' Deletion and import refuse an IDLE runtime.
                If UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) = "IDLE" Then
                    ErrMess(ErrCode("ERR_RUNTIME_NOT_ACTIVE"))
                End If

            End If

        End If

        ' Setting up the main runtime needs it IDLE for a first installation and UPDATE for an
        ' update; deletion is excluded even though /DROP sets bAdxMain.
        If sa.bAdxMain And Not sa.bDrop Then
            If Not sa.bUpdate Then
                If UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) <> "IDLE" Then
                    ErrMess(ErrCode("ERR_RUNTIME_NOT_IDLE"))
                End If
            Else
                If UCase(_xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText) <> "UPDATE" Then
                    ErrMess(ErrCode("ERR_RUNTIME_NOT_UPDATE"))
                End If
            End If
        End If

        ' Plain setup without /MAIN reads solution.xml here; with /MAIN, Main does not read it at
        ' all.
        If Not (sa.bDrop Or sa.bImportFld Or (sa.bConfigHttp And Not sa.bScripts)) And Not sa.bAdxMain Then

            OutPut("Reading solution.xml on " & sa.FldServer & "...", NoCr)
            Resu = sa.ReadSolutionXml()
            tra.info("Information from solution.xml retrieved with success.")
            OutPut("Ok")
            
        End If

        OutPut("Starting configuration :")

        ' The progress document is written inside the work folder prepared above.
        sa.ProgressFile = CompoServ & "\progressfile.xml"

        ' Non-import runs configure the application and then record the new status in the
        ' application server's adxinstalls file, aborting if that update is refused.
        If Not sa.bImportFld Then

            Resu = sa.ConfigureApplication()
            OutPut("Updating AdxInstalls.xml on " & sa.FldServer & "...", NoCr)
            'Save the status ACTIVE for application server
            Resu = sa.MajAdxInstallsXml(sa.FldReqSrv, sa.FldName, "APPLICATION", sa.Produit)
            If UCase(Resu) <> "OK" Then

                ErrMess(ErrCode(Resu), Resu)

            End If
            tra.info("Update of adxinstalls.xml on application server ok.")
            OutPut("Ok")
            
        Else
            ' Import runs only import the folder; their reply is checked right below.
            Resu = sa.ImportDossier()
        End If

        If UCase(Resu) <> "OK" Then

            ErrMess(ErrCode(Resu), Resu)

        End If

        If Not sa.bImportFld Then

            ' Status for solution.xml: deletion writes "idle", and data loading or HTTP-only
            ' writes "active". A plain setup without /VALFIL leaves Status unchanged and only
            ' writes a trace note.
            If sa.bDrop Then
                sa.Status = "idle"
            Else
                If Not sa.bValfil And Not (sa.bConfigHttp And Not sa.bScripts) Then
                    tra.info("Info : data will not be loaded into database.")
                Else
                    sa.Status = "active"
                End If
            End If

            If Not sa.bDrop Then

                OutPut("Updating solution.xml on " & sa.FldServer & "...", NoCr)
                Resu = sa.GenSolutionXml()
                If UCase(Resu) <> "OK" Then
                    ' On failure, every step in the progress document is marked "ko" before
                    ' aborting, so the host's progress view shows the failure.
                    Dim nodlist As XmlNodeList = sa.Xmlprogress.SelectNodes("/progress/step/status")
                    For Each nodinfo As XmlNode In nodlist
                        nodinfo.InnerText = "ko"
                    Next
                    ErrMess(ErrCode(Resu), Resu)
                End If

                tra.info("Update of solution.xml on application server ok.")

                'Supprimer FOLDERS.XML
                If (sa.bConfigHttp = False) Then
                    ' FOLDERS.xml is removed after any non-HTTP setup. The separator follows the
                    ' path style: "/u01/app" gives "/u01/app/FOLDERS.xml" and "D:\App" gives
                    ' "D:\App\FOLDERS.xml".
                    Dim sFolderXmlPath As String = _adxSolution.ComponentApplication.Path
                    If (sFolderXmlPath.StartsWith("/")) Then
                        sFolderXmlPath += "/FOLDERS.xml"
                    Else
                        sFolderXmlPath += "\FOLDERS.xml"
                    End If

                    ' The file is deleted only if the server reports it exists; a refused deletion
                    ' aborts the run.
                    If (_adxAdmSolution.AdxSadfsqCli.isFileExist(sFolderXmlPath) = AdxServeur.CST_RESPONSE_OK) Then
                        tra.info("Deleting FOLDERS.xml on application server.")
                        Resu = _adxAdmSolution.AdxSadfsqCli.delFile(sFolderXmlPath)
                        If Not UCase(Resu) = AdxServeur.CST_RESPONSE_OK Then
                            ErrMess(ErrCode(Resu), Resu)
                        End If
                        tra.info("Delete of FOLDERS.xml on application server ok.")
                    End If
                End If

                OutPut("Ok")
            Else

                ' Deletion removes solution.xml instead of regenerating it, with the same "ko"
                ' marking of progress steps on failure.
                OutPut("Deleting solution.xml on " & sa.FldServer & "...", NoCr)
                Resu = sa.DelSolutionXml()
                If UCase(Resu) <> "OK" Then
                    Dim nodlist As XmlNodeList = sa.Xmlprogress.SelectNodes("/progress/step/status")
                    For Each nodinfo As XmlNode In nodlist
                        nodinfo.InnerText = "ko"
                    Next
                    ErrMess(ErrCode(Resu), Resu)
                End If

                tra.info("Deletion of solution.xml on application server ok.")
                OutPut("Ok")
            End If

        End If


        ' The closing trace marker is [Warning] or [End] here, while ErrMess writes [Error], so
        ' the trace always ends with the outcome.
        If bWarning Then
            OutPut("Application setup finished with warnings. Please check trace file.")
            tra.info("[Warning]")
        Else
            OutPut("Application setup finished.")
            tra.info("[End]")
        End If
    End Sub


    Private Sub LoadParams()
    End Sub

    ''' <summary>
    ''' Fills ServeurAppli for setup. It connects to the application server and, unless the database
    ''' is set for manual configuration, to the database server, then copies solution, component and
    ''' path settings. It always returns "OK", and connection failures are thrown and turned into
    ''' code 1 by Main.
    ''' </summary>
    Private Function Params() As String

        Dim rep As String

        'Chargement Serveur Applicatif
        sa.FldServer = _adxSolution.ComponentApplication.ServerName
        FldReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentApplication.ServerName, Cfg)

        Try
            ' A failure while constructing the connection is traced with the host name and
            ' rethrown; a refused connect is closed, traced and thrown as ApplicationException.
            _adxAdmAdxInstall = New AdxAdmin(FldReqSrv.getHostName(), FldReqSrv.getPort(), FldReqSrv.getUser(), FldReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try

        rep = _adxAdmAdxInstall.connect
        If rep <> AdxServeur.CST_RESPONSE_OK Then
            _adxAdmAdxInstall.close()

            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(rep)
            Throw New ApplicationException()
        End If
        ' The platform is read from the connected admin, so it reflects the actual server rather
        ' than the solution model.
        sa.FldPlatform = _adxAdmAdxInstall.PlateForm
        sa.FldName = _adxSolution.ComponentApplication.Name
        sa.FldType = _adxSolution.ComponentApplication.Type

        sa.SolutionName = _adxSolution.Name
        sa.SolutionLabel = _adxSolution.Label
        sa.SolutionComment = _adxSolution.Comment

        sa.AdxName = _adxSolution.ComponentRuntimeMain.Name

        sa.DbServer = _adxSolution.ComponentDatabase.ServerName
        DbReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentDatabase.ServerName, Cfg)

        If Boolean.Parse(_adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")) = False Then
            Try
                _adxAdmAdxDatabase = New AdxAdmin(DbReqSrv.getHostName(), DbReqSrv.getPort(), DbReqSrv.getUser(), DbReqSrv.getPwd(), Cfg)
            Catch ex As Exception
                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(DbReqSrv.getHostName())
                tra.error(ex)
                Throw ex
            End Try
            rep = _adxAdmAdxDatabase.connect
            If rep <> AdxServeur.CST_RESPONSE_OK Then
                _adxAdmAdxDatabase.close()

                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(DbReqSrv.getHostName())
                tra.error(rep)
                Throw New ApplicationException()
            End If
            sa.DbPlatform = _adxAdmAdxDatabase.PlateForm

        End If

        sa.DbName = _adxSolution.ComponentDatabase.Name

        ' Both nodes must exist in their documents; a missing one throws and is reported by Main
        ' as incorrect parameters.
        sa.DbHome = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText

        sa.ApacheDir = _xmlComposantApplication.SelectSingleNode("/module/application.http.apachedir").InnerText

        ' Web publication here follows ApacheDir and overrides any /HTTP switch: "" turns it off
        ' and any non-empty path turns it on.
        If sa.ApacheDir = "" Then
            sa.bConfigHttp = False
        Else
            sa.bConfigHttp = True
        End If


        ' Public HTTP settings are cleared for setup; only HttpParams fills them.
        sa.HttpHostPublic = ""
        sa.HttpPortPublic = ""
        sa.HttpUncPath = ""

        Return "OK"

    End Function

    ''' <summary>
    ''' Fills ServeurAppli for deletion. It connects only to the application server and leaves the
    ''' database server, name and path unset.
    ''' </summary>
    Private Function DropParams() As String

        Dim rep As String

        ' Chargement Serveur Applicatif

        sa.FldServer = _adxSolution.ComponentApplication.ServerName
        FldReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentApplication.ServerName, Cfg)

        Try
            _adxAdmAdxInstall = New AdxAdmin(FldReqSrv.getHostName(), FldReqSrv.getPort(), FldReqSrv.getUser(), FldReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        rep = _adxAdmAdxInstall.connect
        If rep <> AdxServeur.CST_RESPONSE_OK Then
            _adxAdmAdxInstall.close()

            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(rep)
            Throw New ApplicationException()
        End If
        sa.FldPlatform = _adxAdmAdxInstall.PlateForm
        sa.FldName = _adxSolution.ComponentApplication.Name
        sa.FldType = _adxSolution.ComponentApplication.Type

        sa.SolutionName = _adxSolution.Name

        sa.ApacheDir = _xmlComposantApplication.SelectSingleNode("/module/application.http.apachedir").InnerText

        Return "OK"

    End Function

    ''' <summary>
    ''' Fills ServeurAppli for web publication from the application document, adding the public host
    ''' name and port. The UNC path node is optional: if it is missing, the exception is swallowed
    ''' and HttpUncPath keeps its previous value.
    ''' </summary>
    Private Function HttpParams() As String

        Dim rep As String

        '
        ' Chargement Serveur Applicatif
        '

        sa.FldServer = _adxSolution.ComponentApplication.ServerName
        FldReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentApplication.ServerName, Cfg)

        Try
            _adxAdmAdxInstall = New AdxAdmin(FldReqSrv.getHostName(), FldReqSrv.getPort(), FldReqSrv.getUser(), FldReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        rep = _adxAdmAdxInstall.connect
        If rep <> AdxServeur.CST_RESPONSE_OK Then
            _adxAdmAdxInstall.close()

            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(rep)
            Throw New ApplicationException()
        End If
        sa.FldPlatform = _adxAdmAdxInstall.PlateForm
        sa.FldName = _adxSolution.ComponentApplication.Name
        sa.FldType = _adxSolution.ComponentApplication.Type

        sa.SolutionName = _adxSolution.Name

        sa.ApacheDir = _xmlComposantApplication.SelectSingleNode("/module/application.http.apachedir").InnerText
        sa.HttpHostPublic = _xmlComposantApplication.SelectSingleNode("/module/application.http.hostnamepublic").InnerText
        sa.HttpPortPublic = _xmlComposantApplication.SelectSingleNode("/module/application.http.portpublic").InnerText

        Try
            sa.HttpUncPath = _xmlComposantApplication.SelectSingleNode("/module/application.http.uncx3path").InnerText
        Catch ex As Exception

        End Try
        Return "OK"

    End Function

    ''' <summary>
    ''' Fills ServeurAppli for folder import. Positional values are read at fixed offsets from i.
    ''' With Args = {"/IMPFLD", F, D, V, ...}, i is 1, so F is the folder, D the data, and V is
    ''' "TRUE" (any case) for bImpV130. The next values are two sizes, a file-group count, user,
    ''' password, four Dos* values and the SvgDel flag, up to Args(i + 12). Too few arguments throw
    ''' IndexOutOfRangeException, which Main reports as code 1.
    ''' </summary>
    Private Function ParamsImportFld() As String

        Dim rep As String

        '
        ' Chargement Serveur Applicatif
        '

        sa.FldServer = _adxSolution.ComponentApplication.ServerName
        FldReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentApplication.ServerName, Cfg)
        Try
            _adxAdmAdxInstall = New AdxAdmin(FldReqSrv.getHostName(), FldReqSrv.getPort(), FldReqSrv.getUser(), FldReqSrv.getPwd(), Cfg)
        Catch ex As Exception
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(ex)
            Throw ex
        End Try
        rep = _adxAdmAdxInstall.connect
        If rep <> AdxServeur.CST_RESPONSE_OK Then
            _adxAdmAdxInstall.close()
            tra.error(_txtHelper.getText("errCantOpenServer"))
            tra.error(FldReqSrv.getHostName())
            tra.error(rep)
            Throw New ApplicationException()
        End If
        sa.FldPlatform = _adxAdmAdxInstall.PlateForm
        sa.FldName = _adxSolution.ComponentApplication.Name
        sa.FldType = _adxSolution.ComponentApplication.Type

        sa.SolutionName = _adxSolution.Name

        sa.FldImport = Args(i)
        sa.FldImpData = Args(i + 1)
        sa.bImpV130 = UCase(Args(i + 2)) = "TRUE"

        sa.DbServer = _adxSolution.ComponentDatabase.ServerName
        DbReqSrv = ServeurProvider.getServeur(_adxSolution.ComponentDatabase.ServerName, Cfg)

        If Boolean.Parse(_adxSolution.ComponentDatabase.dictionnaryGet("component.database.manualconf")) = False Then
            Try
                _adxAdmAdxDatabase = New AdxAdmin(DbReqSrv.getHostName(), DbReqSrv.getPort(), DbReqSrv.getUser(), DbReqSrv.getPwd(), Cfg)
            Catch ex As Exception
                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(DbReqSrv.getHostName())
                tra.error(ex)
                Throw ex
            End Try
            rep = _adxAdmAdxDatabase.connect
            If rep <> AdxServeur.CST_RESPONSE_OK Then
                _adxAdmAdxDatabase.close()
                tra.error(_txtHelper.getText("errCantOpenServer"))
                tra.error(DbReqSrv.getHostName())
                tra.error(rep)
                Throw New ApplicationException()
            End If
            sa.DbPlatform = _adxAdmAdxDatabase.PlateForm

        End If

        sa.DbName = _adxSolution.ComponentDatabase.Name
        ' Empty size or file-group values fall back to fixed defaults: "400", "220" and "1".
        sa.ImpOraSizDat = Args(i + 3)
        If sa.ImpOraSizDat = "" Then
            sa.ImpOraSizDat = "400"
        End If
        sa.ImpOraSizIdx = Args(i + 4)
        If sa.ImpOraSizIdx = "" Then
            sa.ImpOraSizIdx = "220"
        End If

        sa.SqlOtherFileGroup = Args(i + 5)
        If sa.SqlOtherFileGroup = "" Then
            sa.SqlOtherFileGroup = "1"
        End If

        sa.LornetroUser = Args(i + 6)
        sa.LornetroPasswd = Args(i + 7)

        sa.DosRef = Args(i + 8)
        sa.DosCop = Args(i + 9)
        sa.DosDos = Args(i + 10)
        sa.DosHis = Args(i + 11)

        sa.SvgDel = UCase(Args(i + 12)) = "TRUE"

        Return "OK"

    End Function

    ''' <summary>
    ''' Writes the command syntax through tra.info directly rather than OutPut, so it appears even
    ''' in silent mode.
    ''' </summary>
    Private Sub AffAideCommandes()

        tra.info("")
        tra.info("*** Sage Application setup ***")
        tra.info("")

        tra.info("SYNTAX 1 - Application configuration")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvApplication [/S] [/MAIN @ParamFileMain] [/VALFIL] FldServer FldAdminPort FldAdminUser FldAdminPwd FldName SolutionName SolutionLabel SolutionComment AdxName DbServer DbAdminPort DbAdminUser DbAdminPwd DbName DbHome ApacheDir HttpHostPublic HttpPortPublic HttpUncPath")
        tra.info("")

        tra.info("SYNTAX 2 - Solution deletion")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvApplication [/S] /DROP FldServer FldAdminPort FldAdminUser FldAdminPwd SolutionName")
        tra.info("")

        tra.info("SYNTAX 3 - File mode : Parameters are in a file")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("SrvApplication [/S] [/MAIN @ParamFileMain] [/VALFIL] @ParamFile")
        tra.info("")

        tra.info("FLAGS")
        tra.info("-------------------------------------------------------------------------------")
        tra.info(" /S            Silent mode")
        tra.info(" /MAIN         Setup of the main runtime attached to the solution")
        tra.info(" /VALFIL       Exection of data loading into the database")
        tra.info("")

        tra.info("PARAMETERS")
        tra.info("-------------------------------------------------------------------------------")
        tra.info("FldServer      Name of the machine where to configure the application")
        tra.info("FldAdminPort   Port number for distant administration on application server")
        tra.info("FldAdminUser   User name for distant administration on application server")
        tra.info("FldAdminPwd    Password for distant administration on application server")
        tra.info("FldName        Logical name of the application to configure")
        tra.info("SolutionName   Solution name (or solution identifier)")
        tra.info("SolutionLabel  Descriptive label of the solution")
        tra.info("SolutionCommentDescriptive comment of the solution")
        tra.info("AdxName        Logical name of the main runtime")
        tra.info("DbServer       Name of the database server")
        tra.info("DbAdminPort    Port number for distant administration on database server")
        tra.info("DbAdminUser    User name for distant administration on database server")
        tra.info("DbAdminPwd     Password for distant administration on database server")
        tra.info("DbName         Logical name of the database component")
        tra.info("DbHome         Installation path of DBMS client (distant database)")
        tra.info("ApacheDir      Installation path for Apache web publication server")
        tra.info("HttpHostPublic Web publication server public host name")
        tra.info("HttpPortPublic Web publication server public port number")
        tra.info("HttpUncPath    UNC path for X3_PUB directory")
        tra.info("ParamFile      Name of application parameters file (absolute or relative path)")
        tra.info("ParamFileMain  Name of main runtime parameters file (absolute or relative path)")
        tra.info("")

    End Sub

    Private Function Progression() As String
        Return "OK"
    End Function

    ''' <summary>
    ''' Writes the message for a code, then always throws ApplicationException, so no caller
    ''' continues after it. ErrStr is shown only for code 99, the catch-all:
    ''' ErrMess(ErrCode("ERR_X"), "ERR_X") prints the generic abort text followed by "Error code :
    ''' ERR_X". A code with no case here leaves crt Nothing.
    ''' </summary>
    Private Sub ErrMess(ByVal ErrCode As Integer, Optional ByVal ErrStr As String = "")

        Dim crt As String
        Select Case ErrCode
            Case 1
                crt = "Incorrect parameters."
            Case 2
                crt = "Inexistent parameters file."
            Case 3
                crt = "Error while trying to read Config.xml."
            Case 4
                crt = "Component already configured."
            Case 5
                crt = "File AdxInstalls.xml not found."
            Case 6
                crt = "Could not find module in file adxinstalls.xml."
            Case 10
                crt = "Could not find solution in solutions list."
            Case 11
                crt = "File ListSolutions.xml not found."
            Case 12
                crt = "File Solution.xml not found."
            Case 13
                crt = "Could not find database in solution."
            Case 14
                crt = "DBMS client install path not specified."
            Case 15
                crt = "Network Oracle alias not specified."
            Case 16
                crt = "Sql Server ODBC source not specified."
            Case 17
                crt = "Have not access rights to remote server."
            Case 18
                crt = "Runtime AdxAdmin is not running."
            Case 19
                crt = "Unable to detect runtime AdxAdmin."
            Case 20
                crt = "File not found."
            Case 21
                crt = "Inexistent parameters file for main runtime."
            Case 22
                crt = "Database not configured."
            Case 23
                crt = "Runtime already configured."
            Case 24
                crt = "Runtime not available for update."
            Case 25
                crt = "Could not find runtime in solution."
            Case 26
                crt = "Could not find application in solution."
            Case 27
                crt = "Main folder is mandatory for the first installation."
            Case 28
                crt = "Unknown database type."
            Case 29
                crt = "There is no main runtime for loading data into database."
            Case 30
                crt = "Unspecified runtime type."
            Case 31
                crt = "Web Publication Server should be configured."
            Case 32
                crt = "Runtime must be configured."
            Case 33
                crt = "Cannot remove a main runtime without deleting the solution."
            Case 34
                crt = "Application must be configured."
            Case 99
                crt = "Problem during configuration. Process is aborted."
        End Select
        OutPut(crt)
        tra.info(crt)
        If ErrStr <> "" And ErrCode = 99 Then
            OutPut("Error code : " & ErrStr)
            tra.info("Error code : " & ErrStr)
        End If
        tra.info("[Error]")
        Throw New ApplicationException()
    End Sub

    ''' <summary>
    ''' Maps an error key to a message number, ignoring case; any unknown key, including unexpected
    ''' replies from ServeurAppli, yields 99. Codes 2, 3 and 21 have no key here and are reachable
    ''' only through direct ErrMess calls.
    ''' </summary>
    Private Function ErrCode(ByVal ErrMess As String) As Integer

        Select Case UCase(ErrMess)
            Case "ERR_INCORRECT_PARAMETER"
                ErrCode = 1
            Case "ERR_COMPONENT_ACTIVE"
                ErrCode = 4
            Case "ERR_FILE_ADXINSTALLS_NOT_FOUND"
                ErrCode = 5
            Case "ERR_MODULE_NOT_FOUND"
                ErrCode = 6
            Case "ERR_SOLUTION_NOT_FOUND"
                ErrCode = 10
            Case "ERR_FILE_LISTSOLUTIONS_NOT_FOUND"
                ErrCode = 11
            Case "ERR_FILE_SOLUTION_NOT_FOUND"
                ErrCode = 12
            Case "ERR_DATABASE_NOT_IN_SOLUTION"
                ErrCode = 13
            Case "ERR_NO_DATABASE_CLIENT"
                ErrCode = 14
            Case "ERR_NO_DATABASE_ALIAS"
                ErrCode = 15
            Case "ERR_NO_DATABASE_ODBC"
                ErrCode = 16
            Case "ERR_NO_ACCESS"
                ErrCode = 17
            Case "ERR_ADXADMIN_NOT_RUNNING"
                ErrCode = 18
            Case "ERR_NO_ADXADMIN_FOUND"
                ErrCode = 19
            Case "ERR_FILE_NOT_FOUND"
                ErrCode = 20
            Case "ERR_DATABASE_NOT_ACTIVE"
                ErrCode = 22
            Case "ERR_RUNTIME_NOT_IDLE"
                ErrCode = 23
            Case "ERR_RUNTIME_NOT_UPDATE"
                ErrCode = 24
            Case "ERR_RUNTIME_NOT_IN_SOLUTION"
                ErrCode = 25
            Case "ERR_APPLICATION_NOT_IN_SOLUTION"
                ErrCode = 26
            Case "ERR_NO_MAIN_FOLDER"
                ErrCode = 27
            Case "ERR_UNKNOWN_DATABASE_TYPE"
                ErrCode = 28
            Case "ERR_NO_RUNTIME_FOR_VALFIL"
                ErrCode = 29
            Case "ERR_ADXTYPE_NOT_SPECIFIED"
                ErrCode = 30
            Case "ERR_WEB_NOT_ACTIVE"
                ErrCode = 31
            Case "ERR_RUNTIME_NOT_ACTIVE"
                ErrCode = 32
            Case "ERR_CANNOT_REMOVE_MAIN"
                ErrCode = 33
            Case "ERR_APPLICATION_NOT_ACTIVE"
                ErrCode = 34
            Case Else
                ErrCode = 99
        End Select
    End Function

    ''' <summary>
    ''' In silent mode nothing is written. Both the NoCr marker and an empty marker write one full
    ''' trace line, and any other marker value writes nothing.
    ''' </summary>
    Private Sub OutPut(ByVal txt As String, Optional ByVal CR_LF As String = "")

        If bSilentMode Then Exit Sub

        Select Case CR_LF
            Case NoCr
                tra.info(txt)
            Case ""
                tra.info(txt)
            Case Else

        End Select

    End Sub


    ''' <summary>
    ''' Stores the collaborators and creates the trace; ServeurAppli is not created until Main, so
    ''' XmlProgress returns Nothing until LaunchConfigurator runs.
    ''' </summary>
    Public Sub New(ByVal padxSol As IAdxSolution, ByVal pxmlCompApplication As XmlDocument, ByVal pxmlCompRuntime As XmlDocument, ByVal pArgs() As String, ByVal pCtrl As ModuleCtrl, ByVal pConfig As Config)
        Cfg = pConfig
        _Ctrl = pCtrl

        ' getText retourne déjà IText
        _txtHelper = Resources.RessourceHelper.getText(Cfg)
        tra = New Traces.MonitoredMemoryTrace()
        _adxSolution = padxSol
        _xmlComposantApplication = pxmlCompApplication
        _xmlComposantRuntime = pxmlCompRuntime
        Args = pArgs
        createParameters()
    End Sub

    ''' <summary>
    ''' Builds CRLF-separated key=value lines. Arguments are joined with a trailing space each, so
    ''' {"/S", "/MAIN"} gives "software.adonix.parameters=/S /MAIN ". Next come the solution name
    ''' and server, then one line per child of /module in the application document and then in the
    ''' runtime document, keyed by LocalName. Names present in both documents appear twice.
    ''' </summary>
    Public Sub createParameters()

        Dim str As StringBuilder = New StringBuilder()
        str.Append("software.adonix.parameters").Append("=")
        For Each Arg As String In Args
            str.Append(Arg).Append(" ")
        Next
        str.Append(ControlChars.CrLf)
        str.Append("software.adonix.solutionname").Append("=").Append(_adxSolution.Name).Append(ControlChars.CrLf)
        str.Append("software.adonix.solutionsrv").Append("=").Append(_adxSolution.Server).Append(ControlChars.CrLf)


        Dim nodAppList As XmlNodeList = _xmlComposantApplication.SelectNodes("/module/*")
        For Each nodinfo As XmlNode In nodAppList
            str.Append(nodinfo.LocalName).Append("=").Append(nodinfo.InnerText).Append(ControlChars.CrLf)
        Next

        Dim nodRuntimeList As XmlNodeList = _xmlComposantRuntime.SelectNodes("/module/*")
        For Each nodinfo As XmlNode In nodRuntimeList
            str.Append(nodinfo.LocalName).Append("=").Append(nodinfo.InnerText).Append(ControlChars.CrLf)
        Next
        _strParameter = str.ToString()

    End Sub


#Region "Interface Implementation"

    Public Event ProgressChanged As EventHandler Implements Configuration.IAdxConfigurator.ProgressChanged

    ''' <summary>
    ''' Returns ServeurAppli's progress document once Main has created it and it holds one;
    ''' otherwise returns Nothing.
    ''' </summary>
    Public ReadOnly Property XmlProgress() As Xml.XmlDocument Implements Configuration.IAdxConfigurator.XmlProgress
        Get
            If Not sa Is Nothing AndAlso (Not sa.Xmlprogress Is Nothing) Then
                Return sa.Xmlprogress
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Relays each ServeurAppli progress change as this configurator's own event, with this object
    ''' as sender.
    ''' </summary>
    Public Sub catchprogresChange(ByVal sender As Object, ByVal arg As EventArgs) Handles sa.ProgressChanged
        RaiseEvent ProgressChanged(Me, EventArgs.Empty)
    End Sub


    ''' <summary>
    ''' Text snapshot from construction time; it changes only if createParameters is called again.
    ''' </summary>
    Public ReadOnly Property ConfiguratorParameters() As String Implements Configuration.IAdxConfigurator.ConfiguratorParameters
        Get
            ' return la chaine de caractere
            Return _strParameter
        End Get
    End Property


    Public ReadOnly Property ConfiguratorTrace() As Traces.IMonitoredTrace Implements Configuration.IAdxConfigurator.ConfiguratorTrace
        Get
            Return tra
        End Get
    End Property


    ''' <summary>
    ''' Runs Main and closes every opened admin connection on both success and failure. The
    ''' exception is not rethrown: on failure the host learns of it through fatal trace entries and
    ''' the final progress event. The stack trace is written only when Config.GDEBUG is set.
    ''' </summary>
    Public Sub LaunchConfigurator() Implements Configuration.IAdxConfigurator.LaunchConfigurator
        Try

            Main()

            If Not _adxAdmAdxInstall Is Nothing Then
                _adxAdmAdxInstall.close()
            End If
            If Not _adxAdmSolution Is Nothing Then
                _adxAdmSolution.close()
            End If
            If Not _adxAdmAdxDatabase Is Nothing Then
                _adxAdmAdxDatabase.close()
            End If
            If Not _adxAdmAdxRuntime Is Nothing Then
                _adxAdmAdxRuntime.close()
            End If

            ' Mise a jour horaire de fin du progess
            If Not Me.XmlProgress Is Nothing Then
                ' The header endtime node must exist in the progress document; it is stamped with
                ' the short local time before the final event is raised.
                Me.XmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = Date.Now.ToShortTimeString
                RaiseEvent ProgressChanged(Me, EventArgs.Empty)

            End If

        Catch ex As Exception
            If Not _adxAdmAdxInstall Is Nothing Then
                _adxAdmAdxInstall.close()
            End If
            If Not _adxAdmSolution Is Nothing Then
                _adxAdmSolution.close()
            End If
            If Not _adxAdmAdxDatabase Is Nothing Then
                _adxAdmAdxDatabase.close()
            End If
            If Not _adxAdmAdxRuntime Is Nothing Then
                _adxAdmAdxRuntime.close()
            End If


            Progression()

            ' The fatal entries record the abort and the exception message, whether it came from
            ' ErrMess, a refused connection or any other exception thrown in Main.
            tra.fatal("configuration aborted")
            tra.fatal(ex.Message)
            If Config.GDEBUG Then
                tra.fatal(ex.StackTrace)
            End If

            ' Mise a jour horaire de fin du progess
            If Not Me.XmlProgress Is Nothing Then
                Me.XmlProgress.SelectSingleNode("/progress/header/endtime").InnerText = Date.Now.ToShortTimeString
                RaiseEvent ProgressChanged(Me, EventArgs.Empty)
            End If
        End Try
    End Sub

#End Region


End Class
