' Prepares, in a local Scripts folder under the temp directory, the files used to create or update
' an application folder: an X3APPLI.ini, a schema or user creation batch, and a main batch that
' loads every table into FIL. X3APPLI.ini is fetched from the folder first and generated only if
' that fetch fails. On creation (_bUpdate False), RunVerifSchemaBase decides whether the creation
' batch gets a create command, and FIL is emptied on the folder side through runCmd. Table lists
' are then produced with dir on the folder side, brought back with getFile and read line by line
' to write one block per table. Every step logs through Tra, and the first failing step returns
' its error string.
Imports System.IO
Imports BeldeLix.Console.Comm.Client.AdxServeur
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Partial Public Class ServeurAppli

    ''' <summary>
    ''' Returns the literal "OK" only when every step succeeds. Otherwise it returns
    ''' "ERR_UNKNOWN_DATABASE_TYPE" or the error string from RunVerifSchemaBase, createV5Roles,
    ''' runCmd or getFile. Files already written to scripts_dir stay in place on failure.
    ''' </summary>
    Private Function GenerationScriptsAppliNT() As String
        Dim StrErrMess As String

        Dim script_file_name As String
        Dim script_file As StreamWriter
        Dim scripts_dir As String
        Dim ScriptFileReader As StreamReader

        Dim sr As String
        Dim sw As String
        Dim oraSID As String
        Dim sqlSrvInstance As String
        Dim filplat_dir_NT As String
        Dim filplatsys_dir_NT As String
        Dim readerligne As String
        Dim dbbase As String
        Dim sqlBinnDir As String
        Dim Sout As String
        Dim Serr As String
        'UPGRADE_WARNING: Couldn't resolve default property of object scripts_dir. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        scripts_dir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"
        ' Unlike scripts_dir, which is joined with Config.PLATFORMSEP because it is local, these
        ' folder-side paths are always joined with backslashes because they go into Windows batch
        ' and dir commands.
        filplat_dir_NT = _FldDirMain & "\FILPLAT"
        filplatsys_dir_NT = _FldDirMain & "\FILPLATSYS"

        ' The creation batch name uses the lowercased folder name: with _FldNameMain "DEMO" it
        ' becomes "_adxcreatedemo", and ".bat" is added when the file is opened.
        script_file_name = "_adxcreate" & LCase(_FldNameMain)

        Dim srcDir As String = _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp
        'Génération du fichier X3APPLI.ini dans le sous-repertoire "Scripts" du répertoire temporaire.
        If (File.Exists(scripts_dir & Config.PLATFORMSEP & "X3APPLI.ini")) Then
            ' The old local copy is removed first, so a copy left by an earlier run cannot stand
            ' in for the one fetched or generated below.
            File.Delete((scripts_dir & Config.PLATFORMSEP & "X3APPLI.ini"))
        End If

        ' getFile copies the folder's own X3APPLI.ini into scripts_dir. Its result is compared
        ' case-insensitively with CST_RESPONSE_OK, and any other answer falls through to
        ' generating the file locally.
        Dim result As String = _adxAdmSolution.AdxSadfsqCli.getFile(_FldDirMain & "\X3APPLI.ini", scripts_dir & Config.PLATFORMSEP & "X3APPLI.ini")

        If UCase(result) = CST_RESPONSE_OK Then
            Tra.info("File X3APPLI.ini retrieved with success. (LibAdmAdonix.GenerationScripsAppliNT)")
        Else
            ' The generated file overwrites any existing file (append False) and is written with
            ' the Codage_8859_1 encoding, like every other script in this method.
            script_file = New StreamWriter(scripts_dir & Config.PLATFORMSEP & "X3APPLI.ini", False, Codage_8859_1)
            ' dbbase and oraSID feed the ini line below: "ORACLE" gives "CR Oracle" plus _DbVer
            ' with the Oracle SID, and "SQLSERVER" gives "SQL Server" with the database name
            ' _SqlBase.
            Select Case UCase(_DbType)
                Case "ORACLE"
                    dbbase = "CR" & " " & "Oracle" & _DbVer
                    oraSID = _OraSid
                Case "SQLSERVER"
                    dbbase = "SQL" & " " & "Server"
                    oraSID = _SqlBase
                Case Else
                    StrErrMess = "Unknown database type : " & _DbType & ". ( LibAdmAdonix.GenerationScripsAppliNT)"
                    Tra.error(StrErrMess)
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select

            ' Arguments 0 to 5 are server, port, folder directory, dbbase, SID or base, and folder
            ' name. With DEMO, SRV1, 1801, D:\F\DEMO, Oracle version 11 and SID ORCL, the line
            ' reads DEMO#SRV1#1801#D:\F\DEMO#CR Oracle11#X73#DEMO#ORCL#####.
            script_file.WriteLine("{5}#{0}#{1}#{2}#{3}#" & "X73" & "#{5}#{4}#####", _FldServer, _AdxPort, _FldDirMain, dbbase, oraSID, _FldNameMain)
            script_file.Close()
            Tra.info("File X3APPLI.ini retrieved with success. (LibAdmAdonix.GenerationScriptsAppli)")
        End If

        ' The schema creation batch is written only for a new folder, so an update never recreates
        ' a tablespace or empties FIL.
        If UCase(_DbType) = "ORACLE" And _bUpdate = False Then
            Tra.info("Starting creation of " & script_file_name & ".bat. (LibAdmAdonix.GenerationScripsAppliNT)")
            script_file = New StreamWriter(scripts_dir & Config.PLATFORMSEP & script_file_name & ".bat", False, Codage_8859_1)
            ' The batch loads the runtime environment through env.bat and then works from the
            ' folder's FIL directory.
            script_file.WriteLine("Call ""{0}\bin\env.bat""", _AdxDir)
            script_file.WriteLine("Cd ""{0}\FIL""", _FldDirMain)
            script_file.WriteLine(" ")
            script_file.WriteLine("Rem *****************************************************")
            script_file.WriteLine(" ")

            'Tests if the tablespace already exists:
            StrErrMess = RunVerifSchemaBase(_FldNameMain)
            ' RunVerifSchemaBase has three outcomes here. "OK" means the tablespace exists, and
            ' only a rem line is written. "ERR_USER_CREATION" means it must be created. Any other
            ' value aborts the method.
            If UCase(StrErrMess) = "OK" Then 'The tablespace already exists -> Do nothing
                Tra.info("Tablespace for folder " & _FldNameMain & " exists, it will not be created. (LibAdmAdonix.GenerationScripsAppliNT)")
                script_file.WriteLine("rem " & "Tablespace for folder " & _FldNameMain & " exists, it will not be created.")
            ElseIf UCase(StrErrMess) = "ERR_USER_CREATION" Then 'The tablespace does not exist -> Create it

                ' Versions starting with "V14" or "140" call adcrapora.bat without the role script
                ' or the %1 parameter. Every other version first runs a role script with sqlplus.
                If (_adxSolution.ComponentApplication.Version.StartsWith("V14") OrElse _adxSolution.ComponentApplication.Version.StartsWith("140")) Then
                    script_file.WriteLine("Call ""{0}\ebin\adcrapora.bat"" 250 120 {2} {2} {1} ""{0}\tmp""", _AdxDir, _OraSid, _FldNameMain)
                Else
                    ' When ebin\rolesora.sql is missing on the folder side, roles.sql in the tmp
                    ' directory is used instead, and createV5Roles below produces it. The batch
                    ' line can come first because that file is needed only when the batch is run.
                    If _adxAdmSolution.AdxSadfsqCli.isFileExist(_AdxDir & "\ebin\rolesora.sql") <> CST_RESPONSE_OK Then
                        ' %1 and %2 are parameters of the generated batch, filled in by whoever
                        ' runs it; %2 goes into the sqlplus sys connection and %1 into
                        ' adcrapora.bat.
                        script_file.Write("sqlplus ""sys/%2 as sysdba"" @{0}\tmp\roles.sql" & vbCrLf, _AdxDir)
                        script_file.Write(CrLf)


                        script_file.WriteLine("Call ""{0}\ebin\adcrapora.bat"" 250 120 {2} {2} %1 {2} {1} ""{0}\tmp""", _AdxDir, _OraSid, _FldNameMain, decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")))
                        ' createV5Roles is called at generation time. If it fails, the partly
                        ' written batch is closed and the error is returned before FIL is touched.
                        StrErrMess = createV5Roles(_AdxDir & "\tmp\roles.sql")
                        If StrErrMess <> CST_RESPONSE_OK Then
                            Tra.error("Error in creation database roles" & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)" & vbCrLf & sErr)
                            script_file.Close()
                            Return StrErrMess
                        End If
                    Else
                        ' The shipped rolesora.sql is given the folder name as its argument.
                        script_file.Write("sqlplus ""sys/%2 as sysdba"" @{0}\ebin\rolesora.sql " & _FldNameMain & CrLf, _AdxDir)
                        script_file.Write(CrLf)

                        script_file.WriteLine("Call ""{0}\ebin\adcrapora.bat"" 250 120 {2} {2} %1 {2} {1} ""{0}\tmp""", _AdxDir, _OraSid, _FldNameMain, decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")))
                    End If
                End If

                Tra.info("Tablespace for folder " & _FldNameMain & " will be created. (LibAdmAdonix.GenerationScripsAppliNT)")

                'Initialisation de la globalité du repertoire FIL
                StrErrMess = "rmdir /S /Q """ & _FldDirMain & "\FIL" & """" & vbCrLf
                StrErrMess = StrErrMess & "mkdir """ & _FldDirMain & "\FIL" & """" & vbCrLf
                ' The rmdir and mkdir commands, joined by CRLF, go to runCmd in one call. This
                ' empties FIL immediately, not when the batch runs. Success needs both
                ' CST_RESPONSE_OK and an empty Serr; any stderr output counts as failure.
                StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)
                If StrErrMess = CST_RESPONSE_OK AndAlso Serr = "" Then
                    Tra.info("Directory FIL initialized. (LibAdmAdonix.GenerationScripsAppliNT)")
                Else
                    Tra.error("Could not initialize directory """ & _FldNameMain & "\FIL" & """ : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)" & vbCrLf & Serr)
                    script_file.Close()
                    Return StrErrMess
                End If

                'Suppression de l'import odbc et oracle existant
                If _adxAdmSolution.AdxSadfsqCli.isFileExist((_FldDir & "\" & _FldImport & "\" & "adxodbc")) = CST_RESPONSE_OK Then
                    ' Each of the two import files in _FldDir\_FldImport (adxodbc, adxora) is
                    ' checked with isFileExist first, so DEL runs only on a file that is there. A
                    ' failed delete closes the batch and aborts.
                    StrErrMess = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxodbc""" & vbCrLf
                    StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)

                    If StrErrMess <> CST_RESPONSE_OK OrElse Serr <> "" Then
                        Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.RunBaseImpFldNT)" & vbCrLf & Serr)
                        script_file.Close()
                        Return StrErrMess
                    End If
                End If

                If _adxAdmSolution.AdxSadfsqCli.isFileExist((_FldDir & "\" & _FldImport & "\" & "adxora")) = CST_RESPONSE_OK Then
                    StrErrMess = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxora""" & vbCrLf
                    StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)

                    If StrErrMess <> CST_RESPONSE_OK OrElse Serr <> "" Then
                        Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.RunBaseImpFldNT)" & vbCrLf & Serr)
                        script_file.Close()
                        Return StrErrMess
                    End If
                End If
            Else
                ' Any RunVerifSchemaBase answer other than the two handled above stops generation
                ' here, after the open batch is closed.
                Tra.error("Error while detecting tablespace existence for folder " & _FldNameMain & " : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)")
                script_file.Close()
                Return StrErrMess
            End If

            script_file.WriteLine(" ")
            script_file.WriteLine("Rem *****************************************************")
            script_file.WriteLine(" ")
            script_file.Close()
            Tra.info("Creation of " & script_file_name & ".bat done. (LibAdmAdonix.GenerationScripsAppliNT)")
        End If
        ' The "SQLSERVER" counterpart writes a separate batch named after the database: with
        ' _SqlBase "DEMODB" it is DEMODB_CrUsr.bat. It follows the same check, create, clear-FIL
        ' and delete-imports sequence as the "ORACLE" branch.
        If UCase(_DbType) = "SQLSERVER" And _bUpdate = False Then

            Dim datafld As Object
            sw = ""
            ' datafld ends with a backslash so the marker file name can be appended directly in
            ' the Echo line at the end of this branch.
            datafld = _FldDirMain & "\FILPLAT" & "\"
            script_file = New StreamWriter(scripts_dir & Config.PLATFORMSEP & _SqlBase & "_CrUsr.bat", False, Codage_8859_1)
            script_file.WriteLine("Call ""{0}\bin\env.bat""", _AdxDir)

            'Tests if the user already exists:
            StrErrMess = RunVerifSchemaBase(_FldNameMain)
            ' The same RunVerifSchemaBase contract applies, but here "OK" means the database user
            ' already exists.
            If UCase(StrErrMess) = "OK" Then 'The user already exists -> Do nothing
                Tra.info("User for folder " & _MainFldName & " exists, it will not be created. (LibAdmAdonix.GenerationScripsAppliNT)")
                script_file.WriteLine("rem " & "User for folder " & _MainFldName & " exists, it will not be created.")
            ElseIf UCase(StrErrMess) = "ERR_USER_CREATION" Then 'The user does not exist -> Create it

                ' Versions starting with "V14" or "140" pass no %1 to adcrapss7.bat. Later
                ' versions pass the quoted batch parameter %1 as an extra argument.
                If (_adxSolution.ComponentApplication.Version.StartsWith("V14") OrElse _adxSolution.ComponentApplication.Version.StartsWith("140")) Then
                    'Script usage CrUsrSS7.bat Dossier Schema lecteur destination [nom du log] [Force] [Terrmin] [globuser]
                    script_file.WriteLine("Call ""{0}\ebin\adcrapss7.bat"" {2} {1} ""{0}\tmp"" {3} 100 100", _AdxDir, _SqlBase, _MainFldName, "NO")
                Else
                    script_file.WriteLine("Call ""{0}\ebin\adcrapss7.bat"" {2} {1} ""{0}\tmp"" {2} ""%1"" {3} 100 100", _AdxDir, _SqlBase, _MainFldName, "NO", decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")))
                End If

                Tra.info("User for folder " & _MainFldName & " will be created. (LibAdmAdonix.GenerationScripsAppliNT)")

                'Initialisation de la globalité du repertoire FIL
                StrErrMess = "rmdir /S /Q """ & _FldDirMain & "\FIL" & """" & vbCrLf
                StrErrMess = StrErrMess & "mkdir """ & _FldDirMain & "\FIL" & """" & vbCrLf

                ' As in the "ORACLE" branch, FIL is wiped and recreated now through runCmd, and
                ' any stderr output is treated as a failure.
                StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)
                If StrErrMess = CST_RESPONSE_OK AndAlso Serr = "" Then
                    Tra.info("Directory FIL initialized. (LibAdmAdonix.GenerationScripsAppliNT)")
                Else
                    Tra.error("Could not initialize directory """ & _FldNameMain & "\FIL" & """ : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)" & vbCrLf & Serr)
                    script_file.Close()
                    Return StrErrMess
                End If

                'Suppression de l'import odbc et sqlsvr existant
                If _adxAdmSolution.AdxSadfsqCli.isFileExist((_FldDir & "\" & _FldImport & "\" & "adxodbc")) = CST_RESPONSE_OK Then

                    StrErrMess = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxodbc""" & vbCrLf

                    StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)

                    If StrErrMess <> CST_RESPONSE_OK OrElse Serr <> "" Then
                        Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.RunBaseImpFldNT)" & vbCrLf & Serr)
                        script_file.Close()
                        Return StrErrMess
                    End If
                End If

                If _adxAdmSolution.AdxSadfsqCli.isFileExist((_FldDir & "\" & _FldImport & "\" & "adxora")) = CST_RESPONSE_OK Then

                    StrErrMess = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxora""" & vbCrLf

                    StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)

                    If StrErrMess <> CST_RESPONSE_OK OrElse Serr <> "" Then
                        Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.RunBaseImpFldNT)" & vbCrLf & Serr)
                        script_file.Close()
                        Return StrErrMess
                    End If
                End If

            Else
                ' An unexpected answer closes the batch and returns the error, so no .end marker
                ' line is written.
                Tra.error("Error while detecting user existence for folder " & _MainFldName & " : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)")
                script_file.Close()
                Return StrErrMess
            End If

            ' This is the last command of the batch: it writes the batch name into
            ' FILPLAT\DEMODB_CrUsr.end, so that file appears only if the batch got this far.
            script_file.WriteLine("Echo " & _SqlBase & "_CrUsr.bat" & " > """ & datafld & _SqlBase & "_CrUsr.end""")
            script_file.Close()
            Tra.info("Creation of " & _SqlBase & "_CrUsr.bat done. (LibAdmAdonix.GenerationScripsAppliNT)")
        End If

        'Creation du batch _adxmainfil.bat, dans le répertoire FIL
        'Les sql de creation de la base pour un dossier et les AFX sont appelés par ce batch
        Tra.info("Starting creation of _adxmainfil.bat. (LibAdmAdonix.GenerationScripsAppliNT)")
        ' The main load batch, named by AdxMainFil, is written for both creation and update and
        ' for both database types.
        script_file = New StreamWriter(scripts_dir & Config.PLATFORMSEP & AdxMainFil & ".bat", False, Codage_8859_1)

        script_file.WriteLine("Call ""{0}\bin\env.bat""", _AdxDir)
        script_file.WriteLine("Cd ""{0}\FIL""", _FldDirMain)
        script_file.WriteLine(" ")
        script_file.WriteLine("Rem *****************************************************")
        script_file.WriteLine(" ")

        'Understand list of tables by simulating a dir of the _LSTFILX3.txt
        sr = "dir """ & filplat_dir_NT & "\*.dat"" /b > """ & filplat_dir_NT & "\_lstfil" & LCase(_MainFldName) & ".txt"""


        ' The table list comes from a dir /b of FILPLAT\*.dat run on the folder side. With
        ' _MainFldName "DEMO" it lands in FILPLAT\_lstfildemo.txt, and getFile then copies it to
        ' scripts_dir. A failure on either step returns at once.
        StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(sr, Sout, Serr)

        If StrErrMess = CST_RESPONSE_OK AndAlso Serr = "" Then
            Tra.info("Tables list from FILPLAT in main folder created. (LibAdmAdonix.GenerationScripsAppliNT)")
        Else
            Tra.info("Error while creating tables list from FILPLAT in main folder : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)" & vbCrLf & Serr)
            Return StrErrMess
        End If

        StrErrMess = _adxAdmSolution.AdxSadfsqCli.getFile(filplat_dir_NT & "\_lstfil" & LCase(_MainFldName) & ".txt", scripts_dir & Config.PLATFORMSEP & "_lstfil" & LCase(_MainFldName) & ".txt")
        If (UCase(StrErrMess) <> CST_RESPONSE_OK) Then
            Tra.error("Error while retrieving tables list from FILPLAT in main folder : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)")
            Return StrErrMess
        End If

        'Lecture du fichier de liste des tables
        ScriptFileReader = New StreamReader(scripts_dir & Config.PLATFORMSEP & "_lstfil" & LCase(_MainFldName) & ".txt", System.Text.Encoding.UTF8)

        ' Each line is one bare file name from dir /b. An empty list gives a batch with only its
        ' header and footer for this section.
        readerligne = ScriptFileReader.ReadLine
        Do While readerligne IsNot Nothing
            ' Only a lowercase ".dat" suffix is dropped: "ITMMASTER.dat" gives "ITMMASTER".
            If readerligne.EndsWith(".dat", StringComparison.Ordinal) Then readerligne = readerligne.Substring(0, readerligne.Length - 4)
            ' Each table block starts by echoing folder@table, for example DEMO@ITMMASTER, and
            ' deleting the table's old .tra log in FIL.
            script_file.WriteLine("Echo {0}@{1}", _FldNameMain, readerligne)

            'Delete the old tra file
            script_file.WriteLine("del /F /Q ""{2}\FIL\{1}.tra"" > NUL 2>&1", _FldNameMain, readerligne, _FldDirMain, AdxMainFil)

            'Copy .ora in FIL 
            script_file.WriteLine("If Exist ""{0}\FIL\{1}.fde"" (", _FldDirMain, readerligne)
            ' Only the .ora file ("ORACLE") or the .ss7 file ("SQLSERVER") is copied into FIL
            ' under the .srf extension. Any other _DbType aborts generation, since the X3APPLI.ini
            ' step checks the type only when it has to generate that file.
            Select Case UCase(_DbType)
                Case "ORACLE"
                    script_file.WriteLine("Copy ""{0}\{1}.ora"" ""{2}\FIL\{1}.srf""", filplat_dir_NT, readerligne, _FldDirMain)
                Case "SQLSERVER"
                    script_file.WriteLine("Copy ""{0}\{1}.ss7"" ""{2}\FIL\{1}.srf""", filplat_dir_NT, readerligne, _FldDirMain)
                Case Else
                    StrErrMess = "Unknown database type : " & _DbType & ". ( LibAdmAdonix.GenerationScripsAppliNT)"
                    Tra.error(StrErrMess)
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select

            'Create tables structures 
            script_file.WriteLine("VALFIL -n " & _FldNameMain & " {1}", _FldDirMain, readerligne)

            'Create triggers et index
            script_file.WriteLine("VALFIL -d " & _FldNameMain & " {1}", _FldDirMain, readerligne)

            ' This closes the "If Exist .fde (" group, so the .srf copy and the VALFIL -n and -d
            ' steps run only for tables whose .fde is already in FIL.
            script_file.WriteLine(")")
            'The files could not be found so one more pass
            script_file.WriteLine("")
            ' The .srf copy is repeated outside the group, so FIL gets it even for tables whose
            ' .fde was not yet in FIL.
            Select Case UCase(_DbType)
                Case "ORACLE"
                    script_file.WriteLine("Copy ""{0}\{1}.ora"" ""{2}\FIL\{1}.srf""", filplat_dir_NT, readerligne, _FldDirMain)
                Case "SQLSERVER"
                    script_file.WriteLine("Copy ""{0}\{1}.ss7"" ""{2}\FIL\{1}.srf""", filplat_dir_NT, readerligne, _FldDirMain)
                Case Else
                    'Format is handled before

                    StrErrMess = "Unknown database type : " & _DbType & ". ( LibAdmAdonix.GenerationScripsAppliNT)"
                    Tra.error(StrErrMess)
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select

            'Copy of the DAT in FIL
            script_file.WriteLine("Copy ""{0}\{1}.dat"" ""{2}\FIL\{1}.dat""", filplat_dir_NT, readerligne, _FldDirMain)
            ' The .dat and .fde are always copied from FILPLAT, while .cfg is copied only when
            ' FILPLAT has one.
            script_file.WriteLine("Copy ""{0}\{1}.fde"" ""{2}\FIL\{1}.fde""", filplat_dir_NT, readerligne, _FldDirMain)
            script_file.WriteLine("If Exist ""{0}\{1}.cfg"" Copy ""{0}\{1}.cfg"" ""{2}\FIL\{1}.cfg""", filplat_dir_NT, readerligne, _FldDirMain)

            'Test available space in the database
            script_file.WriteLine("VALFIL -s {0} {1} > ""{2}\FIL\{1}.tra""", _FldNameMain, readerligne, _FldDirMain, AdxMainFil)
            ' VALFIL -s output goes to the table's .tra file and is then typed, so it appears both
            ' in FIL and on the batch console.
            script_file.WriteLine("type ""{2}\FIL\{1}.tra""", _FldNameMain, readerligne, _FldDirMain, AdxMainFil)
            script_file.WriteLine("Rem -----------------------------------------------------")

            ' The next line is read at the end of the loop body, so the loop stops as soon as
            ' ReadLine returns Nothing at end of file.
            readerligne = ScriptFileReader.ReadLine
        Loop
        ScriptFileReader.Close()

        script_file.WriteLine(" ")
        script_file.WriteLine("Rem *******************************************************************")
        script_file.WriteLine(" ")

        ' The second list covers FILPLATSYS\*.srf and goes into _lstfilplatsys.txt. It is produced
        ' and fetched the same way as the FILPLAT list, and its errors also abort.
        sr = "dir """ & filplatsys_dir_NT & "\*.srf"" /b > """ & filplatsys_dir_NT & "\_lstfilplatsys.txt"""

        StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(sr, Sout, Serr)
        If StrErrMess = CST_RESPONSE_OK AndAlso Serr = "" Then
            Tra.info("Tables list from FILPLATSYS in main folder created. (LibAdmAdonix.GenerationScripsAppliNT)")
        Else
            Tra.info("Error while creating tables list from FILPLATSYS in main folder : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)" & vbCrLf & Serr)
            Return StrErrMess
        End If

        'getFile for creating the script below
        StrErrMess = _adxAdmSolution.AdxSadfsqCli.getFile(filplatsys_dir_NT & "\_lstfilplatsys.txt", scripts_dir & Config.PLATFORMSEP & "_lstfilplatsys.txt")
        If (UCase(StrErrMess) <> CST_RESPONSE_OK) Then
            Tra.error("Error while retrieving tables list from FILPLATSYS in main folder : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)")
            Return StrErrMess
        End If

        'Lecture du fichier de liste des tables
        ScriptFileReader = New StreamReader(scripts_dir & Config.PLATFORMSEP & "_lstfilplatsys.txt", System.Text.Encoding.UTF8)

        ' FILPLATSYS tables get only the .srf copy, the optional .cfg and the VALFIL -s check. No
        ' .dat or .fde is copied, and VALFIL -n or -d is not run.
        readerligne = ScriptFileReader.ReadLine
        Do While readerligne IsNot Nothing
            ' The same rule applies to ".srf": "ADOCLOB.srf" gives "ADOCLOB".
            If readerligne.EndsWith(".srf", StringComparison.Ordinal) Then readerligne = readerligne.Substring(0, readerligne.Length - 4)
            script_file.WriteLine("Echo {0}@{1}", _FldNameMain, readerligne)

            Select Case UCase(_DbType)
                Case "ORACLE"
                    script_file.WriteLine("Copy ""{0}\{1}.ora"" ""{2}\FIL\{1}.srf""", filplatsys_dir_NT, readerligne, _FldDirMain)
                Case "SQLSERVER"
                    script_file.WriteLine("Copy ""{0}\{1}.ss7"" ""{2}\FIL\{1}.srf""", filplatsys_dir_NT, readerligne, _FldDirMain)
                Case Else
                    StrErrMess = "Unknown database type : " & _DbType & ". ( LibAdmAdonix.GenerationScripsAppliNT)"
                    Tra.error(StrErrMess)
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select

            script_file.WriteLine("If Exist ""{0}\{1}.cfg"" Copy ""{0}\{1}.cfg"" ""{2}\FIL\{1}.cfg""", filplatsys_dir_NT, readerligne, _FldDirMain)

            'Test available space in the database
            script_file.WriteLine("DEL /F /Q ""{2}\FIL\{1}.tra"" > NUL 2>&1", _FldNameMain, readerligne, _FldDirMain, AdxMainFil)
            script_file.WriteLine("VALFIL -s {0} {1} > ""{2}\FIL\{1}.tra""", _FldNameMain, readerligne, _FldDirMain, AdxMainFil)
            script_file.WriteLine("type ""{2}\FIL\{1}.tra""", _FldNameMain, readerligne, _FldDirMain, AdxMainFil)

            script_file.WriteLine("Rem -----------------------------------------------------")
            readerligne = ScriptFileReader.ReadLine
        Loop
        ScriptFileReader.Close()

        script_file.WriteLine(" ")
        script_file.WriteLine("Rem *******************************************************************")
        script_file.WriteLine(" ")

        ' For "SQLSERVER", the batch ends by running osql from _DbHome\binn\ on
        ' FILPLAT\<_MainFldName>_misc.sql. sqlBinnDir already ends with a backslash, so "{3}osql"
        ' forms the full path.
        If UCase(_DbType) = "SQLSERVER" Then
            sqlBinnDir = _DbHome & "\binn\"
            ' The default instance MSSQLSERVER is reached without -S. A named instance gets -S
            ' server\instance: _DbServer "SRV1" with _SqlInstance "SQL1" gives -S SRV1\SQL1.
            If _SqlInstance = "MSSQLSERVER" Then
                script_file.WriteLine("""{3}osql"" /U sa /P %1 /d {0} /i ""{1}\{4}_misc.sql""", _SqlBase, filplat_dir_NT, _FldNameMain, sqlBinnDir, _MainFldName, _SqlInternalPwd)
            Else
                sqlSrvInstance = _DbServer & "\" & _SqlInstance
                script_file.WriteLine("""{0}osql"" -S {1} /U sa /P %1 /d {2} /i ""{3}\{5}_misc.sql""", sqlBinnDir, sqlSrvInstance, _SqlBase, filplat_dir_NT, _FldNameMain, _MainFldName, _SqlInternalPwd)
            End If
        End If

        script_file.Close()
        Tra.info("Creation of _adxmainfil.bat done.(LibAdmAdonix.GenerationScripsAppliNT)")

        ' On update, only a local x3.new file holding a single space is written to scripts_dir. On
        ' creation, the folder's .users and .passwd are created or truncated to empty by "type NUL
        ' >".
        If _bUpdate Then
            script_file = New StreamWriter(scripts_dir & Config.PLATFORMSEP & "x3.new", False, Codage_8859_1)
            script_file.Write(" ")
            script_file.Close()
        Else
            'Cree ou vide les fichiers .users et .passwd
            StrErrMess = "type NUL > """ & _FldDirMain & "\.users""" & vbCrLf
            StrErrMess = StrErrMess & "type NUL > """ & _FldDirMain & "\.passwd""" & vbCrLf
            StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)

            If StrErrMess <> CST_RESPONSE_OK OrElse Serr <> "" Then
                Tra.error("Error when creating files .users and .passwd in main folder : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)" & vbCrLf & Serr)
                Return StrErrMess
            End If
        End If

        ' X3_PUB\.users under _FldDir is emptied in both cases, and a failure there is logged with
        ' Tra.info but still returned as an error.
        StrErrMess = "type NUL > """ & _FldDir & "\X3_PUB" & "\.users""" & vbCrLf

        StrErrMess = _adxAdmSolution.AdxSadfsqCli.runCmd(StrErrMess, Sout, Serr)

        If StrErrMess <> CST_RESPONSE_OK OrElse Serr <> "" Then
            Tra.info("Error when creating file .users in X3_PUB : " & StrErrMess & ". (LibAdmAdonix.GenerationScripsAppliNT)" & vbCrLf & Serr)
            Return StrErrMess
        End If

        ' This is reached only after every step above succeeded.
        Return "OK"

    End Function

End Class
