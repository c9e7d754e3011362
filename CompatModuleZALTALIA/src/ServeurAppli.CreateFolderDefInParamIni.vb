' Fetches the folder's PARAM.ini from the remote server into a local temp Scripts directory and
' works out whether it is UTF-8 or the system default encoding. It then rewrites the values of
' selected keys into a local PARAM.tmp and sends that file back into the same remote directory.
' All remote access goes through _adxAdmSolution.AdxSadfsqCli, whose getFile and copyFile return
' AdxServeur.CST_RESPONSE_OK on success. Failures are logged through Tra and returned as
' error-code strings rather than thrown.
Imports System.IO
Imports System.Timers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Xml.XPath
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Resources

Partial Public Class ServeurAppli

    ''' <summary>
    ''' Returns CST_RESPONSE_OK, "ERR_CANT_CREATE_FOLDER_DEF" when a remote transfer fails, or
    ''' "ERR_LOAD_PARAM_INI" when local reading or writing throws. The _Fld*, _Dos*, _DbType and
    ''' _ImpOra* fields must already be set, because they supply both the paths and the written
    ''' values.
    ''' </summary>
    Private Function CreateFolderDefInParamIni() As String

        'Ajout d'appel du dossier bud dans PARAM.ini 

        Dim SourceFile As String
        Dim PathParam As Object
        Dim SourceEnc As System.Text.Encoding
        Dim LL As String

        ' The local working path uses the local separator Config.PLATFORMSEP, for example
        ' <temp>/Components/<server>_<name>_APPLICATION_<type>/Scripts.
        PathParam = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" & _FldType & Config.PLATFORMSEP & "Scripts"
        Dim PlatformSep As String
        ' Remote paths need the remote machine's separator, which can differ from the local one,
        ' so the two separators are never mixed.
        If _adxAdmSolution.AdxSadfsqCli.PlateForm = ConfigCST.CST_UNIX Then PlatformSep = "/" Else PlatformSep = "\"
        SourceFile = _adxAdmSolution.AdxSadfsqCli.getFile(_FldDir & PlatformSep & _FldImport & PlatformSep & "PARAM.ini", PathParam & Config.PLATFORMSEP & "" & "PARAM.ini")
        If SourceFile <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error while retrieving file PARAM.ini : " & SourceFile & ". (LibAdmAdonix.CreateFolderDefInParamIni)")
            Return "ERR_CANT_CREATE_FOLDER_DEF"
        End If

        Dim paramIniVersion As String = "V130"

        SourceEnc = System.Text.Encoding.Default

        Try
            Dim SourceLn As System.IO.StreamReader
            ' With BOM detection on, a file that starts with a UTF-8 BOM is decoded as UTF-8 even
            ' though Default is requested.
            SourceLn = New System.IO.StreamReader(CStr(PathParam & Config.PLATFORMSEP & "PARAM.ini"), System.Text.Encoding.Default, True)
            Dim content As String
            content = SourceLn.ReadToEnd()
            SourceLn.Close()
            SourceLn = New System.IO.StreamReader(CStr(PathParam & Config.PLATFORMSEP & "PARAM.ini"), System.Text.Encoding.UTF8, True)
            Dim contentUtf8 As String
            contentUtf8 = SourceLn.ReadToEnd()
            SourceLn.Close()
            SourceLn = New System.IO.StreamReader(CStr(PathParam & Config.PLATFORMSEP & "PARAM.ini"), System.Text.Encoding.UTF8, False)
            Dim content_NO_BOM As String
            content_NO_BOM = SourceLn.ReadToEnd()
            SourceLn.Close()
            SourceLn = New System.IO.StreamReader(CStr(PathParam & Config.PLATFORMSEP & "PARAM.ini"), SourceEnc, False)
            Dim contentDefault As String
            contentDefault = SourceLn.ReadToEnd()
            SourceLn.Close()
            Dim contentUtf8_utf8 As String = System.Text.Encoding.UTF8.GetString(SourceEnc.GetBytes(content_NO_BOM))
            ' Re-encodes the BOM-less UTF-8 text to its original bytes, then decodes those bytes
            ' as Default. This mirrors what a plain Default read of a UTF-8 file would produce.
            Dim contentUtf8_Default As String = SourceEnc.GetString(System.Text.Encoding.UTF8.GetBytes(content_NO_BOM))
            ' A BOM file makes both detecting readers decode as UTF-8, so the two results match. A
            ' pure-ASCII file also matches, because both encodings agree on ASCII. Either way the
            ' file is treated as UTF-8.
            If contentUtf8 = content Then
                paramIniVersion = "V140"
                SourceEnc = System.Text.Encoding.UTF8
            ElseIf contentUtf8_Default = content Then
                paramIniVersion = "V140"
                SourceEnc = System.Text.Encoding.UTF8
            Else
                SourceEnc = System.Text.Encoding.Default
            End If
        Catch ex As Exception
            ' A missing or unreadable local copy ends the method before PARAM.tmp is created.
            Tra.error(ex)
            Return "ERR_LOAD_PARAM_INI"
        End Try

        Try
            Using SourceLn As System.IO.StreamReader = New System.IO.StreamReader(CStr(PathParam & Config.PLATFORMSEP & "PARAM.ini"), SourceEnc)
                ' The output keeps the source encoding, and UTF-8 is written without a BOM.
                Using DestWr As System.IO.StreamWriter = New System.IO.StreamWriter(CStr(PathParam & Config.PLATFORMSEP & "PARAM.tmp"), False, If(SourceEnc.CodePage = 65001, New System.Text.UTF8Encoding(False), SourceEnc))
                    ' Lines are written with LF endings, which matches the vbLf joins inside each
                    ' WriteLine below.
                    DestWr.NewLine = vbLf
                    ' Each recognised key is followed by two lines. The key and the first
                    ' following line are copied unchanged, the second is replaced, and the
                    ' original value is read and discarded. For example, VOLUME / x / B becomes
                    ' VOLUME / x / A. The loop ends when ReadLine returns Nothing, which Case Else
                    ' does not write.
                    Do
                        LL = SourceLn.ReadLine
                        Select Case LL
                            Case "CODDBA"
                                DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "2")
                                SourceLn.ReadLine()
                            Case "ADILNG"
                                DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "3")
                                SourceLn.ReadLine()
                            Case "TRCFIL"
                                DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "")
                                SourceLn.ReadLine()
                            Case "VOLUME"
                                DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "A")
                                SourceLn.ReadLine()
                            Case "DOSSIER"
                                DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & _FldImport)
                                SourceLn.ReadLine()
                            Case "DOSREF"
                                DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & _DosRef)
                                SourceLn.ReadLine()
                            Case "DOSCOP"
                                DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & _DosCop)
                                SourceLn.ReadLine()
                            Case "TYPDBA"
                                ' UCase makes the database type match regardless of case: "Oracle"
                                ' gives 1 and "SqlServer" gives 2.
                                If UCase(_DbType) = "ORACLE" Then
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "1")
                                    SourceLn.ReadLine()
                                ElseIf UCase(_DbType) = "SQLSERVER" Then
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "2")
                                    SourceLn.ReadLine()
                                End If
                            Case "CODORA"
                                ' Only Oracle targets get the import folder name here; other types
                                ' get an empty value.
                                If UCase(_DbType) = "ORACLE" Then
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & _FldImport)
                                    SourceLn.ReadLine()
                                Else
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "")
                                    SourceLn.ReadLine()
                                End If
                            Case "DOSHIS"
                                ' A Nothing or empty _DosHis is both written as an empty value.
                                If Not _DosHis Is Nothing AndAlso _DosHis <> "" Then
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & _DosHis)
                                    SourceLn.ReadLine()
                                Else
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "")
                                    SourceLn.ReadLine()
                                End If
                            Case "SIZDAT"
                                ' Oracle uses the configured data size, while other database types
                                ' get "0". SIZIDX below follows the same rule for the index size.
                                If UCase(_DbType) = "ORACLE" Then
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & _ImpOraSizDat)
                                    SourceLn.ReadLine()
                                Else
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "0")
                                    SourceLn.ReadLine()
                                End If
                            Case "SIZIDX"
                                If UCase(_DbType) = "ORACLE" Then
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & _ImpOraSizIdx)
                                    SourceLn.ReadLine()
                                Else
                                    DestWr.WriteLine(LL & vbLf & SourceLn.ReadLine & vbLf & "0")
                                    SourceLn.ReadLine()
                                End If
                            Case Else
                                If LL IsNot Nothing Then DestWr.WriteLine(LL)
                        End Select
                    Loop While LL IsNot Nothing
                    DestWr.Flush()
                    DestWr.Close()
                    SourceLn.Close()
                End Using
            End Using
            ' PARAM.tmp is placed next to the remote PARAM.ini, in the same directory it was
            ' fetched from.
            SourceFile = _adxAdmSolution.AdxSadfsqCli.copyFile(PathParam & Config.PLATFORMSEP & "" & "PARAM.tmp", _FldDir & PlatformSep & _FldImport & PlatformSep & "PARAM.tmp")
            If SourceFile <> AdxServeur.CST_RESPONSE_OK Then
                Tra.error("Error while put file PARAM.tmp : " & SourceFile & ". (LibAdmAdonix.CreateFolderDefInParamIni)")
                Return "ERR_CANT_CREATE_FOLDER_DEF"
            End If
        Catch exp As Exception
            Tra.error(exp)
            Return "ERR_LOAD_PARAM_INI"
        End Try

        Return AdxServeur.CST_RESPONSE_OK

    End Function

End Class
