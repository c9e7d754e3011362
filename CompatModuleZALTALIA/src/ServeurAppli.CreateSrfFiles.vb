' Turns the .srf files in a folder's remote import data directory into .sr_ copies, using the
' AdxSadfsqCli client for every remote command and transfer. On a non-UNIX folder platform it
' first tries to copy AdxSrf.exe to the server and hand the whole job to CreateSrfFilesAdxSrf.
' Otherwise it clears old .sr_ files, lists the .srf files, downloads the first one and checks its
' encoding. A sample that reads as UTF-8 sends the job to CreateSrfFilesAwk; any other sample runs
' the line-by-line rewrite here. The result is "OK", "WNG_PROCESSING_SOME_SRF_FILES" when some
' file failed, "ERR_CANT_CREATE_SRF_FILES" on an exception, or a client status string from an
' early failure.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources.Configuration

Partial Public Class ServeurAppli


    Private Function CreateSrfFiles() As String

        ''NT Params
        Dim srfStream As StreamReader
        Dim srfList As StringReader
        Dim version As String
        Dim info As String
        Dim output As String
        Dim erreur As String
        Dim FSep As String
        ' FSep follows the client's platform and joins every path on the remote server, while
        ' Config.PLATFORMSEP joins local paths.
        If _adxAdmSolution.AdxSadfsqCli.PlateForm = ConfigCST.CST_UNIX Then
            FSep = "/"
        Else
            FSep = "\"
        End If
        ' Local working directory for downloaded samples, for example
        ' <temp>\Components\SRV_FOLDER_APPLICATION_TYPE\Scripts when _FldServer is "SRV", _FldName
        ' "FOLDER" and _FldType "TYPE".
        Dim response As String = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & _
                                                                   Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _
                                                                   _FldType & Config.PLATFORMSEP & "Scripts"

        ''Common Params
        Dim dir_adm As String = _FldDir & "" + FSep + "" & _FldImport
        Dim imp_data As String = dir_adm + FSep + _FldImpData
        Dim srffile_lst As String = "_lstfil" & LCase(_FldImport) & ".txt"
        Dim nbSrfFiles As Integer = 0
        Dim srfError As Boolean = False
        Dim srfWarning As Boolean = False

        Tra.info("Processing srf files... (LibAdmAdonix.CreateSrfFiles)")

        ' If copying AdxSrf.exe into the remote import data directory does not answer OK, the
        ' generic generation below runs instead. If it does answer OK, the helper's result is
        ' returned after the executable is deleted again.
        If Not _FldPlatform = ConfigCST.CST_UNIX Then
            'Nouvelle fonction pour tester la nouvelle commande, on teste sur windows pour que ça soit plus rapide.
            Dim adxSrf As String = _adxAdmSolution.AdxSadfsqCli.copyFile(Config.DEFAULTCONFIGHOME & Config.PLATFORMSEP & "AdxSrf.exe", dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & "AdxSrf.exe")
            If adxSrf = AdxServeur.CST_RESPONSE_OK Then
                version = CreateSrfFilesAdxSrf()
                Dim deleteadxSrf As String = _adxAdmSolution.AdxSadfsqCli.delFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "AdxSrf.exe")
                Return version
            End If

        End If
        Try

            Dim srfCmd As String
            If _FldPlatform = ConfigCST.CST_UNIX Then
                ' Removing earlier .sr_ outputs first leaves the directory with only the .sr_
                ' files that this run writes.
                srfCmd = "rm -f " & dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & "*.sr_"
            Else
                srfCmd = "del /Q """ & dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & "*.sr_"""
            End If
            version = _adxAdmSolution.AdxSadfsqCli.runCmd(srfCmd, info, erreur)

            If _adxAdmSolution.PlateForm() = ConfigCST.CST_UNIX Then
                ' On UNIX the line feed makes ls a second command run inside imp_data, so it
                ' prints bare names. On Windows dir /b gives the same bare-name listing, one file
                ' per line, which arrives in info.
                srfCmd = "cd " & imp_data & vbLf & "ls *.srf"
            Else
                srfCmd = "dir """ & imp_data & "\*.srf"" /b"
            End If

            version = _adxAdmSolution.AdxSadfsqCli.runCmd(srfCmd, info, erreur)

            ' Any text on the error stream also aborts, even with an OK status, and the client's
            ' status string is returned as it is.
            If version <> AdxServeur.CST_RESPONSE_OK OrElse erreur <> "" Then
                Tra.error("Error while creating srf list for folder to import : " & version & ". (LibAdmAdonix.GenScriptsImpFldNT)" & vbCrLf & erreur)
                Return version
            End If

            Tra.info("Srf list for folder to import created. (LibAdmAdonix.CreateSrfFile)")

            srfList = New StringReader(info)
            Dim srfName As String = srfList.ReadLine
            ' Only the first listed name is used here, so "TABLE.srf" becomes "TABLE". The suffix
            ' check is ordinal and therefore case-sensitive.
            If srfName.EndsWith(".srf", System.StringComparison.Ordinal) Then srfName = srfName.Substring(0, srfName.Length - 4)
            srfList.Close()

            ' This first file is the sample whose encoding decides which generation method runs
            ' for the whole folder.
            version = _adxAdmSolution.AdxSadfsqCli.getFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & srfName & ".srf", response & Config.PLATFORMSEP & srfName & ".srf")

            If version <> AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Error while reading first srf file " & srfName & " : " & version & ". (LibAdmAdonix.CreateSrfFiles)")
                Return version
            End If

            ' RgNxV stays "V130" unless the sample reads as UTF-8. This includes the case where
            ' reading throws, so any error in the block below leads to the old-style path.
            Dim RgNxV As String = "V130"

            Try
                Dim Encod_Systeme As System.Text.Encoding = System.Text.Encoding.Default

                Dim fileToCheck As String = response & Config.PLATFORMSEP & srfName & ".srf"
                'Avec encodage system (unicode avec bom ou ansi)
                Dim sr As New StreamReader(fileToCheck, Encod_Systeme, True)
                Dim fileSysBOM As String = sr.ReadToEnd()
                sr.Close()
                'Avec encodage utf8 byte order mark 
                sr = New StreamReader(fileToCheck, System.Text.Encoding.UTF8, True)
                Dim fileUTF8BOM As String = sr.ReadToEnd()
                sr.Close()
                'Avec encodage utf8 No bom 
                sr = New StreamReader(fileToCheck, System.Text.Encoding.UTF8, False)
                Dim fileUTF8NoBOM As String = sr.ReadToEnd()
                sr.Close()
                'Avec encodage system No bom 
                sr = New StreamReader(fileToCheck, Encod_Systeme, False)
                Dim fileSysNoBOM As String = sr.ReadToEnd()
                sr.Close()

                Dim conv1 As String = System.Text.Encoding.UTF8.GetString(Encod_Systeme.GetBytes(fileUTF8NoBOM))
                Dim conv2 As String = Encod_Systeme.GetString(System.Text.Encoding.UTF8.GetBytes(fileUTF8NoBOM))

                ' The UTF-8 and system reads agree when the file has a BOM or is plain ASCII.
                ' Otherwise conv2 re-encodes the UTF-8 text and decodes it with the system
                ' encoding, which matches fileSysBOM only if the bytes were valid UTF-8. Example
                ' on a single-byte ANSI code page: bytes C3 A9 read as UTF-8 give "é", which
                ' round-trips to "Ã©", equal to the system read, so V140. A lone E9 gives a
                ' replacement character that round-trips to three other characters, so the system
                ' read is kept.
                If fileUTF8BOM = fileSysBOM Then
                    RgNxV = "V140"
                    output = fileUTF8BOM
                ElseIf conv2 = fileSysBOM Then
                    RgNxV = "V140"
                    output = fileUTF8NoBOM
                Else
                    output = fileSysBOM
                End If
            Catch ex As Exception
                Tra.error(ex)
            End Try

            ' V140 samples go to CreateSrfFilesAwk. On Windows, gawk.exe is first copied in as
            ' awk.exe and deleted afterwards; if that copy fails, the old-style generation below
            ' runs instead.
            If RgNxV = "V140" Then
                If UCase(_FldPlatform) = "UNIX" Then
                    ' On a UNIX folder no executable is copied, and the awk helper's result is
                    ' returned directly.
                    Return CreateSrfFilesAwk()
                Else
                    Dim adxSrf As String = _adxAdmSolution.AdxSadfsqCli.copyFile(Config.DEFAULTCONFIGHOME & Config.PLATFORMSEP & "gawk.exe", dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "awk.exe")
                    If adxSrf = AdxServeur.CST_RESPONSE_OK Then
                        version = CreateSrfFilesAwk()
                        Dim deleteadxSrf As String = _adxAdmSolution.AdxSadfsqCli.delFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "awk.exe")
                        Return version
                    End If
                End If

            End If

            Tra.info("Using old style Srf generation. (LibAdmAdonix.CreateSrfFiles)")
            'ANCIENNE METHODE
            'on lit le fichier modèle pour connaître son numéro de version
            'on crée les fichiers srf à partir du fichier srf exemple en replaçant le nom de la table à importer

            srfStream = New StreamReader(response & Config.PLATFORMSEP & srfName & ".srf", Codage_8859_1)

            Dim line As String = srfStream.ReadLine()

            line = srfStream.ReadLine()

            line = srfStream.ReadLine()

            line = srfStream.ReadLine()

            srfStream.Close()

            Dim sb As New StringBuilder
            Dim fls As StringReader

            Dim tempFile As String

            fls = New StringReader(info)

            ' Builds a list of bare table names by taking the text after the last "/" or "\" and
            ' dropping its last four characters, so "sub/TABLE.srf" gives "TABLE". A name shorter
            ' than four characters makes Substring throw, and the method then returns the error
            ' code.
            While fls.Peek <> -1
                Dim fileName As String = fls.ReadLine()

                If fileName.IndexOf("/") <> -1 Then
                    fileName = fileName.Substring(fileName.LastIndexOf("/") + 1)

                ElseIf fileName.IndexOf("\") <> -1 Then

                    fileName = fileName.Substring(fileName.LastIndexOf("\") + 1)

                End If
                fileName = fileName.Substring(0, fileName.Length - 4)

                sb.Append(fileName).Append(CrLf)

            End While

            ' The name list goes into a new, randomly named .txt file in the local working
            ' directory; AppendAllText creates the file.
            tempFile = response & Config.PLATFORMSEP & Config.RANDOM_GENERATOR.Next().ToString() & ".txt"

            File.AppendAllText(tempFile, sb.ToString())

            ' Second pass over the same listing. Each entry is handled on its own, so a bad file
            ' only sets srfError or srfWarning and the loop continues.
            srfList = New StringReader(info)

            srfName = srfList.ReadLine()
            While (srfName IsNot Nothing)

                ' Each file gets its own randomly named local .dat copy, which is deleted at the
                ' end of the iteration.
                Dim temp_srf As String = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & Config.RANDOM_GENERATOR.Next().ToString() & ".dat"
                output = Nothing
                ''Incrementing number of created srffiles
                _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                ' Counts every listed file, so the total logged after the loop includes files that
                ' failed.
                nbSrfFiles = nbSrfFiles + 1

                If srfName.EndsWith(".srf", System.StringComparison.Ordinal) Then srfName = srfName.Substring(0, srfName.Length - 4)

                version = _adxAdmSolution.AdxSadfsqCli.readFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & srfName & ".srf", output, AdxServeur.ENCODING_UTF_8)
                ' This download's status replaces the readFile status. A failed download is
                ' retried once before the file is flagged.
                version = _adxAdmSolution.AdxSadfsqCli.getFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & srfName & ".srf", temp_srf)
                If version <> AdxServeur.CST_RESPONSE_OK Then

                    Tra.info("Reset connection for reading srf file " & srfName & ". (LibAdmAdonix.CreateSrfFiles)")

                    version = _adxAdmSolution.AdxSadfsqCli.getFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & srfName & ".srf", temp_srf)

                    If version <> AdxServeur.CST_RESPONSE_OK Then
                        Tra.warning("Error while reading srf file " & srfName & " : " & version & ". (LibAdmAdonix.CreateSrfFiles)")
                        srfError = True
                    End If
                End If

                ' Same encoding check as for the sample, applied to each file, so every file is
                ' decoded with the encoding that fits it.
                If version = AdxServeur.CST_RESPONSE_OK Then

                    Try
                        Dim Encod_Systeme As System.Text.Encoding = System.Text.Encoding.Default

                        'Avec encodage system (unicode avec bom ou ansi)
                        Dim sr As New StreamReader(temp_srf, Encod_Systeme, True)
                        Dim fileSysBOM As String = sr.ReadToEnd()
                        sr.Close()
                        'Avec encodage utf8 byte order mark 
                        sr = New StreamReader(temp_srf, System.Text.Encoding.UTF8, True)
                        Dim fileUTF8BOM As String = sr.ReadToEnd()
                        sr.Close()
                        'Avec encodage utf8 No bom 
                        sr = New StreamReader(temp_srf, System.Text.Encoding.UTF8, False)
                        Dim fileUTF8NoBOM As String = sr.ReadToEnd()
                        sr.Close()
                        'Avec encodage system No bom 
                        sr = New StreamReader(temp_srf, Encod_Systeme, False)
                        Dim fileSysNoBOM As String = sr.ReadToEnd()
                        sr.Close()

                        Dim conv1 As String = System.Text.Encoding.UTF8.GetString(Encod_Systeme.GetBytes(fileUTF8NoBOM))
                        Dim conv2 As String = Encod_Systeme.GetString(System.Text.Encoding.UTF8.GetBytes(fileUTF8NoBOM))

                        If fileUTF8BOM = fileSysBOM Then
                            output = fileUTF8BOM
                        ElseIf conv2 = fileSysBOM Then
                            output = fileUTF8NoBOM
                        Else
                            output = fileSysBOM
                        End If
                    Catch ex As Exception
                        Tra.error(ex)
                    End Try

                End If
                ' Empty or undecoded content marks the file as failed and forces version to "NOK",
                ' so no .sr_ is written for it.
                If output Is Nothing OrElse output = "" Then
                    Tra.warning("Error while reading srf file " & srfName & ". (LibAdmAdonix.CreateSrfFiles)")
                    srfError = True
                    version = "NOK"
                End If

                ' The comparison ignores case, so the client's OK passes in any letter case.
                If String.Compare(version, "OK", True) = 0 Then
                    Dim out As New StringBuilder
                    Dim s As StringReader
                    s = New StringReader(output)
                    Dim l As Integer = 0

                    ' ReadLine strips CR and LF, and each line is rewritten with a single LF, so
                    ' Windows line endings become LF-only in the .sr_ output.
                    While (s.Peek <> -1)
                        Dim curLine As String = s.ReadLine
                        l = l + 1
                        ' Only the fourth line changes: its first character becomes "3" for ORACLE
                        ' or "5" for SQLSERVER, so "2ABC" becomes "3ABC" for ORACLE. _DbType is
                        ' matched without regard to case through UCase.
                        If l = 4 Then
                            Dim choix As String = UCase(_DbType)
                            Select Case choix
                                Case = "ORACLE"
                                    out.Append("3").Append(curLine.Substring(1)).Append(ChrW(10))
                                Case "SQLSERVER"
                                    out.Append("5").Append(curLine.Substring(1)).Append(ChrW(10))
                            End Select
                        Else
                            out.Append(curLine).Append(ChrW(10))
                        End If
                    End While

                    output = out.ToString

                    ' The rewritten text goes back beside the source as <name>.sr_ in UTF-8; the
                    ' source .srf is not changed.
                    version = _adxAdmSolution.AdxSadfsqCli.putFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & srfName & ".sr_", output, AdxServeur.ENCODING_UTF_8)

                    ' A failed write is retried once after one second. A second failure sets only
                    ' srfWarning, but that still turns the final result into the warning code.
                    If version <> AdxServeur.CST_RESPONSE_OK Then
                        Thread.Sleep(1000)
                        version = _adxAdmSolution.AdxSadfsqCli.putFile(dir_adm & "" + FSep + "" & _FldImpData & "" + FSep + "" & srfName & ".sr_", output, AdxServeur.ENCODING_UTF_8)
                        If version <> AdxServeur.CST_RESPONSE_OK Then
                            Tra.warning("Error while writing temporary srf file " & srfName & ".sr_ : " & version & ". (LibAdmAdonix.CreateSrfFiles)")
                            srfWarning = True
                        End If
                    End If

                End If

                Try
                    ' A failed cleanup of the local copy is logged and does not change the result.
                    File.Delete(temp_srf)
                Catch ex As Exception
                    Tra.error(ex)
                End Try
                srfName = srfList.ReadLine

            End While
            If srfStream IsNot Nothing Then
                srfStream.Close()
            End If

            Tra.info("Number of temporary srf files created : " & nbSrfFiles.ToString() & ". (LibAdmAdonix.CreateSrfFiles)")
            ' Leaves the client on its default timeout after the last transfer.
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        Catch objException As Exception
            ' Any exception above, for example from a too-short name, ends the method with the
            ' error code. Any .sr_ files already written stay on the server.
            Tra.error("Error : " & objException.Message & " - " & objException.Source & " (LibAdmAdonix.CreateSrfFiles)")
            erreur = "ERR_CANT_CREATE_SRF_FILES"
            Return erreur
        Finally

            ' Closes the sample reader even on the early returns inside the Try.
            If srfStream IsNot Nothing Then
                srfStream.Close()
            End If

        End Try
        ' Either flag gives the warning code, even if most files succeeded. "OK" means every
        ' listed file was read, rewritten and written.
        If srfError Or srfWarning Then
            Tra.warning("Warning : some srf files could not be processed. Please import concerned table manually in application. (LibAdmAdonix.CreateSrfFiles)")
            Return "WNG_PROCESSING_SOME_SRF_FILES"
        Else
            Tra.info("Srf files process done.(LibAdmAdonix.CreateSrfFiles)")
            Return "OK"
        End If
    End Function


End Class
