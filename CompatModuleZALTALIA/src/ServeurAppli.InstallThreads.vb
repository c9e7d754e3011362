' Installs, updates or removes an application runtime as a chain of steps, where each step method
' returns a status string. ThreadScripts handles the main runtime and ThreadImpFld the field
' runtime, choosing steps by product, platform and the _b flags. Before each step the current slot
' of _lstStepState is set to "run" and the progress file is rewritten. StepMaj then records ok,
' warn or ko, rewrites the file again and advances _nCurrStep, throwing on any other status so no
' later step runs. RollbackMain runs when a database step returns an ERR_ status after the main
' runtime was configured in the same run.
Imports System.IO
Imports System.Xml.XPath

Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.AdxComponents
Imports BeldeLix.Console.ModulesCommons
Imports BeldeLix.Console.Traces


Partial Public Class ServeurAppli

    '   ************************************
    '   D E C L A R A T I O N S
    '   ************************************

    '############################
    '###### TRACE FICHIER #######
    '############################

    '####################################################
    '##### FUNCTIONS AND PROCEDURES - SERVER SPECIFIC ###
    '##### N.B. try to fill this part with common     ###
    '##### functions to have a better maintenance     ###
    '##### and compatibility between systems          ###
    '####################################################

    Private Sub ThreadScripts()

        '########################################################################
        '#
        '# Global application installation method
        '#
        '########################################################################

        Dim result As String, FlagMainConfigured As Boolean
        ' _nCurrStep indexes _lstStepState, so slots follow the order of the steps actually
        ' executed, not a fixed list; for example with product BI, _bAdxMain true and _bDrop
        ' false, ConfigureMainRuntime fills slot 0.
        _nCurrStep = 0
        ' Seeding "OK" lets the first guarded step run, since every step is gated on the previous
        ' status.
        result = "OK"
        ' Set only after ConfigureMainRuntime succeeds in this run; the database steps below call
        ' RollbackMain on an ERR_ status only while this is True, so a failed run does not leave
        ' the main runtime marked as configured.
        FlagMainConfigured = False

        '##########################################################################################
        '#### MAIN WEB SERVER
        '##########################################################################################

        If _Produit = "BI" Then
            ' The BI product only configures or deletes the main runtime; scripts, valfil and HTTP
            ' steps are never run for it, whatever the flags say.
            If _bAdxMain And Not _bDrop Then
                ' The gate passes for "OK" in any letter case, or for any status whose first four
                ' characters, upper-cased, are "WNG_": "wng_disk" passes, "ERR_x" does not.
                If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                    ' Marking the slot "run" and writing the progress file before the call lets a
                    ' reader of that file see which step is in progress; StepMaj later replaces
                    ' "run" with the outcome.
                    _lstStepState(_nCurrStep) = "run"
                    createProgressFile()
                    result = ConfigureMainRuntime()
                    StepMaj(result)

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        FlagMainConfigured = True
                    End If
                End If
            End If
            If _bDrop Then
                If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                    _lstStepState(_nCurrStep) = "run"
                    createProgressFile()
                    result = DeleteMainRuntime()
                    StepMaj(result)
                End If
            End If
        Else

            ' The platform test ignores case; any value other than WIN32, WIN64 or UNIX runs no
            ' step at all and leaves _nCurrStep at 0.
            Select Case UCase(_FldPlatform)
                Case "WIN32", "WIN64"

                    If _bAdxMain And Not _bDrop Then
                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = ConfigureMainRuntime()
                            StepMaj(result)

                            If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                                FlagMainConfigured = True
                            End If
                        End If
                    End If

                    ' Script transfer is gated on the generation result, so it only runs once
                    ' generation has produced the scripts.
                    If _bScripts Then

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = GenerationScriptsAppliNT()
                            StepMaj(result)
                        End If

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = TransfertScriptsAppliNT()
                            StepMaj(result)
                        End If

                    End If

                    If _bValfil Then

                        ' Database user creation runs only on a first installation (_bUpdate
                        ' False) and only for the matching _DbType; Oracle and SQL Server are
                        ' tested separately, so at most one of the two steps runs.
                        If (UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_") And UCase(_DbType) = "ORACLE" And Not _bUpdate Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = RunCreateUserMainNT()
                            ' RollbackMain is called before StepMaj because StepMaj throws on the
                            ' ERR_ result and would skip it. Only an "ERR_" prefix triggers the
                            ' rollback; any other failing status reaches StepMaj and throws
                            ' without rollback.
                            If FlagMainConfigured And Left(UCase(result), 4) = "ERR_" Then
                                RollbackMain()
                            End If
                            StepMaj(result)
                        End If

                        If (UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_") And UCase(_DbType) = "SQLSERVER" And Not _bUpdate Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = RunCreateUserSQLMainNT()
                            If FlagMainConfigured And Left(UCase(result), 4) = "ERR_" Then
                                RollbackMain()
                            End If
                            StepMaj(result)
                        End If


                        ' RunValFilMainNT runs for every database type, after any user creation
                        ' above.
                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = RunValFilMainNT()
                            If FlagMainConfigured And Left(UCase(result), 4) = "ERR_" Then
                                RollbackMain()
                            End If
                            StepMaj(result)
                        End If

                    End If

                    If _bConfigHttp Then

                        If (UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_") And _bConfigHttp Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = ConfigureHttpServer()
                            StepMaj(result)
                        End If

                    End If

                    ' Removal deletes the main runtime first, then cleans the application files,
                    ' each step gated on the previous one.
                    If _bDrop Then

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = DeleteMainRuntime()
                            StepMaj(result)
                        End If

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = CleanApplicationFiles()
                            StepMaj(result)
                        End If

                    End If

                ' Same order as on Windows, but only the Oracle user creation exists here; with
                ' SQL Server no user creation step runs before RunValFilMainUnix.
                Case "UNIX"

                    If _bAdxMain And Not _bDrop Then
                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = ConfigureMainRuntime()
                            StepMaj(result)

                            If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                                FlagMainConfigured = True
                            End If
                        End If
                    End If

                    ' Unix uses its own script generation and transfer methods; the step sequence
                    ' matches the Windows branch.
                    If _bScripts Then

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = GenerationScriptsAppliUnix()
                            StepMaj(result)
                        End If

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = TransfertScriptsAppliUnix()
                            StepMaj(result)
                        End If

                    End If

                    If _bValfil Then

                        If (UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_") And UCase(_DbType) = "ORACLE" And Not _bUpdate Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = RunCreateUserMainUnix()
                            If FlagMainConfigured And Left(UCase(result), 4) = "ERR_" Then
                                RollbackMain()
                            End If
                            StepMaj(result)
                        End If

                        ' As on Windows, a valfil failure after a successful main configuration
                        ' resets the main runtime before StepMaj throws.
                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = RunValFilMainUnix()
                            If FlagMainConfigured And Left(UCase(result), 4) = "ERR_" Then
                                RollbackMain()
                            End If
                            StepMaj(result)
                        End If

                    End If

                    If _bConfigHttp Then

                        If (UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_") And _bConfigHttp Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = ConfigureHttpServer()
                            StepMaj(result)
                        End If

                    End If

                    If _bDrop Then

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = DeleteMainRuntime()
                            StepMaj(result)
                        End If

                        If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                            _lstStepState(_nCurrStep) = "run"
                            createProgressFile()
                            result = CleanApplicationFiles()
                            StepMaj(result)
                        End If

                    End If

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Runs the field runtime steps for the platform: with _bValfil, script generation, base run,
    ''' SRF file creation and valfil, in that order, then CreateFolderDef; unlike ThreadScripts it
    ''' never calls RollbackMain.
    ''' </summary>
    Private Sub ThreadImpFld()

        '########################################################################
        '#
        '# Global field application installation method
        '#
        '# Goal : installation of field runtime ...
        '#
        '########################################################################

        Dim result As String
        ' Restarting at 0 means this sequence writes _lstStepState from the first slot again.
        _nCurrStep = 0
        result = "OK"


        Select Case UCase(_FldPlatform)
            Case "WIN32", "WIN64"

                ' Each of the four steps below depends on the previous one's output, so their
                ' order must be kept.
                If _bValfil Then

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = GenScriptsImpFldNT()
                        StepMaj(result)
                    End If

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = RunBaseImpFldNT()
                        StepMaj(result)
                    End If

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = CreateSrfFiles()
                        StepMaj(result)
                    End If

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = RunValfilImpFldNT()
                        StepMaj(result)
                    End If

                End If

                ' CreateFolderDef is outside the _bValfil block, so it runs whenever the status
                ' allows; with _bValfil False it is the only step and takes slot 0.
                If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                    _lstStepState(_nCurrStep) = "run"
                    createProgressFile()
                    result = CreateFolderDef()
                    StepMaj(result)
                End If


            ' Mirrors the Windows branch with Unix-specific script, base and valfil methods;
            ' CreateSrfFiles and CreateFolderDef are shared.
            Case "UNIX"

                If _bValfil Then

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = GenScriptsImpFldUnix()
                        StepMaj(result)
                    End If

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = RunBaseImpFldUnix()
                        StepMaj(result)
                    End If

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = CreateSrfFiles()
                        StepMaj(result)
                    End If

                    If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        result = RunValfilImpFldUnix()
                        StepMaj(result)
                    End If

                End If

                If UCase(result) = "OK" Or Left(UCase(result), 4) = "WNG_" Then
                    _lstStepState(_nCurrStep) = "run"
                    createProgressFile()
                    result = CreateFolderDef()
                    StepMaj(result)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Turns a step status into a slot state, persists it and moves to the next slot, or stops the
    ''' whole sequence by throwing.
    ''' </summary>
    Private Sub StepMaj(ByVal res As String)

        ' Only an exact "OK", ignoring case, counts as success; "OK_DONE" would fall through to
        ' "ko".
        If (UCase(res) = "OK") Then
            _lstStepState(_nCurrStep) = "ok"
        ElseIf (Left(UCase(res), 4) = "WNG_") Then
            _lstStepState(_nCurrStep) = "warn"
        Else
            ' The progress file is written before the throw so the failure is recorded. _nCurrStep
            ' is not advanced, so the ko slot stays the current one, and the exception message is
            ' the step's own status text.
            _lstStepState(_nCurrStep) = "ko"
            createProgressFile()
            Throw New ApplicationException(res)
        End If

        ' The file is written after the state is set, so readers never see the new slot before the
        ' finished one is recorded.
        createProgressFile()
        _nCurrStep = _nCurrStep + 1

    End Sub

    ''' <summary>
    ''' Resets the main runtime component to its pre-run status in both the solution record and the
    ''' runtime's install record, then tries to undo service creation on a first installation; each
    ''' save failure throws with the returned response text.
    ''' </summary>
    Private Sub RollbackMain()
        Dim state As String
        Dim scanOutput As String
        Dim scanState As String
        ' On an update the component goes back to active, since it was running before; on a first
        ' installation it goes back to idle. The state word is used only in the log message.
        If _bUpdate Then
            state = "update"
            Me._adxSolution.ComponentRuntimeMain.Status = CAdxComponentStatus.active
        Else
            state = "idle"
            Me._adxSolution.ComponentRuntimeMain.Status = CAdxComponentStatus.idle
        End If

        Tra.info("Application configuration failed : main runtime installation status will be reset To '" + state + "'. (LibAdmAdonix. RollbackMain)")
        ' The solution is saved before the runtime record so the component XML copied below
        ' carries the reset status.
        Dim bTextReturn As String = Me._Ctrl.SaveSolutionXmlAndJson(Me._adxSolution, Me.cfg)
        If (bTextReturn <> AdxServeur.CST_RESPONSE_OK) Then
            Tra.error("Can't rollback file solution.xml")
            Throw New ApplicationException(bTextReturn)
        End If

        ' Looking for the Adxinstalls of the runtime 
        Dim adxInstallRuntime As CAdxInstall = Nothing
        ' adxInstallRuntime is filled through the ByRef argument; a non-OK response stops the
        ' rollback before it is touched.
        bTextReturn = Me._adxAdmAdxRuntime.getAdxInstall(adxInstallRuntime)
        If (bTextReturn <> AdxServeur.CST_RESPONSE_OK) Then
            Tra.error("Can't rollback file adxinstalls.xml from runtime")
            Throw New ApplicationException(bTextReturn)
        End If

        ' Looking for the corresponding component
        Dim adxCompToChange As IAdxComponent = Nothing
        ' A component matches only when name, family and type all equal the solution's main
        ' runtime; if several match, the last one wins.
        For Each component As IAdxComponent In adxInstallRuntime.Components
            If ((component.Name = Me._adxSolution.ComponentRuntimeMain.Name) _
                        AndAlso (component.Family = Me._adxSolution.ComponentRuntimeMain.Family) _
                        AndAlso (component.Type = Me._adxSolution.ComponentRuntimeMain.Type)) Then
                adxCompToChange = component
            End If
        Next component

        ' Changing the status of the component
        If (adxCompToChange Is Nothing) Then
            Tra.error("Can't rollback file adxinstalls.xml from runtime")
            Throw New ApplicationException(bTextReturn)
        End If
        ' The XML round trip copies the whole solution-side component, including the status set
        ' above, onto the runtime record, so both records agree.
        adxCompToChange.fromXml(Me._adxSolution.ComponentRuntimeMain.toXml())
        ' saving to file
        bTextReturn = Me._adxAdmAdxRuntime.setAdxInstall(adxInstallRuntime)
        If (bTextReturn <> AdxServeur.CST_RESPONSE_OK) Then
            Tra.error("Can't rollback file adxinstalls.xml from runtime")
            Throw New ApplicationException(bTextReturn)
        End If

        ' A service or listener can only be left over from an interrupted first installation, so
        ' nothing is done for updates.
        If (Not Me._bUpdate) Then
            ' trying to delete service if building was interrupted at first installation
            Select Case UCase(Me._FldPlatform)
                Case "WIN32", "WIN64"
                    ' Calls gessrv.exe from the runtime's bin folder with -d and the upper-cased
                    ' runtime name in quotes; output and state come back through scanOutput and
                    ' scanState.
                    bTextReturn = Me._adxAdmAdxRuntime.AdxSadfsqCli.runCmd(Me._AdxDir + "\bin\gessrv.exe -d """ + UCase(Me._AdxName) + """", scanOutput, scanState)
                    ' Failure here only logs a warning and does not throw, so the rollback still
                    ' counts as done and the caller's error is the one reported.
                    If (bTextReturn <> AdxServeur.CST_RESPONSE_OK) _
                        OrElse (scanState <> "") Then
                        Tra.warning("Runtime service may still be existing. Delete runtime service manually using 'gessrv' before re-configuration. (LibAdmAdonix. RollbackMain)")
                    End If
                Case "UNIX"
                    ' On Unix nothing is stopped automatically; the warning leaves the adxd
                    ' listener check to the operator.
                    Tra.warning("Runtime adxd listener might be running. Please check and kill adxd before re-configuration. (LibAdmAdonix. RollbackMain)")
            End Select
        End If

    End Sub

End Class
