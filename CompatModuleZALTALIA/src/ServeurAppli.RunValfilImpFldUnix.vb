' Loads an exported folder into the database on a Unix application server by driving remote shell
' commands through the AdxSadfsqCli client of the shared admin solution. A valfil pre-check gates
' everything, then tablespace logging is switched off and a long client timeout is set for the
' load. Each table named in a local list file gets its own generated script that stages its files
' under FIL and runs the valfil command. A sequence script runs next, then, when _UseDBImp is set,
' an Oracle dump is imported. Default timeout and logging are restored before every return that
' follows the pre-check.
Imports System.IO
Imports System.Text

Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.Modules

Partial Public Class ServeurAppli

#Region "AttributesSynchronizationRegion"
#End Region


#Region "Déclaration des Variables"

#End Region

    ' Generate valfil script for processus Lornetro
    Private Function RunValfilImpFldUnix() As String
        Dim strCmd As String
        Dim r As String
        Dim buffer As String
        Dim tablesNumber As Integer
        Dim cmpt As Integer
        Dim ctxt As Object
        Dim sr As StreamReader
        Dim LstFil As String
        Dim valFilScript As String
        Dim seqFilScript As String
        Dim sFilesAreNotListed As String
        Dim sFldImpDir As String

        ' Set when any table is skipped for casing, fails to load, or leaves a non-empty trace; it
        ' only affects the result on the non-dump path, turning "OK" into "WNG_CHECK_VALFILS".
        Dim bWngCheckValfils As Boolean

        Dim srvPath4Dat As String

        Dim mySW As StringWriter
        Dim mySB As StringBuilder

        Dim filsize As Integer
        Dim percentage As Integer

        Dim dbdir As String, dbfile As String

        Dim tmp As String
        Dim stdout As String
        Dim stderr As String

        Dim systemPwd As String

        ' Server-side folder holding the exported .dat, .cfg and dump files; every generated
        ' script cd's into it, so relative paths there resolve against it.
        sFldImpDir = _FldDir + "/" + _FldImport + "/" + _FldImpData
        valFilScript = "_adx" + LCase(_FldImport) + "fil"
        ' Local folder, not a server path, where the table list file is read from; held as Object
        ' and turned into a string with CStr when opened.
        ctxt = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"

        seqFilScript = "_adx" + LCase(_FldImport) + "seq"
        sFilesAreNotListed = "_lstfilseq" + LCase(_FldImport) + ".txt"
        sFilesAreNotListed = "_lstfilseq" + LCase(_FldImport) + ".sh"

        ' Runs before logging or timeouts are changed, so a failure here returns the check's own
        ' code with nothing to restore.
        r = CheckValfilUnix(_FldImport, _FldDir & "/" & _FldImport, _FldImpData)

        If r <> "OK" Then
            Tra.error("Error while performing valfil test : " + r + ". (LibAdmLornetro.RunValfilImpFldUnix)")
            Tra.error("Please check file on server : " + _FldDir + "/" + _FldImport + "/" + _FldImpData + "/_valfiltest.tra. (LibAdmLornetro.RunValfilImpFldUnix)")
            Return r
        Else
            Tra.info("Valfil test performed with success. (LibAdmLornetro.RunValfilImpFldUnix)")
        End If

        ' This is restored by SetTableSpaceLogging("Logging") before every return that follows.
        SetTableSpaceLogging("Nologging")
        Tra.info("Loading database ... (LibAdmLornetro.RunValfilImpFldUnix)")
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        bWngCheckValfils = False

        LstFil = "_lstfil" + LCase(_FldImport) + ".txt"
        ' Base folder of the import on the server; its FIL subfolder receives the staged .dat,
        ' .fde, .srf, .cfg and .tra files for each table.
        srvPath4Dat = _FldDir & "/" & _FldImport

        tablesNumber = 0
        cmpt = 0

        ' The list is read twice: this pass only counts lines so that the second pass can compute
        ' progress percentages.
        sr = New StreamReader(CStr(ctxt & Config.PLATFORMSEP & LstFil), Codage_8859_1)
        buffer = sr.ReadLine
        While buffer IsNot Nothing
            tablesNumber += 1
            buffer = sr.ReadLine
        End While
        sr.Close()

        Tra.info(tablesNumber & " tables found (LibAdmLornetro.RunValfilImpFldUnix)")

        sr = New StreamReader(CStr(ctxt & Config.PLATFORMSEP & LstFil), Codage_8859_1)
        buffer = sr.ReadLine
        While buffer IsNot Nothing
            ' The step is a tenth of the table count, rounded down: with 45 tables Int(4.5) is 4,
            ' so progress is checked at 0, 4, 8 and so on, and at 8 the percentage is CInt(800/45)
            ' = 18. With fewer than ten tables the divisor is 0, the floating remainder is NaN,
            ' and no progress line is written.
            If cmpt Mod Int(tablesNumber / 10) = 0 Then
                percentage = CInt(cmpt * 100 / tablesNumber)
                ' 0% and 100% are not logged, so the first table never produces a progress line.
                Select Case percentage
                    Case 0, 100
                    Case Else
                        Tra.info(cmpt & " tables loaded - " & percentage & "% - " & buffer)
                End Select
            End If

            ' List entries may carry the .dat extension; it is removed so the bare name can build
            ' the .fde, .srf, .cfg and .tra paths.
            If buffer.EndsWith(".dat", StringComparison.Ordinal) Then buffer = buffer.Substring(0, buffer.Length - 4)

            ' Only all-uppercase names are loaded; for example "itmmaster" differs from
            ' "ITMMASTER", so it is warned about and skipped while the counter still advances.
            If buffer <> buffer.ToUpper() Then
                Tra.warning("Wrong casing for file " & buffer & ".dat, table " & buffer.ToUpper() & " could not be loaded !")
                bWngCheckValfils = True
                buffer = sr.ReadLine
                cmpt += 1
            Else

                mySB = New StringBuilder
                mySW = New StringWriter(mySB)

                ' The script sets up its own environment from the profile, ADXDIR and ORACLE_SID,
                ' because each runCmd call is a separate remote command.
                mySW.Write(". {0}/.profile" & vbLf, _AdxDir)
                mySW.Write("ADXDIR={0}; ORACLE_SID={1}" & vbLf, _AdxDir, _OraSid)
                mySW.Write("export ADXDIR ORACLE_SID" & vbLf)
                mySW.Write("cd {0}" & vbLf, sFldImpDir)
                mySW.Write(" " & vbLf)
                mySW.Write("#################################################" & vbLf)
                mySW.Write(" " & vbLf)
                mySW.Write("echo {0}@{1}" & vbLf, _FldImport, buffer)
                ' The -n and -d valfil calls only run when the table's description already exists
                ' in FIL, before the new description is copied over it.
                mySW.Write("if [ -f {0}/FIL/{1}.fde ]; then" & vbLf, srvPath4Dat, buffer)
                mySW.Write(" cp -f {0}/{1}/{2}.sr_ {0}/FIL/{2}.srf" & vbLf, srvPath4Dat, _FldImpData, buffer)
                mySW.Write(" valfil -n " & _FldImport & " {1}" & vbLf, srvPath4Dat, buffer)
                mySW.Write(" valfil -d " & _FldImport & " {1}" & vbLf, srvPath4Dat, buffer)
                mySW.Write("fi" & vbLf)
                ' With _NoSVGData only a comment line is written, so the table structure is loaded
                ' without copying its data file.
                If (_NoSVGData) Then
                    mySW.Write("# NODATA" & vbLf, sFldImpDir, buffer, srvPath4Dat)
                Else
                    mySW.Write("cp -f {0}/{1}.dat {2}/FIL/{1}.dat" & vbLf, sFldImpDir, buffer, srvPath4Dat)
                End If
                mySW.Write("cp -f {0}/{1}/{2}.fde {0}/FIL/{2}.fde" & vbLf, srvPath4Dat, _FldImpData, buffer)
                mySW.Write("cp -f {0}/{1}/{2}.sr_ {0}/FIL/{2}.srf" & vbLf, srvPath4Dat, _FldImpData, buffer)
                mySW.Write("if [ -f {0}/{1}.cfg ]" & vbLf, sFldImpDir, buffer)
                mySW.Write(" then cp -f {0}/{1}.cfg {2}/FIL/{1}.cfg" & vbLf, sFldImpDir, buffer, srvPath4Dat)
                mySW.Write("fi" & vbLf)
                ' Any stale trace is removed first, because a non-empty .tra after the run is what
                ' marks the table as failed.
                mySW.Write("rm -f {0}/FIL/{1}.tra > /dev/null 2>&1" & vbLf, srvPath4Dat, buffer)

                ' The relative name is resolved inside sFldImpDir after the earlier cd; when that
                ' marker file is there, valfil gets the extra -a option.
                mySW.Write("if [ -e ""{1}.srf.v130"" ] ; then" & vbLf, srvPath4Dat, buffer)
                mySW.Write("    " & valfilCmd & " -s -a {0} {1} > {2}/FIL/{1}.tra" & vbLf, _FldImport, buffer, srvPath4Dat, valFilScript)
                mySW.Write("else" & vbLf, srvPath4Dat, buffer)
                mySW.Write("    " & valfilCmd & " -s {0} {1} > {2}/FIL/{1}.tra" & vbLf, _FldImport, buffer, srvPath4Dat, valFilScript)
                mySW.Write("fi" & vbLf, srvPath4Dat, buffer)

                mySW.Write("cat {0}/FIL/{1}.tra" & vbLf, srvPath4Dat, buffer)
                ' The staged .sr_ and .srf.v130 files are deleted after the load, so they are gone
                ' for any later run.
                mySW.Write("rm -f {0}/{1}/{2}.sr_" & vbLf, srvPath4Dat, _FldImpData, buffer)
                mySW.Write("rm -f {0}/{1}/{2}.srf.v130" & vbLf, srvPath4Dat, _FldImpData, buffer)
                mySW.Write("# --------------------------------------------------" & vbLf)

                strCmd = mySB.ToString()

                r = _adxAdmSolution.AdxSadfsqCli.runCmd(strCmd, stdout, stderr)

                ' Any stderr output counts as a failure, even when the response code is OK; the
                ' table is flagged and the loop moves on to the next entry.
                If r <> AdxServeur.CST_RESPONSE_OK OrElse stderr <> "" Then
                    Tra.error("Error while loading " + buffer + " table in database : " + r + ". (LibAdmLornetro.RunValfilImpFldUnix)" + vbCrLf + stderr)
                    bWngCheckValfils = True
                    ' On timeout or no reply the client is set back to default and then to long
                    ' again before the next table.
                    If r = "ERR_TIMEOUT" OrElse r = "ERR_NO_REPLY" Then
                        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                    End If
                Else

                    ' Success of the command alone is not enough: a trace that cannot be sized or
                    ' has content means valfil reported problems for this table.
                    filsize = 0
                    r = _adxAdmSolution.AdxSadfsqCli.getFileSize(srvPath4Dat & "/FIL/" & buffer & ".tra", filsize)
                    If r <> AdxServeur.CST_RESPONSE_OK OrElse filsize > 0 Then
                        bWngCheckValfils = True
                        Tra.warning("Warning ! Following table could not be loaded into database : " + buffer + ". (LibAdmLornetro.RunValfilImpFldUnix)")
                        CheckValFilTrace(srvPath4Dat + "/FIL/" + buffer + ".tra")
                        ' Long timeout is applied again after the trace check so the next table
                        ' still runs under it.
                        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                    End If
                    ' The trace is removed on both outcomes, so it does not remain in FIL after
                    ' this step.
                    _adxAdmSolution.AdxSadfsqCli.runCmd("rm -f " & srvPath4Dat & "/FIL/" & buffer & ".tra", stdout, stderr)
                End If

                buffer = sr.ReadLine
                cmpt += 1
            End If
        End While
        sr.Close()

        Tra.info("Launching " + seqFilScript + ".sh ... (LibAdmLornetro.RunValfilImpFldUnix)")
        ' The system password is decrypted from the component dictionary and passed as the
        ' script's first argument; the script's output is redirected to a .tra file beside it.
        strCmd = sFldImpDir & "/" & seqFilScript & ".sh" & " " & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & " > " & sFldImpDir & "/" & seqFilScript & ".tra"
        r = _adxAdmSolution.AdxSadfsqCli.runCmd(strCmd, stdout, stderr)

        ' A failure here ends the run at once; unlike the table loop, it is not downgraded to a
        ' warning.
        If r <> AdxServeur.CST_RESPONSE_OK OrElse stderr <> "" Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while executing " + seqFilScript + ".sh : " + r + ". (LibAdmLornetro.RunValfilImpFldUnix)" + vbCrLf + stderr)
            SetTableSpaceLogging("Logging")
            Return r
        Else
            Tra.info("Execution of " + seqFilScript + ".sh done. (LibAdmLornetro.RunValfilImpFldUnix)")
        End If

        ' Import de la DB
        If _UseDBImp Then
            Tra.info("Loading data from dump file ... (LibAdmLornetro.RunValfilImpFldUnix)")
            systemPwd = AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd"))
            ' Base path of the dump without extension; the extension or file name is settled by
            ' the version checks below. Import output goes to the .log path beside it.
            dbdir = srvPath4Dat & "/" & _FldImpData & "/" & _FldImport
            dbfile = srvPath4Dat & "/" & _FldImpData & "/" & _FldImport & ".log"

            ' Recherche du type de DB
            strCmd = ". " + _AdxDir & "/.profile" & vbLf

            _DbVer = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver")

            ' Versions 10 and 11 try three sources in order: a .dmp named after the schema, a
            ' .pdmp named after the schema, then any .pdmp in the data folder.
            If _DbVer = "10" OrElse _
               _DbVer = "11" Then
                r = _adxAdmSolution.AdxSadfsqCli.isFileExist(dbdir & ".dmp")

                If r = AdxServeur.CST_RESPONSE_OK Then
                    'imp old mode 10 + export year 2011 or < , dmp file
                    dbdir &= ".dmp"
                    Tra.info("Found dump file " + dbdir + " ! (LibAdmLornetro.RunValfilImpFldUnix)")
                    ' Classic imp loads the same schema into itself, commits as it goes, ignores
                    ' create errors on existing objects and skips grants.
                    strCmd &= "$ORACLE_HOME/bin/imp  system/" & systemPwd & " file=" & dbdir & " fromuser=" & _FldImport & " touser=" & _FldImport & " commit=yes ignore=yes grants=no > " & dbfile & " 2>&1" & " " & vbLf
                Else
                    'for dbver = 11 or including year export 2012 and up , pdmp file by expdp
                    r = _adxAdmSolution.AdxSadfsqCli.isFileExist(dbdir & ".pdmp")
                    If r = AdxServeur.CST_RESPONSE_OK Then
                        dbdir &= ".pdmp"
                        Tra.info("Found dump file " + dbdir + " ! (LibAdmLornetro.RunValfilImpFldUnix)")
                        ' impdp reads through a directory object named import_data, pointing at
                        ' sFldImpDir; the temporary SQL file is deleted right after sqlplus runs
                        ' it.
                        _adxAdmSolution.AdxSadfsqCli.putFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/dirsql.sql", "create directory " & _FldImport & "_" & _FldImpData & " as '" & sFldImpDir & "';" & vbCrLf & "exit;")
                        _adxAdmSolution.AdxSadfsqCli.runCmd(strCmd + "(echo connect system/" & systemPwd & "; echo @" & _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/dirsql.sql) | sqlplus -L /nolog", stdout, stderr)
                        _adxAdmSolution.AdxSadfsqCli.delFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/dirsql.sql")
                        ' Only data is imported, into tables already created by the valfil step.
                        strCmd &= "$ORACLE_HOME/bin/impdp  system/" & systemPwd & " logfile=" & _FldImport & ".log" & " directory=" & _FldImport & "_" & _FldImpData & " dumpfile=" & _FldImport & ".pdmp" & " schemas=" & _FldImport & " content=DATA_ONLY 2>&1" & " " & vbLf
                    Else
                        ' When neither named dump exists, the data folder is listed for any .pdmp,
                        ' and its trimmed output is taken as the file name.
                        r = _adxAdmSolution.AdxSadfsqCli.runCmd("cd " + sFldImpDir + vbLf + "ls -1 *.pdmp", stdout, stderr)
                        If r <> AdxServeur.CST_RESPONSE_OK OrElse stderr <> "" Then
                            Tra.error("Error when searching for dump file " + r + "  ... (LibAdmLornetro.RunValfilImpFldUnix)")
                            Tra.error(stdout)
                            Tra.error(stderr)
                            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                            SetTableSpaceLogging("Logging")
                            Return "ERR_DATABASE_DUMP_FILE"
                        End If

                        stdout = stdout.Trim()
                        dbdir = sFldImpDir & "/" & stdout
                        r = _adxAdmSolution.AdxSadfsqCli.isFileExist(dbdir)

                        If r = AdxServeur.CST_RESPONSE_OK Then
                            Tra.info("Found dump file " + dbdir + " ! (LibAdmLornetro.RunValfilImpFldUnix)")
                            dbdir = stdout
                            _adxAdmSolution.AdxSadfsqCli.putFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/dirsql.sql", "create directory " & _FldImport & "_" & _FldImpData & " as '" & sFldImpDir & "';" & vbLf & "exit;")
                            _adxAdmSolution.AdxSadfsqCli.runCmd(strCmd + "(echo connect system/" & systemPwd & "; echo @" & _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/dirsql.sql) | sqlplus -L /nolog", stdout, stderr)
                            _adxAdmSolution.AdxSadfsqCli.delFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/dirsql.sql")
                            ' The source schema is the text before the first dot of the file name:
                            ' "DEMO.pdmp" gives DEMO, which is remapped onto _FldImport.
                            tmp = dbdir.Split(".").GetValue(0)
                            strCmd &= "$ORACLE_HOME/bin/impdp  system/" & systemPwd & " logfile=" & _FldImport & ".log" & " directory=" & _FldImport & "_" & _FldImpData & " dumpfile=" & dbdir & " remap_schema=" & tmp & ":" & _FldImport & " content=DATA_ONLY 2>&1" & " " & vbLf
                        Else
                            Tra.error("Error when searching for dump file " + r + "  ... (LibAdmLornetro.RunValfilImpFldUnix)")
                            Tra.error(stdout)
                            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                            SetTableSpaceLogging("Logging")
                            Return "ERR_DATABASE_DUMP_FILE"
                        End If

                    End If
                End If
            Else
                ' Other database versions only accept the classic .dmp, and its absence ends the
                ' run with ERR_DATABASE_DUMP_FILE.
                dbdir &= ".dmp"
                r = _adxAdmSolution.AdxSadfsqCli.isFileExist(dbdir)

                If r <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Could not find dump file " + dbdir + "  ... (LibAdmLornetro.RunValfilImpFldUnix)")
                    Tra.error(r)
                    _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    SetTableSpaceLogging("Logging")
                    Return "ERR_DATABASE_DUMP_FILE"
                Else
                    Tra.info("Found dump file " + dbdir + " ! (LibAdmLornetro.RunValfilImpFldUnix)")
                    strCmd &= "$ORACLE_HOME/bin/imp  system/" & systemPwd & " file=" & dbdir & " fromuser=" & _FldImport & " touser=" & _FldImport & " commit=yes ignore=yes grants=no > " & dbfile & " 2>&1" & " " & vbLf
                End If
            End If

            Tra.info("Loading data from dump file ... (LibAdmLornetro.RunValfilImpFldUnix)")
            ' The command holds the profile line followed by the import line chosen above.
            r = _adxAdmSolution.AdxSadfsqCli.runCmd(strCmd, stdout, stderr)

            If r <> AdxServeur.CST_RESPONSE_OK Then
                _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                Tra.error("Error while loading data from dump file : " + r + ". (LibAdmLornetro.RunValfilImpFldUnix)" + vbCrLf + stderr)
                Tra.error("Please check file " + dbfile + ". (LibAdmLornetro.RunValfilImpFldUnix)")
            Else
                Tra.info("Execution of data loading from dump file done. (LibAdmLornetro.RunValfilImpFldUnix)")
                Tra.warning("Please check file " + dbfile + ". (LibAdmLornetro.RunValfilImpFldUnix)")
                ' A successful import still returns a warning, since errors are only visible in
                ' the log file; the table warnings in bWngCheckValfils are not reported on this
                ' path.
                r = "WNG_CHECK_DUMP_LOGFILE"
            End If

            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            SetTableSpaceLogging("Logging")
            Return r
        End If

        ' Reached only when no dump import was asked for; the table flag decides between the
        ' warning and "OK".
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        SetTableSpaceLogging("Logging")

        If bWngCheckValfils Then
            Return "WNG_CHECK_VALFILS"
        End If

        Return "OK"
    End Function


End Class
