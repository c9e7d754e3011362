' Runs a remote check of the valfil tool on one folder's FIL directory, sending batch scripts
' through the AdxSadfsqCli client. CheckValfilNT reads a base file name from a local list file and
' resets FIL with a first script. It then copies the sources back and runs valfil in test mode
' into a trace file, then runs valfil -d, checking which files must exist or be gone after each
' run. CheckValFilTrace judges the trace after both checked runs: a non-empty trace is a failure.
' GetFieldType is a separate lookup over a field table. Results are "OK" or strings starting with
' "ERR_".
Imports System
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports Microsoft.VisualBasic

Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Traces


Partial Public Class ServeurAppli

    ''' <summary>
    ''' Scans rows 0 through nbchamps inclusive, so nbchamps is the last index, not a row count, and
    ''' Fields needs at least nbchamps+1 rows. For example, nbchamps=2 reads rows 0, 1 and 2. A row
    ''' matches on class (column 0), field (column 1) and dimension (column 3). The result is column
    ''' 2 of the last matching row, or "" if none match.
    ''' </summary>
    Private Function GetFieldType(ByRef Fields As String(,), ByVal nbchamps As Integer, ByVal classe As String, ByVal champ As String, ByVal Dimension As String) As String

        Dim resval As String = ""

        For i As Integer = 0 To nbchamps
            If Fields(i, 0) = classe And Fields(i, 1) = champ And Fields(i, 3) = Dimension Then
                ' Every matching row is marked "OK" in column 4, and the mark stays in the
                ' caller's array.
                Fields(i, 4) = "OK"
                resval = Fields(i, 2)
            End If
        Next
        Return resval

    End Function


