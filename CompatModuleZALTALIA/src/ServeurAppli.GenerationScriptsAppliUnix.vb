' Builds, in a local Scripts folder, the shell and SQL scripts that set up an application folder
' on a Unix server, and uses the remote client in _adxAdmSolution to run commands there and move
' files both ways. GenerationScriptsAppliUnix first makes sure a local X3APPLI.ini exists, either
' fetched from the server or written from the folder settings. For a new Oracle folder it then
' writes _adxcreate<folder>.sh, whose content depends on the tablespace check, and may upload a
' role script built by createV5Roles. Next it lists FILPLAT and FILPLATSYS on the server and turns
' each entry into copy and valfil steps in _adxmainfil.sh. Most remote failures stop it at once
' and return their status; full success returns "OK".
Imports System.IO
Imports System.Text

Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Traces

Partial Public Class ServeurAppli


#Region "Declaration des constantes"



#End Region

    ''' <summary>
    ''' Writes a SQL*Plus script to the given server path and returns the status from putFile, which
    ''' the caller compares with CST_RESPONSE_OK.
    ''' </summary>
    Private Function createV5Roles(ByVal pstrSqlFile As String) As String
        Dim actionAFaire As String = ""
        ' DEFINE sets the substitution variable once, so each later &DOSSREF._ADX_SYS expands to
        ' the main folder name followed by _ADX_SYS; the period ends the variable name in
        ' SQL*Plus. For a folder SEED the role is SEED_ADX_SYS.
        actionAFaire = actionAFaire + "DEFINE DOSSREF=" + _FldNameMain + "                                         " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        ' The role is created before any grant, because the grants that follow fail if it does not
        ' exist yet.
        actionAFaire += "CREATE ROLE &DOSSREF._ADX_SYS;                                              " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        ' System privileges let sessions holding the role connect, create tables, views, triggers,
        ' sequences and procedures, and alter their session.
        actionAFaire += "grant                                                                       " & vbCrLf
        actionAFaire += "        create session,                                                     " & vbCrLf
        actionAFaire += "        create table,                                                       " & vbCrLf
        actionAFaire += "        create view,                                                        " & vbCrLf
        actionAFaire += "        create trigger,                                                     " & vbCrLf
        actionAFaire += "        create ANY trigger,                                                     " & vbCrLf
        actionAFaire += "        create sequence,                                                    " & vbCrLf
        actionAFaire += "        create procedure,                                                   " & vbCrLf
        actionAFaire += "        alter session                                                       " & vbCrLf
        actionAFaire += "        to &DOSSREF._ADX_SYS ;                                              " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        ' Read access to the data dictionary base tables owned by SYS; these grants only succeed
        ' when the script runs as SYS, which matches the "sys/$2 as sysdba" call written into the
        ' creation script.
        actionAFaire += "grant select on sys.obj$ to &DOSSREF._ADX_SYS ;                             " & vbCrLf
        actionAFaire += "grant select on sys.ind$ to &DOSSREF._ADX_SYS ;                             " & vbCrLf
        actionAFaire += "grant select on sys.col$ to &DOSSREF._ADX_SYS ;                             " & vbCrLf
        actionAFaire += "grant select on sys.icol$ to &DOSSREF._ADX_SYS ;                            " & vbCrLf
        actionAFaire += "grant select on sys.user$ to &DOSSREF._ADX_SYS ;                            " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        ' The v_$ views are granted by their underlying names, because the public v$ synonyms
        ' cannot be the target of a grant.
        actionAFaire += "grant select on v_$session to &DOSSREF._ADX_SYS ;                           " & vbCrLf
        actionAFaire += "grant select on v_$process to &DOSSREF._ADX_SYS ;                           " & vbCrLf
        actionAFaire += "grant select on v_$parameter to &DOSSREF._ADX_SYS ;                         " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "REM Nouveaux droits pour 150                                                " & vbCrLf
        actionAFaire += "REM --------------------------                                              " & vbCrLf
        actionAFaire += "REM                                                                         " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "grant select on v_$database to &DOSSREF._ADX_SYS;                           " & vbCrLf
        actionAFaire += "grant select on v_$instance to &DOSSREF._ADX_SYS;                           " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "REM uniquement ssi base 10g;                                                " & vbCrLf
        actionAFaire += "grant select on v_$sgainfo to &DOSSREF._ADX_SYS;                            " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "grant select on v_$pgastat to &DOSSREF._ADX_SYS;                            " & vbCrLf
        actionAFaire += "grant select on v_$sgastat to &DOSSREF._ADX_SYS;                            " & vbCrLf
        actionAFaire += "grant select on v_$statname to &DOSSREF._ADX_SYS ;                          " & vbCrLf
        actionAFaire += "grant select on v_$sesstat  to &DOSSREF._ADX_SYS ;                          " & vbCrLf
        actionAFaire += "grant select on v_$sqltext_with_newlines  to &DOSSREF._ADX_SYS ;            " & vbCrLf
        actionAFaire += "grant select on v_$LOCK   to &DOSSREF._ADX_SYS ;                            " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "REM Nouveaux droits pour 150                                                " & vbCrLf
        actionAFaire += "REM --------------------------                                              " & vbCrLf
        actionAFaire += "REM ces droits devront être aussi sur utilisateurs                          " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "grant select on DBA_OBJECTS  to &DOSSREF._ADX_SYS ;                         " & vbCrLf
        actionAFaire += "grant select on dba_tab_privs to &DOSSREF._ADX_SYS;                         " & vbCrLf
        actionAFaire += "grant select on dba_role_privs to &DOSSREF._ADX_SYS;                        " & vbCrLf
        actionAFaire += "grant select on dba_roles to &DOSSREF._ADX_SYS;                             " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "REM ------------------------------------------;                             " & vbCrLf
        actionAFaire += "REM GRANT POUR SYSTEM                                                       " & vbCrLf
        actionAFaire += "REM ------------------------------------------;                             " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        ' SYSTEM receives the same DBA views with grant option, so it can pass them on to other
        ' users.
        actionAFaire += "grant select on DBA_OBJECTS  to SYSTEM with grant option ;                  " & vbCrLf
        actionAFaire += "grant select on dba_tab_privs to SYSTEM with grant option;                  " & vbCrLf
        actionAFaire += "grant select on dba_role_privs to SYSTEM with grant option;                 " & vbCrLf
        actionAFaire += "grant select on dba_roles to SYSTEM with grant option;                      " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        actionAFaire += "                                                                            " & vbCrLf
        ' exit makes sqlplus return to the shell, so the creation script goes on to the adcrap
        ' line instead of waiting at the SQL prompt.
        actionAFaire += "exit                                                                        " & vbCrLf
        ' The whole script is sent as one string, and the return value is the client's status
        ' string, not a boolean.
        Return _adxAdmSolution.AdxSadfsqCli.putFile(pstrSqlFile, actionAFaire)
    End Function

