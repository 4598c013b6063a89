' Drives a network PTZ camera over HTTP by turning the base class's queued pan, tilt, zoom, preset
' and auto-tracking requests into CGI query strings. sendnextptzcommand merges the pending
' pan/tilt and zoom into one directctrl request, drops moving commands that arrive too soon after
' the last one sent, and records which axes are pending. openurl builds each HttpWebRequest and
' hands it to the thread pool. Traced requests call continuewithptzcommands once they finish, fail
' or time out, while free requests are fire-and-forget. A registered wait aborts any request that
' outlives its timeout.
Imports atscomm
Imports System.Net
Imports System.Threading
Imports atscommon.mCommon

Public Class cPanasonicPTZDriver
  Inherits cBasePTZDriver

  ''' <summary>
  ''' Request timeouts in milliseconds, assigned to HttpWebRequest.Timeout: 1500 for moving
  ''' commands, 3000 for stops and preset recall, 6000 for preset set/delete and auto-tracking.
  ''' </summary>
  Private Const NORMALTIMEOUT As Integer = 1500
  Private Const ZEROTIMEOUT1 As Integer = 3000
  Private Const ZEROTIMEOUT2 As Integer = 6000
  ''' <summary>
  ''' Minimum gap, in the units of timer.GetRelativeTimeStamp, between two moving commands; stops
  ''' are not held to it.
  ''' </summary>
  Private Const TIMEFILTER As Int64 = 800000
  ''' <summary>
  ''' Divisors used by convertpantiltspeed and convertzoomspeed.
  ''' </summary>
  Private Const PANTILTINTERVAL As Single = 0.38910505F
  Private Const ZOOMINTERVAL As Single = 20

  'command strings
  Private Const COMMANDPTZ As String = "/cgi-bin/directctrl?"
  Private Const COMMANDPAN As String = "rpan="
  Private Const COMMANDTILT As String = "rtilt="
  Private Const COMMANDZOOM As String = "rzoom="
  Private Const COMMANDSETPRESET As String = "/cgi-bin/camposiset?presetset="
  Private Const COMMANDGOTOPRESET As String = "/cgi-bin/camctrl?preset="
  Private Const COMMANDDELETEPRESET As String = "/cgi-bin/camposiset?presetdel="
  Private Const COMMANDAUTOTRACK As String = "/cgi-bin/camctrl?atmode="

  ''' <summary>
  ''' Stamp of the last PTZ command actually sent; commands dropped by the filter leave it
  ''' unchanged.
  ''' </summary>
  Private lastcommandstamp As Int64
  Private commandstamp As Int64

  ''' <summary>
  ''' Nothing when both username and password are empty, so requests then carry no credentials.
  ''' </summary>
  Private netcred As NetworkCredential
  Private stophack As Boolean
  ''' <summary>
  ''' Prefix for every request URL, computed once in the constructor; openurl appends the CGI path
  ''' to it.
  ''' </summary>
  Private fulladdress As String
  Private portstring As String

