' Sets up database connectivity on a remote runtime server. It registers a SQL Server ODBC data
' source through a registry import, writes an Oracle tnsnames.ora alias after reading sqlnet.ora,
' and removes runtime values from the remote registry. All remote work goes through
' _adxAdmAdxInstall.AdxSadfsqCli, and registry changes go through _Ctrl.AdxRegTest and
' _Ctrl.AdxRegImp. Settings come from shared fields such as _DbLink, _DbServer, _SqlInstance and
' _xmlComposantRuntime. GenTnsnamesOra must call SqlNetOraAuthent first, because that call
' supplies the domain suffix used to build the alias. The functions report their outcome as a
' returned string, either "OK" or a code starting with "WNG_".
Imports System.Xml
Imports BeldeLix.Console
Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Comm.Client


Partial Public Class ServeurMoteur

    ''' <summary>
    ''' Written as the first line of every generated registry text so the remote import accepts the
    ''' content as a registry file.
    ''' </summary>
    Private Const RegistryHeader As String = "Windows Registry Editor Version 5.00"


#Region "Creation de la Source de Donnee Sql Server"
    ''' <summary>
    ''' Returns "OK" or "WNG_CANT_CREATE_ODBC". It may first check whether the data source already
    ''' exists. It then finds the client driver DLL and its name, confirms the DLL exists on the
    ''' remote machine, and imports a registry text that deletes and then recreates the data source
    ''' named by _DbLink.
    ''' </summary>
    Private Function CreateSqlOdbc() As String
        Dim SqlOdbc As String
        Dim StrToImport As IO.StringWriter
        Dim strResultat As String
        Dim strDir As Object
        Dim strCmd As String
        Dim strDriverDll As String
        Dim strErr As String
        Dim DriverName As String
        Dim strLstOdbc As ArrayList
        Dim strLogDir As String
        Dim strKey As String
        Dim strServer As String
        Dim ExisteOdbc As Boolean
        Dim strSql As String
        Dim strSqlServer As String
        Dim strDataSource As String

        strDataSource = "Adonix - Sql Server - " & _SolutionName
        strDir = RessourceHelper.getTempDirectory(Me.cfg) & _
                    Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"
        ' 1) Verification  de la non presence de la source de donnee 
        SqlOdbc = False

        ' This name is used for the existence check, the ODBC Data Sources entry and the
        ' per-source key alike.
        strSql = _DbLink
        ' Si la chaine ODBC est forcee
        If Not _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink") Is Nothing Then
            ' si la ligne est a TRUE alors on check bien la source de donnee dans l'annuaire pres du runtime
            strKey = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink").InnerText
            ' Only "ON" or "TRUE", in any letter case, turns on the existence check. If the data
            ' source is found, the function returns "OK" and leaves it untouched. If it is
            ' missing, or the flag has any other value, the full creation below runs.
            If UCase(strKey) = "ON" OrElse UCase(strKey) = "TRUE" Then
                Tra.info("Checking Sql Server ODBC data source on " & _AdxServer & " ok. (LibAdmAdonix.CreateSqlOdbc)")
                strLstOdbc = New ArrayList
                ExisteOdbc = False
                ' Looks up strSql among the remote ODBC Data Sources values and reports the result
                ' in ExisteOdbc. A non-OK response means the lookup itself failed, so creation is
                ' abandoned rather than guessed at.
                strResultat = _Ctrl.AdxRegTest(_adxAdmAdxInstall.AdxSadfsqCli, strLstOdbc, "SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", strSql, ExisteOdbc, cfg)
                If strResultat <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.warning("Error while checking Sql Server ODBC data source on " & _AdxServer & " ok. (LibAdmAdonix.CreateSqlOdbc)")
                    Tra.warning(strResultat)
                    Return "WNG_CANT_CREATE_ODBC"
                Else
                    ' Si la source de donnee existe deja
                    If ExisteOdbc = False Then
                        SqlOdbc = False
                        Tra.info("No ODBC data source were found in registry. (LibAdmAdonix.CreateSqlOdbc)")
                    Else
                        Tra.info("Some ODBC data source were found in registry. (LibAdmAdonix.CreateSqlOdbc)")
                        SqlOdbc = True
                        Return "OK"
                    End If
                End If
            End If
        End If

        ' Recuperation du repertoire Windows et de la version du client Sql
        strLogDir = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp
        ' The remote Windows directory is the base for the driver DLL path. A reply starting with
        ' the error prefix aborts before any registry change.
        strResultat = _adxAdmAdxInstall.AdxdWhatCli.AskWhat("WINDIR")
        If strResultat.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX) Then
            Tra.warning("Error while retrieving value for WINDIR : " & strResultat & ". (LibAdmAdonix.CreateSqlOdbc)")
            Return "WNG_CANT_CREATE_ODBC"
        End If
        ' strServer holds only the Windows directory here. It later gets the System32 DLL suffix,
        ' and then has its backslashes doubled for the registry text.
        strServer = strResultat
        ' When runtime.odbc.dbhome is set and not blank, the client version is read from osql
        ' output. Otherwise the version comes from database.software.dbver in the solution
        ' dictionary.
        If Not _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome") Is Nothing AndAlso _
            _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText.Trim() <> "" Then
            ' La variable "runtime.odbc.dbhome" est renseignee on utilise donc 'osql -?'
            If _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText.IndexOf("""") <> -1 Then
                Tra.warning("Invalid value for runtime.odbc.dbhome on " & _AdxServer & ". (LibAdmAdonix.CreateSqlOdbc)")
                Return "WNG_CANT_CREATE_ODBC"
            End If
            ' For example, a dbhome of C:\SQL\90\Tools gives the command
            ' "C:\SQL\90\Tools\Binn\osql.exe" -?, which is run on the remote machine.
            strCmd = """" & _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.dbhome").InnerText.Trim() & "\Binn\osql.exe"" -?"
            ' The command's standard output lands in strDriverDll and its error output in strErr.
            ' Any error text counts as a failure, even when the response is OK.
            strResultat = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(strCmd, strDriverDll, strErr)
            If strResultat <> AdxServeur.CST_RESPONSE_OK OrElse strErr <> "" Then
                Tra.warning("Error while verifying Sql Server Client Version on " & _AdxServer & " : " & strResultat & ". (LibAdmAdonix.CreateSqlOdbc)" & vbCrLf & strDriverDll & CrLf & strErr)
                Return "WNG_CANT_CREATE_ODBC"
            End If
            Dim libSr As IO.StringReader = New IO.StringReader(strDriverDll)
            Dim strLigne As String
            Dim strColonne() As String
            ' Each output line is split on whitespace, and its second token is taken as a version.
            ' For example, "Version 10.50.1600.1" yields "10.50.1600.1", which selects
            ' SQLNCLI10.dll. The first matching line wins. If no line matches, strServer stays the
            ' bare Windows directory and DriverName stays unset when the file check runs.
            While libSr.Peek <> -1
                strLigne = libSr.ReadLine.Trim
                strColonne = strLigne.Split
                If strColonne.Length > 1 Then
                    If strColonne(1).StartsWith("9.") Then
                        strServer = strServer & "\System32\SQLNCLI.dll"
                        DriverName = "SQL Native Client"
                        Exit While
                    ElseIf strColonne(1).StartsWith("8.") Then
                        strServer = strServer & "\System32\SQLSRV32.dll"
                        DriverName = "SQL Server"
                        Exit While
                    ElseIf strColonne(1).StartsWith("10.") Then
                        strServer = strServer & "\System32\SQLNCLI10.dll"
                        DriverName = "SQL Server Native Client 10.0"
                        Exit While
                    ElseIf strColonne(1).StartsWith("11.") Then
                        strServer = strServer & "\System32\SQLNCLI11.dll"
                        DriverName = "SQL Server Native Client 11.0"
                        Exit While
                    End If
                End If
            End While
        ElseIf _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver") = "8" OrElse _
                _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver") = "2000" Then
            ' Version "8" or "2000" maps to SQLSRV32.dll, and "9", "10" and "11" map to the native
            ' clients. Any other value leaves the path and driver name as they were.
            strServer = strServer & "\System32\SQLSRV32.dll"
            DriverName = "SQL Server"
        ElseIf _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver") = "9" Then
            strServer = strServer & "\System32\SQLNCLI.dll"
            DriverName = "SQL Native Client"
        ElseIf _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver") = "10" Then
            strServer = strServer & "\System32\SQLNCLI10.dll"
            DriverName = "SQL Server Native Client 10.0"
        ElseIf _adxSolution.ComponentDatabase.dictionnaryGet("database.software.dbver") = "11" Then
            strServer = strServer & "\System32\SQLNCLI11.dll"
            DriverName = "SQL Server Native Client 11.0"
        End If
        ' The DLL must exist on the remote machine, checked with a DOS-style path, before anything
        ' is written to the registry.
        strResultat = _adxAdmAdxInstall.AdxSadfsqCli.isFileExistDos(strServer)
        If strResultat <> AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error while verifying Sql Server Client Version on " & _AdxServer & " : " & strResultat & ". (LibAdmAdonix.CreateSqlOdbc)" & vbCrLf & strDriverDll & CrLf & strErr)
            Return "WNG_CANT_CREATE_ODBC"
        End If

        ' 2) Creation du fichier registre
        strServer = strServer.Replace("\", "\\")
        SqlOdbc = True
        ' Procede a la creation d'un fichier au format registre
        ' Constitue d'entre autre informations, la Source de donnee ainsi que son nom
        ' Recuperation du 'Serveur\Instance' Sql
        strSqlServer = _DbServer & "\" & _SqlInstance
        ' Backslashes in strServer were just doubled because registry-file string values escape
        ' them. For example, C:\WINDOWS\System32\SQLNCLI.dll is written as
        ' C:\\WINDOWS\\System32\\SQLNCLI.dll.
        StrToImport = New IO.StringWriter()
        StrToImport.WriteLine(RegistryHeader)
        StrToImport.WriteLine()
        StrToImport.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources]")
        ' The first two blocks delete the list value ("=-") and the whole per-source key
        ' ("[-...]"), so no setting from an earlier definition survives. The creation blocks that
        ' follow in the same import rebuild both.
        StrToImport.WriteLine("""" & strSql & """=-")
        StrToImport.WriteLine()
        StrToImport.WriteLine("[-HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & strSql & "]")
        StrToImport.WriteLine()
        StrToImport.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources]")
        ' The ODBC Data Sources list maps the data source name to the driver name chosen above.
        StrToImport.WriteLine("""" & strSql & """=""" & DriverName & """")
        StrToImport.WriteLine()
        StrToImport.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & strSql & "]")
        StrToImport.WriteLine("""Driver""=""" & strServer & """")
        ' The default instance MSSQLSERVER is addressed by server name alone. A named instance
        ' uses SERVER\INSTANCE. For example, db01 with instance X3 is written as "DB01\\X3" and is
        ' read back as DB01\X3.
        If _SqlInstance = "MSSQLSERVER" Then
            StrToImport.WriteLine("""Server""=""" & UCase(_DbServer) & """")
        Else
            StrToImport.WriteLine("""Server""=""" & UCase(strSqlServer.Replace("\", "\\")) & """")
        End If
        StrToImport.WriteLine("""Database""=""" & _SqlBase & """")
        StrToImport.WriteLine("""LastUser""=""" & _FldNameMain & """")
        StrToImport.Close()
        ' Sends the assembled registry text to the remote machine and imports it there. A non-OK
        ' response is reported as a warning code.
        strResultat = _Ctrl.AdxRegImp(_adxAdmAdxInstall.AdxSadfsqCli, StrToImport.ToString(), Me.cfg)
        If strResultat <> AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error while transfering file SqlOdbc.reg (LibAdmAdonix.CreateSqlOdbc)")
            Tra.warning(strResultat)
            Return "WNG_CANT_CREATE_ODBC"
        End If
        Tra.info("Creation of Sql Server ODBC data source on " & _AdxServer & " ok. (LibAdmAdonix.CreateSqlOdbc)")
        Return "OK"
    End Function
#End Region

#Region "Verification de la configuration SqlNet"
    ''' <summary>
    ''' Copies the remote sqlnet.ora from _DbHome\network\admin into the local Scripts temp folder
    ''' and scans it. NAMES.DEFAULT_DOMAIN is returned through pstrExt, and an
    ''' AUTHENTICATION_SERVICES setting other than NONE yields "WNG_AUTHENTICATION_SERVICES".
    ''' Otherwise the function returns the response of the file copy.
    ''' </summary>
    Private Function SqlNetOraAuthent(ByRef pstrExt As String) As String
        '*======================================================================
        '* Function : SqlNetOraAuthent
        '*
        '* Objet : Verifie si la variable NAMES.DEFAULT_DOMAIN est bien renseignee
        '*
        '* Entree : aucun
        '*======================================================================
        Dim Detect As Boolean
        Dim SzTempDir As String
        Dim SzDirSep As String
        Dim SzLstSep As String
        Dim SzLigne As String
        Dim ipos As Integer
        Dim strResultat As String
        Dim flc As System.IO.StreamReader

        ' The remote platform decides the separator used in the remote sqlnet.ora path. The local
        ' copy always uses Config.PLATFORMSEP.
        If UCase(_AdxPlatform) = "UNIX" Then
            SzDirSep = "/" : SzLstSep = vbLf
        Else
            SzDirSep = "\" : SzLstSep = vbCrLf
        End If

        SzTempDir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"
        Detect = False
        ' If the file cannot be fetched, the domain is set blank so GenTnsnamesOra still builds an
        ' alias, and a warning code is returned.
        strResultat = _adxAdmAdxInstall.AdxSadfsqCli.getFile(_DbHome & SzDirSep & "network" & SzDirSep & "admin" & SzDirSep & "sqlnet.ora", SzTempDir & Config.PLATFORMSEP & "sqlnet.ora")
        ' C'est bien le "Dbhome" Oracle qui doit etre specifie
        If strResultat <> AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("File sqlnet.ora was not found. Using 'blank' domain by default. (LibAdmAdonix.GenTnsnamesOra)")
            pstrExt = ""
            Return "WNG_AUTHENTICATION_SERVICES"
        End If

        Try

            ' The copy is read as ISO-8859-1 (Latin-1) through Codage_8859_1.
            flc = New IO.StreamReader(SzTempDir & Config.PLATFORMSEP & "sqlnet.ora", Codage_8859_1)
            SzLigne = flc.ReadLine()
            While Not (SzLigne Is Nothing)
                SzLigne = Trim(SzLigne)
                ' The first 20 characters are exactly the length of NAMES.DEFAULT_DOMAIN, so a
                ' commented line starting with "#" never matches. The value is everything after
                ' the first "=". For example, "names.default_domain = world" gives "world". A
                ' later matching line overwrites an earlier one.
                If UCase(Left(SzLigne, 20)) = "NAMES.DEFAULT_DOMAIN" Then
                    Detect = True
                    ipos = InStr(SzLigne, "=")
                    If ipos > 0 Then
                        pstrExt = Right(SzLigne, Len(SzLigne) - ipos)
                        pstrExt = Trim(pstrExt)
                    Else
                        pstrExt = ""
                    End If
                End If
                ' Commented lines are skipped. The key is matched case-sensitively, but NONE is
                ' matched in any case, so "(NTS)" triggers the warning while "(none)" passes.
                ' Scanning continues after the warning so the domain can still be found.
                If Not (SzLigne.TrimStart().StartsWith("#")) And SzLigne.IndexOf("SQLNET.AUTHENTICATION_SERVICES") <> -1 Then
                    If UCase(SzLigne).IndexOf("NONE") = -1 Then
                        Tra.warning("SQLNET.AUTHENTICATION_SERVICES set in sqlnet.ora. Change value by NONE in sqlnet.ora file. (LibAdmAdonix.GenTnsnamesOra)")
                        strResultat = "WNG_AUTHENTICATION_SERVICES"
                    End If
                End If
                SzLigne = flc.ReadLine()
            End While
            flc.Close()

        Catch ex As Exception
            ' On a read error, pstrExt keeps whatever value it held before the failure, and the
            ' warning code is returned.
            Tra.warning("Could not retrieve NAMES.DEFAULT_DOMAIN and SQLNET.AUTHENTIFICATION_SERVICES in sqlnet.ora : " & ex.Message & ". Please verify value is NONE. (LibAdmAdonix.GenTnsnamesOra)")
            strResultat = "WNG_AUTHENTICATION_SERVICES"
        End Try

        Return strResultat
    End Function


    ''' <summary>
    ''' Writes a single TCP alias entry for _DbLink to tnsnames.ora in the remote runtime directory.
    ''' It returns "WNG_ORA_TNSNAMES" if the write fails. Otherwise it returns "OK", or the result
    ''' of SqlNetOraAuthent when that result was not "OK".
    ''' </summary>
    Private Function GenTnsnamesOra() As String
        '*======================================================================
        '* Function : GenTnsnamesOra
        '*
        '* Objet : transfert d'un fichier tnsnames cote serveur moteur
        '*
        '* Entree : aucun
        '*======================================================================
        Dim strext As String
        Dim SzFic As String
        Dim SzLig As String
        Dim strResultat As String
        Dim SzPort As String
        Dim SzDirSep As String
        Dim SzLstSep As String

        If UCase(_AdxPlatform) = "UNIX" Then
            SzDirSep = "/" : SzLstSep = vbLf
        Else
            SzDirSep = "\" : SzLstSep = vbCrLf
        End If

        ' The function-name return value holds the result when the code falls off the end. A
        ' warning from SqlNetOraAuthent therefore survives even when the file write succeeds.
        GenTnsnamesOra = "OK"
        ' Verification dans le fichier sqlnet.ora de la valeur de SQLNET.AUTHENTICATION_SERVICES
        strResultat = Me.SqlNetOraAuthent(strext)
        If strResultat <> "OK" Then
            GenTnsnamesOra = strResultat
        End If
        'initialisation du port par defaut
        If _OraPort = "" Then
            ' 1521 is used as the listener port when no Oracle port is configured.
            SzPort = "1521"
        Else
            SzPort = _OraPort
        End If
        SzFic = ""
        ' The alias is _DbLink alone when there is no domain or when _DbLink already holds a dot
        ' after its first character. Otherwise the domain is appended: "X3DB" with domain "world"
        ' becomes "X3DB.world =". A dot in first position does not count.
        If strext = "" Then
            SzFic = _DbLink & " =" & SzLstSep
        Else
            If _DbLink.IndexOf(".") > 0 Then
                SzFic = _DbLink & " =" & SzLstSep
            Else
                SzFic = _DbLink & "." & strext & " =" & SzLstSep
            End If
        End If
        ' The entry is joined with the remote platform's line separator. It takes its host from
        ' _DbServer, its port from SzPort and its service name from _OraSid.
        SzLig = SzFic
        SzLig = SzLig & "  (DESCRIPTION =" & SzLstSep
        SzLig = SzLig & "    (ADDRESS_LIST =" & SzLstSep
        SzLig = SzLig & "      (ADDRESS = (PROTOCOL = TCP)(HOST = " & _DbServer & ")(PORT = " & SzPort & "))" & SzLstSep
        SzLig = SzLig & "    )" & SzLstSep
        SzLig = SzLig & "    (CONNECT_DATA =" & SzLstSep
        SzLig = SzLig & "      (SERVICE_NAME = " & _OraSid & ")" & SzLstSep
        SzLig = SzLig & "    )" & SzLstSep
        SzLig = SzLig & "  )" & SzLstSep
        ' The remote path uses the remote separator, and the text is sent encoded as ISO-8859-1.
        strResultat = _adxAdmAdxInstall.AdxSadfsqCli.putFile(_AdxDir & SzDirSep & "tnsnames.ora", SzLig, AdxServeur.ENCODING_ISO_8859_1)
        If strResultat = AdxServeur.CST_RESPONSE_OK Then
            ' Separators and "=" are stripped from the alias header so the log shows just the
            ' alias name.
            Tra.info("Creation and transfer of file tnsnames.ora in runtime directory done. Alias : " & SzFic.Replace(SzLstSep, "").Replace("=", "") & " (LibAdmAdonix.GenTnsnamesOra)")
        Else
            Tra.warning("Error while creating file tnsnames.ora in runtime directory : " & strResultat & ". (LibAdmAdonix.GenTnsnamesOra)")
            Tra.warning("Please configure manually Oracle Sqlnet alias on runtime server. (LibAdmAdonix.GenTnsnamesOra)")
            Return "WNG_ORA_TNSNAMES"
        End If
    End Function
#End Region

#Region "Modification de la Registry (NT)"
    ''' <summary>
    ''' Deletes the runtime values under the X3RUNTIME key for this runtime name with one registry
    ''' import. For SQL Server, it then removes the ODBC data source unless that source is forced.
    ''' It returns "OK" or "WNG_CLEAN_REGISTRY".
    ''' </summary>
    Private Function CleanRegistryNT() As String
        '*======================================================================
        '* Function : CleanRegistryNT
        '*
        '* Objet : nettoyage de la base de registre cote serveur moteur
        '*
        '* Entree : aucun
        '*======================================================================
        Dim strResultat As String
        Dim SzTempDir As Object
        Dim SzLstImport As IO.StringWriter
        Dim SzKey As String
        Dim strLogDir As String
        Dim strDataSource As String

        SzTempDir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"
        Tra.info("Starting registry cleaning process. (LibAdmAdonix.CleanRegistryNT)")
        strLogDir = _adxAdmAdxInstall.AdxSadfsqCli.StrAdxDirTmp

        SzLstImport = New IO.StringWriter
        SzLstImport.WriteLine(RegistryHeader)
        SzLstImport.WriteLine()
        ' Every "=-" line below deletes one named value under this key. The key is named by
        ' _AdxName in upper case.
        SzLstImport.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\ADONIX\X3RUNTIME\" & UCase(_AdxName) & "]")

        SzKey = "ADXHSD"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ADXORAOPT"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ADXSDC"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ADXNOAR"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "DBTYP"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "NLS_SORT"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "UserService"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "UserServicePwd"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "SIZREQ"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "X3WEBHOME"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ORACLE_HOME"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ORACLE_SID"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ORACLE_VER"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ORACLE_SVER"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "LOCAL"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "TNS_ADMIN"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "NLS_LANG"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "SQLS7_OSQL"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "SQLS7_SID"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "DATASOURCE"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "SQL_INSTANCE"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "SQLS7_BASE"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "Port"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "Service"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "SHELL"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "TMPDIR"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "STUSIZE"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "PERFCNT"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ADXSDC"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "ADXGEN"
        SzLstImport.WriteLine("""" & SzKey & """=-")
        SzKey = "PATH"
        SzLstImport.WriteLine("""" & SzKey & """=-")

        SzLstImport.Close()
        ' If this import fails, the function returns before attempting to remove any ODBC data
        ' source.
        strResultat = _Ctrl.AdxRegImp(_adxAdmAdxInstall.AdxSadfsqCli, SzLstImport.ToString(), cfg)
        If strResultat <> AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error while cleaning runtime information in distant registry (LibAdmAdonix.CleanRegistryNT)")
            Tra.warning(strResultat)
            Return "WNG_CLEAN_REGISTRY"
        Else
            'Suppression eventuelle de la source de donnee Sql
            If UCase(_DbType) = "SQLSERVER" Then
                ' The data source named by _DbLink is the one CreateSqlOdbc registers, so it is
                ' removed here. When runtime.odbc.forcedblink is ON or TRUE, it is left in place,
                ' matching the case where CreateSqlOdbc only checks for it.
                strDataSource = _DbLink
                If Not _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink") Is Nothing Then
                    ' si la ligne est a TRUE alors on laisse la source de donnee dans l'annuaire pres du runtime
                    SzKey = _xmlComposantRuntime.SelectSingleNode("/module/runtime.odbc.forcedblink").InnerText
                    If UCase(SzKey) = "ON" OrElse UCase(SzKey) = "TRUE" Then
                        Tra.info("Sql Server ODBC data source " & strDataSource & " not removed from registry. (LibAdmAdonix.CleanRegistryNT)")
                        Tra.info("Distant registry cleaned with success. (LibAdmAdonix.CleanRegistryNT)")
                        Return "OK"
                    End If
                End If
                ' Uses the same deletion pattern as the start of CreateSqlOdbc: it removes the
                ' list value and the whole per-source key in a second, separate import.
                SzLstImport = New IO.StringWriter
                SzLstImport.WriteLine(RegistryHeader)
                SzLstImport.WriteLine()
                SzLstImport.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources]")
                SzLstImport.WriteLine("""" & strDataSource & """=-")
                SzLstImport.WriteLine()
                SzLstImport.WriteLine("[-HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & strDataSource & "]")

                SzLstImport.Close()
                strResultat = _Ctrl.AdxRegImp(_adxAdmAdxInstall.AdxSadfsqCli, SzLstImport.ToString(), cfg)
                If strResultat <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.warning("Error when deleting Sql Server ODBC data source (LibAdmAdonix.CleanRegistryNT)")
                    Tra.warning(strResultat)
                    Return "WNG_CLEAN_REGISTRY"
                End If
                Tra.info("Sql Server ODBC data source " & strDataSource & " removed from registry. (LibAdmAdonix.CleanRegistryNT)")
            End If
        End If
        Tra.info("Distant registry cleaned with success. (LibAdmAdonix.CleanRegistryNT)")
        Return "OK"
    End Function


#End Region


End Class
