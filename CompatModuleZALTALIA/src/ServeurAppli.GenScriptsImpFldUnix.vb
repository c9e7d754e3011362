' Builds the Unix scripts that import a folder onto an application server, then copies them to the
' server and updates the folder's APL.ini. A shell script (_adxcreateuser.sh) is written locally;
' when not in update mode, it creates the Oracle schema with adcrap if the tablespace check asks
' for it. Remote listings of the .dat and .seq files are made with runCmd and pulled back with
' getFile. RecupSeqValUnix then matches each table in those listings to its sequence value, and
' the result drives a SQL script that recreates the sequences plus a shell wrapper that runs it
' with sqlplus. The three files are copied into the import data directory and given mode 775, the
' adxmother lines of APL.ini are replaced, and .users and .passwd are touched. The function
' returns "OK" or the first error code met, and after each long transfer the remote client's
' timeout is set back to its default.
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Comm.Client
Partial Public Class ServeurAppli


    Private Function GenScriptsImpFldUnix() As String
        Dim file As System.IO.StreamWriter
        Dim fileName As String
        Dim ResultImport As String
        Dim ResultSeq As String
        Dim TempDir As String

        Dim FileReader As System.IO.StreamReader
        Dim LineRead As String
        Dim LineSeq As String
        Dim CmdLine As String
        Dim stdOut As String
        Dim stdErr As String
        Dim result As String
        Dim CmdResult As String
        Dim dirFil As String
        Dim StrResult As System.IO.StringReader
        Dim APLIni As String
        Dim Users As ArrayList
        Dim fieldName As String
        Dim ImportName As String
        Dim seqName As String
        Dim LstcurFil As String
        Dim LstcurSeqFil As String
        Dim LstcurSeqSh As String

        ' Every generated file is first written under this local folder, named from server, folder
        ' name and type, for example <temp>\Components\SRV_DEMO_APPLICATION_X\Scripts. Local paths
        ' use Config.PLATFORMSEP, while remote paths below are joined with "/".
        TempDir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"
        ImportName = "_adx" & LCase(_FldImport) & "fil" 'Scripts
        fileName = "_adxcreateuser" 'Scripts
        ' CmdResult is the remote import data directory; the listings are produced here and the
        ' generated scripts are copied here.
        CmdResult = _FldDir & "/" & _FldImport & "/" & _FldImpData
        LstcurFil = "_lstfil" & LCase(_FldImport) & ".txt" 'Scripts
        dirFil = _FldDir & "/" & _FldImport
        seqName = "_adx" & LCase(_FldImport) & "seq" 'Scripts
        LstcurSeqFil = "_lstfilseq" & LCase(_FldImport) & ".txt"
        LstcurSeqSh = "_lstfilseq" & LCase(_FldImport) & ".sh" 'Scripts
        ' ResultImport is set to "OK" here and is what the function returns at its end.
        ResultImport = ("OK")

        'Creation du fichier dans le dossier d'administration
        Tra.info("Starting creation of " & fileName & ".sh. (LibAdmAdonix.GenScriptsImpFldUnix)")
        ' Opened with Codage_8859_1, overwriting any earlier copy; every line ends with vbLf
        ' because the script runs on Unix.
        file = New System.IO.StreamWriter( _
        TempDir & Config.PLATFORMSEP & fileName & ".sh", False, Codage_8859_1)
        ' The script header sources the profile under _AdxDir and exports ADXDIR and ORACLE_SID,
        ' so the commands that follow run in that environment from the data directory.
        file.Write(". {0}/.profile" & vbLf, _AdxDir)
        file.Write("ADXDIR={0}; ORACLE_SID={1}" & vbLf, _AdxDir, _OraSid)
        file.Write("export ADXDIR ORACLE_SID" & vbLf)
        file.Write("cd {0}" & vbLf, CmdResult)
        file.Write(" " & vbLf)
        file.Write("#################################################" & vbLf)
        file.Write(" " & vbLf)
        ' In update mode the schema step is skipped, and _adxcreateuser.sh holds only the
        ' environment header and separators.
        If Not _bUpdate Then


            ' Only ORACLE is handled; any other type returns ERR_UNKNOWN_DATABASE_TYPE.
            Select Case UCase(_DbType)
                Case "ORACLE"
                    'Conditions pour passer le script suivant, controle d'existence des tablespaces
                    'Verification de l'existence des tablespaces

                    result = RunVerifSchemaBase(_FldImport)

                    ' RunVerifSchemaBase decides the branch: "OK" means the tablespace exists and
                    ' nothing is added, "ERR_USER_CREATION" adds schema creation, and any other
                    ' value aborts with that value.
                    If UCase(result) = "OK" Then
                        Tra.info("Tablespace for folder " & _FldImport & " exists. (LibAdmAdonix.GenerationScriptsAppliUnix)")

                    ElseIf UCase(result) = "ERR_USER_CREATION" Then
                        Tra.info("Tablespace for folder " & _FldImport & " will be created. (LibAdmAdonix.GenerationScriptsAppliUnix)")


                        ' For a V14 or 140 application version adcrap gets no -p option; {1} is
                        ' the folder used twice, {2} and {3} are the data and index sizes, so
                        ' folder DEMO gives ".../ebin/adcrap -d <dat> -i <idx> DEMO DEMO".
                        If _adxSolution.ComponentApplication.Version.StartsWith("V14") OrElse _adxSolution.ComponentApplication.Version.StartsWith("140") Then
                            file.Write("{0}/ebin/adcrap -d {2} -i {3} {1} {1}" & vbLf, _AdxDir, _FldImport, _
                            _ImpOraSizDat, _ImpOraSizIdx)
                            'Concernant le dossier DOS des dev.
                        ElseIf _FldImport <> _DosDOS Then
                            ' For other versions the script passes its own first argument $1 as -p
                            ' and _FldNameMain as -r; -o with _DosDOS is added only when the
                            ' imported folder is not _DosDOS itself.
                            file.Write("{0}/ebin/adcrap -p $1 -r {5} -o {6} -d {2} -i {3} {1} {1}" & vbLf, _AdxDir, _FldImport, _
                        _ImpOraSizDat, _ImpOraSizIdx, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")), _FldNameMain, _DosDOS)
                        Else
                            file.Write("{0}/ebin/adcrap -p $1 -r {5} -d {2} -i {3} {1} {1}" & vbLf, _AdxDir, _FldImport, _
                        _ImpOraSizDat, _ImpOraSizIdx, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")), _FldNameMain)
                        End If

                        'Suppression des anciens fichiers du dossier FIL
                        CmdLine = "rm -rf " & dirFil & "/FIL" & vbLf
                        CmdLine = CmdLine & "mkdir " & dirFil & "/FIL" & vbLf
                        result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
                        If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
                        Tra.error("Could not initialize directory """ & dirFil & "/FIL"" : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
                            file.Close()
                            Return result
                        End If
                        Tra.info("Directory FIL initialized. (LibAdmAdonix.GenScriptsImpFldUnix)")

                        ' adxodbc and adxora are removed only when isFileExist reports them, so rm
                        ' runs only on files that are there.
                        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir & "/" & _FldImport & "/adxodbc") = AdxServeur.CST_RESPONSE_OK Then
                            CmdLine = "rm -f " & _FldDir & "/" & _FldImport & "/adxodbc" & vbLf
                            result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
                            If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
                                Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
                                file.Close()
                                Return result
                            End If
                        End If

                        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir & "/" & _FldImport & "/adxora") = AdxServeur.CST_RESPONSE_OK Then
                            CmdLine = "rm -f " & _FldDir & "/" & _FldImport & "/adxora" & vbLf
                            result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
                            If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
                                Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
                                file.Close()
                                Return result
                            End If
                        End If

                    Else
                        Tra.error("Error while detecting tablespace existence for folder " & _FldImport & " : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
                        file.Close()
                        Return result
                    End If


                Case Else
                    Tra.error("Unknown database type : " & _DbType & ". ( LibAdmAdonix.GenScriptsImpFldUnix)")
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select
        End If
        file.Write(" " & vbLf)
        file.Write("#################################################" & vbLf)
        file.Write(" " & vbLf)
        ' The script is closed here so that it is complete on disk before it is copied to the
        ' server further down.
        file.Close()
        Tra.info("Creation of " & fileName & ".sh done. (LibAdmAdonix.GenScriptsImpFldUnix)")

        'Listing des fichiers du dossier remote d'import
        CmdLine = "cd " & CmdResult & Chr(10) & "ls *.dat > " & LstcurFil
        ' Chr(10) separates the two commands sent in one runCmd call; ls *.dat writes one data
        ' file name per line into LstcurFil inside the data directory.
        result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
        If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
            Tra.error("Error while creating tables list for folder to import : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
            Return result
        End If
        Tra.info("Tables list for folder to import created. (LibAdmAdonix.GenScriptsImpFldUnix)")

        ' Recupere le listing de tables du dossier d'import
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        ' The listing is fetched under the long timeout, and the default is restored on both the
        ' failure and the success path.
        result = _adxAdmSolution.AdxSadfsqCli.getFile(CmdResult & "/" & LstcurFil, TempDir & Config.PLATFORMSEP & LstcurFil)
        If UCase(result) <> "OK" Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while retrieving tables list for folder to import : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
            Return result
        End If
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        If ResultImport <> "OK" Then
            Return ResultImport
        End If
        Tra.info("Creation of " & ImportName & ".sh done. (LibAdmAdonix.GenScriptsImpFldUnix)")

        'Listing des sequences du dossier remote d'import
        CmdLine = "cd " & CmdResult & Chr(10) & "grep -n ""[0-9]"" *.seq > " & LstcurSeqFil
        ' grep -n with a digit pattern over the .seq files writes every line holding a number,
        ' prefixed by grep with its line number, and with the file name when there are several
        ' files. The local copy of this listing is handed to RecupSeqValUnix with each table name.
        result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
        If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
            Tra.error("Error while creating tables list for folder to import : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
            Return result
        End If
        Tra.info("Tables list for folder to import created. (LibAdmAdonix.GenScriptsImpFldUnix)")

        ' Recupere le listing de seq du dossier d'import
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        result = _adxAdmSolution.AdxSadfsqCli.getFile(CmdResult & "/" & LstcurSeqFil, TempDir & Config.PLATFORMSEP & LstcurSeqFil)
        If UCase(result) <> "OK" Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while retrieving tables sequences list for folder to import : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
            Return result
        End If
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        Tra.info("Starting creation of " & seqName & ".sql. (LibAdmAdonix.GenScriptsImpFldUnix)")
        file = New System.IO.StreamWriter( _
        TempDir & Config.PLATFORMSEP & seqName & ".sql", False, Codage_8859_1)

        ' The .dat listing drives the SQL: each line names one table whose sequence is rebuilt.
        FileReader = New System.IO.StreamReader(TempDir & Config.PLATFORMSEP & LstcurFil, Codage_8859_1)

        LineSeq = FileReader.ReadLine
        ResultSeq = ("")
        While Not (LineSeq Is Nothing)
            ' Only the ".dat" suffix is dropped; "STOJOU.dat" becomes "STOJOU", which is then used
            ' for the SEQ_ name and the sequence lookup.
            If LineSeq.EndsWith(".dat", StringComparison.Ordinal) Then LineSeq = LineSeq.Substring(0, LineSeq.Length - 4)
            LineSeq = UCase(LineSeq)
            ResultSeq = RecupSeqValUnix(TempDir & Config.PLATFORMSEP & LstcurSeqFil, LineSeq)
            ' For a found value the sequence is dropped and recreated in schema _FldImport. For
            ' example, STOJOU with value 1250 gives "create sequence DEMO.SEQ_STOJOU INCREMENT BY
            ' 1 START WITH 1250;". A table with no value stops the whole run with
            ' ERR_SEQNUMBER_NOT_FOUND.
            If ResultSeq <> "WNG_SEQNUMBER_NOT_FOUND" Then
                file.Write("/* Update sequence table for {0} */" & vbLf, LineSeq)
                file.Write("drop sequence {0}.SEQ_{1};" & vbLf, _FldImport, LineSeq)
                file.Write("commit;" & vbLf)
                'Sequence 1 for special SVG
                If (_NoSVGData = True) AndAlso Not (_UseDBImp = True) Then
                    ' When _NoSVGData is set and _UseDBImp is not, each sequence restarts at 1
                    ' whatever the listing holds.
                    ResultSeq = 1
                End If
                file.Write("create sequence {0}.SEQ_{1} INCREMENT BY 1 START WITH {2};" & vbLf, _FldImport, LineSeq, ResultSeq)
                file.Write("commit;" & vbLf)

                ' The grant target follows the runtime version: V140 or 140 grants select to
                ' USER_ADONIX and ADMIN_ADONIX, others to <_FldNameMain>_ADX_SYS.
                If _adxSolution.ComponentRuntimeMain.Version.StartsWith("V140") OrElse _adxSolution.ComponentRuntimeMain.Version.StartsWith("140") Then
                    file.Write("grant select on {0}.SEQ_{1} to USER_ADONIX;" & vbLf, _FldImport, LineSeq)
                    file.Write("commit;" & vbLf)
                    file.Write("grant select on {0}.SEQ_{1} to ADMIN_ADONIX;" & vbLf, _FldImport, LineSeq)
                    file.Write("commit;" & vbLf)
                    file.Write(vbLf)
                Else
                    file.Write("grant select on {0}.SEQ_{1} to {2}_ADX_SYS;" & vbLf, _FldImport, LineSeq, _FldNameMain)
                    file.Write("commit;" & vbLf)
                End If
                ' The next table is read only on this branch, since the not-found branch leaves
                ' the loop by returning.
                LineSeq = FileReader.ReadLine
            Else
                Tra.error("Error while retrieving tables sequence number in " & LstcurSeqFil & " for table : " & LineSeq & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
                Return "ERR_SEQNUMBER_NOT_FOUND"

            End If
        End While
        FileReader.Close()

        'Mise à jour du parametre HISDOS et TYPDBA
        '***********************************************************************************
        If _adxSolution.ComponentRuntimeMain.Version.StartsWith("V14") OrElse _
        _adxSolution.ComponentRuntimeMain.Version.StartsWith("14") OrElse _
         _adxSolution.ComponentRuntimeMain.Version.StartsWith("V15") OrElse _
         _adxSolution.ComponentRuntimeMain.Version.StartsWith("15") OrElse _
         _adxSolution.ComponentRuntimeMain.Version.StartsWith("V5") Then
            ' For V14, 14, V15, 15 and V5 runtimes, ADOVAL gets TYPDBA = 1, and HISDOS gets
            ' _DosHis, or a single space when _DosHis is Nothing or empty.
            file.Write("update " & _FldImport & ".ADOVAL set VALEUR_0 = 1 Where PARAM_0 ='TYPDBA';" & vbLf)

            If _DosHis IsNot Nothing Then
                If _DosHis <> "" Then
                    file.Write("update " & _FldImport & ".ADOVAL set VALEUR_0 = '" & _DosHis & "' Where PARAM_0 ='HISDOS';" & vbLf)
                Else
                    file.Write("update " & _FldImport & ".ADOVAL set VALEUR_0 = ' ' Where PARAM_0 ='HISDOS';" & vbLf)
                End If
            Else
                file.Write("update " & _FldImport & ".ADOVAL set VALEUR_0 = ' ' Where PARAM_0 ='HISDOS';" & vbLf)
            End If

        End If

        ' The final commit and exit make sqlplus end after running the script instead of waiting
        ' for input.
        file.Write("commit;" & vbLf)
        file.Write("exit" & vbLf)

        file.Close()
        Tra.info("Creation of " & seqName & ".sql done. (LibAdmAdonix.GenScriptsImpFldUnix)")

        Select Case UCase(_DbType)
            Case "ORACLE"
                Tra.info("Starting creation of " & seqName & ".sh. (LibAdmAdonix.GenScriptsImpFldUnix)")
                file = New System.IO.StreamWriter( _
                TempDir & Config.PLATFORMSEP & seqName & ".sh", False, Codage_8859_1)
                ' The wrapper sources the profile, sets ORACLE_SID, and runs the SQL as system
                ' with the password taken from its first argument $1, from the directory where the
                ' .sql is copied.
                file.Write(". {0}/.profile" & vbLf, _AdxDir)
                file.Write("ORACLE_SID={0} ; export ORACLE_SID" & vbLf, _OraSid)
                file.Write("cd {0}" & vbLf, CmdResult)
                file.Write("sqlplus system/$1 @{0}.sql" & vbLf, seqName, _FldImport)
            Case Else
                Tra.error("Unknown database type : " & _DbType & ". ( LibAdmAdonix.GenerationScriptsAppliUnix)")
                Return "ERR_UNKNOWN_DATABASE_TYPE"
        End Select
        Tra.info("Creation of " & seqName & ".sh done. (LibAdmAdonix.GenScriptsImpFldUnix)")
        file.Close()


        ' Copie du fichier du poste vers le serveur d'applications

        result = _adxAdmSolution.AdxSadfsqCli.copyFile(TempDir & Config.PLATFORMSEP & fileName & ".sh", CmdResult & "/" & fileName & ".sh")
        ' The files are copied in this order: _adxcreateuser.sh, then the sequence .sql, then the
        ' sequence .sh, each followed by chmod 775.
        If result <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when sending file " & fileName & ".sh on application server : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
            Return result
        End If
        Tra.info("File " & fileName & ".sh sent on application server with success. (LibAdmAdonix.GenScriptsImpFldUnix)")
        ' chmod pour ce fichier 
        CmdLine = "chmod 775 " & CmdResult & "/" & fileName & ".sh"
        result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
        If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
            Tra.error("Error while granting rights on file " & fileName & ".sh : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
            ' A chmod failure on _adxcreateuser.sh returns the stderr text when runCmd itself
            ' answered OK, and the runCmd result otherwise.
            Return If(result = AdxServeur.CST_RESPONSE_OK, stdErr, result)
        End If

        ' Copie du fichier du poste vers le serveur d'applications avec les proprietes DOS
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        ' The SQL file is sent under the long timeout, which is reset before the chmod on either
        ' outcome.
        result = _adxAdmSolution.AdxSadfsqCli.copyFile(TempDir & Config.PLATFORMSEP & seqName & ".sql", CmdResult & "/" & seqName & ".sql")
        If result <> AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error when sending file " & seqName & ".sql on application server : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
            Return result
        End If
        Tra.info("File " & seqName & ".sql sent on application server with success. (LibAdmAdonix.GenerationScripsAppliNT)")
        ' chmod pour ce fichier 
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        CmdLine = "chmod 775 " & CmdResult & "/" & seqName & ".sql"
        result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
        ' For the sequence .sql a chmod failure is only logged, and processing goes on.
        If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
            Tra.error("Error while granting rights on file " & seqName & ".sql : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
        End If


        ' Copie du fichier du poste vers le serveur d'applications avec les proprietes DOS
        result = _adxAdmSolution.AdxSadfsqCli.copyFile(TempDir & Config.PLATFORMSEP & seqName & ".sh", CmdResult & "/" & seqName & ".sh")
        If result <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when sending file " & seqName & ".sh on application server : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
            Return result
        End If
        Tra.info("File " & seqName & ".sh sent on application server with success. (LibAdmAdonix.GenScriptsImpFldUnix)")
        ' chmod pour ce fichier 
        CmdLine = "chmod 775 " & CmdResult & "/" & seqName & ".sh"
        result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)
        ' The same holds for the sequence .sh: the error is logged and the APL.ini step still
        ' runs.
        If result <> AdxServeur.CST_RESPONSE_OK OrElse stdErr <> "" Then
            Tra.error("Error while granting rights on file " & seqName & ".sh : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)" & vbCrLf & stdErr)
        End If

        APLIni = ""
        LineRead = ""

        Tra.info("Reading file APL.ini. (LibAdmAdonix.GenScriptsImpFldNT)")
        ' readFile fills APLIni with the remote APL.ini text; a failure stops the run before
        ' anything is rewritten.
        result = _adxAdmSolution.AdxSadfsqCli.readFile(dirFil & "/APL.ini", APLIni)
        If result = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("File APL.ini read from server with success. (LibAdmAdonix.GenScriptsImpFldUnix)")
        Else
            Tra.error("Error when reading file " & dirFil & "/APL.ini on application server : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
            Return result
        End If
        Tra.info("Processing file APL.ini. (LibAdmAdonix.GenScriptsImpFldUnix)")
        StrResult = New System.IO.StringReader(APLIni)
        Users = New ArrayList

        ' The first line is kept as it is. The run of lines that follows, each starting with
        ' "adxmother", is collected into Users and left out of the rebuilt text. The first line
        ' that does not start that way stays in fieldName and is written back after the new
        ' entries.
        LineRead = StrResult.ReadLine & vbLf
        fieldName = StrResult.ReadLine
        While fieldName.StartsWith("adxmother")
            Users.Add(fieldName)
            fieldName = StrResult.ReadLine

        End While

        ' The new mother list depends on the folder: three entries (_DosDOS, _DosRef,
        ' _MainFldName) for any folder other than _DosDOS, and two entries (_DosRef, _MainFldName)
        ' for _DosDOS itself. A line reads, for example, adxmother(0) = "X".
        If _FldImport <> _DosDOS Then
            LineRead = LineRead & "adxmother(0) = """ & _DosDOS & """" & vbLf
            LineRead = LineRead & "adxmother(1) = """ & _DosRef & """" & vbLf
            LineRead = LineRead & "adxmother(2) = """ & _MainFldName & """" & vbLf
        Else
            LineRead = LineRead & "adxmother(0) = """ & _DosRef & """" & vbLf
            LineRead = LineRead & "adxmother(1) = """ & _MainFldName & """" & vbLf
        End If

        LineRead = LineRead & fieldName & vbLf
        ' The rest of the file is copied unchanged, with each line ending in vbLf.
        While StrResult.Peek > -1
            LineRead = LineRead & StrResult.ReadLine & vbLf
        End While

        ' The rebuilt text replaces the remote APL.ini and is written as ISO-8859-1.
        result = _adxAdmSolution.AdxSadfsqCli.putFile(dirFil & "/APL.ini", LineRead, AdxServeur.ENCODING_ISO_8859_1)
        If result <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when sending file " & dirFil & "/APL.ini on application server : " & result & ". (LibAdmAdonix.GenScriptsImpFldUnix)")
            Return result
        End If

        ' touch creates empty .users and .passwd files in the folder when they are absent; the
        ' outcome of this command does not change the returned value.
        CmdLine = "touch " & dirFil & "/.users" & vbLf
        CmdLine = CmdLine & "touch " & dirFil & "/.passwd" & vbLf
        result = _adxAdmSolution.AdxSadfsqCli.runCmd(CmdLine, stdOut, stdErr)

        Return ResultImport

    End Function

End Class
