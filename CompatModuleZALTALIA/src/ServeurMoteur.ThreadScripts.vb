' Runs an ordered list of configuration steps for one engine server, or teardown steps when _bDrop
' is set, and picks the list by _AdxPlatform (WIN32/WIN64 or UNIX). ThreadScripts drives the list
' and StepMaj records each outcome. They share _nCurrStep, the index of the current step, and
' _lstStepState, whose entry at that index moves from "run" to "ok", "warn" or "ko".
' createProgressFile is called around every step so the progress output follows these states. A
' failed step makes StepMaj throw, which ends the list with the failing step still at _nCurrStep.
Partial Public Class ServeurMoteur



    ''' <summary>
    ''' Each step marks the current index "run", calls createProgressFile, does its work and passes
    ''' its result string to StepMaj. StepMaj throws on any result that is neither "OK" nor starts
    ''' with "WNG_", so an error leaves this Sub through that exception. A platform other than
    ''' WIN32, WIN64 or UNIX runs no step.
    ''' </summary>
    Private Sub ThreadScripts()

        ' Indices are given in run order, so a step skipped by its condition takes no index and
        ' later steps move down by one.
        _nCurrStep = 0

        Dim err As String = Nothing
        Dim res As String

        ' Seeding res with "OK" lets the first step pass the same result check as the others.
        res = "OK"
        Select Case UCase(_AdxPlatform)
            Case "WIN32", "WIN64"
                If Not _bDrop Then
                    ' The check ignores case: "ok" passes, and "wng_disk" passes because its first
                    ' four upper-case characters are "WNG_".
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = StopAdxdNT(False)
                        StepMaj(res)
                    End If
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = UninstallGesSrv()
                        StepMaj(res)
                    End If
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = UpdServicesFile()
                        StepMaj(res)
                    End If

                    'GenEnvNT
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenEnvNT()
                        StepMaj(res)
                    End If
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenAdxvolumes()
                        StepMaj(res)
                    End If
                    ' The database step takes one index even when it also runs the Oracle
                    ' authentication, so both results end in a single StepMaj call.
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"

                        createProgressFile()

                        'GenAdcraporaNT / GenAdcrapss7, SqlNetOraAuthent
                        If UCase(_DbType) = "ORACLE" Then
                            res = GenAdcraporaNT()
                        ElseIf UCase(_DbType) = "SQLSERVER" Then
                            res = GenAdcrapss7()
                        End If

                        ' With _bNTiers set, no authentication is done here; for Oracle,
                        ' GenTnsnamesOra runs as its own step below.
                        If Not _bNTiers Then
                            If UCase(_DbType) = "ORACLE" Then
                                If UCase(res) = "OK" Then
                                    ' err goes to SqlNetOraAuthent; this Sub does not read it
                                    ' afterwards.
                                    res = SqlNetOraAuthent(err)
                                    StepMaj(res)
                                ElseIf Left(UCase(res), 4) = "WNG_" Then
                                    ' After a warning the step stays a warning if the
                                    ' authentication succeeds; otherwise its result decides.
                                    Dim resAuth As String = SqlNetOraAuthent(err)
                                    ' Example: GenAdcraporaNT returns "WNG_X" and the
                                    ' authentication returns "OK", so "WNG_X" is recorded as
                                    ' "warn". If the authentication returns "ERR", StepMaj gets
                                    ' "ERR" and throws.
                                    StepMaj(If(UCase(resAuth) = "OK", res, resAuth))
                                Else
                                    ' A failing generator result goes to StepMaj unchanged, which
                                    ' marks it "ko" and throws before any authentication.
                                    StepMaj(res)
                                End If
                            Else
                                StepMaj(res)
                            End If
                        Else
                            StepMaj(res)
                        End If

                    End If
                    'GenTnsnamesOra
                    If (UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_") AndAlso (UCase(_DbType) = "ORACLE") AndAlso _bNTiers Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenTnsnamesOra()
                        StepMaj(res)
                    End If

                    'GenSerial
                    If UCase(_AdxType) = "MAIN" Or UCase(_AdxType) = "TEST" And (UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_") Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenSerial()
                        StepMaj(res)
                    End If

                    'SetupRegistry
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = SetupRegistry()
                        StepMaj(res)
                    End If
                    'CreateSqlOdbc
                    If UCase(_DbType) = "SQLSERVER" And (UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_") Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = CreateSqlOdbc()
                        StepMaj(res)
                    End If

                    ' The service install comes after every configuration step, so it runs only
                    ' once they have all ended "ok" or "warn".
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = InstallGesSrv()
                        StepMaj(res)
                    End If

                Else

                    ' The drop list starts like the install list, stopping and uninstalling the
                    ' service, then cleans the registry and removes files.
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = StopAdxdNT(False)
                        StepMaj(res)
                    End If

                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = UninstallGesSrv()
                        StepMaj(res)
                    End If

                    'Remove lornetro registry
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = CleanRegistryNT()
                        StepMaj(res)
                    End If

                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = RemoveFilesNT()
                        StepMaj(res)
                    End If

                End If

            ' The Unix install list stops the daemon with StopAdxdUnix, regenerates its files and
            ' starts it again as the last step; it has no service uninstall or install step.
            Case "UNIX"
                If Not _bDrop Then
                    'StopAdxd
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = StopAdxdUnix()
                        StepMaj(res)
                    End If

                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = UpdServicesFile()
                        StepMaj(res)
                    End If

                    'GenProfileUnix
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenProfileUnix()
                        StepMaj(res)
                    End If

                    ' Unlike Windows, GenAdxvolumes and the authentication share one step here,
                    ' and the authentication does not depend on _DbType. StepMaj is called once,
                    ' inside the branches below.
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenAdxvolumes()
                        If Not _bNTiers Then
                            If UCase(res) = "OK" Then
                                res = SqlNetOraAuthent(err)
                                StepMaj(res)
                            ElseIf Left(UCase(res), 4) = "WNG_" Then
                                ' As on Windows, a warning from GenAdxvolumes is kept when the
                                ' authentication succeeds; otherwise its result decides.
                                Dim resAuth As String = SqlNetOraAuthent(err)
                                ' Example: "WNG_X" from GenAdxvolumes and "OK" from the
                                ' authentication records "warn".
                                StepMaj(If(UCase(resAuth) = "OK", res, resAuth))
                            Else
                                StepMaj(res)
                            End If
                        Else
                            StepMaj(res)
                        End If
                    End If

                    ' On Unix, GenTnsnamesOra depends only on _bNTiers, not on _DbType.
                    If (UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_") AndAlso _bNTiers Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenTnsnamesOra()
                        StepMaj(res)
                    End If

                    ' GenOracleParamsUnix has no database-type condition and runs on every Unix
                    ' install that gets this far.
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenOracleParamsUnix()
                        StepMaj(res)
                    End If

                    If UCase(_AdxType) = "MAIN" Or UCase(_AdxType) = "TEST" And (UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_") Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = GenSerial()
                        StepMaj(res)
                    End If

                    'StartAdxd
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = StartAdxdUnix()
                        StepMaj(res)
                    End If

                Else

                    'StopAdxd
                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = StopAdxdUnix()
                        StepMaj(res)
                    End If

                    If UCase(res) = "OK" Or Left(UCase(res), 4) = "WNG_" Then
                        _lstStepState(_nCurrStep) = "run"
                        createProgressFile()
                        res = RemoveFilesUnix()
                        StepMaj(res)
                    End If

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Turns a step result into the state at _nCurrStep and moves the index on. Matching ignores
    ''' case: "OK" gives "ok", a result starting with "WNG_" gives "warn", and anything else gives
    ''' "ko".
    ''' </summary>
    Private Sub StepMaj(ByVal res As String)
        If UCase(res) = "OK" Then
            _lstStepState(_nCurrStep) = "ok"
        ElseIf Left(UCase(res), 4) = "WNG_" Then
            _lstStepState(_nCurrStep) = "warn"
        Else
            _lstStepState(_nCurrStep) = "ko"
            ' The "ko" state is written here because the throw skips the final createProgressFile
            ' and the index increment; the result string becomes the exception message.
            createProgressFile()
            Throw New System.ApplicationException(res)
        End If

        createProgressFile()
        ' Only "ok" and "warn" steps move the index on, so after an exception _nCurrStep still
        ' points at the failed step.
        _nCurrStep = _nCurrStep + 1
    End Sub

End Class
