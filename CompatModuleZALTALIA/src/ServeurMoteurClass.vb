' Generates SQL Server folder-creation scripts and installs the serial file on the target server,
' both as private functions of the partial ServeurMoteur class. GenAdcrapss7V140 writes a
' six-parameter batch file and a table script into a local scripts directory. It then uploads them
' through _adxAdmAdxInstall.AdxSadfsqCli, together with a dispatcher batch built in memory.
' GenSerial reads a local serial file, copies it into the server's .serialisation folder and
' creates an empty marker file named after the client number taken from that file. Both read
' instance fields of the class (paths, platform, SQL instance, password) and return a status
' string in which OK means success.
#Region "Imports"
Imports System.IO
Imports System.threading
Imports System.Text
Imports Microsoft.Win32
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces
Imports com.adonix.x3.comm.client.adonix
Imports com.adonix.tracecli

#End Region

Partial Public Class ServeurMoteur

#Region "Constantes"


#End Region

#Region "Variables"

#End Region

#Region "Methodes"
#Region "GenAdcrapss7V140"
    ''' <summary>
    ''' Returns the transfer status of ss_tables.sql when all goes well. If uploading either batch
    ''' file fails, it returns that failed status at once and ss_tables.sql is never generated. A
    ''' failed ss_tables.sql transfer is only logged, and its status is still returned.
    ''' </summary>
    Private Function GenAdcrapss7V140() As String
        Dim rep As String
        Dim resp As String
        Dim scrAdcrapss7, scrSs_Tables As StreamWriter
        Dim RepEnv As Object
        Dim S1 As String
        Dim chtmp As String
        Dim srvname As String

        ' Local staging directory for the generated files, made of the temp directory, Components,
        ' a server_name_type folder and Scripts; for example _AdxServer "S1", _AdxName "X" and
        ' _AdxType "Y" give ...\Components\S1_X_Y\Scripts. The directory must already exist,
        ' because StreamWriter throws DirectoryNotFoundException rather than creating it.
        RepEnv = BeldeLix.Console.Resources.RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"
        rep = "Tmp"


        ' Append is False, so a previous adcrapss7.bat in the staging directory is overwritten.
        ' The ISO-8859-1 encoding matches the one used for the dispatcher sent with putFile.
        scrAdcrapss7 = New StreamWriter(RepEnv & Config.PLATFORMSEP & "adcrapss7.bat", False, Codage_8859_1)


        scrAdcrapss7.WriteLine("@echo off")
        scrAdcrapss7.WriteLine("Rem ###########################################################################################")

        scrAdcrapss7.WriteLine("REM --------------------------------------------------")
        scrAdcrapss7.WriteLine("REM p1 = Folder name (ex. DEMO)")
        scrAdcrapss7.WriteLine("REM p2 = Database name (ex. Adonix)")
        scrAdcrapss7.WriteLine("REM p3 = Working path (ADXDIR\tmp)")
        scrAdcrapss7.WriteLine("REM p4 = Repartition in file groups YES/NO")
        scrAdcrapss7.WriteLine("REM p5 = Data file size if file groups")
        scrAdcrapss7.WriteLine("REM p6 = Index file size if file groups")
        scrAdcrapss7.WriteLine("REM --------------------------------------------------")
        ' Parameters one to four are always required; five and six are required only when the
        ' fourth is YES. Batch labels are case-insensitive, so goto Usage reaches the :usage label
        ' written near the end.
        scrAdcrapss7.WriteLine("if (%1)==() goto Usage")
        scrAdcrapss7.WriteLine("if (%2)==() goto Usage")
        scrAdcrapss7.WriteLine("if (%3)==() goto Usage")
        scrAdcrapss7.WriteLine("if (%4)==() goto Usage")
        scrAdcrapss7.WriteLine("if (%4)==(YES) if (%5)==() goto Usage")
        scrAdcrapss7.WriteLine("if (%4)==(YES) if (%6)==() goto Usage")

        scrAdcrapss7.WriteLine()
        ' The verification script and its log go under %ADXDIR%\tmp whatever working path is given
        ' as the third parameter, while adcrapss7.sql and ss_tables.sql go under that working
        ' path.
        scrAdcrapss7.WriteLine("set REP_TMP=%ADXDIR%\tmp")
        scrAdcrapss7.WriteLine()

        ' AdxDir is fixed into the batch now, while %3 stays a run-time parameter. ss_tables.sql
        ' must therefore already sit in ebin when the batch runs; it is uploaded at the end of
        ' this function.
        scrAdcrapss7.WriteLine("copy {0}\ebin\ss_tables.sql %3\ss_tables.sql", AdxDir)

        scrAdcrapss7.WriteLine("REM -- positionnement de la base")
        ' The single > truncates the SQL file, so every run starts a fresh script; all later
        ' echoes append with >>.
        scrAdcrapss7.WriteLine("echo use master > %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go         >> %3\adcrapss7.sql")

        ' DbVer "8" or "2000" gets stored-procedure login creation and "9" gets CREATE LOGIN
        ' syntax. Any other value writes no login statements at all, though the filegroup, user
        ' and role steps below are still generated.
        Select Case (DbVer)
            Case "8", "2000"
                scrAdcrapss7.WriteLine("REM -- cration du login")

                scrAdcrapss7.WriteLine("echo exec sp_addlogin '%1', 'tiger', '%2' >> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo sp_defaultdb '%1', '%2'		>> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")

            Case "9"
                scrAdcrapss7.WriteLine("REM -- cration du login")

                scrAdcrapss7.WriteLine("echo create login %1 with password='tiger',DEFAULT_DATABASE = %2 , CHECK_POLICY = OFF >> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
        End Select

        'Si repartition YES ==> rpartition en fichiers diffrents pour la base (creation178)
        scrAdcrapss7.WriteLine("if (%4)==(YES) goto GROUPE ")
        scrAdcrapss7.WriteLine("goto SUITE")
        ' Reached only when the fourth parameter is YES. It adds two filegroups, named after the
        ' folder with _DAT and _IDX suffixes, each holding one file in _SqlDirDat. For example,
        ' folder DEMO, database X and a fifth parameter of 500 give a file named X_DEMO_DAT.ndf of
        ' 500 MB in group DEMO_DAT.
        scrAdcrapss7.WriteLine(":GROUPE")

        scrAdcrapss7.WriteLine("REM -- modification base de donnes pour ajout ")
        scrAdcrapss7.WriteLine("echo ALTER DATABASE %2              >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo ADD FILEGROUP %1_DAT           >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")

        scrAdcrapss7.WriteLine("echo ALTER DATABASE %2              >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo ADD FILE                       >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo  ( NAME = %1_DAT,              >> %3\adcrapss7.sql")
        ' _SqlDirDat is substituted at generation time through {0}, while %1 and %2 stay batch
        ' parameters resolved when the batch runs.
        scrAdcrapss7.WriteLine("echo    FILENAME= '{0}\%2_%1_DAT.ndf', >> %3\adcrapss7.sql", _SqlDirDat)
        scrAdcrapss7.WriteLine("echo    SIZE= %5MB,                >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo    MAXSIZE=UNLIMITED,          >> %3\adcrapss7.sql")
        ' Inside a batch file %% yields a single percent sign, so the SQL receives FILEGROWTH=10%.
        scrAdcrapss7.WriteLine("echo    FILEGROWTH=10%% )            >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo TO FILEGROUP %1_DAT            >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")

        scrAdcrapss7.WriteLine("REM -- modification base de donnes pour ajout ")
        scrAdcrapss7.WriteLine("echo ALTER DATABASE %2              >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo ADD FILEGROUP %1_IDX           >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")

        scrAdcrapss7.WriteLine("echo ALTER DATABASE %2              >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo ADD FILE                       >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo  ( NAME = %1_IDX,              >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo    FILENAME= '{0}\%2_%1_IDX.ndf', >> %3\adcrapss7.sql", _SqlDirDat)
        scrAdcrapss7.WriteLine("echo    SIZE = %6MB,                >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo    MAXSIZE=UNLIMITED,        >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo    FILEGROWTH=10%% )         >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo TO FILEGROUP %1_IDX            >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine(":SUITE")

        ' Both branches join here, so the user is created inside the target database whether or
        ' not filegroups were added.
        scrAdcrapss7.WriteLine("echo use %2 						>> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")

        ' The schema is created and granted to both roles before CREATE USER names it as the
        ' default schema. That order is needed because the default_schema clause refers to a
        ' schema that must already exist.
        Select Case (DbVer)
            Case "8", "2000"
                scrAdcrapss7.WriteLine("REM -- cration du user associ au login")

                scrAdcrapss7.WriteLine("echo exec sp_adduser '%1' 			>> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
            Case "9"
                scrAdcrapss7.WriteLine("REM -- cration du user associ au login")

                scrAdcrapss7.WriteLine("echo create schema %1 			>> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("REM -- attribution de l'utilisateur aux rles ADONIX")

                scrAdcrapss7.WriteLine("echo grant alter, control on schema::%1 to USER_ADONIX >> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo grant alter, control on schema::%1 to ADMIN_ADONIX >> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo create user %1 for login %1 with default_schema=%1 >> %3\adcrapss7.sql")
                scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")

        End Select

        ' Written for every DbVer value, so role membership is requested even when neither version
        ' branch above produced a user.
        scrAdcrapss7.WriteLine("REM -- attribution de l'utilisateur aux rles ADONIX")
        scrAdcrapss7.WriteLine("echo exec sp_addrolemember 'ADMIN_ADONIX', '%1' >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo exec sp_addrolemember 'USER_ADONIX', '%1' >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("REM -- attribution de l'utilisateur aux rle db_owner")
        scrAdcrapss7.WriteLine("echo exec sp_addrolemember 'db_owner', '%1' >> %3\adcrapss7.sql")
        scrAdcrapss7.WriteLine("echo go								>> %3\adcrapss7.sql")

        scrAdcrapss7.WriteLine("REM -- verification existence du user")
        ' The per-folder verification script is truncated with a single > and then appended to, so
        ' it is rebuilt on each run.
        scrAdcrapss7.WriteLine("echo use %2 						> %REP_TMP%\show_user_%1.sql")

        scrAdcrapss7.WriteLine("echo go								>> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine()

        ' The select returns its text only when no matching SQL login user with database access
        ' exists. The log therefore contains USER NOT FOUND only on failure.
        scrAdcrapss7.WriteLine("echo select 'USER NOT FOUND : %1' as rech_user >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where not exists (select 'x' from sysusers >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where name='%1' and hasdbaccess=1  >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo and islogin=1 and issqluser=1) >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo go								>> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine()

        ' The filegroup checks are added only with the fourth parameter YES; each one reports
        ' missing storage when either the filegroup or its file is absent.
        scrAdcrapss7.WriteLine("if (%4)==(YES) goto VERIFGROUPE ")
        scrAdcrapss7.WriteLine("goto VERIFSUITE")
        scrAdcrapss7.WriteLine(":VERIFGROUPE")

        scrAdcrapss7.WriteLine("")
        scrAdcrapss7.WriteLine("echo select 'SPACE FOR STORAGE NOT FOUND : %1_DAT' as rech_dat >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where not exists (select 'x' from sysfilegroups >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where groupname='%1_DAT' ) >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo or not exists (select 'x' from sysfiles >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where name='%1_DAT' ) >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo go								>> %REP_TMP%\show_user_%1.sql")

        scrAdcrapss7.WriteLine("")
        scrAdcrapss7.WriteLine("echo select 'SPACE FOR STORAGE NOT FOUND : %1_IDX' as rech_idx >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where not exists (select 'x' from sysfilegroups >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where groupname='%1_IDX' ) >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo or not exists (select 'x' from sysfiles >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo where name='%1_IDX' ) >> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("echo go								>> %REP_TMP%\show_user_%1.sql")
        scrAdcrapss7.WriteLine("")
        scrAdcrapss7.WriteLine(":VERIFSUITE")

        scrAdcrapss7.WriteLine("REM -- ")
        scrAdcrapss7.WriteLine("REM Execution du script")
        scrAdcrapss7.WriteLine("REM ")
        ' For a named instance, osql is called by full path with -S server\instance; for example
        ' _DbServer "DB1", _SqlInstance "INST" and _DbHome "C:\SQL" give -S DB1\INST and
        ' "C:\SQL\Binn\osql".
        srvname = _DbServer & "\" & _SqlInstance
        chtmp = _DbHome & "\Binn\"
        ' Four variants are generated. The default instance MSSQLSERVER calls osql from PATH
        ' without -S, a named instance uses the path and server built above, and an empty password
        ' leaves -P with no value. The creation script always runs before the verification script
        ' writes its log.
        If SqlInternalPwd = "" Then
            If _SqlInstance = "MSSQLSERVER" Then
                scrAdcrapss7.WriteLine("osql -U sa -d %2 -i %3\adcrapss7.sql -P ")
                scrAdcrapss7.WriteLine("osql -U sa -d %2 -i %REP_TMP%\show_user_%1.sql -o %REP_TMP%\show_user_%1.log -P ")
            Else
                scrAdcrapss7.WriteLine("""{1}osql"" -U sa -S {0} -d %2 -i %3\adcrapss7.sql -P ", srvname, chtmp)
                scrAdcrapss7.WriteLine("""{1}osql"" -U sa -S {0} -d %2 -i %REP_TMP%\show_user_%1.sql -o %REP_TMP%\show_user_%1.log -P ", srvname, chtmp)
            End If
        Else
            If _SqlInstance = "MSSQLSERVER" Then
                scrAdcrapss7.WriteLine("osql -U sa -d %2 -i %3\adcrapss7.sql -P {0}", _SqlInternalPwd)
                scrAdcrapss7.WriteLine("osql -U sa -d %2 -i %REP_TMP%\show_user_%1.sql -o %REP_TMP%\show_user_%1.log -P {0}", _SqlInternalPwd)
            Else
                ' Format indexes differ from the empty-password branch: here {0} is the password,
                ' {1} the server and {2} the Binn path.
                scrAdcrapss7.WriteLine("""{2}osql"" -U sa -S {1} -d %2 -i %3\adcrapss7.sql -P {0}", _SqlInternalPwd, srvname, chtmp)
                scrAdcrapss7.WriteLine("""{2}osql"" -U sa -S {1} -d %2 -i %REP_TMP%\show_user_%1.sql -o %REP_TMP%\show_user_%1.log -P {0}", _SqlInternalPwd, srvname, chtmp)
            End If
        End If

        scrAdcrapss7.WriteLine("REM --")
        scrAdcrapss7.WriteLine("REM Excution du script de compatibilit")

        ' The same four-way choice runs ss_tables.sql last, after the user and roles exist,
        ' because its grants name ADMIN_ADONIX and USER_ADONIX.
        If SqlInternalPwd = "" Then
            If _SqlInstance = "MSSQLSERVER" Then
                scrAdcrapss7.WriteLine("osql -U sa -d %2 -i %3\ss_tables.sql -P ")
            Else
                scrAdcrapss7.WriteLine("""{1}osql"" -U sa -S {0} -d %2 -i %3\ss_tables.sql -P ", srvname, chtmp)
            End If
        Else
            If _SqlInstance = "MSSQLSERVER" Then
                scrAdcrapss7.WriteLine("osql -U sa -d %2 -i %3\ss_tables.sql -P {0}", _SqlInternalPwd)
            Else
                scrAdcrapss7.WriteLine("""{2}osql"" -U sa -S {1} -d %2 -i %3\ss_tables.sql -P {0}", _SqlInternalPwd, srvname, chtmp)
            End If
        End If

        ' This jump keeps a successful run from falling into the usage text, which is reached only
        ' from the parameter checks.
        scrAdcrapss7.WriteLine("goto fin")
        scrAdcrapss7.WriteLine(":usage")
        scrAdcrapss7.WriteLine("echo usage:")
        scrAdcrapss7.WriteLine("echo adcrapss7 p1 p2 p3 p4 p5 p6")
        scrAdcrapss7.WriteLine("echo p1 = Folder name (ex. DEMO)")
        scrAdcrapss7.WriteLine("echo p2 = Database name (ex. Adonix)")
        scrAdcrapss7.WriteLine("echo p3 = Working path (ADXDIR\tmp)")
        scrAdcrapss7.WriteLine("echo p4 = Repartition in file groups YES/NO")
        scrAdcrapss7.WriteLine("echo p5 = Data file size if file groups")
        scrAdcrapss7.WriteLine("echo p6 = Index file size if file groups")
        scrAdcrapss7.WriteLine(":fin")
        ' The writer must be closed before copyFile so its buffered content is on disk when the
        ' file is read for transfer.
        scrAdcrapss7.Close()

        ' The generated batch is stored as adcrapss7_std.bat; the name adcrapss7.bat on the server
        ' goes to the dispatcher written next.
        resp = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(RepEnv & Config.PLATFORMSEP & "adcrapss7.bat", _AdxDir & "\ebin\adcrapss7_std.bat")

        If resp = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("Creation and transfer of file adcrapss7.bat (LibAdmAdonix.GenAdcrapss7)")
        Else
            Tra.[error]("Error when sending file adcrapss7.bat : " & resp & ". (LibAdmAdonix.GenAdcrapss7)")
            Return (resp)
        End If

        '-----------------------
        ' Crer le fichier adcrapss7.bat
        '-----------------------
        S1 = ""
        ' The dispatcher uses CRLF line endings and runs adcrapss7_local.bat when that file
        ' exists, otherwise adcrapss7_std.bat, passing all six parameters on. setlocal and
        ' endlocal keep the prog variable from outliving the call.
        S1 = S1 & "@echo off" & vbCrLf
        S1 = S1 & "rem ########################################################################" & vbCrLf
        S1 = S1 & "rem # adcrapss7.bat" & vbCrLf
        S1 = S1 & "rem ########################################################################" & vbCrLf
        S1 = S1 & "rem # Creation d'une application sous SqlServer" & vbCrLf
        S1 = S1 & "rem # Ce batch est un 'aiguilleur' vers :" & vbCrLf
        S1 = S1 & "rem #   %ADXDIR%\ebin\adcrapss7_local.bat     S'il existe" & vbCrLf
        S1 = S1 & "rem #   %ADXDIR%\ebin\adcrapss7_std.bat       Sinon (livre en standard)" & vbCrLf
        S1 = S1 & "rem ########################################################################" & vbCrLf
        S1 = S1 & "setlocal" & vbCrLf
        S1 = S1 & "set prog=" & vbCrLf
        S1 = S1 & "if exist %ADXDIR%\ebin\adcrapss7_local.bat (" & vbCrLf
        S1 = S1 & "set prog=%ADXDIR%\ebin\adcrapss7_local.bat" & vbCrLf
        S1 = S1 & ") else (" & vbCrLf
        S1 = S1 & "set prog=%ADXDIR%\ebin\adcrapss7_std.bat" & vbCrLf
        S1 = S1 & ")" & vbCrLf
        S1 = S1 & "call ""%prog%"" %1 %2 %3 %4 %5 %6" & vbCrLf
        S1 = S1 & "endlocal" & vbCrLf
        ' putFile sends the string content directly, so no local copy of the dispatcher is
        ' written.
        resp = _adxAdmAdxInstall.AdxSadfsqCli.putFile(_AdxDir & "\ebin\adcrapss7.bat", S1, AdxServeur.ENCODING_ISO_8859_1)
        If resp = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("Creation and transfer of file adcrapss7.bat (LibAdmAdonix.GenAdcrapss7)")
        Else
            Tra.[error]("Error when sending file adcrapss7.bat : " & resp & ". (LibAdmAdonix.GenAdcrapss7)")
            Return (resp)
        End If

        ' The database name SqlBase is fixed into this script at generation time, unlike the
        ' batch, which takes it as a parameter.
        scrSs_Tables = New StreamWriter(RepEnv & Config.PLATFORMSEP & "ss_tables.sql", False, Codage_8859_1)

        scrSs_Tables.WriteLine("--")
        scrSs_Tables.WriteLine("--")
        scrSs_Tables.WriteLine("-- Appuyez sur la touche F5 pour excuter ce script, s.v.p.")
        scrSs_Tables.WriteLine("-- Please, use the F5 key to launch this script, s.v.p.")
        scrSs_Tables.WriteLine("-- ")
        scrSs_Tables.WriteLine("use {0}", SqlBase)
        scrSs_Tables.WriteLine("GO")
        ' The unique index on name and usr allows one SS_SEQUENCE row per pair. SS_NOCOL is filled
        ' with the values 1 to 16, and its unique index rejects any repeated value.
        scrSs_Tables.WriteLine("create table SS_SEQUENCE (")
        scrSs_Tables.WriteLine("name varchar(30),")
        scrSs_Tables.WriteLine("usr varchar(30),")
        scrSs_Tables.WriteLine("value int)")
        scrSs_Tables.WriteLine("")
        scrSs_Tables.WriteLine("create unique index SEQ_IND on SS_SEQUENCE (name, usr)")
        scrSs_Tables.WriteLine("")
        scrSs_Tables.WriteLine("create table SS_NOCOL (")
        scrSs_Tables.WriteLine("nocol int)")
        scrSs_Tables.WriteLine("")
        scrSs_Tables.WriteLine("create unique index NOCOL_IND on SS_NOCOL (nocol)")
        scrSs_Tables.WriteLine("")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (1)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (2)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (3)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (4)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (5)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (6)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (7)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (8)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (9)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (10)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (11)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (12)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (13)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (14)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (15)")
        scrSs_Tables.WriteLine("insert SS_NOCOL (nocol) values (16)")
        scrSs_Tables.WriteLine("--")
        scrSs_Tables.WriteLine("GO")
        scrSs_Tables.WriteLine("")
        ' Both roles receive select, insert, update and delete on both tables. These grants run
        ' after the batch has added the user to those roles.
        scrSs_Tables.WriteLine("-- attribution des droits sur la table SS_SEQUENCE")
        scrSs_Tables.WriteLine("-- au groupe ADMIN_ADONIX")
        scrSs_Tables.WriteLine("grant select on SS_SEQUENCE to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("grant insert on SS_SEQUENCE to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("grant update on SS_SEQUENCE to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("grant delete on SS_SEQUENCE to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("-- attribution des droits sur la table SS_SEQUENCE")
        scrSs_Tables.WriteLine("-- au groupe USER_ADONIX")
        scrSs_Tables.WriteLine("grant select on SS_SEQUENCE to USER_ADONIX;")
        scrSs_Tables.WriteLine("grant insert on SS_SEQUENCE to USER_ADONIX;")
        scrSs_Tables.WriteLine("grant update on SS_SEQUENCE to USER_ADONIX;")
        scrSs_Tables.WriteLine("grant delete on SS_SEQUENCE to USER_ADONIX;")
        scrSs_Tables.WriteLine("-- attribution des droits sur la table SS_NOCOL")
        scrSs_Tables.WriteLine("-- au groupe ADMIN_ADONIX")
        scrSs_Tables.WriteLine("grant select on SS_NOCOL to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("grant insert on SS_NOCOL to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("grant update on SS_NOCOL to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("grant delete on SS_NOCOL to ADMIN_ADONIX;")
        scrSs_Tables.WriteLine("-- attribution des droits sur la table SS_NOCOL ")
        scrSs_Tables.WriteLine("-- au groupe USER_ADONIX")
        scrSs_Tables.WriteLine("grant select on SS_NOCOL to USER_ADONIX;")
        scrSs_Tables.WriteLine("grant insert on SS_NOCOL to USER_ADONIX;")
        scrSs_Tables.WriteLine("grant update on SS_NOCOL to USER_ADONIX;")
        scrSs_Tables.WriteLine("grant delete on SS_NOCOL to USER_ADONIX;")

        scrSs_Tables.Close()

        ' The script is placed in ebin, which is where the batch's first copy command looks for
        ' it.
        resp = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(RepEnv & Config.PLATFORMSEP & "ss_tables.sql", AdxDir & "\ebin\ss_tables.sql")
        If resp = "OK" Then
            Tra.info("Creation and transfer of file ss_tables.sql (LibAdmAdonix.GenAdcrapss7)")
        Else
            Tra.[error]("Error when sending file ss_tables.sql : " & resp & ". (LibAdmAdonix.GenAdcrapss7)")
        End If


        ' This status is the only one that reaches here; earlier transfer statuses are returned
        ' only when they fail.
        Return (resp)

    End Function

#End Region

#Region "GenSerial"
    ''' <summary>
    ''' Parameters and checks are donereviously in scenario (dateFolder etc)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GenSerial() As String
        ' The result is OK, WNG_CANT_SETUP_SERIAL or WNG_SERIAL_NOT_FOUND. Problems are logged as
        ' warnings rather than errors.
        Dim serialFile As String
        Dim strTargetDir As String
        Dim strServerTargetDir As String
        Dim strExec As String
        Dim strStdErr As String
        Dim strStdOut As String
        Dim resp As String
        Dim pathSeparator As String
        Dim strFile As String
        Dim strServerAdxDir As String
        Dim fi As CSplashInfos

        ' The file name serial_adonix is appended with a backslash whatever the platform; both
        ' "D:\ser\" and "D:\ser" give "D:\ser\serial_adonix".
        serialFile = _AdxSerialPath
        If serialFile.EndsWith("\") Then   'No serial file name provided with path
            serialFile = serialFile & "serial_adonix"
        Else
            serialFile = serialFile & "\serial_adonix"
        End If

        ' The separator follows the target platform: UNIX gets a forward slash, and every other
        ' value gets a backslash.
        If UCase(_AdxPlatform) = "UNIX" Then
            pathSeparator = "/"
            strFile = Chr(10)
        Else
            pathSeparator = "\"
            strFile = CrLf
        End If
        strServerAdxDir = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDir

        If UCase(_AdxPlatform) = "WIN32" Or UCase(_AdxPlatform) = "WIN64" Then

            strServerTargetDir = strServerAdxDir

        End If


        ' Set only for WIN32 and WIN64. Otherwise strTargetDir stays Nothing, which VB string
        ' concatenation treats as empty.
        If UCase(_AdxPlatform) = "WIN32" Or UCase(_AdxPlatform) = "WIN64" Then

            strTargetDir = _AdxDir

        End If

        ' Existence is tested on the local machine, not on the server.
        If File.Exists(serialFile) Then

            'Copy serial file in serialisation folder if path is not .serialisation
            If String.Compare(_AdxSerialPath, _AdxDir & pathSeparator & ".serialisation", True) <> 0 Then
                Dim fs As FileStream
                Dim mems As New MemoryStream
                Dim cpt2 As Integer

                ' The file is read one byte at a time into memory, and CInt(fs.Length) bounds the
                ' loop to the file's length.
                fs = File.OpenRead(serialFile)
                For cpt2 = 0 To CInt(fs.Length) - 1
                    mems.WriteByte(fs.ReadByte())
                Next cpt2
                fs.Close()

                ' The bytes go to CSplashInfos with a null tracer; its getClientNum result is used
                ' below to name the marker file.
                fi = New CSplashInfos(CTracerNull.getInstance(), True, mems.GetBuffer())
                strExec = "ae_mkdir """ & strTargetDir & pathSeparator & ".serialisation"""
                ' The ae_mkdir status is replaced by the copyFile status on the next line, so a
                ' directory problem shows up only as a failed copy.
                resp = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strExec, strStdOut, strStdErr)
                resp = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(serialFile, _AdxDir & pathSeparator & ".serialisation" & pathSeparator & "serial_adonix")

                If resp <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.warning("Error when copying serial file : " & resp & ". (LibAdmAdonix.GenSerial)")
                    Return ("WNG_CANT_SETUP_SERIAL")
                Else
                    Tra.info("Serial file copied. (LibAdmAdonix.GenSerial)")
                End If
            Else
                ' With the path already pointing at .serialisation, the existing server file is
                ' kept and OK is returned before any marker file is created.
                If (_AdxSerialPath.IndexOf(".serialisation") > 0) Then
                    Tra.info("Serial file path is .serialisation : keeping existing serial file on server. (LibAdmAdonix.GenSerial)")
                    Return "OK"
                End If
            End If

            'Create a file with the client number as name in C:\adonix
            If UCase(_AdxPlatform) = "UNIX" Then
                ' Marker directory is /adonix on UNIX and C:\adonix elsewhere.
                strExec = "ae_mkdir /adonix"
            Else
                strExec = "ae_mkdir ""C:\adonix"""
            End If
            resp = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strExec, strStdOut, strStdErr)

            ' Path.GetFileName keeps only the last path component of the client number text, so
            ' the marker lands directly in the marker directory; "ab\123" would give "123".
            Dim clientFileName As String = Path.GetFileName(CStr(fi.getClientNum()))
            Dim clientFilePath As String
            If UCase(_AdxPlatform) = "UNIX" Then
                clientFilePath = "/adonix/" & clientFileName
            Else
                clientFilePath = "C:\adonix\" & clientFileName
            End If
            ' strStdErr still holds the ae_mkdir error output and is tested together with the
            ' putFile status below, so it is cleared first.
            strStdErr = ""
            ' The marker is written with empty content; only its name carries the client number.
            resp = _adxAdmAdxInstall.AdxSadfsqCli.putFile(clientFilePath, "", AdxServeur.ENCODING_ISO_8859_1)

            If resp <> AdxServeur.CST_RESPONSE_OK Or strStdErr <> "" Then
                Tra.warning("Error when creating serial number file : " & resp & ". (LibAdmAdonix.GenSerial)" & vbCrLf & strStdErr)
                Return ("WNG_CANT_SETUP_SERIAL")
            Else
                Tra.info("Serial number file created. (LibAdmAdonix.GenSerial)")
            End If
        Else
            ' With no local serial file, a fresh install gets WNG_SERIAL_NOT_FOUND. During an
            ' update (_bUpdate) the server's current serial file is kept and the method still
            ' returns OK.
            If Not _bUpdate Then
                Tra.warning("Serial file not found. (LibAdmAdonix.GenSerial)")
                Return ("WNG_SERIAL_NOT_FOUND")
            Else
                Tra.info("Serial file not found : keeping existing serial file on server. (LibAdmAdonix.GenSerial)")
            End If
        End If
        Return "OK"
    End Function

#End Region


#End Region

End Class
