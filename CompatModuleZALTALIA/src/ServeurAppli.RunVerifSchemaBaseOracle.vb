' Checks that an Oracle schema has tablespace quotas whose tablespaces are ONLINE and whose
' datafiles are AVAILABLE, working through the file and command calls of AdxSadfsqCli.
' RunVerifSchemaBaseOracle writes a SQL*Plus script and a shell or batch wrapper into the tmp
' folder under _AdxDir, runs the wrapper, then copies the spooled result into the local temp
' directory and parses it. The order matters: the script must exist before the wrapper that calls
' it runs, and the spool file is read only after a clean run. It returns "OK";
' "ERR_CHECK_TABLESPACE" when a transfer, run or read fails; "ERR_USER_CREATION" when no rows come
' back; and "ERR_TABLESPACE_CREATION" when a row shows a bad status or cannot be parsed.
Imports System.IO

Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Comm.Client.AdxServeur
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.RessourceHelper
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Resources.Configuration.ConfigCST
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Comm
Imports System.Security.Principal


Partial Public Class ServeurAppli

    ''' <summary>
    ''' Vérification de la base Oracle par connexion sur schéma
    ''' </summary>
    ''' <param name="pstrSchema">Schema de la base</param>
    Private Function RunVerifSchemaBaseOracle(ByVal pstrSchema As String) As String
        Dim lngSizeRead As Integer

        Dim strNewTnsFicLst As String
        Dim strNewTnsFicCmd As String
        Dim strNewTnsFic As String
        Dim strCmdFic As String
        Dim strTnsFic As String
        Dim stdout As String
        Dim strCmdSQL As String
        Dim FSys As String

        ' Holds each call's return code for comparison with CST_RESPONSE_OK. It is reused from
        ' call to call, so the test further down reads whatever result the last call left in it.
        Dim lcodeRetour As Object
        Dim foncRet As String
        Dim stderr As String

        foncRet = "OK"
        lcodeRetour = "OK"
        ' The separator follows the platform of the remote side, not the local one, because the
        ' paths built below are used on that side.
        If _adxAdmSolution.PlateForm() = CST_UNIX Then
            FSys = "/"
        Else
            FSys = "\"
        End If

        ' The script, the wrapper (its extension is added later: ".sh" or ".cmd") and the spool
        ' file all sit in the tmp folder on the remote side. Only strTnsFic is a local path, built
        ' from the local temp directory.
        strNewTnsFic = _AdxDir & FSys & "tmp" & FSys & "test_user_" & pstrSchema & ".sql"
        strNewTnsFicCmd = _AdxDir & FSys & "tmp" & FSys & "test_user_" & pstrSchema
        strNewTnsFicLst = _AdxDir & FSys & "tmp" & FSys & "user_" & pstrSchema & "_tablespaces.log"
        strTnsFic = getTempDirectory(cfg) & Config.PLATFORMSEP & "user_" & pstrSchema & "_tablespaces.log"

        '       Controle via sql * plus ?


        strCmdSQL = ""
        ' sqlplus is started with /nolog, so this connect line does the login, as system, using
        ' the decrypted password from the database dictionary.
        strCmdSQL = strCmdSQL & "connect system/" & BeldeLix.Console.Comm.Client.AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "     " & vbLf
        'On spool
        strCmdSQL = strCmdSQL & "spool " & strNewTnsFicLst & "     " & vbLf
        ' With headers and feedback off, every non-empty spooled line is a data row. Column
        ' separator '*' is what the parser splits on. A wide linesize with wrap off keeps each row
        ' on one line.
        strCmdSQL = strCmdSQL & "set head off     " & vbLf
        strCmdSQL = strCmdSQL & "set feed off     " & vbLf
        strCmdSQL = strCmdSQL & "set linesize 360     " & vbLf
        strCmdSQL = strCmdSQL & "set colsep '*'     " & vbLf
        strCmdSQL = strCmdSQL & "column tablespace_name FORMAT A50     " & vbLf
        strCmdSQL = strCmdSQL & "column status FORMAT A50     " & vbLf
        strCmdSQL = strCmdSQL & "column file_name FORMAT A150     " & vbLf
        strCmdSQL = strCmdSQL & "column status FORMAT A50     " & vbLf
        strCmdSQL = strCmdSQL & "set wrap off     " & vbLf
        strCmdSQL = strCmdSQL & "SELECT     " & vbLf
        strCmdSQL = strCmdSQL & "   dt.tablespace_name,     " & vbLf
        strCmdSQL = strCmdSQL & "   dt.status,     " & vbLf
        strCmdSQL = strCmdSQL & "   df.file_name,     " & vbLf
        strCmdSQL = strCmdSQL & "   df.status     " & vbLf
        strCmdSQL = strCmdSQL & "FROM     " & vbLf
        ' The join keeps only tablespaces where the schema has a quota, with one row per datafile
        ' of each such tablespace.
        strCmdSQL = strCmdSQL & "   dba_data_files df,     " & vbLf
        strCmdSQL = strCmdSQL & "   dba_ts_quotas tq,     " & vbLf
        strCmdSQL = strCmdSQL & "   dba_tablespaces dt     " & vbLf
        strCmdSQL = strCmdSQL & "where     " & vbLf
        ' Single quotes are doubled so the schema name stays inside one SQL string literal.
        strCmdSQL = strCmdSQL & "   tq.username = '" & Replace(pstrSchema, "'", "''") & "'     " & vbLf
        strCmdSQL = strCmdSQL & "   and dt.tablespace_name = tq.tablespace_name     " & vbLf
        strCmdSQL = strCmdSQL & "   and df.tablespace_name = tq.tablespace_name     " & vbLf
        strCmdSQL = strCmdSQL & "ORDER BY     " & vbLf
        strCmdSQL = strCmdSQL & "   dt.tablespace_name,     " & vbLf
        strCmdSQL = strCmdSQL & "   df.file_name ;     " & vbLf
        strCmdSQL = strCmdSQL & "set feed on     " & vbLf
        strCmdSQL = strCmdSQL & "set head on     " & vbLf
        strCmdSQL = strCmdSQL & "spool off     " & vbLf
        strCmdSQL = strCmdSQL & "quit     " & vbLf

        ' The SQL script is written first because the wrapper built below calls it by path.
        lcodeRetour = _adxAdmSolution.AdxSadfsqCli.putFile(strNewTnsFic, strCmdSQL)
        If lcodeRetour <> CST_RESPONSE_OK Then
            Tra.error("Error sending sql file for tablespace checking. " & lcodeRetour & " (LibAdmAdonix.RunVerifSchemaBaseOracle)")
            Return "ERR_CHECK_TABLESPACE"
        End If

        strCmdFic = ""

        ' When the profile (Unix) or env.bat (Windows) exists, it is sourced or called to set up
        ' the Oracle environment. Otherwise ORACLE_HOME and ORACLE_SID are set by hand. A full
        ' connect descriptor to _DbServer on _OraPort is added when _bNTiers is set.
        If _adxAdmSolution.PlateForm() = CST_UNIX Then
            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.isFileExist(_AdxDir & "/.profile")
            If lcodeRetour = CST_RESPONSE_OK Then
                strCmdFic = strCmdFic & ". " & _AdxDir & "/.profile" & vbLf
            Else
                strCmdFic = strCmdFic & "export ORACLE_HOME=" & _DbHome & vbLf
                strCmdFic = strCmdFic & "export ORACLE_SID=" & _OraSid & vbLf
                If _bNTiers Then
                    strCmdFic = strCmdFic & "export TWO_TASK=""(DESCRIPTION = (ADDRESS_LIST = (ADDRESS = (PROTOCOL = TCP)(HOST = " & _DbServer & ")(PORT = " & _OraPort & ")))(CONNECT_DATA = (SERVICE_NAME = " & _OraSid & ")))""" & vbLf
                End If
            End If
        Else
            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.isFileExist(_AdxDir & "\bin\env.bat")

            If lcodeRetour = CST_RESPONSE_OK Then
                strCmdFic = strCmdFic & String.Concat("call ", _AdxDir, "\bin\env.bat", ControlChars.CrLf)
            Else
                strCmdFic = strCmdFic & String.Concat("set ORACLE_HOME=", _DbHome, ControlChars.CrLf)
                strCmdFic = strCmdFic & String.Concat("set ORACLE_SID=", _OraSid, ControlChars.CrLf)
                If _bNTiers Then
                    strCmdFic = strCmdFic & String.Concat("set LOCAL=(DESCRIPTION = (ADDRESS_LIST = (ADDRESS = (PROTOCOL = TCP)(HOST = ", _DbServer, ")(PORT = ", _OraPort, ")))(CONNECT_DATA = (SERVICE_NAME = ", _OraSid, ")))", ControlChars.CrLf)
                End If
            End If
        End If
        ' Here lcodeRetour still holds the isFileExist result. Each branch appends a sqlplus call
        ' from the bin folder of _DbHome that runs the script file.
        If _bNTiers And lcodeRetour = CST_RESPONSE_OK Then
            If _adxAdmSolution.PlateForm = CST_UNIX Then
                strCmdFic = strCmdFic & _DbHome & FSys & "bin" & FSys & "sqlplus /nolog @" & strNewTnsFic
            Else
                strCmdFic = strCmdFic & _DbHome & FSys & "bin" & FSys & "sqlplus /nolog @" & strNewTnsFic
            End If
        Else
            strCmdFic = strCmdFic & _DbHome & FSys & "bin" & FSys & "sqlplus /nolog @" & strNewTnsFic
        End If

        If _adxAdmSolution.PlateForm() = CST_UNIX Then
            ' If the wrapper cannot be written, the SQL script already sent is deleted before
            ' returning.
            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.putFile(strNewTnsFicCmd & ".sh", strCmdFic)

            If lcodeRetour <> CST_RESPONSE_OK Then
                _adxAdmSolution.AdxSadfsqCli.delFile(strNewTnsFic)
                Tra.error("Error sending command file for tablespace checking. " & lcodeRetour & " (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                Return "ERR_CHECK_TABLESPACE"
            End If

            ' The wrapper must be made executable before it can be run on Unix. The SQL script
            ' gets the same owner-only mode.
            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.runCmd("chmod 700 " & strNewTnsFicCmd & ".sh " & strNewTnsFic, stdout, stderr)

            ' Any text in stderr counts as failure even when the return code is OK.
            If lcodeRetour <> CST_RESPONSE_OK Or Not stderr = "" Then
                _adxAdmSolution.AdxSadfsqCli.delFile(strNewTnsFic)
                Tra.error("Error sending command file for tablespace checking. " & lcodeRetour & " (LibAdmAdonix.RunVerifSchemaBaseOracle)" & CrLf & stderr)
                Return "ERR_CHECK_TABLESPACE"
            End If

            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.runCmd(strNewTnsFicCmd & ".sh", stdout, stderr)
        Else
            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.putFile(strNewTnsFicCmd & ".cmd", strCmdFic)
            If lcodeRetour <> CST_RESPONSE_OK Then
                _adxAdmSolution.AdxSadfsqCli.delFile(strNewTnsFic)
                Tra.error("Error sending command file for tablespace checking. " & lcodeRetour & " (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                Return "ERR_CHECK_TABLESPACE"
            End If
            ' On Windows the .cmd wrapper is run directly, with no mode change.
            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.runCmd(strNewTnsFicCmd & ".cmd", stdout, stderr)
        End If

        ' Cleanup runs before the run result is checked, so the temporary files are removed even
        ' after a failed run unless debugging is on. The spool file is kept because it is still
        ' needed.
        If cfg.BDEBUG = False Then
            If _adxAdmSolution.PlateForm() = CST_UNIX Then
                _adxAdmSolution.AdxSadfsqCli.delFile(strNewTnsFicCmd & ".sh")
            Else
                _adxAdmSolution.AdxSadfsqCli.delFile(strNewTnsFicCmd & ".cmd")
            End If
            _adxAdmSolution.AdxSadfsqCli.delFile(strNewTnsFic)
        End If
        ' Anything on stderr also counts as failure here. stdout is logged too, to show what
        ' sqlplus printed.
        If lcodeRetour <> CST_RESPONSE_OK Or stderr <> "" Then
            Tra.error("Error lauching sql file for tablespace checking. " & lcodeRetour & " (LibAdmAdonix.RunVerifSchemaBaseOracle)" & CrLf & stdout & CrLf & stderr)
            Return "ERR_CHECK_TABLESPACE"
        End If

        ' An empty spool file means the query produced nothing, which is reported as
        ' ERR_USER_CREATION further down.
        lcodeRetour = _adxAdmSolution.AdxSadfsqCli.getFileSize(strNewTnsFicLst, lngSizeRead)

        If lcodeRetour <> CST_RESPONSE_OK Then
            Tra.error("Error getting file for tablespace checking. " & lcodeRetour & " (LibAdmAdonix.RunVerifSchemaBaseOracle)" & CrLf & stdout)
            Return "ERR_CHECK_TABLESPACE"
        End If

        If lngSizeRead > 0 Then

            ' Copies the spool file to strTnsFic so it can be read with a local StreamReader. Once
            ' copied, the remote copy is deleted unless debugging is on.
            lcodeRetour = _adxAdmSolution.AdxSadfsqCli.getFile(strNewTnsFicLst, strTnsFic)

            If lcodeRetour <> CST_RESPONSE_OK Then
                Tra.error("Error getting file for tablespace checking. " & lcodeRetour & " (LibAdmAdonix.RunVerifSchemaBaseOracle)" & CrLf & stdout)
                Return "ERR_CHECK_TABLESPACE"
            End If

            If cfg.BDEBUG = False Then _adxAdmSolution.AdxSadfsqCli.delFile(strNewTnsFicLst)

            Dim tablespacesOnline As Boolean
            Dim sr As StreamReader = Nothing
            Dim tmpString As String = Nothing
            Dim tsFields As String()
            Dim nbTS As Integer
            tablespacesOnline = True
            nbTS = 0
            Try
                sr = New StreamReader(strTnsFic)

                ' The whole text is read once to catch an empty result or a login error before any
                ' line-by-line parsing starts.
                tmpString = sr.ReadToEnd()

                tmpString = tmpString.Trim()
                ' A file holding only whitespace is treated the same as a zero-size file.
                If tmpString = "" Then
                    sr.Close()
                    Tra.info("No tablespaces or datafiles found (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                    foncRet = "ERR_USER_CREATION"
                    Return foncRet
                End If

                ' Either marker in the output is taken as a failed system login, per the messages
                ' logged. The run itself may still have reported success, so this is the only
                ' place the failure shows up.
                If tmpString.IndexOf("SP2-0640") > -1 _
                    OrElse tmpString.IndexOf("ORA-01031") > -1 Then
                    sr.Close()
                    Tra.error("User SYS cannot connect to database : " & tmpString & " (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                    Tra.error("Please check that a listener is running and file $ORACLE_HOME/dbs/orapw" & _OraSid & " on database server  (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                    Tra.error("Could not check database schema creation.  (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                    foncRet = "ERR_CHECK_TABLESPACE"
                    Return foncRet
                End If

                ' Rewinds to the start so the same content can be read again line by line.
                sr.BaseStream.Seek(0, SeekOrigin.Begin)

                ' non vide, on examine une ligne de résultat par ligne
                tmpString = sr.ReadLine()
                While tmpString IsNot Nothing
                    tmpString = tmpString.Trim()

                    If Not tmpString = "" Then
                        tsFields = tmpString.Trim().Split("*"c)
                        If tsFields.Length = 4 Then
                            ' The tablespace status is checked first, and the datafile status only
                            ' when the tablespace is online, so each row logs at most one message.
                            ' The comparisons are case-sensitive.
                            If String.Compare(tsFields(1).Trim(), "ONLINE") <> 0 Then
                                tablespacesOnline = False
                                Tra.info("Tablespace " & tsFields(0).Trim() & " is not online !")
                            ElseIf String.Compare(tsFields(3).Trim(), "AVAILABLE") <> 0 Then
                                tablespacesOnline = False
                                Tra.info("Datafile " & tsFields(2).Trim() & " is not available !")
                            End If
                        Else
                            ' Any other field count, for example a message line or a file name
                            ' containing '*', marks the check as failed.
                            Tra.error("Error in checking user tablespaces : " & tmpString & " (LibAdmAdonix.RunVerifSchemaBaseOracle))")
                            tablespacesOnline = False
                        End If
                        ' Every non-empty line is counted, malformed ones included. That way nbTS
                        ' tells whether the result had any content at all.
                        nbTS = nbTS + 1
                    End If

                    tmpString = sr.ReadLine()
                End While
                sr.Close()
            Catch eSR As Exception
                ' Failures opening or reading the local copy are reported as a checking error, not
                ' as a schema problem.
                Tra.error("Error opening file for tablespace checking. " & eSR.Message & " (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                foncRet = "ERR_CHECK_TABLESPACE"
                Return foncRet
            End Try

            ' Success needs at least one row and no row with a bad status or a bad format.
            If tablespacesOnline And nbTS > 0 Then
                Tra.info("Database schema " & pstrSchema & " is available and tablespace are online (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                Return "OK"
            Else
                Tra.error("Error with tablespace or data files for schema " & pstrSchema & ".  (LibAdmAdonix.RunVerifSchemaBaseOracle)")
                foncRet = "ERR_TABLESPACE_CREATION"
                Return foncRet
            End If
        Else
            Tra.info("No tablespaces or datafiles found (LibAdmAdonix.RunVerifSchemaBaseOracle)")
            foncRet = "ERR_USER_CREATION"
            Return foncRet
        End If
    End Function
End Class
