' Holds the state of one application setup job for a solution: many settings exposed as
' properties, admin clients and component XML documents set by the caller, and a progress document
' that lists the steps. ReadSolutionXml and ReadAdxInstallsXml copy values from the solution
' object and from the application and runtime component documents into the fields.
' MajAdxInstallsXml and GenSolutionXml push the edited application document back into the install
' list and into the solution, and DelSolutionXml removes a solution. ConfigureApplication turns
' the boolean flags into an ordered step list, publishes it through createProgressFile and
' ProgressChanged, then calls ThreadScripts. The public AdxAdmin fields, _adxSolution and both
' component documents must be set before these methods run, because they are used without null
' checks.
Option Explicit On
Option Strict Off

Imports System.Text
Imports System.IO
Imports System.Net.Sockets
Imports System.ComponentModel

Imports System.Xml

Imports System.Collections
Imports Microsoft.VisualBasic

Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.Resources.Configuration

Partial Public Class ServeurAppli

#Region "***** Manage progress files *****"


#Region "***** Event which returns progress in XmlDocument *****"

    '!! Evènement destiné à retourner la progression
    '-----------------------------------------------
    Private _xmlprogress As System.Xml.XmlDocument
    ''' <summary>
    ''' Raised with empty arguments only after _xmlprogress has been replaced, so handlers read the
    ''' current steps through Xmlprogress rather than from the event.
    ''' </summary>
    Public Event ProgressChanged As EventHandler

    Public ReadOnly Property Xmlprogress() As System.Xml.XmlDocument
        Get
            Return _xmlprogress
        End Get
    End Property

    Private _nCurrStep As Integer = 0
    '-------------------------------------------------------------------------------
    ' Construit le document XML de progression à partir des étapes
    '-------------------------------------------------------------------------------
    Public Sub createProgressFile()

        ' Builds the whole progress XML as text and parses it in one go, then swaps it in and
        ' notifies listeners; nothing is written to disk here.
        Dim xmlDoc As System.Xml.XmlDocument
        Dim strXML As New StringBuilder
        ' For two steps the result is
        ' <progress><header><endtime/></header><step><task>A</task><status>wait</status></step><step>…</step></progress>;
        ' with zero steps only the header remains.
        strXML.Append("<progress><header><endtime/></header>")
        ' The loop runs over the state array but also indexes the text array with the same i, so
        ' both arrays must have the same length. ConfigureApplication fills both from one task
        ' list; if either is Nothing the call throws before any event.
        For i As Integer = 0 To _lstStepState.Length - 1
            strXML.Append("<step>")
            ' Task and status strings go in verbatim, without XML escaping, so a value containing
            ' '<' or '&' makes LoadXml throw and leaves the previous progress document and no
            ' event.
            strXML.Append("<task>").Append(_lstStepText(i)).Append("</task>")
            strXML.Append("<status>").Append(_lstStepState(i)).Append("</status>")
            strXML.Append("</step>")
        Next
        strXML.Append("</progress>")
        xmlDoc = New System.Xml.XmlDocument
        xmlDoc.LoadXml(strXML.ToString)
        _xmlprogress = xmlDoc
        RaiseEvent ProgressChanged(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Parallel arrays: entry i of _lstStepState is the status of the step described by
    ''' _lstStepText(i), set to "wait" when the list is built.
    ''' </summary>
    Private _lstStepState As String()
    Private _lstStepText As String()

#End Region


#End Region


    Private _SolutionName As String
    Private _SolutionLabel As String
    Private _SolutionComment As String
    Private _Version As String
    Private _Produit As String
    ''' <summary>
    ''' Never set through a property of its own; only the Produit setter derives it from the product
    ''' code.
    ''' </summary>
    Private _MainFldName As String
    Private _Status As String
    Private _bScripts As Boolean
    Private _bNTiers As Boolean
    Private _bUpdate As Boolean
    Private _bValfil As Boolean
    Private _bDrop As Boolean
    Private _bImportFld As Boolean
    Private _bImpV130 As Boolean
    ''' <summary>
    ''' Both values are kept as strings and are only stored and returned here.
    ''' </summary>
    Private _ImpOraSizDat, _ImpOraSizIdx As String
    Private _bConfigHttp As Boolean

    Private _ProgressFile As String

    '------------ Caractéristiques Du Runtime principal
    Private _AdxName As String
    Private _AdxType As String
    Private _AdxDir As String
    Private _AdxPort As String
    Private _AdxStatus As String
    Private _AdxFicParams As String
    Private _bAdxMain As Boolean            'Variable à True si c'est le runtime principal
    '------------ Caractéristiques Du database
    Private _DbType As String
    ''' <summary>
    ''' Exposed through DbManualConf; no method shown reads it.
    ''' </summary>
    Private _DbManualConf As Boolean
    Private _DbName As String
    Private _DbVer As String
    Private _DbDir As String
    Private _DbServer As String
    Private _DbPlatform As String
    ''' <summary>
    ''' Server handles for the database and application folder; stored and returned unchanged.
    ''' </summary>
    Private _DbReqSrv As Serveur
    Private _DbHome As String
    Private _DbStatus As String

    Private _OraSid As String
    Private _OraDirDat As String
    Private _OraPort As String

    Private _SqlInstance As String
    Private _SqlBase As String
    Private _SqlOdbc As String
    ''' <summary>
    ''' Filled by ReadAdxInstallsXml with the decrypted internal password for both Oracle and SQL
    ''' Server, despite the Sql prefix.
    ''' </summary>
    Private _SqlInternalPwd As String
    '------------ Caractéristiques Du dossier principal
    Private _FldName As String
    Private _FldDirMain As String
    Private _FldServer As String
    Private _FldPlatform As String
    Private _FldNameMain As String
    Private _FldLegislation As String
    Private _FldDir As String
    Private _FldReqSrv As Serveur
    Private _FldImport As String
    Private _FldImpData As String
    Private _FldType As String
    '------------ Caractéristiques du Runtime pour la conversion ou l'import
    Private _LornetroUser As String
    Private _LornetroPasswd As String
    Private _DosRef As String
    Private _DosCop As String
    Private _DoView As Boolean = False
    Private _NoSuperv As Boolean = False
    Private _Histo As Boolean = False
    Private _NoSVGData As Boolean = False
    Private _UseDBImp As Boolean = False
    Private _DosHis As String
    Private _DosDOS As String

    ''' <summary>
    ''' Set and read only through LstHistoViews; the list is shared by reference with the caller.
    ''' </summary>
    Private _lstHistoViews As ArrayList

    Private _ModeTest As Boolean = False
    Private _SvgDel As Boolean = False
    Private _HttpPort As String
    Private _HttpPortPublic As String
    Private _HttpHostPublic As String
    Private _HttpUncPath As String
    Private _HttpAlias As String
    Private _ApacheDir As String
    ''' <summary>
    ''' Line-ending shorthands for string building; Lf alone is also available for Unix-style text.
    ''' </summary>
    Private Const CrLf As String = ControlChars.CrLf
    Private Const Lf As String = ControlChars.Lf
    Private Const AdxMainFil As String = "_adxmainfil"

    Private _SqlOtherFileGroup As String

    '------------ Variables propres aux configurations de L'URL
    Public _adxAdmSolution As AdxAdmin
    Public _adxAdmAdxInstall As AdxAdmin
    Public _adxAdmAdxDatabase As AdxAdmin
    Public _adxAdmAdxRuntime As AdxAdmin

    ''' <summary>
    ''' Component documents whose root element carries name, type and family attributes that
    ''' identify the component. The application document is read by ReadAdxInstallsXml, then edited
    ''' and pushed back by MajAdxInstallsXml and GenSolutionXml.
    ''' </summary>
    Public _xmlComposantApplication As XmlDocument
    Public _xmlComposantRuntime As XmlDocument

    ' IAdxInstall
    Private InstCom As CAdxInstall
    Private LstSolCom As CAdxSolutionList
    ''' <summary>
    ''' Solution object read for label, component names and the database component, and saved back
    ''' by GenSolutionXml; it must be set before the Read, Gen and Del methods run.
    ''' </summary>
    Public _adxSolution As IAdxSolution

    ''' <summary>
    ''' Latin-1 encoding resolved once when the object is created, for use when converting text to
    ''' bytes.
    ''' </summary>
    Private Codage_8859_1 As System.Text.Encoding = Encoding.GetEncoding("iso-8859-1")

    ''' <summary>
    ''' Configuration passed unchanged to _Ctrl.SaveSolutionXmlAndJson when the solution is saved.
    ''' </summary>
    Public cfg As BeldeLix.Console.Resources.Configuration.Config
    Public _Ctrl As BeldeLix.Console.ModulesCommons.ModuleCtrl

    '-> Permet la construction de la commande valf 
    Dim valfilCmd As String = "valfil "

    '-> Permet de gérer si il y a un imp130 ou non à faire
    Public bNewValfilMethod As Boolean = True

    ''' <summary>
    ''' Trace sink used by every method for error and info messages; the methods trace failures and
    ''' return a code instead of throwing.
    ''' </summary>
    Public Tra As MonitoredMemoryTrace

#Region "Propriétés"
    Public Property LstHistoViews() As ArrayList
        Get
            Return _lstHistoViews
        End Get
        Set(ByVal value As ArrayList)
            _lstHistoViews = value
        End Set
    End Property

    Public Property ModeTest() As Boolean
        Get
            Return _ModeTest
        End Get
        Set(ByVal value As Boolean)
            _ModeTest = value
        End Set
    End Property

    Public Property SvgDel() As Boolean
        Get
            Return _SvgDel
        End Get
        Set(ByVal value As Boolean)
            _SvgDel = value
        End Set
    End Property

    Public Property DoView() As Boolean
        Get
            Return _DoView
        End Get
        Set(ByVal value As Boolean)
            _DoView = value
        End Set
    End Property

    Public Property Histo() As Boolean
        Get
            Return _Histo
        End Get
        Set(ByVal value As Boolean)
            _Histo = value
        End Set
    End Property

    Public Property NoSuperv() As Boolean
        Get
            Return _NoSuperv
        End Get
        Set(ByVal value As Boolean)
            _NoSuperv = value
        End Set
    End Property

    Public Property NoSVGData() As Boolean
        Get
            Return _NoSVGData
        End Get
        Set(ByVal value As Boolean)
            _NoSVGData = value
        End Set
    End Property

    Public Property UseDBImp() As Boolean
        Get
            Return _UseDBImp
        End Get
        Set(ByVal value As Boolean)
            _UseDBImp = value
        End Set
    End Property

    Public Property DosHis() As String
        Get
            Return _DosHis
        End Get
        Set(ByVal value As String)
            _DosHis = value
        End Set
    End Property

    Public Property DosDos() As String
        Get
            Return _DosDOS
        End Get
        Set(ByVal value As String)
            _DosDOS = value
        End Set
    End Property

    Public Property LornetroUser() As String
        Get
            Return _LornetroUser
        End Get
        Set(ByVal value As String)
            _LornetroUser = value
        End Set
    End Property

    Public Property LornetroPasswd() As String
        Get
            Return _LornetroPasswd
        End Get
        Set(ByVal value As String)
            _LornetroPasswd = value
        End Set
    End Property

    Public Property DosRef() As String
        Get
            Return _DosRef
        End Get
        Set(ByVal value As String)
            _DosRef = value
        End Set
    End Property

    Public Property DosCop() As String
        Get
            Return _DosCop
        End Get
        Set(ByVal value As String)
            _DosCop = value
        End Set
    End Property

    Public Property DbManualConf() As Boolean
        Get
            Return _DbManualConf
        End Get
        Set(ByVal value As Boolean)
            _DbManualConf = value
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

    Public Property DbVer() As String
        Get
            Return _DbVer
        End Get
        Set(ByVal value As String)
            _DbVer = value
        End Set
    End Property

    Public Property FldDirMain() As String
        Get
            Return _FldDirMain
        End Get
        Set(ByVal value As String)
            _FldDirMain = value
        End Set
    End Property

    Public Property AdxPort() As String
        Get
            Return _AdxPort
        End Get
        Set(ByVal value As String)
            _AdxPort = value
        End Set
    End Property

    Public Property bAdxMain() As Boolean
        Get
            Return _bAdxMain
        End Get
        Set(ByVal value As Boolean)
            _bAdxMain = value
        End Set
    End Property

    Public Property bValfil() As Boolean
        Get
            Return _bValfil
        End Get
        Set(ByVal value As Boolean)
            _bValfil = value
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

    Public Property SqlInstance() As String
        Get
            Return _SqlInstance
        End Get
        Set(ByVal value As String)
            _SqlInstance = value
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

    Public Property FldPlatform() As String
        Get
            Return _FldPlatform
        End Get
        Set(ByVal value As String)
            _FldPlatform = value
        End Set
    End Property

    Public Property FldLegislation() As String
        Get
            Return _FldLegislation
        End Get
        Set(ByVal value As String)
            _FldLegislation = value
        End Set
    End Property

    Public Property FldImport() As String
        Get
            Return _FldImport
        End Get
        Set(ByVal value As String)
            _FldImport = value
        End Set
    End Property

    Public Property FldImpData() As String
        Get
            Return _FldImpData
        End Get
        Set(ByVal value As String)
            _FldImpData = value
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

    Public Property FldDir() As String
        Get
            Return _FldDir
        End Get
        Set(ByVal value As String)
            _FldDir = value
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

    Public Property SolutionLabel() As String
        Get
            Return _SolutionLabel
        End Get
        Set(ByVal value As String)
            _SolutionLabel = value
        End Set
    End Property

    Public Property SolutionComment() As String
        Get
            Return _SolutionComment
        End Get
        Set(ByVal value As String)
            _SolutionComment = value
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

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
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

    Public Property bImportFld() As Boolean
        Get
            Return _bImportFld
        End Get
        Set(ByVal value As Boolean)
            _bImportFld = value
        End Set
    End Property

    Public Property bImpV130() As Boolean
        Get
            Return _bImpV130
        End Get
        Set(ByVal value As Boolean)
            _bImpV130 = value
        End Set
    End Property

    Public Property bConfigHttp() As Boolean
        Get
            Return _bConfigHttp
        End Get
        Set(ByVal value As Boolean)
            _bConfigHttp = value
        End Set
    End Property

    Public Property bScripts() As Boolean
        Get
            Return _bScripts
        End Get
        Set(ByVal value As Boolean)
            _bScripts = value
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

    Public Property DbHome() As String
        Get
            Return _DbHome
        End Get
        Set(ByVal value As String)
            _DbHome = value
        End Set
    End Property

    Public Property Produit() As String
        Get
            Return _Produit
        End Get
        Set(ByVal value As String)
            _Produit = value
            ' Case-insensitive mapping from product code to main folder name, computed on every
            ' assignment. For example "geo" gives "GX", "adx" gives "X3", and an unlisted "abc"
            ' gives "ABC".
            Select Case UCase(Produit)
                Case "X3", "ADX"
                    _MainFldName = "X3"
                Case "ABE"
                    _MainFldName = "ABELX3"
                Case "INN"
                    _MainFldName = "PAIE"
                Case "GEO"
                    _MainFldName = "GX"
                Case Else
                    _MainFldName = UCase(Produit)
            End Select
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

    Public Property OraPort() As String
        Get
            Return _OraPort
        End Get
        Set(ByVal value As String)
            _OraPort = value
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

    Public Property SqlBase() As String
        Get
            Return _SqlBase
        End Get
        Set(ByVal value As String)
            _SqlBase = value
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

    Public Property DbName() As String
        Get
            Return _DbName
        End Get
        Set(ByVal value As String)
            _DbName = value
        End Set
    End Property

    Public Property FldName() As String
        Get
            Return _FldName
        End Get
        Set(ByVal value As String)
            _FldName = value
        End Set
    End Property

    Public Property FldType() As String
        Get
            Return _FldType
        End Get
        Set(ByVal value As String)
            _FldType = value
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

    Public Property AdxName() As String
        Get
            Return _AdxName
        End Get
        Set(ByVal value As String)
            _AdxName = value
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

    Public Property AdxStatus() As String
        Get
            Return _AdxStatus
        End Get
        Set(ByVal value As String)
            _AdxStatus = value
        End Set
    End Property

    Public Property DbStatus() As String
        Get
            Return _DbStatus
        End Get
        Set(ByVal value As String)
            _DbStatus = value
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

    Public Property DbReqSrv() As Serveur
        Get
            Return _DbReqSrv
        End Get
        Set(ByVal value As Serveur)
            _DbReqSrv = value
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

    Public Property OraDirDat() As String
        Get
            Return _OraDirDat
        End Get
        Set(ByVal value As String)
            _OraDirDat = value
        End Set
    End Property

    Public Property AdxFicParams() As String
        Get
            Return _AdxFicParams
        End Get
        Set(ByVal value As String)
            _AdxFicParams = value
        End Set
    End Property

    Public Property HttpPort() As String
        Get
            Return _HttpPort
        End Get
        Set(ByVal value As String)
            _HttpPort = value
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

    Public Property HttpHostPublic() As String
        Get
            Return _HttpHostPublic
        End Get
        Set(ByVal value As String)
            _HttpHostPublic = value
        End Set
    End Property

    Public Property HttpUncPath() As String
        Get
            Return _HttpUncPath
        End Get
        Set(ByVal value As String)
            _HttpUncPath = value
        End Set
    End Property

    Public Property HttpAlias() As String
        Get
            Return _HttpAlias
        End Get
        Set(ByVal value As String)
            _HttpAlias = value
        End Set
    End Property

    Public Property ApacheDir() As String
        Get
            Return _ApacheDir
        End Get
        Set(ByVal value As String)
            _ApacheDir = value
        End Set
    End Property

    Public Property ImpOraSizDat() As String
        Get
            Return _ImpOraSizDat
        End Get
        Set(ByVal value As String)
            _ImpOraSizDat = value
        End Set
    End Property

    Public Property ImpOraSizIdx() As String
        Get
            Return _ImpOraSizIdx
        End Get
        Set(ByVal value As String)
            _ImpOraSizIdx = value
        End Set
    End Property

    Public Property SqlOtherFileGroup() As String
        Get
            Return _SqlOtherFileGroup
        End Get
        Set(ByVal value As String)
            _SqlOtherFileGroup = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Only stores the trace, controller and configuration; no other field is initialised. Tr is
    ''' declared as ITrace but stored in a MonitoredMemoryTrace field, so with strict typing off a
    ''' different ITrace implementation fails at run time.
    ''' </summary>
    Public Sub New(ByRef Tr As ITrace, ByVal pCtrl As BeldeLix.Console.ModulesCommons.ModuleCtrl, ByRef pCfg As BeldeLix.Console.Resources.Configuration.Config)
        Tra = Tr
        _Ctrl = pCtrl
        cfg = pCfg
    End Sub

#Region "Manage InstallXml"
    Public Function ReadAdxInstallsXml(ByVal RqServer As Serveur, ByVal Name As String, ByVal family As String, _
                        ByVal type As String) As String
        ' Family is compared case-insensitively. Each branch fills a different group of fields, so
        ' callers run it once per family they need.
        Select Case UCase(family)
            Case "APPLICATION"
                ' Each SelectSingleNode result is dereferenced directly, so a missing node raises
                ' NullReferenceException instead of returning an error string.
                _Status = _xmlComposantApplication.SelectSingleNode("/module/component.application.installstatus").InnerText
                _Version = _xmlComposantApplication.SelectSingleNode("/module/component.application.version").InnerText
                ' Assigned through the property rather than the field, so _MainFldName is
                ' recomputed from the document's type attribute.
                Produit = _xmlComposantApplication.DocumentElement.Attributes("type").InnerText
                _FldDir = _xmlComposantApplication.SelectSingleNode("/module/component.application.path").InnerText

                _FldDirMain = _xmlComposantApplication.SelectSingleNode("/module/application.folders.flddirmain").InnerText

                _FldLegislation = _xmlComposantApplication.SelectSingleNode("/module/application.folders.fldlegislation").InnerText

                Dim Sep As String
                'passage en unix
                If (CType(_adxAdmSolution.AdxSadfsqCli, AdxServeur).PlateForm = ConfigCST.CST_UNIX) Then
                    Sep = "/"
                    'passage en win
                Else
                    Sep = "\"
                End If

                ' The last path segment becomes the main folder name. For "C:\data\x3v"
                ' LastIndexOf gives 7 and Len is 11, so Right takes 11-7-1=3 characters, giving
                ' "X3V". With no separator, LastIndexOf is -1 and the whole path is kept.
                Dim nLen As Object = _FldDirMain.LastIndexOf(Sep)
                _FldNameMain = UCase(Right(_FldDirMain, Len(_FldDirMain) - nLen - 1))


            Case "DATABASE"
                ' Database values come from the solution's database component dictionary, not from
                ' the component XML documents.
                _DbStatus = _adxSolution.ComponentDatabase.dictionnaryGet("component.database.installstatus")
                _DbType = _adxSolution.ComponentDatabase.Type
                ' In n-tier mode DbHome is not taken from the database component, which leaves it
                ' empty for the RUNTIME branch to fill.
                If Not (_bNTiers) Then
                    _DbHome = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbhome")
                End If
                If UCase(_DbType) = "ORACLE" Then
                    _OraSid = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.orasid")
                    _OraDirDat = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.oradirdat")
                    _OraPort = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.oraport")
                    ' The stored password is decrypted through AdxServeur.decryptPasswd before
                    ' being kept, and both engines share _SqlInternalPwd.
                    _SqlInternalPwd = AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.orainternalpwd"))
                ElseIf UCase(_DbType) = "SQLSERVER" Then
                    _SqlBase = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlbase")
                    _SqlInstance = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance")
                    _SqlInternalPwd = AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd"))
                End If
            Case "RUNTIME"

                ' Runtime values come from _xmlComposantRuntime, which must already be loaded.
                _AdxStatus = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.installstatus").InnerText
                _AdxDir = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.path").InnerText

                ' Depends on call order: DbHome is filled from the runtime only in n-tier mode and
                ' only if still empty, so a DATABASE call made first in non-n-tier mode keeps its
                ' own value.
                If (_bNTiers) And (_DbHome = "") Then
                    _DbHome = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome ").InnerText
                End If

        End Select

        ' Returns "OK" for every family, including an unrecognised one, which leaves every field
        ' unchanged.
        Return "OK"

    End Function

    Public Function MajAdxInstallsXml(ByVal RqServer As Serveur, ByVal Name As String, ByVal family As String, _
                                      ByVal type As String) As String
        ' algo en gros :
        ' 1 - lire adxinstalls.xml
        ' 2 - lire les components
        ' 3 - Retrouver le caractèristique du runtime (par son xmlcomponent)
        ' 4 - retrouver le component de l'objet à modifier
        ' 5 - modifier l'objet component.
        ' 6 - modifier les caractèristiques du component qui se trouve dans l'objet
        ' 7 - renvoyer cet objet à modifier sur le serveur adxinstall.xml
        Dim Retour As String

        ' 1 et 2
        Dim objCAdxinstall As CAdxInstall
        ' Fetches the current install list from the server into objCAdxinstall; any response other
        ' than CST_RESPONSE_OK is traced and returned as is.
        Retour = _adxAdmAdxInstall.getAdxInstall(objCAdxinstall)

        If Retour <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when adding module : " + Retour + ". (LibAdmLornetro.MajAdxInstallsXML)")
            Return Retour
        End If
        '3 Retrouvé le CAdxInstall du runtime en question
        Dim aComponent As IAdxComponent
        ' The target component is the first whose name, type and family all match the root
        ' attributes of the application document; later duplicates are ignored.
        For Each cComponent As IAdxComponent In objCAdxinstall.Components
            If (cComponent.Name = _xmlComposantApplication.DocumentElement.Attributes("name").InnerText) AndAlso _
               (cComponent.Type = _xmlComposantApplication.DocumentElement.Attributes("type").InnerText) AndAlso _
               (cComponent.Family = _xmlComposantApplication.DocumentElement.Attributes("family").InnerText) Then
                aComponent = cComponent
                Exit For
            End If
        Next
        ' No match means the install list is left untouched and "KO" is returned, unlike the
        ' server failures, which return the server's code.
        If aComponent Is Nothing Then
            Tra.error("Error : Component not Found . (LibAdmLornetro.MajAdxInstallsXML)")
            Return "KO"
        End If
        ' Drop mode marks the application "idle" and any other mode marks it "active". The change
        ' is written into the shared document, so later readers see it too.
        If _bDrop Then
            _xmlComposantApplication.SelectSingleNode("/module/component.application.installstatus").InnerText = "idle"
        Else
            _xmlComposantApplication.SelectSingleNode("/module/component.application.installstatus").InnerText = "active"
        End If
        ' fromXml updates the component inside objCAdxinstall, so sending that whole object back
        ' carries the change with every other component as read.
        aComponent.fromXml(_xmlComposantApplication)
        Retour = _adxAdmAdxInstall.setAdxInstall(objCAdxinstall)

        If Retour <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when sending file adxinstalls.xml : " + Retour + ". (LibAdmLornetro.MajAdxInstallsXML)")
            Return Retour
        End If

        ' "OK" only after both the read and the write of the install list succeeded.
        Return "OK"

    End Function

#End Region

#Region "Lecture du XML solution transmis sur le serveur"
    '-------------------------------------------------------------------------------------
    '-- Gestion du fichier solution : Lecture et mise à jour en classe ADM_PRODUIT
    '-------------------------------------------------------------------------------------
    Public Function ReadSolutionXml() As String

        ' Label and comment are copied in every mode; the remaining reads depend on the flags.
        _SolutionLabel = _adxSolution.Label
        _SolutionComment = _adxSolution.Comment

        ' In script mode nothing else is read, so the runtime, folder and database names keep
        ' their earlier values.
        If _bScripts Then

        Else
            _AdxName = _adxSolution.ComponentRuntimeMain.Name
            _FldName = _adxSolution.ComponentApplication.Name

            'sauf en suppression, on mets à jour la structure
            If Not (_bDrop) Then

                ' Database name, DbHome and port are refreshed only for a folder import outside
                ' drop mode.
                If _bImportFld Then

                    _DbName = _adxSolution.ComponentDatabase.Name

                    ' Falls back to the runtime's ODBC dbhome only when no earlier read filled
                    ' DbHome.
                    If _DbHome = "" Then
                        _DbHome = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText
                    End If

                    ' The runtime's adxd port overwrites any AdxPort set earlier through the
                    ' property.
                    _AdxPort = _xmlComposantRuntime.SelectSingleNode("/module/runtime.adxd.adxport").InnerText

                End If

            End If

        End If

        Return "OK"

    End Function
#End Region

#Region "Création du contenu XML du fichier solution"
    ' //////////////////////////////////////////////////////////////////////////////
    ' Fonction de préparation du XML solution
    ' '> ajout des variables pour parcourir les composants
    ' /////////////////////////////////////////////////////////////////////////////

    Public Function GenSolutionXml() As String
        ' Builds the solution file from _adxSolution after syncing it with the application
        ' document.
        Dim SolutionInfo As String
        Dim Sep As String

        If _adxAdmSolution.PlateForm = ConfigCST.CST_UNIX Then
            Sep = "/"
        Else
            Sep = "\"
        End If

        ' Every component matching the application document's name, type and family gets fromXml;
        ' the loop does not stop at the first match.
        For Each myComposant As IAdxComponent In _adxSolution.Components
            'Assignation....
            If (myComposant.Name = _xmlComposantApplication.DocumentElement.Attributes("name").InnerText) AndAlso _
               (myComposant.Type = _xmlComposantApplication.DocumentElement.Attributes("type").InnerText) AndAlso _
               (myComposant.Family = _xmlComposantApplication.DocumentElement.Attributes("family").InnerText) Then
                myComposant.fromXml(_xmlComposantApplication)
            End If
        Next

        ' Saving is delegated to the controller together with cfg; any result other than
        ' CST_RESPONSE_OK is traced and returned unchanged.
        SolutionInfo = _Ctrl.SaveSolutionXmlAndJson(_adxSolution, cfg)

        'Verif du retour
        If SolutionInfo <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while sending solution.xml : " + SolutionInfo + ". (LibAdmLornetro.MajSolutionXml)")
            Return SolutionInfo
        End If
        Tra.info("File solution.xml on application server updated with success. (LibAdmLornetro.GenSolutionXml)")

        Return "OK"

    End Function
#End Region

#Region "Suppression d' une solution"

    ' ################################
    ' suppression de la solution.xml
    ' ############################################
    Public Function DelSolutionXml() As String
        ' Deletes solution.xml on the server, then removes the solution name from the solution
        ' list and writes the list back.
        Dim bExist As Boolean = False
        Dim aAdxListSolution As CAdxSolutionList
        Dim Retour As String
        Dim xmlSolutionPath As String
        Dim Sep As String

        If CType(_adxAdmSolution.AdxSadfsqCli, AdxServeur).PlateForm = ConfigCST.CST_UNIX Then
            Sep = "/"
        Else
            Sep = "\"
        End If
        ' The file sits directly under the solution's config path, so "/opt/sol" on Unix gives
        ' "/opt/sol/solution.xml".
        xmlSolutionPath = _adxSolution.ConfigPath & Sep & "solution.xml"
        ' The file is deleted first, so a later failure on the list leaves a list entry whose
        ' solution.xml is already gone.
        Retour = _adxAdmSolution.AdxSadfsqCli.delFile(xmlSolutionPath)
        If Retour <> AdxServeur.CST_RESPONSE_OK Then

            Tra.error("Error when deleting solution. (LibAdmLornetro.DelSolutionXml)")

            ' Each of the three steps maps its failure to the same "ERR_DROP_SOLUTION" code; only
            ' the trace message tells which step failed.
            Return "ERR_DROP_SOLUTION"
        End If
        Tra.info("Solution deleted with success. (LibAdmLornetro.DelSolutionXml)")

        aAdxListSolution = Nothing
        Retour = _adxAdmSolution.getListSolution(aAdxListSolution)
        If Retour <> AdxServeur.CST_RESPONSE_OK Then

            Tra.error("Error when reading listsolution. (LibAdmLornetro.DelSolutionXml)")

            Return "ERR_DROP_SOLUTION"
        End If
        Tra.info("ListSolution retrieved with success. (LibAdmLornetro.DelSolutionXml)")

        ' The entry is removed by the solution's own name; the list is only saved back by the next
        ' call.
        aAdxListSolution.Remove(_adxSolution.Name)
        Retour = _adxAdmSolution.setListSolution(aAdxListSolution)

        If Retour <> AdxServeur.CST_RESPONSE_OK Then

            Tra.error("Error when updating listsolution. (LibAdmLornetro.DelSolutionXml)")

            Return "ERR_DROP_SOLUTION"
        End If
        Tra.info("ListSolution updated with success. (LibAdmLornetro.DelSolutionXml)")
        Return "OK"

    End Function
#End Region

#Region "Configuration des runtimes (appeler par ConfigureApplication)"
    '**************************************************************************************************************************
    ' Configure de L'URL
    '**************************************************************************************************************************
    Public Function ConfigureApplication() As String
        ' Turns the flags into an ordered list of step labels that becomes the progress document.
        ' For a non-BI Oracle install with main runtime, valfil and HTTP set and update off, the
        ' steps are runtime configuration, tablespace creation, data loading and web
        ' configuration.
        Dim TaskList As New ArrayList()

        ' Exact, case-sensitive comparison with the field, so "bi" goes to the general branch. For
        ' BI only the main runtime configuration and deletion steps can appear.
        If _Produit = "BI" Then
            ' Action BI
            If (_bAdxMain) And (Not _bDrop) Then
                TaskList.Add("Main runtime configuration")
            End If
            If _bDrop Then
                TaskList.Add("Main runtime deletion")
            End If
        Else
            If (_bAdxMain) And (Not _bDrop) Then
                TaskList.Add("Main runtime configuration")
            End If
            If (_bScripts) Then
                TaskList.Add("Application scripts generation")
                TaskList.Add("Application scripts transfert")
            End If
            If _bValfil Then
                ' Oracle gets a tablespace step and SQL Server an admin user step only for a fresh
                ' install (bUpdate off); data loading is listed for any database type once bValfil
                ' is set.
                If UCase(_DbType) = "ORACLE" And Not _bUpdate Then
                    TaskList.Add("Database tablespace creation")
                End If
                If UCase(_DbType) = "SQLSERVER" And Not _bUpdate Then
                    TaskList.Add("Database admin user creation")
                End If
                TaskList.Add("Data loading into database")
            End If

            If _bConfigHttp Then
                TaskList.Add("Web publication server configuration")
            End If

            ' Drop adds deletion and cleaning last. When bAdxMain is also set, the configuration
            ' step is skipped because it requires drop mode to be off.
            If (_bDrop) Then
                TaskList.Add("Main runtime deletion")
                TaskList.Add("Application files cleaning")
            End If
        End If

        ' ToArray is called twice so text and state are two separate arrays of equal length;
        ' sharing one array would let the "wait" overwrite below replace the step texts.
        Me._lstStepText = TaskList.ToArray(GetType(String))
        Me._lstStepState = TaskList.ToArray(GetType(String))

        ' Every step starts in "wait"; with no flags set the list is empty and the loop does not
        ' run.
        For adx As Integer = 0 To TaskList.Count - 1
            _lstStepState(adx) = "wait"
        Next

        'Update Progress file
        createProgressFile()

        ' Runs only after the initial progress document has been published with every step in
        ' "wait".
        ThreadScripts() ' execute les instructions par lot (API Lornetro)

        ' Returns "OK" whatever ThreadScripts does; any outcome must be read from the progress
        ' document.
        Return "OK"

    End Function
#End Region

End Class
