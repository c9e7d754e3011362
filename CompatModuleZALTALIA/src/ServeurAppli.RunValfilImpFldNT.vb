' Validates each table of an import folder on a remote application server, loads its data, then
' generates and runs a database sequence script and, for Oracle, an optional dump import. It first
' requires CheckValfilNT to succeed, then switches tablespace logging off and gives the remote
' client a long timeout. The table list file is read twice: once to count entries for progress
' messages, once to build an in-memory batch script per table and run it through runCmd. Per-table
' problems only set a flag that turns the final result into a warning, while failures of the
' sequence batch or dump import return at once. Most exits restore the default timeout and switch
' logging back on.
Imports System
Imports System.IO
Imports System.Text
Imports BeldeLix.Console
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.AdxComponents
Imports System.Runtime.InteropServices

Partial Public Class ServeurAppli

#Region "Valfil NT"

    ''' <summary>
    ''' Returns "OK", "WNG_CHECK_VALFILS", "WNG_CHECK_DUMP_LOGFILE", "ERR_DATABASE_DUMP_FILE" or
    ''' "ERR_UNKNOWN_DATABASE_TYPE", or passes on the failing code from the valfil check or the
    ''' remote client.
    ''' </summary>
    Private Function RunValfilImpFldNT() As String
        Dim impCmd As String
        Dim cmd_out As String
        Dim cmd_err As String
        Dim flgTmp As String
        Dim fPrefix As String
        Dim sSeq As String
        Dim sSeqFic As String
        Dim ext As String
        Dim dicAdx As StreamReader
        Dim fic As String
        Dim fImpData As String
        Dim fLogSrvDir As String
        Dim fImpDataPath As String
        Dim fPathSql As String
        Dim sourceSchema As String
        Dim pwdSys As String
        Dim Obj_writer As StringWriter
        Dim Str_Builder As StringBuilder
        Dim Pourcentage As Integer
        Dim fname As String
        Dim bcpCmd As StringBuilder
        Dim wSqlBase As String
        Dim wSqlPwd As String
        Dim wSqlInstance As String
        Dim fPathLogImp As String
        ' Set by a casing problem, a failed remote command or a non-empty trace file for any
        ' table. It never stops the loop and is only read at the end to choose "WNG_CHECK_VALFILS"
        ' over "OK".
        Dim NoSrfNoDataErr As Boolean = False

        ' Server-side paths use hard-coded backslashes because the commands built from them run in
        ' a Windows shell on the application server.
        fImpDataPath = _FldDir & "\" & _FldImport & "\" & _FldImpData
        ' Receives the appended bcp output of every table and the output of the Oracle imp
        ' command.
        fPathLogImp = fImpDataPath & "\" & _FldImport & ".log"
        fPrefix = "_adx" & LCase(_FldImport) & "fil"
        ' Local script folder holding the table list and the sequence batch. It is built with
        ' Config.PLATFORMSEP because it is opened on this machine, and the batch is copied to the
        ' server afterwards.
        fPathSql = BeldeLix.Console.Resources.RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"


        fLogSrvDir = _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp


        ' Any answer other than "OK" is returned unchanged, before tablespace logging or the
        ' timeout have been touched.
        flgTmp = CheckValfilNT(_FldImport, _FldDir & "\" & _FldImport, _FldImpData)


        If Not flgTmp = "OK" Then
            Tra.error("Error while performing valfil test : " & flgTmp & ". (LibAdmLornetro.RunValfilImpFldNT)")
            Tra.error("Please check file on server : " & _FldDir & "\" & _FldImport & "\" & _FldImpData & "\_valfiltest.tra. (LibAdmLornetro.RunValfilImpFldNT)")
            Return flgTmp
        End If
        Tra.info("Valfil test performed with success. (LibAdmLornetro.RunValfilImpFldNT)")

        ' Logging stays off for the whole load. Most return paths below pass "Logging" to switch
        ' it back on.
        SetTableSpaceLogging("Nologging")
        Tra.info("Loading database ... (LibAdmLornetro.GenScriptsImpFldNT)")
        ' Each runCmd below runs a full table validation, so the long timeout stays in force until
        ' one of the setDefaultTimeout calls at the exits.
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        '-------------------- CALCUL DU NOMBRE DE TABLES ----------------------------------------------
        sSeq = "_lstfil" & LCase(_FldImport) & ".txt"
        fic = _FldDir & "\" & _FldImport
        ext = ".dat"

        Dim NbTable As Integer = 0
        Dim CptTable As Integer = 0

        ' The first pass only counts lines. The file is opened again for the second pass instead
        ' of being rewound.
        dicAdx = New StreamReader(fPathSql & Config.PLATFORMSEP & sSeq, Codage_8859_1)
        fname = dicAdx.ReadLine
        While Not fname Is Nothing
            NbTable = NbTable + 1
            fname = dicAdx.ReadLine
        End While
        dicAdx.Close()

        Tra.info(NbTable & " tables found (LibAdmLornetro.RunValFilMainNT)")

        '-------------- LECTURE PAR TABLE ET LOAD DE LA TABLE EN BASE-----
        ' pour chaque table
        dicAdx = New StreamReader(fPathSql & Config.PLATFORMSEP & sSeq, Codage_8859_1)
        fname = dicAdx.ReadLine
        While Not fname Is Nothing

            ' Progress is logged every Int(NbTable/10) tables. With NbTable = 50 the step is 5,
            ' and at CptTable = 10 the percentage is 1000 / 50 = 20, giving "10 tables loaded -
            ' 20%". 0% and 100% are not logged.
            If CptTable Mod (Int(NbTable / 10)) = 0 Then
                Pourcentage = ((CptTable * 100) / NbTable)

                Select Case Pourcentage
                    Case 0
                    Case 100
                    Case Else
                        Tra.info(CptTable & " tables loaded - " & Pourcentage & "% - " & fname)
                End Select
            End If

            ' The ordinal test strips only a lower-case ".dat", so fname becomes the bare table
            ' name used in every path below. An entry ending in ".DAT" keeps its suffix.
            If fname.EndsWith(ext, StringComparison.Ordinal) Then fname = fname.Substring(0, fname.Length - ext.Length)

            ' 16/03/07 : Case testing for table name
            If Not fname = fname.ToUpper Then
                ' A name that is not fully upper case skips the table and only raises the warning
                ' flag.
                Tra.warning("Wrong casing for file " & fname & ".dat, table " & fname.ToUpper & " could not be loaded !")
                NoSrfNoDataErr = True
                ' The normal advance at the bottom of the loop is bypassed by Continue While, so
                ' the next line is read and the table counted here. Without this the same entry
                ' would repeat forever.
                fname = dicAdx.ReadLine
                CptTable = CptTable + 1
                Continue While
            End If

            ' --- CREATION D'UN STREAM POUR EVITER UN FICHIER TEMPORAIRE ---------------
            Str_Builder = New StringBuilder
            ' The per-table script is assembled in memory and sent as the command text of runCmd,
            ' so no temporary batch file is written.
            Obj_writer = New StringWriter(Str_Builder)

            ' Sets up the environment with env.bat, then moves into the FIL subfolder of the
            ' import folder where the VALFIL calls work on the table files.
            Obj_writer.WriteLine("Call ""{0}\bin\env.bat""", _AdxDir)
            Obj_writer.WriteLine("Cd ""{0}\FIL""", fic)
            Obj_writer.WriteLine("Echo {0}@{1}", _FldImport, fname)

            ' Only when a .fde for the table already exists in FIL: the saved .sr_ is copied in as
            ' .srf, then VALFIL is run with -n and then -d on the table. This happens before the
            ' new files are copied over.
            Obj_writer.WriteLine("If Exist ""{0}\FIL\{1}.fde"" (", fic, fname)

            Obj_writer.WriteLine(" Copy ""{0}\{1}\{2}.sr_"" ""{0}\FIL\{2}.srf""", fic, _FldImpData, fname)
            Obj_writer.WriteLine(" VALFIL -n " & _FldImport & " {1}", fic, fname)
            Obj_writer.WriteLine(" VALFIL -d " & _FldImport & " {1}", fic, fname)

            Obj_writer.WriteLine(")")
            Obj_writer.WriteLine("")

            ' With _NoSVGData the data copy is replaced by a REM line, so only the structure files
            ' reach FIL.
            If (_NoSVGData = True) Then
                Obj_writer.WriteLine("REM NODATA", fImpDataPath, fname, fic)
            Else
                Obj_writer.WriteLine("Copy ""{0}\{1}.dat"" ""{2}\FIL\{1}.dat""", fImpDataPath, fname, fic)
            End If

            ' The .fde and the .sr_ (renamed .srf) are always taken from the import data
            ' subfolder. The .cfg is copied only when present.
            Obj_writer.WriteLine("Copy ""{0}\{1}\{2}.fde"" ""{0}\FIL\{2}.fde""", fic, _FldImpData, fname)
            Obj_writer.WriteLine("Copy ""{0}\{1}\{2}.sr_"" ""{0}\FIL\{2}.srf""", fic, _FldImpData, fname)
            Obj_writer.WriteLine("If Exist ""{0}\{1}.cfg"" Copy ""{0}\{1}.cfg"" ""{2}\FIL\{1}.cfg""", fImpDataPath, fname, fic)

            ' The old trace is removed first so that the size checked after runCmd reflects only
            ' this run.
            Obj_writer.WriteLine("DEL /F /Q {0}\FIL\{1}.tra > NUL 2>&1", fic, fname)

            ' These two lines exclude each other. The presence of <table>.srf.v130 in the import
            ' data folder adds the -a option. Both send output to FIL\<table>.tra, which is
            ' inspected after the command.
            Obj_writer.WriteLine("IF NOT EXIST {4}\{1}.srf.v130 " & valfilCmd & "-s {0} {1} > {2}\FIL\{1}.tra", _FldImport, fname, fic, fPrefix, fImpDataPath)
            Obj_writer.WriteLine("IF EXIST {4}\{1}.srf.v130 " & valfilCmd & "-s -a {0} {1} > {2}\FIL\{1}.tra", _FldImport, fname, fic, fPrefix, fImpDataPath)

            ' Echoes the trace into the command output returned in cmd_out.
            Obj_writer.WriteLine("TYPE {0}\FIL\{1}.tra", fic, fname)

            ' The .sr_ and .srf.v130 files in the import data folder are deleted after use, so
            ' running the loop again will not find them there.
            Obj_writer.WriteLine("Del /F /Q ""{0}\{1}\{2}.sr_"" > NUL 2>&1", fic, _FldImpData, fname)
            Obj_writer.WriteLine("Del /F /Q ""{0}\{1}\{2}.srf.v130"" > NUL 2>&1", fic, _FldImpData, fname)

            Obj_writer.WriteLine(" ")

            ' For SQL Server a bcp line is added per table, loading <table>.dmp with the
            ' <table>.fmt format file. For Oracle the dump is imported once, after the loop.
            If _UseDBImp = True Then

                ' chargement des tables par BCP
                If UCase(_DbType) = "SQLSERVER" Then
                    wSqlBase = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlbase")
                    ' The settings are read again from the component dictionary for each table.
                    ' The stored sa password is passed through decryptPasswd before it goes on the
                    ' bcp command line.
                    wSqlPwd = Comm.Client.AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd"))
                    wSqlInstance = _adxSolution.ComponentDatabase.dictionnaryGet("database.adonix.sqlinstance")

                    bcpCmd = New StringBuilder
                    bcpCmd.Append("""").Append(_DbHome).Append("\Binn\bcp.exe"" ")
                    ' The target is base.schema.table, with the import folder name used as the
                    ' schema. For example, base DB1, folder ABC and table ITM give "DB1.ABC.ITM".
                    bcpCmd.Append("""").Append(wSqlBase).Append(".").Append(_FldImport).Append(".").Append(fname).Append(""" ")

                    bcpCmd.Append("in """).Append(fImpDataPath).Append("\").Append(fname).Append(".dmp"" ")
                    bcpCmd.Append("-f """).Append(fImpDataPath).Append("\").Append(fname).Append(".fmt"" ")
                    bcpCmd.Append("-U ""sa"" -P """).Append(wSqlPwd).Append(""" ")
                    ' The server is addressed as server\instance, for example "SRV1\INST1".
                    bcpCmd.Append("-S """).Append(_adxSolution.ComponentDatabase.ServerName).Append("\").Append(wSqlInstance).Append(""" ")
                    ' ">>" appends, so every table's bcp output accumulates in the one import log.
                    bcpCmd.Append(" >> ").Append(fPathLogImp).Append(" 2>&1 ")

                    Obj_writer.WriteLine(bcpCmd.ToString)
                    Obj_writer.WriteLine(" ")
                End If
            End If

            impCmd = Str_Builder.ToString

            ' runCmd returns a response code and fills cmd_out and cmd_err with the remote output.
            flgTmp = _adxAdmSolution.AdxSadfsqCli.runCmd(impCmd, cmd_out, cmd_err)

            ' Any text on stderr counts as a failure even when the response is OK. The table is
            ' flagged and the loop goes on with the next one.
            If Not flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK OrElse Not cmd_err = "" Then
                Tra.warning("Warning ! While loading " & fname & " table in database : " & flgTmp & ". (LibAdmLornetro.RunValFilImpFldNT)" & vbCrLf & cmd_err)
                NoSrfNoDataErr = True

                ' After a timeout or no reply, the timeout is reset to the default and set long
                ' again, so the next table's command starts with the long timeout applied.
                If flgTmp = "ERR_TIMEOUT" OrElse flgTmp = "ERR_NO_REPLY" Then
                    _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
            Else
                'cas erreur : échec envoi fichier dmp : 
                ' sauf si il existe un fichiers [nomfichier].tra avec une taille positive dans le répertoire correspondant
                ' vérification de l'existence du fichiers .tra
                Dim L_taille As Integer = 0
                ' On success the trace size decides the outcome. A non-empty .tra, or a failed
                ' size query, marks the table as not loaded and reports the trace through
                ' CheckValFilTrace.
                flgTmp = _adxAdmSolution.AdxSadfsqCli.getFileSize(fic & "\FIL\" & fname & ".tra", L_taille)
                If Not flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK OrElse L_taille > 0 Then
                    NoSrfNoDataErr = True
                    Tra.warning("Warning ! Following table could not be loaded into database : " & fname & ". (LibAdmLornetro.RunValFilImpFldNT)")
                    CheckValFilTrace(fic & "\FIL\" & fname & ".tra")
                    _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
                ' The trace is deleted in both cases, so no stale .tra is left for a later run.
                _adxAdmSolution.AdxSadfsqCli.runCmd("del /F /Q " & fic & "\FIL\" & fname & ".tra > NUL 2>&1", cmd_out, cmd_err)
            End If

            fname = dicAdx.ReadLine
            CptTable = CptTable + 1
        End While

        dicAdx.Close()


        Tra.info("End of database load. (LibAdmLornetro.GenScriptsImpFldNT)")

        ' Base name shared by the sequence .bat written here, the .sql expected in the import data
        ' folder and the .tra output. For example, folder "ABC" gives "_adxabcseq".
        sSeqFic = "_adx" & LCase(_FldImport) & "seq"

        Select Case UCase(_DbType)
            Case "ORACLE"
                Dim Seq_writer As StreamWriter

                ' The Oracle batch runs SQLPLUS as system, with %1 as the password. The password
                ' is supplied as the first argument when the batch is launched below.
                Seq_writer = New StreamWriter(fPathSql & "\" & sSeqFic & ".bat", False, Codage_8859_1)
                Seq_writer.WriteLine("Call ""{0}\bin\env.bat""", _AdxDir)

                ' impCmd is reused from here to accumulate the Oracle dump import command. It is
                ' run only after the sequence batch succeeds and only when _UseDBImp is set.
                impCmd = "Call """ & _AdxDir & "\bin\env.bat""" & vbCrLf

                Seq_writer.WriteLine("SQLPLUS system/%1 @{0}\{1}.sql", fImpDataPath, sSeqFic, _FldImport)

                If _UseDBImp = True Then

                    Seq_writer.WriteLine(" ")
                    Tra.info("Loading data from dump file ... (LibAdmLornetro.RunValfilImpFldNT)")
                    pwdSys = Comm.Client.AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd"))
                    'Chargement par import de dmp
                    fImpData = fImpDataPath & "\" & _FldImport
                    'Database 10G a repercuter dans le composant
                    _DbVer = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver")
                    ' On versions "10" and "11" the import tries <import>.dmp with imp first, then
                    ' <import>.pdmp with impdp, then any *.pdmp in the folder with a schema remap.
                    ' Other versions accept only <import>.dmp.
                    If _DbVer = "10" OrElse _DbVer = "11" Then
                        flgTmp = _adxAdmSolution.AdxSadfsqCli.isFileExist(fImpData & ".dmp")

                        If flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK Then
                            fImpData &= ".dmp"
                            Tra.info("Found dump file " & fImpData & " ! (LibAdmLornetro.RunValfilImpFldNT)")

                            impCmd &= "%ORACLE_HOME%\bin\imp.exe  system/" & pwdSys & " file=" _
                            & fImpData & " fromuser=" & _FldImport & " touser=" _
                            & _FldImport & " commit=yes ignore=yes grants=no > " _
                            & fPathLogImp & " 2>&1 " & vbCrLf
                        Else
                            flgTmp = _adxAdmSolution.AdxSadfsqCli.isFileExist(fImpData & ".pdmp")
                            If flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK Then
                                fImpData &= ".pdmp"
                                Tra.info("Found dump file " & fImpData & " ! (LibAdmLornetro.RunValfilImpFldNT)")
                                ' impdp needs a directory object named <import>_<impdata> that
                                ' points at the import data folder. It is created through sqlplus
                                ' from a temporary script, which is deleted right after, and the
                                ' runCmd result is not checked.
                                _adxAdmSolution.AdxSadfsqCli.putFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\dirsql.sql", "create directory " & _FldImport & "_" & _FldImpData & " as '" & fImpDataPath & "';" & vbCrLf & "exit;")
                                _adxAdmSolution.AdxSadfsqCli.runCmd(impCmd & "(echo connect system/" & pwdSys & "& echo @" & _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\dirsql.sql) | sqlplus -L /nolog", cmd_out, cmd_err)
                                _adxAdmSolution.AdxSadfsqCli.delFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\dirsql.sql")
                                impCmd &= "%ORACLE_HOME%\bin\impdp.exe  system/" & pwdSys & " logfile=" & _FldImport _
                                & ".log directory=" & _FldImport & "_" & _FldImpData & " dumpfile=" & _FldImport & ".pdmp schemas=" & _FldImport & " content=DATA_ONLY 2>&1 " & vbCrLf
                            Else
                                ' The trimmed output of "dir /b" is used whole as the dump file
                                ' name below.
                                flgTmp = _adxAdmSolution.AdxSadfsqCli.runCmd("dir /b " & fImpDataPath & "\*.pdmp", cmd_out, cmd_err)
                                'Cas pdmp chargement des donnees par un dmp d'une autre base (avec un schema different)
                                If Not flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK OrElse Not cmd_err = "" Then
                                    Tra.error("Error when searching for dump file " & flgTmp & "  ... (LibAdmLornetro.RunValfilImpFldNT)")
                                    Tra.error(cmd_out)
                                    Tra.error(cmd_err)
                                    ' The local batch writer is closed before returning, so the
                                    ' file is not left open.
                                    Seq_writer.Close()
                                    _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                                    SetTableSpaceLogging("Logging")
                                    Return "ERR_DATABASE_DUMP_FILE"
                                End If
                                cmd_out = cmd_out.Trim
                                fImpData = fImpDataPath & "\" & cmd_out
                                flgTmp = _adxAdmSolution.AdxSadfsqCli.isFileExist(fImpData)
                                If flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK Then
                                    Tra.info("Found dump file " & fImpData & " ! (LibAdmLornetro.RunValfilImpFldNT)")
                                    fImpData = cmd_out
                                    _adxAdmSolution.AdxSadfsqCli.putFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\dirsql.sql", "create directory " & _FldImport & "_" & _FldImpData & " as '" & fImpDataPath & "';" & vbCrLf & "exit;")
                                    _adxAdmSolution.AdxSadfsqCli.runCmd(impCmd & "(echo connect system/" & pwdSys & "& echo @" & _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\dirsql.sql) | sqlplus -L /nolog", cmd_out, cmd_err)
                                    _adxAdmSolution.AdxSadfsqCli.delFile(_adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\dirsql.sql")
                                    ' The source schema is the text before the first dot. For
                                    ' example, "OLD.pdmp" gives "OLD", which is remapped onto the
                                    ' import folder's schema.
                                    sourceSchema = fImpData.Split(CChar(".")).GetValue(0)
                                    impCmd &= "%ORACLE_HOME%\bin\impdp.exe  system/" & pwdSys & " logfile=" & _FldImport _
                                    & ".log directory=" & _FldImport & "_" & _FldImpData & " dumpfile=" & fImpData & " remap_schema=" & sourceSchema & ":" & _FldImport & " content=DATA_ONLY 2>&1 " & vbCrLf
                                Else
                                    Tra.error("Error when searching for dump file " & flgTmp & "  ... (LibAdmLornetro.RunValfilImpFldNT)")
                                    Tra.error(cmd_out)
                                    Seq_writer.Close()
                                    _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                                    SetTableSpaceLogging("Logging")
                                    Return "ERR_DATABASE_DUMP_FILE"
                                End If
                            End If
                        End If
                    Else
                        ' Outside versions 10 and 11 only <import>.dmp is accepted. If it is
                        ' missing, the load stops with ERR_DATABASE_DUMP_FILE.
                        fImpData &= ".dmp"
                        flgTmp = _adxAdmSolution.AdxSadfsqCli.isFileExist(fImpData)
                        If Not flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK Then
                            Tra.error("Could not find dump file " & fImpData & "  ... (LibAdmLornetro.RunValfilImpFldNT)")
                            Tra.error(flgTmp)
                            Seq_writer.Close()
                            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                            SetTableSpaceLogging("Logging")
                            Return "ERR_DATABASE_DUMP_FILE"
                        End If

                        Tra.info("Found dump file " & fImpData & " ! (LibAdmLornetro.RunValfilImpFldNT)")

                        impCmd &= "%ORACLE_HOME%\bin\imp.exe  system/" & pwdSys & " file=" _
                        & fImpData & " fromuser=" & _FldImport & " touser=" _
                        & _FldImport & " commit=yes ignore=yes grants=no > " _
                        & fPathLogImp & " 2>&1 " & vbCrLf
                    End If

                    Seq_writer.WriteLine(" ")
                End If

                Seq_writer.Close()
            Case "SQLSERVER"
                Dim writer As StreamWriter
                Dim binnDir As Object
                Dim serverInstance As Object

                writer = New StreamWriter(fPathSql & "\" & sSeqFic & ".bat", False, Codage_8859_1)
                writer.WriteLine(" ")
                binnDir = _DbHome & "\binn\"
                ' The default instance name gets no -S switch, while a named instance is addressed
                ' as server\instance. In both forms %1 carries the sa password.
                If _SqlInstance = "MSSQLSERVER" Then
                    writer.WriteLine("""{3}osql"" /U sa /P %1 /d {0} /i ""{1}\{4}.sql""", _SqlBase, fImpDataPath, _FldImport, binnDir, sSeqFic)
                Else
                    serverInstance = _DbServer & "\" & _SqlInstance
                    writer.WriteLine("""{0}osql"" -S {1} /U sa /P %1 /d {2} /i ""{3}\{5}.sql""", binnDir, serverInstance, _SqlBase, fImpDataPath, _FldImport, sSeqFic)
                End If
                writer.Close()

            ' An unknown type returns before any batch is sent. The tables loaded above stay in
            ' place.
            Case Else
                _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                Tra.error("Unknown database type : " & _DbType & ". ( LibAdmLornetro.GenerationScripsAppliNT)")
                Return "ERR_UNKNOWN_DATABASE_TYPE"
        End Select

        Tra.info("Writing " & sSeqFic & ".bat ... (LibAdmLornetro.RunValfilImpFldNT)")
        ' The batch written locally is copied to the import data folder so that it can be run
        ' there.
        flgTmp = _adxAdmSolution.AdxSadfsqCli.copyFile(fPathSql & Config.PLATFORMSEP & sSeqFic & ".bat", fImpDataPath & "\" & sSeqFic & ".bat")

        If flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK Then
            Tra.info("File " & sSeqFic & ".bat sent on application server with success. (LibAdmLornetro.GenerationScripsAppliNT)")
        Else
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error when sending file " & sSeqFic & ".bat on application server : " & flgTmp & ". (LibAdmLornetro.GenerationScripsAppliNT)")
            SetTableSpaceLogging("Logging")
            Return flgTmp
        End If


        Tra.info("Launching " & sSeqFic & ".bat ... (LibAdmLornetro.RunValfilImpFldNT)")

        ' The password is passed as the batch's first argument, after a space, and the output is
        ' redirected to <seq>.tra in the import data folder. Oracle decrypts the system password,
        ' while SQL Server uses _SqlInternalPwd.
        If UCase(_DbType) = "ORACLE" Then
            ' ATTENTION : conesrver l'espace entre le nom du fichier et le pwd
            flgTmp = """" & fImpDataPath & "\" & sSeqFic & ".bat"" " & _
                Comm.Client.AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & _
                " > """ & fImpDataPath & "\" & sSeqFic & ".tra"""
        Else
            flgTmp = """" & fImpDataPath & "\" & sSeqFic & ".bat"" " & _
               _SqlInternalPwd & _
               " > """ & fImpDataPath & "\" & sSeqFic & ".tra"""
        End If
        flgTmp = _adxAdmSolution.AdxSadfsqCli.runCmd(flgTmp, cmd_out, cmd_err)

        If Not flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while executing " & sSeqFic & ".bat : " & flgTmp & ". (LibAdmLornetro.RunValfilImpFldNT)" & vbCrLf & cmd_err)
            SetTableSpaceLogging("Logging")
            Return flgTmp
        End If
        Tra.info("Execution of " & sSeqFic & ".bat done. (LibAdmLornetro.RunValfilImpFldNT)")

        ' A successful Oracle dump import always returns "WNG_CHECK_DUMP_LOGFILE", because its
        ' per-table outcome is only in the log. The per-table flag is not consulted on this path.
        If _UseDBImp = True AndAlso UCase(_DbType) <> "SQLSERVER" Then
            Tra.info("Loading data from dump file ... (LibAdmLornetro.RunValfilImpFldNT)")
            flgTmp = _adxAdmSolution.AdxSadfsqCli.runCmd(impCmd, cmd_out, cmd_err)
            If Not flgTmp = Comm.Client.AdxServeur.CST_RESPONSE_OK Then
                _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                Tra.error("Error while loading data from dump file : " & flgTmp & ". (LibAdmLornetro.RunValfilImpFldNT)" & vbCrLf & cmd_err)
                Tra.error("Please check file " & fPathLogImp & ". (LibAdmLornetro.RunValfilImpFldNT)")
                SetTableSpaceLogging("Logging")
                Return flgTmp
            End If
            Tra.info("Execution of data loading from dump file done. (LibAdmLornetro.RunValfilImpFldNT)")
            Tra.warning("Please check file " & fPathLogImp & ". (LibAdmLornetro.RunValfilImpFldNT)")
            flgTmp = "WNG_CHECK_DUMP_LOGFILE"
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            SetTableSpaceLogging("Logging")
            Return flgTmp
        End If
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        SetTableSpaceLogging("Logging")
        ' Reached for SQL Server, or for Oracle without a dump import. Any per-table problem
        ' flagged in the loop downgrades "OK" to a warning.
        If NoSrfNoDataErr Then
            Return "WNG_CHECK_VALFILS"
        Else
            Return "OK"
        End If
    End Function

#End Region ' VALFIL NT
End Class
