' Validates a folder's description and data files on a Unix server by building shell scripts and
' sending them through the AdxSadfsqCli client of _adxAdmSolution, which runs them, reports
' whether files exist and deletes files. CheckValfilUnix reads a base file name from a list file
' in the local temp Scripts directory. It then runs three script passes in order: a preparatory
' valfil -n/-d run followed by removal of leftover .srf and .fde files, a valfil -s run whose
' output and files are checked, and a valfil -d run checked the same way. Each failure is logged
' through Tra and returned as an "ERR_" code. The file also holds a lazily created ResourceManager
' module and a settings accessor.
Option Explicit On 

Imports System.IO

Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces

Partial Public Class ServeurAppli

#Region "Declaration des objets"

#End Region

    ''' <summary>
    ''' Returns "OK", "ERR_UNKNOWN_DATABASE_TYPE" when wFldName is the main folder and _DbType is
    ''' not ORACLE (compared upper-cased), or "ERR_VALFIL_TEST" when any script or file check fails.
    ''' Work happens in wDirDossier/FIL, with source files copied from wDirDossier/wRepFilplat. The
    ''' client timeout is shared state; after the long valfil -s run, every path puts it back to the
    ''' default.
    ''' </summary>
    Private Function CheckValfilUnix(ByVal wFldName As String, _
                                     ByVal wDirDossier As String, _
                                     ByVal wRepFilplat As String) As String
        ' cmdRes holds each script and, after runCmd, the text that came back from it, which the
        ' later checks test for emptiness.
        Dim cmdRes As String
        Dim cmdLog As String
        Dim cmdErr As String
        ' Holds the isFileExist response, compared with CST_RESPONSE_OK, not a file name.
        Dim fileNameSRF As String

        ' Starts from the default timeout so a long timeout left by earlier client use does not
        ' apply to the first pass.
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        ' For example, wFldName "ABC" gives "_lstfilabc.txt".
        Dim lstfil As String = "_lstfil" & LCase(wFldName) & ".txt"
        ' The Scripts directory is keyed by _FldServer, _FldName and _FldType, so it must already
        ' have been filled for this same server and folder.
        Dim tmpDir As String = BeldeLix.Console.Resources.RessourceHelper.getTempDirectory(cfg) & _
                                                      Config.PLATFORMSEP & "Components" & _
                                                      Config.PLATFORMSEP & _FldServer & "_" & _FldName & _
                                                      "_APPLICATION_" & _FldType & _
                                                      Config.PLATFORMSEP & "Scripts"
        ' The list file is read as ISO-8859-1 through the shared Codage_8859_1 encoding.
        Dim flux As StreamReader = New StreamReader(tmpDir & Config.PLATFORMSEP & lstfil, Codage_8859_1)
        Dim fileSRF As String = Nothing
        Try
            fileSRF = flux.ReadLine()
            ' Only the first line is used, and its last four characters are dropped: "ABC.srf"
            ' becomes "ABC". If the file is empty, ReadLine gives Nothing and Substring throws; a
            ' line shorter than four characters also throws. In both cases the Finally block still
            ' closes the reader.
            fileSRF = fileSRF.Substring(0, fileSRF.Length - 4)
        Finally
            flux.Close()
        End Try

        ' Each of the three scripts repeats these two lines before its valfil commands, which name
        ' files relative to FIL.
        cmdRes = ". " & _AdxDir & "/.profile" & ControlChars.Lf
        cmdRes = cmdRes & "cd " & wDirDossier & "/FIL" & ControlChars.Lf

        ' The main folder on Oracle takes its .srf from the .ora copy; any other folder takes it
        ' from the .sr_ copy.
        If wFldName = _FldNameMain Then
            If UCase(_DbType) = "ORACLE" Then
                cmdRes = cmdRes & "cp -f " & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".ora " & wDirDossier & "/FIL/" & fileSRF & ".srf" & ControlChars.Lf
            Else
                Tra.error("Unknown database type : " & _DbType & ". (LibAdmAdonix.CheckValfilUnix)")
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If
        Else
            cmdRes = cmdRes & "cp -f " & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".sr_ " & wDirDossier & "/FIL/" & fileSRF & ".srf" & ControlChars.Lf
        End If
        cmdRes = cmdRes & "valfil -n " & wFldName & " " & fileSRF & ControlChars.Lf
        cmdRes = cmdRes & "valfil -d " & wFldName & " " & fileSRF & ControlChars.Lf
        ' The result of this preparatory pass is not checked. Only the .srf and .fde files it may
        ' leave behind are dealt with next.
        cmdLog = _adxAdmSolution.AdxSadfsqCli.runCmd(cmdRes, cmdErr, cmdRes)
        ' Removing the .srf and .fde here means the existence checks after valfil -s only see
        ' files produced by that run.
        fileNameSRF = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "/FIL/" & fileSRF & ".srf")
        If fileNameSRF = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.AdxSadfsqCli.delFile(wDirDossier & "/FIL/" & fileSRF & ".srf")
        End If
        fileNameSRF = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "/FIL/" & fileSRF & ".fde")
        If fileNameSRF = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.AdxSadfsqCli.delFile(wDirDossier & "/FIL/" & fileSRF & ".fde")
        End If

        '-----------------------------------------------------------------------------------
        ' On lance Valfil -n ( Dump au format de la base de donnees)
        '-----------------------------------------------------------------------------------
        cmdRes = ". " & _AdxDir & "/.profile" & ControlChars.Lf
        cmdRes = cmdRes & "cd " & wDirDossier & "/FIL" & ControlChars.Lf

        If wFldName = _FldNameMain Then
            If UCase(_DbType) = "ORACLE" Then
                cmdRes = cmdRes & "cp -f " & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".ora " & wDirDossier & "/FIL/" & fileSRF & ".srf" & ControlChars.Lf
            Else
                Tra.error("Unknown database type : " & _DbType & ". (LibAdmAdonix.CheckValfilUnix)")
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If

            ' Both branches copy the .fde; they differ only in where the .srf comes from.
            cmdRes = cmdRes & "cp -f " & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".fde " & wDirDossier & "/FIL/" & fileSRF & ".fde" & ControlChars.Lf
        Else
            cmdRes = cmdRes & "cp -f " & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".fde " & wDirDossier & "/FIL/" & fileSRF & ".fde" & ControlChars.Lf
            cmdRes = cmdRes & "cp -f " & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".sr_ " & wDirDossier & "/FIL/" & fileSRF & ".srf" & ControlChars.Lf
        End If
        ' With NoSVGData, a shell comment line stands in for the .dat copy, so no data file is
        ' present for the valfil -s run.
        If NoSVGData Then
            cmdRes = cmdRes & "# NODATA" & ControlChars.Lf
        Else
            cmdRes = cmdRes & "cp -f " & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".dat " & wDirDossier & "/FIL/" & fileSRF & ".dat" & ControlChars.Lf
        End If

        ' A .srf.v130 marker next to the source files adds the -a option. Both branches write
        ' valfil's output to _valfiltest.tra in the flat-file directory.
        cmdRes = cmdRes & "if [ -e " & Chr(34) & wDirDossier & "/" & wRepFilplat & "/" & fileSRF & ".srf.v130" & Chr(34) & " ] ; then" & ControlChars.Lf
        cmdRes = cmdRes & "    " & valfilCmd & " -s -a " & wFldName & " " & fileSRF & " > " & wDirDossier & "/" & wRepFilplat & "/_valfiltest.tra" & ControlChars.Lf
        cmdRes = cmdRes & "else" & ControlChars.Lf
        cmdRes = cmdRes & "    " & valfilCmd & " -s " & wFldName & " " & fileSRF & " > " & wDirDossier & "/" & wRepFilplat & "/_valfiltest.tra" & ControlChars.Lf
        cmdRes = cmdRes & "fi" & ControlChars.Lf

        ' The valfil -s run gets the long timeout. The default timeout is restored once that
        ' run returns.
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        ' Because standard output is redirected to the trace file, any text returned in cmdRes
        ' counts as a failure, just like a response other than CST_RESPONSE_OK.
        cmdLog = _adxAdmSolution.AdxSadfsqCli.runCmd(cmdRes, cmdErr, cmdRes)
        If cmdLog <> AdxServeur.CST_RESPONSE_OK OrElse cmdRes <> "" Then
            Tra.error("Error while performing valfil test on " & fileSRF & " : " & cmdLog & ". (LibAdmAdonix.CheckValfilUnix) Executing vafil error !" & ControlChars.NewLine & cmdRes)
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Return "ERR_VALFIL_TEST"
        Else
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        End If

        ' CheckValFilTrace reads the trace file. A result starting with "ERR_" fails the test;
        ' anything else is accepted.
        cmdLog = CheckValFilTrace(wDirDossier & "/" & wRepFilplat & "/_valfiltest.tra")
        If cmdLog.StartsWith("ERR_") Then
            Tra.error("Error while checking valfil test on " & fileSRF & " : " & cmdLog & ". (LibAdmAdonix.CheckValfilUnix)")
            Return "ERR_VALFIL_TEST"
        Else
        End If

        ' After valfil -s, both .srf and .fde must exist in FIL, and .dat must be gone. When
        ' NoSVGData skipped the copy, the .dat check passes unless a file was already there.
        fileNameSRF = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "/FIL/" & fileSRF & ".srf")
        If fileNameSRF <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil test on " & fileSRF & " : " & fileNameSRF & ". (LibAdmAdonix.CheckValfilUnix) " & fileSRF & ".srf not Found !")
            Return "ERR_VALFIL_TEST"
        End If
        fileNameSRF = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "/FIL/" & fileSRF & ".fde")
        If fileNameSRF <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil test on " & fileSRF & " : " & fileNameSRF & ". (LibAdmAdonix.CheckValfilUnix) " & fileSRF & ".srf not Found !")
            Return "ERR_VALFIL_TEST"
        End If
        fileNameSRF = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "/FIL/" & fileSRF & ".dat")
        If fileNameSRF = AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil test on " & fileSRF & ". (LibAdmAdonix.CheckValfilUnix) " & fileSRF & ".dat still exist !")
            Return "ERR_VALFIL_TEST"
        Else
        End If

        '-----------------------------------------------------------------------------------
        ' On lance Valfil -d (Dump au format Adonix)
        '-----------------------------------------------------------------------------------
        cmdRes = ". " & _AdxDir & "/.profile" & ControlChars.Lf
        cmdRes = cmdRes & "cd " & wDirDossier & "/FIL" & ControlChars.Lf

        ' This run overwrites the same _valfiltest.tra, so the next trace check only sees valfil
        ' -d output.
        cmdRes = cmdRes & "valfil -d " & wFldName & " " & fileSRF & " > " & wDirDossier & "/" & wRepFilplat & "/_valfiltest.tra" & ControlChars.Lf
        cmdLog = _adxAdmSolution.AdxSadfsqCli.runCmd(cmdRes, cmdErr, cmdRes)
        If cmdLog <> AdxServeur.CST_RESPONSE_OK OrElse cmdRes <> "" Then
            Tra.error("Error while performing valfil -d test on " & fileSRF & " : " & cmdLog & ". (LibAdmAdonix.CheckValfilUnix)")
            Return "ERR_VALFIL_TEST"
        Else
        End If

        cmdLog = CheckValFilTrace(wDirDossier & "/" & wRepFilplat & "/_valfiltest.tra")
        If cmdLog.StartsWith("ERR_") Then
            Tra.error("Error while checking valfil test on " & fileSRF & " : " & cmdLog & ". (LibAdmAdonix.CheckValfilUnix)")
            Return "ERR_VALFIL_TEST"
        Else
        End If

        ' After valfil -d the checks are reversed: finding .srf or .fde still in FIL fails the
        ' test.
        fileNameSRF = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "/FIL/" & fileSRF & ".srf")
        If fileNameSRF = AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil -d test on " & fileSRF & ". (LibAdmAdonix.CheckValfilUnix) " & fileSRF & ".srf not Found !")
            Return "ERR_VALFIL_TEST"
        End If
        fileNameSRF = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "/FIL/" & fileSRF & ".fde")
        If fileNameSRF = AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil -d test on " & fileSRF & ". (LibAdmAdonix.CheckValfilUnix) " & fileSRF & ".fde not Found !")
            Return "ERR_VALFIL_TEST"
        End If

        ' Reached only when all three passes and every file check have succeeded.
        Return "OK"
    End Function
End Class

Namespace My.Resources

    ''' <summary>
    '''   Classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        ''' <summary>
        ''' Cached manager, built once on first access to ResourceManager.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''   Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' Building into a local first means the field is only ever assigned a fully
                ' constructed manager. Without a lock, simultaneous first calls may each build
                ' one, and the last assignment is kept.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CompatModule.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''   Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''   les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' Nothing until a value is set through this property.
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                ' Stores the culture for later resource lookups through this module.
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.CompatModule.ZALTALIA.My.MySettings
            Get
                ' Every call returns the same shared MySettings.Default instance, so changes made
                ' through it are seen by all callers.
                Return Global.CompatModule.ZALTALIA.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
