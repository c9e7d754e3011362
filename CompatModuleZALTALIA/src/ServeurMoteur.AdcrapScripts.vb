' Builds the Oracle folder-creation batch for a Windows database server and installs it on the
' remote admin server, and picks the SQL Server script generator from the runtime component
' version. GenAdcraporaNTV140 writes adcrapora.bat into a local Scripts folder under the temp
' directory, closes it, and copies it to ebin as adcrapora_std.bat. It then writes
' ebin\adcrapora.bat as a small dispatcher that runs adcrapora_local.bat when one exists and the
' standard script otherwise. Both methods return the transfer or generation status string, and the
' first failing transfer stops the sequence.
Imports System
Imports System.IO
Imports System.Xml
Imports System.Text

Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces


Partial Public Class ServeurMoteur

    'Variables Oracle
    '          .\incl

    '     .\x3adxdta
    '          .\IDX
    '         .\DAT

    'Objets moteurs

    'Encodings necessaires aux scripts de generation

#Region "Generators"
    ''' <summary>
    ''' Writes the script locally, then makes two remote writes in a fixed order: first the standard
    ''' script, then the dispatcher. It returns the first non-OK response text, or the dispatcher's
    ''' response on success. Only adcrapora_std.bat and adcrapora.bat are written, so an existing
    ''' adcrapora_local.bat on the server is left untouched and still takes priority.
    ''' </summary>
    Private Function GenAdcraporaNTV140() As String


        'Ecriture du fichier adcrapora.bat
        Dim car As String
        Dim file As StreamWriter
        ' Name of the temporary tablespace, inserted into the create user statement for some
        ' Oracle versions.
        Dim TBSUser As Object = "TMP"
        Dim exeSQL As String
        Dim adcra_loc As Object
        Dim Header As String
        Dim res As String

        ' Local staging path: temp directory, Components, a folder named from server, name and
        ' type joined by underscores, then Scripts. StreamWriter does not create directories, so
        ' this folder must already exist.
        adcra_loc = BeldeLix.Console.Resources.RessourceHelper.getTempDirectory(cfg) & BeldeLix.Console.Resources.Configuration.Config.PLATFORMSEP & "Components" & _
                    BeldeLix.Console.Resources.Configuration.Config.PLATFORMSEP & _AdxServer & _
                    "_" & _AdxName & _
                    "_" & _AdxType & BeldeLix.Console.Resources.Configuration.Config.PLATFORMSEP & _
                    "Scripts"

        ' Path separator placed between the data or index directory and each datafile name inside
        ' the generated SQL.
        If _DbPlatform = "UNIX" Then
            car = "/"
        Else
            car = "\"
        End If

        exeSQL = "sqlplus"

        ' Opened with overwrite (append False), so each run replaces the previous local copy;
        ' written in ISO-8859-1 like the dispatcher.
        file = New StreamWriter(adcra_loc & BeldeLix.Console.Resources.Configuration.Config.PLATFORMSEP & "adcrapora.bat", False, Codage_8859_1)
        file.WriteLine("@echo off")
        ' The SID is fixed when the script is generated, while the folder-specific values come
        ' from the batch arguments at run time.
        file.WriteLine("Set ORACLE_SID={0}", _OraSid)
        file.WriteLine("Rem ###########################################################################################")
        file.WriteLine("Rem # Usage : ")
        file.WriteLine("Rem # ------- ")
        file.WriteLine("Rem #   adcrapora p1 p2 p3 p4 p5 p6 p7")
        file.WriteLine("Rem #")
        file.WriteLine("Rem #   p1  = Data tablespace size")
        file.WriteLine("Rem #   p2  = Index tablespace size")
        file.WriteLine("Rem #   p3  = Folder name")
        file.WriteLine("Rem #   p4  = Oracle file identifier")
        file.WriteLine("Rem #   p5  = Oracle SID")
        file.WriteLine("Rem #   p6  = working path : adxdir + tmp (ex. d:\x3\adox3\tmp) (%ADXDIR%\tmp)")
        file.WriteLine("Rem #")
        file.WriteLine("Rem ###########################################################################################")
        file.WriteLine("Rem # Objet : ")
        file.WriteLine("Rem # ------- ")
        file.WriteLine("Rem #   Cette procedure cree un script SQL pour Oracle permettant ")
        file.WriteLine("Rem #   de crer un tablespace pour les donnes et un autre pour ")
        file.WriteLine("Rem #   les index de l application que l on veut crer. Le script ")
        file.WriteLine("Rem #   gnr sert galement  crer l utilisateur du dossier.")
        file.WriteLine("Rem #   Aprs la cration du script, la procdure l'excute ")
        file.WriteLine("Rem #   en lanant SQLPLUS")
        file.WriteLine("Rem #")
        file.WriteLine("Rem ###########################################################################################")
        ' Each of the six arguments must be present; a missing one jumps to the usage text and no
        ' SQL is produced or run.
        file.WriteLine("if (%1)==() goto Usage")
        file.WriteLine("if (%2)==() goto Usage")
        file.WriteLine("if (%3)==() goto Usage")
        file.WriteLine("if (%4)==() goto Usage")
        file.WriteLine("if (%5)==() goto Usage")
        file.WriteLine("if (%6)==() goto Usage")

        file.WriteLine("set DATA_PATH={0}", Me._OraDirDat)
        file.WriteLine("set INDEX_PATH={0}", Me._OraDirIdx)
        ' Largest size in megabytes for one datafile; both tablespaces are split into files of at
        ' most this size.
        file.WriteLine("set MAX_SIZE=8191")
        file.WriteLine("set DOS_SIZE_DATA=%1")
        file.WriteLine("set DOS_SIZE_INDEX=%2")
        ' Integer division gives the count of full-size files. Example: p1=20000 gives
        ' NB_DATA_FILE=2.
        file.WriteLine("set /A NB_DATA_FILE=%DOS_SIZE_DATA%/%MAX_SIZE%")
        ' In a batch file the doubled percent sign is the modulo operator, so the remainder
        ' becomes the last file's size. Example: 20000 gives LAST_DATA_SIZE=20000-2*8191=3618.
        file.WriteLine("set /A LAST_DATA_SIZE=%DOS_SIZE_DATA%%%MAX_SIZE%")
        file.WriteLine("set /A NB_INDEX_FILE=%DOS_SIZE_INDEX%/%MAX_SIZE%")
        file.WriteLine("set /A LAST_INDEX_SIZE=%DOS_SIZE_INDEX%%%MAX_SIZE%")
        file.WriteLine("set REP_TMP=%ADXDIR%\tmp")
        ' dos_size_data = size 1M (Mega bytes)

        file.WriteLine("Rem # Constitution du script SQL ")
        ' A single > truncates the SQL file, so this must be the first line written to it; every
        ' later line uses >> to append. The file is named from the folder name p3 in the working
        ' path p6.
        file.WriteLine("Echo connect system/manager  >  %6\adcrapora_%3.sql")
        file.WriteLine("Echo create tablespace %3_dat datafile  >> %6\adcrapora_%3.sql")
        file.WriteLine("Rem #  cas numero 1 if NB_DATA_FILE = 0 then ")
        file.WriteLine("Rem #  datafile taille = LAST_DATA_SIZE")
        ' Case 1, a size below MAX_SIZE: p1=500 gives NB_DATA_FILE=0 and a single file dat1 of
        ' 500M that can autoextend. Datafile names join prefix, index, p4, an underscore and p5.
        file.WriteLine("if not %NB_DATA_FILE%==0 goto cas2")
        file.WriteLine("Echo  '%DATA_PATH%" & car & "dat1%4_%5.dbf'  >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %LAST_DATA_SIZE%M reuse   >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  autoextend on next 10M MAXSIZE UNLIMITED;   >> %6\adcrapora_%3.sql")
        file.WriteLine("goto def_data_storage")
        file.WriteLine(":cas2")
        file.WriteLine("Rem #  cas numero 2 if NB_DATA_FILE = 1 & LAST_DATA_SIZE = 0 then ")
        file.WriteLine("Rem #  datafile taille = MAX_SIZE")
        ' Case 2, exactly one full file: p1=8191 gives NB=1, LAST=0, so dat1 is fixed at 8191M and
        ' the statement ends here.
        file.WriteLine("if not %NB_DATA_FILE%==1 goto cas3")
        file.WriteLine("if not %LAST_DATA_SIZE%==0 goto cas3")
        file.WriteLine("Echo  '%DATA_PATH%" & car & "dat1%4_%5.dbf' >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %MAX_SIZE%M reuse;  >> %6\adcrapora_%3.sql")
        file.WriteLine("goto def_data_storage")
        file.WriteLine(":cas3")
        file.WriteLine("Rem #  cas numero 3 if NB_DATA_FILE > 1 & LAST_DATA_SIZE = 0 then ")
        file.WriteLine("Rem #  nb_data_file datafile taille = MAX_SIZE")
        ' Case 3 is reached with a zero remainder and NB above 1. Example: p1=16382 gives NB=2, so
        ' the loop below writes dat1 and then dat2 closes the list.
        file.WriteLine("if not %LAST_DATA_SIZE%==0 goto cas4")
        ' The count is lowered first because the last file must be written outside the loop,
        ' without a trailing comma and with the closing semicolon.
        file.WriteLine("set /A NB_DATA_FILE-=1")
        ' %%i is the loop variable in batch-file form; each iteration appends one full-size
        ' datafile entry ending in a comma.
        file.WriteLine("for /L %%i in (1,1,%NB_DATA_FILE%) do (Echo  '%DATA_PATH%" & car & "dat%%i%4_%5.dbf'  size %MAX_SIZE%M reuse, >> %6\adcrapora_%3.sql)")
        file.WriteLine("set /A NB_DATA_FILE+=1")
        file.WriteLine("Echo  '%DATA_PATH%" & car & "dat%NB_DATA_FILE%%4_%5.dbf' >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %MAX_SIZE%M reuse; >> %6\adcrapora_%3.sql")
        file.WriteLine("goto def_data_storage")
        file.WriteLine(":cas4 ")
        file.WriteLine("Rem #  cas numero 4 if NB_DATA_FILE > 1 & LAST_DATA_SIZE > 0 then ")
        file.WriteLine("Rem #  nb_data_file datafile taille = MAX_SIZE")
        file.WriteLine("Rem #  et 1 datafile taille = LAST_data_size")
        ' Case 4 also receives NB=1 with a remainder, since case 2 rejects it. Example: p1=10000
        ' gives NB=1, LAST=1809, so dat1 is 8191M and dat2 is 1809M with autoextend. For p1=20000
        ' the files are dat1 and dat2 at 8191M and dat3 at 3618M.
        file.WriteLine("for /L %%i in (1,1,%NB_DATA_FILE%) do (Echo  '%DATA_PATH%" & car & "dat%%i%4_%5.dbf'  size %MAX_SIZE%M reuse, >> %6\adcrapora_%3.sql)")
        file.WriteLine("set /A NB_DATA_FILE+=1")
        file.WriteLine("Echo  '%DATA_PATH%" & car & "dat%NB_DATA_FILE%%4_%5.dbf' >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %LAST_DATA_SIZE%M reuse  >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  autoextend on next 10M MAXSIZE UNLIMITED; >> %6\adcrapora_%3.sql")
        file.WriteLine(":def_data_storage ")
        ' The index tablespace repeats the same four-case split using p2, INDEX_PATH and the idx
        ' prefix, with its own labels so the jumps do not collide with the data cases.
        file.WriteLine("Echo create tablespace %3_idx datafile  >> %6\adcrapora_%3.sql")
        file.WriteLine("Rem #  cas numero 1 if NB_INDEX_FILE = 0 then ")
        file.WriteLine("Rem #  datafile taille = LAST_INDEX_SIZE")
        file.WriteLine("if not %NB_INDEX_FILE%==0 goto Icas2")
        file.WriteLine("Echo  '%INDEX_PATH%" & car & "idx1%4_%5.dbf'   >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %LAST_INDEX_SIZE%M reuse  >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  autoextend on next 10M MAXSIZE UNLIMITED;   >> %6\adcrapora_%3.sql")
        file.WriteLine("goto def_index_storage")
        file.WriteLine(":Icas2")
        file.WriteLine("Rem #  cas numero 2 if NB_INDEX_FILE = 1 & LAST_INDEX_SIZE = 0 then ")
        file.WriteLine("Rem #  datafile taille = MAX_SIZE")
        file.WriteLine("if not %NB_INDEX_FILE%==1 goto Icas3")
        file.WriteLine("if not %LAST_INDEX_SIZE%==0 goto Icas3")
        file.WriteLine("Echo  '%INDEX_PATH%" & car & "idx1%4_%5.dbf'   >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %MAX_SIZE%M reuse;   >> %6\adcrapora_%3.sql")
        file.WriteLine("goto def_index_storage")
        file.WriteLine(":Icas3")
        file.WriteLine("Rem #  cas numero 3 if NB_INDEX_FILE > 1 & LAST_INDEX_SIZE = 0 then ")
        file.WriteLine("Rem #  nb_index_file datafile taille = MAX_SIZE")
        file.WriteLine("if not %LAST_INDEX_SIZE%==0 goto Icas4")
        file.WriteLine("set /A NB_INDEX_FILE-=1")
        file.WriteLine("for /L %%i in (1,1,%NB_INDEX_FILE%) do (Echo  '%INDEX_PATH%" & car & "idx%%i%4_%5.dbf'  size %MAX_SIZE%M reuse, >> %6\adcrapora_%3.sql)")
        file.WriteLine("set /A NB_INDEX_FILE+=1")
        file.WriteLine("Echo  '%INDEX_PATH%" & car & "idx%NB_INDEX_FILE%%4_%5.dbf'   >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %MAX_SIZE%M reuse;  >> %6\adcrapora_%3.sql")
        file.WriteLine("goto def_index_storage")
        file.WriteLine(":Icas4 ")
        file.WriteLine("Rem #  cas numero 4 if NB_INDEX_FILE > 1 & LAST_INDEX_SIZE > 0 then ")
        file.WriteLine("Rem #  nb_index_file datafile taille = MAX_SIZE")
        file.WriteLine("Rem #  et 1 datafile taille = LAST_index_size")
        file.WriteLine("for /L %%i in (1,1,%NB_INDEX_FILE%) do (Echo  '%INDEX_PATH%" & car & "idx%%i%4_%5.dbf'  size %MAX_SIZE%M reuse, >> %6\adcrapora_%3.sql)")
        file.WriteLine("set /A NB_INDEX_FILE+=1")
        file.WriteLine("Echo  '%INDEX_PATH%" & car & "idx%NB_INDEX_FILE%%4_%5.dbf'   >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  size %LAST_INDEX_SIZE%M reuse  >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo  autoextend on next 10M MAXSIZE UNLIMITED;   >> %6\adcrapora_%3.sql")
        file.WriteLine(":def_index_storage ")
        ' The create user statement depends on the configured version. Version 8 also sets the
        ' temporary tablespace. Versions 9 to 11 end with ACCOUNT UNLOCK, and only 9 adds a quota
        ' on the temporary tablespace. Any other value writes no create user statement.
        Select Case _DbVer

            Case "8"
                file.WriteLine("Echo  create user %3 identified by tiger >> %6\adcrapora_%3.sql")
                file.WriteLine("Echo     default tablespace %3_dat  >> %6\adcrapora_%3.sql")
                file.WriteLine("Echo     temporary tablespace {0} >> %6\adcrapora_%3.sql", TBSUser)
                file.WriteLine("Echo     quota unlimited on %3_dat  >> %6\adcrapora_%3.sql")
                file.WriteLine("Echo     quota unlimited on %3_idx  >> %6\adcrapora_%3.sql")
                file.WriteLine("Echo     quota unlimited on {0};    >> %6\adcrapora_%3.sql", TBSUser)

            Case "9", "10", "11"
                file.WriteLine("Echo  create user %3 identified by tiger >> %6\adcrapora_%3.sql")
                file.WriteLine("Echo     default tablespace %3_dat  >> %6\adcrapora_%3.sql")
                file.WriteLine("Echo     quota unlimited on %3_dat  >> %6\adcrapora_%3.sql")
                file.WriteLine("Echo     quota unlimited on %3_idx  >> %6\adcrapora_%3.sql")
                If _DbVer = "9" Then
                    file.WriteLine("Echo     quota unlimited on {0}  >> %6\adcrapora_%3.sql", TBSUser)
                End If
                file.WriteLine("Echo     ACCOUNT UNLOCK;  >> %6\adcrapora_%3.sql")
        End Select

        ' The role grant and the checks below are written for every version, after the user
        ' statement.
        file.WriteLine("Echo grant user_ADONIX to %3 ;     >> %6\adcrapora_%3.sql")
        ' Case-insensitive product comparison; only the GEO product receives this extra read
        ' grant.
        If (String.Compare(Me.Produit, "GEO", True) = 0) Then
            ' passage des droits en mode SELECT uniquement 
            file.WriteLine("Echo grant select any table to %3 ;     >> %6\adcrapora_%3.sql")
        End If
        ' The checks spool to a log in ADXDIR\tmp named after the folder. Heading and feedback are
        ' turned off so the log holds only the messages.
        file.WriteLine("Echo spool %REP_TMP%\show_user_%3.log     >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo set head off     >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo set feed off     >> %6\adcrapora_%3.sql")
        ' Each query prints its message only when the object is missing: an OPEN user, then ONLINE
        ' data and index tablespaces. A successful run therefore spools no messages.
        file.WriteLine("Echo select upper('USER NOT FOUND : %3') FROM DUAL  >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo Where not exists (select 'x' from dba_users >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo Where username=upper('%3') and ACCOUNT_STATUS='OPEN'); >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo select upper('SPACE FOR STORAGE NOT FOUND : %3_DAT') FROM DUAL  >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo Where not exists (select 'x' from dba_tablespaces >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo Where tablespace_name=upper('%3_dat') and status='ONLINE'); >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo select upper('SPACE FOR STORAGE NOT FOUND : %3_IDX') FROM DUAL  >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo Where not exists (select 'x' from dba_tablespaces >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo Where tablespace_name=upper('%3_idx') and status='ONLINE'); >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo spool off     >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo set head on     >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo set feed on     >> %6\adcrapora_%3.sql")
        file.WriteLine("Echo exit >> %6\adcrapora_%3.sql")

        file.WriteLine("")
        file.WriteLine("Rem #  Blobs et Clobs creation")
        ' A second script connects as the new folder user, so it can only run after the first
        ' script has created that user; the single > again starts the file fresh.
        file.WriteLine("Echo connect %3/tiger  >  %6\adclob_%3.sql")
        file.WriteLine("Echo spool %6\adcrapora_%3.log  >> %6\adclob_%3.sql")
        file.WriteLine("")
        ' Creates a BLOB table and a CLOB table, each with a unique integer key and access granted
        ' to user_ADONIX.
        file.WriteLine("Echo create table SYSBLBK( key int, emptyblob blob );  >> %6\adclob_%3.sql")
        file.WriteLine("Echo create unique index SYSBLBK_IDX on SYSBLBK ( key );  >> %6\adclob_%3.sql")
        file.WriteLine("Echo grant select, insert, update, delete On SYSBLBK to user_ADONIX;  >> %6\adclob_%3.sql")
        file.WriteLine("")
        file.WriteLine("Echo create table SYSCLBK( key int, emptyclob clob );  >> %6\adclob_%3.sql")
        file.WriteLine("Echo create unique index SYSCLBK_IDX on SYSCLBK ( key );  >> %6\adclob_%3.sql")
        file.WriteLine("Echo grant select, insert, update, delete On SYSCLBK to user_ADONIX;  >> %6\adclob_%3.sql")
        file.WriteLine("")
        ' Seeds keys 1 to 10 with empty LOB values in each table; a second run would hit the
        ' unique index on these keys.
        file.WriteLine("Echo insert into SYSBLBK values (1, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (2, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (3, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (4, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (5, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (6, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (7, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (8, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (9, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSBLBK values (10, empty_blob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("")
        file.WriteLine("Echo insert into SYSCLBK values (1, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (2, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (3, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (4, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (5, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (6, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (7, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (8, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (9, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("Echo insert into SYSCLBK values (10, empty_clob( ));  >> %6\adclob_%3.sql")
        file.WriteLine("")
        file.WriteLine("Echo exit >> %6\adclob_%3.sql")

        file.WriteLine("")
        file.WriteLine("Rem ################################################################################################")
        file.WriteLine("Rem ################################################################################################")
        file.WriteLine("Rem # Lancement de sqlplus")
        ' Both scripts run with /nolog because each one opens its own connection, and they run in
        ' this order so that the user exists before the LOB script connects.
        file.WriteLine("""{0}\bin\sqlplus"" /nolog @%6\adcrapora_%3.sql", _DbHome)
        file.WriteLine("""{0}\bin\sqlplus"" /nolog @%6\adclob_%3.sql", _DbHome)

        ' Skips the usage text on a normal run; batch labels are case-insensitive, so goto Usage
        ' reaches this label.
        file.WriteLine("goto fin")
        file.WriteLine(":usage")
        file.WriteLine("echo usage:")
        file.WriteLine("echo adcrapora p1 p2 p3 p4 p5 p6")
        file.WriteLine("echo p1  = Data tablespace size")
        file.WriteLine("echo p2  = Index tablespace size")
        file.WriteLine("echo p3  = Folder name")
        file.WriteLine("echo p4  = Oracle file identifier")
        file.WriteLine("echo p5  = Oracle SID")
        file.WriteLine("echo p6  = working path : adxdir + tmp (ex. d:\x3\adox3\tmp) (%ADXDIR%\tmp)")
        file.WriteLine(":fin")


        ' Closing flushes the writer, so the file is complete on disk before it is copied.
        file.Close()

        'Transmission du fichier vers adxinstall 
        res = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(adcra_loc & BeldeLix.Console.Resources.Configuration.Config.PLATFORMSEP & "adcrapora.bat", _AdxDir & "\ebin\adcrapora_std.bat")
        ' On a failed copy the error text is returned at once and the dispatcher is not written.
        If res = BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK Then
            Tra.info("Creation and transfer of file adcrapora.bat (LibAdmAdonix.GenAdcraporaNT)")
        Else
            Tra.[error]("Error when sending file adcrapora.bat : " & res & ". (LibAdmAdonix.GenAdcraporaNT)")
            Return (res)
        End If

        'Nouvelle generation (Cf. VersionDossier.sendBatch_adcrapora
        Header = ""
        ' The dispatcher is built in memory with CRLF line endings, as batch files expect, and
        ' written directly to the server.
        Header = Header & "@echo off" & vbCrLf
        Header = Header & "rem ########################################################################" & vbCrLf
        Header = Header & "rem # adcrapora.bat" & vbCrLf
        Header = Header & "rem ########################################################################" & vbCrLf
        Header = Header & "rem # Creation d'une application sous Oracle" & vbCrLf
        Header = Header & "rem # Ce batch est un 'aiguilleur' vers :" & vbCrLf
        Header = Header & "rem #   %ADXDIR%\ebin\adcrapora_local.bat     S'il existe" & vbCrLf
        Header = Header & "rem #   %ADXDIR%\ebin\adcrapora_std.bat       Sinon (livre en standard)" & vbCrLf
        Header = Header & "rem ########################################################################" & vbCrLf
        Header = Header & "setlocal" & vbCrLf
        Header = Header & "set prog=" & vbCrLf
        ' Checked each time the dispatcher runs, so a local script added later takes effect
        ' without regenerating anything.
        Header = Header & "if exist %ADXDIR%\ebin\adcrapora_local.bat (" & vbCrLf
        Header = Header & "set prog=%ADXDIR%\ebin\adcrapora_local.bat" & vbCrLf
        Header = Header & ") else (" & vbCrLf
        Header = Header & "set prog=%ADXDIR%\ebin\adcrapora_std.bat" & vbCrLf
        Header = Header & ")" & vbCrLf
        ' Passes the same six arguments on; setlocal and endlocal keep the prog variable from
        ' leaking into the caller's environment.
        Header = Header & "call ""%prog%"" %1 %2 %3 %4 %5 %6" & vbCrLf
        Header = Header & "endlocal" & vbCrLf

        ' Overwrites ebin\adcrapora.bat in ISO-8859-1, the same encoding as the standard script.
        res = _adxAdmAdxInstall.AdxSadfsqCli.putFile(_AdxDir & "\ebin\adcrapora.bat", Header, AdxServeur.ENCODING_ISO_8859_1)
        If res = "OK" Then
            Tra.info("Creation and transfer of file adcrapora.bat (LibAdmAdonix.GenAdcraporaNT)")
        Else
            Tra.[error]("Error when sending file adcrapora.bat : " & res & ". (LibAdmAdonix.GenAdcraporaNT)")
            Return (res)
        End If

        ' Reached only when both transfers succeeded, so this is the dispatcher write's success
        ' response.
        Return res

    End Function

    ''' <summary>
    ''' Chooses the SQL Server generator from the runtime component version and returns its status.
    ''' Only versions starting with V14 generate anything; any other version returns OK without
    ''' writing a script.
    ''' </summary>
    Private Function GenAdcrapss7() As String
        Dim res As String
        Dim xmlVersionComposant As XmlNode

        ' The runtime module XML must contain this node. If it is missing, the node is Nothing and
        ' reading its text throws.
        xmlVersionComposant = Me._xmlComposantRuntime.SelectSingleNode("/module/component.runtime.version")

        'Generation specifique par version
        If xmlVersionComposant.InnerText.StartsWith("V14") Then
            ' A case-sensitive prefix test, so a version such as V14.2 matches and v14 does not.
            res = GenAdcrapss7V140()
            Return res
        End If

        ' Returned when no generator applies to the version, so callers treat the case as success.
        Return "OK"

    End Function
#End Region

End Class
