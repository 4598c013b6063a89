' Drives a device's relay outputs through SOAP calls on DeviceBinding, and can switch an output
' back after a pulse. A timer started in the constructor asks the device for its relay outputs and
' stores their tokens. It repeats ten minutes after a successful poll and after
' STANDARDRECONNECTINTERVAL after a failed one. ActivateOutput and DeactivateOutput look up the
' token and send an asynchronous state change; for a pulse they register a one-shot thread-pool
' wait whose callback sends the opposite state. Per-output session counters let only the latest
' pulse take effect, with outputhandle guarding the tokens, sessionhandle the counters and
' timerhandle the timer.
Imports System.ComponentModel
Imports atscommon
Imports atscomm
Imports atsvbpower
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Web.Services.Protocols
Imports dalvenia

Public Class cONVIFIOParser

	Inherits cIOParser

	''' <summary>
	''' Holds what a pulse callback needs to undo one switch: the output and token, the session
	''' counter value when the pulse began, and the wait objects the callback releases.
	''' </summary>
	Private Class cOutputState

		Public clientcontext As Short
		Public output As Integer
		Public token As String
		Public sessionid As Long
		Public waitevent As Threading.ManualResetEvent
		Public waithandle As Threading.RegisteredWaitHandle

	End Class

	Private basedynamicaddress As String
	Private baseauthtype As Integer

	''' <summary>
	''' Number of outputs the last successful poll reported; it is zero until then, so any positive
	''' output number is rejected before the first poll completes.
	''' </summary>
	Private outputcount As Integer
	''' <summary>
	''' Relay tokens indexed by output - 1 and replaced as a whole on each successful poll; an entry
	''' stays Nothing when the device returned no entity for that position.
	''' </summary>
	Private outputtokens() As String
	Private outputtimer As Threading.Timer
	''' <summary>
	''' These three AutoResetEvents start signalled and serve as locks: WaitOne enters and Set
	''' leaves.
	''' </summary>
	Private sessionhandle As New Threading.AutoResetEvent(True)
	Private outputhandle As New Threading.AutoResetEvent(True)
	Private timerhandle As New Threading.AutoResetEvent(True)
	''' <summary>
	''' One counter per output, indexed by output - 1. The eight initial slots cover outputs 1 to 8
	''' and grow when a device reports more outputs.
	''' </summary>
	Private activatesessions(7) As Long
	''' <summary>
	''' Counts deactivations per output, so a timed reactivation can tell whether a newer
	''' deactivation happened.
	''' </summary>
	Private deactivatesessions(7) As Long

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal dynamicaddress As String, ByVal authtype As Integer)

		MyBase.New(address, username, password, timeout, usessl, deviceid)

		basedynamicaddress = dynamicaddress
		baseauthtype = authtype

		' The first poll runs after 100 ms with no period; each poll reschedules the timer itself
		' through registeroutputs.
		outputtimer = New Threading.Timer(New Threading.TimerCallback(AddressOf outputtimercallback), Nothing, 100, Threading.Timeout.Infinite)

	End Sub

	''' <summary>
	''' Switches an output on and, when pulse1 is given, off again after pulse1 ms. Example: two
	''' activations of output 3 with pulse 500, made 200 ms apart, raise activatesessions(2) from 4
	''' to 5 and then 6. The first callback compares 5 with 6 and does nothing, so the output goes
	''' off 500 ms after the second call.
	''' </summary>
	Public Overrides Sub ActivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

		Dim token As String = Nothing

		' Checking validity
		outputhandle.WaitOne()
		If output <= outputcount Then token = outputtokens(output - 1)
		outputhandle.Set()
		' For an output beyond outputcount the token is still Nothing, and VB treats Nothing as
		' equal to String.Empty, so the call returns without touching the device.
		If token = String.Empty Then Return

		' The counter is raised and the pulse callback registered under sessionhandle, so a
		' pending callback cannot compare its session ID while the counter changes.
		sessionhandle.WaitOne()

		' Activating output
		activateoutputcore(token)

		' Updating session ID
		activatesessions(output - 1) += 1

		' Performing timed deactivation based on activation session ID
		If pulse1 < Integer.MaxValue Then
			Dim outputstate As New cOutputState
			outputstate.clientcontext = clientcontext
			outputstate.output = output
			outputstate.token = token
			outputstate.sessionid = activatesessions(output - 1)
			outputstate.waitevent = New Threading.ManualResetEvent(False)
			' The event is never set, so the wait always ends by timeout after pulse1 ms;
			' executeOnlyOnce True makes the callback run once.
			outputstate.waithandle = Threading.ThreadPool.RegisterWaitForSingleObject(outputstate.waitevent, New Threading.WaitOrTimerCallback(AddressOf deactivateoutputcallback), outputstate, pulse1, True)
		End If

		sessionhandle.Set()

	End Sub

	''' <summary>
	''' Mirror of ActivateOutput: it switches the output off and, for a pulse, schedules
	''' reactivation, guarded by deactivatesessions.
	''' </summary>
	Public Overrides Sub DeactivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

		Dim token As String = Nothing

		' Checking validity
		outputhandle.WaitOne()
		If output <= outputcount Then token = outputtokens(output - 1)
		outputhandle.Set()
		If token = String.Empty Then Return

		sessionhandle.WaitOne()

		' Deactivating output
		deactivateoutputcore(token)

		' Updating deactivation session ID
		deactivatesessions(output - 1) += 1

		' Performing timed activation based on deactivation session ID
		If pulse1 < Integer.MaxValue Then
			Dim outputstate As New cOutputState
			outputstate.clientcontext = clientcontext
			outputstate.output = output
			outputstate.token = token
			outputstate.sessionid = deactivatesessions(output - 1)
			outputstate.waitevent = New Threading.ManualResetEvent(False)
			outputstate.waithandle = Threading.ThreadPool.RegisterWaitForSingleObject(outputstate.waitevent, New Threading.WaitOrTimerCallback(AddressOf activateoutputcallback), outputstate, pulse1, True)
		End If

		sessionhandle.Set()

	End Sub

	Public Overrides Sub CheckInput(ByVal clientcontext As Short, ByVal inputs() As Integer)

		' No polling-based input checks

	End Sub

	''' <summary>
	''' Returns the default False because no data is parsed here.
	''' </summary>
	Protected Overrides Function checkinputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datalength As Integer, ByVal userdata As Object) As Boolean

		' No polling-based input checks

	End Function

	''' <summary>
	''' Stops and discards the poll timer under timerhandle. registeroutputs checks for Nothing
	''' under the same lock, so a poll finishing after detach does not restart it.
	''' </summary>
	Protected Overrides Sub ondetach()

		timerhandle.WaitOne()
		outputtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
		outputtimer.Dispose()
		outputtimer = Nothing
		timerhandle.Set()

	End Sub

	''' <summary>
	''' Each request uses its own DeviceBinding, which setrelayoutputstatecompletedhandler unhooks
	''' and disposes when the call completes.
	''' </summary>
	Private Sub activateoutputcore(ByVal token As String)

		Dim protocol As New DeviceBinding
		setupsoapclient(protocol)
		AddHandler protocol.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler
		Try
			protocol.SetRelayOutputStateAsync(token, RelayLogicalState.active)
		Catch ex As Exception
			' If starting the async call throws, a cancelled completion goes straight to the
			' handler so the client is still released.
			Dim asynccompletedeventargs As New AsyncCompletedEventArgs(Nothing, True, Nothing)
			setrelayoutputstatecompletedhandler(protocol, asynccompletedeventargs)
		End Try

	End Sub

	Private Sub deactivateoutputcore(ByVal token As String)

		Dim protocol As New DeviceBinding
		setupsoapclient(protocol)
		AddHandler protocol.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler
		Try
			protocol.SetRelayOutputStateAsync(token, RelayLogicalState.inactive)
		Catch ex As Exception
			Dim asynccompletedeventargs As New AsyncCompletedEventArgs(Nothing, True, Nothing)
			setrelayoutputstatecompletedhandler(protocol, asynccompletedeventargs)
		End Try

	End Sub

	''' <summary>
	''' Runs on the timer thread; the result arrives in getrelayoutputscompletedhandler, which also
	''' schedules the next run.
	''' </summary>
	Private Sub outputtimercallback(ByVal state As Object)

		Dim protocol As New DeviceBinding
		setupsoapclient(protocol)
		AddHandler protocol.GetRelayOutputsCompleted, AddressOf getrelayoutputscompletedhandler
		Try
			protocol.GetRelayOutputsAsync()
		Catch ex As Exception
			' A cancelled result is passed on when the call cannot start, so the handler
			' reschedules the poll with the reconnect interval.
			Dim getrelayoutputscompletedeventargs As New GetRelayOutputsCompletedEventArgs(Nothing, Nothing, True, Nothing)
			getrelayoutputscompletedhandler(protocol, getrelayoutputscompletedeventargs)
		End Try

	End Sub

	Private Sub setupsoapclient(ByVal protocol As WebServicesClientProtocol)

		' Set up URL
		Dim nping As String = String.Empty
		cCommon.GetNetworkPort(address, nping)
		If usessl = 0 Then
			If Not basedynamicaddress.StartsWith(":") Then
				protocol.Url = "http://" + address + basedynamicaddress
			Else
				protocol.Url = "http://" + nping + basedynamicaddress
			End If
		Else
			If Not basedynamicaddress.StartsWith(":") Then
				protocol.Url = "https://" + nping + ":" + cConvert.ToString(usessl) + basedynamicaddress
			Else
				protocol.Url = "https://" + nping + basedynamicaddress
			End If
		End If

		' Set up authentication
		protocol.PreAuthenticate = True
		protocol.Proxy = Nothing
		protocol.Timeout = timeout
		' Authentication is added only when both username and password are non-empty.
		If username <> "" And _
			password <> "" Then authenticateprotocol(protocol, username, password, baseauthtype)

	End Sub

	''' <summary>
	''' A cancellation, an error, a missing result or an exception while reading Result reschedules
	''' the poll after STANDARDRECONNECTINTERVAL and keeps the previous tokens.
	''' </summary>
	Private Sub getrelayoutputscompletedhandler(ByVal sender As Object, ByVal e As GetRelayOutputsCompletedEventArgs)

		' Unregister from event
		Dim protocol As DeviceBinding = sender
		RemoveHandler protocol.GetRelayOutputsCompleted, AddressOf getrelayoutputscompletedhandler
		protocol.Dispose()

		' Checking for abort conditions
		If e.Cancelled Or Not e.Error Is Nothing Then
			registeroutputs(STANDARDRECONNECTINTERVAL)
			Return
		Else
			Try
				If e.Result Is Nothing Then
					registeroutputs(STANDARDRECONNECTINTERVAL)
					Return
				End If
			Catch ex As Exception
				registeroutputs(STANDARDRECONNECTINTERVAL)
				Return
			End Try
		End If

		' Fetch new outputs
		outputhandle.WaitOne()
		sessionhandle.WaitOne()
		If UBound(e.Result) > UBound(activatesessions) Then
			ReDim Preserve activatesessions(UBound(e.Result))
			ReDim Preserve deactivatesessions(UBound(e.Result))
		End If
		sessionhandle.Set()
		outputcount = UBound(e.Result) + 1
		' The token table is rebuilt from scratch, so outputs the device no longer reports fall
		' out of range.
		ReDim outputtokens(outputcount - 1)
		For i As Integer = 0 To UBound(e.Result)
			If Not e.Result(i) Is Nothing Then
				outputtokens(i) = CType(e.Result(i), DeviceEntity).token
			End If
		Next
		outputhandle.Set()

		' Register for next run
		registeroutputs(600000)

	End Sub

	Private Sub registeroutputs(ByVal interval As Integer)

		timerhandle.WaitOne()

		' Doublecheck reconnecting settings
		If Not outputtimer Is Nothing Then outputtimer.Change(interval, Threading.Timeout.Infinite)

		timerhandle.Set()

	End Sub

	''' <summary>
	''' Only releases the client; the outcome of the switch is not reported any further.
	''' </summary>
	Private Sub setrelayoutputstatecompletedhandler(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)

		' Unregister from event
		Dim protocol As DeviceBinding = sender
		RemoveHandler protocol.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler
		protocol.Dispose()

		' Checking if successful
		If e.Cancelled Or Not e.Error Is Nothing Then
			Return
		End If

	End Sub

	''' <summary>
	''' Type 1 sends the password as plain text and type 2 sends it hashed in a WS-Security
	''' UsernameToken. Any other type returns before credentials or a policy are set. The same user
	''' and password also become the HTTP NetworkCredential.
	''' </summary>
	Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)

		Dim usernametoken As UsernameToken
		Select Case type
			Case 1
				usernametoken = New UsernameToken(username, password, PasswordOption.SendPlainText)
			Case 2
				usernametoken = New UsernameToken(username, password, PasswordOption.SendHashed)
			Case Else
				Return
		End Select
		Dim securityassertion As New cSecurityAssertion(usernametoken)
		Dim policy As New Policy
		protocol.Credentials = New System.Net.NetworkCredential(username, password)
		policy.Assertions.Add(securityassertion)
		protocol.SetPolicy(policy)

	End Sub

	''' <summary>
	''' Ends a pulse after an activation. The wait objects are freed under sessionhandle, and the
	''' output goes off only if sessionid still equals the counter, meaning no activation came after
	''' the one that scheduled this.
	''' </summary>
	Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

		Dim clientcontext As Short
		Dim output As Integer

		Dim outputstate As cOutputState = state
		clientcontext = outputstate.clientcontext
		output = outputstate.output
		Dim token As String = outputstate.token

		sessionhandle.WaitOne()

		outputstate.waithandle.Unregister(Nothing)
		outputstate.waitevent.Close()

		' Checking if session ID is valid
		If outputstate.sessionid = activatesessions(output - 1) Then
			deactivateoutputcore(token)
		End If

		sessionhandle.Set()

	End Sub

	''' <summary>
	''' Ends a pulse after a deactivation, reactivating the output only when no later deactivation
	''' of it happened.
	''' </summary>
	Private Sub activateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

		Dim clientcontext As Short
		Dim output As Integer

		Dim outputstate As cOutputState = state
		clientcontext = outputstate.clientcontext
		output = outputstate.output
		Dim token As String = outputstate.token

		sessionhandle.WaitOne()

		outputstate.waithandle.Unregister(Nothing)
		outputstate.waitevent.Close()

		' Checking if session ID is valid
		If outputstate.sessionid = deactivatesessions(output - 1) Then
			activateoutputcore(token)
		End If

		sessionhandle.Set()

	End Sub

End Class
