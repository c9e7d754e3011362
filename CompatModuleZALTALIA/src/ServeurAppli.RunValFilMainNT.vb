' Loads the tables of the main folder into the database by building one batch script per table and
' running it remotely through the AdxSadfsqCli client, after a valfil precheck must pass. Two list
' files in the local temporary Scripts directory drive the work: they are read once to count
' tables for progress logging, then again to process the main list (from FILPLAT) and then the
' platform-system list (from FILPLATSYS). A table counts as loaded only if runCmd answers OK,
' nothing is written to stderr and the table's .tra trace is empty. For SQL Server, a misc SQL
' script is then run through osql. The client is kept on its long timeout during the loads, and
' every return after that point restores the default timeout first.
Imports System.IO
Imports System.Text
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration

Partial Public Class ServeurAppli



    ''' <summary>
    ''' Returns "OK", "WNG_CHECK_VALFILS" when one or more tables failed but the run went on,
    ''' "ERR_UNKNOWN_DATABASE_TYPE", or the failing result of CheckValfilNT or of the osql run.
    ''' </summary>
    Private Function RunValFilMainNT() As String

        Dim CmdText As String
        ' Local path built with Config.PLATFORMSEP; for example, server S, name N and type T give
        ' ...Components<sep>S_N_APPLICATION_T<sep>Scripts. The server-side paths below always use
        ' backslashes instead.
        Dim curDir As String = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & Me._FldServer & "_" & Me._FldName & "_APPLICATION_" & Me._FldType & Config.PLATFORMSEP & "Scripts"
        Dim monRepertoire, monRepertoirePlatsys As String
        Dim extension As String
        Dim Resultat As String
        Dim Stdout As String
        Dim Stderr As String
        Dim IsError As Boolean
        Dim i_page As Integer
        Dim lineCounter As Integer

        Dim StringBuilder As StringBuilder
        Dim StringWriter As StringWriter

        Dim lineNb As Integer
        Dim fileSize As Integer
        Dim allSize As Integer
        Dim Fln_Str As String
        Dim Plf_Str As String

        Dim CheckValfilPlatform As String

        CheckValfilPlatform = Me._adxAdmSolution.AdxSadfsqCli.PlateForm

        'check valfil
        Resultat = CheckValfilNT(Me._FldNameMain, Me._FldDirMain, "FILPLAT")
        If Resultat <> "OK" Then
            Me.Tra.error("Error while performing valfil test : " & Resultat & ". (LibAdmAdonix.RunValFilMainNT)")
            Me.Tra.error("Please check file on server : " & Me._FldDirMain & "\FILPLAT\_valfiltest.tra. (LibAdmAdonix.RunValFilMainNT)")
            Return Resultat
        End If
        Me.Tra.info("Valfil test performed with success. (LibAdmAdonix.RunValFilMainNT)")
        Me.Tra.info("Database loading... (LibAdmAdonix.RunValFilMainNT)")

        ' Source folders for the two phases: list entries are copied from here into
        ' _FldDirMain\FIL.
        monRepertoire = Me._FldDirMain & "\FILPLAT"
        monRepertoirePlatsys = Me._FldDirMain & "\FILPLATSYS"

        extension = ".dat"
        IsError = False
        allSize = 0
        lineCounter = 0

        ' First pass only counts lines so that allSize can scale the progress messages; the same
        ' file is reopened at 75 for the real work.
        Dim F_Fln As New StreamReader(curDir & Config.PLATFORMSEP & "_lstfil" & LCase(Me._MainFldName) & ".txt", System.Text.Encoding.UTF8)
        Fln_Str = F_Fln.ReadLine() 'file name
        While (Fln_Str IsNot Nothing)
            allSize = allSize + 1
            Fln_Str = F_Fln.ReadLine() 'file name
        End While
        F_Fln.Close()

        ' Platform-system entries are added to the same total because lineCounter keeps running
        ' through both loops.
        Dim F_Plf As New StreamReader(curDir & Config.PLATFORMSEP & "_lstfilplatsys.txt", System.Text.Encoding.UTF8)
        Plf_Str = F_Plf.ReadLine() 'file name
        While (Plf_Str IsNot Nothing)
            allSize = allSize + 1
            Plf_Str = F_Plf.ReadLine() 'file name
        End While
        F_Plf.Close()


        Me.Tra.info(allSize & " tables found (LibAdmAdonix.RunValFilMainNT)")

        Dim objReader As New StreamReader(curDir & Config.PLATFORMSEP & "_lstfil" & LCase(Me._MainFldName) & ".txt", System.Text.Encoding.UTF8)
        extension = ".dat"
        Fln_Str = objReader.ReadLine() 'file name

        ' Stays in force for both loops. It is reset at 246 or just before any early return.
        Me._adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        While (Fln_Str IsNot Nothing)

            If (lineCounter Mod Int(allSize / 10) = 0) Then

                ' The Double result is rounded on assignment; lineCounter 8 of 45 gives 17.78,
                ' stored as 18. Values 0 and 100 are not logged.
                i_page = (lineCounter * 100) / allSize

                Select Case i_page
                    Case 0
                    Case 100
                    Case Else
                        Me.Tra.info(lineCounter & " tables loaded - " & i_page & "% - " & Fln_Str)
                End Select

            End If


            ' Reduces the entry to its base name, so the script can add .fde, .ora, .ss7, .dat,
            ' .cfg or .tra to it.
            If Fln_Str.EndsWith(extension, StringComparison.Ordinal) Then Fln_Str = Fln_Str.Substring(0, Fln_Str.Length - extension.Length)

            StringBuilder = New StringBuilder()
            StringWriter = New StringWriter(StringBuilder)

            ' Each script first loads the environment and moves into FIL, so the VALFIL commands
            ' run there.
            StringWriter.WriteLine("Call ""{0}\bin\env.bat""", Me._AdxDir)
            StringWriter.WriteLine("Cd ""{0}\FIL""", Me._FldDirMain)
            StringWriter.WriteLine("Echo {0}@{1}", Me._FldNameMain, Fln_Str)

            ' Removes any old trace, so the size check after the run sees only what this run
            ' wrote.
            StringWriter.WriteLine("del /F /Q ""{2}\FIL\{1}.tra"" > NUL 2>&1", Me._FldNameMain, Fln_Str, Me._FldDirMain, AdxMainFil)

            ' Only when a definition already exists in FIL: its .srf is refreshed and VALFIL -n
            ' and -d run on it before the new files overwrite it.
            StringWriter.WriteLine("If Exist ""{0}\FIL\{1}.fde"" (", Me._FldDirMain, Fln_Str)
            ' The database type picks the source extension (.ora or .ss7); either way it lands as
            ' .srf. On an unknown type the reader is closed, the timeout restored and the method
            ' exits, so the second check at 126 is reached only for a known type.
            Select Case UCase(Me._DbType)
                Case "ORACLE"
                    StringWriter.WriteLine(" Copy ""{0}\{1}.ora"" ""{2}\FIL\{1}.srf""", monRepertoire, Fln_Str, Me._FldDirMain)
                Case "SQLSERVER"
                    StringWriter.WriteLine(" Copy ""{0}\{1}.ss7"" ""{2}\FIL\{1}.srf""", monRepertoire, Fln_Str, Me._FldDirMain)
                Case Else
                    objReader.Close()
                    Me.Tra.error("Unknown database type : " & Me._DbType & ". ( LibAdmAdonix.RunValFilMainNT)")
                    Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select

            StringWriter.WriteLine(" VALFIL -n " & Me._FldNameMain & " {1}", Me._FldDirMain, Fln_Str)
            StringWriter.WriteLine(" VALFIL -d " & Me._FldNameMain & " {1}", Me._FldDirMain, Fln_Str)
            StringWriter.WriteLine(")")
            StringWriter.WriteLine("")

            Select Case UCase(Me._DbType)
                Case "ORACLE"
                    StringWriter.WriteLine("Copy ""{0}\{1}.ora"" ""{2}\FIL\{1}.srf""", monRepertoire, Fln_Str, Me._FldDirMain)
                Case "SQLSERVER"
                    StringWriter.WriteLine("Copy ""{0}\{1}.ss7"" ""{2}\FIL\{1}.srf""", monRepertoire, Fln_Str, Me._FldDirMain)
                Case Else
                    Me.Tra.error("Unknown database type : " & Me._DbType & ". ( LibAdmAdonix.RunValFilMainNT)")
                    Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select

            ' .dat and .fde are always copied; .cfg only when the source has one.
            StringWriter.WriteLine("Copy ""{0}\{1}.dat"" ""{2}\FIL\{1}.dat""", monRepertoire, Fln_Str, Me._FldDirMain)
            StringWriter.WriteLine("Copy ""{0}\{1}.fde"" ""{2}\FIL\{1}.fde""", monRepertoire, Fln_Str, Me._FldDirMain)
            StringWriter.WriteLine("If Exist ""{0}\{1}.cfg"" Copy ""{0}\{1}.cfg"" ""{2}\FIL\{1}.cfg""", monRepertoire, Fln_Str, Me._FldDirMain)

            ' VALFIL -s output goes into the trace file, which is then typed so it also reaches
            ' Stdout.
            StringWriter.WriteLine("VALFIL -s {0} {1} > ""{2}\FIL\{1}.tra""", Me._FldNameMain, Fln_Str, Me._FldDirMain, AdxMainFil)
            StringWriter.WriteLine("type ""{2}\FIL\{1}.tra""", Me._FldNameMain, Fln_Str, Me._FldDirMain, AdxMainFil)

            CmdText = StringBuilder.ToString()

            ' runCmd fills Stdout and Stderr. Any text on stderr counts as a failure even when the
            ' response is OK.
            Resultat = Me._adxAdmSolution.AdxSadfsqCli.runCmd(CmdText, Stdout, Stderr)
            If Resultat <> AdxServeur.CST_RESPONSE_OK OrElse Stderr <> "" Then
                Me.Tra.error("Error while loading " & Fln_Str & " table in database : " & Resultat & ". (LibAdmAdonix.RunValFilMainNT)" & vbCrLf & Stderr)
                IsError = True
                ' After a timeout or no reply, the client is set to default and then back to long
                ' before the next table. The loop keeps going.
                If Resultat = "ERR_TIMEOUT" OrElse Resultat = "ERR_NO_REPLY" Then
                    Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    Me._adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
            Else
                fileSize = 0
                ' A non-empty trace, or failing to read its size, marks the table as not loaded.
                ' The trace is passed to CheckValFilTrace and the loop goes on.
                Resultat = Me._adxAdmSolution.AdxSadfsqCli.getFileSize(Me._FldDirMain & "\FIL\" & Fln_Str & ".tra", fileSize)
                If Resultat <> AdxServeur.CST_RESPONSE_OK OrElse fileSize > 0 Then
                    IsError = True
                    Me.Tra.warning("Warning ! Following table could not be loaded into database : " & Fln_Str & ". (LibAdmAdonix.RunValFilMainNT)")
                    CheckValFilTrace(Me._FldDirMain & "\FIL\" & Fln_Str & ".tra")
                    Me._adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
            End If

            Fln_Str = objReader.ReadLine()
            lineCounter += 1

        End While
        objReader.Close()

        ' Second phase: the entries end in .srf, which is stripped at 192. Only .srf and .cfg are
        ' copied here; no .fde or .dat.
        Dim F_Plf_comp As New StreamReader(curDir & Config.PLATFORMSEP & "_lstfilplatsys.txt", System.Text.Encoding.UTF8)
        Plf_Str = F_Plf_comp.ReadLine() 'file name

        extension = ".srf"

        While (Plf_Str IsNot Nothing)


            If (lineCounter Mod Int(allSize / 10) = 0) Then
                i_page = (lineCounter * 100) / allSize

                Select Case i_page
                    Case 0
                    Case 100
                    Case Else
                        Me.Tra.info(lineCounter & " tables loaded - " & i_page & "% - " & Plf_Str)
                End Select

            End If


            If Plf_Str.EndsWith(extension, StringComparison.Ordinal) Then Plf_Str = Plf_Str.Substring(0, Plf_Str.Length - extension.Length)

            StringBuilder = New StringBuilder()
            StringWriter = New StringWriter(StringBuilder)

            StringWriter.WriteLine("Call ""{0}\bin\env.bat""", Me._AdxDir)
            StringWriter.WriteLine("Cd ""{0}\FIL""", Me._FldDirMain)
            StringWriter.WriteLine("Echo {0}@{1}", Me._FldNameMain, Plf_Str)

            ' Same database type rule as the first phase, with FILPLATSYS as the source.
            Select Case UCase(Me._DbType)
                Case "ORACLE"
                    StringWriter.WriteLine("Copy ""{0}\{1}.ora"" ""{2}\FIL\{1}.srf""", monRepertoirePlatsys, Plf_Str, Me._FldDirMain)
                Case "SQLSERVER"
                    StringWriter.WriteLine("Copy ""{0}\{1}.ss7"" ""{2}\FIL\{1}.srf""", monRepertoirePlatsys, Plf_Str, Me._FldDirMain)
                Case Else
                    F_Plf_comp.Close()
                    Me.Tra.error("Unknown database type : " & Me._DbType & ". ( LibAdmAdonix.GenerationScripsAppliNT)")
                    Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select

            StringWriter.WriteLine("If Exist ""{0}\{1}.cfg"" Copy ""{0}\{1}.cfg"" ""{2}\FIL\{1}.cfg""", monRepertoirePlatsys, Plf_Str, Me._FldDirMain)
            StringWriter.WriteLine("DEL /F /Q ""{2}\FIL\{1}.tra"" > NUL 2>&1", Me._FldNameMain, Plf_Str, Me._FldDirMain, AdxMainFil)
            StringWriter.WriteLine("VALFIL -s {0} {1} > ""{2}\FIL\{1}.tra""", Me._FldNameMain, Plf_Str, Me._FldDirMain, AdxMainFil)
            StringWriter.WriteLine("type ""{2}\FIL\{1}.tra""", Me._FldNameMain, Plf_Str, Me._FldDirMain, AdxMainFil)

            CmdText = StringBuilder.ToString()

            Resultat = Me._adxAdmSolution.AdxSadfsqCli.runCmd(CmdText, Stdout, Stderr)
            If Resultat <> AdxServeur.CST_RESPONSE_OK OrElse Stderr <> "" Then
                Me.Tra.error("Error while loading " & Plf_Str & " table in database : " & Resultat & ". (LibAdmAdonix.RunValFilMainNT)" & vbCrLf & Stderr)
                IsError = True
                If Resultat = "ERR_TIMEOUT" OrElse Resultat = "ERR_NO_REPLY" Then
                    Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    Me._adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
            Else
                lineNb = 0
                ' lineNb receives the trace size through the same getFileSize call; a value above
                ' 0 means VALFIL -s reported something.
                Resultat = Me._adxAdmSolution.AdxSadfsqCli.getFileSize(Me._FldDirMain & "\FIL\" & Plf_Str & ".tra", lineNb)
                If Resultat <> AdxServeur.CST_RESPONSE_OK OrElse lineNb > 0 Then
                    IsError = True
                    Me.Tra.warning("Warning ! Following table could not be loaded into database : " & Plf_Str & ". (LibAdmAdonix.RunValFilMainNT)")
                    CheckValFilTrace(Me._FldDirMain & "\FIL\" & Plf_Str & ".tra")
                    Me._adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
            End If

            Plf_Str = F_Plf_comp.ReadLine()
            lineCounter += 1

        End While
        F_Plf_comp.Close()


        Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        Me.Tra.info("End of database load. (LibAdmAdonix.RunValFilMainNT)")


        ' SQL Server only: runs <_MainFldName>_misc.sql from FILPLAT through osql as sa against
        ' _SqlBase.
        If UCase(Me._DbType) = "SQLSERVER" Then

            Me.Tra.info("Launching " & Me._MainFldName & "_misql.sql. (LibAdmAdonix.RunValFilMainNT)")
            Dim StringBuilder1 As New StringBuilder()
            Dim StringWriter1 As New StringWriter(StringBuilder1)

            Dim monRepertoirebin As String
            monRepertoirebin = Me._DbHome & "\binn\"

            ' The default instance name connects without -S. A named instance is addressed as
            ' _DbServer\_SqlInstance.
            If Me._SqlInstance = "MSSQLSERVER" Then
                StringWriter1.WriteLine("""{3}osql"" /U sa /P {5} /d {0} /i ""{1}\{4}_misc.sql""", Me._SqlBase, monRepertoire, Me._FldNameMain, monRepertoirebin, Me._MainFldName, Me._SqlInternalPwd)
            Else
                Dim SqlServerName As String
                SqlServerName = Me._DbServer & "\" & Me._SqlInstance
                StringWriter1.WriteLine("""{0}osql"" -S {1} /U sa /P {6} /d {2} /i ""{3}\{5}_misc.sql""", monRepertoirebin, SqlServerName, Me._SqlBase, monRepertoire, Me._FldNameMain, Me._MainFldName, Me._SqlInternalPwd)
            End If

            CmdText = StringBuilder1.ToString()

            Resultat = Me._adxAdmSolution.AdxSadfsqCli.runCmd(CmdText, Stdout, Stderr)
            If Resultat <> AdxServeur.CST_RESPONSE_OK OrElse Stderr <> "" Then
                Me.Tra.error("Error while launching " & Me._MainFldName & "_misc.sql : " & Resultat & ". (LibAdmAdonix.RunValFilMainNT)" & vbCrLf & Stderr)
                ' Unlike per-table failures, a failure here ends the method with runCmd's result,
                ' after the default timeout is restored.
                If Resultat = "ERR_TIMEOUT" OrElse Resultat = "ERR_NO_REPLY" Then
                    Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                    Me._adxAdmSolution.AdxSadfsqCli.setLongTimeout()
                End If
                Me._adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
                Return Resultat ' Resultat means error msg
            End If

        End If

        ' Table failures were already logged one by one; here they come back together as a warning
        ' code instead of "OK".
        If IsError Then
            Return "WNG_CHECK_VALFILS"
        End If

        Return "OK"

    End Function


End Class
