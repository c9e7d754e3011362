' Converts each .srf file in an application's import data folder into a .sr_ file. It does this by
' generating a shell or cmd script of awk commands on the server, running it there, and judging
' the result from trace files. CreateSrfFilesAwk drives every step through the
' _adxAdmSolution.AdxSadfsqCli client: it clears earlier outputs, lists the .srf files, sizes each
' matching .dat file, writes and runs srf-gen.sh or srf-gen.cmd, then reads srf-errors.tra and
' srf-gen.tra. Early client failures return the client's own status string, an exception returns
' "ERR_CANT_CREATE_SRF_FILES", trace findings return "WNG_PROCESSING_SOME_SRF_FILES", and a clean
' run returns "OK".
Imports System.Text
Imports System.IO
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Resources

Partial Public Class ServeurAppli
#Region "Global Varaibles"

#End Region

#Region "Public Global Variables"
#End Region


#Region "Creation Fichiers SRF type Awk"
    Private Function CreateSrfFilesAwk() As String
        Dim strAwkExe As String
        Dim strCR As String
        Dim strFS As String
        Dim strSrfScriptFileName As String
        ' Separator, line ending, script extension and awk command follow the client's PlateForm,
        ' while the script body later branches on _FldPlatform, so both must name the same
        ' platform for the generated lines and their terminators to match.
        If _adxAdmSolution.AdxSadfsqCli.PlateForm = ConfigCST.CST_UNIX Then
            strFS = "/"
            strCR = ControlChars.Lf
            strSrfScriptFileName = ".sh"
            strAwkExe = "awk"
        Else
            strFS = "\"
            strCR = CrLf
            strSrfScriptFileName = ".cmd"
            ' On Windows awk gets BINMODE=2 and ORS set to \n so each .sr_ record ends in a bare
            ' LF, as the Unix branch produces, rather than CRLF.
            strAwkExe = "awk.exe -v BINMODE=2 -v ORS=""\n"""
        End If

        Dim strFldTempFolder As Object = String.Concat(RessourceHelper.getTempDirectory(Me.cfg) & Config.PLATFORMSEP & "Components" & _
            Config.PLATFORMSEP & _
            Me._FldServer & "_" & Me._FldName & "_APPLICATION_" & Me._FldType & Config.PLATFORMSEP & "Scripts")

        ' All generated work happens in strInputDir plus _FldImpData (the same path as
        ' strFolderImport); the script's cd makes every later awk file name relative to that
        ' folder.
        Dim strInputDir As String = _FldDir & strFS & Me._FldImport
        Dim strFolderImport As String = strInputDir & strFS & Me._FldImpData
        Dim strResponse As String
        Dim strStatus As String
        Dim strReturnCmd As String
        Dim strException As String
        Dim sinSrfFilesError As Boolean = False
        Dim sinSrfFilesOK As Boolean = False

        Dim strSrfScriptContent As New StringBuilder
        Try
            Tra.info("Using new style Srf generation. (LibAdmAdonix.CreateSrfFiles)")
            ' On élimine les anciens srf en écrasant les caracteres accentués par des points
            ' Pour éviter que cette opération ne renvoie une erreur si ces anciens fichiers sont absents, on la passe dans un cmd

            ' la fonction de suppression des anciens srf a été déplacée avant la génération des nouvelles srf
            ' sinon elle écrase par erreur les nouveaux srf sur les sites où le code page Unix est UTF8


            If Me._FldPlatform <> ConfigCST.CST_UNIX Then
                strStatus = "del /Q """ & strInputDir & strFS & Me._FldImpData & strFS & "*.sr_"""
            Else
                strStatus = "rm -f " & strInputDir & strFS & Me._FldImpData & strFS & "*.sr_"
            End If
            strResponse = Me._adxAdmSolution.AdxSadfsqCli.runCmd(strStatus, strReturnCmd, strException)


            ' srf-errors.tra must be gone before the script runs because awk only appends to it,
            ' so a leftover file would be read below as fresh errors; a failed delete is logged
            ' but does not stop generation.
            strStatus = Me._adxAdmSolution.AdxSadfsqCli.isFileExist(strInputDir & strFS & Me._FldImpData & strFS & "srf-errors.tra")
            If strStatus = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("Deleting file srf-errors.tra (LibAdmAdonix.CreateSrfFiles)")
                strStatus = Me._adxAdmSolution.AdxSadfsqCli.delFile(strInputDir & strFS & Me._FldImpData & strFS & "srf-errors.tra")
                If strStatus <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while deleting file srf-errors.tra (LibAdmAdonix.CreateSrfFiles)")
                    Tra.error(strStatus)
                End If
            End If




            ' On supprime le fichier srf-gen.tra pour éviter de le mailer à support en cas d'erreur par 
            ' rapport aux traces de Xprotocol précédentes (qui sont aussi dans ce répertoire)
            strStatus = Me._adxAdmSolution.AdxSadfsqCli.isFileExist(strInputDir & strFS & Me._FldImpData & strFS & "srf-gen.tra")
            If strStatus = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("Deleting file srf-gen.tra (LibAdmAdonix.CreateSrfFiles)")
                strStatus = Me._adxAdmSolution.AdxSadfsqCli.delFile(strInputDir & strFS & Me._FldImpData & strFS & "srf-gen.tra")
                If strStatus <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while deleting file srf-gen.tra (LibAdmAdonix.CreateSrfFiles)")
                    Tra.error(strStatus)
                End If
            End If


            Tra.info("Processing srf files... (LibAdmAdonix.CreateSrfFiles)")

            If Me._adxAdmSolution.AdxSadfsqCli.PlateForm <> ConfigCST.CST_UNIX Then
                strSrfScriptContent.Append("@echo off").Append(strCR)
                ' cmd's cd does not switch drives, so the first character of strInputDir, expected
                ' to be a drive letter such as D, is emitted as a "D:" line before the cd.
                strSrfScriptContent.Append(strInputDir.Chars(0)).Append(":").Append(strCR)
            End If
            strSrfScriptContent.Append("cd ").Append(strInputDir + strFS + Me._FldImpData + strCR)

            'On liste tous les srf du répertoire
            If Me._adxAdmSolution.PlateForm = ConfigCST.CST_UNIX Then
                ' Unix runs cd and ls as two newline-separated commands so ls prints bare names,
                ' matching what dir /b returns on Windows; either way strReturnCmd holds one file
                ' name per line.
                strStatus = "cd " + strFolderImport + ControlChars.Lf + "ls *.srf"
            Else
                strStatus = "dir """ + strFolderImport + "\*.srf"" /b"
            End If


            strResponse = Me._adxAdmSolution.AdxSadfsqCli.runCmd(strStatus, strReturnCmd, strException)
            ' Non-empty exception text counts as failure even when the response is OK, and the
            ' response string is returned unchanged to the caller.
            If strResponse <> AdxServeur.CST_RESPONSE_OK OrElse strException <> "" Then
                Tra.error("Error while creating srf list for folder to import : " + strResponse + ". (LibAdmAdonix.GenScriptsImpFldNT)" & CrLf & strException)
                Return strResponse
            End If

            Tra.info("Srf list for folder to import created. (LibAdmAdonix.CreateSrfFile)")
            Dim strReader As New StringReader(strReturnCmd)
            Dim strSrfFile As String = strReader.ReadLine()

            Dim sloSrfSize As UInt64
            Dim strSrfSizeToUse As String

            Do While strSrfFile IsNot Nothing

                ' The case-insensitive match strips ".srf" in any letter case. The bare
                ' name is later combined with .dat, .viw, .srf and .sr_.
                If strSrfFile.EndsWith(".srf", StringComparison.OrdinalIgnoreCase) Then
                    strSrfFile = strSrfFile.Substring(0, strSrfFile.Length - 4)
                End If

                Tra.debug("processing file " & strSrfFile & ".srf (LibAdmAdonix.CreateSrfFiles)")
                ' we need a file size  to tell ScopeGenDm what average size do we expect for the records
                sloSrfSize = 0
                strSrfSizeToUse = "1K"
                Me._adxAdmSolution.AdxSadfsqCli.getFileSize(strInputDir & strFS & Me._FldImpData & strFS & strSrfFile & ".dat", sloSrfSize)
                If sloSrfSize > 0 Then
                    ' Worked values: a 5,000-byte .dat gives Ceiling(5000/1024)=5, "5K"; exactly
                    ' 10,485,760 bytes stays in the K branch as "10240K"; 20,000,000 bytes gives
                    ' Ceiling(19.07)=20, "20M"; 3,000,000,000 bytes is capped to "2047M".
                    If sloSrfSize > 10485760 Then ' >10MB
                        If sloSrfSize >= 2147483648 Then ' >=2GB
                            sloSrfSize = 2047  ' only 2047MB is possible (max int in 32bit input file)
                        Else
                            sloSrfSize = Math.Ceiling(sloSrfSize / 1048576)
                        End If 'sloSrfSize >=2GB
                        strSrfSizeToUse = sloSrfSize & "M"
                        ' file smaller than 10MB are 1KB entry (default gen)
                    Else
                        sloSrfSize = Math.Ceiling(sloSrfSize / 1024)
                        strSrfSizeToUse = sloSrfSize & "K"
                    End If 'sloSrfSize > 10MB
                End If 'sloSrfSize <=0

                ' If we are working on a unix platform we change | and & char
                If Me._FldPlatform = ConfigCST.CST_UNIX Then
                    ' A .srf is converted only when no .viw file of the same base name exists; on
                    ' Unix the guard spans if/then/fi lines, on Windows it is a one-line IF NOT
                    ' EXIST prefix. Only ORACLE and SQLSERVER, compared case-insensitively, add an
                    ' awk command; other types leave the guard with no command.
                    strSrfScriptContent.Append("if [ ! -f ").Append(strSrfFile).Append(".viw ]").Append(strCR).Append("     then ")
                    If UCase(_DbType) = "ORACLE" Then
                        strSrfScriptContent.Append(strAwkExe).Append(" '/AdxFJ/ {print FILENAME >> (FILENAME "".v130"");}{ if (NR == 4 ) { z = substr ($0,1,1); if (""3"" == z || ""1"" == z || ""2"" == z ) print ""3\t" & strSrfSizeToUse & "\t\t"" ; else {print FILENAME "" : "" $0 >> ""srf-errors.tra""; print ""3\t" & strSrfSizeToUse & "\t\t"" ;}} else print $0 }' ").Append(strSrfFile).Append(".srf > ").Append(strSrfFile).Append(".sr_").Append(strCR)
                    ElseIf UCase(_DbType) = "SQLSERVER" Then
                        strSrfScriptContent.Append(strAwkExe).Append(" '/AdxFJ/ {print FILENAME >> (FILENAME "".v130"");}{ if (NR == 4 ) { z = substr ($0,1,1); if (""5"" == z || ""1"" == z || ""2"" == z ) print ""5\t" & strSrfSizeToUse & "\t\t"" ; else {print FILENAME "" : "" $0 >> ""srf-errors.tra""; print ""5\t" & strSrfSizeToUse & "\t\t"" ;}} else print $0 }' ").Append(strSrfFile).Append(".srf > ").Append(strSrfFile).Append(".sr_").Append(strCR)
                    End If
                    strSrfScriptContent.Append("fi").Append(strCR)
                Else
                    strSrfScriptContent.Append("IF NOT EXIST ").Append(strSrfFile).Append(".viw").Append(" ")
                    If UCase(_DbType) = "ORACLE" Then
                        ' The Windows variant wraps the awk program in double quotes for cmd, so
                        ' every inner quote is escaped as \" while the logic stays identical to
                        ' the Unix lines.
                        strSrfScriptContent.Append(strAwkExe).Append(" ""/AdxFJ/ {print FILENAME >> (FILENAME \"".v130\"");}{ if (NR == 4 ) { z = substr ($0,1,1); if (\""3\"" == z || \""1\"" == z || \""2\"" == z ) print \""3\t" & strSrfSizeToUse & "\t\t\"" ; else {print FILENAME \"" : \"" $0 >> \""srf-errors.tra\""; print \""3\t" & strSrfSizeToUse & "\t\t\"" ;}} else print $0 }"" ").Append(strSrfFile).Append(".srf > ").Append(strSrfFile).Append(".sr_").Append(strCR)
                    ElseIf UCase(_DbType) = "SQLSERVER" Then
                        strSrfScriptContent.Append(strAwkExe).Append(" ""/AdxFJ/ {print FILENAME >> (FILENAME \"".v130\"");}{ if (NR == 4 ) { z = substr ($0,1,1); if (\""5\"" == z || \""1\"" == z || \""2\"" == z ) print \""5\t" & strSrfSizeToUse & "\t\t\"" ; else {print FILENAME \"" : \"" $0 >> \""srf-errors.tra\""; print \""5\t" & strSrfSizeToUse & "\t\t\"" ;}} else print $0 }"" ").Append(strSrfFile).Append(".srf > ").Append(strSrfFile).Append(".sr_").Append(strCR)
                    End If
                End If

                ' ReadLine returns Nothing after the last listed name, which ends the loop.
                strSrfFile = strReader.ReadLine()

            Loop

            'Copy du batch sur le serveur
            strStatus = Me._adxAdmSolution.AdxSadfsqCli.putFile(strInputDir & strFS & Me._FldImpData & strFS & "srf-gen" & strSrfScriptFileName, strSrfScriptContent.ToString)

            ' The script is named srf-gen plus .sh or .cmd and is written into the import data
            ' folder; a failed upload returns its status before anything runs.
            If strStatus <> AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Could not put file " & strInputDir & strFS & Me._FldImpData & strFS & "srf-gen" & strSrfScriptFileName & " (LibAdmAdonix.CreateSrfFiles)")
                Return strStatus
            End If

            'Chmod +x sur le fichier
            If Me._adxAdmSolution.AdxSadfsqCli.PlateForm = ConfigCST.CST_UNIX Then
                ' Unix needs the execute bit on the uploaded script before it can be invoked by
                ' its path, and this command goes through runUnixCmd.
                strStatus = "chmod u+x " & strInputDir & strFS & Me._FldImpData & strFS & "srf-gen" & strSrfScriptFileName
                strResponse = Me._adxAdmSolution.AdxSadfsqCli.runUnixCmd(strStatus, strReturnCmd, strException)
                If strResponse <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Could not launch file " & strInputDir & strFS & Me._FldImpData & strFS & "srf-gen" & strSrfScriptFileName & " (LibAdmAdonix.CreateSrfFiles)")
                    Return strResponse
                End If
            End If

            'Lancement du batch sur le serveur 
            strStatus = Me._adxAdmSolution.AdxSadfsqCli.runCmd(strInputDir & strFS & Me._FldImpData & strFS & "srf-gen" & strSrfScriptFileName & " > " & strInputDir & strFS & Me._FldImpData & strFS & "srf-gen.tra", strReturnCmd, strException)
            ' Only standard output is redirected into srf-gen.tra, and only the launch status
            ' decides failure here; awk problems inside the script show up through the trace files
            ' checked next.
            If strStatus <> AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Could not launch file " & strInputDir & strFS & Me._FldImpData & strFS & "srf-gen" & strSrfScriptFileName & " (LibAdmAdonix.CreateSrfFiles)")
                Return strStatus
            End If

            'Traitemetn des fichiers de traces d'erreurs
            strStatus = Me._adxAdmSolution.AdxSadfsqCli.isFileExist(strInputDir & strFS & Me._FldImpData & strFS & "srf-errors.tra")
            If strStatus = AdxServeur.CST_RESPONSE_OK Then
                sinSrfFilesError = True
                Dim strError As String
                Tra.warning("please check file " & strInputDir & strFS & Me._FldImpData & strFS & "srf-errors.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                strStatus = Me._adxAdmSolution.AdxSadfsqCli.readFile(strInputDir & strFS & Me._FldImpData & strFS & "srf-errors.tra", strError)
                If strStatus = AdxServeur.CST_RESPONSE_OK Then
                    Me.Tra.warning(strError)
                Else
                    Me.Tra.warning("Could not read trace file. (LibAdmAdonix.CreateSrfFiles)")
                    Tra.warning("please check file " & strInputDir & strFS & Me._FldImpData & strFS & "srf-errors.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                    sinSrfFilesError = True
                End If
            End If

            'Traitemetn des fichiers de traces
            strStatus = Me._adxAdmSolution.AdxSadfsqCli.isFileExist(strInputDir & strFS & Me._FldImpData & strFS & "srf-gen.tra")
            ' With @echo off on Windows and no echo commands in the Unix script, any text in
            ' srf-gen.tra is treated as a problem, and an unreadable file is treated the same way.
            If strStatus = AdxServeur.CST_RESPONSE_OK Then
                Dim bufDebug As String
                strStatus = Me._adxAdmSolution.AdxSadfsqCli.readFile(strInputDir & strFS & Me._FldImpData & strFS & "srf-gen.tra", bufDebug)
                If strStatus = AdxServeur.CST_RESPONSE_OK Then
                    If (bufDebug <> "") Then
                        sinSrfFilesError = True
                        Tra.warning("please check file " & strInputDir & strFS & Me._FldImpData & strFS & "srf-gen.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                        Tra.debug(bufDebug)
                    End If
                Else
                    sinSrfFilesError = True
                    Me.Tra.warning("Could not read trace file. (LibAdmAdonix.CreateSrfFiles)")
                    Me.Tra.warning("please check file " & strInputDir & strFS & Me._FldImpData & strFS & "srf-gen.tra" & ". (LibAdmAdonix.CreateSrfFiles)")
                    sinSrfFilesError = True
                End If
            End If


            ' La génération est en erreur, mais il faut continuer pour traiter les srf-gen.tra

        Catch ex As Exception
            ' Any exception in the steps above, including ones raised inside client calls, is
            ' logged with its message and source and mapped to the fixed code
            ' "ERR_CANT_CREATE_SRF_FILES".
            Tra.error("Error : " + ex.Message + " - " + ex.Source + " (LibAdmAdonix.CreateSrfFiles)")
            Return "ERR_CANT_CREATE_SRF_FILES"
        End Try

        ' Reaching this point means the script ran. Any trace finding turns the result into
        ' "WNG_PROCESSING_SOME_SRF_FILES", reported as a warning that tells the user to import the
        ' affected tables by hand.
        If (sinSrfFilesError Or sinSrfFilesOK) Then
            ' On met un message bleu pas rouge
            Tra.warning("Warning : some srf files could not be processed. Please import concerned table manually in application. (LibAdmAdonix.CreateSrfFiles)")
            Return "WNG_PROCESSING_SOME_SRF_FILES"
        Else
            Tra.info("Srf files process done.(LibAdmAdonix.CreateSrfFiles)")
            Return "OK"
        End If
    End Function

#End Region
End Class
