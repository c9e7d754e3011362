' Switches the Oracle tablespaces of the import folder between logging and nologging modes. It
' writes a SQL script to the server through the AdxSadfsqCli client and runs it with sqlplus under
' the system account. SetTableSpaceLogging takes the tablespace names either from the folder's
' adxora file or from defaults built from _FldImport, and checks them with IsOracleIdentifier
' before placing them into SQL text. When the requested mode is Nologging it then probes valfil
' output and may set valfilCmd; for any other mode it turns logging back on for the schema's
' tables and non-LOB indexes. Nothing is run unless the database type is ORACLE and nologging use
' is enabled.
#Region "Imports"
Imports System.Collections
Imports System.Data
Imports System.Data.OleDb
Imports System.DateTime
Imports System.Exception
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports BeldeLix.Console
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces

#End Region

Partial Public Class ServeurAppli

#Region "attributes"
#End Region

#Region "Data access structures"
#End Region

#Region "SqlServeur funtions"


#Region "Database Times inside streams"
    ''' <summary>
    ''' Returns an ERR_ code string at the first failing step. Paths that finish without error, or
    ''' that skip all work because the database is not ORACLE or nologging is off, reach End
    ''' Function without a Return, so the caller gets Nothing. pstrLoggingMode is placed verbatim
    ''' after the tablespace name in the ALTER statements. It is compared case-sensitively with
    ''' "Nologging" to choose the follow-up step, so "nologging" would take the revert branch.
    ''' </summary>
    Private Function SetTableSpaceLogging(ByVal pstrLoggingMode As String) As String
        Dim LNomFicSql As String
        Dim LCommande As String
        Dim LResultat As String
        Dim LErreur As String
        Dim LLogFic As String
        Dim LFhDir As String

        ' Defaults used when there is no adxora file or its lines are blank: with _FldImport =
        ' "SEED" these are "SEED_DAT" and "SEED_IDX".
        Dim LTableSpaceDat As String = _FldImport & "_DAT"
        Dim LTableSpaceIdx As String = _FldImport & "_IDX"
        Dim LNoLogging As Boolean = False
        Dim SepDir As String = "\"
        ' Paths start with Windows separators and are rebuilt with forward slashes below when the
        ' server platform is Unix. The SQL script sits in the solution's temporary directory, and
        ' both sqlplus runs use the same path.
        LFhDir = _FldDir & "\" & _FldImport & "\adxora"
        LNomFicSql = _adxAdmSolution.StrAdxDirTmp & "\loggingmode.sql"
        If _adxAdmSolution.PlateForm = ConfigCST.CST_UNIX Then
            SepDir = "/"
            LFhDir = _FldDir & "/" & _FldImport & "/adxora"
            LNomFicSql = _adxAdmSolution.StrAdxDirTmp & "/loggingmode.sql"
        End If
        'do not revert to nologging mode if importRestoreMode is directbypath and if the database is oracle (No sql exec)
        If Me._SqlOtherFileGroup = "2" Then
            ' A value of "2" forces the nologging flag on, and the configuration key is then not
            ' consulted.
            LNoLogging = True
        End If
        If LNoLogging = False Then
            If Me.cfg.containsKey("config.solution.imports.usenologgingmode") Then
                ' TryParse leaves LNoLogging False when the value is not "True" or "False" (case
                ' ignored), so a malformed setting disables the whole operation.
                Boolean.TryParse(Me.cfg.getValue("config.solution.imports.usenologgingmode"), LNoLogging)
            End If
        End If
        'If not oracle, nologging is not needed and not allowed. So we mustn't change the tablespace logging mode.
        If Me._DbType = "ORACLE" Then ' and if we use nologging mode
            If LNoLogging Then
                Tra.info("Trying Nologging mode ... (LibAdmLornetro.SetTableSpaceLogging)")
                ' The existence check and the later reads, writes and runs all go through the
                ' remote client, so these paths refer to the server machine.
                LResultat = _adxAdmSolution.AdxSadfsqCli.isFileExist(LFhDir)
                Dim adxoraLine As String
                Dim SourceFile As StringReader
                If LResultat = "OK" Then
                    Tra.info("Adxora file " & LFhDir & " found. (LibAdmLornetro.SetTableSpaceLogging)")
                    'Getting tablespaces from adxora file
                    Dim reader As StringReader
                    Dim vheadstrings As ArrayList

                    Dim adxoraFileContent As String = ""
                    LResultat = _adxAdmSolution.AdxSadfsqCli.readFile(LFhDir, adxoraFileContent)
                    If LResultat <> AdxServeur.CST_RESPONSE_OK Then
                        Tra.error("Error while retrieving file adxora : " & LResultat & ". (LibAdmLornetro.SetTableSpaceLogging)")
                        Return "ERR_CANT_READ_ADXORA_FILE"
                    End If
                    reader = New StringReader(adxoraFileContent)
                    vheadstrings = New ArrayList

                    'read orabase 1
                    adxoraLine = reader.ReadLine()
                    'read tablespace dat line
                    adxoraLine = reader.ReadLine()
                    'read tablespace idx line
                    adxoraLine = reader.ReadLine()
                    'read tablespace data
                    adxoraLine = reader.ReadLine()
                    ' The fourth and fifth lines hold the data and index tablespace names; the
                    ' first three are read and discarded. If the file is shorter, ReadLine returns
                    ' Nothing, which VB string comparison treats as equal to "", so the default
                    ' name stays.
                    If adxoraLine <> "" Then
                        LTableSpaceDat = adxoraLine
                    End If
                    'read tablespace index
                    adxoraLine = reader.ReadLine()
                    If adxoraLine <> "" Then
                        LTableSpaceIdx = adxoraLine
                    End If
                    reader.Close()
                    Tra.info("Data tablespace is " & LTableSpaceDat & ". (LibAdmLornetro.SetTableSpaceLogging)")
                    Tra.info("Index tablespace is " & LTableSpaceIdx & ". (LibAdmLornetro.SetTableSpaceLogging)")
                Else
                    Tra.info("No adxora file found. (LibAdmLornetro.SetTableSpaceLogging)")
                    Tra.info("Data tablespace is " & LTableSpaceDat & ". (LibAdmLornetro.SetTableSpaceLogging)")
                    Tra.info("Index tablespace is " & LTableSpaceIdx & ". (LibAdmLornetro.SetTableSpaceLogging)")
                End If

                ' The names are concatenated straight into SQL text, so anything other than a
                ' letter followed by letters, digits, _, $ or # stops here. For example "SEED_DAT"
                ' passes, while "SEED-DAT" or an empty name fails.
                If Not IsOracleIdentifier(LTableSpaceDat) OrElse Not IsOracleIdentifier(LTableSpaceIdx) OrElse Not IsOracleIdentifier(_FldImport) Then
                    Tra.error("Invalid tablespace or schema name. (LibAdmLornetro.SetTableSpaceLogging)")
                    Return "ERR_INVALID_TABLESPACE_NAME"
                End If

                Dim LCmd As String = ""
                LCmd &= "alter tablespace " & LTableSpaceDat & " " & pstrLoggingMode & ";" & ControlChars.Lf
                LCmd &= "alter tablespace " & LTableSpaceIdx & " " & pstrLoggingMode & ";" & ControlChars.Lf
                ' The query makes sqlplus print the resulting LOGGING and FORCE_LOGGING columns
                ' into the captured output, which is logged after a successful run. The final exit
                ' ends sqlplus so that runCmd returns.
                LCmd &= "select TABLESPACE_NAME, LOGGING, FORCE_LOGGING from DBA_TABLESPACES where TABLESPACE_NAME='" & LTableSpaceDat & "' or TABLESPACE_NAME='" & LTableSpaceIdx & "';" & ControlChars.Lf

                LCmd &= "exit" & ControlChars.Lf
                Tra.info("Setting mode to the tablespaces ... (LibAdmLornetro.SetTableSpaceLogging)")
                LResultat = _adxAdmSolution.AdxSadfsqCli.putFile(LNomFicSql, LCmd)
                If LResultat <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while sending sql file : " & LResultat & ". (LibAdmLornetro.SetTableSpaceLogging)")
                    Return "ERR_CANT_WRITE_SQL_FILE"
                End If
                LLogFic = ""
                ' The command text is a small shell script. It first loads the environment
                ' (.profile on Unix, env.bat on Windows) so that sqlplus is on the path, then
                ' pipes the connect line and the @script line into sqlplus. The two shells need
                ' ";" and "&" respectively to chain the echo commands.
                If _adxAdmSolution.PlateForm = ConfigCST.CST_UNIX Then
                    LLogFic &= ". " & _AdxDir & "/.profile" & ControlChars.Lf
                    ' The logon reaches sqlplus on its input, which keeps the password out of the
                    ' process list.
                    LLogFic &= "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "; echo @" & LNomFicSql & ") | sqlplus -L /nolog" & ControlChars.Lf
                Else
                    LLogFic &= "Call """ & _AdxDir & "\bin\env.bat""" & vbCrLf
                    LLogFic &= "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "& echo @" & LNomFicSql & ") | sqlplus -L /nolog" & CrLf
                End If
                ' runCmd fills LCommande with the command's output and LErreur with its error
                ' text. Any error text counts as failure even when the call itself reports OK.
                LResultat = _adxAdmSolution.AdxSadfsqCli.runCmd(LLogFic, LCommande, LErreur)
                ' The script is deleted before the result is checked, so it is removed on failure
                ' as well.
                _adxAdmSolution.AdxSadfsqCli.delFile(LNomFicSql)
                If LResultat <> AdxServeur.CST_RESPONSE_OK OrElse LErreur <> "" Then
                    Tra.error("Error launching sqlplus command : \r\n" & LResultat & "\r\n" & LCommande & "\r\n" & LErreur & ". (LibAdmLornetro.SetTableSpaceLogging)")
                    Return "ERR_CANT_LAUNCH_SQL_FILE"
                Else
                    Tra.info(pstrLoggingMode & " set ! (LibAdmLornetro.SetTableSpaceLogging)")
                    Tra.info(LCommande)
                    If pstrLoggingMode = "Nologging" Then
                        Tra.info("Checking whether valfil accepting nologging mode ... (LibAdmLornetro.SetTableSpaceLogging)")
                        LLogFic = ""
                        If _adxAdmSolution.PlateForm = ConfigCST.CST_UNIX Then
                            LLogFic &= ". " & _AdxDir & "/.profile" & ControlChars.Lf
                            LLogFic &= "valfil"
                        Else
                            LLogFic &= "Call """ & _AdxDir & "\bin\env.bat""" & vbCrLf
                            LLogFic &= "valfil"
                        End If
                        ' Runs valfil with no arguments, then scans its trimmed output lines for
                        ' one starting with "-g ". When such a line is found, valfilCmd becomes
                        ' "valfil -g "; otherwise it keeps whatever value it already had.
                        LResultat = _adxAdmSolution.AdxSadfsqCli.runCmd(LLogFic, LCommande, LErreur)
                        If LResultat <> AdxServeur.CST_RESPONSE_OK OrElse LErreur <> "" Then
                            Tra.error("Error checking valfil command : \r\n" & LResultat & "\r\n" & LCommande & "\r\n" & LErreur & ". (LibAdmLornetro.SetTableSpaceLogging)")
                            Return "ERR_CANT_LAUNCH_SQL_FILE"
                        Else
                            ' Control Nologging mode
                            SourceFile = New StringReader(LCommande)
                            adxoraLine = SourceFile.ReadLine()
                            Do While Not (adxoraLine Is Nothing)
                                adxoraLine = adxoraLine.Trim()
                                If adxoraLine.StartsWith("-g ") Then
                                    Tra.info("Yes !")
                                    Me.valfilCmd = "valfil -g "
                                End If
                                adxoraLine = SourceFile.ReadLine()
                            Loop
                        End If
                    Else
                        ' Any mode other than "Nologging" also resets each table and each non-LOB
                        ' index owned by the _FldImport schema to logging. It does this with an
                        ' anonymous PL/SQL block that loops over dba_tables and dba_indexes, and
                        ' the trailing "/" makes sqlplus execute the block.
                        Tra.info("Revert tables and indexes to logging mode ... (LibAdmLornetro.SetTableSpaceLogging)")
                        LCmd = ""
                        LCmd &= "begin" & ControlChars.Lf
                        ' The owner filter compares against _FldImport exactly as given, which
                        ' IsOracleIdentifier already checked above.
                        LCmd &= "for r in (select index_name from dba_indexes where owner='" & _FldImport & "' and index_type<>'LOB') loop" & ControlChars.Lf
                        LCmd &= "execute immediate 'alter index " & _FldImport & ".' || r.index_name || ' logging';" & ControlChars.Lf
                        LCmd &= "end loop;" & ControlChars.Lf
                        LCmd &= "for t in (select table_name from dba_tables where owner='" & _FldImport & "') loop" & ControlChars.Lf
                        LCmd &= "execute immediate 'alter table " & _FldImport & ".' || t.table_name || ' logging';" & ControlChars.Lf
                        LCmd &= "end loop;" & ControlChars.Lf
                        LCmd &= "end;" & ControlChars.Lf
                        LCmd &= "/" & ControlChars.Lf
                        LCmd &= "exit" & ControlChars.Lf
                        ' The same script path is reused; the first run's file was deleted after
                        ' it ran, and this write replaces it with the revert block.
                        LResultat = _adxAdmSolution.AdxSadfsqCli.putFile(LNomFicSql, LCmd)
                        If LResultat <> AdxServeur.CST_RESPONSE_OK Then
                            Tra.error("Error while sending sql file : " & LResultat & ". (LibAdmLornetro.SetTableSpaceLogging)")
                            Return "ERR_CANT_WRITE_SQL_FILE"
                        End If
                        LLogFic = ""
                        If _adxAdmSolution.PlateForm = ConfigCST.CST_UNIX Then
                            LLogFic &= ". " & _AdxDir & "/.profile" & ControlChars.Lf
                            LLogFic &= "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "; echo @" & LNomFicSql & ") | sqlplus -L /nolog" & ControlChars.Lf
                        Else
                            LLogFic &= "Call """ & _AdxDir & "\bin\env.bat""" & vbCrLf
                            LLogFic &= "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "& echo @" & LNomFicSql & ") | sqlplus -L /nolog" & CrLf
                        End If
                        LResultat = _adxAdmSolution.AdxSadfsqCli.runCmd(LLogFic, LCommande, LErreur)
                        _adxAdmSolution.AdxSadfsqCli.delFile(LNomFicSql)
                        If LResultat <> AdxServeur.CST_RESPONSE_OK OrElse LErreur <> "" Then
                            Tra.error("Error launching sqlplus command : \r\n" & LResultat & "\r\n" & LCommande & "\r\n" & LErreur & ". (LibAdmLornetro.SetTableSpaceLogging)")
                            Return "ERR_CANT_LAUNCH_SQL_FILE"
                        Else
                            Tra.info(pstrLoggingMode & " set ! (LibAdmLornetro.SetTableSpaceLogging)")
                            Tra.info(LCommande)
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' True only for a non-null name that starts with an ASCII letter and continues with ASCII
    ''' letters, digits, _, $ or #. An empty string fails because at least one letter is required,
    ''' and no length limit is applied.
    ''' </summary>
    Private Shared Function IsOracleIdentifier(ByVal pstrName As String) As Boolean
        Return pstrName IsNot Nothing AndAlso Regex.IsMatch(pstrName, "^[A-Za-z][A-Za-z0-9_$#]*$")
    End Function
#End Region

#End Region

End Class
