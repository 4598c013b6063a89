#Region " Imports "

Imports System.Net

Imports atscomm.cConvert

Imports atscommon.cCommon

Imports atstiming.cTimer

#End Region

''' <summary>
''' Sends camera commands as Axis CGI requests. It passes ptzatonce True, so pan-tilt and zoom
''' always travel together through sendnextptzcommand in one request.
''' </summary>
Public Class cAxisPTZDriver

	Inherits cBasePTZDriver

#Region " Constants "

	Private Const NORMALTIMEOUT As Integer = 1500
	Private Const ZEROTIMEOUT As Integer = 3000
	''' <summary>
	''' Compared with differences of timer.GetRelativeTimeStamp, so it is in that timer's units.
	''' </summary>
	Private Const TIMEFILTER As Long = 300000

	Private Const COMMANDPORT As String = "camera="
	Private Const COMMANDPTZ As String = "/axis-cgi/com/ptz.cgi?"
	Private Const COMMANDPTZCONFIG As String = "/axis-cgi/com/ptzconfig.cgi?"
	Private Const COMMANDPANTILT As String = "continuouspantiltmove="
	Private Const COMMANDCZOOM As String = "continuouszoommove="
	Private Const COMMANDRZOOM As String = "rzoom="
	Private Const COMMANDSETSERVERPRESET As String = "setserverpresetno="
	Private Const COMMANDSETDEVICEPRESET As String = "setdevicepreset="
	Private Const COMMANDGOTOSERVERPRESET As String = "gotoserverpresetno="
	Private Const COMMANDGOTODEVICEPRESET As String = "gotodevicepreset="
	Private Const COMMANDSPEED As String = "speed="
	Private Const COMMANDAUTOTRACK As String = "/axis-cgi/operator/param.cgi?action=update&AutoTracking.A0.Running="

#End Region

#Region " Members "

	Private cmdptzbase As String
	Private cmdptzconfigbase As String
	Private lastcommandstamp As Long
	Private commandstamp As Long

	Private netcred As NetworkCredential

	Private fulladdress As String

#End Region

#Region " Constructors "

	Public Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal continuouszoom As Boolean, ByVal usessl As Integer)

		MyBase.New(address, port, username, password, continuouszoom, usessl, True)

		fulladdress = getfulladdress("")

		If username <> "" Or password <> "" Then
			netcred = New NetworkCredential(username, password)
		Else
			netcred = Nothing
		End If

		' Needs port, which the base constructor has already stored.
		prebuild()

	End Sub

#End Region

#Region " Commands "

	Protected Overrides Sub sendnextptzcommand()

		Dim cmd As String = cmdptzbase
		Dim timeout As Integer = NORMALTIMEOUT
		Dim numcmd1, numcmd2 As Integer

		'pantilt
		If pantiltcommand.type > 0 Then

			cmd &= COMMANDPANTILT & atscomm.cConvert.ToString(pantiltcommand.value1) & "," & atscomm.cConvert.ToString(pantiltcommand.value2)
			' Clearing the type consumes the command before the throttle check below, so a
			' throttled command is dropped rather than kept for later.
			pantiltcommand.type = 0
			numcmd1 = 1

			'zero-value stop command needs longer timeout, will test server-side version with non-zero command
			If pantiltcommand.value1 = 0 And pantiltcommand.value2 = 0 Then
				timeout = ZEROTIMEOUT
			End If

		End If

		'zoom
		If zoomcommand.type > 0 Then

			If numcmd1 = 1 Then
				cmd = cmd & "&"
			End If

			If continuouszoom Then
				cmd = cmd & COMMANDCZOOM & atscomm.cConvert.ToString(zoomcommand.value1)
			Else
				cmd = cmd & COMMANDRZOOM & atscomm.cConvert.ToString(helprecalculatezoom(zoomcommand.value1))
			End If
			zoomcommand.type = 0
			' The sum stored in pendingptzcommand.type is 1 for pan-tilt only, 2 for zoom only and
			' 3 for both.
			numcmd2 = 2

			'zero-value stop command needs longer timeout, will test server-side version with non-zero command
			If zoomcommand.value1 = 0 Then
				timeout = ZEROTIMEOUT
			End If

		End If

		'the client app continuously sends everything, we limit the speed to avoid bringing down client's pt(z)
		'zero-value stop commands are not filtered even if too soon (to prevent occasional stuttering in client apps)
		commandstamp = timer.GetRelativeTimeStamp()
		' A zero-valued part makes the whole request count as a stop, so it skips the filter and
		' restarts the interval. A dropped command leaves pendingptzcommand.type at 0, so the next
		' call is sent at once if the interval has passed.
		If timeout = NORMALTIMEOUT AndAlso commandstamp - lastcommandstamp < TIMEFILTER Then
			Exit Sub
		Else
			lastcommandstamp = commandstamp
		End If

		'enqueue command(s)
		pendingptzcommand.type = numcmd1 + numcmd2

		' Traced: its response, failure or timeout calls continuewithptzcommands, which clears the
		' pending flag and sends whatever was stored meanwhile.
		openurl(cmd, timeout, True)

	End Sub

	''' <summary>
	''' Not reached here because ptzatonce is True; PanTilt and Zoom both go through
	''' sendnextptzcommand.
	''' </summary>
	Protected Overrides Sub sendnextpantiltcommand()

	End Sub

	Protected Overrides Sub sendnextzoomcommand()

	End Sub

	Protected Overrides Sub sendsetpresetcommand(presetid As Integer, presettype As Integer)

		Dim cmd As String

		If presettype = 0 Then
			cmd = cmdptzconfigbase & COMMANDSETSERVERPRESET & atscomm.cConvert.ToString(presetid)
		Else
			cmd = cmdptzconfigbase & COMMANDSETDEVICEPRESET & atscomm.cConvert.ToString(presetid)
		End If

		openurl(cmd, ZEROTIMEOUT, False)

	End Sub

	Protected Overrides Sub sendgotopresetcommand(presetid As Integer, presettype As Integer, speed As Integer)

		Dim cmd As String

		If presettype = 0 Then
			' Only server presets carry a speed; for device presets the speed argument is not
			' sent.
			cmd = cmdptzbase & COMMANDGOTOSERVERPRESET & atscomm.cConvert.ToString(presetid) & "&" & COMMANDSPEED & atscomm.cConvert.ToString(speed)
		Else
			cmd = cmdptzbase & COMMANDGOTODEVICEPRESET & atscomm.cConvert.ToString(presetid)
		End If

		openurl(cmd, ZEROTIMEOUT, False)

	End Sub

	Protected Overrides Sub senddeletepresetcommand(presetid As Integer, presettype As Integer)

	End Sub

	Protected Overrides Sub sendautotrackingcommand(state As Boolean)

		' Built without cmdptzbase, so no camera= parameter is added.
		Dim cmd As String = COMMANDAUTOTRACK + IIf(state, "yes", "no")

		openurl(cmd, ZEROTIMEOUT, False)

	End Sub

	Protected Overrides Sub sendpatrollingcommand(state As Boolean)

	End Sub

#End Region

#Region " Help Methods "

	Private Sub prebuild()

		Dim portcmd As String

		' Example: port 2 gives "/axis-cgi/com/ptz.cgi?camera=2&"; the trailing "&" lets the
		' command parameter be appended directly. Port 0 or less omits it.
		If port > 0 Then
			portcmd = COMMANDPORT & atscomm.cConvert.ToString(port) & "&"
		Else
			portcmd = ""
		End If

		cmdptzbase = COMMANDPTZ & portcmd
		cmdptzconfigbase = COMMANDPTZCONFIG & portcmd

	End Sub

	Private Sub openurl(page As String, timeout As Integer, traced As Boolean)

		Dim fullurl As String = fulladdress + page
		Dim req As HttpWebRequest
		Dim url As Uri

		Try
			' A URL that fails to parse returns here without sending anything. A traced command still
			' completes, on a pool thread, as the caller may hold ptzhandle.
			url = new Uri(fullurl)
		Catch e As UriFormatException
			If traced Then Threading.ThreadPool.UnsafeQueueUserWorkItem(Sub(unused) continuewithptzcommands(), Nothing)
			Exit Sub
		End Try

		req = System.Net.WebRequest.Create(url)
		' PreAuthenticate lets later requests to the same path send credentials without first
		' waiting for a 401 challenge.
		req.PreAuthenticate = True
		req.Proxy = Nothing
		req.Credentials = netcred
		req.Headers.Add("Cache-Control","no-cache")
		req.KeepAlive = False
		req.Timeout = timeout

		' Raised from the default per-host limit so overlapping untraced requests to the camera
		' are not queued behind each other.
		If req.ServicePoint.ConnectionLimit <> 100 Then
			req.ServicePoint.ConnectionLimit = 100
		End If

		If traced Then
			' Starting the request on the thread pool lets the caller, which may hold ptzhandle,
			' return at once; it also keeps continuewithptzcommands off the caller's thread, where
			' waiting on ptzhandle would deadlock.
			Threading.ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurltracedcore, req)
		Else
			Threading.ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, req)
		End If

	End Sub

	''' <summary>
	''' Every path must end in continuewithptzcommands, here on failure or later in
	''' tracedresponsecallback, or no further pan-tilt or zoom command is sent.
	''' </summary>
	Private Sub openurltracedcore(state As Object)

		Dim ar As IAsyncResult

		Dim req As HttpWebRequest = DirectCast(state, HttpWebRequest)
		Dim exithard As Boolean

		Try
			ar = req.BeginGetResponse(AddressOf tracedresponsecallback,req)
		Catch e As WebException
			'with traced it means we have to confirm a command by receiving an (http) response
			'in case something goes wrong (the driver entering frozen state) we need to trigger a new command
			If e.Response IsNot Nothing
				Try
					e.Response.Close()
				Catch f As Exception
					'just for safety
				End Try
			End If
			ar = Nothing
			exithard = True
		Catch e As Exception
		'just for safety (in case anything unexpected get thrown here)
			ar = Nothing
			exithard = True
		End Try

		If exithard Then
			'"exit hard" = special step out when error occured and command response ie. cycle is broken
			continuewithptzcommands()
		Else
			' HttpWebRequest.Timeout does not apply to BeginGetResponse, so this wait aborts the
			' request after req.Timeout milliseconds; the abort then completes the callback with a
			' WebException.
			Threading.ThreadPool.RegisterWaitForSingleObject(ar.AsyncWaitHandle, AddressOf timeoutcallback, req, req.Timeout, True)
		End If

	End Sub

	''' <summary>
	''' Untraced: used for presets and auto-tracking, never touches the pending flag, so failures
	''' are just dropped.
	''' </summary>
	Private Sub openurlfreecore(state As Object)

		Dim ar As IAsyncResult

		Dim req As HttpWebRequest = DirectCast(state, HttpWebRequest)
		Dim exithard As Boolean

		Try
			ar = req.BeginGetResponse(AddressOf freeresponsecallback,req)
		Catch e As WebException
			'with free we just send and forget to keep things going fast but we have to prevent flooding the driver
			If e.Response IsNot Nothing
				Try
					e.Response.Close()
				Catch f As Exception
					'just for safety
				End Try
			End If
			ar = Nothing
			exithard = True
		Catch e As Exception
		'just for safety (in case anything unexpected get thrown here)
			ar = Nothing
			exithard = True
		End Try

		If exithard Then
			Exit Sub
		Else
			Threading.ThreadPool.RegisterWaitForSingleObject(ar.AsyncWaitHandle, AddressOf timeoutcallback, req, req.Timeout, True)
		End If

	End Sub

	Private Sub tracedresponsecallback(ar As IAsyncResult)

		Dim req As HttpWebRequest = CType(ar.AsyncState,HttpWebRequest)
		Dim resp As HttpWebResponse = Nothing
		Dim exithard As Boolean

		Try
			resp = CType(req.EndGetResponse(ar),HttpWebResponse)
		Catch e As WebException
			'with traced it means we have to confirm a command by receiving an (http) response
			'in case something goes wrong (the driver entering frozen state) we need to trigger a new command
			If e.Response IsNot Nothing
				Try
					e.Response.Close()
				Catch f As Exception
					'just for safety
				End Try
			End If
			exithard = True
		Catch e As Exception
			'just for safety (in case anything unexpected get thrown here)
			exithard = True
		End Try

		If exithard Then
			continuewithptzcommands()
			Exit Sub
		End If

		Try
			' Closing the response releases the connection.
			resp.Close()
		Catch e As Exception
		'just for safety
		End Try

		continuewithptzcommands()

	End Sub

	Private Sub freeresponsecallback(ar As IAsyncResult)

		Dim req As HttpWebRequest = CType(ar.AsyncState,HttpWebRequest)
		Dim resp As HttpWebResponse = Nothing
		Dim exithard As Boolean

		Try
			resp = CType(req.EndGetResponse(ar),HttpWebResponse)
		Catch e As WebException
			'with free we just send and forget to keep things going fast but we have to prevent flooding the driver
			If e.Response IsNot Nothing
				Try
					e.Response.Close()
				Catch f As Exception
					'just for safety
				End Try
			End If
			exithard = True
		Catch e As Exception
			'just for safety (in case anything unexpected get thrown here)
			exithard = True
		End Try

		If exithard Then
			Exit Sub
		End If

		Try
			resp.Close()
		Catch e As Exception
		'just for safety
		End Try

	End Sub

	Private Sub timeoutcallback(state As Object, timedout As Boolean)

		' A signaled wait means the request already completed; only a real timeout needs the
		' abort.
		If Not timedout Then
			Exit Sub
		End If

		Dim req As HttpWebRequest = DirectCast(state, HttpWebRequest)

		If req IsNot Nothing Then
			Try
				req.Abort()
			Catch e As Exception
			'just for safety
			End Try
		End If

	End Sub

	''' <summary>
	''' Example: 50 gives 500, 1200 gives 12000 clamped to 9999, and -2000 gives -9999.
	''' </summary>
	Private Function helprecalculatezoom(value As Integer) As Integer

		Dim i As Integer = value * 10

		If i < -9999 Then
			i = -9999
		End If

		If i > 9999 Then
			i = 9999
		End If

		Return i

	End Function

#End Region

End Class
