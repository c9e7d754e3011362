' Checks on the database server that a schema's login has the expected role memberships. When
' enabled, it also checks that the schema's filegroups are online. It also runs the server-side
' creation scripts that must be followed by that check. RunVerifSchemaBaseSqlServer builds a SQL
' script as text and uploads it with a command file through AdxSadfsqCli. It then runs osql
' remotely, downloads the log and parses its star-separated rows into three flags. The three
' RunCreateUser* methods run a .bat or .sh under a long client timeout and restore the default
' timeout. They then call RunVerifSchemaBase on _FldNameMain, which picks the Oracle or SQL Server
' check from _DbType. Every method reports through a string: "OK", a fixed error code, or the
' client's runCmd response when the script itself fails.
#Region "Imports"

Imports System.IO
Imports System.Runtime.InteropServices
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.AdxComponents

#End Region

Partial Public Class ServeurAppli



#Region "Verification schema"
    ' --------------------------------------------------------------------------------------------------------
    ' Vérification d'existence d'un user SQLServer
    ' --------------------------------------------------------------------------------------------------------
    Private Function RunVerifSchemaBaseSqlServer(ByVal pstrSchema As String) As String

        ' ostr receives the response of each remote client call; comparing it to
        ' AdxServeur.CST_RESPONSE_OK is the success test after every upload, run and download
        ' step.
        Dim ostr As Object
        Dim chrSep As String
        Dim strLineCmdLoad As String
        Dim strSqlQuery As String
        Dim strQueryFileName As String
        Dim strCmdFileName As String
        Dim strTraceFileName As String
        Dim strTraceFileNameLoc As String
        Dim strServer As String
        Dim strLibPlat As String
        Dim strError As String
        Dim strOutputString As String

        Dim SqlFileGroup As String

        ostr = "OK"

        ' The platform separator is applied to the query file path only; the command and trace
        ' paths below are built with fixed backslashes, so the command file is always a
        ' Windows-style path.
        If _adxAdmSolution.PlateForm = ConfigCST.CST_UNIX Then
            chrSep = "/"
        Else
            chrSep = "\"
        End If

        ' Path du fichier de requete
        strQueryFileName = _AdxDir + chrSep + "tmp" + chrSep + "test_user_" + pstrSchema + ".sql"

        ' Path du fichier de traces sous NT
        strTraceFileName = _AdxDir + "\tmp\show_user_" + pstrSchema + ".log"

        ' Path du fichier de commande sous NT
        strCmdFileName = _AdxDir + "\tmp\show_user_" + pstrSchema + ".cmd"

        ' Path du fichier de traces du poste windows
        strTraceFileNameLoc = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "show_user_" & pstrSchema & ".log"

        ' Positionnement de la variable SqlFileGroup
        If _SqlOtherFileGroup = "2" Then
            ' Only the value "2" switches on both the filegroup listing query and the later
            ' online-state check; any other value, including empty, skips both.
            SqlFileGroup = "YES"
        Else
            SqlFileGroup = "NO"
        End If

        ' Construction du fichier sql de lancement du script de creation
        strSqlQuery = ""
        ' The script is fed to osql, where each "go" ends a batch, so the database switch, the
        ' role query and the optional filegroup query run as separate batches.
        strSqlQuery = strSqlQuery + "use " + _SqlBase + " 						" + CrLf
        strSqlQuery = strSqlQuery + "go								" + CrLf
        strSqlQuery = strSqlQuery + CrLf


        ' The trimmed version string selects the catalog: "8" or "2000" uses the older
        ' sysusers/sysmembers/syslogins tables, and any other value uses the sys.* views. For
        ' example, "2000" yields two-column rows and "2008" yields four-column rows.
        _DbVer = _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver").Trim

        ' Older catalog: one row per role that the login's database user belongs to, giving login
        ' name and role name; the user must have database access and be a SQL login.
        If _DbVer = "8" Or _DbVer = "2000" Then
            ' Affichage Role -> Schema
            strSqlQuery = strSqlQuery + "select " + CrLf
            strSqlQuery = strSqlQuery + "	tt.name," + CrLf
            strSqlQuery = strSqlQuery + "	tt2.name" + CrLf
            strSqlQuery = strSqlQuery + "from " + CrLf
            strSqlQuery = strSqlQuery + "	sysusers as tt, " + CrLf
            strSqlQuery = strSqlQuery + "	sysusers as tt2, " + CrLf
            strSqlQuery = strSqlQuery + "	sysmembers as cc," + CrLf
            strSqlQuery = strSqlQuery + "	master.dbo.syslogins as oo " + CrLf
            strSqlQuery = strSqlQuery + "where " + CrLf
            strSqlQuery = strSqlQuery + "	tt.sid = oo.sid " + CrLf
            ' Single quotes are doubled so the name stays inside the SQL literal, e.g. O'Neil
            ' becomes 'O''Neil'.
            strSqlQuery = strSqlQuery + "	and oo.name='" + Replace(pstrSchema, "'", "''") + "'" + CrLf
            strSqlQuery = strSqlQuery + "	and tt.hasdbaccess=1" + CrLf
            strSqlQuery = strSqlQuery + "	and tt.islogin=1" + CrLf
            strSqlQuery = strSqlQuery + "	and tt.issqluser=1" + CrLf
            strSqlQuery = strSqlQuery + "	and cc.memberuid=tt.uid " + CrLf
            strSqlQuery = strSqlQuery + "	and cc.groupuid=tt2.uid" + CrLf
        Else
            ' Newer catalog: one row per role the login's user belongs to. It gives login name,
            ' role name, a permission granted to that role on the schema of the same name, and
            ' that schema's name.
            strSqlQuery = strSqlQuery + "select " + CrLf
            strSqlQuery = strSqlQuery + "	oo.name," + CrLf
            strSqlQuery = strSqlQuery + "	yy3.name," + CrLf
            strSqlQuery = strSqlQuery + "	vv2.permission_name," + CrLf
            strSqlQuery = strSqlQuery + "	vv2.name" + CrLf
            strSqlQuery = strSqlQuery + "from " + CrLf
            strSqlQuery = strSqlQuery + "	sys.sysusers as tt, " + CrLf
            strSqlQuery = strSqlQuery + "	sys.syslogins as oo, " + CrLf
            strSqlQuery = strSqlQuery + "	sys.database_principals as yy, " + CrLf
            strSqlQuery = strSqlQuery + "	sys.database_principals as yy3 " + CrLf
            ' The derived table keeps only permissions whose major_id is the schema named
            ' pstrSchema. The left outer join keeps roles holding no such permission, with the
            ' last two columns left NULL, so membership rows still appear.
            strSqlQuery = strSqlQuery + "		LEFT OUTER JOIN (select dd.name as name, vv.grantee_principal_id as grantee_principal_id, vv.permission_name as permission_name from sys.database_permissions as vv,sys.schemas as dd where  vv.major_id = dd.schema_id and dd.name = '" + Replace(pstrSchema, "'", "''") + "') as vv2 on yy3.principal_id=vv2.grantee_principal_id, " + CrLf
            strSqlQuery = strSqlQuery + "	sys.database_role_members as ff " + CrLf
            strSqlQuery = strSqlQuery + "where " + CrLf
            ' These joins tie role membership to the database user, match that user to the server
            ' login by sid, and restrict the login to pstrSchema with database access as a SQL
            ' login.
            strSqlQuery = strSqlQuery + "	ff.role_principal_id = yy3.principal_id" + CrLf
            strSqlQuery = strSqlQuery + "	and ff.member_principal_id = yy.principal_id" + CrLf
            strSqlQuery = strSqlQuery + "	and tt.sid = yy.sid " + CrLf
            strSqlQuery = strSqlQuery + "	and tt.sid = oo.sid " + CrLf
            strSqlQuery = strSqlQuery + "	and oo.name='" + Replace(pstrSchema, "'", "''") + "'" + CrLf
            strSqlQuery = strSqlQuery + "	and tt.hasdbaccess=1" + CrLf
            strSqlQuery = strSqlQuery + "	and tt.islogin=1" + CrLf
            strSqlQuery = strSqlQuery + "	and tt.issqluser=1" + CrLf
        End If

        strSqlQuery = strSqlQuery + CrLf
        strSqlQuery = strSqlQuery + "go								" + CrLf
        strSqlQuery = strSqlQuery + CrLf

        ' The filegroup listing is appended as its own batch in the same script, so one osql run
        ' yields both result sets in one log. In the newer form, state_desc is the last column,
        ' which the online check relies on.
        If SqlFileGroup = "YES" Then
            If _DbVer = "8" Or _DbVer = "2000" Then
                strSqlQuery = strSqlQuery + CrLf
                strSqlQuery = strSqlQuery + "select aa.groupname, bb.filename from sysfiles bb, sysfilegroups aa where aa.groupid=bb.groupid" + CrLf
                strSqlQuery = strSqlQuery + "go								" + CrLf
                strSqlQuery = strSqlQuery + CrLf
            Else
                strSqlQuery = strSqlQuery + CrLf
                strSqlQuery = strSqlQuery + "select aa.name, bb.physical_name, state_desc from sys.filegroups aa, sys.database_files bb where aa.data_space_id = bb.data_space_id" + CrLf
                strSqlQuery = strSqlQuery + "go								" + CrLf
                strSqlQuery = strSqlQuery + CrLf
            End If
        End If

        ' Send information
        ostr = _adxAdmSolution.AdxSadfsqCli.putFile(strQueryFileName, strSqlQuery)
        ' An upload failure stops before anything is written to the command file and returns
        ' ERR_CHECK_FILEGROUP.
        If ostr <> AdxServeur.CST_RESPONSE_OK Then

            ' Erreur envoi information
            ' --------------------------------------------------------------------------
            Tra.Error("Error sending sql file for storage checking. " & ostr & " (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
            Return "ERR_CHECK_FILEGROUP"
        End If

        ' Creer commande select storage
        ' -------------------------------------------------------------------------------------------
        strLineCmdLoad = ""

        ' Env permanent
        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_AdxDir + "\bin\env.bat") = AdxServeur.CST_RESPONSE_OK Then
            ' The env.bat call is written before the osql line so the server environment is set
            ' for it; it is added only when that file exists on the server.
            strLineCmdLoad = strLineCmdLoad + "call " + _AdxDir + "\bin\env.bat" + CrLf
        End If

        ' Only named instances get "-S server\instance". For MSSQLSERVER the -S switch is left
        ' out, so osql connects to the default instance on the machine running the command.
        strServer = _DbServer & "\" & _SqlInstance
        strLibPlat = _DbHome & "\Binn\"
        If SqlInternalPwd = "" Then
            If _SqlInstance = "MSSQLSERVER" Then
                ' "-s *" sets the column separator that the parser later splits on. "-w 5000"
                ' widens output lines so rows do not wrap across lines. -i and -o name the
                ' uploaded script and the server-side log. When SqlInternalPwd is empty, -P is
                ' written with no value.
                strLineCmdLoad = strLineCmdLoad & """" & strLibPlat & "osql"" -s * -w 5000 -U sa -d " & _SqlBase & " -i " & strQueryFileName & " -o " & strTraceFileName & " -P " & vbCrLf
            Else
                strLineCmdLoad = strLineCmdLoad & """" & strLibPlat & "osql"" -s * -w 5000 -U sa -S " & strServer & " -d " & _SqlBase & " -i " & strQueryFileName & " -o " & strTraceFileName & " -P " & vbCrLf
            End If
        Else
            If _SqlInstance = "MSSQLSERVER" Then
                strLineCmdLoad = strLineCmdLoad & """" & strLibPlat & "osql"" -s * -w 5000 -U sa -d " & _SqlBase & " -i " & strQueryFileName & " -o " & strTraceFileName & " -P " & _SqlInternalPwd & CrLf
            Else
                strLineCmdLoad = strLineCmdLoad & """" & strLibPlat & "osql"" -s * -w 5000 -U sa -S " & strServer & " -d " & _SqlBase & " -i " & strQueryFileName & " -o " & strTraceFileName & " -P " & _SqlInternalPwd & CrLf
            End If
        End If

        ' -------------------------------------------------------------------------------
        ' Send de la commande
        ' -------------------------------------------------------------------------------
        ostr = _adxAdmSolution.AdxSadfsqCli.putFile(strCmdFileName, strLineCmdLoad)
        ' The query file already uploaded is removed here, because this failure returns before the
        ' normal clean-up.
        If ostr <> AdxServeur.CST_RESPONSE_OK Then

            ' Erreur envoi information
            ' --------------------------------------------------------------------------
            _adxAdmSolution.AdxSadfsqCli.delFile(strQueryFileName)
            Tra.Error("Error sending command file for tablespace checking. " & ostr & " (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
            Return "ERR_CHECK_TABLESPACE"
        End If

        ' -------------------------------------------------------------------------------
        ' Lancement de la commande
        ' -------------------------------------------------------------------------------
        ostr = _adxAdmSolution.AdxSadfsqCli.runCmd(strCmdFileName, strOutputString, strError)

        ' Both uploaded files are deleted before the run result is tested, so they go on success
        ' and failure alike. With BDEBUG set they stay on the server for inspection.
        If Not cfg.BDEBUG Then
            _adxAdmSolution.AdxSadfsqCli.delFile(strQueryFileName)
            _adxAdmSolution.AdxSadfsqCli.delFile(strCmdFileName)
        End If

        ' Any text on the error stream counts as a failure even when runCmd returns OK.
        If ostr <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then

            ' Erreur lancement de la commande
            ' --------------------------------------------------------------------------
            Tra.Error("Error lauching sql file for storage checking. " & ostr & " (LibAdmAdonix.RunVerifSchemaBaseSqlServer)" & CrLf & strError)
            Tra.Error(strOutputString)
            Tra.Error(strError)
            Return "ERR_CHECK_FILEGROUP"
        End If

        ' -------------------------------------------------------------------------------
        ' Recuperation du fichier de traces sur le poste windows
        ' -------------------------------------------------------------------------------
        ostr = _adxAdmSolution.AdxSadfsqCli.getFile(strTraceFileName, strTraceFileNameLoc)
        ' The server log is deleted after the download attempt whether or not it succeeded, unless
        ' BDEBUG is set; only the local copy is parsed.
        If Not cfg.BDEBUG Then
            _adxAdmSolution.AdxSadfsqCli.delFile(strTraceFileName)
        End If

        If ostr <> AdxServeur.CST_RESPONSE_OK Then

            ' Erreur reception de l'information
            ' --------------------------------------------------------------------------
            Tra.Error("Error getting file for storage checking. " & ostr & " (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
            Return "ERR_CHECK_FILEGROUP"
        End If

        Dim sr As StreamReader
        sr = Nothing

        Try
            sr = New StreamReader(strTraceFileNameLoc)

            Dim line As String = Nothing

            ' The whole log is read into one string so it can be scanned twice, once for roles and
            ' once for filegroups.
            line = sr.ReadToEnd()
            ' osql writes "DBNETLIB" when it cannot reach the server. Finding that text anywhere
            ' in the log ends the check with ERR_USER_CREATION before any row is parsed.
            If line.IndexOf("DBNETLIB") > -1 Then
                'connexion impossible
                sr.Close()

                Tra.Error("Could not connect to database :  (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
                Tra.Error(line)
                Tra.Error("Please check server and database are running and network protocols are enabled in database instance")
                Tra.Error("Could not check database schema creation.  (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
                Return "ERR_USER_CREATION"
            End If

            'Lecture des trace de la verification de l'existence des user et roles
            Dim sr2 As StringReader = New StringReader(line)
            Dim lineTra As String

            ' All three flags must end up True for the schema to pass; each is set by at least one
            ' matching row.
            Dim bAdonixExist = False
            Dim bUserAdonixExist = False
            Dim bAdminAdonixExist = False

            Do
                lineTra = sr2.ReadLine()
                If lineTra Is Nothing Then
                    Exit Do
                End If

                lineTra = lineTra.Trim

                ' Splitting on '*' matches the "-s *" option, and trimming removes osql's column
                ' padding. For example, "SCH   *USER_ADONIX " becomes "SCH" and "USER_ADONIX".
                Dim tab_lineTra() = lineTra.Split("*"c)
                Dim i2 As Integer
                For i2 = 0 To tab_lineTra.Length - 1
                    tab_lineTra(i2) = tab_lineTra(i2).Trim
                Next

                ' Only rows whose first column equals the schema name exactly, case included, are
                ' examined. Header lines, dashed lines and filegroup rows are passed over.
                If tab_lineTra(0) = pstrSchema Then
                    ' For application versions starting with "V14" or "140", the expected roles
                    ' are the fixed names db_owner, USER_ADONIX and ADMIN_ADONIX. Other versions
                    ' use role names derived from _MainFldName and the schema.
                    If _adxSolution.ComponentApplication.Version.StartsWith("V14") OrElse _adxSolution.ComponentApplication.Version.StartsWith("140") Then
                        If tab_lineTra(1) = "db_owner" Then
                            If cfg.BDEBUG Then
                                Tra.Info("found : " & lineTra)
                            End If
                            bAdonixExist = True
                        ElseIf tab_lineTra(1) = "USER_ADONIX" Then
                            If cfg.BDEBUG Then
                                Tra.Info("found : " & lineTra)
                            End If
                            bUserAdonixExist = True
                        ElseIf tab_lineTra(1) = "ADMIN_ADONIX" Then
                            If cfg.BDEBUG Then
                                Tra.Info("found : " & lineTra)
                            End If
                            bAdminAdonixExist = True
                        End If
                    Else
                        ' Membership in the role _MainFldName + "_ADX_SYS" satisfies the first
                        ' flag for non-V14 versions.
                        If tab_lineTra(1) = _MainFldName + "_ADX_SYS" Then
                            If cfg.BDEBUG Then
                                Tra.Info("found : " & lineTra)
                            End If
                            bAdonixExist = True
                        ElseIf tab_lineTra(1) = pstrSchema + "_ADX" AndAlso tab_lineTra.Length < 4 Then
                            ' The 8/2000 query returns only the login and role columns, so
                            ' membership in <schema>_ADX is all that can be checked there.
                            If cfg.BDEBUG Then
                                Tra.Info("found : " & lineTra)
                            End If
                            bUserAdonixExist = True
                            bAdminAdonixExist = True
                        ElseIf tab_lineTra(1) = pstrSchema + "_ADX" AndAlso tab_lineTra(2) = "ALTER" AndAlso tab_lineTra(3) = pstrSchema Then
                            If cfg.BDEBUG Then
                                Tra.Info("found : " & lineTra)
                            End If
                            bUserAdonixExist = True
                        ElseIf tab_lineTra(1) = pstrSchema + "_ADX" AndAlso tab_lineTra(2) = "CONTROL" AndAlso tab_lineTra(3) = pstrSchema Then
                            If cfg.BDEBUG Then
                                Tra.Info("found : " & lineTra)
                            End If
                            bAdminAdonixExist = True
                        End If
                    End If
                End If
            Loop

            ' If any flag is still False, the check returns ERR_USER_CREATION and logs at Info
            ' level. When all three are set and the filegroup check is off, the check passes.
            If bAdonixExist AndAlso bUserAdonixExist AndAlso bAdminAdonixExist Then
                'contrôle du nom des filegroup
                If SqlFileGroup = "YES" Then
                    ' Second pass over the same log text, looking only for filegroup rows.
                    Dim sr3 As StringReader = New StringReader(line)
                    Dim lineTra3 As String
                    Do
                        lineTra3 = sr3.ReadLine()
                        If lineTra3 Is Nothing Then
                            Exit Do
                        End If

                        lineTra3 = lineTra3.Trim

                        ' Filegroups are recognised by the prefixes <schema>_DAT and <schema>_IDX;
                        ' other rows are ignored. The older catalog has no state column, so
                        ' matching rows there are only logged.
                        If lineTra3.StartsWith(pstrSchema + "_DAT") OrElse lineTra3.StartsWith(pstrSchema + "_IDX") Then
                            If _DbVer = "8" Or _DbVer = "2000" Then
                                If cfg.BDEBUG Then
                                    Tra.Info("found : " & lineTra3)
                                End If
                            Else
                                ' The trimmed row must end with the state ONLINE. The first
                                ' filegroup in another state stops the scan with
                                ' ERR_FILEGROUP_CREATION. If no matching filegroup rows exist, the
                                ' check passes.
                                If Not lineTra3.EndsWith("ONLINE") Then
                                    'storage pas online
                                    sr.Close()

                                    Tra.Error("Storage is not online :  (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
                                    Tra.Error(lineTra3)
                                    Tra.Error("Database filegroups check failed.  (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
                                    If cfg.BDEBUG Then
                                        Tra.Error(line)
                                    End If
                                    Return "ERR_FILEGROUP_CREATION"
                                End If
                            End If
                        End If
                    Loop
                End If
            Else
                sr.Close()
                Tra.Info("Database user " & pstrSchema & " and roles are not available.  (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
                Tra.Info("Database schema check failed.  (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
                If cfg.BDEBUG Then
                    Tra.Error(line)
                End If
                Return "ERR_USER_CREATION"
            End If

            sr.Close()

        Catch e As Exception
            ' Any exception while opening, reading or parsing the local log closes the reader if
            ' it was opened and maps to ERR_CHECK_FILEGROUP.
            If Not sr Is Nothing Then
                sr.Close()
            End If
            Tra.Error("Error opening file for for storage checking. " + e.Message + " (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
            Return "ERR_CHECK_FILEGROUP"
        End Try

        Tra.Info("Database schema " & pstrSchema & " is available and storages are online (LibAdmAdonix.RunVerifSchemaBaseSqlServer)")
        Return "OK"
    End Function

    ' --------------------------------------------------------------------------------------------------------
    ' Vérification d'existence d'un user
    ' --------------------------------------------------------------------------------------------------------
    Private Function RunVerifSchemaBase(ByVal pstrSchema As String) As String

        ' The comparison ignores case, so "oracle" also routes to the Oracle check; every other
        ' value, including empty, routes to the SQL Server check.
        If UCase(_DbType) = "ORACLE" Then
            Return Me.RunVerifSchemaBaseOracle(pstrSchema)
        Else
            Return Me.RunVerifSchemaBaseSqlServer(pstrSchema)
        End If
    End Function

#End Region

#Region "Creer schema"

    ' ----------------------------------------------------------------------------------
    ' Creation Main Database
    ' ----------------------------------------------------------------------------------
    Private Function RunCreateUserMainNT() As String

        Dim strSortie As String
        Dim strPathCmdPF As Object
        Dim strCmdFileName As String
        Dim strOutputString As String
        Dim strError As String
        Dim strResult As String

        ' -------------------------------------------------------------------------------
        ' Generation du fichier de creation des tablespaces
        ' -------------------------------------------------------------------------------
        strPathCmdPF = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"

        ' The script name is "_adxcreate" plus the lower-cased main folder name. For example,
        ' "SEED" gives _adxcreateseed.bat, run from the FILPLAT folder under _FldDirMain.
        strCmdFileName = "_adxcreate" + LCase(_FldNameMain)

        ' The long timeout covers the script run. The default is restored on both the failure and
        ' success paths before verification, so the later check's calls use the normal timeout.
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        Tra.Info("Launching " & strCmdFileName & ".bat ... (LibAdmAdonix.RunCreateUserMainNT)")

        ' The two passwords are decrypted from the database dictionary and passed as script
        ' arguments. Standard output is redirected to a .tra file beside the script, which the
        ' error messages point the user to.
        strSortie = _FldDirMain + "\FILPLAT\" + strCmdFileName + ".bat " + _
                    AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & " " & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.orainternalpwd")) & _
                    " > " + _FldDirMain + "\FILPLAT\" + strCmdFileName + ".tra"

        strResult = _adxAdmSolution.AdxSadfsqCli.runCmd(strSortie, strOutputString, strError)
        ' On failure, the runCmd response is returned as-is rather than a fixed code, so the
        ' caller sees the client's own status.
        If strResult <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then

            ' Erreur creation de la database
            ' -----------------------------------------------------------------------
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.Error("Error while executing " & strCmdFileName & ".bat : " & strResult & ". (LibAdmAdonix.RunCreateUserMainNT)" & vbCrLf & strError)
            Return strResult
        End If

        Tra.Info("Execution of " & strCmdFileName & ".bat done. (LibAdmAdonix.RunCreateUserMainNT)")
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        ' Verification que le user existe et que les filegroups sont online
        strResult = RunVerifSchemaBase(_FldNameMain)
        ' The verification result is compared without regard to case, and any non-OK code is
        ' passed back unchanged to the caller.
        If UCase(strResult) <> "OK" Then

            ' Erreur creation de la database
            ' -----------------------------------------------------------------------
            Tra.Error("Error while creating tablespace. Please check file " & _FldDirMain & "\FILPLAT\" & strCmdFileName & ".tra on server. (LibAdmAdonix.RunCreateUserMainNT)")
            Return strResult
        End If

        Return "OK"
    End Function

    ' ----------------------------------------------------------------------------------
    ' Creation Main User SQLServer
    ' ----------------------------------------------------------------------------------
    Private Function RunCreateUserSQLMainNT() As String

        Dim strSortie As String
        Dim strPathCmdPF As Object
        Dim strCmdFileName As String
        Dim strOutputString As String
        Dim strError As String
        Dim strResult As String

        ' -------------------------------------------------------------------------------
        ' Generation du fichier de creation des tablespaces
        ' -------------------------------------------------------------------------------
        strPathCmdPF = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"

        ' The SQL Server user script is named after the database, e.g. _SqlBase "X3DB" gives
        ' X3DB_CrUsr.bat. Its single argument is _SqlInternalPwd as held in the field, with no
        ' decryptPasswd call.
        strCmdFileName = _SqlBase + "_CrUsr"

        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        Tra.Info("Launching " & strCmdFileName & ".bat ... (LibAdmAdonix.RunCreateUserSQLMainNT)")

        strSortie = _FldDirMain + "\FILPLAT\" + strCmdFileName + ".bat " + _
                    _SqlInternalPwd & _
                    " > " + _FldDirMain + "\FILPLAT\" + strCmdFileName + ".tra"

        strResult = _adxAdmSolution.AdxSadfsqCli.runCmd(strSortie, strOutputString, strError)
        If strResult <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then

            ' Erreur creation de la database
            ' -----------------------------------------------------------------------
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.Error("Error while executing " & strCmdFileName & ".bat : " & strResult & ". (LibAdmAdonix.RunCreateUserSQLMainNT)" & vbCrLf & strError)
            Return strResult
        End If

        Tra.Info("Execution of " & strCmdFileName & ".bat done. (LibAdmAdonix.RunCreateUserSQLMainNT)")
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        ' Verification que le user existe et que les filegroups sont online
        strResult = RunVerifSchemaBase(_FldNameMain)
        ' The script ran, but the login, roles or filegroups did not pass the check, so the
        ' script's .tra output is the place to look.
        If UCase(strResult) <> "OK" Then

            ' Erreur creation de la database
            ' -----------------------------------------------------------------------
            Tra.Error("Error while creating user. Please check file " & _FldDirMain & "\FILPLAT\" & strCmdFileName & ".tra on server. (LibAdmAdonix.RunCreateUserSqlMainNT)")
            Return strResult
        End If

        Return "OK"
    End Function

    ' ----------------------------------------------------------------------------------
    ' Creation Main Database
    ' ----------------------------------------------------------------------------------
    Private Function RunCreateUserMainUnix() As String

        Dim strSortie As String
        Dim strPathCmdPF As Object
        Dim strCmdFileName As String
        Dim strOutputString As String
        Dim strError As String
        Dim strResult As String

        ' -------------------------------------------------------------------------------
        ' Generation du fichier de creation des tablespaces
        ' -------------------------------------------------------------------------------
        strPathCmdPF = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"

        ' Same sequence as the Windows variant, but it runs a .sh script and builds the FILPLAT
        ' paths with forward slashes.
        strCmdFileName = "_adxcreate" + LCase(_FldNameMain)

        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        Tra.Info("Launching " & strCmdFileName & ".sh ... (LibAdmAdonix.RunCreateUserMainUnix)")

        strSortie = _FldDirMain + "/FILPLAT/" + strCmdFileName + ".sh " + _
                    AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & " " & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.orainternalpwd")) & _
                    " > " + _FldDirMain + "/FILPLAT/" + strCmdFileName + ".tra"

        ' The failure test is the same as on Windows: a non-OK response or any error-stream text
        ' restores the default timeout and returns the response.
        strResult = _adxAdmSolution.AdxSadfsqCli.runCmd(strSortie, strOutputString, strError)
        If strResult <> AdxServeur.CST_RESPONSE_OK OrElse strError <> "" Then

            ' Erreur creation de la database
            ' -----------------------------------------------------------------------
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.Error("Error while executing " & strCmdFileName & ".sh : " & strResult & ". (LibAdmAdonix.RunCreateUserMainUnix)" & vbCrLf & strError)
            Return strResult
        End If

        Tra.Info("Execution of " & strCmdFileName & ".sh done. (LibAdmAdonix.RunCreateUserMainUnix)")
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        ' Verification que le user existe et que les filegroups sont online
        strResult = RunVerifSchemaBase(_FldNameMain)
        ' Verification of _FldNameMain runs through RunVerifSchemaBase, so on this path the
        ' database type chooses the Oracle or SQL Server check.
        If UCase(strResult) <> "OK" Then

            ' Erreur creation de la database
            ' -----------------------------------------------------------------------
            Tra.Error("Error while creating tablespace. Please check file " & _FldDirMain & "/FILPLAT/" & strCmdFileName & ".tra on server. (LibAdmAdonix.RunCreateUserMainUnix)")
            Return strResult
        End If

        Return "OK"
    End Function

#End Region

End Class