#Region "Generation scripts exécution dossier"
    ''' <summary>
    ''' Génération du contenu du fichier _adxmainfil.sh et des fichiers d'exécution du dossier.
    ''' </summary>
    ''' <returns>
    ''' String : OK si la création s'est bien déroulée, Code d'erreur sinon.
    ''' </returns>
    Private Function GenerationScriptsAppliUnix() As String
        Dim sr As StreamWriter
        Dim res As String
        Dim strRep As String
        Dim strError As String
        Dim strResult As String
        Dim strCommand As String

        Dim reader As StreamReader

        Dim buffer As String
        Dim strDir As String
        Dim strDirSys As String
        Dim strScriptName As String

        Dim iniDBVer As String
        Dim iniDBInst As String

        ' Local working folder for this component; for server S, folder F and type T it ends in
        ' S_F_APPLICATION_T followed by Scripts, under Components in the temporary directory.
        ' Every file this method writes locally lands here.
        res = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP + _FldServer + "_" + _FldName + "_APPLICATION_" + _FldType + Config.PLATFORMSEP + "Scripts"
        ' FILPLAT and FILPLATSYS on the server hold the table files that _adxmainfil.sh copies
        ' into FIL.
        strDir = _FldDirMain + "/FILPLAT"
        strDirSys = _FldDirMain + "/FILPLATSYS"
        ' The script name is lowercased: a main folder SEED gives _adxcreateseed.sh.
        strScriptName = "_adxcreate" + LCase(_FldNameMain)

        ' The local copy is removed first, so a copy left from an earlier run cannot hide a failed
        ' download below.
        If File.Exists(res & Config.PLATFORMSEP & "X3APPLI.ini") Then
            File.Delete(res & Config.PLATFORMSEP & "X3APPLI.ini")
        End If
        ' Génération du fichier X3APPLI.ini s'il n'existe pas.
        strRep = _adxAdmSolution.AdxSadfsqCli.getFile(_FldDirMain + "/X3APPLI.ini", res & Config.PLATFORMSEP & "X3APPLI.ini")
        ' Any status other than OK, including a missing remote file, leads to writing a fresh ini
        ' locally; the download error itself is not reported.
        If strRep = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("File X3APPLI.ini retrieved with success. (LibAdmAdonix.GenerationScriptsAppliUnix)")
        Else
            Tra.info("File X3APPLI.ini does not exist, it will be created.(LibAdmAdonix.GenerationScriptsAppliUnix)")
            ' The file is opened before the database type is checked, so the unknown-type branch
            ' has to close it before returning.
            sr = New StreamWriter(res & Config.PLATFORMSEP & "X3APPLI.ini", False, Codage_8859_1)
            Select Case UCase(_DbType)
                ' For Oracle the version field reads "CR Oracle" plus _DbVer, and the instance
                ' field is the Oracle SID.
                Case "ORACLE" : iniDBVer = "CR Oracle" + _DbVer
                    iniDBInst = _OraSid
                ' For SQLSERVER neither variable is assigned, so both fields come out empty in the
                ' line written below.
                Case "SQLSERVER" ' SQL Serveur

                Case Else
                    Tra.error("Unknown database type : " + _DbType + ". (LibAdmAdonix.GenerationScriptsAppliUnix)")
                    sr.Close()
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select
            ' Fields are separated by '#', with the main folder name at the start and again after
            ' X73. For folder SEED, server srv, port 1818, directory /d, version 10 and SID ORCL
            ' the line is SEED#srv#1818#/d#CR Oracle10#X73#SEED#ORCL#####.
            sr.WriteLine("{5}#{0}#{1}#{2}#{3}#X73#{5}#{4}#####", _FldServer, _AdxPort, _FldDirMain, iniDBVer, iniDBInst, _FldNameMain)
            sr.Close()
            Tra.info("File X3APPLI.ini created. (LibAdmAdonix.GenerationScriptsAppliUnix)")
        End If
        ' The creation script is produced only for Oracle and only when the folder is being
        ' created, not updated; And evaluates both sides here, which is harmless because both are
        ' plain comparisons.
        If UCase(_DbType) = "ORACLE" And _bUpdate = False Then
            Tra.info("Starting creation of " + strScriptName + ".sh. (LibAdmAdonix.GenerationScriptsAppliUnix)")
            sr = New StreamWriter(res & Config.PLATFORMSEP & strScriptName & ".sh", False, Codage_8859_1)

            ' The script sources the runtime profile, then exports ADXDIR and ORACLE_SID so
            ' sqlplus and adcrap find the right instance.
            sr.Write(". {0}/.profile" & vbLf, _AdxDir)
            sr.Write("ADXDIR={0}; ORACLE_SID={1}" & vbLf, _AdxDir, _OraSid)
            sr.Write("export ADXDIR ORACLE_SID" & vbLf)
            sr.Write("cd {0}" & vbLf, strDir)
            ' The blank line and ruler only frame the generated body, which makes the log easier
            ' to read.
            sr.Write(" " & vbLf)
            sr.Write("#################################################" & vbLf)
            sr.Write(" " & vbLf)

            ' TEST EXISTENCE du TABLESPACE associé au dossier.
            strRep = RunVerifSchemaBase(_FldNameMain)

            ' RunVerifSchemaBase returns "OK" when the tablespace exists, and then only a comment
            ' goes into the script. ERR_USER_CREATION means it must be created. Any other value is
            ' treated as an error.
            If UCase(strRep) = "OK" Then
                Tra.info("Tablespace for folder " + _FldNameMain + " exists, it will not be created. (LibAdmAdonix.GenerationScriptsAppliUnix)")
                sr.Write("# Tablespace for folder " + _FldNameMain + " exists, it will not be created." & vbLf)
            Else
                ' Only in this branch does the script contain creation commands; it takes the
                ' adcrap password as $1 and the SYS password as $2.
                If UCase(strRep) = "ERR_USER_CREATION" Then

                    ' Versions starting with V14 or 140 call adcrap without -p and -r, and no
                    ' roles script is run.
                    If _adxSolution.ComponentApplication.Version.StartsWith("V14") OrElse _adxSolution.ComponentApplication.Version.StartsWith("140") Then
                        sr.Write("{0}/ebin/adcrap -d 160 -i 80 {1} {1}" & vbLf, _AdxDir, _FldNameMain)
                    Else
                        ' When the server has no ebin/rolesora.sql, the roles script is produced
                        ' here; when it has one, the shipped script is used instead, with the
                        ' folder name as its argument.
                        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_AdxDir + "/ebin/rolesora.sql") <> AdxServeur.CST_RESPONSE_OK Then
                            ' Chr(34) puts double quotes around the connect string so the shell
                            ' passes "sys/$2 as sysdba" to sqlplus as one argument.
                            sr.Write("sqlplus " + Chr(34) + "sys/$2 as sysdba" + Chr(34) + " @${ADXDIR}/tmp/roles.sql " + Chr(10))
                            sr.Write(Chr(10))
                            ' -r passes the folder name to adcrap along with the password taken
                            ' from $1.
                            sr.Write("{0}/ebin/adcrap -p $1 -r {1} -d 160 -i 80 {1} {1}" & vbLf, _AdxDir, _FldNameMain, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")))

                            ' on cree ici le fihcier roles.sql car ne pouvaiyt pas etre cree avant r car le repertoire tmp n'existait pas 
                            strRep = createV5Roles(_AdxDir + "/tmp/roles.sql")
                            ' If the upload of roles.sql fails, its status is returned and no
                            ' _adxcreate script is completed.
                            If Not strRep = AdxServeur.CST_RESPONSE_OK Then
                                Tra.error("Error in creation database roles" + strRep + ". (LibAdmAdonix.GenerationScripsAppliNT)" + vbCrLf + strError)
                                sr.Close()
                                Return strRep
                            End If
                        Else
                            sr.Write("sqlplus " + Chr(34) + "sys/$2 as sysdba" + Chr(34) + " @${ADXDIR}/ebin/rolesora.sql " + _FldNameMain + Chr(10))
                            sr.Write(Chr(10))
                            sr.Write("{0}/ebin/adcrap -p $1 -r {1} -d 160 -i 80 {1} {1}" & vbLf, _AdxDir, _FldNameMain, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")))
                        End If
                    End If

                    ' Logged only after the creation commands have been written, whichever branch
                    ' was taken.
                    Tra.info("Tablespace for folder " + _FldNameMain + " will be created. (LibAdmAdonix.GenerationScriptsAppliUnix)")

                    ' Initialisation du répertoire FIL (par précaution : si le répertoire FIL n'a pas pû être initialisé
                    ' (par exemple du fait d'un disque plein), la suite du processus se déroule quand même, ce qui avait eu pour
                    ' conséquence de faire des commandes ls -> FILPLAT sous le répertoire de travail, si FILPLAT n'existait pas dans FIL.)
                    ' de plus, les adxora et adxodbc doivent avoir ete supprimés
                    strCommand = "rm -rf " + _FldDirMain + "/FIL" + vbLf
                    ' rm -rf followed by mkdir leaves FIL empty whether or not it existed.
                    strCommand = strCommand + "mkdir " + _FldDirMain + "/FIL" + vbLf
                    strRep = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strResult, strError)
                    ' A command counts as successful only when the client status is OK and nothing
                    ' came back on the error output; the same test is used for every runCmd call
                    ' below.
                    If strRep = AdxServeur.CST_RESPONSE_OK AndAlso strError = "" Then
                        Tra.info("Directory FIL initialized. (LibAdmAdonix.GenerationScripsAppliNT)")
                    Else
                        Tra.error("Could not initialize directory """ + _FldNameMain + "/FIL"" : " + strRep + ". (LibAdmAdonix.GenerationScripsAppliNT)" + vbCrLf + strError.Replace(vbLf, CrLf))
                        sr.Close()
                        Return strRep
                    End If

                    ' Suppression pour 150 des fichiers adxora et adxodbc s'ils existent deja : on veut eviter une erreur des le debut, et ils seront regeneres
                    If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir + "/" + _FldImport + "/adxodbc") = AdxServeur.CST_RESPONSE_OK Then

                        ' adxodbc and adxora in the import directory are each removed only if
                        ' present, and each removal has its own check.
                        strCommand = "rm -f " + _FldDir + "/" + _FldImport + "/adxodbc" + vbLf

                        strRep = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strResult, strError)
                        If strRep <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then
                            Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.RunBaseImpFldUnix)" + vbCrLf + strError)
                            sr.Close()
                            Return strRep
                        End If
                    End If
                    ' Same check and removal for adxora, with the same error message as for
                    ' adxodbc.
                    If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir + "/" + _FldImport + "/adxora") = AdxServeur.CST_RESPONSE_OK Then


                        strCommand = "rm -f " + _FldDir + "/" + _FldImport + "/adxora" + vbLf

                        strRep = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strResult, strError)
                        If strRep <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then
                            Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmAdonix.RunBaseImpFldUnix)" + vbCrLf + strError)
                            sr.Close()
                            Return strRep
                        End If
                    End If

                Else
                    ' Any unexpected answer from the tablespace check ends generation and passes
                    ' that answer back.
                    Tra.error("Error while detecting tablespace existence for folder " + _FldNameMain + " : " + strRep + ". (LibAdmAdonix.GenerationScriptsAppliUnix)")
                    sr.Close()
                    Return strRep
                End If
            End If
            ' Closing ruler for the creation script; the writer is closed here before
            ' _adxmainfil.sh reuses the same variable.
            sr.Write(" " & vbLf)
            sr.Write("#################################################" & vbLf)
            sr.Write(" " & vbLf)
            sr.Close()
            Tra.info("Creation of " + strScriptName + ".sh done. (LibAdmAdonix.GenerationScriptsAppliUnix)")
        End If
        ' Creation du fichier _adxmainfil.sh

        Tra.info("Starting creation of file _adxmainfil.sh. (LibAdmAdonix.GenerationScriptsAppliUnix)")
        ' AdxMainFil gives the base name; the .sh extension is added here.
        sr = New StreamWriter(res & Config.PLATFORMSEP & AdxMainFil & ".sh", False, Codage_8859_1)

        ' The header also exports ORACLE_HOME, which this script does not set, so it has to come
        ' from the sourced .profile.
        sr.Write(". {0}/.profile" & vbLf, _AdxDir)
        sr.Write("ADXDIR={0}; ORACLE_SID={1}" & vbLf, _AdxDir, _OraSid)
        ' Every generated step after this runs from inside the FIL directory.
        sr.Write("export ADXDIR ORACLE_HOME ORACLE_SID" & vbLf)
        sr.Write("cd {0}/FIL" & vbLf, _FldDirMain)
        sr.Write(" " & vbLf)
        sr.Write("#################################################" & vbLf)
        sr.Write(" " & vbLf)

        ' Lecture des fichiers FILPLAT et FILPLATSYS et génération des "valfil" associés
        strCommand = "cd " + strDir + vbLf + "ls *.dat > _lstfil" + LCase(_MainFldName) + ".txt"
        ' The list is written on the server by ls, then downloaded, because the directory is only
        ' reachable through the client.
        strRep = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strResult, strError)
        ' On failure the open writer is closed before returning, leaving a partial _adxmainfil.sh
        ' locally.
        If strRep = AdxServeur.CST_RESPONSE_OK AndAlso strError = "" Then
            Tra.info("Tables list from FILPLAT in main folder created. (LibAdmAdonix.GenerationScriptsAppliUnix)")
        Else
            Tra.error("Error while creating tables list from FILPLAT in main folder : " + strRep + ". (LibAdmAdonix.GenerationScriptsAppliUnix)" + vbCrLf + strError)
            sr.Close()
            Return strRep
        End If
        ' The list name uses _MainFldName lowercased, so the remote and local paths must be built
        ' the same way.
        strRep = _adxAdmSolution.AdxSadfsqCli.getFile(strDir + "/" + "_lstfil" + LCase(_MainFldName) + ".txt", res & Config.PLATFORMSEP & "_lstfil" & LCase(_MainFldName) & ".txt")
        If strRep <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while retrieving tables list from FILPLAT in main folder : " + strRep + ". (LibAdmAdonix.GenerationScriptsAppliUnix)")
            sr.Close()
            Return strRep
        End If

        ' Génération d'un fichier <nom_table>.tra

        reader = New StreamReader(res & Config.PLATFORMSEP & "_lstfil" & LCase(_MainFldName) & ".txt", Codage_8859_1)
        ' Each line of the list is one table file name.
        buffer = reader.ReadLine
        ' An empty list writes no table steps, so the database type check inside the loop is never
        ' reached.
        While buffer IsNot Nothing

            ' suppression sytstematique de l'extension du tableau
            If buffer.EndsWith(".dat") Then buffer = buffer.Substring(0, buffer.Length - 4)

            ' The "dossier@table" echo marks each table's output in the log; for ABANK.dat in
            ' folder SEED it prints SEED@ABANK.
            sr.Write("echo {0}@{1}" & vbLf, _FldNameMain, buffer)
            ' Any old .tra is removed first, so the cat at the end of the block shows only this
            ' run's result.
            sr.Write("rm -f {0}/FIL/{1}.tra  > /dev/null 2>&1" & vbLf, _FldDirMain, buffer)

            'nouveau : si .fde existe
            sr.Write("if [ -f {0}/FIL/{1}.fde ]; then" & vbLf, _FldDirMain, buffer)
            ' Only Oracle is handled: the .ora description is copied into FIL under the .srf
            ' extension. Any other type stops generation at the first table.
            If UCase(_DbType) = "ORACLE" Then
                sr.Write(" cp -f {0}/{1}.ora {2}/FIL/{1}.srf" & vbLf, strDir, buffer, _FldDirMain)
            Else
                Tra.error("Unknown database type : " + _DbType + ". ( LibAdmAdonix.GenerationScriptsAppliUnix)")
                reader.Close()
                sr.Close()
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If
            ' Inside the if block, valfil -n and -d run on the table, which is passed as {1}; the
            ' folder name is concatenated into the format string, and {0} is not used.
            sr.Write(" valfil -n " + _FldNameMain + " {1}" & vbLf, _FldDirMain, buffer)
            sr.Write(" valfil -d " + _FldNameMain + " {1}" & vbLf, _FldDirMain, buffer)

            sr.Write("fi" & vbLf)
            sr.Write(vbLf)

            ' The same copy runs again outside the if block, so the .srf is refreshed whether or
            ' not the .fde was already in FIL.
            If UCase(_DbType) = "ORACLE" Then
                sr.Write("cp -f {0}/{1}.ora {2}/FIL/{1}.srf" & vbLf, strDir, buffer, _FldDirMain)
            Else
                Tra.error("Unknown database type : " + _DbType + ". ( LibAdmAdonix.GenerationScriptsAppliUnix)")
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If
            ' The .dat and .fde files are always copied, while the .cfg file is copied only when
            ' it exists in FILPLAT.
            sr.Write("cp -f {0}/{1}.dat {2}/FIL/{1}.dat" & vbLf, strDir, buffer, _FldDirMain)
            sr.Write("cp -f {0}/{1}.fde {2}/FIL/{1}.fde" & vbLf, strDir, buffer, _FldDirMain)
            ' The shell test guards the copy, so a missing .cfg does not print an error in the
            ' log.
            sr.Write("if [ -f {0}/{1}.cfg ]" & vbLf, strDir, buffer)
            sr.Write(" then cp -f {0}/{1}.cfg {2}/FIL/{1}.cfg" & vbLf, strDir, buffer, _FldDirMain)
            sr.Write("fi" & vbLf)
            ' valfil -s output is redirected into the table's .tra file in FIL; the extra
            ' AdxMainFil argument is ignored by the format.
            sr.Write("valfil -s  {0} {1} > {2}/FIL/{1}.tra" & vbLf, _FldNameMain, buffer, _FldDirMain, AdxMainFil)
            ' cat sends the .tra content to the script's own output, so the valfil result shows up
            ' in the caller's log.
            sr.Write("cat {2}/FIL/{1}.tra" & vbLf, _FldNameMain, buffer, _FldDirMain, AdxMainFil)
            sr.Write("# --------------------------------------------------" & vbLf)

            buffer = reader.ReadLine
        End While
        reader.Close()



        sr.Write(" " & vbLf)
        sr.Write("#################################################" & vbLf)
        sr.Write(" " & vbLf)

        ' The system tables are listed by their .srf files into _lstfilplatsys.txt, in FILPLATSYS
        ' on the server.
        strCommand = "cd " + strDirSys + vbLf + "ls *.srf > _lstfilplatsys.txt"
        strRep = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strResult, strError)
        If strRep = AdxServeur.CST_RESPONSE_OK AndAlso strError = "" Then
            Tra.info("Tables list from FILPLATSYS in main folder created. (LibAdmAdonix.GenerationScriptsAppliUnix)")
        Else
            Tra.error("Error while creating tables list from FILPLATSYS in main folder : " + strRep + ". (LibAdmAdonix.GenerationScriptsAppliUnix)" + vbCrLf + strError)
            Return strRep
        End If
        ' Returns after this point leave the writer open, unlike the FILPLAT steps above.
        strRep = _adxAdmSolution.AdxSadfsqCli.getFile(strDirSys + "/" + "_lstfilplatsys.txt", res & Config.PLATFORMSEP & "_lstfilplatsys.txt")
        If strRep <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while retrieving tables list from FILPLATSYS in main folder : " + strRep + ". (LibAdmAdonix.GenerationScriptsAppliUnix)")
            Return strRep
        End If
        ' Same loop pattern as for FILPLAT, but system tables get no .dat or .fde copy and no
        ' valfil -n or -d.
        reader = New StreamReader(res & Config.PLATFORMSEP & "_lstfilplatsys.txt", Codage_8859_1)
        buffer = reader.ReadLine
        While buffer IsNot Nothing
            ' ABANK.srf becomes ABANK; a name without the suffix is used as it is.
            If buffer.EndsWith(".srf", StringComparison.Ordinal) Then buffer = buffer.Substring(0, buffer.Length - 4)

            ' The same "dossier@table" marker separates the system tables in the log.
            sr.Write("echo {0}@{1}" & vbLf, _FldNameMain, buffer)

            If UCase(_DbType) = "ORACLE" Then
                ' The name comes from the .srf listing, but the file copied is the .ora of the
                ' same base name, which becomes FIL/<table>.srf.
                sr.Write("cp {0}/{1}.ora {2}/FIL/{1}.srf" & vbLf, strDirSys, buffer, _FldDirMain)
            Else
                Tra.error("Unknown database type : " + _DbType + ". ( LibAdmAdonix.GenerationScripsAppliUnix)")
                Return "ERR_UNKNOWN_DATABASE_TYPE"
            End If
            ' The system table .cfg is optional, as in FILPLAT.
            sr.Write("if [ -f {0}/{1}.cfg ]" & vbLf, strDirSys, buffer)
            sr.Write(" then cp {0}/{1}.cfg {2}/FIL/{1}.cfg" & vbLf, strDirSys, buffer, _FldDirMain)
            sr.Write("fi" & vbLf)
            ' The old .tra is removed before valfil -s writes a new one, and cat then prints it.
            sr.Write("rm -f {0}/FIL/{1}.tra " & vbLf, _FldDirMain, buffer)
            sr.Write("valfil -s {0} {1} > {2}/FIL/{1}.tra" & vbLf, _FldNameMain, buffer, _FldDirMain, AdxMainFil)
            sr.Write("cat {0}/FIL/{1}.tra " & vbLf, _FldDirMain, buffer)
            sr.Write("# --------------------------------------------------" & vbLf)
            buffer = reader.ReadLine
        End While
        reader.Close()


        ' _adxmainfil.sh is complete only once both lists have been processed.
        sr.Close()
        Tra.info("Creation of _adxmainfil.sh done. (LibAdmAdonix.GenerationScripsAppliUnix)")

        ' An update leaves an X3.new marker holding a single space in the local Scripts folder. A
        ' creation instead touches .users and .passwd in the main folder on the server.
        If _bUpdate = True Then
            sr = New StreamWriter(res & Config.PLATFORMSEP & "X3.new", False, Codage_8859_1)
            sr.Write(" ")
            sr.Close()
        Else
            ' touch creates the files empty if they are missing and keeps the content of existing
            ' ones.
            strCommand = "touch " + _FldDirMain + "/.users" + vbLf
            strCommand = strCommand + "touch " + _FldDirMain + "/.passwd" + vbLf
            strRep = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strResult, strError)
            If strRep <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then
                Tra.error("Error when creating files .users and .passwd in main folder : " + strRep + ". (LibAdmAdonix.GenerationScriptsAppliUnix)" + vbCrLf + strError)
                Return strRep
            End If
        End If

        ' X3_PUB/.users under _FldDir is touched in both cases, after the update or creation step
        ' above.
        strCommand = "touch " + _FldDir + "/X3_PUB/.users" + vbLf
        strRep = _adxAdmSolution.AdxSadfsqCli.runCmd(strCommand, strResult, strError)

        If strRep <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then
            Tra.error("Erreur when creating file .users in X3_PUB : " + strRep + ". (LibAdmAdonix.GenerationScriptsAppliUnix)" + vbCrLf + strError)
            Return strRep
        End If

        ' The literal "OK" is returned, while the intermediate checks compare against
        ' CST_RESPONSE_OK.
        Return "OK"
    End Function
#End Region


End Class