#Region "Camera Driver Interface Implementations."

  Public Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal usessl As Integer, ByVal usestophack As Boolean)
    MyBase.New(address, port, username, password, True, usessl, True)

    'precalculate the full address of the camera
    fulladdress = getfulladdress("")
    ' create the network credentials
    If username <> "" Or password <> "" Then
      netcred = New NetworkCredential(username, password)
    Else
      netcred = Nothing
    End If

    stophack = usestophack

    portstring = ""
    ' A port of 0 or less adds no channel parameter; port 2 gives "ch=2", which is appended to
    ' every request.
    If port > 0 Then portstring = "ch=" & cConvert.ToString(port)
  End Sub

  ''' <summary>
  ''' Consumes the pending pan/tilt and zoom commands by resetting their type to 0, so each is sent
  ''' at most once even when the filter below drops it.
  ''' </summary>
  Protected Overrides Sub sendnextptzcommand()
    Dim command As String
    Dim commandtype As Integer = 0
    Dim zerotimeout As Integer
    Dim zoominuse As Integer = 0

    command = COMMANDPTZ
    zerotimeout = NORMALTIMEOUT

    If pantiltcommand.type > 0 Then
      ' Tilt is negated after conversion, so a value2 of 50 becomes rtilt=-128.
      command = command & COMMANDPAN & cConvert.ToString(convertpantiltspeed(pantiltcommand.value1)) & "&" & COMMANDTILT & cConvert.ToString(-convertpantiltspeed(pantiltcommand.value2))
      pantiltcommand.type = 0
      commandtype = 1
      ' A stop gets the longer timeout, which also exempts it from the time filter.
      If pantiltcommand.value1 = 0 And pantiltcommand.value2 = 0 Then zerotimeout = ZEROTIMEOUT1
    End If

    If zoomcommand.type > 0 Then
      If commandtype = 1 Then command = command & "&"
      command = command & COMMANDZOOM & cConvert.ToString(convertzoomspeed(zoomcommand.value1))
      zoomcommand.type = 0
      zoominuse = 2
      If zoomcommand.value1 = 0 Then zerotimeout = ZEROTIMEOUT1
    End If

    commandstamp = timer.GetRelativeTimeStamp

    ' Moving commands that arrive within TIMEFILTER of the last sent command are discarded without
    ' any request.
    If zerotimeout = NORMALTIMEOUT AndAlso commandstamp - lastcommandstamp < TIMEFILTER Then Return

    lastcommandstamp = commandstamp
    ' 1 marks pan/tilt, 2 zoom and 3 both; a zoom-only command gives 0 + 2 = 2.
    pendingptzcommand.type = commandtype + zoominuse

    ' Applies when a pan/tilt part is present and either it or the zoom is a stop. A fixed
    ' rpan=1&rtilt=1 request goes out untraced first, followed by a 200 ms pause before the real
    ' command.
    If stophack AndAlso commandtype = 1 And zerotimeout = ZEROTIMEOUT1 Then
      openurl(COMMANDPTZ & COMMANDPAN & "1" & "&" & COMMANDTILT & "1" & mIfS(portstring = "", "", "&" & portstring), zerotimeout, False)
      Thread.Sleep(200)
    End If

    If portstring <> "" Then command = command & "&" & portstring

    ' Traced, so continuewithptzcommands runs once this request ends.
    openurl(command, zerotimeout, True)
  End Sub

  ''' <summary>
  ''' Pan/tilt is sent together with zoom by sendnextptzcommand, so this override sends nothing.
  ''' </summary>
  Protected Overrides Sub sendnextpantiltcommand()
  End Sub

  Protected Overrides Sub sendnextzoomcommand()
  End Sub

  ''' <summary>
  ''' Preset set and delete use the 6000 ms timeout and are untraced, so they never call
  ''' continuewithptzcommands.
  ''' </summary>
  Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
    Dim executestring As String

    executestring = COMMANDSETPRESET & cConvert.ToString(presetid) & mIfS(portstring = "", "", "&" & portstring)
    openurl(executestring, ZEROTIMEOUT2, False)
  End Sub

  Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)
    Dim executestring As String

    executestring = COMMANDGOTOPRESET & cConvert.ToString(presetid) & mIfS(portstring = "", "", "&" & portstring)
    openurl(executestring, ZEROTIMEOUT1, False)
  End Sub

  Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
    Dim executestring As String

    executestring = COMMANDDELETEPRESET & cConvert.ToString(presetid) & mIfS(portstring = "", "", "&" & portstring)
    openurl(executestring, ZEROTIMEOUT2, False)
  End Sub

  Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)
    Dim executestring As String

    ' True sends atmode=attrack, False sends atmode=off.
    executestring = COMMANDAUTOTRACK & mIfS(state, "attrack", "off") & mIfS(portstring = "", "", "&" & portstring)
    openurl(executestring, ZEROTIMEOUT2, False)
  End Sub

  Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)
  End Sub

#End Region

#Region "Web Request Implementation."

  ''' <summary>
  ''' page is appended to fulladdress unchanged, so it must start with the CGI path and carry its
  ''' own query.
  ''' </summary>
  Private Sub openurl(ByVal page As String, ByVal timeout As Integer, ByVal traced As Boolean)
    Dim fullurl As String
    Dim uri As Uri

    ' create the web address
    fullurl = fulladdress & page
    Try
      uri = New Uri(fullurl)
    Catch ex As UriFormatException
      ' A malformed address means nothing is sent. A traced command still completes, on a pool
      ' thread, as the caller may hold ptzhandle.
      If traced Then ThreadPool.UnsafeQueueUserWorkItem(Sub(unused) continuewithptzcommands(), Nothing)
      Return
    End Try

    ' create the request
    Dim req As HttpWebRequest
    req = HttpWebRequest.Create(uri)

    ' set the necessary parameters
    req.PreAuthenticate = True
    req.Proxy = Nothing
    req.Credentials = netcred
    req.Headers.Add("Cache-Control", "no-cache")
    ' Each request opens a new connection. The service point limit of 100 lets many requests to
    ' the same camera run at once.
    req.KeepAlive = False
    req.Timeout = timeout
    If req.ServicePoint.ConnectionLimit <> 100 Then req.ServicePoint.ConnectionLimit = 100

    If traced Then
      ' BeginGetResponse and the timeout registration run on a pool thread, so the caller returns
      ' without waiting.
      ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurltracedcore, req)
    Else
      ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, req)
    End If
  End Sub

  ''' <summary>
  ''' If BeginGetResponse fails synchronously, no callback will run, so the queue is continued here
  ''' directly.
  ''' </summary>
  Private Sub openurltracedcore(ByVal [state] As Object)
    Dim asyncreq As IAsyncResult
    Dim req As HttpWebRequest = CType([state], HttpWebRequest)
    Dim eh As Boolean

    Try
      asyncreq = req.BeginGetResponse(AddressOf tracedresponsecallback, req)
    Catch exIs As WebException
      If Not exIs.Response Is Nothing Then
        Try
          exIs.Response.Close()
        Catch ex As Exception
        End Try
      End If
      asyncreq = Nothing
      eh = True
    Catch ex As Exception
      asyncreq = Nothing
      eh = True
    End Try

    ' HttpWebRequest.Timeout does not apply to BeginGetResponse, so after a successful begin a
    ' one-shot wait on the async handle calls timeoutcallback if req.Timeout elapses first.
    If eh Then
      continuewithptzcommands()
      Return
    End If

    ' register a callback in the case of a timeout
    ThreadPool.RegisterWaitForSingleObject(asyncreq.AsyncWaitHandle, _
                                           New WaitOrTimerCallback(AddressOf timeoutcallback), _
                                           req, _
                                           req.Timeout, _
                                           True)
  End Sub

  ''' <summary>
  ''' Same flow as openurltracedcore, but it never calls continuewithptzcommands.
  ''' </summary>
  Private Sub openurlfreecore(ByVal [state] As Object)
    Dim asyncreq As IAsyncResult
    Dim req As HttpWebRequest = CType([state], System.Net.HttpWebRequest)
    Dim eh As Boolean

    Try
      asyncreq = req.BeginGetResponse(AddressOf freeresponsecallback, req)
    Catch exIs As WebException
      If Not exIs.Response Is Nothing Then
        Try
          exIs.Response.Close()
        Catch ex As Exception
        End Try
      End If
      asyncreq = Nothing
      eh = True
    Catch ex As Exception
      asyncreq = Nothing
      eh = True
    End Try

    If eh Then Return

    ' register a callback in the case of a timeout
    ThreadPool.RegisterWaitForSingleObject(asyncreq.AsyncWaitHandle, _
                                           New WaitOrTimerCallback(AddressOf timeoutcallback), _
                                           req, _
                                           req.Timeout, _
                                           True)
  End Sub

  ''' <summary>
  ''' Runs for completed and aborted requests alike, and every path calls continuewithptzcommands
  ''' exactly once.
  ''' </summary>
  Private Sub tracedresponsecallback(ByVal ar As IAsyncResult)
    Dim req As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
    Dim resp As HttpWebResponse = Nothing
    Dim eh As Boolean

    ' get the response
    Try
      resp = req.EndGetResponse(ar)
    Catch exIs As WebException
      ' The error response is closed so its connection is released.
      If Not exIs.Response Is Nothing Then
        Try
          exIs.Response.Close()
        Catch ex As Exception
        End Try
      End If
      eh = True
    Catch ex As Exception
      eh = True
    End Try

    If eh Then
      continuewithptzcommands()
      Return
    End If

    ' close it
    Try
      resp.Close()
    Catch ex As Exception
    End Try

    continuewithptzcommands()
  End Sub

  Private Sub freeresponsecallback(ByVal ar As IAsyncResult)
    Dim req As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
    Dim resp As HttpWebResponse = Nothing
    Dim eh As Boolean

    ' get the response
    Try
      resp = req.EndGetResponse(ar)
    Catch exIs As WebException
      If Not exIs.Response Is Nothing Then
        Try
          exIs.Response.Close()
        Catch ex As Exception
        End Try
      End If
      eh = True
    Catch ex As Exception
      eh = True
    End Try

    If eh Then Return

    ' close it
    Try
      resp.Close()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Runs on a pool thread, where timedout is False if the request completed first. Abort makes the
  ''' pending response callback end with a WebException, which the traced callback handles by
  ''' continuing the queue.
  ''' </summary>
  Private Sub timeoutcallback(ByVal [state] As Object, ByVal timedout As Boolean)
    Dim req As HttpWebRequest

    ' don't do anything if the request did not time out
    If timedout = False Then Return

    req = CType([state], HttpWebRequest)
    ' if there is no request then don't do anything
    If req Is Nothing Then Return

    ' abort the request
    Try
      req.Abort()
    Catch ex As Exception
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Divides by PANTILTINTERVAL, truncates toward zero and clamps to ±256: 50 gives 128, -50 gives
  ''' -128, and 100 gives 257, which is clamped to 256.
  ''' </summary>
  Private Function convertpantiltspeed(ByVal value As Integer) As Integer
    Dim finalvalue As Integer

    finalvalue = Fix(value / PANTILTINTERVAL)
    If finalvalue > 256 Then finalvalue = 256
    If finalvalue < -256 Then finalvalue = -256
    Return finalvalue
  End Function

  ''' <summary>
  ''' Divides by 20, truncates toward zero and clamps to ±4: 50 gives 2, 95 gives 4, and -100 gives
  ''' -5, which is clamped to -4.
  ''' </summary>
  Private Function convertzoomspeed(ByVal value As Integer) As Integer
    Dim finalvalue As Integer

    finalvalue = Fix(value / ZOOMINTERVAL)
    If finalvalue > 4 Then finalvalue = 4
    If finalvalue < -4 Then finalvalue = -4
    Return finalvalue
  End Function

End Class