#Region "Test des listes"

    ''' <summary>
    ''' Returns "OK" or "ERR_VALFIL_TEST", logging the cause before each failure. wFldName selects
    ''' the list file, the source extension and the valfil arguments. wDirDossier and wRepFilplat
    ''' locate the FIL and source directories on the remote side.
    ''' </summary>
    Private Function CheckValfilNT(ByVal wFldName As String, ByVal wDirDossier As String, ByVal wRepFilplat As String) As String
        'copy source hill file 
        Dim fs As StreamReader
        ' The list file name is the lowercased folder name, for example "X3" gives
        ' "_lstfilx3.txt". Its directory is built from _FldServer, _FldName and _FldType, not from
        ' wFldName.
        Dim fichierlst As String = "_lstfil" + LCase(wFldName) + ".txt"
        Dim slist As String = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"

        fs = New StreamReader(slist & Config.PLATFORMSEP & fichierlst, Codage_8859_1)

        Dim firstFic As String
        Dim fileNoExt As String
        Dim resStatus As String
        Dim vaction As String
        Dim resCmdCode As String
        Dim resCmdStr As String
        Dim longResCmd As Integer

        Try
            firstFic = fs.ReadLine
            ' Only the first line is used, and its last four characters are dropped as a dot plus
            ' a three-letter extension, for example "ABC.srf" gives "ABC". An empty file or a line
            ' shorter than four characters makes this throw; the Finally still closes the reader.
            fileNoExt = firstFic.Substring(0, firstFic.Length - 4)
        Finally
            fs.Close()
        End Try

        '--- GERER le fil valfil verification de la list

        vaction = "call """ & _AdxDir & "\bin\env.bat""" & CrLf
        vaction = vaction & "cd """ & wDirDossier & "\FIL""" & CrLf

        ' The main folder copies a database-specific source (.ora for Oracle, .ss7 for SQL
        ' Server), other folders copy .sr_. A main folder with any other _DbType gets no copy
        ' line.
        If wFldName = _FldNameMain Then
            If UCase(_DbType) = "ORACLE" Then
                vaction = vaction & "copy """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".ora"" """ & wDirDossier & "\FIL\" & fileNoExt & ".srf""" & CrLf
            ElseIf UCase(_DbType) = "SQLSERVER" Then
                vaction = vaction & "copy """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".ss7"" """ & wDirDossier & "\FIL\" & fileNoExt & ".srf""" & CrLf
            End If
        Else
            vaction = vaction & "copy """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".sr_"" """ & wDirDossier & "\FIL\" & fileNoExt & ".srf""" & CrLf
        End If

        'valfil on répertory client with valfil delivrered in sources platform
        vaction = vaction & "valfil -n " & wFldName & " " & fileNoExt & CrLf
        ' This first script is a reset pass, and its runCmd result is not checked. The leftover
        ' .srf and .fde files are then deleted so that the test run starts from freshly copied
        ' files.
        vaction = vaction & "valfil -d " & wFldName & " " & fileNoExt & CrLf

        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        _adxAdmSolution.AdxSadfsqCli.runCmd(vaction, resCmdCode, resCmdStr)

        resStatus = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "\FIL\" & fileNoExt & ".srf")

        If resStatus = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.AdxSadfsqCli.delFile(wDirDossier & "\FIL\" & fileNoExt & ".srf")
        End If

        resStatus = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "\FIL\" & fileNoExt & ".fde")

        If resStatus = AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.AdxSadfsqCli.delFile(wDirDossier & "\FIL\" & fileNoExt & ".fde")
        End If

        ' The second script copies with /Y so existing targets are overwritten, and also brings in
        ' the .fde file.
        vaction = "call """ & _AdxDir & "\bin\env.bat""" & CrLf
        vaction = vaction & "cd """ & wDirDossier & "\FIL""" & CrLf

        If wFldName = _FldNameMain Then
            If UCase(_DbType) = "ORACLE" Then
                vaction = vaction & "copy /Y """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".ora"" """ & wDirDossier & "\FIL\" & fileNoExt & ".srf""" & CrLf
            ElseIf UCase(_DbType) = "SQLSERVER" Then
                vaction = vaction & "copy /Y """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".ss7"" """ & wDirDossier & "\FIL\" & fileNoExt & ".srf""" & CrLf
            End If
            vaction = vaction & "copy /Y """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".fde"" """ & wDirDossier & "\FIL\" & fileNoExt & ".fde""" & CrLf
        Else
            vaction = vaction & "copy /Y """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".sr_"" """ & wDirDossier & "\FIL\" & fileNoExt & ".srf""" & CrLf
            vaction = vaction & "copy /Y """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".fde"" """ & wDirDossier & "\FIL\" & fileNoExt & ".fde""" & CrLf
        End If

        'recopy dat in testing folder to prevent copy error
        If NoSVGData Then
            ' With NoSVGData no .dat is copied. Either way the check after the test run requires
            ' that no .dat remains in FIL.
            vaction = vaction & "rem #NODATA" & CrLf
        Else
            vaction = vaction & "copy /Y """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".dat"" """ & wDirDossier & "\FIL\" & fileNoExt & ".dat""" & CrLf
        End If

        'test if no fil is allready to compile
        vaction = vaction & "IF NOT EXIST """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".v130"" " & valfilCmd & "-s " & wFldName & " " & fileNoExt & " > " & wDirDossier & "\" & wRepFilplat & "\_valfiltest.tra" & CrLf
        ' The presence of a .v130 file in the source directory selects "-s -a" over "-s". Both
        ' lines send output to _valfiltest.tra, which CheckValFilTrace reads next.
        vaction = vaction & "IF EXIST """ & wDirDossier & "\" & wRepFilplat & "\" & fileNoExt & ".v130"" " & valfilCmd & "-s -a " & wFldName & " " & fileNoExt & " > " & wDirDossier & "\" & wRepFilplat & "\_valfiltest.tra" & CrLf

        ' The test run gets the long timeout; the timeout is set back to default right after.
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        resStatus = _adxAdmSolution.AdxSadfsqCli.runCmd(vaction, resCmdCode, resCmdStr)

        longResCmd = resCmdStr.Length
        ' Output goes to the trace file, so any console text left after trimming is treated as an
        ' error.
        If resStatus <> AdxServeur.CST_RESPONSE_OK OrElse resCmdStr.Trim <> "" Then
            Tra.error("Error while performing valfil test on " & fileNoExt & " : " & resStatus & ". (LibAdmAdonix.CheckValfilNT)" & vbCrLf & resCmdStr)
            Return "ERR_VALFIL_TEST"
        End If

        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        resStatus = CheckValFilTrace(wDirDossier & "\" & wRepFilplat & "\_valfiltest.tra")
        If resStatus.StartsWith("ERR_") Then
            Tra.error("Error while checking valfil test on " & fileNoExt & " : " & resStatus & ". (LibAdmAdonix.CheckValfilNT)")
            Return "ERR_VALFIL_TEST"
        End If

        ' After a good test run, .srf and .fde must exist in FIL and .dat must not.
        resStatus = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "\FIL\" & fileNoExt & ".srf")
        If resStatus <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil test on " & fileNoExt & " : " & resStatus & ". (LibAdmAdonix.CheckValfilNT)")
            Return "ERR_VALFIL_TEST"
        End If

        resStatus = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "\FIL\" & fileNoExt & ".fde")
        If resStatus <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil test on " & fileNoExt & " : " & resStatus & ". (LibAdmAdonix.CheckValfilNT)")
            Return "ERR_VALFIL_TEST"
        End If

        resStatus = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "\FIL\" & fileNoExt & ".dat")
        If resStatus = AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil test on " & fileNoExt & ". (LibAdmAdonix.CheckValfilNT)")
            Return "ERR_VALFIL_TEST"
        End If

        vaction = "call """ & _AdxDir & "\bin\env.bat""" & CrLf
        vaction = vaction & "cd """ & wDirDossier & "\FIL""" & CrLf
        ' The -d run overwrites the same trace file, so the following check sees only this run's
        ' output.
        vaction = vaction & "VALFIL -d " & wFldName & " " & fileNoExt & " > " & wDirDossier & "\" & wRepFilplat & "\_valfiltest.tra" & CrLf
        resStatus = _adxAdmSolution.AdxSadfsqCli.runCmd(vaction, resCmdCode, resCmdStr)

        longResCmd = resCmdStr.Length
        ' Unlike the test run, the output here is not trimmed, so even whitespace-only output
        ' fails.
        If resStatus <> AdxServeur.CST_RESPONSE_OK OrElse resCmdStr <> "" Then
            Tra.error("Error while performing valfil -d test on " & fileNoExt & " : " & resStatus & ". (LibAdmAdonix.CheckValfilNT)" & vbCrLf & resCmdStr)
            Return "ERR_VALFIL_TEST"
        End If

        'Check trace file
        resStatus = CheckValFilTrace(wDirDossier & "\" & wRepFilplat & "\_valfiltest.tra")
        If resStatus.StartsWith("ERR_") Then
            Tra.error("Error while checking valfil test on " & fileNoExt & " : " & resStatus & ". (LibAdmAdonix.CheckValfilNT)")
            Return "ERR_VALFIL_TEST"
        End If

        'R______0.SRF apres valfil -d ne doit plus exister
        resStatus = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "\FIL\" & fileNoExt & ".srf")
        ' After valfil -d, .srf and .fde must both be gone from FIL.
        If resStatus = AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil -d test on ACONSULT. (LibAdmAdonix.CheckValfilNT)")
            Return "ERR_VALFIL_TEST"
        End If

        'R______0.FDE apres valfil -d ne doit plus exister
        resStatus = _adxAdmSolution.AdxSadfsqCli.isFileExist(wDirDossier & "\FIL\" & fileNoExt & ".fde")
        If resStatus = AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil -d test on ACONSULT. (LibAdmAdonix.CheckValfilNT)")
            Return "ERR_VALFIL_TEST"
        End If

        Return "OK"

    End Function

    ''' <summary>
    ''' Gets the remote file's size first; a size of zero returns "OK" without downloading.
    ''' Otherwise it downloads the file, decodes it with StreamReader's default detection, and logs
    ''' the text as info. Callers only test for the "ERR_" prefix, so "ERR_VALFIL" and
    ''' "ERR_VALFIL_TEST" both count as failure.
    ''' </summary>
    Private Function CheckValFilTrace(ByVal pstrFile As String) As String
        ' Removes any local valfil.tra in the temp directory; the rest of this method works only
        ' on the remote file.
        Dim tempDirValFil As String = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP + "valfil.tra"
        If File.Exists(tempDirValFil) Then
            File.Delete(tempDirValFil)
        End If

        Dim wresp As String
        Dim SrcSize As Integer

        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        SrcSize = 0
        ' getFileSize fills SrcSize by reference. Any response other than OK, such as a missing
        ' trace, is a failure.
        wresp = _adxAdmSolution.AdxSadfsqCli.getFileSize(pstrFile, SrcSize)
        If wresp <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while checking valfil result file " & pstrFile & " : " & wresp & ". (LibAdmAdonix.CheckValFilTrace)")
            Return "ERR_VALFIL_TEST"
        End If

        'Check trace file
        If SrcSize > 0 Then
            Dim resvalfileBytes As Byte()
            wresp = _adxAdmSolution.AdxSadfsqCli.getFile(pstrFile, resvalfileBytes)
            If wresp <> AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Error while checking valfil result file " & pstrFile & " : " & wresp & ". (LibAdmAdonix.CheckValFilTrace)")
                Return "ERR_VALFIL_TEST"
            End If
            Dim resValFil As StringBuilder
            Dim sr As StreamReader = New StreamReader(New MemoryStream(resvalfileBytes))
            resValFil = New StringBuilder()
            resValFil.Append(sr.ReadToEnd())
            sr.Close()
            ' Any decoded text at all is treated as a valfil error.
            If resValFil.Length > 0 Then
                Tra.info(resValFil.ToString)
                Return "ERR_VALFIL"
            End If
        End If

        Return "OK"

    End Function

#End Region

End Class
