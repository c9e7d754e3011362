' Holds the settings of one runtime component in a solution: runtime, Oracle or SQL Server
' database, and folder values, kept in private fields behind plain properties. ReadAdxInstallsXML
' and ReadSolutionXML fill these fields from the shared runtime component document
' (_xmlComposantRuntime) and from the solution object (_adxSolution). ConfigureRuntime turns the
' platform, database type and drop flag into a list of step labels, publishes them as a progress
' document, then hands control to ThreadScripts. MajAdxInstallsXML and MajSolutionXML write the
' runtime document back into the install list and the solution, updating the matching component
' or, when _bDrop is set, marking it idle or removing it. The public XML, solution and admin
' fields must be assigned by the caller before these methods run, because none of them checks for
' Nothing.
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.ModulesCommons
Imports System.Xml
Imports System.IO

Partial Public Class ServeurMoteur
    '*****************************************************
    ' Déclarations de variables
    Public Const CST_MODULE_RUNTIME_FORCEUSEDBLINK_ENABLED_KEY As String = "config.{0}.configuration.runtime.forceusedblink"
    Public Const CST_MODULE_RUNTIME_USEADXSDC_ENABLED_KEY As String = "config.{0}.configuration.runtime.adxsdc"
    Public Const CST_MODULE_RUNTIME_ADXNOAR_ENABLED_KEY As String = "config.{0}.configuration.runtime.adxnoar"

    '
    Private _xmlprogress As XmlDocument
    Public ReadOnly Property Xmlprogress() As XmlDocument
        Get
            Return _xmlprogress
        End Get
    End Property
    '
    Public Event ProgressChanged As EventHandler

    Private _nCurrStep As Integer = 0

    ''' <summary>
    ''' Parallel arrays of equal length: index i gives the status and the label of step i.
    ''' ConfigureRuntime fills both from one list, and createProgressFile relies on the text array
    ''' being at least as long as the state array.
    ''' </summary>
    Private _lstStepState() As String
    Private _lstStepText() As String

    Private _SolutionName As String

    ''' <summary>
    ''' True when the database is on another server than the runtime, or when the runtime document
    ''' forces a db link; ReadSolutionXML sets it, and it adds the tnsnames.ora step and makes a
    ''' preset _DbHome mandatory.
    ''' </summary>
    Private _bNTiers As Boolean
    Private _bUpdate As Boolean
    ''' <summary>
    ''' Switches each writer method to its removal path: idle status in the install list, removal
    ''' from the solution, and the stop/delete step lists in ConfigureRuntime.
    ''' </summary>
    Private _bDrop As Boolean
    Private _bAdxWrk As Boolean

    '/runtime
    Private _Version As String
    ''' <summary>
    ''' Copied from component.runtime.installstatus by ReadAdxInstallsXML.
    ''' </summary>
    Private _Status As String

    Private _WebHome As String

    Private _ProgressFile As String
    '
    Private _HttpHostPublic As String
    Private _HttpPortPublic As String

    '
    'Variable de RUNTIME
    Private _AdxServer As String
    ''' <summary>
    ''' Compared case-insensitively with WIN32, WIN64 and UNIX in ConfigureRuntime; any other value
    ''' gives an empty step list.
    ''' </summary>
    Private _AdxPlatform As String
    Private _AdxPort As String
    Private _AdxName As String
    Private _AdxDir As String
    ''' <summary>
    ''' "FULL" makes ReadSolutionXML take the port from the solution's main runtime; "MAIN" and
    ''' "TEST" add the serial file step in ConfigureRuntime.
    ''' </summary>
    Private _AdxType As String
    Private _AdxdLog As String
    Private _AdxdTra As String
    Private _AdxTra As String
    Private _AdxLan As String
    Private _AdxSerialPath As String
    Private _AdxServiceUsr As String
    Private _AdxServicePwd As String
    Private _AdxReqSrv As Serveur

    '
    'Variables de DATABASE
    Private _DbHome As String
    Private _DbDir As String
    Private _DbType As String
    Private _DbVer As String
    Private _DbSVer As String
    ''' <summary>
    ''' Derived in ReadSolutionXML: _AdxName for Oracle, _SqlOdbc for SQL Server, then replaced by
    ''' runtime.odbc.dblink when the forced db link flag is on and that node holds non-blank text.
    ''' </summary>
    Private _DbLink As String
    Private _DbServer As String
    Private _DbPlatform As String

    ' Variables ORACLE
    Private _OraSid As String


    Private _OraPort As String

    Private _OraDirIdx As String
    Private _OraDirSys As String
    Private _OraDirDat As String
    Private _OraDirLog1 As String
    Private _OraDirLog2 As String
    '
    'Variables SQL
    Private _SqlHomeClient As String
    Private _SqlBase As String
    Private _SqlDirDat As String
    Private _SqlOdbc As String
    Private _SqlInstance As String
    ''' <summary>
    ''' Stored in decrypted form, as returned by AdxServeur.decryptPasswd.
    ''' </summary>
    Private _SqlInternalPwd As String
    '
    ' Variables Folders
    Private _FldServer As String
    Private _Produit As String
    Private _FldPlatform As String
    Private _FldDir As String
    ''' <summary>
    ''' Upper-cased last path segment of application.folders.flddirmain, computed in
    ''' ReadSolutionXML.
    ''' </summary>
    Private _FldNameMain As String
    '
    Private _FldReqSrv As Serveur

    ' Variables Admin ADX
    Public _adxAdmSolution As AdxAdmin
    Public _adxAdmAdxInstall As AdxAdmin
    Public _adxAdmAdxDatabase As AdxAdmin
    '
    ' Variables Component
    Public _xmlComposantApplication As XmlDocument
    ''' <summary>
    ''' Runtime component document, with a root "module" element carrying name, type and family
    ''' attributes. Methods here read it and also edit it in place (status, forced db link, port)
    ''' before copying it into components with fromXml.
    ''' </summary>
    Public _xmlComposantRuntime As XmlDocument

    Private InstCom As CAdxInstall
    Dim LstSolCom As CAdxSolutionList
    ''' <summary>
    ''' Solution whose database, application and main runtime components feed ReadSolutionXML and
    ''' whose Components list MajSolutionXML edits and saves.
    ''' </summary>
    Public _adxSolution As IAdxSolution

    Private _bAltern As Boolean
    '
    Const CrLf As String = vbCrLf
    Const Lf As String = vbLf

    Private Codage_8859_1 As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")

    Const RepTemp As String = "temp"

    '
    Public cfg As Config
    ''' <summary>
    ''' Used only to save the solution in MajSolutionXML.
    ''' </summary>
    Public _Ctrl As ModuleCtrl
    Public Tra As BeldeLix.Console.Traces.ITrace
    '
    '*****************************************************

    Public Sub createProgressFile()
        ' The header holds an empty endtime element. Two steps "Service stop" and "Service
        ' cleaning", both "wait", yield <step><task>Service
        ' stop</task><status>wait</status></step> followed by the same for Service cleaning.
        Dim sbProgress As New Text.StringBuilder("<progress><header><endtime/></header>")

        ' The bound comes from the state array, so both arrays must already be assigned;
        ' ConfigureRuntime does this before calling here, and a Nothing array would throw on
        ' Length or on indexing.
        For lstStepStateStep = 0 To _lstStepState.Length - 1

            sbProgress.Append("<step>")
            sbProgress.Append("<task>").Append(_lstStepText(lstStepStateStep)).Append("</task>")
            sbProgress.Append("<status>").Append(_lstStepState(lstStepStateStep)).Append("</status>")
            sbProgress.Append("</step>")
        Next

        sbProgress.Append("</progress>")
        '
        Dim xmlDOC As XmlDocument
        xmlDOC = New XmlDocument
        ' Parsing the built text gives a real DOM that consumers can query instead of a raw
        ' string.
        xmlDOC.LoadXml(sbProgress.ToString())

        ' The field is replaced before the event is raised, so a handler reading Xmlprogress sees
        ' the new steps.
        _xmlprogress = xmlDOC
        RaiseEvent ProgressChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Besides the setter, ReadSolutionXML may overwrite this from the runtime document (drop) or
    ''' from the main runtime (FULL).
    ''' </summary>
    Public Property AdxPort() As String
        Get
            Return _AdxPort
        End Get
        Set(ByVal value As String)
            _AdxPort = value
        End Set
    End Property

    Public Property AdxServer() As String
        Get
            Return _AdxServer
        End Get
        Set(ByVal value As String)
            _AdxServer = value
        End Set
    End Property

    Public Property AdxPlatform() As String
        Get
            Return _AdxPlatform
        End Get
        Set(ByVal value As String)
            _AdxPlatform = value
        End Set
    End Property

    Public Property AdxName() As String
        Get
            Return _AdxName
        End Get
        Set(ByVal value As String)
            _AdxName = value
        End Set
    End Property

    Public Property AdxDir() As String
        Get
            Return _AdxDir
        End Get
        Set(ByVal value As String)
            _AdxDir = value
        End Set
    End Property

    Public Property AdxdLog() As String
        Get
            Return _AdxdLog
        End Get
        Set(ByVal value As String)
            _AdxdLog = value
        End Set
    End Property

    Public Property AdxdTra() As String
        Get
            Return _AdxdTra
        End Get
        Set(ByVal value As String)
            _AdxdTra = value
        End Set
    End Property

    Public Property AdxTra() As String
        Get
            Return _AdxTra
        End Get
        Set(ByVal value As String)
            _AdxTra = value
        End Set
    End Property

    Public Property AdxLan() As String
        Get
            Return _AdxLan
        End Get
        Set(ByVal value As String)
            _AdxLan = value
        End Set
    End Property

    Public Property DbType() As String
        Get
            Return _DbType
        End Get
        Set(ByVal value As String)
            _DbType = value
        End Set
    End Property

    Public Property AdxServiceUsr() As String
        Get
            Return _AdxServiceUsr
        End Get
        Set(ByVal value As String)
            _AdxServiceUsr = value
        End Set
    End Property

    Public Property AdxServicePwd() As String
        Get
            Return _AdxServicePwd
        End Get
        Set(ByVal value As String)
            _AdxServicePwd = value
        End Set
    End Property

    Public Property AdxType() As String
        Get
            Return _AdxType
        End Get
        Set(ByVal value As String)
            _AdxType = value
        End Set
    End Property

    Public Property WebHome() As String
        Get
            Return _WebHome
        End Get
        Set(ByVal value As String)
            _WebHome = value
        End Set
    End Property

    Public Property OraSid() As String
        Get
            Return _OraSid
        End Get
        Set(ByVal value As String)
            _OraSid = value
        End Set
    End Property

    Public Property OraPort() As String
        Get
            Return _OraPort
        End Get
        Set(ByVal value As String)
            _OraPort = value
        End Set
    End Property

    Public Property DbDir() As String
        Get
            Return _DbDir
        End Get
        Set(ByVal value As String)
            _DbDir = value
        End Set
    End Property

    Public Property DbVer() As String
        Get
            Return _DbVer
        End Get
        Set(ByVal value As String)
            _DbVer = value
        End Set
    End Property

    Public Property DbSVer() As String
        Get
            Return _DbSVer
        End Get
        Set(ByVal value As String)
            _DbSVer = value
        End Set
    End Property

    Public Property SqlBase() As String
        Get
            Return _SqlBase
        End Get
        Set(ByVal value As String)
            _SqlBase = value
        End Set
    End Property

    Public Property SqlOdbc() As String
        Get
            Return _SqlOdbc
        End Get
        Set(ByVal value As String)
            _SqlOdbc = value
        End Set
    End Property

    Public Property SqlInstance() As String
        Get
            Return _SqlInstance
        End Get
        Set(ByVal value As String)
            _SqlInstance = value
        End Set
    End Property

    Public Property FldDir() As String
        Get
            Return _FldDir
        End Get
        Set(ByVal value As String)
            _FldDir = value
        End Set
    End Property

    Public Property AdxSerialPath() As String
        Get
            Return _AdxSerialPath
        End Get
        Set(ByVal value As String)
            _AdxSerialPath = value
        End Set
    End Property

    Public Property Version() As String
        Get
            Return _Version
        End Get
        Set(ByVal value As String)
            _Version = value
        End Set
    End Property

    Public Property bNTiers() As Boolean
        Get
            Return _bNTiers
        End Get
        Set(ByVal value As Boolean)
            _bNTiers = value
        End Set
    End Property

    Public Property OraDirDat() As String
        Get
            Return _OraDirDat
        End Get
        Set(ByVal value As String)
            _OraDirDat = value
        End Set
    End Property

    Public Property SqlInternalPwd() As String
        Get
            Return _SqlInternalPwd
        End Get
        Set(ByVal value As String)
            _SqlInternalPwd = value
        End Set
    End Property

    Public Property OraDirIdx() As String
        Get
            Return _OraDirIdx
        End Get
        Set(ByVal value As String)
            _OraDirIdx = value
        End Set
    End Property

    Public Property Produit() As String
        Get
            Return _Produit
        End Get
        Set(ByVal value As String)
            _Produit = value
        End Set
    End Property

    Public Property FldServer() As String
        Get
            Return _FldServer
        End Get
        Set(ByVal value As String)
            _FldServer = value
        End Set
    End Property

    Public Property DbServer() As String
        Get
            Return _DbServer
        End Get
        Set(ByVal value As String)
            _DbServer = value
        End Set
    End Property

    Public Property DbPlatform() As String
        Get
            Return _DbPlatform
        End Get
        Set(ByVal value As String)
            _DbPlatform = value
        End Set
    End Property

    Public Property FLdPlatform() As String
        Get
            Return _FldPlatform
        End Get
        Set(ByVal value As String)
            _FldPlatform = value
        End Set
    End Property

    Public Property SolutionName() As String
        Get
            Return _SolutionName
        End Get
        Set(ByVal value As String)
            _SolutionName = value
        End Set
    End Property

    Public Property DbHome() As String
        Get
            Return _DbHome
        End Get
        Set(ByVal value As String)
            _DbHome = value
        End Set
    End Property

    Public Property SqlHomeClient() As String
        Get
            Return _SqlHomeClient
        End Get
        Set(ByVal value As String)
            _SqlHomeClient = value
        End Set
    End Property

    Public Property SqlDirDat() As String
        Get
            Return _SqlDirDat
        End Get
        Set(ByVal value As String)
            _SqlDirDat = value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

    Public Property AdxReqSrv() As Serveur
        Get
            Return _AdxReqSrv
        End Get
        Set(ByVal value As Serveur)
            _AdxReqSrv = value
        End Set
    End Property

    Public Property FldReqSrv() As Serveur
        Get
            Return _FldReqSrv
        End Get
        Set(ByVal value As Serveur)
            _FldReqSrv = value
        End Set
    End Property

    Public Property OraDirSys() As String
        Get
            Return _OraDirSys
        End Get
        Set(ByVal value As String)
            _OraDirSys = value
        End Set
    End Property

    Public Property OraDirLog1() As String
        Get
            Return _OraDirLog1
        End Get
        Set(ByVal value As String)
            _OraDirLog1 = value
        End Set
    End Property

    Public Property OraDirLog2() As String
        Get
            Return _OraDirLog2
        End Get
        Set(ByVal value As String)
            _OraDirLog2 = value
        End Set
    End Property

    Public Property ProgressFile() As String
        Get
            Return _ProgressFile
        End Get
        Set(ByVal value As String)
            _ProgressFile = value
        End Set
    End Property

    Public Property DbLink() As String
        Get
            Return _DbLink
        End Get
        Set(ByVal value As String)
            _DbLink = value
        End Set
    End Property

    Public Property FldNameMain() As String
        Get
            Return _FldNameMain
        End Get
        Set(ByVal value As String)
            _FldNameMain = value
        End Set
    End Property

    Public Property HttpHostPublic() As String
        Get
            Return _HttpHostPublic
        End Get
        Set(ByVal value As String)
            _HttpHostPublic = value
        End Set
    End Property

    Public Property HttpPortPublic() As String
        Get
            Return _HttpPortPublic
        End Get
        Set(ByVal value As String)
            _HttpPortPublic = value
        End Set
    End Property

    Public Property bUpdate() As Boolean
        Get
            Return _bUpdate
        End Get
        Set(ByVal value As Boolean)
            _bUpdate = value
        End Set
    End Property

    Public Property bDrop() As Boolean
        Get
            Return _bDrop
        End Get
        Set(ByVal value As Boolean)
            _bDrop = value
        End Set
    End Property

    Public Property bAdxWrk() As Boolean
        Get
            Return _bAdxWrk
        End Get
        Set(ByVal value As Boolean)
            _bAdxWrk = value
        End Set
    End Property

    Public Property bAltern() As Boolean
        Get
            Return _bAltern
        End Get
        Set(ByVal value As Boolean)
            _bAltern = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the trace, controller and configuration only; the XML documents, solution and admin
    ''' objects stay Nothing until the caller assigns them. The ByRef parameters are never
    ''' reassigned, so they act like ByVal here.
    ''' </summary>
    Public Sub New(ByRef Tr As BeldeLix.Console.Traces.ITrace, ByVal pCtrl As ModuleCtrl, ByRef pCfg As Config)
        Tra = Tr
        cfg = pCfg
        _Ctrl = pCtrl
    End Sub

    ''' <summary>
    ''' Reads the status, version, language and path nodes from the runtime document. A missing node
    ''' makes SelectSingleNode return Nothing and the InnerText access throw; otherwise the result
    ''' is always "OK".
    ''' </summary>
    Public Function ReadAdxInstallsXML() As String

        Dim _str As String

        _str = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText

        _Status = _str
        _Version = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.version").InnerText
        _AdxLan = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxlan").InnerText
        _AdxDir = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.path").InnerText

        Return "OK"
    End Function

    Public Function MajAdxInstallsXML(Optional ByVal pbupdate As Boolean = False) As String

        Dim AdxComponent As IAdxComponent

        Dim CurrStatus As String
        Dim CurrName As String
        Dim CurrType As String
        Dim CurrFamily As String
        Dim CurrInstall As String

        Dim nResp As String

        Dim InstCom As CAdxInstall
        ' InstCom is Nothing before this call and is enumerated right after it, so a successful
        ' call must leave it populated. Any response other than CST_RESPONSE_OK is logged and
        ' returned unchanged.
        nResp = _adxAdmAdxInstall.getAdxInstall(InstCom)
        If nResp <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when adding module : " + nResp + ". (LibAdmAdonix.MajAdxInstallsXML)")
            Return nResp
        End If

        '
        'Search for the component
        '
        AdxComponent = Nothing
        ' Takes the first install component whose name, type and family match the runtime
        ' document's root attributes; the server name is read but takes no part in the match. The
        ' attributes are re-read on each pass, but they do not change inside the loop.
        For Each strComponent As IAdxComponent In InstCom.Components
            '
            ' Get current runtime component info
            CurrName = _xmlComposantRuntime.DocumentElement.Attributes("name").InnerText
            CurrType = _xmlComposantRuntime.DocumentElement.Attributes("type").InnerText
            CurrFamily = _xmlComposantRuntime.DocumentElement.Attributes("family").InnerText
            CurrInstall = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.servername").InnerText

            If (strComponent.Name = CurrName) AndAlso (strComponent.Type = CurrType) AndAlso (strComponent.Family = CurrFamily) Then
                AdxComponent = strComponent
                Exit For
            End If
        Next

        ' No match returns "KO" before anything is edited or sent.
        If AdxComponent Is Nothing Then
            Tra.error("Error : Component not Found . (LibAdmAdonix.MajAdxInstallsXML)")
            Return "KO"
        End If
        '
        ' Update runtime.xml if process is finished
        CurrStatus = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText
        ' The status node is edited in the shared document itself, so a later MajSolutionXML call
        ' carries the same status. On drop the forced db link is reset to False only when that
        ' node exists.
        If _bDrop Then
            _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText = "idle"
            If _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink") IsNot Nothing Then
                _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink").InnerText = Boolean.FalseString
            End If

        Else
            _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText = "active"
        End If

        ' Copies the edited runtime document into the matched component; the status must be set
        ' above first so that it goes along.
        AdxComponent.fromXml(_xmlComposantRuntime)

        If pbupdate Then
            ' Set after fromXml, so this is the last write to Status in this method whatever the
            ' document said.
            AdxComponent.Status = CAdxComponentStatus.active
        End If

        ' The whole install list is sent back, not just the matched component; a failure response
        ' is logged and returned unchanged.
        nResp = _adxAdmAdxInstall.setAdxInstall(InstCom)
        If nResp <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when sending file adxinstalls.xml : " + nResp + ". (LibAdmAdonix.MajAdxInstallsXML)")
            Return nResp
        End If

        Return "OK"
    End Function

    '
    ' lecture des données de solution dans le fichier solution xml
    '
    Public Function ReadSolutionXML() As String

        ' Holds an Integer index, the position of the last separator in strFldDirMain.
        Dim appFldNameMain As Object

        If _bAdxWrk = False Then

        End If

        '
        ' file : solution.xml
        '
        If _bDrop Then
            ' On drop the port is taken from the runtime document; the FULL branch below can still
            ' replace it.
            _AdxPort = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxport").InnerText
        End If

        _FldDir = _adxSolution.ComponentApplication.dictionnaryGet("component.application.path")

        Dim strFldDirMain As String = _adxSolution.ComponentApplication.dictionnaryGet("application.folders.flddirmain")

        '
        'Determination du separateur de chemin en fonction de l'OS
        '
        Dim strSeparator As String
        ' The separator follows the solution admin client's platform, not _AdxPlatform.
        If CType(_adxAdmSolution.AdxSadfsqCli, AdxServeur).PlateForm = ConfigCST.CST_UNIX Then
            strSeparator = "/"
        Else : strSeparator = "\"
        End If

        ' Example on Windows with "D:\apps\folders\demo" (length 20): LastIndexOf gives 15, Right
        ' keeps 20 - 15 - 1 = 4 characters, "demo", upper-cased to "DEMO". With no separator the
        ' index is -1 and the whole string is kept; with a trailing separator the result is empty.
        appFldNameMain = strFldDirMain.LastIndexOf(strSeparator)
        '
        _FldNameMain = UCase(Microsoft.VisualBasic.Right(strFldDirMain, Microsoft.VisualBasic.Len(strFldDirMain) - appFldNameMain - 1))
        Produit = _adxSolution.ComponentApplication.Type

        ' Reset first so a value left by an earlier call cannot remain; either test below can then
        ' set it.
        _bNTiers = False

        Dim blink As String
        Dim force_blink As String

        ' test si n-tier
        If UCase(_AdxServer) <> UCase(_adxSolution.ComponentDatabase.ServerName) Then
            _bNTiers = True

            Tra.info("Database is on " + _adxSolution.ComponentDatabase.ServerName + " and runtime is on " + _AdxServer + " : distant database setup. (LibAdmAdonix.GenSolutionXml)")
        End If

        ' "ON" or "TRUE", in any case, forces the distant setup even when both run on one server;
        ' any other text leaves the result of the server test.
        If _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink") IsNot Nothing Then
            blink = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink").InnerText
            If UCase(blink) = "ON" OrElse UCase(blink) = "TRUE" Then
                _bNTiers = True
            End If
        End If

        _DbType = _adxSolution.ComponentDatabase.Type

        _DbVer = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver")
        _DbSVer = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbsver")

        _DbDir = _adxSolution.ComponentDatabase.dictionnaryGet("component.database.path")
        _DbServer = _adxSolution.ComponentDatabase.ServerName
        _DbPlatform = _adxSolution.ComponentDatabase.dictionnaryGet("component.database.platform").ToUpper

        ' Skipped on drop. A local database takes its home from the solution, while a distant one
        ' needs _DbHome set beforehand; otherwise the method stops with ERR_NO_DATABASE_CLIENT and
        ' the fields read so far stay assigned.
        If Not _bDrop Then
            If _bNTiers = False Then
                _DbHome = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbhome")
            ElseIf _DbHome = "" Then
                Return "ERR_NO_DATABASE_CLIENT"
            End If
        End If

        ' Type tests are case-insensitive; a type other than ORACLE or SQLSERVER fills neither
        ' group and leaves _DbLink as it was.
        If UCase(_DbType) = "ORACLE" Then
            _OraSid = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.orasid")

            _OraDirDat = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirdat")
            _OraDirIdx = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradiridx")
            _OraDirSys = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirsys")
            _OraDirLog1 = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirlog1")
            _OraDirLog2 = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirlog2")
            _OraPort = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.oraport")
            _DbLink = _AdxName
        ElseIf UCase(_DbType) = "SQLSERVER" Then
            _SqlBase = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlbase")
            _SqlInstance = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance")
            _SqlInternalPwd = AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd"))

            ' A missing or empty ODBC name falls back to _AdxName, and the link always follows the
            ' chosen ODBC name.
            If _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlodbc") Is Nothing _
                   OrElse _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlodbc") = "" Then
                _SqlOdbc = _AdxName
            Else
                _SqlOdbc = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlodbc")
            End If
            _DbLink = _SqlOdbc

            _SqlDirDat = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqldirdat")
        End If

        ' A forced link changes _DbLink only when the dblink node exists and is not blank after
        ' trimming; whitespace-only text keeps the value derived above. The untrimmed text is what
        ' gets stored.
        If _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink") IsNot Nothing Then
            force_blink = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink").InnerText
            If UCase(force_blink) = "ON" OrElse UCase(force_blink) = "TRUE" Then
                If _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dblink") IsNot Nothing Then
                    If _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dblink").InnerText.Trim = "" Then
                    Else
                        _DbLink = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dblink").InnerText
                    End If
                End If
            End If
        End If

        ' The FULL port also overwrites the runtime.adxd.adxport node, so the install list and the
        ' solution written later carry it; that node must exist or this line throws.
        If UCase(_AdxType) = "FULL" Then
            _AdxPort = _adxSolution.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport")

            _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxport").InnerText = _AdxPort
        End If

        Return "OK"
    End Function


    ' mise à jour du fichier solution
    Public Function MajSolutionXML() As String

        Dim strResp As String
        Dim ComponentList As CAdxComponentList

        ' On drop the components are copied into a separate list first, so removing from
        ' _adxSolution.Components does not alter the collection being enumerated. Matching here
        ' also requires the server name, and every match is removed.
        If _bDrop Then
            '
            'Delete the component from solution component list
            '
            ComponentList = New CAdxComponentList(cfg)
            For Each c As IAdxComponent In _adxSolution.Components
                ComponentList.Add(c)
            Next

            For Each c As IAdxComponent In ComponentList

                If (c.Name = _xmlComposantRuntime.DocumentElement.Attributes("name").InnerText) _
                    AndAlso (c.Type = _xmlComposantRuntime.DocumentElement.Attributes("type").InnerText) _
                    AndAlso (c.Family() = _xmlComposantRuntime.DocumentElement.Attributes("family").InnerText) _
                    AndAlso (c.ServerName = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.servername").InnerText) _
                Then
                    _adxSolution.Components.Remove(c)
                End If
            Next

            Tra.info("Deletion of runtime component in solution.xml ok. (LibAdmAdonix.MajSolutionXml)")
        Else
            '
            'Update the component list
            '
            For Each c As IAdxComponent In _adxSolution.Components

                If (c.Name = _xmlComposantRuntime.DocumentElement.Attributes("name").InnerText) _
                    AndAlso (c.Type = _xmlComposantRuntime.DocumentElement.Attributes("type").InnerText) _
                    AndAlso (c.Family() = _xmlComposantRuntime.DocumentElement.Attributes("family").InnerText) _
                    AndAlso (c.ServerName = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.servername").InnerText) _
                Then
                    ' Each match is updated in place from the runtime document, including any
                    ' status or port changed earlier in the shared document.
                    c.fromXml(_xmlComposantRuntime)
                End If
            Next

            Tra.info("Update of runtime component in solution.xml ok. (LibAdmAdonix.MajSolutionXml)")

        End If

        ' The solution is saved whether or not a component matched; a failure response is logged
        ' and returned unchanged.
        strResp = _Ctrl.SaveSolutionXmlAndJson(_adxSolution, cfg)
        If strResp <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while sending solution.xml : " + strResp + ". (LibAdmAdonix.MajSolutionXml)")
            Return strResp
        End If

        Tra.info("File solution.xml sent on " + _FldServer + ". (LibAdmAdonix.MajSolutionXml)")

        Return "OK"

    End Function

    Public Function ConfigureRuntime() As String
        Dim i As Integer

        Dim lstActions As New ArrayList

        ' Platform matching is case-insensitive. Example: WIN64, Oracle, distant database, type
        ' MAIN, no drop gives 10 steps: the 5 common ones, adcrapora.bat, tnsnames.ora, serial
        ' file, registry and service creation.
        Select Case UCase(_AdxPlatform)
            Case "WIN32", "WIN64"

                If Not _bDrop Then
                    lstActions.Add("Service stop")
                    lstActions.Add("Service cleaning")
                    lstActions.Add("Services file update")
                    lstActions.Add("Generation of file env.bat")
                    lstActions.Add("Generation of file adxvolumes")

                    ' On Windows only Oracle adds tnsnames.ora, and only for a distant database;
                    ' SQL Server instead adds its batch file here and the ODBC step after the
                    ' registry update.
                    If UCase(_DbType) = "ORACLE" Then
                        lstActions.Add("Generation of file adcrapora.bat")

                        If _bNTiers Then
                            lstActions.Add("Generation of file tnsnames.ora")
                        End If
                    ElseIf UCase(_DbType) = "SQLSERVER" Then
                        lstActions.Add("Generation of file adcrapss7.bat")
                    End If

                    Select Case UCase(_AdxType)
                        Case "MAIN", "TEST"
                            lstActions.Add("Serial file configuration")
                    End Select

                    lstActions.Add("Registry update")

                    If UCase(_DbType) = "SQLSERVER" Then
                        lstActions.Add("Sql Server ODBC data source configuration")
                    End If

                    lstActions.Add("Service creation")
                Else
                    lstActions.Add("Service stop")
                    lstActions.Add("Service deletion")
                    lstActions.Add("Registry cleaning")
                    lstActions.Add("Files deletion")
                End If
            Case "UNIX"
                If Not _bDrop Then
                    lstActions.Add("Listener adxd stop")
                    lstActions.Add("Services file update")
                    lstActions.Add("Generation of file .profile")
                    lstActions.Add("Generation of file adxvolumes")
                    ' On UNIX tnsnames.ora depends only on the distant flag, and oracle_params is
                    ' added whatever the database type.
                    If _bNTiers Then
                        lstActions.Add("Generation of file tnsnames.ora")
                    End If
                    lstActions.Add("Generation of file oracle_params")

                    Select Case UCase(_AdxType)
                        Case "MAIN", "TEST"
                            lstActions.Add("Serial file configuration")
                    End Select
                    lstActions.Add("Listener adxd start")
                Else
                    lstActions.Add("Listener adxd stop")
                    lstActions.Add("Files deletion")
                End If
        End Select

        ' Two separate arrays are created from the same list, so setting states below does not
        ' change the labels.
        Me._lstStepText = CType(lstActions.ToArray(GetType(String)), String())
        Me._lstStepState = CType(lstActions.ToArray(GetType(String)), String())

        ' Every step starts as "wait".
        For i = 0 To lstActions.Count - 1
            Me._lstStepState(i) = "wait"
        Next

        ' The progress document is published with all steps waiting before ThreadScripts is
        ' called, so listeners see the full step list first.
        createProgressFile()

        ThreadScripts()
        Return "OK"
    End Function
End Class
