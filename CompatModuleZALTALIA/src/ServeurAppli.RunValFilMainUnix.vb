' Loads the main folder's tables into an Oracle database on a Unix server by running valfil over a
' remote command client. It first runs a preliminary valfil check through CheckValfilUnix, then
' reads two table-list files from a local Scripts directory twice: once to count the lines for
' progress logging, and once to build and send one shell script per table. Each result is judged
' by the client's response code, by stderr, and by whether valfil left a non-empty .tra trace
' file. The client stays on a long timeout for the whole load and is set back to the default on
' every normal exit, so callers see "OK", "WNG_CHECK_VALFILS", the check's error code or
' "ERR_UNKNOWN_DATABASE_TYPE".
Imports System.IO
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.Resources

Partial Public Class ServeurAppli
    'fld maindir


#Region "valfil"

    Private Function RunValFilMainUnix() As String
        ' The list files are read locally from a per-folder Scripts directory built from the
        ' server, folder name and type under the temp directory, so the path must match where
        ' those lists were generated.
        Dim AdxPtlDir = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP _
        + _FldServer + "_" + _FldName + "_APPLICATION_" + _FldType + Config.PLATFORMSEP + "Scripts"

        Dim checkValFilRet = ""
        ' Nothing is copied or loaded unless this preliminary check returns exactly "OK". Any
        ' other text is passed back unchanged as the function's result.
        checkValFilRet = CheckValfilUnix(_FldNameMain, _FldDirMain, "FILPLAT")
        If checkValFilRet <> "OK" Then
            Tra.error("Error while performing valfil test : " + checkValFilRet + ". (LibAdmLornetro.RunValFilMainUnix)")
            Tra.error("Please check file on server : " + _FldDirMain + "/FILPLAT/_valfiltest.tra. (LibAdmLornetro.RunValFilMainUnix)")
            Return checkValFilRet
        End If

        Tra.info("Valfil test performed with success. (LibAdmLornetro.RunValFilMainUnix)")
        Tra.info("Database loading... (LibAdmLornetro.RunValFilMainUnix)")

        Dim FldPath, FldSysPath As String
        FldPath = _FldDirMain + "/FILPLAT"
        FldSysPath = _FldDirMain + "/FILPLATSYS"

        Dim FileList As StreamReader
        Dim ext As String = ".dat"
        Dim isError = False
        Dim count = 0
        Dim currentCount = 0

        ' This first pass only counts lines in both list files, giving the total that drives the
        ' percentage shown while loading.
        FileList = New StreamReader(AdxPtlDir + Config.PLATFORMSEP + "_lstfil" + LCase(_MainFldName) + ".txt", System.Text.Encoding.UTF8)
        Dim line As String
        line = FileList.ReadLine
        While Not line Is Nothing
            count = count + 1
            line = FileList.ReadLine
        End While
        FileList.Close()
        FileList = New StreamReader(AdxPtlDir + Config.PLATFORMSEP + "_lstfilplatsys.txt", System.Text.Encoding.UTF8)
        line = FileList.ReadLine
        While Not line Is Nothing
            count = count + 1
            line = FileList.ReadLine
        End While
        FileList.Close()

        Tra.info(count.ToString + " tables found (LibAdmLornetro.RunValFilMainUnix)")

        ' The main list is reopened from the start to do the actual loading, now that the total is
        ' known.
        FileList = New StreamReader(AdxPtlDir + Config.PLATFORMSEP + "_lstfil" + LCase(_MainFldName) + ".txt", System.Text.Encoding.UTF8)

        ext = ".dat"
        line = FileList.ReadLine

        ' Each table's script may run valfil several times, so the long timeout is set once here
        ' and restored by setDefaultTimeout at the end and on the unknown-database exits.
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        ext = ".dat"
        Dim percent As Integer
        While Not line Is Nothing
            ' Progress is logged every count/10 tables. For example, with 45 tables the step is 4,
            ' so at currentCount 4 the line shows CInt(400/45) = 9%. Results of 0 and 100 are not
            ' logged. With fewer than 10 tables the divisor is 0, the Double Mod yields NaN and no
            ' progress line appears.
            If currentCount Mod (Int(count / 10)) = 0 Then
                percent = CInt(currentCount * 100 / count)
                Select Case percent
                    Case 0, 100
                    Case Else
                        Tra.info(currentCount.ToString + " tables loaded - " + percent.ToString + "% - " + line)
                End Select
            End If
            ' List entries may carry the extension, e.g. "ABC.dat" becomes "ABC", because every
            ' command below appends its own extension to the bare table name.
            If line.EndsWith(ext, StringComparison.Ordinal) Then line = line.Substring(0, line.Length - ext.Length)
            Dim sb As New System.Text.StringBuilder()
            Dim wtr As New System.IO.StringWriter(sb)
            ' Each script sources the installation profile and exports ADXDIR and ORACLE_SID
            ' itself, since every runCmd call starts from a fresh shell.
            wtr.Write(". {0}/.profile" + vbLf, _AdxDir)
            wtr.Write("ADXDIR={0}; ORACLE_SID={1}" + vbLf, _AdxDir, _OraSid)
            wtr.Write("export ADXDIR ORACLE_HOME ORACLE_SID" + vbLf)
            wtr.Write("cd {0}/FIL" + vbLf, _FldDirMain)
            wtr.Write(" " + vbLf)
            wtr.Write("#################################################" + vbLf)
            wtr.Write(" " + vbLf)
            wtr.Write("echo {0}@{1}" + vbLf, _FldNameMain, line)
            ' The old trace is removed first, so a leftover .tra from an earlier run cannot be
            ' mistaken for a new failure.
            wtr.Write("rm -f {0}/FIL/{1}.tra  > /dev/null 2>&1" + vbLf, _FldDirMain, line)
            ' This block runs only when the table's .fde already exists in FIL. It puts the .ora
            ' description in place as .srf and runs valfil -n and -d before the new files are
            ' copied over.
            wtr.Write("if [ -f {0}/FIL/{1}.fde ]; then" + vbLf, _FldDirMain, line)

            If UCase(_DbType) = "ORACLE" Then
                wtr.Write(" cp -f {0}/{1}.ora {2}/FIL/{1}.srf" + vbLf, FldPath, line, _FldDirMain)
            Else
                Tra.error("Unknown database type : " + _DbType + ". ( LibAdmLornetro.RunValFilMainUnix)")
                _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                FileList.Close()
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If


            ' Only {1} appears in the format, so just the table name is substituted; the folder
            ' name is concatenated directly.
            wtr.Write(" valfil -n" + " " + _FldNameMain + " {1}" + vbLf, _FldDirMain, line)
            wtr.Write(" valfil -d" + " " + _FldNameMain + " {1}" + vbLf, _FldDirMain, line)
            wtr.Write("fi" + vbLf)
            wtr.Write("" + vbLf)

            If UCase(_DbType) = "ORACLE" Then
                wtr.Write("cp -f {0}/{1}.ora {2}/FIL/{1}.srf" + vbLf, FldPath, line, _FldDirMain)
            Else
                Tra.error("Unknown database type : " + _DbType + ". ( LibAdmLornetro.RunValFilMainUnix)")
                _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If

            ' The new .dat and .fde are copied from FILPLAT into FIL unconditionally. The .cfg is
            ' copied only if it exists.
            wtr.Write("cp -f {0}/{1}.dat {2}/FIL/{1}.dat" + vbLf, FldPath, line, _FldDirMain)

            wtr.Write("cp -f {0}/{1}.fde {2}/FIL/{1}.fde" + vbLf, FldPath, line, _FldDirMain)
            wtr.Write("if [ -f {0}/{1}.cfg ]" + vbLf, FldPath, line)
            wtr.Write(" then cp -f {0}/{1}.cfg {2}/FIL/{1}.cfg" + vbLf, FldPath, line, _FldDirMain)
            wtr.Write("fi" + vbLf)
            ' valfil -s output goes to the .tra file, and cat then echoes it into stdout for the
            ' caller's capture.
            wtr.Write("valfil -s " + " {0} {1} > {2}/FIL/{1}.tra" + vbLf, _FldNameMain, line, _FldDirMain, AdxMainFil)
            wtr.Write("cat {2}/FIL/{1}.tra" + vbLf, _FldNameMain, line, _FldDirMain, AdxMainFil)

            wtr.Write("# --------------------------------------------------" + vbLf)
            Dim command As String = sb.ToString()
            Dim stdout As String = String.Empty
            Dim stderr As String = String.Empty
            checkValFilRet = _adxAdmSolution.AdxSadfsqCli.runCmd(command, stdout, stderr)

            ' Any stderr text counts as failure even when the response code is OK. The .tra size
            ' check is skipped in that case.
            If checkValFilRet <> AdxServeur.CST_RESPONSE_OK OrElse stderr <> "" Then
                Tra.error("Error while loading " + line + " table in database : " _
                          + checkValFilRet + ". (LibAdmLornetro.RunValFilMainUnix)" + vbCrLf + stderr)
                isError = True
                ' After a timeout or no-reply, the timeout is set to default and then to long
                ' again, reapplying the long timeout before the next table.
                If checkValFilRet = "ERR_TIMEOUT" OrElse checkValFilRet = "ERR_NO_REPLY" Then
                    _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

                    _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
            Else
                ' A non-empty .tra file means valfil reported something, so the table is treated
                ' as not loaded and its trace is handed to CheckValFilTrace. A failed size query
                ' is handled the same way.
                Dim traSize As Integer = 0
                checkValFilRet = _adxAdmSolution.AdxSadfsqCli.getFileSize(_FldDirMain + "/FIL/" + line + ".tra", traSize)

                If checkValFilRet <> AdxServeur.CST_RESPONSE_OK OrElse traSize > 0 Then
                    isError = True
                    Tra.warning("Warning ! Following table could not be loaded into database : " + line + ". (LibAdmLornetro.RunValFilMainUnix)")
                    CheckValFilTrace(_FldDirMain + "/FIL/" + line + ".tra")
                    _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
            End If


            line = FileList.ReadLine
            ' currentCount is not reset between the two lists, so the percentage runs across both,
            ' matching the combined count.
            currentCount = currentCount + 1
        End While
        FileList.Close()

        ' The system list uses FILPLATSYS sources and strips ".srf". Only the .ora-to-.srf copy
        ' and the optional .cfg are done here, with no .dat/.fde copies and no valfil -n/-d.
        FileList = New StreamReader(AdxPtlDir + Config.PLATFORMSEP + "_lstfilplatsys.txt", System.Text.Encoding.UTF8)
        ext = ".srf"
        line = FileList.ReadLine
        While Not line Is Nothing

            If currentCount Mod (Int(count / 10)) = 0 Then
                percent = CInt(currentCount * 100 / count)
                Select Case percent
                    Case 0, 100
                    Case Else
                        Tra.info(currentCount.ToString + " tables loaded - " + percent.ToString + "% - " + line)
                End Select
            End If
            If line.EndsWith(ext, StringComparison.Ordinal) Then line = line.Substring(0, line.Length - ext.Length)
            Dim sb As New System.Text.StringBuilder()
            Dim wtr As New System.IO.StringWriter(sb)

            wtr.Write(". {0}/.profile" + vbLf, _AdxDir)
            wtr.Write("ADXDIR={0}; ORACLE_SID={1}" + vbLf, _AdxDir, _OraSid)
            wtr.Write("export ADXDIR ORACLE_HOME ORACLE_SID" + vbLf)
            wtr.Write("cd {0}/FIL" + vbLf, _FldDirMain)
            wtr.Write(" " + vbLf)
            wtr.Write("#################################################" + vbLf)
            wtr.Write(" " + vbLf)
            wtr.Write("echo {0}@{1}" + vbLf, _FldNameMain, line)

            If UCase(_DbType) = "ORACLE" Then
                wtr.Write("cp {0}/{1}.ora {2}/FIL/{1}.srf" + vbLf, FldSysPath, line, _FldDirMain)
            Else
                Tra.error("Unknown database type : " + _DbType + ". ( LibAdmLornetro.RunValFilMainUnix)")
                _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If

            wtr.Write("if [ -f {0}/{1}.cfg ]" + vbLf, FldSysPath, line)
            wtr.Write(" then cp {0}/{1}.cfg {2}/FIL/{1}.cfg" + vbLf, FldSysPath, line, _FldDirMain)
            wtr.Write("fi" + vbLf)
            wtr.Write("rm -f {0}/FIL/{1}.tra " + vbLf, _FldDirMain, line)
            wtr.Write("valfil -s {0} {1} > {2}/FIL/{1}.tra" + vbLf, _FldNameMain, line, _FldDirMain, AdxMainFil)
            wtr.Write("cat {0}/FIL/{1}.tra " + vbLf, _FldDirMain, line)

            wtr.Write("# --------------------------------------------------" + vbLf)
            Dim command As String = sb.ToString()
            Dim stdout As String = String.Empty
            Dim stderr As String = String.Empty

            checkValFilRet = _adxAdmSolution.AdxSadfsqCli.runCmd(command, stdout, stderr)

            ' Error handling mirrors the main-list loop: stderr or a bad response counts as an
            ' error, then the .tra size is checked.
            If checkValFilRet <> AdxServeur.CST_RESPONSE_OK OrElse stderr <> "" Then
                Tra.error("Error while loading " + line + " table in database : " _
                          + checkValFilRet + ". (LibAdmLornetro.RunValFilMainUnix)" + vbCrLf + stderr)
                isError = True
                If checkValFilRet = "ERR_TIMEOUT" OrElse checkValFilRet = "ERR_NO_REPLY" Then
                    _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

                    _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If

            Else
                Dim traSize As Integer = 0
                checkValFilRet = _adxAdmSolution.AdxSadfsqCli.getFileSize(_FldDirMain + "/FIL/" + line + ".tra", traSize)

                If checkValFilRet <> AdxServeur.CST_RESPONSE_OK OrElse traSize > 0 Then
                    isError = True
                    Tra.warning("Warning ! Following table could not be loaded into database : " + line + ". (LibAdmLornetro.RunValFilMainUnix)")
                    CheckValFilTrace(_FldDirMain + "/FIL/" + line + ".tra")
                    _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If

            End If

            line = FileList.ReadLine
            currentCount = currentCount + 1
        End While
        FileList.Close()

        ' The default timeout is restored so later calls through the shared client are not left on
        ' the long timeout.
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        Tra.info("End of database load. (LibAdmLornetro.RunValFilMainUnix)")
        ' One failed table anywhere in either list is enough to return the warning code instead of
        ' "OK". Per-table details are only in the logs.
        If isError Then
            Tra.warning("Errors detected in database loading. (LibAdmLornetro.RunValFilMainUnix)")
            Return "WNG_CHECK_VALFILS"
        Else
            Tra.info("All tables loaded into database with no errors. (LibAdmLornetro.RunValFilMainUnix)")
            Return "OK"
        End If

    End Function

#End Region

End Class
