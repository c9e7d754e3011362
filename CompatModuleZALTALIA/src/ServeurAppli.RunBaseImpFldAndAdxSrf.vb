' Runs the server-side steps of a folder import through the remote command client
' `_adxAdmSolution.AdxSadfsqCli`: it creates the database user with a Windows or Unix script, then
' checks the schema, and it generates `.sr_` files from `.srf` files with `AdxSrf.exe`. Each step
' builds paths from the shared fields `_FldDir`, `_FldImport` and `_FldImpData`, and sends
' commands or file operations to the client. A step counts as successful when the client returns
' `AdxServeur.CST_RESPONSE_OK`. The methods return "OK" on success. Otherwise they return the
' client's failing response, the schema check's result, or a fixed error or warning code, so the
' caller can stop or go on.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO

Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces
#End Region

Partial Public Class ServeurAppli

    #Region "CONSTANTES"




#End Region

#Region "Parameters"

#End Region


#Region "create debugger"

    ''' <summary>
    ''' Runs `_adxcreateuser.bat` remotely, then verifies the schema. For example, with `_FldDir`
    ''' "D:\X", `_FldImport` "IMP" and `_FldImpData` "DATA", the command is
    ''' `D:\X\IMP\DATA\_adxcreateuser.bat &lt;password&gt; &gt; D:\X\IMP\DATA\_adxcreateuser.tra`.
    ''' The method returns "OK" or the first non-OK result.
    ''' </summary>
    Private Function RunBaseImpFldNT() As String

        Dim Script_cmd As String
        Dim Sortie As String
        Dim Erreur As String
        Dim result As String
        Dim DirScriptBat As String

        Dim p As String = "_adxcreateuser"

        DirScriptBat = _FldDir & "\" & _FldImport & "\" & _FldImpData

        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        Tra.info("Launching " + p + ".bat ... (LibAdmAdonix.RunBaseImpFldNT)")

        ' The `UCase` comparison makes the database type check case-insensitive. Oracle gets the
        ' decrypted system password from the database component's dictionary, and every other type
        ' gets `_SqlInternalPwd`.
        If UCase(_DbType) = "ORACLE" Then
            Script_cmd = DirScriptBat & "\" & p & ".bat " & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & " > " & DirScriptBat & "\" & p & ".tra"
        Else
            Script_cmd = DirScriptBat & "\" & p & ".bat " & _SqlInternalPwd & " > " & DirScriptBat & "\" & p & ".tra"
        End If

        result = _adxAdmSolution.AdxSadfsqCli.runCmd(Script_cmd, Sortie, Erreur)
        ' The run fails if the client result is not OK or if anything reached stderr. Stdout is
        ' redirected into the `.tra` file, so `Sortie` is not inspected.
        If Not result = AdxServeur.CST_RESPONSE_OK OrElse Not Erreur = "" Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while executing " & p & ".bat : " + result + ". (LibAdmAdonix.RunBaseImpFldNT)" & CrLf & Erreur)
            Return result
        End If
        Tra.info("Execution of " + p + ".bat done. (LibAdmAdonix.RunBaseImpFldNT)")
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        ' Verification du schema
        result = RunVerifSchemaBase(_FldImport)
        ' The schema check's result is compared to "OK" without regard to case. Any other value is
        ' passed back unchanged to the caller.
        If Not UCase(result) = "OK" Then
            Tra.error("Error while creating database schema. Please check file " & DirScriptBat & "\" & p & ".tra" & " on server. (LibAdmAdonix.RunBaseImpFldNT)")
            Return result
        End If

        Return "OK"
    End Function

    ''' <summary>
    ''' Unix counterpart of `RunBaseImpFldNT`: it uses "/" separators and a `.sh` script, and passes
    ''' the decrypted system password whatever `_DbType` is. Timeout handling and the return values
    ''' follow the same pattern.
    ''' </summary>
    Private Function RunBaseImpFldUnix() As String

        Dim Script_cmd As String
        Dim Sortie As String
        Dim Erreur As String
        Dim result As String
        Dim DirScriptSh As String

        Dim p As String = "_adxcreateuser"

        DirScriptSh = _FldDir & "/" & _FldImport & "/" & _FldImpData

        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        Tra.info("Launching " + p + ".sh ... (LibAdmAdonix.RunBaseImpFldUnix)")

        Script_cmd = DirScriptSh & "/" & p & ".sh " & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & " > " & DirScriptSh & "/" & p & ".tra"

        result = _adxAdmSolution.AdxSadfsqCli.runCmd(Script_cmd, Sortie, Erreur)
        If Not result = AdxServeur.CST_RESPONSE_OK OrElse Not Erreur = "" Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while executing " & p & ".sh : " & result & ". (LibAdmAdonix.RunBaseImpFldUnix)" & CrLf & Erreur)
            Return result
        End If
        Tra.info("Execution of " & p & ".sh done. (LibAdmAdonix.RunBaseImpFldUnix)")
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        'Vérification du schema
        result = RunVerifSchemaBase(_FldImport)
        If Not UCase(result) = "OK" Then
            Tra.error("Error while creating database schema. Please check file " & DirScriptSh & "\" & p & ".tra" & " on server. (LibAdmAdonix.RunBaseImpFldNT)")
            Return result
        End If

        Return "OK"
    End Function

    ''' <summary>
    ''' Builds a `srf-gen.cmd` batch file with one `AdxSrf.exe` line per `.srf` file in the import
    ''' data directory, runs it remotely, then inspects `srf-errors.tra` and `srf-gen.tra`. It
    ''' returns "OK", "WNG_PROCESSING_SOME_SRF_FILES", "ERR_CANT_CREATE_SRF_FILES" on any exception,
    ''' or the client's response when listing, writing or launching fails. All commands use Windows
    ''' syntax.
    ''' </summary>
    Private Function CreateSrfFilesAdxSrf() As String

        Dim strAdxSrfCmd As String = "AdxSrf.exe "
        Dim ScriptPath As Object = BeldeLix.Console.Resources.RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"
        Dim SrfImpFldDirGeneric As String
        Dim DirSrfImpData As String
        Dim ChainePdtSource As String
        Dim RetourCmd As String
        Dim ErreurTra As String
        Dim FileNameWithoutExtension As String
        Dim ExtensionFichScriptBat As String = ".cmd"
        Dim SepLigne As String = CrLf
        Dim SepChemin As String = "\"
        Dim ErrorSrfFileProcessing As Boolean = False
        Dim WarningSrfProcessing As Boolean = False
        Dim StrReader As System.IO.StringReader
        Dim Reponse As String
        Dim Reponse2 As String
        Dim Sortiesrf As String

        SrfImpFldDirGeneric = _FldDir & SepChemin & _FldImport
        DirSrfImpData = SrfImpFldDirGeneric & SepChemin & _FldImpData
        ErrorSrfFileProcessing = False
        WarningSrfProcessing = False

        Dim MessageTrace As New StringBuilder

        Try

            ' Delete all files .sr_
            Tra.info("Using AdxSrf style Srf generation. (LibAdmAdonix.CreateSrfFiles)")

            ' Old `.sr_` outputs are removed first. The result is not checked, so a failed or
            ' empty deletion does not stop the run.
            ChainePdtSource = "del /Q """ & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "*.sr_"""

            RetourCmd = _adxAdmSolution.AdxSadfsqCli.runCmd(ChainePdtSource, Sortiesrf, ErreurTra)

            'Delete file srf-errors.tra if exists
            RetourCmd = _adxAdmSolution.AdxSadfsqCli.isFileExist(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-errors.tra")
            ' Both old trace files are deleted so that the checks at the end reflect only this
            ' run. A failed deletion is logged, but processing continues.
            If RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("Deleting file srf-errors.tra (LibAdmAdonix.CreateSrfFiles)")
                RetourCmd = _adxAdmSolution.AdxSadfsqCli.delFile(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-errors.tra")
                If Not RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while deleting file srf-errors.tra (LibAdmAdonix.CreateSrfFiles)")
                    Tra.error(RetourCmd)
                End If
            End If

            'Delete file srf-gen.tra if exists
            RetourCmd = _adxAdmSolution.AdxSadfsqCli.isFileExist(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen.tra")
            If RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("Deleting file srf-gen.tra (LibAdmAdonix.CreateSrfFiles)")
                RetourCmd = _adxAdmSolution.AdxSadfsqCli.delFile(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen.tra")
                If Not RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while deleting file srf-gen.tra (LibAdmAdonix.CreateSrfFiles)")
                    Tra.error(RetourCmd)
                End If
            End If

            'Build srf processing script
            Tra.info("Processing srf files... (LibAdmAdonix.CreateSrfFiles)")
            ' The script header turns off command echo and switches to the drive named by the
            ' first character of the import path ("D:\X\IMP" gives "D:"), then changes to the data
            ' directory. An empty path makes the indexing throw, and the exception ends in
            ' "ERR_CANT_CREATE_SRF_FILES".
            MessageTrace.Append("@echo off").Append(SepLigne)
            MessageTrace.Append(SrfImpFldDirGeneric(0)).Append(":").Append(SepLigne)
            MessageTrace.Append("cd ").Append(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepLigne)

            'List files to create srf on
            ChainePdtSource = "dir """ & DirSrfImpData & "\*.srf"" /b"
            ' `dir /b` returns bare file names, one per line, which the loop below reads. Any
            ' stderr output aborts before the script is written.
            RetourCmd = _adxAdmSolution.AdxSadfsqCli.runCmd(ChainePdtSource, Sortiesrf, ErreurTra)
            If Not RetourCmd = AdxServeur.CST_RESPONSE_OK OrElse Not ErreurTra = "" Then
                Tra.error("Error while creating srf list for folder to import : " & RetourCmd & ". (LibAdmAdonix.GenScriptsImpFldNT)" & CrLf & ErreurTra)
                CreateSrfFilesAdxSrf = RetourCmd
                Exit Function
            Else
                Tra.info("Srf list for folder to import created. (LibAdmAdonix.CreateSrfFile)")
                StrReader = New System.IO.StringReader(Sortiesrf)
                FileNameWithoutExtension = StrReader.ReadLine
                ' `ReadLine` returns `Nothing` after the last line, which ends the loop.
                While Not FileNameWithoutExtension Is Nothing

                    ' The suffix is stripped without regard to case, so "ABC.SRF" becomes "ABC".
                    ' The `.srf` and `.sr_` names are then rebuilt from that base.
                    If FileNameWithoutExtension.EndsWith(".srf", StringComparison.OrdinalIgnoreCase) Then
                        FileNameWithoutExtension = FileNameWithoutExtension.Substring(0, FileNameWithoutExtension.Length - 4)
                    End If
                    Tra.debug("processing file " & FileNameWithoutExtension & ".srf (LibAdmAdonix.CreateSrfFiles)")
                    ' For a SQLSERVER base "ABC", this builds `IF NOT EXIST ABC.viw AdxSrf.exe
                    ' ABC.srf ABC.sr_ 5 >> srf-errors.tra 2>&1`. Files that already have a `.viw`
                    ' are skipped. `>>` makes all runs add to one error file, which is why it was
                    ' deleted earlier.
                    MessageTrace.Append("IF NOT EXIST ").Append(FileNameWithoutExtension).Append(".viw").Append(" ")
                    MessageTrace.Append(strAdxSrfCmd).Append(FileNameWithoutExtension).Append(".srf").Append(" ").Append(FileNameWithoutExtension).Append(".sr_").Append(" ")
                    ' The trailing argument depends on `_DbType`. Any other database type gets no
                    ' argument, so the line just has an extra space before the redirection.
                    If UCase(_DbType) = "ORACLE" Then
                        MessageTrace.Append("3")
                    ElseIf UCase(_DbType) = "SQLSERVER" Then
                        MessageTrace.Append("5")
                    End If
                    MessageTrace.Append(" ").Append(">> srf-errors.tra 2>&1").Append(SepLigne)

                    FileNameWithoutExtension = StrReader.ReadLine
                End While
            End If

            'Write script in file
            RetourCmd = _adxAdmSolution.AdxSadfsqCli.putFile(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen" & ExtensionFichScriptBat, MessageTrace.ToString())
            If Not RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Could not put file " & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen" & ExtensionFichScriptBat & " (LibAdmAdonix.CreateSrfFiles)")
                CreateSrfFilesAdxSrf = RetourCmd
                Exit Function
            End If

            'Execute srf processing script
            ChainePdtSource = SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen" & ExtensionFichScriptBat & " > " & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen.tra"
            ' The script's stdout goes into `srf-gen.tra`. Only the client result is checked here,
            ' and `ErreurTra` is ignored.
            RetourCmd = _adxAdmSolution.AdxSadfsqCli.runCmd(ChainePdtSource, Sortiesrf, ErreurTra)
            If Not RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Could not launch file " & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen" & ExtensionFichScriptBat & " (LibAdmAdonix.CreateSrfFiles)")
                CreateSrfFilesAdxSrf = RetourCmd
                Exit Function
            End If

            'Get error file
            RetourCmd = _adxAdmSolution.AdxSadfsqCli.isFileExist(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-errors.tra")
            ' Because each `AdxSrf` line sends both stdout and stderr to `srf-errors.tra`, a
            ' non-empty file marks a processing error, and its text is logged as a warning.
            If RetourCmd = AdxServeur.CST_RESPONSE_OK Then

                Dim TailleFich As Integer = 0
                _adxAdmSolution.AdxSadfsqCli.getFileSize(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-errors.tra", TailleFich)
                If (TailleFich > 0) Then
                    ErrorSrfFileProcessing = True
                    Tra.warning("please check file " & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-errors.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                    RetourCmd = _adxAdmSolution.AdxSadfsqCli.readFile(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-errors.tra", Reponse)
                    If RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                        Tra.warning(Reponse)
                    Else
                        Tra.warning("Could not read trace file. (LibAdmAdonix.CreateSrfFiles)")
                        Tra.warning("please check file " & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-errors.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                        ErrorSrfFileProcessing = True
                    End If
                End If
            End If

            'Get execution trace 
            RetourCmd = _adxAdmSolution.AdxSadfsqCli.isFileExist(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen.tra")
            ' With echo off and `AdxSrf` output redirected elsewhere, `srf-gen.tra` is expected to
            ' stay empty. Any content, or a failed read, flags an error, and the text is logged
            ' only at debug level.
            If RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                RetourCmd = _adxAdmSolution.AdxSadfsqCli.readFile(SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen.tra", Reponse2)
                If RetourCmd = AdxServeur.CST_RESPONSE_OK Then
                    If Not Reponse2 = "" Then
                        ErrorSrfFileProcessing = True
                        Tra.warning("please check file " & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                        Tra.debug(Reponse2)
                    End If
                Else
                    ErrorSrfFileProcessing = True
                    Tra.warning("Could not read trace file. (LibAdmAdonix.CreateSrfFiles)")
                    Tra.warning("please check file " & SrfImpFldDirGeneric & SepChemin & _FldImpData & SepChemin & "srf-gen.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                    ErrorSrfFileProcessing = True
                End If
            End If

        Catch ex As Exception
            ' Any exception during the steps above is reduced to one fixed error code, and its
            ' message and source are logged.
            Tra.error("Error : " & ex.Message & " - " & ex.Source & " (LibAdmAdonix.CreateSrfFiles)")
            CreateSrfFilesAdxSrf = "ERR_CANT_CREATE_SRF_FILES"
            Exit Function
        End Try

        ' Problems found in the trace files give a warning code rather than an error. "OK" is
        ' returned only when both trace files are absent or empty.
        If ErrorSrfFileProcessing = True Or WarningSrfProcessing = True Then
            Tra.warning("Warning : some srf files could not be processed. Please import concerned table manually in application. (LibAdmAdonix.CreateSrfFiles)")
            CreateSrfFilesAdxSrf = "WNG_PROCESSING_SOME_SRF_FILES"
        Else
            Tra.info("Srf files process done.(LibAdmAdonix.CreateSrfFiles)")
            CreateSrfFilesAdxSrf = "OK"
        End If

    End Function


#End Region

End Class
