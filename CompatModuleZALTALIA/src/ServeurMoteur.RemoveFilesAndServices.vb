' These routines remove a runtime's files from a remote server, remove its entry from that
' server's services file, and register, start, stop and unregister its listener service, with
' separate Windows and Unix variants. Every remote action goes through
' _adxAdmAdxInstall.AdxSadfsqCli, except the Unix start, which opens its own SadFsq session. All
' of them read the same instance fields (_AdxDir, _AdxName, _AdxType, _AdxPort, _AdxServer,
' _DbType, cfg), so these must be set before any call. Results come back as strings: "OK", a WNG_
' code for problems that are reported but tolerated, or an error code. The start, install and stop
' routines confirm the outcome by probing the runtime port with isRuntimeStarted on a Serveur from
' ServeurProvider.
Imports BeldeLix.Console.Resources
Imports System.IO
Imports BeldeLix.Console.Comm
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.Traces

Partial Public Class ServeurMoteur

    ' Args

#Region "Public Methods"

    ''' <summary>
    ''' Every cleanup step runs even if an earlier one fails. A failed step logs a warning and sets
    ''' bError, so the method returns "OK" only when every step succeeded and "WNG_CLEAN_FILES"
    ''' otherwise.
    ''' </summary>
    Private Function RemoveFilesNT() As String

        Dim bError As Boolean = False
        Dim sTmpDir As String
        Dim cmd As String
        Dim returncode As String
        Dim retourstderr As String
        Dim retourstdout As String

        ' Builds a local working folder for this component. For example, server SRV1, name PROD
        ' and type MAIN give <temp><sep>Components\SRV1_PROD_MAIN\Scripts, which keeps the
        ' services copies of different runtimes apart.
        sTmpDir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components\" & _AdxServer & "_" & _AdxName & "_" & _AdxType & "\Scripts"

        ' Deletion happens on the remote server through the client. Any reply other than
        ' CST_RESPONSE_OK counts as a failed step.
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.delFile(_AdxDir & "\bin\env.bat")
        If Not returncode = AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error while deleting file env.bat : " & returncode & ". (LibAdmLornetro.RemoveFilesNT)")
            bError = True

        End If

        returncode = _adxAdmAdxInstall.AdxSadfsqCli.delFile(_AdxDir & "\adxvolumes")
        If Not returncode = AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error while deleting file adxvolumes : " & returncode & ". (LibAdmLornetro.RemoveFilesNT)")
            bError = True

        End If

        ' On Windows, tnsnames.ora is removed only for an Oracle database in n-tiers mode. UCase
        ' makes "oracle" or "Oracle" match as well.
        If UCase(_DbType) = "ORACLE" And _bNTiers = True Then

            returncode = _adxAdmAdxInstall.AdxSadfsqCli.delFile(_AdxDir & "\tnsnames.ora")
            If Not returncode = AdxServeur.CST_RESPONSE_OK Then
                Tra.warning("Error while deleting file tnsnames.ora : " & returncode & ". (LibAdmLornetro.RemoveFilesNT)")
                bError = True

            End If

        End If

        ' The .serialisation directory exists to be removed only for MAIN or TEST runtimes. The
        ' path is quoted so that a directory containing spaces stays a single argument to
        ' ae_rmdir.
        If UCase(_AdxType) = "MAIN" Or UCase(_AdxType) = "TEST" Then

            cmd = "ae_rmdir """ & _AdxDir & "\.serialisation"""
            returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
            ' A command succeeds only when the reply is OK and stderr is empty. Any stderr text
            ' marks the step as failed, even when the reply is OK.
            If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
                Tra.warning("Error while deleting directory .serialisation : " & returncode & ". (LibAdmLornetro.RemoveFilesNT)" & vbCrLf & retourstderr)
                bError = True

            End If
        End If

        ' del /Q deletes the files in Tmp without asking for confirmation. Subdirectories of Tmp
        ' are not removed.
        cmd = "del /Q """ & _AdxDir & "\Tmp\*.*"""
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
        If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
            Tra.warning("Error while cleaning Tmp directory : " & returncode & ". (LibAdmLornetro.RemoveFilesNT)" & vbCrLf & retourstderr)
            bError = True

        End If

        'W2K

        Dim WINDIRvar As String

        ' WINDIR is read from the remote server, because the services file to edit lives there. A
        ' reply starting with CST_ERR_MESSAGE_PREFIX means the lookup failed, and the whole
        ' services step is skipped.
        WINDIRvar = _adxAdmAdxInstall.AdxdWhatCli.AskWhat("WINDIR")
        If Not WINDIRvar.StartsWith(BeldeLix.Console.Comm.CommCST.CST_ERR_MESSAGE_PREFIX) Then

            Dim sFile As String
            Dim sTmpDirServices As String

            ' For example, a WINDIR of C:\Windows gives C:\Windows\system32\drivers\etc\Services.
            sFile = WINDIRvar & "\system32\drivers\etc\Services"

            sTmpDirServices = sTmpDir & Config.PLATFORMSEP & "services"
            ' The services file is downloaded into the local Scripts folder and filtered into
            ' servicesnew there. It is sent back only if an entry was actually removed.
            returncode = _adxAdmAdxInstall.AdxSadfsqCli.getFile(sFile, sTmpDirServices)
            If Not returncode = AdxServeur.CST_RESPONSE_OK Then
                Tra.warning("Error while retrieving Services file : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)")
                bError = True
            Else
                Dim bEntryFound As Boolean
                Dim reader As StreamReader
                Dim writer As StreamWriter
                Dim line As String
                Dim words() As String

                bEntryFound = False
                ' Reading and writing both use ISO-8859-1, which maps each byte to one character,
                ' so non-ASCII bytes in the file pass through unchanged.
                reader = New StreamReader(sTmpDir & Config.PLATFORMSEP & "services", System.Text.Encoding.GetEncoding("ISO-8859-1"))
                writer = New StreamWriter(sTmpDir & Config.PLATFORMSEP & "servicesnew", False, System.Text.Encoding.GetEncoding("ISO-8859-1"))

                line = reader.ReadLine()

                Do While Not line Is Nothing

                    ' An empty separator array splits on any whitespace, and RemoveEmptyEntries
                    ' drops the empty pieces. For example, "PROD   1801/tcp  # x" gives PROD,
                    ' 1801/tcp, # and x.
                    words = line.Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)

                    If words.Length > 1 Then

                        ' A line is dropped only when the first field equals _AdxName exactly
                        ' (case-sensitive) and the second equals the port plus "/tcp". With PROD
                        ' and 1801, "PROD 1801/tcp" is removed, while "prod 1801/tcp" and "PROD
                        ' 1801/udp" are kept. Every matching line is dropped, not just the first.
                        If _AdxName = words(0).Trim() AndAlso words(1).Trim() = _AdxPort & "/tcp" Then
                            bEntryFound = True
                        Else
                            writer.WriteLine(line)
                        End If
                    Else
                        ' Blank lines and lines with a single field are copied unchanged.
                        ' WriteLine ends each line with the local newline.
                        writer.WriteLine(line)
                    End If

                    line = reader.ReadLine()

                Loop

                ' The writer must be flushed and closed before copyFile reads servicesnew, or the
                ' file sent back could be incomplete.
                reader.Close()
                writer.Flush()
                writer.Close()

                ' If no entry matched, the remote file is left untouched and no warning is logged,
                ' because a missing entry is not treated as an error.
                If bEntryFound Then

                    returncode = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(sTmpDir & Config.PLATFORMSEP & "servicesnew", sFile)
                    If Not returncode = AdxServeur.CST_RESPONSE_OK Then
                        Tra.warning("Error while sending Services file : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)")
                        bError = True
                    Else
                        Tra.info("Services file updated with succes. (LibAdmLornetro.RemoveFilesUnix)")
                    End If
                End If
            End If
        Else
            Tra.warning("Error while retrieving value for WINDIR : " & WINDIRvar & ". (LibAdmLornetro.RemoveFilesNT)")
            bError = True
        End If

        If bError = False Then
            Tra.info("File cleaning process performed with success. (LibAdmLornetro.RemoveFilesNT)")
            Return "OK"
        Else
            Tra.info("File cleaning process performed with warnings. (LibAdmLornetro.RemoveFilesNT)")
            Return "WNG_CLEAN_FILES"
        End If

    End Function

    ''' <summary>
    ''' The Unix variant follows the same collect-warnings pattern and returns the same codes. It
    ''' also removes .profile and .oracle, and the services path is the fixed /etc/services.
    ''' </summary>
    Private Function RemoveFilesUnix() As String

        Dim bError As Boolean = False
        Dim sTmpDir As String
        Dim cmd As String
        Dim returncode As String
        Dim retourstderr As String
        Dim retourstdout As String

        ' Unlike the Windows path, every separator here is PLATFORMSEP.
        sTmpDir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _AdxServer & "_" & _AdxName & "_" & _AdxType & Config.PLATFORMSEP & "Scripts"

        ' rm is run without -f, so a .profile that is already gone writes to stderr and is
        ' reported as a warning.
        cmd = "rm " & _AdxDir & "/.profile"
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
        If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
            Tra.warning("Error while deleting file .profile : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)" & vbCrLf & retourstderr)
            bError = True
        End If

        returncode = _adxAdmAdxInstall.AdxSadfsqCli.delFile(_AdxDir & "/adxvolumes")
        If Not returncode = AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error while deleting file adxvolumes : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)")
            bError = True
        End If

        ' Here only _bNTiers decides whether tnsnames.ora is removed; the database type is not
        ' checked.
        If _bNTiers = True Then

            returncode = _adxAdmAdxInstall.AdxSadfsqCli.delFile(_AdxDir & "/tnsnames.ora")
            If Not returncode = AdxServeur.CST_RESPONSE_OK Then
                Tra.warning("Error while deleting file tnsnames.ora : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)")
                bError = True
            End If

        End If

        If UCase(_AdxType) = "MAIN" Or UCase(_AdxType) = "TEST" Then

            cmd = "ae_rmdir """ & _AdxDir & "/.serialisation"""
            returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
            If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
                Tra.warning("Error while deleting directory .serialisation : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)" & vbCrLf & retourstderr)
                bError = True
            End If
        End If

        ' .oracle is removed for any Oracle runtime, whatever its type.
        If UCase(_DbType) = "ORACLE" Then
            cmd = "ae_rmdir """ & _AdxDir & "/.oracle"""
            returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
            If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
                Tra.warning("Error while deleting directory .oracle : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)" & vbCrLf & retourstderr)
                bError = True
            End If
        End If

        ' The * is expanded by the remote shell. An empty tmp makes rm complain on stderr, which
        ' is logged as a warning.
        cmd = "rm " & _AdxDir & "/tmp/*"
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
        If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
            Tra.warning("Error while cleaning tmp directory : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)" & vbCrLf & retourstderr)
            bError = True
        End If

        'Unix

        Dim sFile As String
        Dim sTmpDirServices As String

        sFile = "/etc/services"

        sTmpDirServices = sTmpDir & Config.PLATFORMSEP & "services"
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.getFile(sFile, sTmpDirServices)
        If Not returncode = AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error while retrieving Services file : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)")
            bError = True
        Else
            Dim bEntryFound As Boolean
            Dim reader As StreamReader
            Dim writer As StreamWriter
            Dim line As String
            Dim words() As String

            bEntryFound = False
            reader = New StreamReader(sTmpDir & Config.PLATFORMSEP & "services", System.Text.Encoding.GetEncoding("ISO-8859-1"))
            writer = New StreamWriter(sTmpDir & Config.PLATFORMSEP & "servicesnew", False, System.Text.Encoding.GetEncoding("ISO-8859-1"))

            line = reader.ReadLine()

            Do While Not line Is Nothing

                ' Same whitespace split as the Windows filter, so the match rule is the same.
                words = line.Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length > 1 Then


                    If _AdxName = words(0).Trim() AndAlso words(1).Trim() = _AdxPort & "/tcp" Then
                        bEntryFound = True
                    Else
                        ' Lines are written with an explicit vbLf instead of WriteLine, so the
                        ' rebuilt /etc/services keeps Unix line endings even when it is produced
                        ' on Windows.
                        writer.Write(line & vbLf)
                    End If
                Else
                    writer.Write(line & vbLf)
                End If

                line = reader.ReadLine()

            Loop

            reader.Close()
            writer.Flush()
            writer.Close()


            If bEntryFound Then

                returncode = _adxAdmAdxInstall.AdxSadfsqCli.copyFile(sTmpDir & Config.PLATFORMSEP & "servicesnew", sFile)
                If Not returncode = AdxServeur.CST_RESPONSE_OK Then
                    Tra.warning("Error while sending Services file : " & returncode & ". (LibAdmLornetro.RemoveFilesUnix)")
                    bError = True
                Else
                    Tra.info("Services file updated with succes. (LibAdmLornetro.RemoveFilesUnix)")
                End If
            End If
        End If

        If Not bError = True Then
            Tra.info("File cleaning process performed with success. (LibAdmLornetro.RemoveFilesUnix)")
            Return "OK"
        Else
            Tra.warning("File cleaning process performed with warnings. (LibAdmLornetro.RemoveFilesUnix)")
            Return "WNG_CLEAN_FILES"
        End If

    End Function

    ''' <summary>
    ''' Registers the runtime as a service with gessrv.exe on the remote server, waits, then probes
    ''' the port. It returns "OK", the raw reply if the command failed, or "ERR_CREATE_SERVICE" if
    ''' nothing answers.
    ''' </summary>
    Private Function InstallGesSrv() As String

        Dim sdomain As String
        Dim gessrvexe As String
        Dim cmd As String
        Dim returncode As String
        Dim retourstdout As String
        Dim retourstderr As String
        Dim serveur As Serveur

        ' An empty service user is replaced by localsystem. The assignment is stored in the field,
        ' so later calls also see localsystem.
        If _AdxServiceUsr = "" Then _AdxServiceUsr = "localsystem"

        ' Example: a runtime named prod gives "Lornetro/X3RUNTIME/PROD".
        sdomain = "Lornetro/X3RUNTIME/" & UCase(_AdxName)
        gessrvexe = "-a -i "

        If LCase(_AdxServiceUsr) = "localsystem" Then
            gessrvexe = "-a -i "
        Else
            ' A named account is passed with -u and -p, both quoted. Each % in the password is
            ' doubled first, so ab%cd becomes ab%%cd.
            gessrvexe = "-a -i -u """ & _AdxServiceUsr & """ -p """ & _AdxServicePwd.Replace("%", "%%") & """"
        End If
        Tra.info("Starting service " & _AdxName & " on " & _AdxServer & ". (LibAdmLornetro.InstallGessrv)")

        ' For example, with name PROD, dir D:\X3, port 1801 and language FRA the arguments become:
        ' -a -i PROD PROD "D:\X3\bin\adxdsrv.exe -r Lornetro/X3RUNTIME/PROD -v -s 1801 -e FRA".
        ' The name is passed twice.
        gessrvexe = gessrvexe & " " & _AdxName & " " & _AdxName & " """ & _AdxDir & "\bin\adxdsrv.exe -r " & sdomain & " -v -s " & _AdxPort & " -e " & _AdxLan & """"
        ' gessrv output is redirected to Tmp\gessrv.tra on the server. The error message below
        ' points the user to that file.
        cmd = _AdxDir & "\bin\gessrv.exe " & gessrvexe & " > """ & _AdxDir & "\Tmp\gessrv.tra"""
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
        If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
            Tra.error("Error when creating service : " & returncode & ". (LibAdmLornetro.InstallGessrv)")
            Return returncode
        Else
            ' The two-second pause gives the new service time to open its port before the probe.
            System.Threading.Thread.Sleep(2000)
        End If

        ' A Serveur for the same host is given the runtime port, so isRuntimeStarted checks the
        ' listener itself.
        serveur = ServeurProvider.getServeur(_AdxServer, cfg)
        serveur.setPort(_AdxPort)

        If Not isRuntimeStarted(serveur, cfg) Then
            Tra.error("Error service did not start properly. Please check trace file on server : " & _AdxDir & "\Tmp\gessrv.tra (LibAdmLornetro.InstallGessrv)")
            Return "ERR_CREATE_SERVICE"
        End If

        Return "OK"

    End Function

    ''' <summary>
    ''' Starts the registered service with net start. A failed command and a port that does not
    ''' answer both return "WNG_CANT_START_SERVICE", logged as a warning rather than an error.
    ''' </summary>
    Private Function StartAdxdNT() As String

        Dim cmd As String
        Dim returncode As String
        Dim retourstdout As String
        Dim retourstderr As String
        Dim serveur As Serveur

        cmd = "net start " & _AdxName
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)

        If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
            Tra.warning("Error when starting service : " & returncode & ". (LibAdmLornetro.StartAdxdNT)" & vbCrLf & retourstderr)
            Return "WNG_CANT_START_SERVICE"
        Else
            serveur = ServeurProvider.getServeur(_AdxServer, cfg)
            serveur.setPort(_AdxPort)
            If Not isRuntimeStarted(serveur, cfg) Then
                Tra.warning("Error service did not start properly. Try starting service manually on server : " & _AdxName & ". (LibAdmLornetro.StartAdxdNT)")
                Return "WNG_CANT_START_SERVICE"
            End If
            Tra.info("Start service ok. (LibAdmLornetro.StartAdxdNT)")
            Return "OK"
        End If

    End Function

    ''' <summary>
    ''' Writes a launcher script to _AdxDir/tmp/startadxd and runs it in the background under the
    ''' service account. It then waits and probes the port.
    ''' </summary>
    Private Function StartAdxdUnix() As String

        Dim cmd As String
        Dim returncode As String
        Dim retourstdout As String
        Dim retourstderr As String
        Dim serveur As Serveur
        Dim sadfsq As SadFsq
        Dim randomUnixVarName As String
        Dim bStartAdxdFileExist As String

        ' The script lists the database home libraries before the runtime's own, under three
        ' library path variable names, then starts adxd on _AdxPort in the background. Script
        ' lines are joined with vbLf.
        cmd = "LIBPATH=" & _DbHome & "/lib:" & _AdxDir & "/lib" & vbLf
        cmd = cmd & "SHLIB_PATH=" & _DbHome & "/lib:" & _AdxDir & "/lib" & vbLf
        cmd = cmd & "LD_LIBRARY_PATH=" & _DbHome & "/lib:" & _AdxDir & "/lib" & vbLf
        cmd = cmd & "export LD_LIBRARY_PATH SHLIB_PATH LIBPATH" & vbLf
        cmd = cmd & "unset BASH_ENV" & vbLf
        cmd = cmd & _AdxDir & "/bin/adxd -s " & _AdxPort & " &" & vbLf

        Tra.info("_adxname - " & AdxName & ". (LibAdmLornetro.StartAdxdUnix)")

        ' Existence is checked before putFile, because the file always exists afterwards. The
        ' returned reply string is kept for the comparison further down.
        bStartAdxdFileExist = _adxAdmAdxInstall.AdxSadfsqCli.isFileExist(_AdxDir & "/tmp/startadxd")
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.putFile(_AdxDir & "/tmp/startadxd", cmd, AdxServeur.ENCODING_ISO_8859_1)

        If Not returncode = AdxServeur.CST_RESPONSE_OK Then
            Tra.warning("Error when sending file startadxd : " & returncode & ". (LibAdmLornetro.StartAdxdUnix)")
            Tra.warning("Error service did not start properly. Try starting service manually on server : " & _AdxName & ". (LibAdmLornetro.StartAdxdNT)")
            Return "WNG_CANT_START_SERVICE"
        End If

        ' chmod 775 is applied only when the script was newly created. A script that already
        ' existed keeps its current mode.
        If Not bStartAdxdFileExist = AdxServeur.CST_RESPONSE_OK Then

            cmd = "chmod 775 " & _AdxDir & "/tmp/startadxd"
            returncode = _adxAdmAdxInstall.AdxSadfsqCli.runUnixCmd(cmd, retourstdout, retourstderr)
            If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
                Tra.warning("Error while granting rights on file startadxd : " & returncode & ". (LibAdmLornetro.StartAdxdUnix)")
                Tra.warning("Error service did not start properly. Try starting service manually on server : " & _AdxName & ". (LibAdmLornetro.StartAdxdNT)")
                Return "WNG_CANT_START_SERVICE"
            End If

        End If

        ' The launch uses a separate SadFsq session authenticated with the service user and
        ' password, not the client used above. It is closed right after the single command.
        serveur = ServeurProvider.getServeur(_AdxServer, cfg)
        serveur.setUser(_AdxServiceUsr)
        serveur.setPwd(_AdxServicePwd)
        sadfsq = New SadFsq(serveur, cfg)

        'On commence le script par un echo des que le script est lance sinon 
        'la premiere commande sadfsq sera executee deux fois
        randomUnixVarName = Config.RANDOM_GENERATOR.Next().ToString()
        ' Echo writes a one-line wrapper, for example /tmp/startadxd12345, containing
        ' "<dir>/tmp/startadxd &"; the escaped \& makes echo write the & instead of backgrounding
        ' itself. The wrapper is made executable, .profile is sourced from _AdxDir, and the
        ' wrapper runs under nohup with tmp as the working directory.
        cmd = "echo " & _AdxDir & "/tmp/startadxd \& > /tmp/startadxd" & randomUnixVarName & " ; " & _
                "chmod u+x /tmp/startadxd" & randomUnixVarName & "; " & _
                "cd " & _AdxDir & ";" & _
                ". " & _AdxDir & "/.profile;" & _
                "cd tmp;" & _
                "nohup /tmp/startadxd" & randomUnixVarName

        returncode = sadfsq.runUnixCmd(cmd, retourstdout, retourstderr)
        sadfsq.close()

        ' A failure to launch is only a warning, but a launch that then fails the probe returns
        ' "ERR_CANT_START_SERVICE".
        If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
            Tra.warning("Error while starting adxd : " & returncode & ". (LibAdmLornetro.StartAdxdUnix)" & vbCrLf & retourstderr)
            Tra.warning("Error service did not start properly. Try starting service manually on server : " & _AdxName & ". (LibAdmLornetro.StartAdxdNT)")
            Return "WNG_CANT_START_SERVICE"
        Else
            Tra.info("Order to start adxd listener process executed. (LibAdmLornetro.StartAdxdUnix)")

            System.Threading.Thread.Sleep(2000)
            ' The port is set only now, on the same Serveur object that already carries the
            ' service credentials, so the probe targets the runtime listener.
            serveur.setPort(_AdxPort)
            If Not isRuntimeStarted(serveur, cfg) Then
                Tra.warning("Error service did not start properly. Try starting service manually on server : " & _AdxName & ". (LibAdmLornetro.StartAdxdNT)")
                Return "ERR_CANT_START_SERVICE"
            Else
                Tra.info("Start service ok. (LibAdmLornetro.StartAdxdNT)")
                Return "OK"
            End If

        End If


    End Function

    ''' <summary>
    ''' Deletes the service with gessrv -d, passing the uppercased name. The raw reply is returned,
    ''' so stderr output changes only the log level, not the returned code.
    ''' </summary>
    Private Function UninstallGesSrv() As String

        Dim cmd As String
        Dim retourstderr As String
        Dim retourstdout As String
        Dim returncode As String

        cmd = _AdxDir & "\bin\gessrv.exe" & " -d """ & UCase(_AdxName) & """"
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)
        If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
            Tra.error("Error while deleting service : " & returncode & ". (LibAdmLornetro.UninstallGesSrv)" & vbCrLf & retourstderr)
        Else
            Tra.info("Service deletion ok. (LibAdmLornetro.UninstallGesSrv)")
        End If

        Return returncode

    End Function

    ''' <summary>
    ''' Stops the service with net stop. When bRunTimeMustExist is False, a failed stop is ignored
    ''' and the method goes straight to the probe. It returns "OK" only when the runtime port no
    ''' longer answers.
    ''' </summary>
    Private Function StopAdxdNT(ByVal bRunTimeMustExist As Boolean) As String

        Dim serveur As Serveur
        Dim cmd As String
        Dim retourstderr As String
        Dim retourstdout As String
        Dim returncode As String
        Dim comp As CAdxComponent
        Dim runtimePort As String

        cmd = "net stop " & _AdxName
        returncode = _adxAdmAdxInstall.AdxSadfsqCli.runCmd(cmd, retourstdout, retourstderr)

        If bRunTimeMustExist Then
            If Not returncode = AdxServeur.CST_RESPONSE_OK OrElse Not retourstderr = "" Then
                Tra.error("Error while stopping service : " & returncode & ". (LibAdmLornetro.StopAdxdNT)" & vbCrLf & retourstderr)
                Return returncode
            End If
        End If

        'Recuperer le port utilise pour l'output du moteur lorsqu'il a ete stoppe (sinon il n'est pas positionne)
        For Each comp In _adxSolution.Components
            ' The first component in the solution matching name, RUNTIME family, uppercased type
            ' and server supplies the port stored under "runtime.adxd.adxport".
            If comp.Name = _AdxName AndAlso comp.Family = "RUNTIME" AndAlso comp.Type = UCase(_AdxType) AndAlso comp.ServerName = _AdxServer Then
                runtimePort = comp.dictionnaryGet("runtime.adxd.adxport")
                Exit For
            End If
        Next
        ' If no component matched or its stored port is empty, the method falls back to _AdxPort.
        If runtimePort Is Nothing OrElse runtimePort = "" Then
            runtimePort = _AdxPort
        End If

        serveur = ServeurProvider.getServeur(_AdxServer, cfg)
        serveur.setPort(runtimePort)
        ' An exception while probing is treated the same as a runtime that is still running, and
        ' both return "ERROR_CANT_STOP_SERVICE".
        Try
            ' si le serveur s'est stoppe (isRuntimeStarted == false) on retourne OK, sinon il y a une erreur
            If isRuntimeStarted(serveur, cfg) Then
                Tra.error("Error service did not stop. Try stopping service manually on server : " & _AdxName & ". (LibAdmLornetro.StopAdxdNT)")
                Return "ERROR_CANT_STOP_SERVICE"
            End If
        Catch ex As Exception
            Tra.error("Error in checking service status : " & ex.Message & ". (LibAdmLornetro.StopAdxdNT)")
            Return "ERROR_CANT_STOP_SERVICE"
        End Try

        Tra.info("Stop service ok. (LibAdmLornetro.StopAdxdNT)")
        Return "OK"

    End Function

#End Region


End Class
