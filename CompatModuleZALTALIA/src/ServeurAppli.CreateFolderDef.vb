' Builds the definition rows of an imported folder, loads them into the database of the main
' folder, and then runs cleanup and initialization steps on the application server. All file
' transfers and commands go through _adxAdmSolution.AdxSadfsqCli, and files are staged in a local
' temp Components directory. The SQL script is generated here only when _FldImport equals _DosDOS
' and the runtime version matches the listed prefixes. Other versions in that case delegate to
' CreateFolderDefInParamIni, and every path then meets at initConsole. The result is a status
' string: "OK", WNG_CANT_CREATE_FOLDER_DEF when a later step only warned, or an ERR_ or ERROR_
' code when the method stopped early.
Imports System.Xml
Imports System.IO
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces

Partial Public Class ServeurAppli

#Region "  CreateFolderDef"
    ''' <summary>
    ''' Etape records the current stage code so that the outer Catch can report where an unexpected
    ''' exception came from. Each failure with a known cause instead logs and returns its own status
    ''' string at once.
    ''' </summary>
    Private Function CreateFolderDef() As String
        Dim Etape As String
        Dim EndOfLine As String

        Dim CommandTmp As String

        Dim IndexAdxFentity As Integer
        Dim FNames As String
        Dim FldPathname As String
        Dim FldNbRec As String

        Dim ReadLine As String
        Dim BlkName As String

        ' Each row has five columns: the block code (ADS, ADA or ADE), the field name, the second
        ' tab field of the .srf line (later read as a numeric type code), the repetition index,
        ' and a marker. The sequence pass only uses rows whose marker is empty.
        Dim FichiersAData(,) As String
        Dim FichierParam As StreamReader
        Dim CreationTraFile As StreamWriter

        Dim iBlocks As Integer
        Dim iLength As Integer
        Dim ib As Integer
        Dim ibAttr As Integer
        Dim NbKeys As Integer

        Dim CAP As Integer
        Dim K As Integer
        Dim FndStr As String

        Dim sTableName As String

        ' variables pour la creation du dictionnaire
        Dim DisplayFolder As Boolean
        Dim Fld_Type As Integer
        ' Holds what GetFieldType returns. It is compared with an empty string to drop a field,
        ' and otherwise converted with CInt, so it must be empty or numeric.
        Dim Fld_Sql_Type As Object
        Dim FieldOptional As String
        Dim Fld_Tra_Type As String
        ' Holds two-element arrays (column name with its suffix, SQL literal) for the block being
        ' parsed. Columns and values are written from this one collection, which keeps the
        ' insert's column list and value list in the same order.
        Dim FieldDesc As Collection
        Dim T_FieldDesc() As String
        Dim Str_FieldDefVal As String
        Dim LineToWrite As String

        Dim CommandOutput As String
        ' Every runCmd check below treats any non-empty error output as a failure, even when the
        ' returned code is OK.
        Dim CommandErrorOutput As String

        ' Gestion des bases SQL Server
        Dim sqlserver As String
        Dim osql As String

        Dim CodeLang As String
        Dim AdonixRelease As String
        Dim err As String

        'var pour l'initialisation de console
        Dim bWarningLors As Boolean
        ' Both flags only lower the final status to WNG_CANT_CREATE_FOLDER_DEF. The remaining
        ' steps still run after either flag is set.
        Dim bErrorLors As Boolean

        ' Local staging directory for PARAM.ini and the generated script. For example, server S1,
        ' folder F1 and type T give <temp>/Components/S1_F1_APPLICATION_T/Scripts on a "/"
        ' platform.
        Dim BkFolderPath As String = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"
        ' Named after the lower-cased import folder: "DEMO" gives _adxsqldemo.sql for the script
        ' and _adxsqldemo.tra for the trace written on the server.
        Dim Bk_Param_sql As String = "_adxsql" & LCase(_FldImport) & ".sql"
        Dim Bk_TraFile As String = "_adxsql" & LCase(_FldImport) & ".tra"
        Dim SepDir As String

        ' SepDir follows the platform and builds the remote paths for file transfers.
        If _adxAdmSolution.AdxSadfsqCli.PlateForm = Configuration.ConfigCST.CST_UNIX Then
            SepDir = "/"
        Else
            SepDir = "\"
        End If

        ' Rows run from 0 to 512, so at most 513 repetitions can be stored across the three .srf
        ' files. A larger total makes the index go out of range, and the outer Catch then reports
        ' stage (E02).
        ReDim FichiersAData(512, 4)

        DisplayFolder = True
        bWarningLors = False
        bErrorLors = False

        ' CodeLang stays empty unless FOLDERS.xml or test mode sets it. It is passed as the
        ' language when the remote client connects near the end.
        CodeLang = ""
        K = 0

        Try
            Etape = "(E01)"
            'récupération du saut de ligne pour le platform de déploiement
            Select Case UCase(_FldPlatform)
                Case "UNIX"
                    EndOfLine = ControlChars.Lf
                Case "WIN32", "WIN64"
                    EndOfLine = CrLf
                Case Else
            End Select

            'Langue code par defaut
            If _ModeTest Then
                ' Test mode skips reading FOLDERS.xml and forces the language code.
                CodeLang = "FRA"
            Else
                Dim xmlDocFolder As XmlDocument
                Dim NodeFolder As XmlNode

                Try
                    Dim xmlStr As String = ""
                    'read file
                    err = _adxAdmSolution.AdxSadfsqCli.readFile(_FldDir + SepDir + "FOLDERS.xml", xmlStr)
                    If err <> AdxServeur.CST_RESPONSE_OK Then
                        Tra.error("Error while retrieving file FOLDERS.xml : " & err & ". (LibAdmAdonix.CreateFolderDef)")
                        CreateFolderDef = "ERR_CANT_CREATE_FOLDER_DEF"
                        Exit Function
                    End If

                    xmlDocFolder = New XmlDocument
                    xmlDocFolder.LoadXml(xmlStr)
                    ' Selects LANGS for the folder whose ID is _FldNameMain and keeps the first
                    ' entry of its semicolon list: "FRA;ENG" gives "FRA". If the node is missing,
                    ' NodeFolder is Nothing and InnerText throws, which lands in the Catch below
                    ' with the same status.
                    NodeFolder = xmlDocFolder.SelectSingleNode("/INFOFOLDERS/ACTUAL/FOLDER[@ID='" & _FldNameMain & "']/LANGS")
                    CodeLang = NodeFolder.InnerText.Split(";"c)(0)
                Catch ex As Exception
                    Tra.error("Error while retrieving file FOLDERS.xml : " & ex.Message & ". (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "ERR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End Try
            End If

            'On va chercher le fichier PARAM.INI sur le client ou le serveur 
            'suivant l'option 
            If _FldImport = _DosDOS Then

                ' Select Case True runs the first Case whose expression is True. Runtime versions
                ' starting with V14, 14, V15, 15 or V5 continue here. Every other version jumps to
                ' createV600.
                Select Case True
                    Case _adxSolution.ComponentRuntimeMain.Version.StartsWith("V14"), _adxSolution.ComponentRuntimeMain.Version.StartsWith("14"), _
                        _adxSolution.ComponentRuntimeMain.Version.StartsWith("V15"), _adxSolution.ComponentRuntimeMain.Version.StartsWith("15"), _
                        _adxSolution.ComponentRuntimeMain.Version.StartsWith("V5")
                        'OK
                    Case Else
                        GoTo createV600
                End Select

                ' PARAM.ini comes from the import folder into the staging directory. The three
                ' .srf files come from the FIL directory of the main folder into the temp root,
                ' and the parsing loop below reads them from there.
                err = _adxAdmSolution.AdxSadfsqCli.getFile(_FldDir & SepDir & _FldImport & SepDir & "PARAM.ini", _
                                                                                             BkFolderPath & Config.PLATFORMSEP & "" & "PARAM.ini")
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while retrieving file PARAM.ini : " & err & ". (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "ERR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If
                ' From here on, transfer failures return ERROR_CANT_CREATE_FOLDER_DEF rather than
                ' ERR_CANT_CREATE_FOLDER_DEF, so a caller that matches statuses sees both
                ' spellings.
                err = _adxAdmSolution.AdxSadfsqCli.getFile(_FldDirMain & SepDir & "FIL" & SepDir & "ADOSSIER.srf", _
                                                                                             RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP & "" & "ADOSSIER.srf")
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while retrieving file ADOSSIER.srf from main folder : " & err & ". (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "ERROR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If

                err = _adxAdmSolution.AdxSadfsqCli.getFile(_FldDirMain & SepDir & "FIL" & SepDir & "ADOSACT.srf", _
                                                                                             RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP & "" & "ADOSACT.srf")
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while retrieving file ADOSACT.srf from main folder : " & err & ". (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "ERROR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If

                err = _adxAdmSolution.AdxSadfsqCli.getFile(_FldDirMain & SepDir & "FIL" & SepDir & "ADOSDIM.srf", _
                                                                                             RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP & "" & "ADOSDIM.srf")
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while retrieving file ADOSDIM.srf from main folder : " & err & ". (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "ERROR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If

                ' lecture sur le serveur des _FIL et _FAC
                Etape = "(E02)"
                ' generation tableau des fichiers
                For IndexAdxFentity = 1 To 3
                    ' Each pass pairs one .srf file with the three-letter code that also ends a
                    ' block header in PARAM.ini. The sequence pass finds rows by that code.
                    Select Case IndexAdxFentity
                        Case 1
                            BlkName = "ADOSSIER"
                            FNames = "ADS"
                        Case 2
                            BlkName = "ADOSACT"
                            FNames = "ADA"
                        Case 3
                            BlkName = "ADOSDIM"
                            FNames = "ADE"
                    End Select
                    ' The reader is reassigned on each pass, and the Finally closes whichever
                    ' reader is current if parsing throws.
                    FichierParam = New StreamReader(RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP & "" & BlkName & ".srf", System.Text.Encoding.UTF8)
                    ' Recup bloc fichiers pour remplir Array
                    ReadLine = FichierParam.ReadLine
                    ' Together with the read above, five header lines are consumed. Only the fifth
                    ' is used, as the number of key lines that follow.
                    ReadLine = FichierParam.ReadLine
                    ReadLine = FichierParam.ReadLine
                    ReadLine = FichierParam.ReadLine
                    ReadLine = FichierParam.ReadLine
                    Try
                        ' A fifth line that is not numeric closes the reader and returns a warning
                        ' status instead of an error.
                        NbKeys = CInt(ReadLine)
                    Catch ex As Exception
                        FichierParam.Close()
                        Tra.warning("Incorrect file structure : " & BlkName & ".srf. (LibAdmAdonix.CreateFolderDef)")
                        CreateFolderDef = "WNG_CANT_CREATE_FOLDER_DEF"
                        Exit Function
                    End Try

                    ' Each key line needs at least four tabs. For "ABC<tab>1<tab>x<tab>3<tab>..."
                    ' the tabs are at 4, 6, 8 and 10, which gives FndStr "ABC", FldPathname "1"
                    ' and FldNbRec "3". The third field is skipped. With fewer tabs a length
                    ' becomes negative and Left or Mid throws.
                    For ib = 0 To NbKeys - 1
                        ReadLine = FichierParam.ReadLine
                        iBlocks = InStr(ReadLine, vbTab)
                        iLength = InStr(iBlocks + 1, ReadLine, vbTab)
                        ibAttr = InStr(iLength + 1, ReadLine, vbTab)
                        CAP = InStr(ibAttr + 1, ReadLine, vbTab)
                        FndStr = Left(ReadLine, iBlocks - 1)
                        FldPathname = Mid(ReadLine, iBlocks + 1, iLength - iBlocks - 1)
                        FldNbRec = Mid(ReadLine, ibAttr + 1, CAP - ibAttr - 1)
                        ' ibAttr is reused here as a loop counter after serving as a tab position.
                        ' A count of "3" adds three rows with indexes 0, 1 and 2, and K ends one
                        ' past the last filled row.
                        For ibAttr = 0 To CInt(FldNbRec) - 1
                            ' on remplit les fichiers sans des repetitions 
                            FichiersAData(K, 0) = FNames
                            FichiersAData(K, 1) = FndStr
                            FichiersAData(K, 2) = FldPathname
                            FichiersAData(K, 3) = CStr(ibAttr)
                            FichiersAData(K, 4) = ""
                            K = K + 1
                        Next
                    Next
                    FichierParam.Close()
                Next
                ' Remplissage terminé
                ' Fermeture Fichier param session client
                If FichierParam IsNot Nothing Then
                    ' The reader was already closed in the loop; this Close only guards the case
                    ' where it is still open.
                    FichierParam.Close()
                End If
                Etape = "(E03)"
                AdonixRelease = "V130"

                'Recuperation Version PARAM.INI
                Dim enc_y As System.Text.Encoding = System.Text.Encoding.Default
                Dim monStreamReaderx As StreamReader
                ' PARAM.ini is read four ways. If the UTF-8 read with byte-order detection equals
                ' the default-encoding read, or the UTF-8 text round-tripped through UTF-8 bytes
                ' and the default decoder equals it, the file is read as UTF-8. A pure ASCII file
                ' gives identical texts and therefore takes UTF-8. An exception only logs and
                ' keeps the default encoding.
                Try
                    Dim paramFile As String = BkFolderPath & Config.PLATFORMSEP & "PARAM.ini"
                    Dim test As String
                    monStreamReaderx = New StreamReader(paramFile, System.Text.Encoding.Default, True)
                    test = monStreamReaderx.ReadToEnd()
                    monStreamReaderx.Close()

                    monStreamReaderx = New StreamReader(paramFile, System.Text.Encoding.UTF8, True)
                    Dim testb As String = monStreamReaderx.ReadToEnd()
                    monStreamReaderx.Close()

                    monStreamReaderx = New StreamReader(paramFile, System.Text.Encoding.UTF8, False)
                    Dim testc As String = monStreamReaderx.ReadToEnd()
                    monStreamReaderx.Close()

                    monStreamReaderx = New StreamReader(paramFile, enc_y, False)
                    Dim testd As String = monStreamReaderx.ReadToEnd()
                    monStreamReaderx.Close()

                    Dim testUTF8FromDefault As String = System.Text.Encoding.UTF8.GetString(enc_y.GetBytes(testc))
                    Dim testDefaultFromUTF8 As String = enc_y.GetString(System.Text.Encoding.UTF8.GetBytes(testc))

                    If testb = test Then
                        'already UTF8
                        AdonixRelease = "V140"
                        enc_y = System.Text.Encoding.UTF8
                    ElseIf testDefaultFromUTF8 = test Then
                        'already UTF8
                        AdonixRelease = "V140"
                        enc_y = System.Text.Encoding.UTF8
                    Else
                        'default encoding
                        enc_y = System.Text.Encoding.Default
                    End If
                Catch ex As Exception
                    Tra.error(ex)
                End Try


                ' Reassigning FichierParam lets the Finally close this reader on any exit from the
                ' generation below.
                FichierParam = New StreamReader(BkFolderPath & Config.PLATFORMSEP & "PARAM.ini", enc_y)
                ' creation du fichier de creation des dossiers

                If String.Compare(DbType, "ORACLE", True) = 0 Then
                    CreationTraFile = New StreamWriter(BkFolderPath & Config.PLATFORMSEP & Bk_Param_sql & ".tmp", False, System.Text.Encoding.UTF8)
                    CreationTraFile.Write("set define off" & EndOfLine)
                Else
                    CreationTraFile = New StreamWriter(BkFolderPath & Config.PLATFORMSEP & Bk_Param_sql, False, System.Text.Encoding.Unicode)
                End If
                ' The script first sets the SUPDOS parameter of the import folder to the main
                ' folder. It then deletes the existing rows of the import folder from the three
                ' tables, so running it again does not duplicate rows.
                CreationTraFile.Write("update " & _FldImport & ".ADOVAL set VALEUR_0='" & _MainFldName & "' where PARAM_0='SUPDOS';" & EndOfLine)
                CreationTraFile.Write(EndOfLine)
                CreationTraFile.Write("delete from " & _MainFldName & ".ADOSSIER where DOSSIER_0='" & _FldImport & "';" & EndOfLine)
                CreationTraFile.Write("delete from " & _MainFldName & ".ADOSACT where DOSSIER_0='" & _FldImport & "';" & EndOfLine)
                CreationTraFile.Write("delete from " & _MainFldName & ".ADOSDIM where DOSSIER_0='" & _FldImport & "';" & EndOfLine)
                CreationTraFile.Write(EndOfLine)

                ' GENERATION SCRIPTS SQL DBA
                ReadLine = FichierParam.ReadLine
                Etape = "(E04)"

                ' Comparing a string with Nothing in VB treats Nothing as an empty string, so
                ' parsing stops at an empty line as well as at end of file.
                While ReadLine <> Nothing
                    ' The last three characters of the header select the table. A header ending in
                    ' ADS fills ADOSSIER, ADA fills ADOSACT and ADE fills ADOSDIM.
                    BlkName = Right(ReadLine, 3)
                    ' tbString is a scratch pair reused for every field. Kept entries are copied
                    ' into a fresh array because the collection stores array references.
                    Dim tbString(1) As String
                    FieldDesc = New Collection
                    Select Case BlkName
                        Case "ADS"
                            sTableName = "ADOSSIER"
                        Case "ADA"
                            sTableName = "ADOSACT"
                        Case "ADE"
                            sTableName = "ADOSDIM"
                    End Select

                    ' Each field group is a name line, a type line and a default-value line. The
                    ' next name line equal to "#" ends the block.
                    FieldOptional = FichierParam.ReadLine

                    While FieldOptional <> "#"

                        Fld_Tra_Type = FichierParam.ReadLine
                        ' Val reads the leading number and one is subtracted to form the column
                        ' suffix: "1" gives DOSSIER_0, "3" gives suffix 2, and a non-numeric line
                        ' gives -1.
                        Fld_Type = CInt(Val(Fld_Tra_Type) - 1)
                        Str_FieldDefVal = FichierParam.ReadLine

                        DisplayFolder = True
                        ' on cree les elements du dictionnaire
                        tbString(0) = FieldOptional & "_" & Fld_Type
                        Fld_Sql_Type = GetFieldType(FichiersAData, K, BlkName, FieldOptional, CStr(Fld_Type))
                        ' The named columns below get values built from the class fields, whatever
                        ' default the file gives. All other columns depend on the code returned by
                        ' GetFieldType.
                        Select Case FieldOptional
                            Case "TRCFIL"
                                tbString(1) = "' '"
                            Case "VOLUME"
                                tbString(1) = "'A'"
                            Case "DOSSIER"
                                ' Text values are wrapped in single quotes. An empty text is
                                ' written as a single space ("' '") rather than an empty string.
                                tbString(1) = "'" & _FldImport & "'"
                            Case "DOSREF"
                                tbString(1) = "'" & _DosRef & "'"
                            Case "DOSCOP"
                                tbString(1) = "'" & _DosCop & "'"
                            Case "TYPDBA"
                                ' TYPDBA is written as a number: 1 for Oracle and 2 for SQL
                                ' Server.
                                If UCase(_DbType) = "ORACLE" Then
                                    tbString(1) = "1"
                                ElseIf UCase(_DbType) = "SQLSERVER" Then
                                    tbString(1) = "2"
                                End If
                            Case "CODORA"
                                If UCase(_DbType) = "ORACLE" Then
                                    tbString(1) = "'" & _FldImport & "'"
                                Else
                                    tbString(1) = "' '"
                                End If
                            Case "DOSHIS"
                                If Not _DosHis Is Nothing AndAlso _DosHis <> "" Then
                                    tbString(1) = "'" & _DosHis & "'"
                                Else
                                    tbString(1) = "' '"
                                End If
                            Case "SIZDAT"
                                If UCase(_DbType) = "ORACLE" Then
                                    ' On Oracle the size values are inserted unquoted, so
                                    ' _ImpOraSizDat and _ImpOraSizIdx must hold numeric text.
                                    ' Other databases get 0.
                                    tbString(1) = _ImpOraSizDat
                                Else
                                    tbString(1) = "0"
                                End If
                            Case "SIZIDX"
                                If UCase(_DbType) = "ORACLE" Then
                                    tbString(1) = _ImpOraSizIdx
                                Else
                                    tbString(1) = "0"
                                End If
                            Case Else
                                ' An empty type code with a name not listed above drops the field:
                                ' DisplayFolder stays False and nothing is added for it.
                                If Fld_Sql_Type = "" Then
                                    DisplayFolder = False
                                Else
                                    ' Codes 1 to 3 insert the default unquoted, code 8 builds a
                                    ' date expression, and every other code quotes the default. In
                                    ' quoted values single quotes are doubled, so l'an becomes
                                    ' 'l''an', and an empty default becomes a single space.
                                    Select Case CInt(Fld_Sql_Type)
                                        Case 1, 2, 3
                                            tbString(1) = Str_FieldDefVal
                                        Case 8 'date
                                            Dim moisStr As String
                                            Dim jourStr As String
                                            Dim int As Integer
                                            ' Month and day are zero-padded to two digits, so
                                            ' month 3 and day 7 give "03" and "07". A blank
                                            ' default then becomes the current year followed by
                                            ' these two.
                                            int = DateAndTime.Month(Today)
                                            moisStr = int.ToString()
                                            If moisStr.Length < 2 Then
                                                moisStr = "0" & moisStr
                                            End If
                                            int = DateAndTime.Day(Today)
                                            jourStr = int.ToString()
                                            If jourStr.Length < 2 Then
                                                jourStr = "0" & jourStr
                                            End If

                                            ' A default that is not blank is used unchanged and
                                            ' must already be in YYYYMMDD form. Oracle parses it
                                            ' with TO_DATE and SQL Server with convert style 112,
                                            ' which is the same yyyymmdd layout.
                                            Select Case UCase(_DbType)
                                                Case "ORACLE"
                                                    If LTrim(Str_FieldDefVal).Length = 0 Then
                                                        int = DateAndTime.Year(Today)
                                                        Str_FieldDefVal = int.ToString & moisStr & jourStr
                                                    End If
                                                    tbString(1) = "TO_DATE('" & Str_FieldDefVal & "','YYYYMMDD')"
                                                Case "SQLSERVER"
                                                    If LTrim(Str_FieldDefVal).Length = 0 Then
                                                        int = DateAndTime.Year(Today)
                                                        Str_FieldDefVal = int.ToString & moisStr & jourStr
                                                    End If
                                                    tbString(1) = "convert(datetime,'" & Str_FieldDefVal & "',112)"
                                            End Select
                                        Case Else
                                            If Str_FieldDefVal = "" Then
                                                tbString(1) = "' '"
                                            Else
                                                Str_FieldDefVal = Str_FieldDefVal.Replace("'", "''")
                                                tbString(1) = "'" & Str_FieldDefVal & "'"
                                            End If
                                    End Select
                                End If
                        End Select
                        If DisplayFolder Then
                            ' A new array per entry keeps each stored pair independent. Adding
                            ' tbString itself would leave every entry pointing at the last field's
                            ' values.
                            Dim tbKey(1) As String
                            tbKey(0) = tbString(0)
                            tbKey(1) = tbString(1)
                            FieldDesc.Add(tbKey)
                        End If

                        FieldOptional = FichierParam.ReadLine
                    End While

                    Etape = "(E05)"
                    ' traitement des SEQUENCES
                    For IndexAdxFentity = 0 To K
                        If FichiersAData(IndexAdxFentity, 0) = BlkName Then
                            If FichiersAData(IndexAdxFentity, 4) = "" Then
                                tbString(0) = FichiersAData(IndexAdxFentity, 1) & "_" & FichiersAData(IndexAdxFentity, 3)

                                'GESTION SPECIFIQUE SEQUENCE FORCEE

                                If tbString(0) = "CODDBA_0" Then
                                    tbString(1) = "2"
                                ElseIf tbString(0) = "ADILNG_0" Then
                                    tbString(1) = "3"
                                ElseIf tbString(0) = "DOSHIS_0" Then
                                    If Not _DosHis Is Nothing AndAlso _DosHis <> "" Then
                                        tbString(1) = "'" & _DosHis & "'"
                                    Else
                                        tbString(1) = "' '"
                                    End If
                                Else
                                    ' Column 2 must be numeric text here. Otherwise CInt throws
                                    ' and the outer Catch reports stage (E05).
                                    Select Case CInt(FichiersAData(IndexAdxFentity, 2))
                                        Case 1, 2, 3
                                            tbString(1) = "0"
                                        Case 8
                                            Dim moisStr As String
                                            Dim jourStr As String
                                            Dim int As Integer
                                            int = DateAndTime.Month(Today)
                                            moisStr = int.ToString()
                                            If moisStr.Length < 2 Then
                                                moisStr = "0" & moisStr
                                            End If
                                            int = DateAndTime.Day(Today)
                                            jourStr = int.ToString()
                                            If jourStr.Length < 2 Then
                                                jourStr = "0" & jourStr
                                            End If
                                            Select Case UCase(_DbType)
                                                Case "ORACLE"
                                                    int = DateAndTime.Year(Today)
                                                    Str_FieldDefVal = int.ToString() & moisStr & jourStr
                                                    tbString(1) = "TO_DATE('" & Str_FieldDefVal & "','YYYYMMDD')"
                                                Case "SQLSERVER"
                                                    int = DateAndTime.Year(Today)
                                                    Str_FieldDefVal = int.ToString() & moisStr & jourStr
                                                    tbString(1) = "convert(datetime,'" & Str_FieldDefVal & "',112)"
                                            End Select
                                        Case Else
                                            tbString(1) = "' '"
                                    End Select
                                End If

                                Dim tbKey(1) As String
                                tbKey(0) = tbString(0)
                                tbKey(1) = tbString(1)
                                FieldDesc.Add(tbKey)
                            End If
                        End If
                    Next

                    ' Each block becomes one insert. The column list and the value list are
                    ' written from the same FieldDesc order, so each value stays lined up with its
                    ' column.
                    CreationTraFile.Write("insert into " & _MainFldName & "." & sTableName & " (")
                    ib = 0
                    LineToWrite = ""
                    For Each T_FieldDesc In FieldDesc
                        'limit to 500 char / line
                        If LineToWrite.Length + T_FieldDesc(0).Length >= 500 Then
                            CreationTraFile.Write(LineToWrite & EndOfLine)
                            LineToWrite = ""
                        End If
                        LineToWrite &= T_FieldDesc(0)
                        ib += 1
                        ' ib counts the items written so far. ", " follows every item except the
                        ' last, so neither list ends with a dangling separator.
                        If ib <> FieldDesc.Count Then
                            LineToWrite = LineToWrite & ", "
                        End If
                    Next
                    CreationTraFile.Write(LineToWrite & EndOfLine)
                    CreationTraFile.Write(")")
                    CreationTraFile.Write(EndOfLine)
                    CreationTraFile.Write(" values (")
                    ib = 0
                    LineToWrite = ""
                    For Each T_FieldDesc In FieldDesc
                        'limit to 500 char / line
                        If LineToWrite.Length + T_FieldDesc(1).Length >= 500 Then
                            CreationTraFile.Write(LineToWrite & EndOfLine)
                            LineToWrite = ""
                        End If
                        LineToWrite &= T_FieldDesc(1)
                        ib += 1
                        If ib < FieldDesc.Count Then
                            LineToWrite = LineToWrite & ", "
                        End If
                    Next
                    CreationTraFile.Write(LineToWrite & EndOfLine)
                    CreationTraFile.Write(");")
                    CreationTraFile.Write(EndOfLine)
                    ' Reads the next block header, or the terminating line, for the outer While.
                    ReadLine = FichierParam.ReadLine
                End While
                If FichierParam IsNot Nothing Then
                    FichierParam.Close()
                End If

                ' The script ends with exit, so sqlplus stops when it is done.
                If UCase(_DbType) = "ORACLE" Then
                    'Ajout dans le script
                    CreationTraFile.Write(EndOfLine)
                    CreationTraFile.Write("exit" & EndOfLine)
                End If

                ' The writer must be closed before the Oracle copy below, so that the .tmp file on
                ' disk is complete.
                CreationTraFile.Close()

                ' On MODIFIE ICI le fichier 
                ' Conversion traitement
                If UCase(_DbType) = "ORACLE" Then
                    ' Copies the .tmp file to the final name without its first three bytes. These
                    ' are the UTF-8 byte-order mark that StreamWriter writes for Encoding.UTF8.
                    ' PeekChar returns -1 at end of stream, which ends the byte-by-byte copy.
                    Dim oraFichierInCnv As FileStream = New FileStream(BkFolderPath & Config.PLATFORMSEP & Bk_Param_sql & ".tmp", FileMode.Open, FileAccess.Read)
                    Dim oraFichierOutCnv As FileStream = New FileStream(BkFolderPath & Config.PLATFORMSEP & Bk_Param_sql, FileMode.Create)
                    Dim oraBinReaderIn As BinaryReader = New BinaryReader(oraFichierInCnv)
                    Dim oraBinWriterOu As BinaryWriter = New BinaryWriter(oraFichierOutCnv)
                    oraBinReaderIn.ReadBytes(3)
                    While oraBinReaderIn.PeekChar() <> -1
                        oraBinWriterOu.Write(oraBinReaderIn.ReadByte())
                    End While
                    oraBinWriterOu.Flush()
                    oraFichierOutCnv.Flush()
                    oraBinWriterOu.Close()
                    oraBinReaderIn.Close()
                    oraFichierInCnv.Close()
                    oraFichierOutCnv.Close()
                End If

                Tra.info("Creation of file " & Bk_Param_sql & " done. (LibAdmAdonix.CreateFolderDef)")

                'Envoi du script dans $ADXDIR
                Etape = "(E06)"

                ' The script is sent to <_FldDir>/<_FldImport>/<_FldImpData>/. The commands below
                ' run it from that path and write the trace file next to it.
                err = _adxAdmSolution.AdxSadfsqCli.copyFile(BkFolderPath & Config.PLATFORMSEP & Bk_Param_sql, _
                                                           _FldDir & SepDir & _FldImport & SepDir & _FldImpData & SepDir & Bk_Param_sql)
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error when sending file " & Bk_Param_sql & " on application server : " & err & ". (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "ERROR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If

                Tra.info("File " & Bk_Param_sql & " sent on application server with success. (LibAdmAdonix.CreateFolderDef)")

                Etape = "(E10)"
                'lancement du script
                Dim fic_trace As String = Nothing

                If UCase(_adxAdmSolution.AdxSadfsqCli.PlateForm) = "UNIX" Then
                    fic_trace = _FldDir & "/" & _FldImport & "/" & _FldImpData & "/" & Bk_TraFile
                Else
                    fic_trace = _FldDir & "\" & _FldImport & "\" & _FldImpData & "\" & Bk_TraFile
                End If

                Select Case UCase(_DbType)
                    Case "ORACLE"
                        ' The environment is loaded first (.profile or env.bat). NLS_LANG is set
                        ' to AL32UTF8 to match the UTF-8 script. The connect line and the @script
                        ' line are echoed into sqlplus /nolog, and the output is redirected to the
                        ' trace file. The shell separates the two echoes with ";" and cmd with
                        ' "&".
                        If UCase(_adxAdmSolution.AdxSadfsqCli.PlateForm) = "UNIX" Then
                            CommandTmp = ". " & _AdxDir & "/.profile" & Chr(10)
                            CommandTmp = CommandTmp & "export NLS_LANG=AMERICAN_AMERICA.AL32UTF8" & Chr(10)
                            CommandTmp = CommandTmp & "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "; echo @" & _FldDir & "/" & _FldImport & "/" & _FldImpData & "/" & Bk_Param_sql & ") | ${ORACLE_HOME}/bin/sqlplus /nolog"
                            CommandTmp = CommandTmp & " > " & fic_trace
                        Else
                            CommandTmp = "Call """ & _AdxDir & "\bin\env.bat""" & vbCrLf
                            CommandTmp = CommandTmp & "set NLS_LANG=AMERICAN_AMERICA.AL32UTF8" & Chr(10)
                            CommandTmp = CommandTmp & "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "& echo @""" & _FldDir & "\" & _FldImport & "\" & _FldImpData & "\" & Bk_Param_sql & """) | %ORACLE_HOME%\bin\sqlplus /nolog"
                            CommandTmp = CommandTmp & " > """ & fic_trace & """"
                        End If
                    Case "SQLSERVER"
                        ' cela veut dire que c'est du SQL SERVER
                        sqlserver = _DbServer & "\" & _SqlInstance
                        osql = _DbHome & "\Binn\"

                        ' osql reads the password from OSQLPASSWORD. The default instance relies
                        ' on osql being on the PATH with no -S. A named instance calls osql under
                        ' _DbHome\Binn with -S server\instance; for example, _DbServer H1 and
                        ' _SqlInstance I1 give -S H1\I1.
                        If _SqlInstance = "MSSQLSERVER" Then
                            CommandTmp = "set OSQLPASSWORD=" & _SqlInternalPwd & vbCrLf & "osql -U sa -d " & _SqlBase & " -i " & _FldDir & "\" & _FldImport & "\" & _FldImpData & "\" & Bk_Param_sql
                        Else
                            CommandTmp = "set OSQLPASSWORD=" & _SqlInternalPwd & vbCrLf & """" & osql & "osql"" -U sa -S " & sqlserver & " -d " & _SqlBase & " -i """ & _FldDir & "\" & _FldImport & "\" & _FldImpData & "\" & Bk_Param_sql & """"
                        End If
                        CommandTmp = CommandTmp & " > """ & fic_trace & """"
                End Select

                err = _adxAdmSolution.AdxSadfsqCli.runCmd(CommandTmp, CommandOutput, CommandErrorOutput)
                ' A failure here or any error output stops the method with
                ' ERR_CANT_CREATE_FOLDER_DEF. The trace file on the server is left in place for
                ' inspection.
                If err <> AdxServeur.CST_RESPONSE_OK OrElse CommandErrorOutput <> "" Then
                    Tra.error("Error while executing " & Bk_Param_sql & " : " & err & ". Please check file " & _FldDir & SepDir & _FldImport & SepDir & _FldImpData & SepDir & Bk_TraFile & " on server. (LibAdmAdonix.CreateFolderDef)" & vbCrLf & CommandErrorOutput)
                    CreateFolderDef = "ERR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If

                Tra.info("Checking trace file " & fic_trace & " . (LibAdmAdonix.CreateFolderDef)")
                Dim filecontent As Byte() = Nothing
                ' Lines starting with ORA- or SP2- are logged and set bErrorLors without stopping,
                ' so SQL errors inside the script only lower the final status to a warning. If the
                ' trace cannot be fetched, only a warning is logged and no flag is set.
                err = _adxAdmSolution.AdxSadfsqCli.getFile(fic_trace, filecontent)
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.warning("Could not check file " & fic_trace & " on server. (LibAdmAdonix.CreateFolderDef)")
                    Tra.warning(err)
                Else
                    Dim sr As New StreamReader(New MemoryStream(filecontent))
                    Do While sr.Peek >= 0
                        Dim line As String = sr.ReadLine()
                        If line.StartsWith("ORA-") OrElse line.StartsWith("SP2-") Then
                            bErrorLors = True
                            Tra.warning("Found : " & line)
                        End If
                    Loop
                    sr.Close()
                End If

                Tra.info("Execution of " & Bk_Param_sql & " done. (LibAdmAdonix.CreateFolderDef)")
                ' Skips createV600 so that the script path and the delegated path both continue at
                ' initConsole.
                GoTo initConsole

' Reached only through the version Select above. CreateFolderDefInParamIni must return
' CST_RESPONSE_OK, otherwise the method stops with ERR_CANT_CREATE_FOLDER_DEF.
createV600:
                'Creation du fichier PARAM.TMP avec l'enregistrement ADOSDOS
                err = CreateFolderDefInParamIni()
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.error("Error while creating file PARAM.tmp : " & err & ". (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "ERR_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If

            End If

' All three paths meet here: the generated script, createV600, and an import folder other than
' _DosDOS.
initConsole:
            'recuperer le fichier de demarrage de console
            Dim scriptfichinit As String = ""
            If UCase(_adxAdmSolution.AdxSadfsqCli.PlateForm) = "UNIX" Then
                scriptfichinit = _FldDir & "/" & _FldImport & "/init_console.sh"
            Else
                scriptfichinit = _FldDir & "\" & _FldImport & "\init_console.cmd"
            End If

            Tra.info("Checking user script file " & scriptfichinit & " on server. (LibAdmAdonix.CreateFolderDef)")
            ' The init_console script of the import folder is optional and runs only when the
            ' server reports that it exists. Its failure only sets bErrorLors.
            If _adxAdmSolution.AdxSadfsqCli.isFileExist(scriptfichinit) = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("User script file " & scriptfichinit & " found on server, launching ... (LibAdmAdonix.CreateFolderDef)" & vbCrLf & CommandErrorOutput)
                err = _adxAdmSolution.AdxSadfsqCli.runCmd(scriptfichinit, CommandOutput, CommandErrorOutput)
                If err <> AdxServeur.CST_RESPONSE_OK OrElse CommandErrorOutput <> "" Then
                    bErrorLors = True
                    Tra.warning("Error launching user script file. - " & err & " (LibAdmAdonix.CreateFolderDef)" & vbCrLf & CommandErrorOutput)
                    Tra.warning(CommandErrorOutput)
                    Tra.warning(CommandOutput)
                End If
            End If


            ' _DbType must equal "ORACLE" exactly here, while the tests above use UCase. Any other
            ' spelling takes the Else branch.
            If _DbType = "ORACLE" Then
                Dim rmfile As String
                Dim rm2file As String
                Dim cmdfile As String = ""

                If UCase(_adxAdmSolution.AdxSadfsqCli.PlateForm) = "UNIX" Then
                    rmfile = _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/" & "drop_views1.sql"
                    rm2file = _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "/" & "drop_views2.sql"
                Else
                    rmfile = _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\" & "drop_views1.sql"
                    rm2file = _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp & "\" & "drop_views2.sql"
                End If

                ' The first script spools to rm2file one DROP VIEW and one DROP SEQUENCE SEQ_
                ' statement for each view owned by the import schema, then a closing exit. Running
                ' rm2file afterwards executes them. Turning head and feed off keeps column headers
                ' and row counts out of the spooled file.
                cmdfile = cmdfile & "set head off" & vbLf
                cmdfile = cmdfile & "set feed off" & vbLf
                cmdfile = cmdfile & "spool " & rm2file & vbLf
                cmdfile = cmdfile & "select 'DROP VIEW " & _FldImport & ".'||VIEW_NAME||';','DROP SEQUENCE " & _FldImport & ".SEQ_'||VIEW_NAME||';' from dba_views where owner = '" & _FldImport & "';" & vbLf
                cmdfile = cmdfile & "select 'exit' from dual;" & vbLf
                cmdfile = cmdfile & "spool off" & vbLf
                cmdfile = cmdfile & "exit" & vbLf

                ' The first script is written into the server's temp directory. Its result code is
                ' not checked, so a failed write only shows up when sqlplus runs.
                _adxAdmSolution.AdxSadfsqCli.putFile(rmfile, cmdfile)

                If UCase(_adxAdmSolution.AdxSadfsqCli.PlateForm) = "UNIX" Then

                    ' The spooling script must run before rm2file, because the second sqlplus call
                    ' executes the file the first call creates.
                    CommandTmp = ". " & _AdxDir & "/.profile" & vbLf
                    CommandTmp = CommandTmp & "export NLS_LANG=AMERICAN_AMERICA.AL32UTF8" & vbLf
                    CommandTmp = CommandTmp & "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "; echo @" & rmfile & ") | ${ORACLE_HOME}/bin/sqlplus /nolog" & vbLf
                    CommandTmp = CommandTmp & "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "; echo @" & rm2file & ") | ${ORACLE_HOME}/bin/sqlplus /nolog" & vbLf
                    CommandTmp = CommandTmp & "cd " & _FldDir & "/" & _FldImport & "/FIL" & vbLf
                    ' Builds clean_views.sh with one rm per .viw file, removing every file that
                    ' shares its base name, then runs and deletes it. The sed step turns
                    ' /p/FIL/A.viw into /p/FIL/A.*, which becomes rm -f /p/FIL/A.*.
                    CommandTmp = CommandTmp & "echo ""#!/bin/sh"" > clean_views.sh " & vbLf
                    CommandTmp = CommandTmp & "echo >> clean_views.sh " & vbLf
                    CommandTmp = CommandTmp & "for files in $( find $PWD -name '*.viw' ) ; do echo $files | sed 's/\.viw/.*/g' | awk '{print ""rm -f "" $0; }' >> clean_views.sh ; done" & vbLf
                    CommandTmp = CommandTmp & "/bin/sh clean_views.sh" & vbLf
                    CommandTmp = CommandTmp & "rm -f clean_views.sh" & vbLf

                Else
                    CommandTmp = "Call """ & _AdxDir & "\bin\env.bat""" & vbCrLf
                    CommandTmp = CommandTmp & "set NLS_LANG=AMERICAN_AMERICA.AL32UTF8" & vbCrLf
                    CommandTmp = CommandTmp & "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "& echo @""" & rmfile & """) | %ORACLE_HOME%\bin\sqlplus /nolog" & vbCrLf
                    CommandTmp = CommandTmp & "(echo connect system/" & AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")) & "& echo @""" & rm2file & """) | %ORACLE_HOME%\bin\sqlplus /nolog" & vbCrLf
                    ' The first two characters of _FldDir, for example "D:", go on their own line
                    ' so that cmd switches drive before cd. The for loop then deletes every file
                    ' whose base name matches a .viw file.
                    CommandTmp = CommandTmp & _FldDir.Substring(0, 2) & CrLf
                    CommandTmp = CommandTmp & "cd " & _FldDir & "\" & _FldImport & "\FIL" & vbCrLf
                    CommandTmp = CommandTmp & "for %%i in (*.viw) do del /q /f %%~ni.*" & vbCrLf
                    CommandTmp = CommandTmp & CrLf
                End If
                Tra.info("Launching database cleaning script file. (LibAdmAdonix.CreateFolderDef)")
                err = _adxAdmSolution.AdxSadfsqCli.runCmd(CommandTmp, CommandOutput, CommandErrorOutput)
                If err <> AdxServeur.CST_RESPONSE_OK OrElse CommandErrorOutput <> "" Then
                    bErrorLors = True
                    Tra.warning("Error launching database cleaning script file. - " & err & " (LibAdmAdonix.CreateFolderDef)" & vbCrLf & CommandErrorOutput)
                    Tra.warning(CommandErrorOutput)
                    Tra.warning(CommandOutput)
                End If

                ' The two SQL files stay on the server when Config.GDEBUG is set.
                If Not Config.GDEBUG Then
                    _adxAdmSolution.AdxSadfsqCli.delFile(rmfile)
                    _adxAdmSolution.AdxSadfsqCli.delFile(rm2file)
                End If
            Else
                CommandTmp = "Call """ & _AdxDir & "\bin\env.bat""" & vbCrLf
                CommandTmp = CommandTmp & _FldDir.Substring(0, 2) & CrLf
                CommandTmp = CommandTmp & "cd " & _FldDir & "\" & _FldImport & "\FIL" & vbCrLf
                ' For other databases each view is first passed by base name to valfil -d, and
                ' then its files are deleted. Errors from this command are only reported when
                ' Config.GDEBUG is set.
                CommandTmp = CommandTmp & "for %%i in (*.viw) do valfil.exe -d " & _FldImport & " %%~ni" & vbCrLf

                CommandTmp = CommandTmp & "for %%i in (*.viw) do del /q /f %%~ni.*" & vbCrLf
                CommandTmp = CommandTmp & CrLf

                Tra.info("Launching database cleaning script file. (LibAdmAdonix.CreateFolderDef)")

                err = _adxAdmSolution.AdxSadfsqCli.runCmd(CommandTmp, CommandOutput, CommandErrorOutput)
                If Config.GDEBUG Then
                    If err <> AdxServeur.CST_RESPONSE_OK OrElse CommandErrorOutput <> "" Then
                        bErrorLors = True
                        Tra.warning("Error launching database cleaning script file. - " & err & " (LibAdmAdonix.CreateFolderDef)" & vbCrLf & CommandErrorOutput)
                        Tra.warning(CommandErrorOutput)
                        Tra.warning(CommandOutput)
                    End If
                End If
            End If

            ' _SvgDel removes the whole import data directory, including the generated script and
            ' its trace file.
            If _SvgDel Then
                If UCase(_adxAdmSolution.AdxSadfsqCli.PlateForm) = "UNIX" Then
                    CommandTmp = ". " & _AdxDir & "/.profile" & Chr(10)
                    CommandTmp = CommandTmp & "rm -rf " & _FldDir & "/" & _FldImport & "/" & _FldImpData & Chr(10)
                Else
                    CommandTmp = "Call """ & _AdxDir & "\bin\env.bat""" & Chr(13) & Chr(10)
                    CommandTmp = CommandTmp & "rmdir /S /Q " & _FldDir & "\" & _FldImport & "\" & _FldImpData & CrLf
                End If
                Tra.info("Cleaning working files ...")
                err = _adxAdmSolution.AdxSadfsqCli.runCmd(CommandTmp, CommandOutput, CommandErrorOutput)
                If err <> AdxServeur.CST_RESPONSE_OK OrElse CommandErrorOutput <> "" Then
                    bErrorLors = True
                    Tra.warning("Error deleting working files. - " & err & " (LibAdmAdonix.CreateFolderDef)")
                    Tra.warning(CommandErrorOutput)
                    Tra.warning(CommandOutput)
                End If
            End If

            ' Remote initialization runs only when Histo and NoSuperv are both False. A failed
            ' connect returns the warning status at once and skips the final status check.
            If Not Histo AndAlso Not NoSuperv Then

                Tra.info(RessourceHelper.getText(cfg).getText("lblStepBoSupIni") & " (LibAdmAdonix.CreateFolderDef)")
                Dim adxServer As Serveur = ServeurProvider.getServeur(_adxSolution.ComponentApplication.ServerName, cfg) 'APP_SERVER
                ' The port comes from the runtime.adxd.adxport entry of the runtime settings, and
                ' the connection uses the main folder and the language read earlier.
                adxServer.setPort(_adxSolution.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport"))
                Dim adxClientOne As New AdxClient(_FldNameMain, _LornetroUser, _LornetroPasswd, CodeLang, adxServer, cfg)
                err = adxClientOne.connect()
                If err <> AdxServeur.CST_RESPONSE_OK Then
                    Tra.warning("Error Connecting for pgm processes (LibAdmAdonix.CreateFolderDef)")
                    Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                    Tra.warning(err & " (LibAdmAdonix.CreateFolderDef)")
                    CreateFolderDef = "WNG_CANT_CREATE_FOLDER_DEF"
                    Exit Function
                End If

                ' On demande au serveur utilisateur de creer le dossier
                ' Programme Adonix appele -> "valcstweb:crefolders"
                adxClientOne.setLongTimeout()

                ' Runtime versions starting with V14 or 140 take this branch. For the main folder
                ' GX, GENSQLMVT:MVTCONSULT is called first with the import folder and an empty
                ' second parameter.
                If _adxSolution.ComponentRuntimeMain.Version.StartsWith("V14") OrElse _adxSolution.ComponentRuntimeMain.Version.StartsWith("140") Then
                    If _FldNameMain = "GX" Then
                        Dim param As New ArrayList
                        param.Add(_FldImport)
                        param.Add("")
                        err = adxClientOne.sendCallRemote("GENSQLMVT:MVTCONSULT", param)
                        If UCase(err) <> AdxServeur.CST_RESPONSE_OK Then
                            bWarningLors = True
                            Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                            Tra.warning("Could not launch pgm inits GENSQLMVT:MVTCONSULT - (LibAdmAdonix.CreateFolderDef)")
                            Tra.info(err)
                        End If
                    End If
                    ' An answer starting with ERR_ means the runtime version could not be read, so
                    ' VALCSTWEB:CREFOLDERS is skipped and a warning is set.
                    Dim runtimeVersion As String = adxClientOne.getInfoFromRuntimeSetting("technoVersion")
                    If runtimeVersion.StartsWith("ERR_") Then
                        bWarningLors = True
                        Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                        Tra.warning("W - Could not launch pgm inits VALCSTWEB:CREFOLDERS - (LibAdmAdonix.CreateFolderDef)")
                        Tra.info(runtimeVersion)
                    ElseIf runtimeVersion.IndexOf("r.") > 0 Then
                        'if greater than 114.1.0-r.318
                        If Integer.Parse(runtimeVersion.Substring(0, 2)) > 14 OrElse Integer.Parse((runtimeVersion.Substring(runtimeVersion.IndexOf("r.") + 2)).Trim) > 318 Then
                            Dim param2 As New ArrayList
                            err = adxClientOne.sendCallRemote("VALCSTWEB:CREFOLDERS", param2)
                            If UCase(err) <> AdxServeur.CST_RESPONSE_OK Then
                                bWarningLors = True
                                Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                                Tra.warning("Could not launch pgm inits VALCSTWEB:CREFOLDERS - (LibAdmAdonix.CreateFolderDef)")
                                Tra.info(err)
                            End If
                        Else
                            bWarningLors = True
                            Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                            Tra.warning("Could not launch pgm inits VALCSTWEB:CREFOLDERS - runtime release is " & runtimeVersion & " (LibAdmAdonix.CreateFolderDef)")
                        End If
                    Else
                        bWarningLors = True
                        Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                        Tra.warning("Could not launch pgm inits VALCSTWEB:CREFOLDERS - runtime release is " & runtimeVersion & " (LibAdmAdonix.CreateFolderDef)")
                    End If
                Else
                    ' Other versions call AINSTCONS:INIT_CONSOLE with _DosDOS and two empty
                    ' strings. A good answer has exactly three values: index 1 is "1" on success,
                    ' and index 2 names the file to check on failure.
                    Dim param As New ArrayList
                    Dim resultvalues As New ArrayList
                    param.Add(_DosDOS)
                    param.Add("")
                    param.Add("")
                    err = adxClientOne.sendCallRemote("AINSTCONS:INIT_CONSOLE", param, resultvalues)
                    If UCase(err) <> AdxServeur.CST_RESPONSE_OK Then
                        bWarningLors = True
                        Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                        Tra.warning("Could not launch pgm inits AINSTCONS:INIT_CONSOLE - (LibAdmAdonix.CreateFolderDef)")
                        Tra.warning(err)
                    Else
                        If resultvalues Is Nothing OrElse resultvalues.Count <> 3 Then
                            bWarningLors = True
                            Tra.warning("pgm inits AINSTCONS:INIT_CONSOLE execution error - (LibAdmAdonix.CreateFolderDef)")
                            If Not resultvalues Is Nothing Then
                                Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                                For Each result As String In resultvalues
                                    Tra.warning(result)
                                Next
                            End If
                        Else
                            If resultvalues(1) <> "1" Then
                                bWarningLors = True
                                Tra.warning(RessourceHelper.getText(cfg).getText("errBoSupInit") & " (LibAdmAdonix.CreateFolderDef)")
                                Tra.warning("error during pgm inits AINSTCONS:INIT_CONSOLE - (LibAdmAdonix.CreateFolderDef)")
                                Tra.warning("please check file " & resultvalues(2))
                            End If
                        End If
                    End If
                End If

                ' The client is closed after whichever remote call ran. The success message
                ' appears only when none of these calls set a warning.
                adxClientOne.close()

                If bWarningLors = False Then
                    Tra.info(RessourceHelper.getText(cfg).getText("msgBoSupInitok") & " (LibAdmAdonix.CreateFolderDef)")
                End If
            End If

            ' Reaching this point means every step that stops the method succeeded. Any warning or
            ' error flag set along the way still lowers the result from "OK" to
            ' WNG_CANT_CREATE_FOLDER_DEF.
            If bWarningLors OrElse bErrorLors Then
                CreateFolderDef = "WNG_CANT_CREATE_FOLDER_DEF"
            Else
                CreateFolderDef = "OK"
            End If

        Catch EX_CF As Exception
            ' Unexpected exceptions are logged with the last Etape value, so the stage code shows
            ' where the method stopped.
            Tra.error(RessourceHelper.getText(cfg).getText("errBoSupInitEx") & " (LibAdmAdonix.CreateFolderDef)")
            Tra.error("Error " & Etape & " : " & EX_CF.Message & EX_CF.Source & " (LibAdmAdonix.CreateFolderDef)" & vbCrLf & EX_CF.Message)
            CreateFolderDef = "ERR_CANT_CREATE_FOLDER_DEF"
            Exit Function
        Finally
            ' Finally also runs on every Exit Function inside the Try, so the current PARAM reader
            ' is closed on every return.
            If FichierParam IsNot Nothing Then
                FichierParam.Close()
            End If
        End Try


    End Function
#End Region

End Class
