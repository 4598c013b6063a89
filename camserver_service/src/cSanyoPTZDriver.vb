' Drives a PTZ camera over HTTP by turning pan/tilt, zoom, preset and auto-track requests into CGI
' query strings and sending them asynchronously on pool threads. openurl2 builds each
' HttpWebRequest and, by its traced2 code, hands it to one of four core methods. The pan-tilt and
' zoom paths end in continuewithpantiltcommands or continuewithzoomcommands whether the request
' succeeds, fails or is aborted, so the base class can move on to its next queued command. A timer
' fetches the index page after construction and then periodically to harvest a NOBSESS cookie,
' which is stored under nobsesshandle and sent with the auto-track request.
Imports System.Net
Imports System.Threading
Imports atscomm

Public Class cSanyoPTZDriver
    Inherits cBasePTZDriver    'implements everything for Sanyo PTZ camera


    'constants
    Private Const NORMALTIMEOUT As Integer = 1500
    ''' <summary>
    ''' Timeout in milliseconds for stop commands and for preset, auto-track and cookie requests;
    ''' its value also marks a pan-tilt or zoom command as a stop, which lets it past the TIMEFILTER
    ''' check.
    ''' </summary>
    Private Const ZEROTIMEOUT As Integer = 3000
    ''' <summary>
    ''' Window, in the units of timer.GetRelativeTimeStamp, within which a non-stop pan-tilt or zoom
    ''' command after the last sent command is dropped.
    ''' </summary>
    Private Const TIMEFILTER As Long = 300 * 1000
    ''' <summary>
    ''' Divisor mapping a pan or tilt magnitude to camera speed steps 0 to 7 in convertpantiltspeed.
    ''' </summary>
    Private Const PANTILTINTERVAL As Single = 12.5 'speed steps
    ''' <summary>
    ''' Divisor mapping a zoom magnitude to camera speed steps 1 to 4 in convertzoomspeed.
    ''' </summary>
    Private Const ZOOMINTERVAL As Single = 25.0 'speed steps
    ''' <summary>
    ''' First cookie fetch runs this many milliseconds after construction; openurl2 also uses the
    ''' same value as the per-host connection limit.
    ''' </summary>
    Private Const NOBSESSGETINTERVAL1 As Integer = 100
    ''' <summary>
    ''' Period in milliseconds between later cookie fetches.
    ''' </summary>
    Private Const NOBSESSGETINTERVAL2 As Integer = 70000

    'commands
    Private Const COMMANDPTZ As String = "/cgi-bin/opecmd.cgi?ope=51&"
    Private Const COMMANDSETPRESET As String = "/cgi-bin/opecmd.cgi?ope=8&registration="
    Private Const COMMANDGOTOPRESET As String = "/cgi-bin/opecmd.cgi?ope=11&execution="
    Private Const COMMANDAUTOTRACK As String = "/cgi-bin/pan_tilt.cgi?auto_pursuit="
    Private Const COMMANDNOBSESS As String = "/index.html"

    'variables
    Private netcred As NetworkCredential
    ''' <summary>
    ''' Scheme and host prefix from the base class; each CGI path is appended to it in openurl2.
    ''' </summary>
    Private fulladdress As String
    ''' <summary>
    ''' Stamp of the last pan-tilt or zoom command actually sent; both kinds share it, so a zoom can
    ''' filter a following pan and the reverse.
    ''' </summary>
    Private lastcommandstamp As Long
    Private commandstamp As Long
    ''' <summary>
    ''' Session value parsed from the last usable Set-Cookie; written by nobsessresponsecallback and
    ''' read by getcustomheaders, both under nobsesshandle.
    ''' </summary>
    Private nobsessvalue As String 'store NOBSESS value from camera
    ''' <summary>
    ''' Used as a lock: created signalled, so the first WaitOne passes, and every WaitOne is paired
    ''' with a Set after the value is touched.
    ''' </summary>
    Private nobsesshandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Created stopped; the constructor starts it once fulladdress and netcred are set, because its
    ''' callback needs both.
    ''' </summary>
    Private nobsesstimer As New Threading.Timer(AddressOf nobsesstimercallback, Nothing, Threading.Timeout.Infinite, _
                                         Threading.Timeout.Infinite)

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, usessl As Integer)
        MyBase.New(address, 0, username, password, True, usessl, False)

        fulladdress = getfulladdress("")

        ' Credentials are attached only when either part is non-empty; otherwise requests go out
        ' without authentication.
        If username <> "" Or password <> "" Then
            netcred = New NetworkCredential(username, password)
        Else
            netcred = Nothing
        End If

        ' First cookie fetch after 100 ms, then every 70 seconds until Close.
        nobsesstimer.Change(NOBSESSGETINTERVAL1, NOBSESSGETINTERVAL2)
    End Sub

    'Close. Public
    Public Overrides Sub Close()
        'stop the timer
        nobsesstimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        ' After disposal the timer fires no more, so the cookie is no longer refreshed.
        nobsesstimer.Dispose()

    End Sub

    'sendnextptzcommand. Protected Overrides
    Protected Overrides Sub sendnextptzcommand()

    End Sub

    'sendnextpantiltcommand. Protected Overrides
    Protected Overrides Sub sendnextpantiltcommand()
        Dim page As String = COMMANDPTZ
        Dim isnowaiting As Integer
        Dim timeout As Integer = NORMALTIMEOUT

        If (pantiltcommand.type > 0) Then
            ' Builds cmd from the signs of pan and tilt; speeds are added only for a move, so a
            ' stop sends cmd alone.
            page += "cmd=" & cConvert.ToString(getpantiltcommand(pantiltcommand.value1, pantiltcommand.value2))
            'suc_speed not needed, removed
            If (pantiltcommand.value1 <> 0) OrElse (pantiltcommand.value2 <> 0) Then page += "&p_speed=" & cConvert.ToString(convertpantiltspeed(pantiltcommand.value1)) & _
                "&t_speed=" & cConvert.ToString(convertpantiltspeed(pantiltcommand.value2))
            pantiltcommand.type = 0
            isnowaiting = 1
            ' A zero pan and zero tilt is a stop; it gets the longer timeout and is never dropped
            ' by the time filter below.
            If pantiltcommand.value1 = 0 And pantiltcommand.value2 = 0 Then timeout = ZEROTIMEOUT
            ' A non-stop command within TIMEFILTER of the last sent one ends here with its type
            ' already reset, so it is consumed without a request and without setting the pending
            ' flag. A stop always passes and restarts the window.
            commandstamp = timer.GetRelativeTimeStamp()
            'This part makes sure a zero command does not cancel a following command.
            If timeout = NORMALTIMEOUT AndAlso commandstamp - lastcommandstamp < TIMEFILTER Then
                Exit Sub
            Else
                lastcommandstamp = commandstamp
                ' The pending flag is set before sending; traced code 1 routes completion to
                ' continuewithpantiltcommands.
                pendingpantiltcommand.type = isnowaiting
                openurl2(page, timeout, 1, False)
            End If
        End If
    End Sub

    'sendnextzoomcommand. Protected Overrides
    Protected Overrides Sub sendnextzoomcommand()
        Dim page As String = COMMANDPTZ
        Dim isnowaiting As Integer
        Dim timeout As Integer = NORMALTIMEOUT

        If (zoomcommand.type > 0) Then
            ' Zoom direction comes from the sign only; z_speed is added only for a non-zero value,
            ' so a stop sends cmd alone.
            page += "cmd=" & cConvert.ToString(getzoomcommand(zoomcommand.value1))
            If zoomcommand.value1 <> 0 Then page += "&z_speed=" & cConvert.ToString(convertzoomspeed(zoomcommand.value1))
            zoomcommand.type = 0
            isnowaiting = 1
            If zoomcommand.value1 = 0 Then timeout = ZEROTIMEOUT
            ' Same filter as pan-tilt, sharing lastcommandstamp: a non-zero zoom soon after any
            ' sent command is consumed and not sent.
            commandstamp = timer.GetRelativeTimeStamp()
            'This part makes sure a zero command does not cancel the next command.
            If timeout = NORMALTIMEOUT AndAlso commandstamp - lastcommandstamp < TIMEFILTER Then
                Exit Sub
            Else
                lastcommandstamp = commandstamp
                pendingzoomcommand.type = isnowaiting
                ' Traced code 2 routes completion to continuewithzoomcommands.
                openurl2(page, timeout, 2, False)
            End If
        End If
    End Sub

    'sendsetpresetcommand. Protected Overrides
    Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
        ' presettype is not used; only the id goes into the query.
        Dim page As String = COMMANDSETPRESET & cConvert.ToString(presetid)

        ' Untraced: the result is ignored and no continuation runs.
        openurl2(page, ZEROTIMEOUT, 0, False)
    End Sub

    'sendgotopresetcommand. Protected Overrides
    Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)
        ' presettype and speed are ignored; the camera gets only the preset id.
        Dim page As String = COMMANDGOTOPRESET & cConvert.ToString(presetid)

        openurl2(page, ZEROTIMEOUT, 0, False)
    End Sub

    'senddeletepresetcommand. Protected Overrides
    Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
        'not supported

    End Sub

    'sendautotrackingcommand. Protected Overrides
    Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)
        ' Only request that sends the NOBSESS cookie header; it is omitted if no cookie has been
        ' harvested yet.
        Dim page As String = COMMANDAUTOTRACK & cConvert.ToString(state)

        openurl2(page, ZEROTIMEOUT, 0, True)
    End Sub

    'sendpatrollingcommand. Protected Overrides
    Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)
        'not supported

    End Sub

    'getpantiltcommand. Private
    Private Function getpantiltcommand(ByVal panvalue As Integer, ByVal tiltvalue As Integer) As Integer

        ' Zero counts as non-negative, so a pure pan or tilt falls into a diagonal code: pan 50,
        ' tilt 0 gives 3; pan -50, tilt 0 gives 1; pan 0, tilt -20 gives 8.
        If panvalue = 0 And tiltvalue = 0 Then Return 12
        If panvalue >= 0 Then
            If tiltvalue >= 0 Then
                Return 3
            Else
                Return 8
            End If
        Else
            If tiltvalue >= 0 Then
                Return 1
            Else
                Return 6
            End If
        End If

    End Function

    'getzoomcommand. Private
    Private Function getzoomcommand(ByVal zoomvalue As Integer) As Integer

        If zoomvalue = 0 Then
            Return 11
        ElseIf zoomvalue > 0 Then
            Return 9
        Else
            Return 10
        End If

    End Function

    'convertpantiltspeed. Private
    Private Function convertpantiltspeed(ByVal value As Integer) As Integer

        ' Int truncates: 10 gives 0, 40 gives 3 (3.2), and 100 gives 8, capped to 7. Both signs
        ' give the same speed, since direction is carried by cmd.
        convertpantiltspeed = Int(Math.Abs(value) / PANTILTINTERVAL)
        If convertpantiltspeed > 7 Then convertpantiltspeed = 7

    End Function

    'convertzoomspeed. Private
    Private Function convertzoomspeed(ByVal value As Integer) As Integer

        ' Adding 1 makes the smallest non-zero zoom speed 1: 10 gives 1, 30 gives 2 (1.2 + 1), and
        ' 100 gives 5, capped to 4.
        convertzoomspeed = Int(Math.Abs(value) / ZOOMINTERVAL) + 1
        If convertzoomspeed > 4 Then convertzoomspeed = 4

    End Function

    'openurl2. private
    Private Sub openurl2(ByVal page As String, ByVal timeout As Integer, ByVal traced2 As Integer, _
                                    ByVal usecustomheader As Boolean)
        ' traced2 picks the completion path: 0 ignores the result, 1 and 2 continue the pan-tilt
        ' or zoom queue, and 3 parses the session cookie.
        Dim header As WebHeaderCollection
        Dim pageaddress As String
        Dim uri As Uri
        Dim request As HttpWebRequest

        pageaddress = fulladdress & page
        Try
            uri = New Uri(pageaddress)
        Catch ex As UriFormatException
            ' A traced command still completes, on a pool thread, as the caller may hold ptzhandle.
            If traced2 = 1 Then ThreadPool.UnsafeQueueUserWorkItem(Sub(unused) continuewithpantiltcommands(), Nothing)
            ' Codes 0 and 3 need no continuation and just return on a bad address.
            If traced2 = 2 Then ThreadPool.UnsafeQueueUserWorkItem(Sub(unused) continuewithzoomcommands(), Nothing)
            Exit Sub
        End Try

        'set up request
        request = WebRequest.Create(uri)
        ' PreAuthenticate sends credentials without waiting for a challenge. With no proxy and no
        ' keep-alive, each command opens its own direct connection.
        request.PreAuthenticate = True
        request.Proxy = Nothing
        request.Credentials = netcred
        request.Headers.Add("Cache-Control", "no-cache")
        request.KeepAlive = False
        ' HttpWebRequest.Timeout applies only to synchronous calls; the core methods read it back
        ' to register their own wait for the asynchronous response.
        request.Timeout = timeout

        If usecustomheader Then
            header = getcustomheaders()
            ' Also sets the ServicePoint connection limit for this host to 100, reusing the first
            ' timer delay constant.
            If header IsNot Nothing Then request.Headers.Add(header)
        End If

        'set up connection limit
        If request.ServicePoint.ConnectionLimit <> NOBSESSGETINTERVAL1 Then request.ServicePoint.ConnectionLimit = NOBSESSGETINTERVAL1

        ' Requests start on a pool thread so the caller does not block on connection setup; an
        ' unmatched code sends nothing.
        Select Case traced2
            Case 0
                'openurlfree (do not check return code)
                ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, request)
            Case 1
                'openurlpantilttraced
                ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlpttracedcore, request)
            Case 2
                'openurlztraced
                ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlztracedcore, request)
            Case 3
                'openurlindexpage
                ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlnobsesscore, request)
        End Select

    End Sub

    'openurlfreecore. Private
    Private Sub openurlfreecore(ByVal state As Object)
        ' Fire-and-forget: a failure to start just returns, and only a started request gets a
        ' timeout watch.
        Dim result As IAsyncResult
        Dim request As HttpWebRequest = DirectCast(state, HttpWebRequest)
        Dim ok As Boolean

        'set up asynchronous request
        Try
            ' Any failure to start, web or otherwise, sets ok and ends without a continuation.
            result = request.BeginGetResponse(AddressOf freeresponsecallback, request)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            result = Nothing
            ok = True
        Catch
            result = Nothing
            ok = True
        End Try
        ' The wait fires once; on expiry timeoutcallback aborts the request, which then completes
        ' in freeresponsecallback with an error.
        If ok Then Exit Sub

        'handle timeout
        ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)

    End Sub

    'openurlpttracedcore. Private
    Private Sub openurlpttracedcore(ByVal state As Object)
        ' Like openurlfreecore, but every exit leads to continuewithpantiltcommands, here on a
        ' start failure, otherwise from pttracedresponsecallback after completion or abort.
        Dim result As IAsyncResult
        Dim request As HttpWebRequest = DirectCast(state, HttpWebRequest)
        Dim ok As Boolean

        'set up asynchronous request
        Try
            result = request.BeginGetResponse(AddressOf pttracedresponsecallback, request)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            result = Nothing
            ok = True
        Catch
            result = Nothing
            ok = True
        End Try
        ' A request that never starts gets no callback, so the queue is continued here instead.
        If ok Then
            continuewithpantiltcommands()
            Exit Sub
        End If

        'handle timeout
        ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)

    End Sub

    'openurlztracedcore. Private
    Private Sub openurlztracedcore(ByVal state As Object)
        ' Zoom twin of openurlpttracedcore; any start failure calls continuewithzoomcommands
        ' directly.
        Dim result As IAsyncResult
        Dim request As HttpWebRequest = DirectCast(state, HttpWebRequest)
        Dim ok As Boolean

        'set up asynchronous request
        Try
            result = request.BeginGetResponse(AddressOf ztracedresponsecallback, request)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            result = Nothing
            ok = True
        Catch
            result = Nothing
            ok = True
        End Try
        If ok Then
            continuewithzoomcommands()
            Exit Sub
        End If

        'handle timeout
        ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)

    End Sub

    'openurlnobsesscore. Private
    Private Sub openurlnobsesscore(ByVal state As Object)
        ' Starts the cookie fetch with no timeout watch, so a hung request stays open until the
        ' framework gives up on it.
        Dim result As IAsyncResult
        Dim request As HttpWebRequest = DirectCast(state, HttpWebRequest)
        Dim ok As Boolean

        'set up asynchronous request
        Try
            result = request.BeginGetResponse(AddressOf nobsessresponsecallback, request)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            result = Nothing
            ok = True
        Catch
            result = Nothing
            ok = True
        End Try
        If ok Then Exit Sub

        'no time-out handling

    End Sub

    'pttracedresponsecallback. Private
    Private Sub pttracedresponsecallback(ByVal ar As IAsyncResult)
        ' Runs when the response arrives or the request is aborted; each path calls
        ' continuewithpantiltcommands exactly once, so a failed command never stalls the queue.
        Dim request As HttpWebRequest = DirectCast(ar.AsyncState, HttpWebRequest)
        Dim response As HttpWebResponse = Nothing
        Dim ok As Boolean

        'get response
        Try
            response = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            ok = True
        Catch
            ok = True
        End Try
        If ok Then
            continuewithpantiltcommands()
            Exit Sub
        End If

        'close response
        Try
            response.Close()
        Catch

        End Try

        continuewithpantiltcommands()

    End Sub

    'ztracedresponsecallback. Private
    Private Sub ztracedresponsecallback(ByVal ar As IAsyncResult)
        ' Zoom counterpart of pttracedresponsecallback; on success or error it calls
        ' continuewithzoomcommands once.
        Dim request As HttpWebRequest = DirectCast(ar.AsyncState, HttpWebRequest)
        Dim response As HttpWebResponse = Nothing
        Dim ok As Boolean

        'get response
        Try
            response = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            ok = True
        Catch
            ok = True
        End Try
        If ok Then
            continuewithzoomcommands()
            Exit Sub
        End If

        'close response
        Try
            response.Close()
        Catch

        End Try
        continuewithzoomcommands()

    End Sub

    'freeresponsecallback. Private
    Private Sub freeresponsecallback(ByVal ar As IAsyncResult)
        ' Only closes the response so the connection is freed; the status is not examined.
        Dim request As HttpWebRequest = DirectCast(ar.AsyncState, HttpWebRequest)
        Dim response As HttpWebResponse = Nothing
        Dim ok As Boolean

        'get response
        Try
            response = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            ok = True
        Catch
            ok = True
        End Try
        If ok Then Exit Sub

        'close response
        Try
            response.Close()
        Catch

        End Try

    End Sub

    'nobsessresponsecallback. Private
    Private Sub nobsessresponsecallback(ByVal ar As IAsyncResult)
        ' Reads the first Set-Cookie value, for example "NOBSESS=abc; path=/" gives "abc". Any
        ' failure, a missing prefix or semicolon, or an empty value leaves the stored value as it
        ' was.
        Dim pos1 As Integer
        Dim request As HttpWebRequest = DirectCast(ar.AsyncState, HttpWebRequest)
        Dim response As HttpWebResponse = Nothing
        Dim ok As Boolean
        Dim newnobsessvalue As String

        'get response
        Try
            response = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            'abort
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                End Try
            End If
            ok = True
        Catch
            ok = True
        End Try
        If ok Then Exit Sub

        'get cookies
        Try
            ' The header is read before the response is closed, because it cannot be used after
            ' Close.
            newnobsessvalue = response.Headers.Item("Set-Cookie")
        Catch
            newnobsessvalue = Nothing
        End Try
        If newnobsessvalue Is Nothing Then newnobsessvalue = ""

        'close response
        Try
            response.Close()
        Catch

        End Try

        'get value
        newnobsessvalue = newnobsessvalue.Trim
        If Not newnobsessvalue.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then Exit Sub
        pos1 = newnobsessvalue.IndexOf(";"c)
        If pos1 = -1 Then Exit Sub
        ' Index 8 is the length of "NOBSESS="; pos1 - 8 takes everything up to the first
        ' semicolon.
        newnobsessvalue = newnobsessvalue.Substring(8, pos1 - 8).Trim
        If newnobsessvalue = "" Then Exit Sub
        nobsesshandle.WaitOne()
        nobsessvalue = newnobsessvalue
        nobsesshandle.Set()

    End Sub

    'timeoutcallback. Private
    Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

        ' The second argument is false when the response finished first; only a real expiry aborts
        ' the request.
        If Not timedout Then Exit Sub
        Dim request As HttpWebRequest = DirectCast(state, HttpWebRequest)
        If Not request Is Nothing Then
            Try
                request.Abort()
            Catch
            End Try
        End If

    End Sub

    'nobsesstimercallback. Private
    Private Sub nobsesstimercallback(state As Object)
        ' Runs on a timer thread; code 3 sends the fetch to openurlnobsesscore, and its reply
        ' updates nobsessvalue.
        Dim page As String = COMMANDNOBSESS

        openurl2(page, ZEROTIMEOUT, 3, False)

    End Sub

    'getcustomheaders. Private
    Private Function getcustomheaders() As WebHeaderCollection
        ' Returns Nothing until a cookie has been stored, which the caller treats as no extra
        ' header.
        Dim hdr As WebHeaderCollection

        nobsesshandle.WaitOne()
        hdr = Nothing
        If nobsessvalue <> "" Then
            hdr = New WebHeaderCollection
            hdr.Add(HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";")
        End If
        nobsesshandle.Set()

        Return hdr

    End Function

End Class
