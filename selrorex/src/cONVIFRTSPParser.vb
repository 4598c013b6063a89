' Wraps an ONVIF camera's RTSP stream. Attach asks the device's media service for a stream URI
' asynchronously, rewrites the URI's host, then builds a cRTSPParser on it and passes its samples
' out through MediaSample. A one-shot 60 s timer and a periodic 6 h timer both call
' reconnectcallback, which tears everything down and runs attachcore again. The parser's Reset
' event keeps pushing the one-shot timer back. Each request carries a rising sessionid so that
' only the newest completion starts a parser, and timerhandle guards every create, change and
' dispose of the timers.
Imports atscommon
Imports atscommon.cCommon
Imports atscommon.cBitPower
Imports atscommon.mCommon
Imports atscomm.cConvert
Imports atstiming
Imports Microsoft.Web.Services3
Imports dalvenia

Public Class cONVIFRTSPParser

  ''' <summary>
  ''' Raised once for each sample from the inner parser, with the device id the parser supplies.
  ''' </summary>
  Public Event MediaSample(ByVal deviceid As Short, ByVal sample As cSample)

  Private Const HTTP As String = "http://"
  Private Const HTTPS As String = "https://"
  ''' <summary>
  ''' 60000 ms is one minute; the one-shot timer fires only if no parser Reset rearms it within that
  ''' time.
  ''' </summary>
  Private Const STANDARDRECONNECTINTERVAL As Integer = 60000
  ''' <summary>
  ''' 21600000 ms is six hours; this timer repeats and forces a full rebuild on every firing.
  ''' </summary>
  Private Const FORCEDRECONNECTINTERVAL As Integer = 21600000

  Private onvifbrand As Integer
  Private onvifserverid As Short
  Private onvifdeviceid As Short
  Private onvifaddress As String
  Private onvifrtspport As Integer
  Private onvifprofiletoken As String
  Private onvifusername As String
  Private onvifpassword As String
  Private onviftransport As RTPTransport
  Private onvifstartrtpport As Integer
  Private onvifuseaudio As Boolean
  Private onvifhttpport As Integer
  Private onvifhttpsport As Integer
  Private onvifserviceaddress As String
  Private onvifauthtype As Integer

  Private timer As cTimer

  Private onvifurl As String
  Private onvifmedia As MediaBinding
  Private rtspparser As cRTSPParser
  Private sharedmutex As New cSharedMutex

  ''' <summary>
  ''' Starts signaled and is used as a lock, so rtspresethandler cannot rearm a timer while
  ''' detachcore is disposing it.
  ''' </summary>
  Private timerhandle As New Threading.AutoResetEvent(True)
  ''' <summary>
  ''' Both timers share reconnectcallback and can fire on different pool threads, so this serializes
  ''' the rebuilds.
  ''' </summary>
  Private reconnecthandle As New Threading.AutoResetEvent(True)
  ''' <summary>
  ''' Incremented on each attachcore and passed as the async user state, which lets the callback
  ''' spot completions from earlier attempts.
  ''' </summary>
  Private sessionid As Long
  ''' <summary>
  ''' True from construction until Attach, which makes a repeated Detach return at once.
  ''' </summary>
  Private detachedflag As Boolean

  Private standardreconnecttimer As Threading.Timer
  Private forcedreconnecttimer As Threading.Timer

  ''' <summary>
  ''' Only stores the settings; nothing touches the network until Attach. dynamicaddress is appended
  ''' to the host to form the service URL.
  ''' </summary>
  Public Sub New(ByVal brand As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal address As String, ByVal rtspport As Integer, ByVal profiletoken As String, ByVal username As String, ByVal password As String, ByVal transport As RTPTransport, ByVal startrtpport As Integer, ByVal useaudio As Boolean, ByVal timer As cTimer, ByVal httpport As Integer, ByVal httpsport As Integer, ByVal dynamicaddress As String, ByVal authtype As Integer)

    onvifbrand = brand
    onvifserverid = serverid
    onvifdeviceid = deviceid
    onvifaddress = address
    onvifrtspport = rtspport
    onvifprofiletoken = profiletoken
    onvifusername = username
    onvifpassword = password
    onviftransport = transport
    onvifstartrtpport = startrtpport
    onvifuseaudio = useaudio
    onvifhttpport = httpport
    onvifhttpsport = httpsport
    onvifserviceaddress = dynamicaddress

    onvifauthtype = authtype

    Me.timer = timer

    detachedflag = True

  End Sub

  Public Sub Attach()

    sharedmutex.Reset()
    detachedflag = False

    attachcore()

  End Sub

  Public Sub Detach()

    If detachedflag = True Then
      Exit Sub
    End If

    sharedmutex.ReleaseWait()

    detachcore()

    detachedflag = True

  End Sub

  ''' <summary>
  ''' Shared by Detach and reconnectcallback. Handlers are removed before the parser detaches so no
  ''' late sample or reset arrives, and the pending request for the current sessionid is cancelled
  ''' before the timers are disposed.
  ''' </summary>
  Private Sub detachcore()

    'detach rtspparser
    If rtspparser IsNot Nothing Then
      RemoveHandler rtspparser.MediaSample, AddressOf rtspparsermediasamplehandler
      RemoveHandler rtspparser.Reset, AddressOf rtspresethandler
      RemoveHandler rtspparser.Info, AddressOf rtspparserinfohandler
      rtspparser.Detach(False)
    End If

    If onvifmedia IsNot Nothing Then
      Try
        ' The completion callback disposes the binding, so it may already be finished; any
        ' exception here is ignored.
        onvifmedia.CancelAsync(sessionid)
      Catch ex As Exception
        'ok
      End Try
    End If

    timerhandle.WaitOne()

    If standardreconnecttimer IsNot Nothing Then
      ' Change(-1,-1) stops further firings before Dispose, and the field is cleared so
      ' rtspresethandler sees Nothing.
      standardreconnecttimer.Change(-1, -1)
      standardreconnecttimer.Dispose()
      standardreconnecttimer = Nothing
    End If
    If forcedreconnecttimer IsNot Nothing Then
      forcedreconnecttimer.Change(-1, -1)
      forcedreconnecttimer.Dispose()
      forcedreconnecttimer = Nothing
    End If

    timerhandle.Set()

  End Sub

  Private Sub attachcore()

    Dim publicaddress As String = ""
    ' Only publicaddress, filled ByRef from onvifaddress, is used below.
    Dim publicport As Integer = GetNetworkPort(onvifaddress, publicaddress)

    'create onvif media binding and async getstreamuri
    onvifmedia = New MediaBinding
    If ishttpsused() = False Then
      If onvifserviceaddress.StartsWith(":") = False Then
        onvifmedia.Url = "http://" & onvifaddress & onvifserviceaddress
      Else
        onvifmedia.Url = "http://" & publicaddress & onvifserviceaddress
      End If
    Else
      If onvifserviceaddress.StartsWith(":") = False Then
        onvifmedia.Url = HTTPS & publicaddress & ":" & atscomm.cConvert.ToString(onvifhttpsport) & onvifserviceaddress
      Else
        onvifmedia.Url = HTTPS & publicaddress & onvifserviceaddress
      End If
    End If
    onvifmedia.PreAuthenticate = True
    onvifmedia.Proxy = Nothing
    onvifmedia.Timeout = 10000
    ' WS-Security and credentials are added only when both the user name and the password are
    ' non-empty.
    If onvifusername <> "" And onvifpassword <> "" Then authenticateprotocol(onvifmedia, onvifusername, onvifpassword, onvifauthtype)

    Dim setup As New StreamSetup
    setup.Stream = StreamType.RTPUnicast

    Dim transporttype As New Transport

    'the following line is temporarily added because some onvif servers do not dynamically respond to the transport type (tcp/udp) request message
    'so transport needs to be fixed (tcp or udp) at server setup
    Dim tunnel As Transport = Nothing

    ' transport is a bit mask. The UDP bit wins; otherwise RTSP is used, or HTTP when the
    ' RTSPOVERHTTP bit is also set.
    If (onviftransport And RTPTransport.RTPOVERUDP) > 0 Then
      transporttype.Protocol = TransportProtocol.UDP
    Else
      transporttype.Protocol = TransportProtocol.RTSP

      If (onviftransport And RTPTransport.RTSPOVERHTTP) > 0 Then
        'this portion of the code can never run, because when the application obtains the setting to encapsulate over TCP (for example the reading from SQL server of device
        'settings), then the code above that tests for UDP sets the transport type to UDP only, and therefore the tcp transport is never set

        transporttype.Protocol = TransportProtocol.HTTP

      End If

    End If

    transporttype.Tunnel = tunnel
    setup.Transport = transporttype

    AddHandler onvifmedia.GetStreamUriCompleted, AddressOf onvifmediagetstreamuricallback

    ' Both timers start before the request, so a request that fails or never answers still leads
    ' to a retry after 60 s.
    standardreconnecttimer = New Threading.Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, -1)
    forcedreconnecttimer = New Threading.Timer(AddressOf reconnectcallback, Nothing, FORCEDRECONNECTINTERVAL, FORCEDRECONNECTINTERVAL)

    sessionid += 1

    Try
      onvifmedia.GetStreamUriAsync(setup, onvifprofiletoken, sessionid)
    Catch ex As System.Exception
      ' A synchronous failure becomes a cancelled completion, so the callback still unhooks and
      ' disposes the binding.
      Dim ee As New dalvenia.GetStreamUriCompletedEventArgs(Nothing, Nothing, True, sessionid)
      onvifmediagetstreamuricallback(onvifmedia, ee)
    End Try

  End Sub

  ''' <summary>
  ''' The binding is always unhooked and disposed first, whatever the result, because every
  ''' attachcore creates a new one.
  ''' </summary>
  Private Sub onvifmediagetstreamuricallback(ByVal sender As Object, ByVal e As GetStreamUriCompletedEventArgs)

    Dim onvifmedia As MediaBinding = CType(sender, MediaBinding)
    RemoveHandler onvifmedia.GetStreamUriCompleted, AddressOf onvifmediagetstreamuricallback
    onvifmedia.Dispose()

    If e.Cancelled Or Not (e.Error Is Nothing) Then Exit Sub

    Try
      ' Reading Result can throw when the completion carries an error, so the check is wrapped.
      If e.Result Is Nothing Then Exit Sub
    Catch ex As System.Exception
      Exit Sub
    End Try

    If e.Result.Uri Is Nothing Then Exit Sub

    If e.Result.Uri = "" Then Exit Sub

    ' A non-rtsp URI is accepted only when the RTSPOVERHTTP bit is set and the URI is http.
    If Not e.Result.Uri.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) Then
      If (onviftransport And RTPTransport.RTSPOVERHTTP) <> RTPTransport.RTSPOVERHTTP Then Exit Sub
      If Not e.Result.Uri.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then Exit Sub
    End If

    onvifurl = e.Result.Uri

    Dim streamuri As System.Uri
    Try
      streamuri = New Uri(onvifurl)
    Catch ex As System.Exception
      Exit Sub
    End Try

    If streamuri.Scheme = "" Or Uri.SchemeDelimiter = "" Then Exit Sub

    Dim publicaddress As String = ""
    Dim publicport As Integer = GetNetworkPort(onvifaddress, publicaddress)

    If (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP Then
      onvifurl = streamuri.Scheme & Uri.SchemeDelimiter & onvifaddress & mIfS(streamuri.PathAndQuery = "", "/", streamuri.PathAndQuery)
    Else
      onvifurl = streamuri.Scheme & Uri.SchemeDelimiter & publicaddress & mIfS(streamuri.Port > 0, ":" & atscomm.cConvert.ToString(streamuri.Port), "") & mIfS(streamuri.PathAndQuery = "", "/", streamuri.PathAndQuery)
    End If

    ' When the mutex cannot be taken, no parser is created for this completion.
    If sharedmutex.TryEnter() = False Then Exit Sub

    ' A completion from an older attachcore has a smaller user state than sessionid and is
    ' dropped, so only the latest request starts a parser.
    If e.UserState < sessionid Then
      sharedmutex.Leave()
      Exit Sub
    End If

    'create and start video rtspparser
    rtspparser = New cRTSPParser(onvifbrand, onvifserverid, onvifdeviceid, onvifurl, onvifrtspport, onvifusername, onvifpassword, onviftransport, onvifstartrtpport, onvifuseaudio, timer, True, onvifhttpport, onvifhttpsport, "SET_PARAMETER", "", False, False)
    AddHandler rtspparser.MediaSample, AddressOf rtspparsermediasamplehandler
    AddHandler rtspparser.Reset, AddressOf rtspresethandler
    AddHandler rtspparser.Info, AddressOf rtspparserinfohandler
    rtspparser.Attach()

    sharedmutex.Leave()

  End Sub

  ''' <summary>
  ''' Info messages from the parser are received and discarded.
  ''' </summary>
  Private Sub rtspparserinfohandler(ByVal data As String)
  End Sub

  Private Function ishttpsused() As Boolean
    Return onvifhttpsport > 0
  End Function

  Private Sub rtspparsermediasamplehandler(ByVal deviceid As Short, ByVal sample As cSample)
    RaiseEvent MediaSample(deviceid, sample)
  End Sub

  ''' <summary>
  ''' Each parser reset rearms the one-shot timer for another full 60 s. It is skipped when
  ''' detachcore has already set the timer to Nothing.
  ''' </summary>
  Private Sub rtspresethandler()
    timerhandle.WaitOne()
    If standardreconnecttimer IsNot Nothing Then standardreconnecttimer.Change(STANDARDRECONNECTINTERVAL, -1)
    timerhandle.Set()
  End Sub

  ''' <summary>
  ''' Skips the rebuild when the mutex cannot be taken; otherwise it runs detachcore then attachcore
  ''' under reconnecthandle, which gives a new sessionid and new timers.
  ''' </summary>
  Private Sub reconnectcallback(ByVal state As Object)
    If sharedmutex.TryEnter() = False Then Exit Sub
    reconnecthandle.WaitOne()
    detachcore()
    attachcore()
    reconnecthandle.Set()
    sharedmutex.Leave()
  End Sub

  ''' <summary>
  ''' Type 1 sends the password as plain text and type 2 sends it hashed in a UsernameToken. Any
  ''' other type returns without setting credentials or a policy. For types 1 and 2, a
  ''' NetworkCredential is also set alongside the policy, which holds only this one assertion.
  ''' </summary>
  Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)

    Dim usertoken As Microsoft.Web.Services3.Security.Tokens.UsernameToken
    Select Case type
      Case 1
        usertoken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendPlainText)
      Case 2
        usertoken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed)
      Case Else
        Exit Sub
    End Select

    Dim usernametokenassertion As New cSecurityAssertion(usertoken)

    Dim securitypolicy As New Design.Policy(New Design.PolicyAssertion() {})
    protocol.Credentials = New System.Net.NetworkCredential(username, password)

    securitypolicy.Assertions.Add(CType(usernametokenassertion, Design.PolicyAssertion))
    protocol.SetPolicy(securitypolicy)

  End Sub

End Class
