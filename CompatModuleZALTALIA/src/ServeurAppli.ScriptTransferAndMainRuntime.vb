' Sends generated scripts from a local temp folder to the application server, and runs the main
' runtime configurator, turning each outcome into a status string. The two transfer functions do
' the same job for Windows-style and Unix-style destination paths. Both read from the same Scripts
' folder under the temp directory and stop at the first failed copy, returning that copy's
' response. ConfigureMainRuntime empties its own temp folder and runs the SrvRuntime configurator,
' with MonitorRuntimeTrace passing its trace messages to the log. It then reads the step statuses
' from the runtime's progress XML to choose OK, warning or error.
Imports System.Xml

Imports BeldeLix.Console
Imports BeldeLix.Console.Traces
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Comm.Client

Partial Public Class ServeurAppli

    ''' <summary>
    ''' Returns "OK" when every step that applies succeeds; otherwise it returns the first response
    ''' from copyFile that is not CST_RESPONSE_OK, so later files are not sent. Destination paths
    ''' use backslashes under _FldDirMain.
    ''' </summary>
    Private Function TransfertScriptsAppliNT() As String
        Dim strFolder As String
        Dim strResult, strDbScript, strUpdScript As String

        ' With server "S1", name "APP" and type "T", the source folder is the temp directory, then
        ' Components, then S1_APP_APPLICATION_T, then Scripts. The Unix variant builds the same
        ' path.
        strFolder = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP + _FldServer + "_" + _FldName + "_APPLICATION_" + _FldType + Config.PLATFORMSEP + "Scripts"

        'FIRST STEP : SEND FILE X3APPLI.INI
        strResult = _adxAdmSolution.AdxSadfsqCli.copyFile(strFolder + Config.PLATFORMSEP + "X3APPLI.ini", _FldDirMain + "\X3APPLI.ini")
        ' X3APPLI.ini is always sent first, in both create and update mode, and a failure here
        ' ends the transfer before any script is copied.
        If strResult = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("File X3APPLI.ini sent on application server with success. (LibAdmAdonix.TransfertScriptsAppliNT)")
        Else
            Tra.error("Error when sending file X3APPLI.ini on application server : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliNT)")
            Return strResult
        End If

        'SECOND STEP : SEND CREATE BATCH
        If _bValfil And (UCase(_DbType) = "ORACLE") And (Not _bUpdate) Then
            ' Runs only for a new install (not an update) on Oracle with _bValfil set; UCase makes
            ' the database test case-insensitive. The script name uses the lowercased
            ' _FldNameMain, so "SEED" gives "_adxcreateseed.bat" in FILPLAT.
            strDbScript = "_adxcreate" + LCase(_FldNameMain)
            strResult = _adxAdmSolution.AdxSadfsqCli.copyFile(strFolder + Config.PLATFORMSEP + strDbScript + ".bat", _FldDirMain + "\FILPLAT\" + strDbScript + ".bat")
            If strResult = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("File " + strDbScript + ".bat sent on application server with success. (LibAdmAdonix.TransfertScriptsAppliNT)")
            Else
                Tra.error("Error when sending file " + strDbScript + ".bat on application server : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliNT)")
                Return strResult
            End If
        End If

        'THIRD STEP : SEND CREATE BATCH
        If _bValfil And (UCase(_DbType) = "SQLSERVER") And (Not _bUpdate) Then
            ' SQL Server counterpart of the Oracle step, named from _SqlBase, for example
            ' "DB1_CrUsr.bat". A single _DbType cannot match both tests, so at most one of the two
            ' create scripts is sent.
            strUpdScript = _SqlBase + "_CrUsr"
            strResult = _adxAdmSolution.AdxSadfsqCli.copyFile(strFolder + Config.PLATFORMSEP + strUpdScript + ".bat", _FldDirMain + "\FILPLAT\" + strUpdScript + ".bat")
            If strResult = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("File " + strUpdScript + ".bat sent on application server with success. (LibAdmAdonix.TransfertScriptsAppliNT)")
            Else
                Tra.error("Error when sending file " + strUpdScript + ".bat on application server : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliNT)")
                Return strResult
            End If
        End If

        'FOURTH STEP : SEND UPDATE FILE
        If _bUpdate Then
            ' Update mode skips both create scripts and sends only X3.new to the root of
            ' _FldDirMain.
            strResult = _adxAdmSolution.AdxSadfsqCli.copyFile(strFolder + Config.PLATFORMSEP + "x3.new", _FldDirMain + "\X3.new")
            If strResult = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("File X3.new sent on application server with success. (LibAdmAdonix.TransfertScriptsAppliNT)")
            Else
                Tra.error("Error when sending file X3.new on application server : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliNT)")
                Return strResult
            End If
        End If

        ' Reached only when every step that applied succeeded.
        Return "OK"
    End Function

    ''' <summary>
    ''' Same sequence as the Windows variant, but with forward-slash destinations, a .sh script and
    ''' no SQL Server step. After copying, the script is made executable through a remote command.
    ''' </summary>
    Private Function TransfertScriptsAppliUnix() As String
        Dim strFolder As String
        Dim strResult, strDbScript As String
        Dim strOut, strErr As String
        Dim strCmd As String

        strFolder = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP + _FldServer + "_" + _FldName + "_APPLICATION_" + _FldType + Config.PLATFORMSEP + "Scripts"
        ' Computed up front but used only in the Oracle step.
        strDbScript = "_adxcreate" + LCase(_FldNameMain)

        'FIRST STEP : SEND FILE X3APPLI.INI
        strResult = _adxAdmSolution.AdxSadfsqCli.copyFile(strFolder + Config.PLATFORMSEP + "X3APPLI.ini", _FldDirMain + "/X3APPLI.ini")
        If strResult = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("File X3APPLI.ini sent on application server with success. (LibAdmAdonix.TransfertScriptsAppliUnix)")
        Else
            Tra.error("Error when sending file X3APPLI.ini on application server : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliUnix)")
            Return strResult
        End If

        'SECOND STEP : SEND CREATE FILE
        If _bValfil And (UCase(_DbType) = "ORACLE") And (Not _bUpdate) Then
            strResult = _adxAdmSolution.AdxSadfsqCli.copyFile(strFolder + Config.PLATFORMSEP + strDbScript + ".sh", _FldDirMain + "/FILPLAT/" + strDbScript + ".sh")
            If strResult = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("File " + strDbScript + ".sh sent on application server with success. (LibAdmAdonix.TransfertScriptsAppliUnix)")
                ' Mode 755 gives the owner read, write and execute, and everyone else read and
                ' execute, so the copied script can be run on the server.
                strCmd = "chmod 755 " + _FldDirMain + "/FILPLAT/" + strDbScript + ".sh"
                strResult = _adxAdmSolution.AdxSadfsqCli.runCmd(strCmd, strOut, strErr)
                ' Any output on stderr counts as failure even when runCmd itself answered OK.
                If strResult <> AdxServeur.CST_RESPONSE_OK OrElse strErr <> "" Then
                    Tra.error("Error while granting rights on file " + strDbScript + ".sh : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliUnix)" + vbCrLf + strErr)
                    ' If runCmd failed, its response is returned; otherwise the non-empty stderr
                    ' text is, so the caller never gets an OK value on this path.
                    Return If(strResult = AdxServeur.CST_RESPONSE_OK, strErr, strResult)
                End If
            Else
                Tra.error("Error when sending file " + strDbScript + ".sh on application server : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliUnix)")
                Return strResult
            End If
        End If

        'THIRD STEP : SEND UPDATE FILES
        If _bUpdate Then
            strResult = _adxAdmSolution.AdxSadfsqCli.copyFile(strFolder + Config.PLATFORMSEP + "X3.new", _FldDirMain + "/X3.new")
            If strResult = AdxServeur.CST_RESPONSE_OK Then
                Tra.info("File X3.new sent on application server with success. (LibAdmAdonix.TransfertScriptsAppliUnix)")
            Else
                Tra.error("Error when sending file X3.new on application server : " + strResult + ". (LibAdmAdonix.TransfertScriptsAppliUnix)")
                Return strResult
            End If
        End If

        Return "OK"

    End Function

    ''' <summary>
    ''' Returns "OK", "WNG_ON_MAIN_RUNTIME_INSTALL" or "ERR_ON_MAIN_RUNTIME_INSTALL"; every
    ''' exception is caught and mapped to the error code rather than rethrown.
    ''' </summary>
    Private Function ConfigureMainRuntime() As String
        Dim strRes, strFolder, strFileProgress As String
        Dim rt As SrvRuntime
        Dim nCount As Integer = 0
        Dim xmlProgress As String
        Dim strFooter As String
        Dim vNodeStatusRuntime As XmlNodeList
        Dim node As XmlNode

        ' The working folder is named server_AdxName_MAIN, which keeps it apart from the
        ' application Scripts folder used by the transfer functions.
        strFolder = RessourceHelper.getTempDirectory(cfg) + Config.PLATFORMSEP + "Components" + Config.PLATFORMSEP + _FldServer + "_" + _AdxName + "_MAIN"

        strFileProgress = strFolder + Config.PLATFORMSEP + "progressfile.xml"

        Try
            'CLEANING TEMP DIRECTORY
            If Not IO.Directory.Exists(strFolder) Then
                IO.Directory.CreateDirectory(strFolder)
            Else
                ' A recursive delete followed by a recreate leaves an empty folder, so no files
                ' from an earlier run remain.
                IO.Directory.Delete(strFolder, True)
                IO.Directory.CreateDirectory(strFolder)
            End If

            'LAUNCHING MAIN RUNTIME CONFIGURATION
            Try
                ' The configurator receives the arguments "/WRK" and "/MAIN". The trace handler is
                ' attached before LaunchConfigurator, so messages written during the run reach the
                ' log.
                rt = New SrvRuntime(_adxSolution, _xmlComposantRuntime, New String() {"/WRK", "/MAIN"}, _Ctrl, cfg)
                AddHandler rt.ConfiguratorTrace.TraceWrited, AddressOf MonitorRuntimeTrace

                Tra.info("Launching main runtime configuration... (LibAdmAdonix.ConfigureMainRuntime)")
                rt.LaunchConfigurator()
            Catch ex As Exception
                ' A failure while building or launching the runtime returns at once, skipping the
                ' status scan because rt may not hold a usable progress document.
                Tra.error("Error while launching main runtime configuration. (LibAdmAdonix.ConfigureMainRuntime)")
                strRes = "ERR_ON_MAIN_RUNTIME_INSTALL"
                Return strRes
            End Try

            xmlProgress = rt.XmlProgress.OuterXml
            ' The footer starts as "[End]", so with no blocking status the result stays OK.
            strFooter = "[End]"

            ' The XPath picks every status element of every step under the root progress element,
            ' in document order.
            vNodeStatusRuntime = rt.XmlProgress.SelectNodes("/progress/step/status")

            Dim statusText As String
            For Each node In vNodeStatusRuntime
                statusText = node.InnerText
                ' A status other than "ok" decides the outcome: "warn" sets "[Warning]" unless an
                ' earlier step already cleared the footer, and any other status clears it for
                ' good. If every status is "ok", or there are no status nodes at all, "[End]" is
                ' kept and the result is OK.
                If node.InnerText = "ko" Then
                    strFooter = ""
                ElseIf node.InnerText = "wait" Then
                    strFooter = ""
                ElseIf node.InnerText = "run" Then
                    strFooter = ""
                ElseIf node.InnerText = "warn" Then
                    ' Worked cases: ok, warn, ok gives "[Warning]"; ko then warn stays "" because
                    ' the emptiness check blocks the warning; warn then ko ends as "".
                    If strFooter <> "" Then
                        strFooter = "[Warning]"
                    End If
                ElseIf node.InnerText = "ok" Then
                Else
                    strFooter = ""
                    ' Unknown statuses are logged with their text, which makes unexpected
                    ' configurator output visible.
                    Tra.error("Unknow status : """ + node.InnerText + """ (LibAdmAdonix.ConfigureMainRuntime)")
                End If
            Next

            ' The footer can only be "[End]", "[Warning]" or "", so these IndexOf tests act as
            ' equality checks.
            If strFooter.IndexOf("[End]") <> -1 Then
                Tra.info("Main runtime configuration done. (LibAdmAdonix.ConfigureMainRuntime)")
                Tra.info("---------------------------------------------------------------------")
                Tra.info("Runtime setup finished with status : Ok")
                Tra.info("---------------------------------------------------------------------")

                strRes = "OK"
            ElseIf strFooter.IndexOf("[Warning]") <> -1 Then
                Tra.warning("Warning while configurating main runtime. (LibAdmAdonix.ConfigureMainRuntime)")
                Tra.info("---------------------------------------------------------------------")
                Tra.info("Runtime setup finished with status : Warning")
                Tra.info("---------------------------------------------------------------------")

                strRes = "WNG_ON_MAIN_RUNTIME_INSTALL"
            Else
                Tra.error("Error while configurating main runtime. (LibAdmAdonix.ConfigureMainRuntime)")
                Tra.info("---------------------------------------------------------------------")
                Tra.info("Runtime setup finished with status : Error")
                Tra.info("---------------------------------------------------------------------")

                strRes = "ERR_ON_MAIN_RUNTIME_INSTALL"
            End If

        Catch ex As Exception
            Tra.error("Error : " + ex.Message + " (LibAdmAdonix.ConfigureMainRuntime)")
            strRes = "ERR_ON_MAIN_RUNTIME_INSTALL"
        End Try

        Return strRes
    End Function

    ''' <summary>
    ''' Handler attached in ConfigureMainRuntime; it copies each configurator trace message into the
    ''' log at info level.
    ''' </summary>
    Public Sub MonitorRuntimeTrace(ByVal sender As Object, ByVal ex As TraceWriteEventArgs)
        Tra.info(ex.StrMessage)
    End Sub
End Class
