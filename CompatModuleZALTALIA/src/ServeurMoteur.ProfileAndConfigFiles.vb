' Generates the runtime's shell and database configuration files on the target server. Files are
' written locally in a per-component Scripts folder under the temp directory, then sent with
' AdxSadfsqCli; adxvolumes is instead written straight to the server with putFile. GenProfileUnix
' also runs sqlplus remotely to read the database client version, keeps it in DbVer/DbSVer, and
' for V14 runtimes copies the matching sadora binary into place. The generated .profile sources
' .oracle/oracle_params when that file exists, so GenOracleParamsUnix supplies the values the
' profile exports. Each generator returns a status string ("OK" or CST_RESPONSE_OK on success, an
' error code otherwise) and logs through Tra.
Imports System.IO
Imports System.Xml
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration

Imports BeldeLix.Console.AdxComponents

''' <summary>
''' Tache de creation du serveur moteur
''' </summary>
''' <remarks></remarks>
Partial Public Class ServeurMoteur



    'Recuperation du dossier de base pour les sources de design
    Private Function GetRacineFolder() As String

        ' The match is case-sensitive: "X3" and "ADX" both give "X3", and "INN" gives "PAIE". Any
        ' other type, e.g. "XYZ", is returned unchanged as the folder name.
        Select Case _adxSolution.ComponentApplication.Type
            Case "X3", "ADX"
                Return "X3"
            Case "ABE"
                Return "ABELX3"
            Case "INN"
                Return "PAIE"
            Case "GEO"
                Return "GX"
            Case Else
                Return _adxSolution.ComponentApplication.Type
        End Select

    End Function


    'Generation du fichier de configuration .profile
    Private Function GenProfileUnix() As String

        Dim AdxRepSrv As String

        Dim monProfile As StreamWriter

        Dim retourSadfsq As String, retourSrvSql As String

        ' Staging path, e.g. <temp>\Components\srv1_prod_FULL\Scripts, built from server, name and
        ' type joined by underscores. The folder must already exist, because StreamWriter does not
        ' create directories.
        AdxRepSrv = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP + _AdxServer + "_" + _AdxName + "_" + _AdxType + Config.PLATFORMSEP + "Scripts"

        ' Overwrites any earlier file (append False) and uses ISO-8859-1. Every line ends with
        ' vbLf alone, so the Unix shell reads the lines without carriage returns.
        monProfile = New StreamWriter(AdxRepSrv + Config.PLATFORMSEP + "profile", False, Codage_8859_1)

        monProfile.Write("################" + vbLf)
        monProfile.Write("# Adonix Profile" + vbLf)
        monProfile.Write("################" + vbLf)

        'Ecriture configuration oracle

        monProfile.Write("DBTYP=" + UCase(_DbType) + vbLf)

        monProfile.Write("unset BASH_ENV" + vbLf)

        monProfile.Write("ADXDIR=" + _AdxDir + vbLf)

        ' The generated script sources oracle_params only when it exists on the server.
        ' ORACLE_HOME/bin joins PATH only in that branch.
        monProfile.Write("if [ -f ${ADXDIR}/.oracle/oracle_params ]" + vbLf)
        monProfile.Write("then" + vbLf)
        monProfile.Write("    . ${ADXDIR}/.oracle/oracle_params" + vbLf)
        monProfile.Write("    PATH=/usr/bin:/usr/local/bin/:/bin:${ORACLE_HOME}/bin:${ADXDIR}/bin:${ADXDIR}/ebin" + vbLf)
        monProfile.Write("    export ORACLE_HOME ORACLE_SID" + vbLf)
        monProfile.Write("else" + vbLf)
        monProfile.Write("    PATH=/usr/bin:/usr/local/bin/:/bin:${ADXDIR}/bin:${ADXDIR}/ebin" + vbLf)
        monProfile.Write("fi" + vbLf)

        monProfile.Write("TMPDIR=" + _AdxDir + "/tmp" + vbLf)
        ' Evaluated by the shell at login, the backquoted command turns dots in TERM into
        ' underscores, e.g. "vt100.x" becomes "vt100_x".
        monProfile.Write("ADXTERM=`echo ${TERM} | tr . _`" + vbLf)

        monProfile.Write("ADXGEN=TRUE" + vbLf)

        'get lowperformance configuration if exists
        Dim lowperformance As String = "0"
        ' LOWPERF defaults to "0" and becomes "1" only when the node text, trimmed and lowercased,
        ' equals "true". So " TRUE " gives 1 and "yes" gives 0. Any exception while reading the
        ' node also leaves "0".
        If _xmlComposantRuntime.SelectSingleNode("/module/runtime.system.lowperformance") IsNot Nothing Then
            Try
                Dim lowperformance_value As String = _xmlComposantRuntime.SelectSingleNode("/module/runtime.system.lowperformance").InnerText.Trim.ToLower()

                If lowperformance_value = "true" Then
                    lowperformance = "1"
                End If
            Catch ex As Exception
                ' unused
            End Try
        End If
        monProfile.Write("LOWPERF=" + lowperformance + vbLf)


        'get sdc configuration if exists
        Dim adxsdcKey As Object = cfg.getModuleParameter(CST_MODULE_RUNTIME_USEADXSDC_ENABLED_KEY)
        ' ADXSDC is written only for the FULL type and only when the configured value, trimmed and
        ' uppercased, is TRUE or ON. Any other value writes nothing, so the variable stays unset
        ' in the shell.
        If UCase(AdxType) = "FULL" Then
            If cfg.containsKey(CStr(adxsdcKey)) Then
                Select Case cfg.getValue(CStr(adxsdcKey)).Trim.ToUpper
                    Case "TRUE", "ON"
                        monProfile.Write("ADXSDC=1" + vbLf)
                        monProfile.Write("export ADXSDC" + vbLf)
                End Select
            End If
        End If


        'get adxnoar configuration if exists
        Dim adxnoarKey As Object = cfg.getModuleParameter(CST_MODULE_RUNTIME_ADXNOAR_ENABLED_KEY)
        ' ADXNOAR follows the same TRUE/ON rule as ADXSDC but does not depend on the component
        ' type.
        If cfg.containsKey(CStr(adxnoarKey)) Then
            Select Case cfg.getValue(CStr(adxnoarKey)).Trim.ToUpper
                Case "TRUE", "ON"
                    monProfile.Write("ADXNOAR=1" + vbLf)
                    monProfile.Write("export ADXNOAR" + vbLf)
            End Select
        End If

        monProfile.Write("ADXORAOPT=2 " + vbLf)

        monProfile.Write("SIZREQ=1400" + vbLf)
        monProfile.Write("STUSIZE=3" + vbLf)

        ' One export covers the variables written unconditionally. The optional ADXSDC, ADXNOAR,
        ' TWO_TASK/TNS_ADMIN and ADXHSD get their own export lines.
        monProfile.Write("export DBTYP ADXDIR PATH TMPDIR ADXTERM ADXORAOPT SIZREQ STUSIZE ADXGEN LOWPERF" + vbLf)

        ' TWO_TASK and TNS_ADMIN are set only in the N-tier layout, taken from _DbLink and
        ' _AdxDir.
        If _bNTiers Then
            monProfile.Write("TWO_TASK=" + _DbLink + vbLf)
            monProfile.Write("TNS_ADMIN=" + _AdxDir + vbLf)
            monProfile.Write("export TWO_TASK TNS_ADMIN" + vbLf)
        End If

        If UCase(_AdxType) = "FULL" Then
            ' For the FULL type, ADXHSD is exported with an empty value.
            monProfile.Write("ADXHSD=" + vbLf)
            monProfile.Write("export ADXHSD" + vbLf)
        End If

        monProfile.Write("NLS_SORT=BINARY" + vbLf)
        monProfile.Write("export NLS_SORT" + vbLf)

        monProfile.Write("NLS_LANG=AMERICAN_AMERICA.AL32UTF8" + vbLf)
        monProfile.Write("export NLS_LANG" + vbLf)

        monProfile.Write("#---Oracle 8" + vbLf)

        Dim retour As String, commandeInvite As String

        ' A remote two-line command sets ORACLE_HOME, then starts sqlplus with dummy credentials.
        ' Only the banner text returned in retourSadfsq matters, because it is parsed for the
        ' version. With -L, sqlplus tries the login once and does not prompt again.
        commandeInvite = "export ORACLE_HOME=" + _DbHome + vbLf
        commandeInvite = commandeInvite + _DbHome + "/bin/sqlplus -L nouser/nopasswd"

        retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(commandeInvite, retourSadfsq, retourSrvSql)
        ' A non-OK status or any text in retourSrvSql stops generation with
        ' ERR_SGBD_CLIENT_VERSION. The partly written profile is closed, stays in staging and is
        ' never transferred.
        If retour <> AdxServeur.CST_RESPONSE_OK Or retourSrvSql <> "" Then
            Tra.error("Error retreiving sgbd client version. (LibAdmAdonix.GenProfileUnix)" + vbCrLf + retourSrvSql)
            monProfile.Close()
            Return "ERR_SGBD_CLIENT_VERSION"
        Else
            If retourSadfsq.IndexOf("9.2.") <> -1 Then
                DbVer = 9
                DbSVer = 2
            ElseIf retourSadfsq.IndexOf("10.2.") <> -1 Then
                DbVer = 10
                DbSVer = 2
            ElseIf retourSadfsq.IndexOf("11.1.") <> -1 Then
                DbVer = 11
                DbSVer = 1
            ElseIf retourSadfsq.IndexOf("11.2.") <> -1 Then
                DbVer = 11
                DbSVer = 2
            Else
                Tra.error("Error retreiving sgbd client version. (LibAdmAdonix.GenProfileUnix)" + vbCrLf + retourSadfsq)
                monProfile.Close()
                Return "ERR_SGBD_CLIENT_VERSION"
            End If
        End If

        ' Version 11 writes both ORA_NLS11 and ORA_NLS10, and version 10 writes only ORA_NLS10.
        ' Any other value, here 9, gets ORA_NLS33 with the ocommon path.
        Select Case DbVer
            Case "11"
                monProfile.Write("ORA_NLS11=${ORACLE_HOME}/nls/data; export ORA_NLS11" + vbLf)
                monProfile.Write("ORA_NLS10=${ORACLE_HOME}/nls/data; export ORA_NLS10" + vbLf)
            Case "10"
                monProfile.Write("ORA_NLS10=${ORACLE_HOME}/nls/data; export ORA_NLS10" + vbLf)
            Case Else
                monProfile.Write("ORA_NLS33=${ORACLE_HOME}/ocommon/nls/admin/data; export ORA_NLS33" + vbLf)
        End Select

        monProfile.Write("umask 000" + vbLf)

        ' The same search path, database lib then /usr/lib then runtime lib, is exported under
        ' three names, because different Unix loaders read different variables.
        monProfile.Write("SHLIB_PATH=" + _DbHome + "/lib:/usr/lib:" + _AdxDir + "/lib" + vbLf)
        monProfile.Write("export SHLIB_PATH" + vbLf)

        monProfile.Write("LD_LIBRARY_PATH=" + _DbHome + "/lib:/usr/lib:" + _AdxDir + "/lib" + vbLf)
        monProfile.Write("export LD_LIBRARY_PATH" + vbLf)

        monProfile.Write("LIBPATH=" + _DbHome + "/lib:/usr/lib:" + _AdxDir + "/lib" + vbLf)
        monProfile.Write("export LIBPATH" + vbLf)

        ' Close flushes the buffered text, so copyFile sends the complete file. The file must be
        ' closed before it is copied.
        monProfile.Close()

        ' Transfer is done in two steps: copy to "profile", then a remote mv renames it to
        ' ".profile". A failed copy returns the copy status without renaming.
        retour = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(AdxRepSrv + Config.PLATFORMSEP + "profile", _AdxDir + "/profile")
        If retour = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("Creation and transfer of file .profile done. (LibAdmAdonix.GenProfileUnix)")
        Else
            Tra.error("Error while transfering file .profile : " + retour + ". (LibAdmAdonix.GenProfileUnix)")
            Return retour
        End If


        commandeInvite = "mv " + _AdxDir + "/profile " + _AdxDir + "/.profile"
        retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(commandeInvite, retourSadfsq, retourSrvSql)
        If retour <> AdxServeur.CST_RESPONSE_OK Or retourSrvSql <> "" Then
            Tra.error("Error while renaming profile into .profile: " + retour + ". (LibAdmAdonix.GenProfileUnix)" + vbCrLf + retourSrvSql)
            Return retour
        End If

        retour = "OK"
        If _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.version").InnerText.StartsWith("V14") Then
            ' For V14, the binary for the detected version is looked for, e.g. sadora11. If it is
            ' absent, the sadora step is skipped and the result stays "OK".
            retour = _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(_AdxDir + "/bin/sadora" + DbVer)
            If retour = AdxServeur.CST_RESPONSE_OK Then
                commandeInvite = "rm -f " + _AdxDir + "/bin/sadora" + vbLf
                retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(commandeInvite, retourSadfsq, retourSrvSql)
                ' Deletion is confirmed by checking existence rather than the rm status. If sadora
                ' still exists, the method returns ERR_SADORA_CONFIGURATION before copying.
                retour = _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(_AdxDir + "/bin/sadora")
                If retour = AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Old sadora file not deleted, please check sadora file permissions : " + retour + ". (LibAdmAdonix.GenProfileUnix)")
                    Return "ERR_SADORA_CONFIGURATION"
                End If

                ' One runCmd call sends both commands joined by vbLf: copy the versioned binary
                ' over sadora, then chmod 775. A final existence check confirms the result.
                commandeInvite = "cp -f " + _AdxDir + "/bin/sadora" + DbVer + " " + _AdxDir + "/bin/sadora" + vbLf
                commandeInvite = commandeInvite + "chmod 775 " + _AdxDir + "/bin/sadora" + vbLf
                retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(commandeInvite, retourSadfsq, retourSrvSql)
                If retour <> AdxServeur.CST_RESPONSE_OK Or retourSrvSql <> "" Then
                    Tra.error("Error setting sadora file, please check sadora file permissions : " + retour + ". (LibAdmAdonix.GenProfileUnix)" + vbCrLf + retourSrvSql)
                    Return retour
                Else
                    retour = _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(_AdxDir + "/bin/sadora")
                    If retour = AdxServeur.CST_RESPONSE_OK Then
                        Tra.info("Sadora version selection : " + retour + ". (LibAdmAdonix.GenProfileUnix)")
                    Else
                        Tra.error("Sadora file not set, please check sadora file permissions : " + retour + ". (LibAdmAdonix.GenProfileUnix)")
                        Return "ERR_SADORA_CONFIGURATION"
                    End If
                End If
            Else
                retour = "OK"
            End If
        End If

        ' Returns "OK" when the runtime is not V14 or the versioned binary is missing. Otherwise
        ' it returns the status of the last existence check of sadora.
        Return retour

    End Function 'GenProfileUnix

    Private Function GenAdxvolumes() As String

        Dim contenuFic As String, retour As String, statusFic As String

        Dim sep As String
        ' The separator follows the remote server's platform, not the local Config.PLATFORMSEP,
        ' because the adxvolumes path is resolved on that server.
        If CType(_adxAdmAdxInstall.AdxSadfsqCli, AdxServeur).PlateForm = ConfigCST.CST_UNIX Then
            sep = "/"
        Else
            sep = "\"
        End If

        'verification du fichier adxvolumes
        statusFic = _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(_AdxDir + sep + "adxvolumes")

        'si le parametre _bUpdate est sur false, ou le fichier adxvolumes n'est rien du tout, alors on recree
        If Not _bUpdate Or statusFic <> AdxServeur.CST_RESPONSE_OK Then
            ' The file is rewritten unless update mode is on and the file already exists. It has
            ' two lines, volume 0 for the runtime directory and volume A for the folders
            ' directory, e.g. "0:/opt/app" and "A:/opt/folders".
            contenuFic = "0" & ":" & _AdxDir + vbLf
            contenuFic = contenuFic & "A" & ":" & _FldDir + vbLf

            ' Sent directly as a string in ISO-8859-1, with no local staging file.
            retour = _adxAdmAdxInstall.AdxSadfsqCli.putFile(_AdxDir + sep + "adxvolumes", contenuFic, AdxServeur.ENCODING_ISO_8859_1)
            If retour = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("Creation and transfer of file adxvolumes (LibAdmAdonix.GenAdxVolumes)")
            Else
                Tra.error("Error when sending file adxvolumes : " + retour + ". (LibAdmAdonix.GenAdxVolumes)")
            End If

            ' Returns the putFile status whether or not it succeeded; the log entry alone records
            ' the outcome.
            Return retour

        Else

            Tra.info("Keeping existing file adxvolumes. (LibAdmAdonix.GenAdxVolumes)")
            Return "OK"

        End If


    End Function 'GenAdxvolumes


    'Generation du fichier oracle_params
    Private Function GenOracleParamsUnix() As String

        Dim oraParams As StreamWriter, retour As String
        Dim AdxRepSrv As String
        Dim commandeInvite As String
        Dim retourSadfsq As String, retourSrvSql As String

        AdxRepSrv = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP + _AdxServer + "_" + _AdxName + "_" + _AdxType + Config.PLATFORMSEP + "Scripts"

        ' The mkdir status is not checked, so an already existing .oracle directory does not stop
        ' generation.
        commandeInvite = "mkdir " + _AdxDir + "/.oracle"
        retour = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(commandeInvite, retourSrvSql, retourSadfsq)

        oraParams = New StreamWriter(AdxRepSrv + Config.PLATFORMSEP + "oracle_params", False, Codage_8859_1)

        oraParams.Write("####################################" + vbLf)
        oraParams.Write("# Adonix database configuration file" + vbLf)
        oraParams.Write("####################################" + vbLf)
        ' These ORACLE_HOME and ORACLE_SID values are what the generated profile sources and
        ' exports.
        oraParams.Write("ORACLE_HOME=" + _DbHome + vbLf)
        oraParams.Write("ORACLE_SID=" + _OraSid + vbLf)

        oraParams.Write("#----- Data server information" + vbLf)

        oraParams.Write("DB_SERVER=" + UCase(_DbServer) + vbLf)
        oraParams.Write("DB_SERVER_OS=" + UCase(_DbPlatform) + vbLf)

        oraParams.Write("#----- Database files locations on data server" + vbLf)

        oraParams.Write("#'system'" + vbLf)
        oraParams.Write("dbdirsys=" + _OraDirSys + vbLf)
        oraParams.Write("#'data'" + vbLf)
        oraParams.Write("dbdirdat=" + _OraDirDat + vbLf)
        oraParams.Write("#'index'" + vbLf)
        oraParams.Write("dbdiridx=" + _OraDirIdx + vbLf)
        oraParams.Write("#'redolog 1'" + vbLf)

        oraParams.Write("dbdirlog1=" + _OraDirLog1 + vbLf)
        oraParams.Write("#'redolog 2'" + vbLf)
        oraParams.Write("dbdirlog2=" + _OraDirLog2 + vbLf)

        oraParams.Write("#----- Temporary tablespace" + vbLf)
        ' Fixed values: temporary tablespace TMP and dbchunk 1000, which the file's own comment
        ' gives as the maximum datafile size in Mb.
        oraParams.Write("tmp_ts_name=TMP" + vbLf)
        oraParams.Write("#----- max filesize for datafiles (defaut=1000 Mb))" + vbLf)
        oraParams.Write("dbchunk=1000" + vbLf)

        oraParams.Close()

        ' The copy goes straight into .oracle. It succeeds only if that directory exists on the
        ' server.
        retour = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(AdxRepSrv + Config.PLATFORMSEP + "oracle_params", _AdxDir + "/.oracle/oracle_params")
        If retour = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("Creation and transfer of file oracle_params done. (LibAdmAdonix.GenOracleParamsUnix)")
        Else
            Tra.error("Error when sending file oracle_params : " + retour + ". (LibAdmAdonix.GenOracleParamsUnix)")
            Return retour
        End If

        Return retour

    End Function 'GenOracleParamsUnix

    Private Function GenAdcraporaNT() As String

        ' Only V14 runtimes are delegated to GenAdcraporaNTV140. For other versions, nothing is
        ' generated and the method returns "OK".
        If _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.version").InnerText.StartsWith("V14") Then
            Return GenAdcraporaNTV140()
        Else
            Return "OK"
        End If

    End Function 'GenAdcraporaNT


End Class
