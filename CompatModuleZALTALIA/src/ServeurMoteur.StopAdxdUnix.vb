' Stops the adxd runtime listener on a Unix server over a remote command session, then checks that
' it stopped by probing the listener port. StopAdxdUnix finds the runtime port and probes it with
' isRuntimeStarted. If nothing answers, it returns "OK" at once. Otherwise it opens a SadFsq
' session with the service account, kills the matching adxd processes and probes again. One
' serveur object is retargeted with setPort between steps, so the order of port changes decides
' which endpoint each call reaches.
Imports BeldeLix.Console.Resources

Partial Public Class ServeurMoteur

#Region "GestionServices"

	''' <summary>
	''' Returns "OK" when the listener is already down or stops, and "ERROR_CANT_STOP_SERVICE"
	''' otherwise.
	''' </summary>
	Private Function StopAdxdUnix() As String
		Dim resultat As String
		Dim serveur As BeldeLix.Console.Comm.Client.Serveur = BeldeLix.Console.Comm.ServeurProvider.getServeur(_AdxServer, cfg)
		Dim sADFsq As BeldeLix.Console.Comm.Client.SadFsq
		Dim sTabADxService() As String
		Dim adxService As String
		Dim sStdErr As String
		Dim sSavedPort As String
		Dim spid As String

		Dim sRuntimePort As String = Nothing
		' A component matches only when its name, type, family and server name all equal the
		' runtime descriptor. If several match, the last match's port is kept.
		For Each currentComp As BeldeLix.Console.AdxComponents.IAdxComponent In _adxSolution.Components
			If currentComp.Name = _xmlComposantRuntime.DocumentElement.Attributes("name").InnerText _
			AndAlso currentComp.Type = _xmlComposantRuntime.DocumentElement.Attributes("type").InnerText _
			AndAlso currentComp.Family = _xmlComposantRuntime.DocumentElement.Attributes("family").InnerText _
			AndAlso currentComp.ServerName = _xmlComposantRuntime.SelectSingleNode("/module/component.runtime.servername").InnerText Then
				sRuntimePort = currentComp.dictionnaryGet("runtime.adxd.adxport")
			End If
		Next
		' A missing or empty component port falls back to _AdxPort.
		If sRuntimePort Is Nothing OrElse sRuntimePort = "" Then
			sRuntimePort = _AdxPort
		End If
		'Drop connection to Runtime
		sSavedPort = serveur.getPort()
		serveur.setPort(sRuntimePort)
		If Not isRuntimeStarted(serveur, cfg) Then
			Return "OK"
		End If

		serveur.setPort(sSavedPort)
		serveur.setUser(_AdxServiceUsr)
		serveur.setPwd(_AdxServicePwd)
		sADFsq = New BeldeLix.Console.Comm.Client.SadFsq(serveur.getHostName(), serveur.getPort(), serveur.getUser(), serveur.getPwd(), cfg)

		sTabADxService = New String() {_AdxName, sRuntimePort}
		For Each adxService In sTabADxService
			' Escapes the characters that stay special inside a double-quoted shell string. For
			' example, Nothing becomes "" and a$b reaches grep as a literal a$b.
			Dim sEscapedService As String = If(adxService, "").Replace("\", "\\").Replace("""", "\""").Replace("$", "\$").Replace("`", "\`")
			' The shell turns \\-s into \-s, so grep matches the literal "-s" argument instead of
			' reading it as an option. awk then keeps column 2 of the ps output, which is the PID.
			resultat = sADFsq.runUnixCmd("ps -ef | grep ""adxd"" | grep ""\\-s " & sEscapedService & """ | grep -v ""grep"" | awk '{print $2}'", spid, sStdErr)
			' A failed call or any stderr output ends the loop, and resultat keeps its value for
			' the check after the stop probe.
			If resultat <> BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK Then Exit For
			If sStdErr <> "" Then Exit For
			If spid.Trim() <> "" Then
				resultat = sADFsq.runUnixCmd("kill -9 " & spid.Trim, spid, sStdErr)
				If resultat <> BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK Then Exit For
				If sStdErr <> "" Then Exit For
			End If
		Next
		sADFsq.close()
		' The stop check must reach the runtime listener port, not the saved command port.
		serveur.setPort(sRuntimePort)
		Try
			If isRuntimeStarted(serveur, cfg) Then
				Tra.error("Error service did not stop. Try stopping service manually on server : " & _AdxName & ". (LibAdmAdonix.StopAdxdNT)")
				Return "ERROR_CANT_STOP_SERVICE"
			End If
		Catch ex As Exception
			Tra.error("Error in checking service status : " & ex.Message & ". (LibAdmAdonix.StopAdxdNT)")
			Return "ERROR_CANT_STOP_SERVICE"
		End Try

		If resultat <> BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK Then
			Tra.warning("Error while killing adxd listener process : " & resultat & ". (LibAdmAdonix.StopAdxdUnix)")
			Return "ERROR_CANT_STOP_SERVICE"
		End If
		Tra.info("Order to kill adxd listener process executed. (LibAdmAdonix.StopAdxdUnix)")
		Return "OK"

	End Function

	Private Function isRuntimeStarted(ByVal psrvRuntime As BeldeLix.Console.Comm.Client.Serveur, ByVal pConfig As BeldeLix.Console.Resources.Configuration.Config) As Boolean
		' The listener is assumed started. Only ERR_CONNECT or ERR_CANT_OPEN mark it stopped,
		' while ERR_CANT_LAUNCH and other error replies just log or pass through as started.
		Dim bisStarted As Boolean = True
		Dim sAdxdWhat As New BeldeLix.Console.Comm.Client.AdxdWhat(psrvRuntime.getHostName(), psrvRuntime.getPort(), psrvRuntime.getUser(), psrvRuntime.getPwd(), pConfig)
		Dim sRetWhat As String

		Try
			sRetWhat = sAdxdWhat.AskWhat(BeldeLix.Console.Comm.CommCST.CST_ADXDIR)
			If sRetWhat.StartsWith(BeldeLix.Console.Comm.CommCST.CST_ERR_MESSAGE_PREFIX) Then
				If sRetWhat = "ERR_CANT_LAUNCH" Then
					Tra.warning("Service started but account " & psrvRuntime.getUser() & " could not connect : " & sRetWhat & ". (LibAdmAdonix.StopAdxdNT)")
					Tra.warning("Please check the account " & psrvRuntime.getUser() & "for a valid account !")
				End If
				If sRetWhat = "ERR_CONNECT" OrElse sRetWhat = "ERR_CANT_OPEN" Then
					bisStarted = False
				End If
			Else
				psrvRuntime.PlateForm = sAdxdWhat.PlateForm
			End If
		Finally
			' Exceptions from AskWhat still propagate after the close. The second probe in
			' StopAdxdUnix turns them into ERROR_CANT_STOP_SERVICE.
			sAdxdWhat.close()
		End Try

		Return bisStarted
	End Function

#End Region
End Class
