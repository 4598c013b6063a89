' Runs one RTSP client session to a media server and turns the RTP media it receives into sample
' events. Attach builds a cRTSPState and walks it through OPTIONS, DESCRIBE, SETUP and PLAY. The
' commands go over one of three routes: a plain TCP socket, a GET and POST socket pair that
' tunnels RTSP over HTTP, or HttpWebRequest GET and POST streams for HTTPS. Each reply passes
' through parsertspbuffer, and its handlers queue the next command through sendcontrolcommand;
' after the last SETUP the video and audio receivers and their RTCP objects are installed, and
' their samples return through mediasamplehandler. The reconnect timers and the fallback to a
' secondary path all go through reconnectcore, which runs detachcore and then attachcore. Wait
' handles keep parsing, timer changes, connection swaps, receiver setup, keepalives and RTCP sends
' apart across the many asynchronous callbacks.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Security
Imports System.Security.Cryptography
Imports atscommon
Imports atscomm
Imports atstiming
Imports Microsoft.VisualBasic.Strings

Public Class cRTSPParser
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PUBLIC TYPES
    '*** PUBLIC DELEGATES
    Public Delegate Sub InfoEventHandler(ByVal data As String)
    ''' <summary>
    ''' Signature of the MediaSample event. The device id passed is the one given to the
    ''' constructor, and the same id is also written into the sample before it is raised.
    ''' </summary>
    Public Delegate Sub MediaSampleEventHandler(ByVal deviceid As Short, ByVal sample As cSample)
    ''' <summary>
    ''' Signature of Reset. It is raised instead of rearming the built-in watchdog when the
    ''' constructor was given customreconnect = True, so the owner applies its own reconnect policy.
    ''' </summary>
    Public Delegate Sub ResetEventHandler()
    '*** PUBLIC EVENTS
    Public Event MediaSample As MediaSampleEventHandler
    Public Event Reset As ResetEventHandler
    ''' <summary>
    ''' Carries protocol text, status lines and receiver statistics. tryreport raises it only while
    ''' Report(True) is in force.
    ''' </summary>
    Public Event Info As InfoEventHandler
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PRIVATE TYPES
    '*** PRIVATE DELEGATES
    '*** PRIVATE EVENTS
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PUBLIC CONSTANTS
    '*** PRIVATE CONSTANTS
    Private Const RTSPPROTOCOL As String = "rtsp://"
    Private Const HTTPPROTOCOL As String = "http://"
    Private Const RTSPDEFAULTPORT As Integer = 554
    Private Const RTSPVER As String = "RTSP/1.0"
    ''' <summary>
    ''' Receive buffer size when RTP goes over UDP, because the control socket then carries only
    ''' RTSP text.
    ''' </summary>
    Private Const RTSPBUFFERSIZE1 As Integer = 5120
    ''' <summary>
    ''' Larger receive buffer for the other transports, where interleaved media frames share the
    ''' control connection with the RTSP replies.
    ''' </summary>
    Private Const RTSPBUFFERSIZE2 As Integer = 40960
    ''' <summary>
    ''' Cap on collected header text. parsertspbuffer checks the length already gathered (102400
    ''' characters) before it appends a new chunk, and sets parseerror once the cap is exceeded.
    ''' </summary>
    Private Const MAXRESPONSE As Integer = 102400
    Private Const HTTPVER As String = "HTTP/1.0"
    ''' <summary>
    ''' Watchdog period in milliseconds (60 s). The standard timer is one-shot and
    ''' mediasamplehandler pushes it forward, so it fires only after a minute without qualifying
    ''' samples.
    ''' </summary>
    Private Const STANDARDRECONNECTINTERVAL As Integer = 60000
    ''' <summary>
    ''' Period of the forced reconnect: 21 600 000 ms is six hours. It repeats regardless of media
    ''' flow.
    ''' </summary>
    Private Const FORCEDRECONNECTINTERVAL As Integer = 21600000
    ''' <summary>
    ''' Starting value of the MetaDataContext property. It is passed unchanged to the metadata
    ''' callback in extensionhandler.
    ''' </summary>
    Private Const DEFAULTCONTEXT As Short = -2
    ''' <summary>
    ''' Period of the SET_PARAMETER or GET_PARAMETER keepalive timer: 50 000 ms.
    ''' </summary>
    Private Const RTSPKEEPALIVEINTERVAL As Integer = 50000
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PUBLIC ENUMS
    '*** PRIVATE ENUMS
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PUBLIC VARIABLES
    '*** PRIVATE VARIABLES
    Private DELIMITERS As Char() = New Char() {ControlChars.Cr, ControlChars.Lf}
    ''' <summary>
    ''' Token separator for status, CSeq, Content-Length and WWW-Authenticate lines. Empty tokens
    ''' are dropped, so runs of spaces are tolerated.
    ''' </summary>
    Private SPACER As Char() = New Char() {" "c}
    Private metadatacontextproperty As Short = DEFAULTCONTEXT
    ''' <summary>
    ''' Brand number from the constructor. The code compares it with fixed values to add a pause in
    ''' Detach and to turn on extension parsing.
    ''' </summary>
    Private rtspbrand As Integer
    Private rtspserverid As Short
    Private rtspdeviceid As Short
    Private rtspaddress1 As String
    Private rtspport As Integer
    Private rtspusername As String
    Private rtsppassword As String
    Private rtsptransport As RTPTransport
    ''' <summary>
    ''' Four consecutive local ports from startrtpport. Indices 0 and 1 are the video RTP and RTCP
    ''' ports, and 2 and 3 the audio ones, as composetransportline and installreceivers use them.
    ''' </summary>
    Private rtsprtpports As Integer() = New Integer(3) {}
    Private rtspuseaudio As Boolean
    ''' <summary>
    ''' When True, attachcore creates no reconnect timers and mediasamplehandler raises Reset
    ''' instead of rearming the watchdog.
    ''' </summary>
    Private rtspcustomreconnect As Boolean
    Private rtsphttpport As Integer
    ''' <summary>
    ''' A positive HTTPS port together with the tunnelling flag selects the HttpWebRequest path; see
    ''' ishttpsused.
    ''' </summary>
    Private rtsphttpsport As Integer
    ''' <summary>
    ''' Name of the keepalive command, compared with SET_PARAMETER and GET_PARAMETER. An empty
    ''' string creates no keepalive timer, and any other value makes each timer tick do nothing.
    ''' </summary>
    Private rtspkeepalive As String
    ''' <summary>
    ''' Secondary address. Only its path (rtsppath2) is used, on the same host and ports, when the
    ''' server refuses the primary path.
    ''' </summary>
    Private rtspaddress2 As String
    Private rtspparsertpextension As Boolean
    Private rtspusertcpwithhttp As Boolean
    ''' <summary>
    ''' FILETIME stamps (UTC, 100 ns units) for a PLAY range. A zero start requests live play
    ''' instead, and a stop that is not positive leaves the range open.
    ''' </summary>
    Private rtsprangestartstamp As Long
    Private rtsprangestopstamp As Long
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PUBLIC OBJECTS
    '*** PRIVATE OBJECTS
    Private rtsphost As String
    Private rtsppath1 As String
    Private rtsppath2 As String
    Private timer As cTimer
    Private mainstate As cRTSPState
    ''' <summary>
    ''' Set through Report. It gates tryreport and the statistics printed by closereceivers.
    ''' </summary>
    Private reportflag As Boolean
    ''' <summary>
    ''' Held while one received chunk is parsed, so the socket receive callback and the HTTPS read
    ''' callback never run parsertspbuffer at the same time on shared parser state.
    ''' </summary>
    Private datahandle As New AutoResetEvent(True)
    ''' <summary>
    ''' One-shot watchdog that mediasamplehandler rearms. It is created in attachcore and disposed
    ''' in detachcore.
    ''' </summary>
    Private standardreconnecttimer As Timer
    Private forcedreconnecttimer As Timer
    ''' <summary>
    ''' Guards the two reconnect timers between detachcore, which disposes them, and
    ''' mediasamplehandler, which calls Change on them.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' reconnectcore enters this with TryEnter, so a timer-driven reconnect is dropped while it is
    ''' held. Attach resets it, and Detach calls ReleaseWait on it before tearing down.
    ''' </summary>
    Private sharedmutex As New cSharedMutex
    ''' <summary>
    ''' Serialises reconnectcore bodies, so a detach and the attach that follows both finish before
    ''' another reconnect starts.
    ''' </summary>
    Private reconnecthandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Makes Detach idempotent; Attach clears it again.
    ''' </summary>
    Private detached As Boolean
    ''' <summary>
    ''' Keepalive timer. Its state argument is the cRTSPState current at attach time, so each tick
    ''' targets the session it was created for.
    ''' </summary>
    Private parametertimer As Timer
    ''' <summary>
    ''' Set by ProvideMetaData and read by extensionhandler when a brand 5 RTP extension carries
    ''' item type 16.
    ''' </summary>
    Private metadatamaincode As String
    Private metadatacallback As MetaDataCallback
    Private metadataforeigncodes As String()
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** CONSTRUCTORS
    Public Sub New(ByVal brand As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal address1 As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal transport As RTPTransport, ByVal startrtpport As Integer, ByVal useaudio As Boolean, ByVal timer As cTimer, ByVal customreconnect As Boolean, ByVal httpport As Integer, ByVal httpsport As Integer, ByVal keepalive As String, ByVal address2 As String, ByVal parsertpextension As Boolean, Optional ByVal usertcpwithhttp As Boolean = False)
        ' Stores the configuration, splits address1 into host, path and port, and takes the path
        ' of address2. Nothing connects until Attach.
        Me.rtspbrand = brand
        Me.rtspserverid = serverid
        Me.rtspdeviceid = deviceid
        Me.rtspaddress1 = address1
        Me.rtspport = port
        Me.rtspusername = username
        Me.rtsppassword = password
        Me.rtsptransport = transport
        ' Consecutive ports: for example, startrtpport 6000 gives 6000 and 6001 for video RTP and
        ' RTCP, and 6002 and 6003 for audio.
        Me.rtsprtpports(0) = startrtpport
        Me.rtsprtpports(1) = startrtpport + 1
        Me.rtsprtpports(2) = startrtpport + 2
        Me.rtsprtpports(3) = startrtpport + 3
        Me.rtspuseaudio = useaudio
        Me.rtspcustomreconnect = customreconnect
        Me.rtsphttpport = httpport
        Me.rtsphttpsport = httpsport
        Me.rtspkeepalive = keepalive
        Me.rtspaddress2 = address2
        Me.rtspparsertpextension = parsertpextension
        Me.rtspusertcpwithhttp = usertcpwithhttp
        '****
        Me.timer = timer
        '****
        parseaddress1(address1)
        parseaddress2(address2)
    End Sub
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** DESTRUCTORS
    '*** PUBLIC PROPERTIES
    Public Property MetaDataContext As Short
        Get
            Return metadatacontextproperty
        End Get
        Set(ByVal value As Short)
            'The default value is DEFAULTCONTEXT = -2.
            'This parameter can be changed as often as desired,
            'e.g. not only before calling Attach(). This change
            'has an immediate effect.
            metadatacontextproperty = value
        End Set
    End Property
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PUBLIC METHODS
    Public Sub Report(ByVal value As Boolean)
        ' Switches diagnostic output at any time. It takes effect with the next tryreport call.
        Me.reportflag = value
    End Sub
    Public Sub Attach()
        '
        Me.sharedmutex.Reset()
        Me.detached = False
        attachcore(Me.rtspaddress1, Me.rtsppath1)
        '
    End Sub
    Public Sub Detach(ByVal finalclose As Boolean)
        '
        If Me.detached = True Then
            Return
        End If
        ' The mutex step comes first, then the teardown, then the detached flag, so a second
        ' Detach returns at once without touching the closed state.
        Me.sharedmutex.ReleaseWait()
        detachcore()
        ' Only for brand 3, and only when the parser may be attached again, a 250 ms pause follows
        ' the teardown.
        If (finalclose = False) And (Me.rtspbrand = 3) Then
            Thread.Sleep(250)
        End If
        Me.detached = True
        '
    End Sub
    ''' <summary>
    ''' Stores the metadata code and callback used by extensionhandler. The foreign codes are stored
    ''' alongside them.
    ''' </summary>
    Public Sub ProvideMetaData(ByVal datacode As String, ByVal datacallback As MetaDataCallback, ByVal ParamArray foreigndatacodes As String())
        '
        Me.metadatamaincode = datacode
        Me.metadatacallback = datacallback
        Me.metadataforeigncodes = foreigndatacodes
        '
    End Sub
    ''' <summary>
    ''' Call before Attach. sendrtspplay reads both stamps when it builds PLAY, and installreceivers
    ''' passes the start stamp to every receiver it creates.
    ''' </summary>
    Public Sub SetRangeTimes(ByVal starttimestamp As Long, ByVal stoptimestamp As Long)
        '
        Me.rtsprangestartstamp = starttimestamp
        Me.rtsprangestopstamp = stoptimestamp
        '
    End Sub
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** PRIVATE METHODS
    Private Sub parseaddress1(ByVal address As String)
        '
        Dim host As String
        Dim port As Integer
        Dim stringindex As Integer
        '
        stringindex = address.IndexOf("/"c, RTSPPROTOCOL.Length)
        If stringindex = -1 Then
            Me.rtsphost = address.Substring(RTSPPROTOCOL.Length)
            Me.rtsppath1 = ""
        Else
            Me.rtsphost = address.Substring(RTSPPROTOCOL.Length, stringindex - RTSPPROTOCOL.Length)
            Me.rtsppath1 = address.Substring(stringindex)
        End If
        '
        host = ""
        port = cCommon.GetNetworkPort(Me.rtsphost, host)
        If port > 0 Then
            Me.rtsphost = host
            If Me.rtspaddress1.StartsWith(HTTPPROTOCOL, StringComparison.OrdinalIgnoreCase) = False Then
                Me.rtspport = port
            End If
        End If
        '
    End Sub
    Private Sub parseaddress2(ByVal address As String)
        '
        Dim stringindex As Integer
        '
        If address = "" Then
            ' An empty secondary address leaves rtsppath2 empty, which disables every fallback
            ' that compares it with the current path.
            Me.rtsppath2 = ""
            Return
        End If
        ' Only the path of address2 is kept; its host part is not used. Fallbacks reconnect to
        ' rtsphost with this path.
        stringindex = address.IndexOf("/"c, RTSPPROTOCOL.Length)
        If stringindex = -1 Then
            Me.rtsppath2 = ""
        Else
            Me.rtsppath2 = address.Substring(stringindex)
        End If
        '
    End Sub
    Private Sub detachcore()
        '
        Dim shutdown As Boolean
        '
        'A) Detach when session is not attached yet.
        If Me.mainstate Is Nothing Then
            ' Without a state, Attach never ran, so there is nothing to close.
            Exit Sub
        End If
        'B) Wait for the UDP receivers to stop data processing.
        Me.mainstate.udphandle.WaitOne()
        ' udphandle was taken just before this, so installreceivers cannot be half way through
        ' creating receivers while they are closed. Neither udphandle nor keepalivehandle is set
        ' again here, and the other users take them with a zero timeout and give up.
        closereceivers(Me.mainstate)
        'C) Wait for the keepalive state to terminate.
        Me.mainstate.keepalivehandle.WaitOne()
        'D) Send and wait for the teardown response, nothing if failing.
        If Me.mainstate.teardown = 1 Then
            ' Holding keepalivehandle keeps the parameter timer from sending a keepalive alongside
            ' TEARDOWN. teardown becomes 1 only after a 200 reply to PLAY, so a session that never
            ' played sends no TEARDOWN. The wait for its reply is limited to 50 ms.
            Me.mainstate.cseq += 1
            Me.mainstate.maincommand = "TEARDOWN"
            Me.mainstate.reconnected = False
            sendcontrolcommand(Me.mainstate)
            shutdown = Me.mainstate.teardownhandle.WaitOne(50, False)
        End If
        'E) Shutdown the control sockets.
        '   In HTTPS case, closing and disposing of all objects is needed.
        Me.mainstate.connectionhandle.WaitOne()
        ' connectionhandle is taken and not released here. creatertspconnection and the HTTPS
        ' request builders try it with a zero timeout, so they cannot open new connections on this
        ' state. Plain RTSP and HTTP tunnelling close both socket slots; HTTPS closes the POST
        ' objects first, then the GET response and stream.
        If Me.ishttpsused = False Then
            closesocket(Me.mainstate, 0)
            closesocket(Me.mainstate, 1)
        Else
            closehttppostobjects(Me.mainstate)
            closehttpgetobjects(Me.mainstate)
        End If
        ' shutdown is True only when the TEARDOWN reply arrived within the 50 ms wait.
        Me.tryreport("Closed, teardown sent: " & Me.mainstate.teardownused & ", teardown signalled: " & shutdown & ".")
        'F) Close timers.
        Me.timerhandle.WaitOne()
        ' The reconnect timers are stopped and set to Nothing under timerhandle, so
        ' mediasamplehandler cannot rearm a disposed timer.
        If Not Me.standardreconnecttimer Is Nothing Then
            Me.standardreconnecttimer.Change(Timeout.Infinite, Timeout.Infinite)
            Me.standardreconnecttimer.Dispose()
            Me.standardreconnecttimer = Nothing
        End If
        If Not Me.forcedreconnecttimer Is Nothing Then
            Me.forcedreconnecttimer.Change(Timeout.Infinite, Timeout.Infinite)
            Me.forcedreconnecttimer.Dispose()
            Me.forcedreconnecttimer = Nothing
        End If
        Me.timerhandle.Set()
        ' The keepalive timer is stopped outside timerhandle. attachcore creates a new one for the
        ' next session.
        If Not Me.parametertimer Is Nothing Then
            Me.parametertimer.Change(Timeout.Infinite, Timeout.Infinite)
            Me.parametertimer.Dispose()
        End If
        'G) Closed.
        '
    End Sub
    Private Sub closehttppostobjects(ByVal rtspstate As cRTSPState)
        '
        If Not rtspstate.httppostrequeststream Is Nothing Then
            ' With an open request stream, closing it ends the POST body, and the response must
            ' still be fetched and closed, which readresponseasync does asynchronously. Without a
            ' stream, the pending request is aborted instead.
            Try
                rtspstate.httppostrequeststream.Close()
            Catch ex As Exception
            End Try
            readresponseasync(rtspstate.httppostrequest)
        ElseIf Not rtspstate.httppostrequest Is Nothing Then
            Try
                rtspstate.httppostrequest.Abort()
            Catch ex As Exception
            End Try
        End If
        '
    End Sub
    Private Sub closehttpgetobjects(ByVal rtspstate As cRTSPState)
        '
        If Not rtspstate.httpgetresponse Is Nothing Then
            ' A GET that produced a response owns a stream, which is closed before the response. A
            ' GET still waiting for its response is aborted.
            If Not rtspstate.httpgetresponsestream Is Nothing Then
                Try
                    rtspstate.httpgetresponsestream.Close()
                Catch ex As Exception
                End Try
            End If
            Try
                rtspstate.httpgetresponse.Close()
            Catch ex As Exception
            End Try
        ElseIf Not rtspstate.httpgetrequest Is Nothing Then
            Try
                rtspstate.httpgetrequest.Abort()
            Catch ex As Exception
            End Try
        End If
        '
    End Sub
    Private Sub closesocket(ByVal rtspstate As cRTSPState, ByVal index As Integer)
        If Not rtspstate.rtspsockets(index) Is Nothing Then
            ' Shutdown can throw on a socket that never connected, so it is wrapped. Close still
            ' runs to free the handle.
            Try
                rtspstate.rtspsockets(index).Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            rtspstate.rtspsockets(index).Close()
        End If
    End Sub
    Private Sub attachcore(ByVal address As String, ByVal path As String)
        '
        Dim ipaddressobject As IPAddress = Nothing
        '
        'A) If HTTPS is used, attach only when HTTP tunnelling is configured too.
        If (Me.ishttpsused = True) And (Me.ishttpused = False) Then
            Return
        End If
        ' With RTP over UDP, media stays off the control socket, so the smaller receive buffer
        ' suffices. Every attach creates a fresh cRTSPState, so counters, session id and
        ' authentication data from earlier attempts are gone.
        If (Me.rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            Me.mainstate = New cRTSPState(RTSPBUFFERSIZE1)
        Else
            Me.mainstate = New cRTSPState(RTSPBUFFERSIZE2)
        End If
        Me.mainstate.rtspaddress = address
        Me.mainstate.rtsppath = path
        ' CSeq starts at 1 and is raised before each follow-up command. Reply CSeq values are
        ' matched against it.
        Me.mainstate.cseq = 1
        ' HTTPS starts with GET and receivetype 0, because HttpWebRequest consumes the HTTP header
        ' itself. Plain HTTP tunnelling starts at 100, so parsertspbuffer parses the raw GET
        ' response header. Direct RTSP starts with OPTIONS.
        If Me.ishttpsused = True Then
            Me.mainstate.maincommand = "GET"
            Me.mainstate.receivetype = 0
        ElseIf Me.ishttpused = True Then
            Me.mainstate.maincommand = "GET"
            Me.mainstate.receivetype = 100
        Else
            Me.mainstate.maincommand = "OPTIONS"
            Me.mainstate.receivetype = 0
        End If
        ' Without custom reconnect, the one-shot watchdog fires after 60 s unless samples push it
        ' forward, and the forced timer fires every six hours. Both reconnect to address1.
        If Me.rtspcustomreconnect = False Then
            Me.standardreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, Timeout.Infinite)
            Me.forcedreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, FORCEDRECONNECTINTERVAL, FORCEDRECONNECTINTERVAL)
        End If
        '
        'B) Start the HTTPS state machine: build the GET request.
        If Me.ishttpsused Then
            ' The port suffix is left out for 443. For example, an HTTPS port 8443 puts ":8443"
            ' between host and path.
            Dim httpsuri As String = "https://" & Me.rtsphost & IIf(Me.rtsphttpsport = 443, "", ":" & cConvert.ToString(Me.rtsphttpsport)) & Me.mainstate.rtsppath
            Dim uriobject As Uri
            Try
                ' An unparsable URI returns before anything is sent, which also skips the
                ' keepalive timer. The reconnect timers created above still remain.
                uriobject = New Uri(httpsuri)
            Catch ex As UriFormatException
                'The URI is not valid or cannot be parsed.
                Exit Sub
            End Try
            Me.mainstate.mainresponsestring = ""
            Me.mainstate.rtspdatastring = ""
            ' The first GET goes out without credentials. httpsgetresponsecallback retries with
            ' credentials after a 401.
            Me.createhttpgetrequest(Me.mainstate, uriobject, False)
            '*
            Me.tryreport("Connecting on HTTPS level...")
            sendcontrolcommand(Me.mainstate)
            '
        Else
            'C) Create endpoints: if the host is not an ip address, perform a DNS query.
            '   The connection is created upon success only.
            If System.Net.IPAddress.TryParse(Me.rtsphost, ipaddressobject) = True Then
                ' A literal address connects at once. A host name goes through an asynchronous DNS
                ' lookup whose callback picks an IPv4 address and then connects. Both endpoints
                ' are built so the connection step can choose the RTSP port or the HTTP tunnel
                ' port.
                Me.mainstate.rtspendpoint = New IPEndPoint(ipaddressobject, Me.rtspport)
                Me.mainstate.httpendpoint = New IPEndPoint(ipaddressobject, Me.rtsphttpport)
                creatertspconnection(Me.mainstate)
            Else
                Try
                    ' A synchronous failure of the lookup is ignored, and the session then waits
                    ' for the reconnect timers.
                    Dns.BeginGetHostEntry(Me.rtsphost, AddressOf dnsrequestcallback, Me.mainstate)
                Catch ex As Exception
                End Try
            End If
        End If
        '
        'D) Create the parameter keepalive timer.
        If rtspkeepalive <> "" Then
            ' The keepalive timer receives this attach's state. Its callback sends only after PLAY
            ' succeeded and only when the server advertised the method.
            Me.parametertimer = New Timer(AddressOf parametertimercallback, Me.mainstate, RTSPKEEPALIVEINTERVAL, RTSPKEEPALIVEINTERVAL)
        End If
        '
    End Sub
    Private Sub createhttpgetrequest(ByVal rtspstate As cRTSPState, ByVal source As Uri, ByVal usecredentials As Boolean)
        '
        Dim connectionhandle As Boolean
        Dim networkcredential As NetworkCredential
        '
        connectionhandle = rtspstate.connectionhandle.WaitOne(0, False)
        ' This is a zero-timeout take. If another connection change or detachcore holds the
        ' handle, no request is built and httpgetrequest keeps its old value.
        If connectionhandle = False Then
            Return
        End If
        '
        Dim requestobject As HttpWebRequest = HttpWebRequest.Create(source)
        ' HTTP/1.0 and the no-cache headers match the raw socket GET in sendhttpget, and the
        ' Accept type asks the server for the RTSP tunnel.
        requestobject.ProtocolVersion = HttpVersion.Version10
        requestobject.UserAgent = "NORTEVIO"
        requestobject.Accept = "application/x-rtsp-tunnelled"
        requestobject.Headers.Add("Pragma", "no-cache")
        requestobject.Headers.Add("Cache-Control", "no-cache")
        ' The GET and POST of one tunnel stay open together to the same host, so the service point
        ' limit is raised to 100 connections.
        If requestobject.ServicePoint.ConnectionLimit <> 100 Then
            requestobject.ServicePoint.ConnectionLimit = 100
        End If
        '
        If usecredentials Then
            ' Credentials are attached only on a retry after a 401, and only when a user name or
            ' password is set. PreAuthenticate makes them go out with the request.
            If (Me.rtspusername <> "") Or (Me.rtsppassword <> "") Then
                networkcredential = New NetworkCredential(Me.rtspusername, Me.rtsppassword)
                requestobject.Credentials = networkcredential
                requestobject.PreAuthenticate = True
            End If
        End If
        '
        rtspstate.httpgetrequest = requestobject

        ' Releases the handle for the next connection change.
        rtspstate.connectionhandle.Set()
        '
    End Sub
    Private Sub createhttppostrequest(ByVal rtspstate As cRTSPState, ByVal source As Uri, ByVal usecredentials As Boolean)
        Dim connectionhandle As Boolean
        Dim networkcredential As NetworkCredential
        '
        connectionhandle = rtspstate.connectionhandle.WaitOne(0, False)
        If connectionhandle = False Then
            Return
        End If
        '
        Dim requestobject As HttpWebRequest = HttpWebRequest.Create(source)
        requestobject.ProtocolVersion = HttpVersion.Version10
        requestobject.UserAgent = "NORTEVIO"
        ' The POST body carries the tunnelled commands. The session cookie below ties it to the
        ' GET, so sendhttpsget must already have set httpguid.
        requestobject.ContentType = "application/x-rtsp-tunnelled"
        ' HttpWebRequest does not allow more bytes to be written than the declared length, so the
        ' length declared covers all base64 commands of one HTTPS session, keepalives included.
        requestobject.ContentLength = Integer.MaxValue
        requestobject.Method = "POST"
        requestobject.Headers.Add("Pragma", "no-cache")
        requestobject.Headers.Add("Cache-Control", "no-cache")
        requestobject.Headers.Add("Expires", "Sun, 9 Jan 1972 00:00:00 GMT")
        ' httpguid comes from the GET that this POST pairs with.
        requestobject.Headers.Add("x-sessioncookie", rtspstate.httpguid)
        If requestobject.ServicePoint.ConnectionLimit <> 100 Then
            requestobject.ServicePoint.ConnectionLimit = 100
        End If
        '
        If usecredentials Then
            If (Me.rtspusername <> "") Or (Me.rtsppassword <> "") Then
                networkcredential = New NetworkCredential(Me.rtspusername, Me.rtsppassword)
                requestobject.Credentials = networkcredential
                requestobject.PreAuthenticate = True
            End If
        End If
        '
        rtspstate.httppostrequest = requestobject
        rtspstate.connectionhandle.Set()
        '
    End Sub
    Private Sub dnsrequestcallback(ByVal ar As IAsyncResult)
        '
        Dim ipfound As Boolean
        '
        Dim objectstate As cRTSPState = ar.AsyncState
        'A) Obtain the ip address and see whether IPv4 is available.
        Dim hostentryobject As IPHostEntry
        Try
            ' A failed lookup ends the attempt silently; only the reconnect timers can try again.
            hostentryobject = Dns.EndGetHostEntry(ar)
        Catch ex As Exception
            Exit Sub
        End Try
        If hostentryobject.AddressList Is Nothing Then
            Exit Sub
        End If
        If UBound(hostentryobject.AddressList) = -1 Then
            Exit Sub
        End If
        Dim hostaddress As IPAddress = Nothing
        ' Only an IPv4 address is used, because the sockets are created for InterNetwork. The loop
        ' leaves hostaddress on the first IPv4 entry, and the method returns when there is none.
        For Each hostaddress In hostentryobject.AddressList
            If hostaddress.AddressFamily = AddressFamily.InterNetwork Then
                ipfound = True
                Exit For
            End If
        Next hostaddress
        If ipfound = False Then
            Exit Sub
        End If
        '
        'B) Create the RTSP connection.
        objectstate.rtspendpoint = New IPEndPoint(hostaddress, Me.rtspport)
        objectstate.httpendpoint = New IPEndPoint(hostaddress, Me.rtsphttpport)
        creatertspconnection(objectstate)
        '
    End Sub
    Private Sub creatertspconnection(ByVal rtspstate As cRTSPState)
        '
        Dim eventhandle As Boolean
        Dim recvsocketindex As Integer
        Dim endpoint As IPEndPoint
        Dim stateobject As cState
        '
        'A) Request the connection handle. If a connection change is occurring, this connect action fails.
        'B) Close the previous socket and create the new one.
        'C) Free the connection handle and start the asynchronous connection.
        eventhandle = rtspstate.connectionhandle.WaitOne(0, False)
        ' If the handle is busy, a connection change is already in progress or the state is being
        ' detached, and this attempt is dropped.
        If eventhandle = False Then
            Return
        End If
        ' With tunnelling, GET uses slot 0 and everything else slot 1. A pending RTSP command is
        ' parked in mainrtspcommand and replaced by POST, so the POST header is written first.
        ' rtspsendcallback restores the parked command once that header has gone out.
        If Me.ishttpused Then
            If rtspstate.maincommand = "GET" Then
                recvsocketindex = 0
            Else
                recvsocketindex = 1
                If rtspstate.maincommand <> "POST" Then
                    rtspstate.mainrtspcommand = rtspstate.maincommand
                    rtspstate.maincommand = "POST"
                End If
            End If
        Else
            recvsocketindex = 0
        End If
        ' Only the slot being replaced is closed. In a tunnel, the GET socket in slot 0 stays open
        ' while the POST socket in slot 1 is recreated.
        closesocket(rtspstate, recvsocketindex)
        rtspstate.mainresponsestring = ""
        ' Partial headers, bodies and counters from the old connection are cleared, so parsing
        ' starts at a message boundary. receivetype is left as the caller set it.
        rtspstate.rtspdatastring = ""
        rtspstate.rtspdatasize = 0
        rtspstate.rtspdataread = 0
        rtspstate.httpdatasize = 0
        rtspstate.httpdataread = 0
        rtspstate.rtspsockets(recvsocketindex) = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        rtspstate.rtspsocketindex = recvsocketindex
        ' The handle is released before BeginConnect, so it covers only the socket swap and not
        ' the network wait.
        rtspstate.connectionhandle.Set()
        If Me.ishttpused = False Then
            Me.tryreport("Connecting on RTSP level...")
            endpoint = rtspstate.rtspendpoint
        Else
            Me.tryreport("Connecting on HTTP level...")
            endpoint = rtspstate.httpendpoint
        End If
        ' cState pairs the session with this exact socket, so the callbacks act on the socket they
        ' were started on even if the slot is replaced later.
        stateobject = New cState(rtspstate, rtspstate.rtspsockets(recvsocketindex))
        Try
            ' A synchronous connect failure is swallowed, and no retry happens here.
            rtspstate.rtspsockets(recvsocketindex).BeginConnect(endpoint, AddressOf rtspconnectcallback, stateobject)
        Catch ex As Exception
        End Try
        '
    End Sub
    Private Sub rtspconnectcallback(ByVal ar As IAsyncResult)
        '
        'A) Finish the connection, start receiving and send the current command.
        Dim socketstate As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = socketstate.rtspstate
        Dim client As Socket = socketstate.socketstate
        Try
            ' A failed connect ends this attempt. The socket is not closed here, and the session
            ' waits for a reconnect.
            client.EndConnect(ar)
        Catch ex As Exception
            Exit Sub
        End Try
        ' Slot 0 feeds parsertspbuffer. Slot 1 carries the tunnel POST, whose incoming bytes go
        ' into a 256-byte scratch buffer and are dropped, so the connection keeps being drained.
        If rtspstate.rtspsocketindex = 0 Then
            Try
                client.BeginReceive(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, SocketFlags.None, AddressOf rtspreceivecallback0, socketstate)
            Catch ex As Exception
            End Try
        Else
            Try
                client.BeginReceive(rtspstate.uselessbuffer, 0, 256, SocketFlags.None, AddressOf rtspreceivecallback1, socketstate)
            Catch ex As Exception
            End Try
        End If
        ' Sends whatever maincommand holds: GET, POST, or the RTSP command current at connect
        ' time.
        sendcontrolcommand(rtspstate)
        '
    End Sub
    Private Sub sendhttpget(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim httpcommand As String
        ' Each GET gets a new session cookie. Its 16 GUID bytes encode to 24 Base64 characters,
        ' and trimming the two "=" pads leaves 22. sendhttppost reuses the cookie, so the POST
        ' must follow this GET.
        Dim sendguid As Guid = Guid.NewGuid()
        Dim dispose As Boolean
        Dim stateobject As cState
        Dim exceptionobject As Exception
        '
        rtspstate.httpguid = Convert.ToBase64String(sendguid.ToByteArray()).TrimEnd("="c)
        httpcommand = "GET " & rtspstate.rtsppath & " " & HTTPVER & ControlChars.CrLf & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            "x-sessioncookie: " & rtspstate.httpguid & ControlChars.CrLf & _
            "Accept: application/x-rtsp-tunnelled" & ControlChars.CrLf & _
            "Pragma: no-cache" & ControlChars.CrLf & _
            "Cache-Control: no-cache" & ControlChars.CrLf & ControlChars.CrLf
        Me.tryreport(httpcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(httpcommand)
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        ' parsertspbuffer acts only while awaitingdata is True. It is set only by the two GET
        ' senders and by sendrtspoptions.
        rtspstate.awaitingdata = True
        'If sending fails, the connection is created again once.
        stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
        Try
            rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
        Catch ex As Exception
            exceptionobject = ex
            dispose = True
        End Try
        ' One reconnect per command. reconnected is cleared whenever a new command is queued, so a
        ' second failure in a row stops here.
        If (dispose = True) And (rtspstate.reconnected = False) Then
            rtspstate.reconnected = True
            creatertspconnection(rtspstate)
        End If
        '
    End Sub
    Private Sub sendhttpsget(ByVal rtspstate As cRTSPState)
        '
        Dim sendguid As Guid = Guid.NewGuid()
        Dim stateobject As cState
        '
        rtspstate.httpguid = Convert.ToBase64String(sendguid.ToByteArray()).TrimEnd("="c)
        ' The cookie header must be on the request before BeginGetResponse sends it.
        ' createhttppostrequest later copies the same httpguid into the POST.
        rtspstate.httpgetrequest.Headers.Add("x-sessioncookie", rtspstate.httpguid)
        rtspstate.awaitingdata = True
        stateobject = New cState(rtspstate, rtspstate.httpgetrequest)
        Try
            ' Errors raised at once close any response attached to the exception so its connection
            ' is released. There is no retry here.
            rtspstate.httpgetrequest.BeginGetResponse(AddressOf httpsgetresponsecallback, stateobject)
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch ex2 As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
        '
    End Sub
    Private Sub sendhttpspost(ByVal rtspstate As cRTSPState)
        '
        Dim stateobject As cState
        '
        stateobject = New cState(rtspstate, rtspstate.httppostrequest)
        Try
            ' Opening the request stream completes in httpspostrequestcallback, which then sends
            ' OPTIONS through the stream. On a synchronous failure, the request is completed and
            ' discarded by readresponseasync.
            rtspstate.httppostrequest.BeginGetRequestStream(AddressOf httpspostrequestcallback, stateobject)
        Catch ex As Exception
            readresponseasync(rtspstate.httppostrequest)
        End Try
        '
    End Sub
    Private Sub httpspostrequestcallback(ByVal ar As IAsyncResult)
        '
        Dim stateobject As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = stateobject.rtspstate
        Dim requeststate As HttpWebRequest = stateobject.requeststate
        '
        Try
            ' The stream is kept on the state, because every RTSP send in HTTPS mode writes into
            ' httppostrequeststream.
            rtspstate.httppostrequeststream = requeststate.EndGetRequestStream(ar)
        Catch ex As Exception
            readresponseasync(requeststate)
            Exit Sub
        End Try
        '
        rtspstate.maincommand = "OPTIONS"
        ' With the POST stream open, the RTSP handshake begins with OPTIONS. In tunnel mode its
        ' socket index is 1, so the command is Base64 encoded before it is written.
        sendcontrolcommand(rtspstate)
        '
    End Sub
    Private Sub httpsgetresponsecallback(ByVal ar As IAsyncResult)
        '
        Dim contenttype As String
        Dim getresponse As HttpWebResponse
        Dim connectwithcredentials As Boolean
        Dim streamobject As IO.Stream
        Dim getresponseerror As Boolean
        Dim postrequesterror As Boolean
        '
        Dim stateobject As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = stateobject.rtspstate
        Dim requestobject As HttpWebRequest = stateobject.requeststate
        '
        getresponse = Nothing
        '
        Dim source As String = "https://" & Me.rtsphost & IIf(Me.rtsphttpsport = 443, "", ":" & cConvert.ToString(Me.rtsphttpsport)) & rtspstate.rtsppath
        Dim urisource As Uri
        Try
            urisource = New Uri(source)
        Catch ex As UriFormatException
            'The string specified does not convert into a Uri object.
            Return
        End Try
        '
        Try
            ' EndGetResponse throws WebException for HTTP error statuses. The handling below
            ' chooses between a retry with credentials, a switch to the secondary path, or giving
            ' up.
            getresponse = requestobject.EndGetResponse(ar)
        Catch ex As WebException
            getresponseerror = True
            If Not ex.Response Is Nothing Then
                Dim statusresponse As HttpWebResponse = ex.Response
                ' A 401 on a request without credentials triggers one retry with credentials when
                ' a user name or password is set. The retry carries credentials, so a second 401
                ' does not match this branch.
                If (statusresponse.StatusCode = HttpStatusCode.Unauthorized) And (requestobject.Credentials Is Nothing) Then
                    'In the unauthorised case without credentials, a GET request with credentials is attempted.
                    If (Me.rtspusername <> "") Or (Me.rtsppassword <> "") Then
                        connectwithcredentials = True
                    End If
                    Try
                        statusresponse.Close()
                    Catch ex2 As Exception
                        '
                    End Try
                    Exit Try
                Else
                    Try
                        statusresponse.Close()
                    Catch ex2 As Exception
                        '
                    End Try
                    ' Any other error status while still on GET falls back to the path of
                    ' address2, when one is set and differs from the current path. The reconnect
                    ' runs on the thread pool with state 1, which reconnectcallback maps to
                    ' address2.
                    If (rtspstate.maincommand = "GET") And (Me.rtsppath2 <> "") And (Me.rtsppath2 <> rtspstate.rtsppath) Then
                        ThreadPool.QueueUserWorkItem(AddressOf reconnectcallback, 1)
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
            getresponseerror = True
        End Try
        '
        If getresponseerror Then
            ' The retry recreates httpgetrequest with credentials. sendcontrolcommand then sends
            ' GET again through sendhttpsget, which also creates a new cookie.
            If connectwithcredentials Then
                createhttpgetrequest(rtspstate, urisource, True)
                sendcontrolcommand(rtspstate)
            End If
        Else
            rtspstate.httpgetresponse = getresponse
            'Get the response stream.
            Try
                streamobject = getresponse.GetResponseStream()
            Catch ex As Exception
                streamobject = Nothing
                getresponseerror = True
            End Try
            ' The read loop starts before the content type is checked. If the check below fails,
            ' parseerror makes parsertspbuffer drop everything the loop delivers.
            If Not getresponseerror Then
                'Default stream for receiving the read call.
                rtspstate.httpgetresponsestream = streamobject
                stateobject.streamstate = streamobject
                Try
                    streamobject.BeginRead(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, AddressOf httpsgetreadcallback, stateobject)
                Catch ex As Exception
                    postrequesterror = True
                End Try
            End If
            If (getresponseerror = True) Or (postrequesterror = True) Then
                Try
                    getresponse.Close()
                Catch ex As Exception
                    '
                End Try
            Else
                'Check the content type and create the POST request.
                Try
                    contenttype = getresponse.ContentType
                Catch ex As Exception
                    contenttype = ""
                End Try
                ' A missing or foreign content type marks the session as failed. No reconnect is
                ' started from here.
                If contenttype = "" Then
                    rtspstate.parseerror = True
                    Exit Sub
                Else
                    If contenttype.IndexOf("application/x-rtsp-tunnel", StringComparison.OrdinalIgnoreCase) = -1 Then
                        rtspstate.parseerror = True
                        Exit Sub
                    Else
                        ' The POST always asks for credentials, and createhttppostrequest attaches
                        ' them only when a user name or password is set. maincommand POST routes
                        ' sendcontrolcommand to sendhttpspost.
                        createhttppostrequest(rtspstate, urisource, True)
                        Me.tryreport("Connecting on HTTPS level...")
                        rtspstate.maincommand = "POST"
                        sendcontrolcommand(rtspstate)
                    End If
                End If
            End If
        End If
        '
    End Sub
    Private Sub httpsgetreadcallback(ByVal ar As IAsyncResult)
        '
        Dim readerror As Boolean
        '
        Dim state As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = state.rtspstate
        Dim readstream As IO.Stream = state.streamstate
        Dim count As Integer
        '
        Try
            ' A read error is treated like end of stream: a count of 0 closes the stream and ends
            ' the loop.
            count = readstream.EndRead(ar)
        Catch ex As Exception
            count = 0
        End Try
        '
        If count > 0 Then
            ' datahandle keeps parsing apart from the socket receive callbacks, which share the
            ' same parser state.
            datahandle.WaitOne()
            parsertspbuffer(rtspstate, rtspstate.receivebuffer, count)
            datahandle.Set()
        Else
            Try
                readstream.Close()
            Catch ex As Exception
            End Try
            Exit Sub
        End If
        '
        Try
            ' The next read is requested only after this chunk has been fully parsed, so
            ' receivebuffer is not overwritten while it is in use.
            readstream.BeginRead(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, AddressOf httpsgetreadcallback, state)
        Catch ex As Exception
            readerror = True
        End Try
        If readerror = True Then
            Try
                readstream.Close()
            Catch ex As Exception
            End Try
        End If
        '
    End Sub
    Private Sub httpspostrequestwritecallback(ByVal ar As IAsyncResult)
        '
        Dim writeerror As Boolean
        '
        Dim state As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = state.rtspstate
        Dim writestream As IO.Stream = state.streamstate
        Try
            ' Only the error path acts here: it closes the POST stream and completes the POST
            ' response through readresponseasync. The session is not reconnected.
            writestream.EndWrite(ar)
        Catch ex As Exception
            writeerror = True
        End Try
        If writeerror Then
            Try
                writestream.Close()
            Catch ex As Exception
            End Try
            readresponseasync(rtspstate.httppostrequest)
        End If
        '
    End Sub
    ''' <summary>
    ''' Writes the raw POST header for tunnelling without HTTPS, with a fixed Content-Length of
    ''' 32767. The Base64 RTSP commands that rtspsendcallback releases afterwards form its body. The
    ''' cookie must come from the preceding sendhttpget.
    ''' </summary>
    Private Sub sendhttppost(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim httpcommand As String
        '
        httpcommand = "POST " & rtspstate.rtsppath & " " & HTTPVER & ControlChars.CrLf & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            "x-sessioncookie: " & rtspstate.httpguid & ControlChars.CrLf & _
            "Content-Type: application/x-rtsp-tunnelled" & ControlChars.CrLf & _
            "Pragma: no-cache" & ControlChars.CrLf & _
            "Cache-Control: no-cache" & ControlChars.CrLf & _
            "Content-Length: 32767" & ControlChars.CrLf & _
            "Expires: Sun, 9 Jan 1972 00:00:00 GMT" & ControlChars.CrLf & _
            ControlChars.CrLf
        Me.tryreport(httpcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(httpcommand)
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        '
        Dim dispose As Boolean
        Dim stateobject As cState
        stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
        Try
            rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
        Catch ex As Exception
            dispose = True
        End Try
        ' Same one-time reconnect rule as sendhttpget.
        If (dispose = True) And (rtspstate.reconnected = False) Then
            rtspstate.reconnected = True
            creatertspconnection(rtspstate)
        End If
        '
    End Sub
    Private Sub sendcontrolcommand(ByVal rtspstate As cRTSPState)
        '
        'A) HTTP tunnelling: the GET request is sent on the first socket,
        '   the POST request and commands on the second one.
        Dim socketindex As Integer
        If Me.ishttpused Then
            If rtspstate.maincommand = "GET" Then
                socketindex = 0
            Else
                socketindex = 1
            End If
        Else
            socketindex = 0
        End If
        '
        'B) Basic or digest authentication (RFC 2617).
        Dim authenticator As String
        Dim md5provider As MD5CryptoServiceProvider
        Dim digesta1pre, digesta2pre, digestrawresponse As String
        Dim digesta1, digesta2, rawresponse As Byte()
        Dim digestaccepturi, digestline, digestresponse As String
        Dim basicline As String
        ' Digest takes precedence over Basic when both were parsed. The response is the lowercase
        ' hex MD5 of HA1:nonce:HA2, where HA1 is the MD5 of user:realm:password and HA2 is the MD5
        ' of method:uri. No qop or cnonce is sent.
        If rtspstate.digestauth Then
            md5provider = New MD5CryptoServiceProvider
            'All these fields must be enclosed in quotes.
            Select Case rtspstate.maincommand
                Case "GET", "POST"
                    digestaccepturi = rtspstate.digesthttpuri
                Case Else
                    digestaccepturi = rtspstate.digestrtspuri
            End Select
            digesta1pre = rtspusername & ":" & rtspstate.digestrealm & ":" & rtsppassword
            digesta2pre = rtspstate.maincommand & ":" & digestaccepturi
            digesta1 = md5provider.ComputeHash(Encoding.UTF8.GetBytes(digesta1pre))
            digesta2 = md5provider.ComputeHash(Encoding.UTF8.GetBytes(digesta2pre))
            digestrawresponse = tohexstring(digesta1) & ":" & rtspstate.digestnonce & ":" & tohexstring(digesta2)
            rawresponse = md5provider.ComputeHash(Encoding.UTF8.GetBytes(digestrawresponse))
            md5provider.Clear()
            digestresponse = tohexstring(rawresponse)
            digestline = "Authorization: Digest" & " username=" & ControlChars.Quote & rtspusername & ControlChars.Quote & ", " & _
                "realm=" & ControlChars.Quote & rtspstate.digestrealm & ControlChars.Quote & ", " & _
                "nonce=" & ControlChars.Quote & rtspstate.digestnonce & ControlChars.Quote & ", " & _
                "uri=" & ControlChars.Quote & digestaccepturi & ControlChars.Quote & ", " & _
                "response=" & ControlChars.Quote & digestresponse & ControlChars.Quote
            ' opaque is sent back only when the challenge carried one.
            If rtspstate.digestopaque <> "" Then
                digestline &= ", " & "opaque=" & ControlChars.Quote & rtspstate.digestopaque & ControlChars.Quote
            End If
            authenticator = digestline
            '
        ElseIf rtspstate.basicauth Then
            ' Basic sends user:password in UTF-8 as Base64; for example, user "a" and password "b"
            ' give "a:b" and "YTpi".
            basicline = rtspusername & ":" & rtsppassword
            authenticator = "Authorization: " & "Basic" & " " & Convert.ToBase64String(Encoding.UTF8.GetBytes(basicline))
        Else
            authenticator = ""
        End If
        '
        'C) Send the current command.
        Select Case rtspstate.maincommand
            ' Each sender builds its text from the current cseq, so callers set maincommand and
            ' raise cseq first, except for the first command of a session. A maincommand not
            ' listed here sends nothing.
            Case "GET"
                If ishttpsused() Then
                    sendhttpsget(rtspstate)
                Else
                    sendhttpget(rtspstate, authenticator, socketindex)
                End If
            Case "POST"
                If ishttpsused() Then
                    sendhttpspost(rtspstate)
                Else
                    sendhttppost(rtspstate, authenticator, socketindex)
                End If
            Case "OPTIONS"
                sendrtspoptions(rtspstate, authenticator, socketindex)
            Case "DESCRIBE"
                sendrtspdescribe(rtspstate, authenticator, socketindex)
            Case "SETUP"
                sendrtspsetup(rtspstate, authenticator, socketindex)
            Case "PLAY"
                sendrtspplay(rtspstate, authenticator, socketindex)
            Case "SET_PARAMETER"
                sendrtspsetparameter(rtspstate, authenticator, socketindex)
            Case "GET_PARAMETER"
                sendrtspgetparameter(rtspstate, authenticator, socketindex)
            Case "TEARDOWN"
                sendrtspteardown(rtspstate, authenticator, socketindex)
        End Select
        '
    End Sub
    Private Sub rtspreceivecallback0(ByVal ar As IAsyncResult)
        '
        'A) Variables.
        '   The receive length remains 0 when a disconnect occurs.
        Dim recvsize As Integer
        '
        'B) Fetch ids.
        Dim socketstate As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = socketstate.rtspstate
        Dim client As Socket = socketstate.socketstate
        '
        'C) Determine the length of the received data and process it.
        Try
            ' An exception or a 0-byte read ends the receive loop for this socket. Nothing
            ' reconnects here; that is left to the timers or to a later send failure.
            recvsize = client.EndReceive(ar)
        Catch ex As Exception
            Exit Sub
        End Try
        If recvsize > 0 Then
            datahandle.WaitOne()
            parsertspbuffer(rtspstate, rtspstate.receivebuffer, recvsize)
            datahandle.Set()
            '
            'D) Give this instance a next receive.
            Try
                ' receivebuffer is reused only after parsing, so chunks are processed in order.
                client.BeginReceive(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, SocketFlags.None, AddressOf rtspreceivecallback0, socketstate)
            Catch ex As Exception
            End Try
        End If
        '
    End Sub
    Private Sub rtspreceivecallback1(ByVal ar As IAsyncResult)
        '
        'A) Variables.
        Dim recvsize As Integer
        '
        'B) Fetch ids.
        Dim socketstate As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = socketstate.rtspstate
        Dim client As Socket = socketstate.socketstate
        '
        'C) Determine the length of the received data, the data itself is not used.
        '   A 0 byte reception stops processing.
        Try
            recvsize = client.EndReceive(ar)
        Catch ex As Exception
            Exit Sub
        End Try
        If recvsize = 0 Then
            Exit Sub
        End If
        '
        'D) Give this instance a next receive.
        Try
            client.BeginReceive(rtspstate.uselessbuffer, 0, 256, SocketFlags.None, AddressOf rtspreceivecallback1, socketstate)
        Catch ex As Exception
        End Try
        '
    End Sub
    Private Sub rtspsendcallback(ByVal ar As IAsyncResult)
        '
        Dim sendsize As Integer
        Dim dispose As Boolean
        '
        'A) Fetch ids.
        Dim socketstate As cState = ar.AsyncState
        Dim rtspstate As cRTSPState = socketstate.rtspstate
        Dim client As Socket = socketstate.socketstate
        Try
            ' EndSend may report fewer bytes than requested. The rest is sent from
            ' sendbufferoffset.
            sendsize = client.EndSend(ar)
        Catch ex As Exception
            dispose = True
        End Try
        If dispose = True Then
            ' A failed send reconnects once per command, the same rule the senders use.
            If rtspstate.reconnected = False Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            'B) Add the send length.
            rtspstate.sendbufferoffset += sendsize
            '
            'C) Send the rest or handle the end of the command.
            If rtspstate.sendbufferoffset < rtspstate.sendbufferlength Then
                ' For example, a 300-byte command sent as 200 and then 100 bytes passes through
                ' this branch once before it completes.
                Try
                    client.BeginSend(rtspstate.sendbuffer, rtspstate.sendbufferoffset, rtspstate.sendbufferlength - rtspstate.sendbufferoffset, SocketFlags.None, AddressOf rtspsendcallback, socketstate)
                Catch ex As Exception
                    dispose = True
                End Try
            Else
                ' A finished tunnel POST header releases the parked RTSP command onto the same
                ' socket, or OPTIONS when none was parked. This is the only command that chains
                ' straight from a completed send.
                Select Case rtspstate.maincommand
                    Case "POST"
                        rtspstate.maincommand = "OPTIONS"
                        If rtspstate.mainrtspcommand <> "" Then
                            rtspstate.maincommand = rtspstate.mainrtspcommand
                            rtspstate.mainrtspcommand = ""
                        End If
                        rtspstate.reconnected = False
                        sendcontrolcommand(rtspstate)
                End Select
            End If
            '
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        End If
        '
    End Sub
    Private Sub sendrtspoptions(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim rtspcommand As String
        Dim dispose As Boolean
        Dim stateobject As cState
        '
        rtspcommand = "OPTIONS rtsp://" & Me.rtsphost & rtspstate.rtsppath & " " & RTSPVER & ControlChars.CrLf & _
            "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            ControlChars.CrLf
        Me.tryreport(rtspcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
        ' On the tunnel slot, the UTF-8 request is sent as Base64 ASCII. For example, a 90-byte
        ' request becomes 120 characters, four for every three bytes.
        If index = 1 Then
            rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
            tryreport(rtspcommand & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        ' This makes the parser accept the first reply of the RTSP handshake.
        rtspstate.awaitingdata = True
        ' Direct sockets use BeginSend with the one-time reconnect. HTTPS writes into the open
        ' POST stream; a failure there closes the stream and completes the POST instead of
        ' reconnecting.
        If Me.ishttpsused = False Then
            stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            stateobject = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If dispose = True Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
        '
    End Sub
    ''' <summary>
    ''' Asks for an SDP body. Its 200 reply switches the parser to receivetype 1, which collects
    ''' exactly Content-Length bytes before parsesdpdescription runs.
    ''' </summary>
    Private Sub sendrtspdescribe(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim rtspcommand As String
        Dim dispose As Boolean
        Dim stateobject As cState
        '
        rtspcommand = "DESCRIBE rtsp://" & Me.rtsphost & rtspstate.rtsppath & " " & RTSPVER & ControlChars.CrLf & _
            "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
            "Accept: application/sdp" & ControlChars.CrLf & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            ControlChars.CrLf
        Me.tryreport(rtspcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
        ' Same Base64 wrapping as in sendrtspoptions on the tunnel slot.
        If index = 1 Then
            rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
            tryreport(rtspcommand & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Me.ishttpsused = False Then
            stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            stateobject = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If dispose = True Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
        '
    End Sub
    Private Sub sendrtspsetup(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim rtspcommand As String
        Dim dispose As Boolean
        Dim stateobject As cState
        Dim sessionurl As String
        Dim transportline As String
        '
        sessionurl = Me.composesubsessionurl(rtspstate)
        ' The URL and the Transport line depend on setupmedia, so parsertspresponsestring sets it
        ' to VIDEO or AUDIO before each SETUP.
        transportline = Me.composetransportline(rtspstate)
        ' The Session header is added once a session id is known, so the audio SETUP that follows
        ' a video SETUP joins the same session.
        rtspcommand = "SETUP " & sessionurl & " " & RTSPVER & ControlChars.CrLf & _
            "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
            transportline & ControlChars.CrLf & _
            mIfS(rtspstate.rtspsession = "", "", "Session: " & rtspstate.rtspsession & ControlChars.CrLf) & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            ControlChars.CrLf
        Me.tryreport(rtspcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
        If index = 1 Then
            rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
            tryreport(rtspcommand & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Me.ishttpsused = False Then
            stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            stateobject = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If dispose = True Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
        '
    End Sub
    Private Sub sendrtspplay(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim rtspcommand As String
        Dim dispose As Boolean
        Dim stateobject As cState
        '
        If Me.rtsprangestartstamp = 0 Then
            ' A zero start stamp requests play from npt 0. Otherwise a clock range is sent, with
            ' an open end when the stop stamp is not positive.
            rtspcommand = "PLAY rtsp://" & Me.rtsphost & rtspstate.rtsppath & " " & RTSPVER & ControlChars.CrLf & _
                "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
                "Range: npt=0.000-" & ControlChars.CrLf & _
                authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
                "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                ControlChars.CrLf
        Else
            rtspcommand = "PLAY rtsp://" & Me.rtsphost & rtspstate.rtsppath & " " & RTSPVER & ControlChars.CrLf & _
                "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
                "Range: clock=" & convertiso8601(Me.rtsprangestartstamp) & "-" & IIf(Me.rtsprangestopstamp > 0, convertiso8601(Me.rtsprangestopstamp), "") & ControlChars.CrLf & _
                authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
                "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                ControlChars.CrLf
        End If
        Me.tryreport(rtspcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
        If index = 1 Then
            rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
            tryreport(rtspcommand & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Me.ishttpsused = False Then
            stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            stateobject = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If dispose = True Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
        '
    End Sub
    Private Function convertiso8601(ByVal timestamp As Long) As String
        '
        Dim datepart As String
        Dim timepart As String
        '
        Dim datetimeobject As DateTime = DateTime.FromFileTimeUtc(timestamp)
        ' The stamp is read as a UTC FILETIME in 100 ns units. The result has the compact form
        ' yyyyMMddTHHmmssZ, every field zero padded and fractions of a second dropped.
        datepart = cConvert.ToString(datetimeobject.Year) & cConvert.ToString(datetimeobject.Month).PadLeft(2, "0"c) & cConvert.ToString(datetimeobject.Day).PadLeft(2, "0"c)
        timepart = cConvert.ToString(datetimeobject.Hour).PadLeft(2, "0"c) & cConvert.ToString(datetimeobject.Minute).PadLeft(2, "0"c) & cConvert.ToString(datetimeobject.Second).PadLeft(2, "0"c)
        Return datepart & "T" & timepart & "Z"
        '
    End Function
    ''' <summary>
    ''' Keepalive command sent by parametertimercallback. Its reply is exempt from the CSeq check in
    ''' parsertspresponsestring.
    ''' </summary>
    Private Sub sendrtspsetparameter(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim rtspcommand As String
        Dim dispose As Boolean
        Dim stateobject As cState
        '
        rtspcommand = "SET_PARAMETER rtsp://" & Me.rtsphost & rtspstate.rtsppath & " " & RTSPVER & ControlChars.CrLf & _
            "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
            "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            ControlChars.CrLf
        Me.tryreport(rtspcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
        If index = 1 Then
            rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
            tryreport(rtspcommand & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Me.ishttpsused = False Then
            stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            stateobject = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If dispose = True Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
        '
    End Sub
    ''' <summary>
    ''' The other keepalive form. The timer sets reconnected to True before it calls, so a failed
    ''' send here does not reconnect.
    ''' </summary>
    Private Sub sendrtspgetparameter(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim rtspcommand As String
        Dim dispose As Boolean
        Dim stateobject As cState
        '
        rtspcommand = "GET_PARAMETER rtsp://" & Me.rtsphost & rtspstate.rtsppath & " " & RTSPVER & ControlChars.CrLf & _
            "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
            "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            ControlChars.CrLf
        Me.tryreport(rtspcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
        If index = 1 Then
            rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
            tryreport(rtspcommand & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Me.ishttpsused = False Then
            stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            stateobject = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If dispose = True Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
        '
    End Sub
    Private Sub sendrtspteardown(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        '
        Dim rtspcommand As String
        Dim dispose As Boolean
        Dim stateobject As cState
        '
        rtspcommand = "TEARDOWN rtsp://" & Me.rtsphost & rtspstate.rtsppath & " " & RTSPVER & ControlChars.CrLf & _
            "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
            "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
            authenticator & IIf(authenticator <> "", ControlChars.CrLf, "") & _
            "User-Agent: NORTEVIO" & ControlChars.CrLf & _
            ControlChars.CrLf
        Me.tryreport(rtspcommand)
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
        If index = 1 Then
            rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
            tryreport(rtspcommand & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        ' Set before the send, so detachcore reports that a TEARDOWN was attempted even when the
        ' send fails.
        rtspstate.teardownused = True
        If Me.ishttpsused = False Then
            stateobject = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If (dispose = True) And (rtspstate.reconnected = False) Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        Else
            stateobject = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, stateobject)
            Catch ex As Exception
                dispose = True
            End Try
            If dispose = True Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
        '
    End Sub
    ''' <summary>
    ''' Consumes one received chunk as a state machine on receivetype: 100 is the HTTP header of the
    ''' tunnel GET, 101 skips a 401 body, 0 is an RTSP header or the start of an interleaved frame,
    ''' 1 is an RTSP body (SDP), 4 is another RTSP body that is skipped, 2 is an interleaved frame
    ''' header and 3 is an interleaved payload. A
    ''' response or frame may span chunks, and the progress is kept in rtspstate between calls. Each
    ''' pass advances offset or changes the type, and the loop runs until the chunk is used up.
    ''' </summary>
    Private Sub parsertspbuffer(ByVal rtspstate As cRTSPState, ByVal data As Byte(), ByVal datasize As Integer)
        '
        Dim offset As Integer
        Dim mainend As Integer
        Dim tunnelend As Integer
        Dim mainread As Integer
        Dim mainstring As String
        Dim mainlength As Integer
        Dim tunnelread As Integer
        Dim tunnelled As Boolean
        Dim reconnectflag As Boolean
        Dim tunnelstring As String
        Dim tunnellength As Integer
        Dim binaryread As Integer
        '
        'A) Abort parsing at once when an error has occurred.
        If rtspstate.parseerror Then
            ' parseerror latches: once set, every later chunk is dropped until a reconnect creates
            ' a new state.
            Exit Sub
        End If
        'B) If not waiting for data, nothing is parsed.
        If rtspstate.awaitingdata = False Then
            Exit Sub
        End If
        '
        Do
            '
            'C) Process the data according to the current receive type.
            Select Case rtspstate.receivetype
                Case 100
                    'HTTP response on the GET request (HTTP tunnelling).
                    '
                    'A) Check the length of the collected response: a maximum response of 100 kbytes is allowed.
                    mainstring = System.Text.Encoding.ASCII.GetString(data, offset, datasize - offset)
                    ' The chunk from offset onward is decoded as ASCII even if it also holds the
                    ' start of the next message. Only the part up to the header end is kept below.
                    mainlength = rtspstate.mainresponsestring.Length
                    ' The cap applies to text already collected, so a header can exceed it by at
                    ' most one chunk before it is rejected.
                    If mainlength > MAXRESPONSE Then
                        rtspstate.mainresponsestring = ""
                        rtspstate.parseerror = True
                    End If
                    If rtspstate.parseerror = True Then
                        Exit Sub
                    End If
                    'B) Look for the end of the header and handle a complete response.
                    rtspstate.mainresponsestring &= mainstring
                    ' LF CR LF is the tail of the CR LF CR LF that ends a header, and +3 points
                    ' just past it.
                    mainend = rtspstate.mainresponsestring.IndexOf(ControlChars.Lf & ControlChars.Cr & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                    If mainend > -1 Then
                        'The offset is an index in data, not in rtspstate.mainresponsestring.
                        offset += (mainend + 3) - mainlength
                        rtspstate.mainresponsestring = rtspstate.mainresponsestring.Substring(0, mainend + 3)
                        parsehttpresponsestring(rtspstate, reconnectflag)
                        rtspstate.mainresponsestring = ""
                        ' reconnectflag means a new connection was started for the next step. The
                        ' rest of this chunk belongs to the old exchange and is dropped.
                        If reconnectflag = True Then
                            Exit Do
                        End If
                    Else
                        offset = datasize
                    End If
                    '
                Case 101
                    'HTTP content following an unauthorised response on the GET request.
                    'The content is skipped according to the content-length header.
                    tunnelread = rtspstate.httpdatasize - rtspstate.httpdataread
                    ' Skips the body of a 401 reply, taking at most the bytes still owed, limited
                    ' to what remains in this chunk. Once all are skipped, the GET is sent again
                    ' on a fresh slot 0 with the parsed credentials.
                    If tunnelread > datasize - offset Then
                        tunnelread = datasize - offset
                    End If
                    offset += tunnelread
                    rtspstate.httpdataread += tunnelread
                    If rtspstate.httpdataread = rtspstate.httpdatasize Then
                        Select Case rtspstate.maincommand
                            Case "GET"
                                'Reset the counters and connect again with the next command.
                                rtspstate.httpdatasize = 0
                                rtspstate.httpdataread = 0
                                rtspstate.receivetype = 100
                                creatertspconnection(rtspstate)
                                Exit Do
                        End Select
                    End If
                    '
                Case 0
                    'RTSP responses. With RTP over RTSP, interleaved binary data starts with a $ symbol.
                    If ((rtsptransport And RTPTransport.RTPOVERRTSP) = RTPTransport.RTPOVERRTSP) Then
                        ' Under interleaved transport, a "$" (36) at the current position starts a
                        ' binary frame instead of text, and the count of header bytes starts again
                        ' from zero.
                        If data(offset) = 36 Then
                            offset += 1
                            tunnelled = True
                            rtspstate.receivetype = 2
                            rtspstate.binarydataoffset = 0
                        Else
                            tunnelled = False
                        End If
                    End If
                    If tunnelled = False Then
                        'A) Check the length of the collected response.
                        tunnelstring = System.Text.Encoding.ASCII.GetString(data, offset, datasize - offset)
                        tunnellength = rtspstate.mainresponsestring.Length
                        If tunnellength > MAXRESPONSE Then
                            rtspstate.mainresponsestring = ""
                            rtspstate.parseerror = True
                        End If
                        If rtspstate.parseerror = True Then
                            Exit Sub
                        End If
                        '
                        'B) Look for the end of the header and handle a complete response.
                        rtspstate.mainresponsestring &= tunnelstring
                        tunnelend = rtspstate.mainresponsestring.IndexOf(ControlChars.Lf & ControlChars.Cr & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                        If tunnelend = -1 Then
                            ' Without LF CR LF, CR CR LF is also accepted as the header end. Both
                            ' patterns are three characters long, so the same +3 applies.
                            tunnelend = rtspstate.mainresponsestring.IndexOf(ControlChars.Cr & ControlChars.Cr & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                        End If
                        If tunnelend > -1 Then
                            'The offset is an index in data, not in rtspstate.mainresponsestring.
                            offset += (tunnelend + 3) - tunnellength
                            rtspstate.mainresponsestring = rtspstate.mainresponsestring.Substring(0, tunnelend + 3)
                            parsertspresponsestring(rtspstate)
                            ' A reply whose handler did not switch to a body state but which
                            ' declares a Content-Length has its body skipped through receivetype
                            ' 4. A GET_PARAMETER reply with a body is one example.
                            If (rtspstate.receivetype = 0) AndAlso (rtspstate.parseerror = False) AndAlso parsecontentlength(rtspstate, rtspstate.mainresponsestring, "RTSP") Then
                                rtspstate.rtspdatasize = rtspstate.contentrtsplength
                                rtspstate.rtspdataread = 0
                                rtspstate.receivetype = 4
                            End If
                            rtspstate.mainresponsestring = ""
                            If reconnectflag = True Then
                                Exit Do
                            End If
                        Else
                            offset = datasize
                        End If
                        '
                    End If
                    '
                Case 1
                    '
                    'A) Collect the RTSP content.
                    'B) See if reception is completely done.
                    mainread = rtspstate.rtspdatasize - rtspstate.rtspdataread
                    ' Collects the SDP body across chunks, up to rtspdatasize bytes in total.
                    If mainread > datasize - offset Then
                        mainread = datasize - offset
                    End If
                    rtspstate.rtspdatastring &= System.Text.Encoding.UTF8.GetString(data, offset, mainread)
                    offset += mainread
                    rtspstate.rtspdataread += mainread
                    If rtspstate.rtspdataread = rtspstate.rtspdatasize Then
                        ' Only DESCRIBE bodies are expected here. A valid SDP chooses the first
                        ' SETUP: video when a video subsession exists, otherwise audio.
                        Select Case rtspstate.maincommand
                            Case "DESCRIBE"
                                If Not parsesdpdescription(rtspstate, rtspstate.rtspdatastring) Then
                                    rtspstate.parseerror = True
                                End If
                                rtspstate.rtspdatastring = ""
                                rtspstate.rtspdatasize = 0
                                rtspstate.rtspdataread = 0
                                rtspstate.receivetype = 0
                                If Not rtspstate.parseerror Then
                                    rtspstate.cseq += 1
                                    rtspstate.maincommand = "SETUP"
                                    rtspstate.reconnected = False
                                    If rtspstate.videosubsessionexists Then
                                        rtspstate.setupmedia = "VIDEO"
                                    ElseIf rtspstate.audiosubsessionexists Then
                                        rtspstate.setupmedia = "AUDIO"
                                    End If
                                    sendcontrolcommand(rtspstate)
                                End If
                        End Select
                    End If
                    '
                Case 4
                    'RTSP content that is not used, skipped according to the content-length header.
                    mainread = rtspstate.rtspdatasize - rtspstate.rtspdataread
                    ' Same counting as for an SDP body, but the bytes are not kept.
                    If mainread > datasize - offset Then
                        mainread = datasize - offset
                    End If
                    offset += mainread
                    rtspstate.rtspdataread += mainread
                    If rtspstate.rtspdataread = rtspstate.rtspdatasize Then
                        rtspstate.rtspdatasize = 0
                        rtspstate.rtspdataread = 0
                        rtspstate.receivetype = 0
                    End If
                    '
                Case 2
                    'Interleaved header after the $ symbol:
                    '  a) The channel.
                    '  b) The size of the data bytes.
                    binaryread = 3 - rtspstate.binarydataoffset
                    ' The 3 header bytes after "$" may be split across chunks. binarydataoffset
                    ' counts how many are already in binaryheader.
                    If binaryread > datasize - offset Then
                        binaryread = datasize - offset
                    End If
                    System.Buffer.BlockCopy(data, offset, rtspstate.binaryheader, rtspstate.binarydataoffset, binaryread)
                    offset += binaryread
                    rtspstate.binarydataoffset += binaryread
                    If rtspstate.binarydataoffset = 3 Then
                        rtspstate.binarychannel = rtspstate.binaryheader(0)
                        ' Byte 0 is the channel and bytes 1 and 2 give the payload size, read by
                        ' cBitPower.FastConvert2. binarydata is sized exactly to that size.
                        rtspstate.binarydatasize = cBitPower.FastConvert2(rtspstate.binaryheader, 1)
                        rtspstate.binarydataoffset = 0
                        ReDim rtspstate.binarydata(rtspstate.binarydatasize - 1)
                        ' A frame must be on a channel returned by the SETUP of a subsession that
                        ' was set up. Any other channel counts as a parse error and ends all
                        ' further parsing for this state.
                        Select Case rtspstate.binarychannel
                            Case rtspstate.videortpchannel, rtspstate.videortcpchannel
                                If rtspstate.videosubsessionsetup Then
                                    rtspstate.receivetype = 3
                                Else
                                    rtspstate.parseerror = True
                                End If
                            Case rtspstate.audiortpchannel, rtspstate.audiortcpchannel
                                If rtspstate.audiosubsessionsetup Then
                                    rtspstate.receivetype = 3
                                Else
                                    rtspstate.parseerror = True
                                End If
                            Case Else
                                rtspstate.parseerror = True
                        End Select
                    End If

                Case 3
                    'Collect the interleaved binary data and pass it on.
                    binaryread = rtspstate.binarydatasize - rtspstate.binarydataoffset
                    ' Collects the payload across chunks, then passes RTP to the receiver and RTCP
                    ' to the matching cRTCP object. A frame that arrives before the receivers
                    ' exist is dropped.
                    If binaryread > datasize - offset Then
                        binaryread = datasize - offset
                    End If
                    System.Buffer.BlockCopy(data, offset, rtspstate.binarydata, rtspstate.binarydataoffset, binaryread)
                    offset += binaryread
                    rtspstate.binarydataoffset += binaryread
                    If rtspstate.binarydataoffset = rtspstate.binarydatasize Then
                        Select Case rtspstate.binarychannel
                            Case rtspstate.videortpchannel
                                If Not rtspstate.videortpreceiver Is Nothing Then
                                    rtspstate.videortpreceiver.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                End If
                            Case rtspstate.videortcpchannel
                                If Not rtspstate.videortcp Is Nothing Then
                                    rtspstate.videortcp.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                End If
                            Case rtspstate.audiortpchannel
                                If Not rtspstate.audiortpreceiver Is Nothing Then
                                    rtspstate.audiortpreceiver.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                End If
                            Case rtspstate.audiortcpchannel
                                If Not rtspstate.audiortcp Is Nothing Then
                                    rtspstate.audiortcp.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                End If
                        End Select
                        ' Back to 0, so the next byte is checked again for "$" or RTSP text.
                        rtspstate.receivetype = 0
                    End If
                    '
            End Select
            'D) Stop on a parse error.
            If rtspstate.parseerror Then
                Exit Do
            End If
        Loop Until offset = datasize
        '
    End Sub
    Private Sub parsertspresponsestring(ByVal rtspstate As cRTSPState)
        '
        Dim responsecode As Integer
        Dim cseqcode As Integer
        Dim session As String
        '
        'A) Report function.
        'B) 1) Parse the status line.
        tryreport(rtspstate.mainresponsestring)
        ' The status line must start with RTSP/ and contain a code and at least one more token.
        If Not parsestatusline(rtspstate.mainresponsestring, "RTSP", responsecode) Then
            rtspstate.parseerror = True
            Exit Sub
        End If
        Select Case responsecode
            Case 200
            Case 401
            Case 407
            Case Else
                ' Failure codes other than 401 and 407 on OPTIONS or DESCRIBE switch to the
                ' secondary path, if a distinct one exists. The reconnect is queued to the thread
                ' pool rather than run inside this receive callback.
                If (rtspstate.maincommand = "OPTIONS") Or _
                    (rtspstate.maincommand = "DESCRIBE") Then
                    If (Me.rtsppath2 <> "") And (Me.rtsppath2 <> rtspstate.rtsppath) Then
                        ThreadPool.QueueUserWorkItem(AddressOf reconnectcallback, 1)
                        Exit Sub
                    End If
                End If
        End Select
        '   2) Parse the cseq line and match CSeq with the preceding command.
        '      Keepalive parameter commands are not matched.
        If Not parsecseqline(rtspstate.mainresponsestring, cseqcode) Then
            rtspstate.parseerror = True
            Exit Sub
        End If
        ' Keepalive replies are exempt because the keepalive changes maincommand and cseq from its
        ' own timer. Every other reply must echo the current cseq, or the session fails.
        If (rtspstate.maincommand <> "SET_PARAMETER") And _
            (rtspstate.maincommand <> "GET_PARAMETER") And _
            (cseqcode <> rtspstate.cseq) Then
            rtspstate.parseerror = True
            Exit Sub
        End If
        '   3) Handle the response and prepare the next command.
        Select Case responsecode
            Case 200
                Select Case rtspstate.maincommand
                    Case "OPTIONS"
                        rtspstate.cseq += 1
                        rtspstate.maincommand = "DESCRIBE"
                        rtspstate.setparameterflag = False
                        rtspstate.getparameterflag = False
                        ' The whole OPTIONS reply is searched for the two method names. Their
                        ' presence decides whether the keepalive timer may later send
                        ' SET_PARAMETER or GET_PARAMETER.
                        If rtspstate.mainresponsestring.IndexOf("SET_PARAMETER", StringComparison.OrdinalIgnoreCase) > -1 Then
                            rtspstate.setparameterflag = True
                        End If
                        If rtspstate.mainresponsestring.IndexOf("GET_PARAMETER", StringComparison.OrdinalIgnoreCase) > -1 Then
                            rtspstate.getparameterflag = True
                        End If
                        rtspstate.reconnected = False
                        sendcontrolcommand(rtspstate)
                    Case "DESCRIBE"
                        ' DESCRIBE must declare an SDP content type and a non-zero Content-Length.
                        ' Content-Base is optional and only affects composesubsessionurl. The body
                        ' itself is read under receivetype 1.
                        If Not parsertspcontenttype(rtspstate, rtspstate.mainresponsestring) Then
                            rtspstate.parseerror = True
                            Exit Sub
                        End If
                        If Not parsecontentlength(rtspstate, rtspstate.mainresponsestring, "RTSP") Then
                            rtspstate.parseerror = True
                            Exit Sub
                        End If
                        Call parsecontentbase(rtspstate, rtspstate.mainresponsestring)
                        rtspstate.rtspdatasize = rtspstate.contentrtsplength
                        rtspstate.receivetype = 1
                    Case "SETUP"
                        session = ""
                        If Not parsertspsession(rtspstate.mainresponsestring, session) Then
                            rtspstate.parseerror = True
                            Exit Sub
                        End If
                        ' The first SETUP fixes the session id, and every later SETUP must return
                        ' the same id or the session fails.
                        If rtspstate.rtspsession = "" Then
                            rtspstate.rtspsession = session
                        ElseIf rtspstate.rtspsession <> session Then
                            rtspstate.parseerror = True
                            Exit Sub
                        End If
                        If Not parsetransport(rtspstate, rtspstate.mainresponsestring) Then
                            rtspstate.parseerror = True
                            Exit Sub
                        End If
                        If rtspstate.setupmedia = "VIDEO" Then
                            rtspstate.videosubsessionsetup = True
                        Else
                            rtspstate.audiosubsessionsetup = True
                        End If
                        ' After video, audio is set up when it exists. Otherwise the receivers are
                        ' installed and PLAY follows.
                        If (rtspstate.setupmedia = "VIDEO") And (rtspstate.audiosubsessionexists = True) Then
                            rtspstate.cseq += 1
                            rtspstate.maincommand = "SETUP"
                            rtspstate.reconnected = False
                            rtspstate.setupmedia = "AUDIO"
                            sendcontrolcommand(rtspstate)
                        Else
                            ' udphandle is taken with a zero timeout. When detachcore already
                            ' holds it, the session is closing, so no receivers are created and
                            ' PLAY is not sent.
                            If Not rtspstate.udphandle.WaitOne(0, False) Then
                                Exit Sub
                            End If
                            installreceivers(rtspstate)
                            rtspstate.udphandle.Set()
                            rtspstate.cseq += 1
                            rtspstate.maincommand = "PLAY"
                            rtspstate.reconnected = False
                            sendcontrolcommand(rtspstate)
                        End If
                    Case "PLAY"
                        'A teardown command is possible now.
                        Threading.Interlocked.Exchange(rtspstate.teardown, 1)
                        If Not parsertpinfo(rtspstate, rtspstate.mainresponsestring) Then
                            '
                        End If
                    Case "TEARDOWN"
                        rtspstate.teardownhandle.Set()
                End Select
            Case 401
                'Authenticate once.
                If (rtspusername <> "") And (rtspstate.authset = False) Then
                    ' Only one authentication round per state: authset stays True, so a second 401
                    ' sends nothing more until a reconnect. This path needs a user name, while the
                    ' HTTPS path also accepts a password alone.
                    rtspstate.authset = True
                    If parseauthenticationheaders(rtspstate, rtspstate.mainresponsestring) Then
                        rtspstate.cseq += 1
                        rtspstate.reconnected = False
                        sendcontrolcommand(rtspstate)
                    Else
                        rtspstate.parseerror = True
                    End If
                End If
            Case 407
                'No proxies
            Case Else
                'Other errors such as 451 unsupported header.
        End Select
        '
    End Sub
    Private Sub parsehttpresponsestring(ByVal rtspstate As cRTSPState, ByRef reconnectflag As Boolean)
        '
        Dim responsecode As Integer
        '
        'A) Report function.
        'B) Parse the status line.
        tryreport(rtspstate.mainresponsestring)
        ' Cleared first, so the caller sees True only when this reply started a new connection.
        reconnectflag = False
        If Not parsestatusline(rtspstate.mainresponsestring, "HTTP", responsecode) Then
            rtspstate.parseerror = True
            Exit Sub
        End If
        Select Case responsecode
            Case 200
                Select Case rtspstate.maincommand
                    Case "GET"
                        'The GET response must have the application/x-rtsp-tunnel content type,
                        'after that the POST connection is created.
                        If Not parsehttpcontenttype(rtspstate.mainresponsestring) Then
                            rtspstate.parseerror = True
                            Exit Sub
                        End If
                        rtspstate.receivetype = 0
                        rtspstate.maincommand = "POST"
                        reconnectflag = True
                        creatertspconnection(rtspstate)
                    Case "POST"
                End Select
            Case 401
                If (rtspusername <> "") And (rtspstate.authset = False) Then
                    rtspstate.authset = True
                    If parseauthenticationheaders(rtspstate, rtspstate.mainresponsestring) Then
                        ' With a Content-Length, the 401 body is skipped first and the GET is sent
                        ' again after it. Without one, the GET is sent again at once.
                        If parsecontentlength(rtspstate, rtspstate.mainresponsestring, "HTTP") Then
                            'Content length successfully parsed: skip the content first.
                            rtspstate.httpdatasize = rtspstate.contenthttplength
                            rtspstate.receivetype = 101
                        Else
                            'No content length: reconnect at once.
                            reconnectflag = True
                            creatertspconnection(rtspstate)
                        End If
                    Else
                        rtspstate.parseerror = True
                    End If
                End If
            Case Else
                If (rtspstate.maincommand = "GET") Then
                    If (Me.rtsppath2 <> "") And (Me.rtsppath2 <> rtspstate.rtsppath) Then
                        ThreadPool.QueueUserWorkItem(AddressOf reconnectcallback, 1)
                        Exit Sub
                    End If
                End If
        End Select
        '
    End Sub
    Private Function parsertspcontenttype(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        '
        Dim typeindex As Integer
        Dim delimiterindex As Integer
        Dim typestring As String
        '
        typeindex = response.IndexOf("Content-Type:", StringComparison.OrdinalIgnoreCase)
        If typeindex = -1 Then
            Return False
        End If
        delimiterindex = response.IndexOfAny(DELIMITERS, typeindex)
        If delimiterindex = -1 Then
            Return False
        End If
        typestring = response.Substring(typeindex, delimiterindex - typeindex)
        ' Substring(13) removes "Content-Type:", which is 13 characters long. The check then looks
        ' for application/sdp anywhere in the value.
        typestring = typestring.Substring(13).Trim()
        If typestring.IndexOf("application/sdp", StringComparison.OrdinalIgnoreCase) = -1 Then
            Return False
        End If
        rtspstate.contenttype = typestring
        Return True
        '
    End Function
    Private Function parsehttpcontenttype(ByVal response As String) As Boolean
        '
        Dim typeindex As Integer
        Dim delimiterindex As Integer
        Dim typestring As String
        '
        typeindex = response.IndexOf("Content-Type:", StringComparison.OrdinalIgnoreCase)
        If typeindex = -1 Then
            Return False
        End If
        delimiterindex = response.IndexOfAny(DELIMITERS, typeindex)
        If delimiterindex = -1 Then
            Return False
        End If
        typestring = response.Substring(typeindex, delimiterindex - typeindex)
        typestring = typestring.Substring(13).Trim()
        ' A substring test on the tunnel type, so both the -tunnel and the -tunnelled forms match.
        If typestring.IndexOf("application/x-rtsp-tunnel", StringComparison.OrdinalIgnoreCase) = -1 Then
            Return False
        End If
        Return True
        '
    End Function
    Private Function parsecontentbase(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        '
        Dim baseindex As Integer
        Dim delimiterindex As Integer
        Dim basestring As String
        '
        rtspstate.contentbase = ""
        baseindex = response.IndexOf("Content-Base:", StringComparison.OrdinalIgnoreCase)
        If baseindex = -1 Then
            Return False
        End If
        delimiterindex = response.IndexOfAny(DELIMITERS, baseindex)
        If delimiterindex = -1 Then
            Return False
        End If
        basestring = response.Substring(baseindex, delimiterindex - baseindex)
        ' "Content-Base:" is also 13 characters. A slash is appended when missing, so a relative
        ' control value can be added directly behind it.
        basestring = basestring.Substring(13).Trim()
        If (basestring <> "") And (basestring.EndsWith("/") = False) Then
            basestring &= "/"
        End If
        rtspstate.contentbase = basestring
        Return True
        '
    End Function
    Private Function parsecontentlength(ByVal rtspstate As cRTSPState, ByVal response As String, ByVal protocol As String) As Boolean
        '
        Dim lengthindex As Integer
        Dim delimiterindex As Integer
        Dim lengthstring As String
        Dim spaceseparation As String()
        Dim lengthvalue As Short
        '
        lengthindex = response.IndexOf("Content-Length:", StringComparison.OrdinalIgnoreCase)
        If lengthindex = -1 Then
            Return False
        End If
        delimiterindex = response.IndexOfAny(DELIMITERS, lengthindex)
        If delimiterindex = -1 Then
            Return False
        End If
        lengthstring = response.Substring(lengthindex, delimiterindex - lengthindex)
        ' Expects the value as a separate token after the colon; for example, "Content-Length:
        ' 512" gives 512. The value is parsed into a Short, and zero counts as absent.
        spaceseparation = lengthstring.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(spaceseparation) < 1 Then
            Return False
        End If
        If Not cCommon.ParseValue(spaceseparation(1), lengthvalue) Then
            Return False
        End If
        If lengthvalue = 0 Then
            Return False
        End If
        ' The protocol argument chooses the field that receives the value: RTSP bodies use
        ' contentrtsplength and the tunnel 401 body uses contenthttplength.
        If protocol = "RTSP" Then
            rtspstate.contentrtsplength = lengthvalue
        End If
        If protocol = "HTTP" Then
            rtspstate.contenthttplength = lengthvalue
        End If
        Return True
        '
    End Function
    Private Function parseauthenticationheaders(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        '
        'A) Check the WWW-Authenticate: lines.
        'B) Compare the scheme and parse the parameters into the rtsp state.
        '   The result is True as soon as one scheme has been parsed.
        Dim authline As String()
        Dim responseline As String
        Dim stringindex As Integer
        Dim startpos As Integer
        Dim endpos As Integer
        Dim nextpos As Integer
        '
        stringindex = response.IndexOf("WWW-Authenticate:", StringComparison.OrdinalIgnoreCase)
        ' Every WWW-Authenticate line is examined. Once one scheme has been parsed, the result
        ' stays True even if a later malformed line ends the loop early.
        Do While stringindex > -1
            nextpos = response.IndexOfAny(DELIMITERS, stringindex)
            If nextpos = -1 Then
                Exit Function
            End If
            responseline = response.Substring(stringindex, nextpos - stringindex)
            authline = responseline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
            If UBound(authline) < 1 Then
                Exit Function
            End If
            Select Case authline(1).ToUpperInvariant()
                Case "BASIC"
                    ' Basic needs a third token starting with realm=. The realm value itself is
                    ' not stored.
                    If UBound(authline) < 2 Then
                        Exit Function
                    End If
                    If authline(2).StartsWith("realm=", StringComparison.OrdinalIgnoreCase) = False Then
                        Exit Function
                    End If
                    rtspstate.basicauth = True
                    parseauthenticationheaders = True
                    'RFC 2617 DIGEST
                Case "DIGEST"
                    ' The offset 7 skips nonce=" and realm=", and 8 skips opaque=". Each value
                    ' runs up to the next quote.
                    startpos = responseline.IndexOf("nonce=" & ControlChars.Quote, StringComparison.OrdinalIgnoreCase)
                    If startpos = -1 Then Exit Function
                    endpos = responseline.IndexOf(ControlChars.Quote, startpos + 7)
                    If endpos = -1 Then Exit Function
                    rtspstate.digestnonce = responseline.Substring(startpos + 7, endpos - startpos - 7)
                    startpos = responseline.IndexOf("realm=" & ControlChars.Quote, StringComparison.OrdinalIgnoreCase)
                    If startpos = -1 Then Exit Function
                    endpos = responseline.IndexOf(ControlChars.Quote, startpos + 7)
                    If endpos = -1 Then Exit Function
                    rtspstate.digestrealm = responseline.Substring(startpos + 7, endpos - startpos - 7)
                    rtspstate.digestauth = True
                    ' Both digest URIs are fixed here, and sendcontrolcommand picks one by method.
                    rtspstate.digestrtspuri = RTSPPROTOCOL & Me.rtsphost & rtspstate.rtsppath
                    rtspstate.digesthttpuri = HTTPPROTOCOL & Me.rtsphost & rtspstate.rtsppath
                    parseauthenticationheaders = True
                    startpos = responseline.IndexOf("opaque=" & ControlChars.Quote, StringComparison.OrdinalIgnoreCase)
                    If startpos > -1 Then
                        endpos = responseline.IndexOf(ControlChars.Quote, startpos + 8)
                        If endpos > -1 Then
                            rtspstate.digestopaque = responseline.Substring(startpos + 8, endpos - startpos - 8)
                        End If
                    End If
            End Select
            stringindex = response.IndexOf("WWW-Authenticate:", nextpos, StringComparison.OrdinalIgnoreCase)
        Loop
        '
    End Function
    Private Function parsestatusline(ByVal response As String, ByVal protocol As String, ByRef responsecode As Integer) As Boolean
        '
        Dim delimiterindex As Integer
        Dim statusstring As String
        Dim spaceseparation As String()
        Dim responsecodevalue As Short
        '
        delimiterindex = response.IndexOfAny(DELIMITERS)
        ' Only the first line is read, and it needs three tokens. "RTSP/1.0 200 OK" gives 200,
        ' while a status line without a reason phrase is rejected.
        If delimiterindex = -1 Then
            Return False
        End If
        statusstring = response.Substring(0, delimiterindex)
        spaceseparation = statusstring.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(spaceseparation) < 2 Then
            Return False
        End If
        If spaceseparation(0).StartsWith(protocol & "/", StringComparison.OrdinalIgnoreCase) = False Then
            Return False
        End If
        ' The code is parsed into a Short before it is widened to Integer.
        If Not cCommon.ParseValue(spaceseparation(1), responsecodevalue) Then
            Return False
        End If
        responsecode = responsecodevalue
        Return True
        '
    End Function
    Private Function parsecseqline(ByVal response As String, ByRef cseqcode As Integer) As Boolean
        '
        Dim cseqindex As Integer
        Dim delimiterindex As Integer
        Dim cseqstring As String
        Dim spaceseparation As String()
        Dim cseqcodevalue As Integer
        '
        cseqindex = response.IndexOf("CSeq:", StringComparison.OrdinalIgnoreCase)
        ' Finds the first "CSeq:" anywhere in the header and reads the next token; for example,
        ' "CSeq: 3" gives 3.
        If cseqindex = -1 Then
            Return False
        End If
        delimiterindex = response.IndexOfAny(DELIMITERS, cseqindex)
        If delimiterindex = -1 Then
            Return False
        End If
        cseqstring = response.Substring(cseqindex, delimiterindex - cseqindex)
        spaceseparation = cseqstring.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(spaceseparation) < 1 Then
            Return False
        End If
        If Not cCommon.ParseValue(spaceseparation(1), cseqcodevalue) Then
            Return False
        End If
        cseqcode = cseqcodevalue
        Return True
        '
    End Function
    Private Function tohexstring(ByVal data As Byte()) As String
        '
        Dim i As Integer
        Dim resultstring As String = ""
        '
        For i = 0 To UBound(data)
            ' Two lowercase hex digits per byte; for example, bytes 10 and 255 give "0aff".
            resultstring &= data(i).ToString("x2")
        Next i
        Return resultstring
        '
    End Function
    Private Function parsesdpdescription(ByVal rtspstate As cRTSPState, ByVal sdpdescription As String) As Boolean
        '
        Dim videopayload, audiopayload As Integer
        Dim videortpmap, audiortpmap As String
        Dim videofmtp, audiofmtp As String
        Dim videocontrol, audiocontrol As String
        Dim sdpimportantlines As New List(Of String)
        Dim versionline As Integer
        Dim videoline, audioline As Integer
        Dim sessioninfoline, sessionnameline As Integer
        Dim timeline As Integer
        Dim sdplines As String()
        Dim sdplength As Integer
        Dim linecount As Integer
        Dim fullmedia As String
        '
        'A) Report the sdp description.
        '   A valid sdp has a version line (v=0) as the first line and
        '   contains at least one m= line with appropriate attributes.
        versionline = -1
        sessioninfoline = -1
        sessionnameline = -1
        timeline = -1
        videoline = -1
        audioline = -1
        Me.tryreport("Received SDP description." & ControlChars.CrLf & sdpdescription)
        'B) Separate the sdp lines and search for the important lines.
        '   Only the first line of each kind is used.
        sdplines = sdpdescription.Split(DELIMITERS, StringSplitOptions.RemoveEmptyEntries)
        For linecount = 0 To UBound(sdplines)
            sdplines(linecount) = sdplines(linecount).TrimStart()
            If sdplines(linecount) <> "" Then
                sdpimportantlines.Add(sdplines(linecount))
            End If
        Next
        For sdplength = 0 To sdpimportantlines.Count - 1
            If sdpimportantlines(sdplength).StartsWith("v=") Then
                If versionline = -1 Then
                    versionline = sdplength
                End If
            ElseIf sdpimportantlines(sdplength).StartsWith("o=") Then
                If sessioninfoline = -1 Then
                    sessioninfoline = sdplength
                End If
            ElseIf sdpimportantlines(sdplength).StartsWith("s=") Then
                If sessionnameline = -1 Then
                    sessionnameline = sdplength
                End If
            ElseIf sdpimportantlines(sdplength).StartsWith("t=") Then
                If timeline = -1 Then
                    timeline = sdplength
                End If
            ElseIf sdpimportantlines(sdplength).StartsWith("m=video") Then
                If videoline = -1 Then
                    If parsesdpmvideoline(sdpimportantlines(sdplength), videopayload) Then
                        videoline = sdplength
                    End If
                End If
            ElseIf sdpimportantlines(sdplength).StartsWith("m=audio") Then
                If audioline = -1 Then
                    If parsesdpmaudioline(sdpimportantlines(sdplength), audiopayload) Then
                        audioline = sdplength
                    End If
                End If
            End If
        Next
        'C) If configured for no audio, clear the audioline if any
        If (audioline > -1) And (Me.rtspuseaudio = False) Then
            ' With useaudio False, the audio media is treated as absent.
            audioline = -1
        End If
        'D) Check for the version line and valid video or audio lines.
        If (versionline = 0) Then
            ' v= must be the first remaining line, not merely present somewhere.
            If (videoline = -1) And (audioline = -1) Then
                Return False
            End If
        Else
            Return False
        End If
        'E) Parse sdp line attributes.
        videortpmap = ""
        audiortpmap = ""
        videofmtp = ""
        audiofmtp = ""
        videocontrol = ""
        audiocontrol = ""
        If videoline > -1 Then
            sdplength = videoline
            Do
                sdplength = sdplength + 1
                If sdplength = sdpimportantlines.Count Then
                    Exit Do
                End If
                If sdpimportantlines(sdplength).StartsWith("m=") Then
                    Exit Do
                End If
                ' Attributes are matched by prefix with the payload number of the chosen m= line,
                ' and only the first rtpmap, fmtp and control in the media block count. For
                ' example, payload 96 and "a=rtpmap:96 H264/90000" give videortpmap "H264/90000".
                fullmedia = "a=rtpmap:" & cConvert.ToString(videopayload)
                If sdpimportantlines(sdplength).StartsWith(fullmedia, StringComparison.OrdinalIgnoreCase) Then
                    If videortpmap = "" Then
                        videortpmap = sdpimportantlines(sdplength).Substring(fullmedia.Length).TrimStart()
                    End If
                End If
                fullmedia = "a=fmtp:" & cConvert.ToString(videopayload)
                If sdpimportantlines(sdplength).StartsWith(fullmedia, StringComparison.OrdinalIgnoreCase) Then
                    If videofmtp = "" Then
                        videofmtp = sdpimportantlines(sdplength).Substring(fullmedia.Length).TrimStart()
                    End If
                End If
                fullmedia = "a=control:"
                If sdpimportantlines(sdplength).StartsWith(fullmedia, StringComparison.OrdinalIgnoreCase) Then
                    If videocontrol = "" Then
                        videocontrol = sdpimportantlines(sdplength).Substring(fullmedia.Length).Trim()
                    End If
                End If
            Loop
        End If
        If audioline > -1 Then
            sdplength = audioline
            Do
                sdplength = sdplength + 1
                If sdplength = sdpimportantlines.Count Then
                    Exit Do
                End If
                If sdpimportantlines(sdplength).StartsWith("m=") Then
                    Exit Do
                End If
                fullmedia = "a=rtpmap:" & cConvert.ToString(audiopayload)
                If sdpimportantlines(sdplength).StartsWith(fullmedia, StringComparison.OrdinalIgnoreCase) Then
                    If audiortpmap = "" Then
                        audiortpmap = sdpimportantlines(sdplength).Substring(fullmedia.Length).TrimStart()
                    End If
                End If
                fullmedia = "a=fmtp:" & cConvert.ToString(audiopayload)
                If sdpimportantlines(sdplength).StartsWith(fullmedia, StringComparison.OrdinalIgnoreCase) Then
                    If audiofmtp = "" Then
                        audiofmtp = sdpimportantlines(sdplength).Substring(fullmedia.Length).TrimStart()
                    End If
                End If
                fullmedia = "a=control:"
                If sdpimportantlines(sdplength).StartsWith(fullmedia, StringComparison.OrdinalIgnoreCase) Then
                    If audiocontrol = "" Then
                        audiocontrol = sdpimportantlines(sdplength).Substring(fullmedia.Length).Trim()
                    End If
                End If
            Loop
        End If
        'F) With both a video and an audio line, at least one control attribute is required.
        If (videoline > -1) And (audioline > -1) And (videocontrol = "") And (audiocontrol = "") Then
            ' With two media, at least one must name a control URL. Otherwise composesubsessionurl
            ' would return the main address for both SETUPs.
            Return False
        End If
        'G) Create the sub session details.
        If Not videoline = -1 Then
            rtspstate.videosubsessionexists = True
            rtspstate.videopayload = videopayload
            rtspstate.videortpmap = videortpmap
            rtspstate.videofmtp = videofmtp
            rtspstate.videocontrol = videocontrol
        End If
        If Not audioline = -1 Then
            rtspstate.audiosubsessionexists = True
            rtspstate.audiopayload = audiopayload
            rtspstate.audiortpmap = audiortpmap
            rtspstate.audiofmtp = audiofmtp
            rtspstate.audiocontrol = audiocontrol
        End If
        rtspstate.sdpdescription = sdpdescription
        '
        If rtspstate.videosubsessionexists Then
            ' Each media is verified on its own. An unsupported one is dropped, and the other may
            ' still carry the session.
            If Not verifyvideopayload(rtspstate) Then
                rtspstate.videosubsessionexists = False
            End If
        End If
        If rtspstate.audiosubsessionexists Then
            If Not verifyaudiopayload(rtspstate) Then
                rtspstate.audiosubsessionexists = False
            End If
        End If
        If Not rtspstate.videosubsessionexists And Not rtspstate.audiosubsessionexists Then
            Return False
        End If
        Return True
        '
    End Function
    Private Function parsesdpmvideoline(ByVal sdpline As String, ByRef payload As Integer) As Boolean
        '
        Dim lineparts As String() = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        Dim payloadvalue As Integer
        '
        If UBound(lineparts) < 3 Then Return False
        ' Needs at least "m=video port RTP/AVP payload", and only the first payload format is
        ' used; for example, "m=video 0 RTP/AVP 96" gives 96.
        If lineparts(2).ToUpperInvariant() <> "RTP/AVP" Then Return False
        If Not cCommon.ParseValue(lineparts(3), payloadvalue) Then Return False
        payload = payloadvalue
        Return True
        '
    End Function
    Private Function parsesdpmaudioline(ByVal sdpline As String, ByRef payload As Integer) As Boolean
        '
        Dim lineparts As String() = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        Dim payloadvalue As Integer
        '
        If UBound(lineparts) < 3 Then Return False
        ' Same rule as for video; for example, "m=audio 0 RTP/AVP 0" gives payload 0.
        If lineparts(2).ToUpperInvariant() <> "RTP/AVP" Then Return False
        If Not cCommon.ParseValue(lineparts(3), payloadvalue) Then Return False
        payload = payloadvalue
        Return True
        '
    End Function
    Private Function composesubsessionurl(ByVal rtspstate As cRTSPState) As String
        '
        Dim rtspaddressindex As Integer
        '
        Select Case rtspstate.setupmedia
            Case "VIDEO"
                '   1) An absolute control line is used as it is.
                '      With a content base, the control line is appended to it.
                '      Otherwise the control line is appended to the main address.
                '      Without a control line, the main address is used.
                If rtspstate.videocontrol = "" Then
                    Return rtspstate.rtspaddress
                Else
                    If rtspstate.videocontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
                        Return rtspstate.videocontrol
                    Else
                        If rtspstate.contentbase <> "" Then
                            Return rtspstate.contentbase & rtspstate.videocontrol.TrimStart("/"c)
                        Else
                            ' Without a content base, the control value is appended to the main
                            ' address, placed before a query string when there is one. For an
                            ' address A?q and control c, the result is A/c?q; without a query it
                            ' is A/c.
                            rtspaddressindex = rtspstate.rtspaddress.LastIndexOf("?"c)
                            If rtspaddressindex = -1 Then
                                Return rtspstate.rtspaddress.TrimEnd("/"c) & "/" & rtspstate.videocontrol.TrimStart("/"c)
                            Else
                                Return rtspstate.rtspaddress.Insert(rtspaddressindex, "/" & rtspstate.videocontrol.TrimStart("/"c))
                            End If
                        End If
                    End If
                End If
                '
            Case "AUDIO"
                If rtspstate.audiocontrol = "" Then
                    Return rtspstate.rtspaddress
                Else
                    If rtspstate.audiocontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
                        Return rtspstate.audiocontrol
                    Else
                        If rtspstate.contentbase <> "" Then
                            Return rtspstate.contentbase & rtspstate.audiocontrol.TrimStart("/"c)
                        Else
                            rtspaddressindex = rtspstate.rtspaddress.LastIndexOf("?"c)
                            If rtspaddressindex = -1 Then
                                Return rtspstate.rtspaddress.TrimEnd("/"c) & "/" & rtspstate.audiocontrol.TrimStart("/"c)
                            Else
                                Return rtspstate.rtspaddress.Insert(rtspaddressindex, "/" & rtspstate.audiocontrol.TrimStart("/"c))
                            End If
                        End If
                    End If
                End If
        End Select
        ' Empty when setupmedia is neither VIDEO nor AUDIO.
        Return ""
    End Function
    Private Function composetransportline(ByVal rtpsstate As cRTSPState) As String
        '
        Dim transportstring As String = "Transport: "
        Dim transportindex As Integer
        '
        If (Me.rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            ' For UDP, the client ports are an RTP and RTCP pair from rtsprtpports, indices 0-1
            ' for video and 2-3 for audio; for example, start port 6000 gives
            ' client_port=6002-6003 for audio. For interleaving, channels 0-1 go to video and 2-3
            ' to audio.
            transportstring &= "RTP/AVP;unicast;client_port="
            transportindex = IIf(rtpsstate.setupmedia = "VIDEO", 0, 2)
            transportstring &= cConvert.ToString(Me.rtsprtpports(transportindex)) & "-" & cConvert.ToString(Me.rtsprtpports(transportindex + 1))
        Else
            transportstring &= "RTP/AVP/TCP;unicast;interleaved="
            transportstring &= IIf(rtpsstate.setupmedia = "VIDEO", "0-1", "2-3")
        End If
        Return transportstring
        '
    End Function
    Private Function parsertspsession(ByVal response As String, ByRef session As String) As Boolean
        '
        Dim sessionindex As Integer
        Dim delimiterindex As Integer
        Dim sessionstring As String
        '
        sessionindex = response.IndexOf("Session:", StringComparison.OrdinalIgnoreCase)
        If sessionindex = -1 Then Return False
        delimiterindex = response.IndexOfAny(DELIMITERS, sessionindex)
        If delimiterindex = -1 Then Return False
        sessionstring = response.Substring(sessionindex, delimiterindex - sessionindex)
        ' "Session:" is 8 characters long. Anything after ";" is cut off, so only the id itself is
        ' compared and sent back.
        sessionstring = sessionstring.Substring(8).Trim()
        delimiterindex = sessionstring.IndexOf(";"c)
        If delimiterindex > -1 Then sessionstring = sessionstring.Substring(0, delimiterindex).TrimEnd()
        If sessionstring = "" Then Return False
        session = sessionstring
        Return True
        '
    End Function
    Private Function parsetransport(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        '
        Dim transportindex As Integer
        Dim delimiterindex As Integer
        Dim transportstring As String
        Dim interleaveresponsestring As String
        Dim rtpchannel, rtcpchannel As Short
        Dim portresponse As String()
        Dim serverport1, serverport2 As Integer
        Dim ssrcresponsestring As String
        Dim ssrcerror As Boolean
        '
        'A) Check the transport string.
        transportindex = response.IndexOf("Transport:", StringComparison.OrdinalIgnoreCase)
        If transportindex = -1 Then
            Return False
        End If
        delimiterindex = response.IndexOfAny(DELIMITERS, transportindex)
        If delimiterindex = -1 Then
            Return False
        End If
        transportstring = response.Substring(transportindex, delimiterindex - transportindex)
        ' "Transport:" is 10 characters long, and only the first Transport header is read.
        transportstring = transportstring.Substring(10).Trim()
        If transportstring = "" Then
            Return False
        End If
        '
        'B) Match the transport string with the expected pattern.
        Dim serverport1responsestring As String
        Dim server_port_sep As String()
        'RTP OVER UDP
        If (Me.rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            ' For UDP, the reply must be RTP/AVP or RTP/AVP/UDP and unicast, and give server_port
            ' as one port or a pair, each from 1 to 65535. A single port leaves the second as 0.
            If transportstring.StartsWith("RTP/AVP;", StringComparison.OrdinalIgnoreCase) = True Or _
                transportstring.StartsWith("RTP/AVP/UDP;", StringComparison.OrdinalIgnoreCase) = True Then
                If transportstring.IndexOf("unicast", StringComparison.OrdinalIgnoreCase) = -1 Then
                    Return False
                End If
            Else
                Return False
            End If
            serverport1responsestring = ""
            If Me.parseparameter(transportstring, "server_port", serverport1responsestring) = False Then
                Return False
            End If
            If serverport1responsestring.IndexOf("-"c) = -1 Then
                If Not cCommon.ParseValue(serverport1responsestring, serverport1) Then
                    Return False
                End If
                If (serverport1 = 0) Or (serverport1 > 65535) Then
                    Return False
                End If
                serverport2 = 0
            Else
                server_port_sep = serverport1responsestring.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
                If UBound(server_port_sep) <> 1 Then
                    Return False
                End If
                If Not cCommon.ParseValue(server_port_sep(0), serverport1) Then
                    Return False
                End If
                If Not cCommon.ParseValue(server_port_sep(1), serverport2) Then
                    Return False
                End If
                If serverport1 = 0 Or serverport1 > 65535 Then
                    Return False
                End If
                If serverport2 = 0 Or serverport2 > 65535 Then
                    Return False
                End If
            End If
            'RTP OVER TCP
        Else
            ' For interleaving, interleaved= must give two distinct channels of at most 255, such
            ' as 0-1. They are stored as bytes and matched against the channel of each "$" frame.
            If Not transportstring.StartsWith("RTP/AVP/TCP;", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            'A missing unicast indication is tolerated.
            If transportstring.IndexOf("unicast", StringComparison.OrdinalIgnoreCase) = -1 Then
                '
            End If
            interleaveresponsestring = ""
            If Not Me.parseparameter(transportstring, "interleaved", interleaveresponsestring) Then
                Return False
            End If
            portresponse = interleaveresponsestring.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
            If UBound(portresponse) <> 1 Then
                Return False
            End If
            If Not cCommon.ParseValue(portresponse(0), rtpchannel) Then
                Return False
            End If
            If Not cCommon.ParseValue(portresponse(1), rtcpchannel) Then
                Return False
            End If
            If (rtpchannel > 255) Or (rtcpchannel > 255) Then
                Return False
            End If
            If rtpchannel = rtcpchannel Then
                Return False
            End If
        End If
        '
        'C) Check the optional ssrc. A value not of 8 characters is ignored.
        ssrcresponsestring = ""
        ' An ssrc of other than 8 characters is cleared to empty, while an 8-character value that
        ' is not hex fails the whole reply.
        ssrcerror = Not Me.parseparameter(transportstring, "ssrc", ssrcresponsestring)
        If ssrcerror = False Then
            If ssrcresponsestring.Length <> 8 Then
                ssrcresponsestring = ""
            End If
            If (ssrcresponsestring <> "") And (cCommon.IsHex(ssrcresponsestring) = False) Then
                Return False
            End If
        End If
        'D) Assign to the current session.
        If rtspstate.setupmedia = "VIDEO" Then
            ' Results go to the media named by setupmedia. In the UDP case the channel fields
            ' become 0, and in the interleaved case the server ports become 0.
            rtspstate.videotransportssrc = ssrcresponsestring
            rtspstate.videoserverports(0) = serverport1
            rtspstate.videoserverports(1) = serverport2
            rtspstate.videortpchannel = CByte(rtpchannel)
            rtspstate.videortcpchannel = CByte(rtcpchannel)
        Else
            rtspstate.audiotransportssrc = ssrcresponsestring
            rtspstate.audioserverports(0) = serverport1
            rtspstate.audioserverports(1) = serverport2
            rtspstate.audiortpchannel = CByte(rtpchannel)
            rtspstate.audiortcpchannel = CByte(rtcpchannel)
        End If
        '
        'E) No errors.
        Return True
        '
    End Function
    Private Function parsertpinfo(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        '
        Dim rtpinfoindex As Integer
        Dim delimiterindex As Integer
        Dim rtpinfostring As String
        '
        rtpinfoindex = response.IndexOf("RTP-Info:", StringComparison.OrdinalIgnoreCase)
        If rtpinfoindex = -1 Then Return False
        delimiterindex = response.IndexOfAny(DELIMITERS, rtpinfoindex)
        If delimiterindex = -1 Then Return False
        rtpinfostring = response.Substring(rtpinfoindex, delimiterindex - rtpinfoindex)
        ' "RTP-Info:" is 9 characters long. The value is stored as it stands.
        rtpinfostring = rtpinfostring.Substring(9).Trim()
        If rtpinfostring = "" Then Return False
        rtspstate.rtpinfo = rtpinfostring
        Return True
        '
    End Function
    Private Function verifyvideopayload(ByVal rtspstate As cRTSPState) As Boolean
        '
        If rtspstate.videosubsessionexists = False Then
            Return False
        End If
        ' H264 must match the whole rtpmap value, while MP4V-ES only has to match its start.
        ' Static payload 26 needs no rtpmap, and anything else is unsupported.
        If rtspstate.videortpmap.TrimEnd().ToUpperInvariant() = "H264/90000" Then
            Return verifyvideoh264payload(rtspstate)
        End If
        '
        If rtspstate.videortpmap.StartsWith("MP4V-ES", StringComparison.OrdinalIgnoreCase) Then
            Return verifyvideompeg4visualpayload(rtspstate)
        End If
        Select Case rtspstate.videopayload
            Case 26
                Return True
        End Select
        '
        Return False
    End Function
    Private Function verifyaudiopayload(ByVal rtspstate As cRTSPState) As Boolean
        '
        If rtspstate.audiosubsessionexists = False Then
            Return False
        End If
        ' Dynamic formats are picked by rtpmap prefix without checking the payload number. The
        ' static payloads 0, 5 and 8 are accepted without an rtpmap.
        If rtspstate.audiortpmap.StartsWith("mpeg4-generic", StringComparison.OrdinalIgnoreCase) Then
            Return verifyaudiompeg4genericpayload(rtspstate)
        End If
        If rtspstate.audiortpmap.StartsWith("G726-32", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If rtspstate.audiortpmap.StartsWith("G726-24", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Select Case rtspstate.audiopayload
            Case 0
                Return True
            Case 5
                Return True
            Case 8
                Return True
        End Select
        '
        Return False
    End Function
    Private Function verifyaudiompeg4genericpayload(ByVal rtspstate As cRTSPState) As Boolean
        '
        Dim rtpmaprate As Integer
        Dim fmtpsisector As Short
        Dim fmtpisector As Short
        Dim lineparts As String()
        Dim fmtpmodepart As String
        Dim fmtpconfigpart As String
        Dim fmtpsizelengthpart As String
        Dim fmtpindexlengthpart As String
        Dim fmtpbitratepart As String
        Dim fmtpbitratevalue As Integer
        '
        'A) Verify the rtpmap rate.
        fmtpmodepart = ""
        fmtpconfigpart = ""
        fmtpsizelengthpart = ""
        fmtpindexlengthpart = ""
        fmtpbitratepart = ""
        ' The clock rate is the second "/" part of the rtpmap; for example,
        ' "mpeg4-generic/16000/1" gives 16000. A zero or unparsable rate fails.
        lineparts = rtspstate.audiortpmap.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If UBound(lineparts) < 1 Then
            Return False
        End If
        If Not cCommon.ParseValue(lineparts(1), rtpmaprate) Then
            Return False
        End If
        If rtpmaprate = 0 Then
            Return False
        End If

        '1) Extract the mode from fmtp.
        If Not Me.parseparameter(rtspstate.audiofmtp, "mode", fmtpmodepart) Then
            Return False
        End If
        ' Only the aac-hbr mode passes. It is compared without regard to case and stored in
        ' lowercase.
        Select Case fmtpmodepart.ToLowerInvariant()
            Case "aac-hbr"
                '
            Case Else
                Return False
        End Select
        '2) Extract the config from fmtp. Only known configs are accepted.
        If Not Me.parseparameter(rtspstate.audiofmtp, "config", fmtpconfigpart) Then
            Return False
        End If
        ' config is compared as text against three fixed values, and any other value rejects the
        ' audio subsession.
        Select Case fmtpconfigpart
            Case "1588"
                '
            Case "1408"
                '
            Case "1288"
                '
            Case Else
                Return False
        End Select
        '3) Extract the sizeLength from fmtp.
        If Not Me.parseparameter(rtspstate.audiofmtp, "sizeLength", fmtpsizelengthpart) Then
            Return False
        End If
        If Not cCommon.ParseValue(fmtpsizelengthpart, fmtpsisector) Then
            Return False
        End If
        ' sizeLength must lie between 1 and 16, while indexLength only has to parse.
        If (fmtpsisector < 1) Or (fmtpsisector > 16) Then
            Return False
        End If
        '4) Extract the indexLength from fmtp.
        If Not Me.parseparameter(rtspstate.audiofmtp, "indexLength", fmtpindexlengthpart) Then
            Return False
        End If
        If Not cCommon.ParseValue(fmtpindexlengthpart, fmtpisector) Then
            Return False
        End If
        '
        'B) 5) Extract the optional bitrate from fmtp.
        '   Its absence is tolerated, a present value must be one from the known list.
        If Not parseparameter(rtspstate.audiofmtp, "bitrate", fmtpbitratepart) Then
            fmtpbitratepart = "0"
        End If
        ' A missing bitrate counts as 0, which is on the accepted list. The parsed values are
        ' stored on the state only when the bitrate passes.
        If Not cCommon.ParseValue(fmtpbitratepart, fmtpbitratevalue) Then
            Return False
        End If
        Select Case fmtpbitratevalue
            Case 0, 8000, 12000, 16000, 24000, 32000, 48000, 64000, 128000
                rtspstate.audiompeg4genericrate = rtpmaprate
                rtspstate.audiompeg4genericmode = fmtpmodepart.ToLowerInvariant()
                rtspstate.audiompeg4genericconfig = fmtpconfigpart
                rtspstate.audiompeg4genericsizelength = fmtpsisector
                rtspstate.audiompeg4genericindexlength = fmtpisector
                rtspstate.audiompeg4genericbitrate = fmtpbitratevalue
                Return True
        End Select
        '
        Return False
    End Function
    Private Function parseparameter(ByVal source As String, ByVal parameter As String, ByRef value As String) As Boolean
        '
        Dim parameterindex As Integer
        Dim parameterdelimiter As Integer
        Dim parametervalue As String
        '
        parameterindex = source.IndexOf(parameter & "=", StringComparison.OrdinalIgnoreCase)
        ' Searches for "name=" without regard to case and takes the value up to the next ";" or
        ' the end, trimmed. For example, "mode=AAC-hbr; config=1408" with name mode gives
        ' "AAC-hbr". An empty value counts as missing.
        If parameterindex = -1 Then
            Return False
        End If
        parameterdelimiter = source.IndexOf(";"c, parameterindex)
        If parameterdelimiter = -1 Then
            parametervalue = source.Substring(parameterindex + parameter.Length + 1).Trim()
        Else
            parametervalue = source.Substring(parameterindex + parameter.Length + 1, parameterdelimiter - parameterindex - parameter.Length - 1).Trim()
        End If
        If parametervalue = "" Then
            Return False
        End If
        value = parametervalue
        Return True
        '
    End Function
    Private Function verifyvideoh264payload(ByVal rtspstate As cRTSPState) As Boolean
        '
        Dim SPSstring As String
        Dim SPSindex As Integer
        Dim SPS As Byte()
        Dim PPS As Byte()
        Dim startoffset As Integer
        Dim SPSoffset As Integer
        Dim config As Byte()
        Dim configsize As Integer
        Dim settings As String
        Dim h264decoder As atsdmoh264Lib.h264decoder
        Dim h264width As Integer
        Dim h264height As Integer
        Dim h264mode As Integer
        Dim PPSlength As Integer
        '
        'A) Verify if the SPS indicator is present and comma separated from the PPS indicator.
        SPSstring = ""
        If Me.parseparameter(rtspstate.videofmtp, "sprop-parameter-sets", SPSstring) = False Then
            Return False
        End If
        ' sprop-parameter-sets must hold exactly one comma, between one Base64 SPS and one Base64
        ' PPS. More parameter sets are rejected.
        SPSindex = SPSstring.IndexOf(","c)
        If SPSindex > -1 Then
            If SPSindex <> SPSstring.LastIndexOf(","c) Then
                Return False
            End If
        Else
            Return False
        End If
        'B) Decode the SPS and PPS data.
        Try
            SPS = System.Convert.FromBase64String(SPSstring.Substring(0, SPSindex))
            PPS = System.Convert.FromBase64String(SPSstring.Substring(SPSindex + 1))
        Catch ex As FormatException
            Return False
        End Try
        '
        'C) Create the configuration structure.
        SPSoffset = SPS.Length
        PPSlength = PPS.Length
        ' Layout is start code, SPS, start code, PPS; for example, a 10-byte SPS and a 4-byte PPS
        ' give 3 + 10 + 3 + 4 = 20 bytes.
        configsize = 3 + SPSoffset + 3 + PPSlength
        If (SPSoffset = 0) Or (PPSlength = 0) Then
            Return False
        End If
        ReDim config(configsize - 1)
        'Start code.
        config(startoffset) = 0
        config(startoffset + 1) = 0
        config(startoffset + 2) = 1
        startoffset += 3
        'SPS.
        System.Buffer.BlockCopy(SPS, 0, config, startoffset, SPSoffset)
        startoffset += SPSoffset
        'Start code.
        config(startoffset) = 0
        config(startoffset + 1) = 0
        config(startoffset + 2) = 1
        startoffset += 3
        'PPS.
        System.Buffer.BlockCopy(PPS, 0, config, startoffset, PPSlength)
        startoffset += PPSlength
        '
        'D) Check the packetization mode and let the decoder verify that
        '   the dimensions are non-zero.
        h264mode = 0
        settings = ""
        ' packetization-mode defaults to 0 when absent, and only 0 or 1 pass.
        If Not parseparameter(rtspstate.videofmtp, "packetization-mode", settings) Then
            h264mode = 0
        Else
            If Not cCommon.ParseValue(settings, h264mode) Then
                Return False
            End If
            If (h264mode > 2) Then
                Return False
            End If
            If (h264mode = 2) Then
                Return False
            End If
        End If
        h264decoder = New atsdmoh264Lib.h264decoder()
        ' The decoder reports the picture size from the parameter sets, and only the size is used,
        ' not the return value. GC.KeepAlive keeps config and the decoder reachable until the call
        ' has returned.
        Dim value As Integer = h264decoder.ParseSize(config, configsize, h264width, h264height)
        GC.KeepAlive(config)
        GC.KeepAlive(h264decoder)
        If (h264width <= 0) Or (h264height <= 0) Then Return False
        '
        'E) Store the configuration in the rtspstate.
        rtspstate.videoh264configuration = config
        ' installreceivers later hands this configuration and its size to cVideoH264Receiver.
        rtspstate.videoh264configurationsize = configsize
        rtspstate.videoh264width = h264width
        rtspstate.videoh264height = h264height
        rtspstate.videoh264packetization = h264mode
        Return True
        '
    End Function
    Private Function verifyvideompeg4visualpayload(ByVal rtspstate As cRTSPState) As Boolean
        '
        Dim lineparts As String()
        Dim rtpmaprate As Integer
        Dim configvalue As String
        Dim config As Byte()
        Dim configsize As Integer
        Dim mpeg4decoder As atsdmompeg4Lib.mpeg4decoder
        Dim mpeg4width As Integer
        Dim mpeg4height As Integer
        Dim value As Integer
        Dim i As Integer
        '
        lineparts = rtspstate.videortpmap.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
        ' The rate is optional here: when it is absent or unparsable, videompeg4visualrate stays
        ' 0.
        If UBound(lineparts) >= 1 Then
            If Not cCommon.ParseValue(lineparts(1), rtpmaprate) Then
            End If
        End If
        configvalue = ""
        '
        If Not parseparameter(rtspstate.videofmtp, "config", configvalue) Then
            Return False
        End If
        If configvalue = "" Then
            Return False
        End If
        If Not cCommon.IsHex(configvalue) Then
            Return False
        End If
        ' Two hex digits make one byte, so an odd length fails; for example, 20 hex characters
        ' give a 10-byte config.
        If configvalue.Length Mod 2 > 0 Then
            Return False
        End If
        configsize = configvalue.Length / 2
        ReDim config(configsize - 1)
        For i = 0 To configsize - 1
            config(i) = cCommon.FromHex(configvalue, i * 2)
        Next
        '
        mpeg4decoder = New atsdmompeg4Lib.mpeg4decoder()
        value = mpeg4decoder.ParseSize(config, configsize, mpeg4width, mpeg4height)
        GC.KeepAlive(config)
        GC.KeepAlive(mpeg4decoder)
        If (mpeg4width <= 0) Or (mpeg4height <= 0) Then Return False
        rtspstate.videompeg4visualrate = rtpmaprate
        rtspstate.videompeg4visualconfiguration = config
        rtspstate.videompeg4visualconfigurationsize = configsize
        rtspstate.videompeg4visualwidth = mpeg4width
        rtspstate.videompeg4visualheight = mpeg4height
        '
        Return True
    End Function
    ''' <summary>
    ''' Runs once per session after the last SETUP, while udphandle is held. Each media that was set
    ''' up gets an RTP receiver chosen by payload or rtpmap, its sample handlers, Start, and a cRTCP
    ''' object on the next local port.
    ''' </summary>
    Private Sub installreceivers(ByVal rtspstate As cRTSPState)
        '
        'Install the audio and video rtp and rtcp receivers.
        Dim rtcpipaddress As IPAddress
        '1) Install the video receiver if the video subsession was setup.
        If rtspstate.videosubsessionsetup Then
            'A) Determine the receiver type.
            Dim installed As Boolean = False
            ' Static 26 is matched by number and dynamic payloads by rtpmap prefix, which the SDP
            ' checks already limited to supported formats. If nothing matches, no receiver or RTCP
            ' object is created for that media.
            Select Case rtspstate.videopayload
                Case 26
                    '26 is a static payload for JPEG.
                    installed = True
                    rtspstate.videortpreceiver = New cVideoJPEGReceiver(rtspstate, rtspstate.videotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(0), Me.rtsprangestartstamp)
                    tryreport("Created video receiver for static payload 26 (JPEG).")
                Case Else
                    'Dynamic payloads.
                    If rtspstate.videortpmap.StartsWith("MP4V-ES", StringComparison.OrdinalIgnoreCase) Then
                        installed = True
                        rtspstate.videortpreceiver = New cVideoMP4VESReceiver(rtspstate, rtspstate.videotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(0), _
                                                                            rtspstate.videopayload, rtspstate.videompeg4visualrate, rtspstate.videompeg4visualconfiguration, rtspstate.videompeg4visualconfigurationsize, _
                                                                            rtspstate.videompeg4visualwidth, rtspstate.videompeg4visualheight, Me.rtspparsertpextension, rtsprangestartstamp)
                        tryreport("Created video receiver for dynamic payload " & rtspstate.videopayload & " (MP4V-ES).")
                    End If
                    If rtspstate.videortpmap.StartsWith("H264/90000", StringComparison.OrdinalIgnoreCase) Then
                        installed = True
                        rtspstate.videortpreceiver = New cVideoH264Receiver(rtspstate, rtspstate.videotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(0), _
                                                                            rtspstate.videopayload, rtspstate.videoh264configuration, rtspstate.videoh264configurationsize, rtspstate.videoh264width, rtspstate.videoh264height, rtspstate.videoh264packetization, Me.rtspparsertpextension, rtsprangestartstamp)
                        tryreport("Created video receiver for dynamic payload " & rtspstate.videopayload & " (H264).")
                    End If
            End Select
            If installed Then
                'B) Install the rtp events and start the receiver.
                'C) Install the rtcp and its report event.
                AddHandler rtspstate.videortpreceiver.MediaSample, AddressOf mediasamplehandler
                AddHandler rtspstate.videortpreceiver.Extension, AddressOf extensionhandler
                rtspstate.videortpreceiver.Start()
                ' Under HTTPS the RTCP object gets no server address. Otherwise it uses the
                ' address of the control connection, together with the server RTCP port from
                ' SETUP, which is 0 after a single-port or interleaved reply.
                If Me.ishttpsused() = False Then
                    rtcpipaddress = rtspstate.rtspendpoint.Address
                Else
                    rtcpipaddress = Nothing
                End If
                rtspstate.videortcp = New cRTCP(rtspstate, rtspstate.videotransportssrc, Me.rtsptransport, Me.timer, rtspstate.videortpreceiver, Me.rtsprtpports(1), rtcpipaddress, rtspstate.videoserverports(1), Me.rtspserverid)
                AddHandler rtspstate.videortcp.ReportPacket, AddressOf videortcpreportpackethandler
            End If
        End If
        '
        '2) Install the audio receiver if the audio subsession was setup.
        If rtspstate.audiosubsessionsetup Then
            'A) Determine the audio receiver type.
            Dim installed As Boolean = False
            ' Static payloads 0, 5 and 8 are matched by number before any rtpmap. G726 takes its
            ' bit rate, 32000 or 24000, from the rtpmap name.
            Select Case rtspstate.audiopayload
                Case 0
                    installed = True
                    rtspstate.audiortpreceiver = New cAudioPCMUReceiver(rtspstate, rtspstate.audiotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(2), rtsprangestartstamp)
                    tryreport("Created audio receiver for static payload 0 (PCMU).")
                Case 5
                    installed = True
                    rtspstate.audiortpreceiver = New cAudioDVI4Receiver(rtspstate, rtspstate.audiotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(2), rtsprangestartstamp)
                    tryreport("Created audio receiver for static payload 5 (DVI4).")
                Case 8
                    installed = True
                    rtspstate.audiortpreceiver = New cAudioPCMAReceiver(rtspstate, rtspstate.audiotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(2), rtsprangestartstamp)
                    tryreport("Created audio receiver for static payload 8 (PCMA).")
                Case Else
                    'SDP parsing already verified the rtp map and fmtp details.
                    If rtspstate.audiortpmap.StartsWith("G726-32", StringComparison.OrdinalIgnoreCase) Then
                        installed = True
                        rtspstate.audiortpreceiver = New cAudioG726Receiver(rtspstate, rtspstate.audiotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(2), _
                                                                            rtspstate.audiopayload, 32000, rtsprangestartstamp)
                        tryreport("Created audio receiver for dynamic payload " & rtspstate.audiopayload & " (G726-32).")
                    End If
                    If rtspstate.audiortpmap.StartsWith("G726-24", StringComparison.OrdinalIgnoreCase) Then
                        installed = True
                        rtspstate.audiortpreceiver = New cAudioG726Receiver(rtspstate, rtspstate.audiotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(2), _
                                                                            rtspstate.audiopayload, 24000, rtsprangestartstamp)
                        tryreport("Created audio receiver for dynamic payload " & rtspstate.audiopayload & " (G726-24).")
                    End If
                    If rtspstate.audiortpmap.StartsWith("mpeg4-generic", StringComparison.OrdinalIgnoreCase) Then
                        ' verifyaudiompeg4genericpayload accepts only aac-hbr, so this is the only
                        ' mode that reaches here.
                        Select Case rtspstate.audiompeg4genericmode
                            Case "aac-hbr"
                                installed = True
                                rtspstate.audiortpreceiver = New cAudioAAChbrReceiver(rtspstate, rtspstate.audiotransportssrc, Me.rtsptransport, Me.timer, Me.rtsprtpports(2), _
                                                                                      rtspstate.audiopayload, rtspstate.audiompeg4genericrate, rtspstate.audiompeg4genericconfig, _
                                                                                      rtspstate.audiompeg4genericsizelength, rtspstate.audiompeg4genericindexlength, _
                                                                                      rtspstate.audiompeg4genericbitrate, rtsprangestartstamp)
                        End Select
                        tryreport("Created audio receiver for dynamic payload " & rtspstate.audiopayload & " (mpeg4 generic audio - " & rtspstate.audiompeg4genericmode.ToUpperInvariant() & ").")
                    End If
            End Select
            If installed = True Then
                'B) Install the rtp event and start the receiver.
                'C) Install the rtcp and its report event.
                AddHandler rtspstate.audiortpreceiver.MediaSample, AddressOf mediasamplehandler
                rtspstate.audiortpreceiver.Start()
                If Me.ishttpsused = False Then
                    rtcpipaddress = rtspstate.rtspendpoint.Address
                Else
                    rtcpipaddress = Nothing
                End If
                rtspstate.audiortcp = New cRTCP(rtspstate, rtspstate.audiotransportssrc, Me.rtsptransport, Me.timer, rtspstate.audiortpreceiver, Me.rtsprtpports(3), rtcpipaddress, rtspstate.audioserverports(1), Me.rtspserverid)
                AddHandler rtspstate.audiortcp.ReportPacket, AddressOf audiortcpreportpackethandler
            End If
        End If
        '
    End Sub
    Private Sub closereceivers(ByVal rtspstate As cRTSPState)
        '
        'A) Close the video receiver.
        If Not rtspstate.videortpreceiver Is Nothing Then
            ' Handlers are removed before Close, so no sample or RTCP report reaches this parser
            ' once teardown has started. installreceivers creates each RTCP object together with
            ' its receiver, so both exist here.
            RemoveHandler rtspstate.videortpreceiver.MediaSample, AddressOf mediasamplehandler
            RemoveHandler rtspstate.videortpreceiver.Extension, AddressOf extensionhandler
            RemoveHandler rtspstate.videortcp.ReportPacket, AddressOf videortcpreportpackethandler
            rtspstate.videortpreceiver.Close()
            rtspstate.videortcp.Close()
            If Me.reportflag Then
                tryreport("Video RTP receiver data:")
                Dim rtpstats As mCommon.cRTPStats = rtspstate.videortpreceiver.GetRTPStatistics()
                tryreport("Highest extended sequence: " & rtpstats.highestsequenceex)
                tryreport("Total packets received: " & rtpstats.packetsreceived)
                tryreport("Total packets expected: " & rtpstats.packetsexpected)
                If rtpstats.packetsexpected > 0 Then
                    ' Loss is (1 - received / expected) * 100; for example, 990 of 1000 packets
                    ' prints 1.00. With nothing expected, NA is printed.
                    tryreport("Packet loss in percent: " & Format((1 - CDbl(rtpstats.packetsreceived) / CDbl(rtpstats.packetsexpected)) * 100, "0.00"))
                Else
                    tryreport("Packet loss in percent: NA")
                End If
                tryreport("Interarrival jitter: " & rtpstats.jitter & ControlChars.CrLf)
            End If
        End If
        'B) Close the audio receiver.
        If Not rtspstate.audiortpreceiver Is Nothing Then
            RemoveHandler rtspstate.audiortpreceiver.MediaSample, AddressOf mediasamplehandler
            RemoveHandler rtspstate.audiortcp.ReportPacket, AddressOf audiortcpreportpackethandler
            rtspstate.audiortpreceiver.Close()
            rtspstate.audiortcp.Close()
            If Me.reportflag Then
                tryreport("Audio RTP receiver data:")
                Dim rtpstats As mCommon.cRTPStats = rtspstate.audiortpreceiver.GetRTPStatistics()
                tryreport("Highest extended sequence: " & rtpstats.highestsequenceex)
                tryreport("Total packets received: " & rtpstats.packetsreceived)
                tryreport("Total packets expected: " & rtpstats.packetsexpected)
                If rtpstats.packetsexpected > 0 Then
                    tryreport("Packet loss in percent: " & Format((1 - CDbl(rtpstats.packetsreceived) / CDbl(rtpstats.packetsexpected)) * 100, "0.00"))
                Else
                    tryreport("Packet loss in percent: NA")
                End If
                tryreport("Interarrival jitter: " & rtpstats.jitter & ControlChars.CrLf)
            End If
        End If
        '
    End Sub
    Private Sub videortcpreportpackethandler(ByVal rtspstate As cRTSPState, ByVal packet As Byte(), ByVal packetsize As Integer)
        '
        'RTCP reports are sent interleaved on the RTSP connection; oversized packets are skipped.
        If ishttpused() And (Me.rtspusertcpwithhttp = False) Then
            ' Plain HTTP tunnelling drops reports unless rtspusertcpwithhttp is set. After a send
            ' error, video reports stay off for the rest of the session.
            Exit Sub
        End If
        If rtspstate.videortcpsenderror Then
            Exit Sub
        End If
        ' The interleaved length field is two bytes, so larger packets cannot be framed.
        If packetsize > 65535 Then
            Exit Sub
        End If
        Dim rtcpstate As New cRTCPSendState
        rtcpstate.rtspstate = rtspstate
        rtcpstate.socket = rtspstate.rtspsockets(0)
        ' The frame is "$" (36), the RTCP channel from SETUP, a two-byte length and the packet.
        ' For example, a 52-byte RTCP packet becomes a 56-byte frame.
        rtcpstate.reportsize = 4 + packetsize
        rtcpstate.reportoffset = 0
        ReDim rtcpstate.report(rtcpstate.reportsize - 1)
        rtcpstate.report(0) = 36
        rtcpstate.report(1) = rtspstate.videortcpchannel
        cBitPower.FastConvertBack2(rtcpstate.report, 2, packetsize)
        System.Buffer.BlockCopy(packet, 0, rtcpstate.report, 4, packetsize)
        ' Under HTTPS the frame is built but not sent. sendhandle is held from here until the
        ' callback has written the whole frame, so video and audio report frames never mix on
        ' socket 0.
        If Not ishttpsused() Then
            rtspstate.sendhandle.WaitOne()
            Try
                rtcpstate.socket.BeginSend(rtcpstate.report, 0, rtcpstate.reportsize, SocketFlags.None, AddressOf rtspvideortcpreportsendcallback, rtcpstate)
            Catch ex As Exception
                rtspstate.videortcpsenderror = True
                rtspstate.sendhandle.Set()
            End Try
        End If
        '
    End Sub
    Private Sub audiortcpreportpackethandler(ByVal rtspstate As cRTSPState, ByVal packet As Byte(), ByVal packetsize As Integer)
        '
        'RTCP reports are sent interleaved on the RTSP connection; oversized packets are skipped.
        If ishttpused() And (Me.rtspusertcpwithhttp = False) Then
            ' Mirror of the video handler, using the audio channel and the audio error flag.
            Exit Sub
        End If
        If rtspstate.audiortcpsenderror Then
            Exit Sub
        End If
        If packetsize > 65535 Then
            Exit Sub
        End If
        Dim rtcpstate As New cRTCPSendState
        rtcpstate.rtspstate = rtspstate
        rtcpstate.socket = rtspstate.rtspsockets(0)
        rtcpstate.reportsize = 4 + packetsize
        rtcpstate.reportoffset = 0
        ReDim rtcpstate.report(rtcpstate.reportsize - 1)
        rtcpstate.report(0) = 36
        rtcpstate.report(1) = rtspstate.audiortcpchannel
        cBitPower.FastConvertBack2(rtcpstate.report, 2, packetsize)
        System.Buffer.BlockCopy(packet, 0, rtcpstate.report, 4, packetsize)
        If Not ishttpsused() Then
            rtspstate.sendhandle.WaitOne()
            Try
                rtcpstate.socket.BeginSend(rtcpstate.report, 0, rtcpstate.reportsize, SocketFlags.None, AddressOf rtspaudiortcpreportsendcallback, rtcpstate)
            Catch ex As Exception
                rtspstate.audiortcpsenderror = True
                rtspstate.sendhandle.Set()
            End Try
        End If
        '
    End Sub
    Private Sub rtspvideortcpreportsendcallback(ByVal ar As IAsyncResult)
        '
        Dim sendsize As Integer
        '
        Dim rtcpstate As cRTCPSendState = ar.AsyncState
        Dim rtspstate As cRTSPState = rtcpstate.rtspstate
        Try
            ' On an error, the flag stops further video reports and sendhandle is released, so
            ' audio reports are not blocked.
            sendsize = rtcpstate.socket.EndSend(ar)
        Catch ex As Exception
            rtspstate.videortcpsenderror = True
            rtspstate.sendhandle.Set()
            Exit Sub
        End Try
        '
        rtcpstate.reportoffset += sendsize
        ' Partial sends continue from reportoffset. sendhandle is released only when the frame is
        ' complete.
        If rtcpstate.reportoffset < rtcpstate.reportsize Then
            Try
                rtcpstate.socket.BeginSend(rtcpstate.report, rtcpstate.reportoffset, rtcpstate.reportsize - rtcpstate.reportoffset, SocketFlags.None, AddressOf rtspvideortcpreportsendcallback, rtcpstate)
            Catch ex As Exception
                rtspstate.videortcpsenderror = True
                rtspstate.sendhandle.Set()
            End Try
        Else
            rtspstate.sendhandle.Set()
        End If
        '
    End Sub
    Private Sub rtspaudiortcpreportsendcallback(ByVal ar As IAsyncResult)
        '
        Dim sendsize As Integer
        '
        Dim rtcpstate As cRTCPSendState = ar.AsyncState
        Dim rtspstate As cRTSPState = rtcpstate.rtspstate
        Try
            ' Same completion and error rules as the video callback, using the audio error flag.
            sendsize = rtcpstate.socket.EndSend(ar)
        Catch ex As Exception
            rtspstate.audiortcpsenderror = True
            rtspstate.sendhandle.Set()
            Exit Sub
        End Try
        '
        rtcpstate.reportoffset += sendsize
        If rtcpstate.reportoffset < rtcpstate.reportsize Then
            Try
                rtcpstate.socket.BeginSend(rtcpstate.report, rtcpstate.reportoffset, rtcpstate.reportsize - rtcpstate.reportoffset, SocketFlags.None, AddressOf rtspaudiortcpreportsendcallback, rtcpstate)
            Catch ex As Exception
                rtspstate.audiortcpsenderror = True
                rtspstate.sendhandle.Set()
            End Try
        Else
            rtspstate.sendhandle.Set()
        End If
        '
    End Sub
    Private Function ishttpused() As Boolean

        ' RTSPOVERHTTP is a flag bit in rtsptransport, tested alongside the RTP transport bits.
        Return (rtsptransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP

    End Function
    ''' <summary>
    ''' HTTPS is used for the HTTP tunnel when an HTTPS port is given; without the tunnelling flag
    ''' the port (the device's web port) does not apply to RTSP.
    ''' </summary>
    Private Function ishttpsused() As Boolean
        Return (Me.rtsphttpsport > 0) And ishttpused()
    End Function
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** CALLBACKS OUT
    Private Sub tryreport(ByVal data As String)
        '
        If Me.reportflag Then
            RaiseEvent Info(data)
        End If
        '
    End Sub
    Private Sub mediasamplehandler(ByVal sample As cSample, ByVal state As cRTSPState)
        '
        Dim resetflag As Boolean
        '
        resetflag = True
        ' Samples of mediatype 1 do not rearm the watchdog while a video subsession is set up.
        ' Every other sample rearms the 60 s one-shot timer, or raises Reset instead under custom
        ' reconnect.
        If (sample.mediatype = 1) And (state.videosubsessionsetup = True) Then
            resetflag = False
        End If
        If resetflag Then
            If Not Me.rtspcustomreconnect Then
                ' timerhandle makes the Change call wait while detachcore disposes the timer, and
                ' a timer already set to Nothing is skipped.
                Me.timerhandle.WaitOne()
                If Not Me.standardreconnecttimer Is Nothing Then
                    Me.standardreconnecttimer.Change(STANDARDRECONNECTINTERVAL, Timeout.Infinite)
                End If
                Me.timerhandle.Set()
            Else
                RaiseEvent Reset()
            End If
        End If
        sample.deviceid = Me.rtspdeviceid
        ' The device id is also written into bytes 4 and 5 of samplebuffer, in BitConverter's byte
        ' order, before the sample is passed on.
        System.Buffer.BlockCopy(BitConverter.GetBytes(Me.rtspdeviceid), 0, sample.samplebuffer, 4, 2)
        RaiseEvent MediaSample(Me.rtspdeviceid, sample)
        '
    End Sub
    Private Sub extensionhandler(ByVal data As Byte(), ByVal size As Integer)
        Dim start, itemlength, minicellstringsize, itemtype, i As Integer, valueString As String
        ' Only brand 5 extensions are read. Each item is a two-byte type and a two-byte length
        ' that covers the whole item, so start advances by itemlength; a zero length or an item
        ' reaching past size ends the walk.
        If rtspbrand <> 5 Then Return
        start = 0
        While (start + 4) <= size
            itemtype = cBitPower.FastConvert2(data, start)
            itemlength = cBitPower.FastConvert2(data, start + 2)
            If (itemlength = 0) Or ((start + itemlength) > size) Then Exit While
            Select Case itemtype
                Case 16
                    ' A type 16 item must be at least 20 bytes long and hold a byte count at
                    ' offset 8, whose bytes start at offset 20 and fit in the item. Any non-zero
                    ' byte among them reports "1", otherwise "0". The report goes to the metadata
                    ' callback with MetaDataContext and the device id, and only the first such
                    ' item is reported.
                    If itemlength < 20 Then Exit While
                    minicellstringsize = cBitPower.FastConvert2(data, start + 8)
                    If 20 + minicellstringsize > itemlength Then Exit While
                    If minicellstringsize = 0 Then
                    End If
                    'Find out if somewhere in the data there is a value indicating ON.
                    Dim zeroevents As Boolean = False
                    For i = start + 20 To start + 20 + minicellstringsize - 1
                        If data(i) > 0 Then
                            zeroevents = True
                            Exit For
                        End If
                    Next
                    valueString = atscomm.mStrings.AJoin(0, metadatamaincode, "1", CStr(IIf(zeroevents, "1", "0")), "1")
                    metadatacallback(metadatacontextproperty, rtspdeviceid, valueString)
                    Exit While
                ' Types 17, 18 and 15 are recognised and skipped.
                Case 17
                Case 18
                Case 15
            End Select
            start += itemlength
        End While
    End Sub
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** CALLBACKS IN
    Private Sub reconnectcallback(ByVal state As Object)
        '
        'Called by the timers (state = Nothing) for the first address
        'or by the thread pool (state = integer) for the second address.
        If state Is Nothing Then
            reconnectcore(Me.rtspaddress1, Me.rtsppath1)
        Else
            reconnectcore(Me.rtspaddress2, Me.rtsppath2)
        End If
        '
    End Sub
    ''' <summary>
    ''' Detach and attach run back to back for the chosen address. attachcore creates a new
    ''' mainstate, so callbacks still running on the old state act only on that closed state.
    ''' </summary>
    Private Sub reconnectcore(ByVal address As String, ByVal path As String)
        '
        'A) Enter a critical zone.
        If Not Me.sharedmutex.TryEnter() Then
            ' When the shared mutex is not free, this request is dropped, not queued.
            Exit Sub
        End If
        'B) Wait until a running reconnection is completed.
        Me.reconnecthandle.WaitOne()
        'C) Detach.
        detachcore()
        'D) Attach to the given rtsp address.
        attachcore(address, path)
        'E) The reconnection is done.
        Me.reconnecthandle.Set()
        'F) Leave the critical zone.
        Me.sharedmutex.Leave()
    End Sub
    Private Sub readresponseasync(ByVal request As HttpWebRequest)
        Try
            ' Completes a request whose body was closed or failed by asking for its response.
            ' fakeresponsecallback closes whatever comes back, so the connection is released.
            request.BeginGetResponse(AddressOf fakeresponsecallback, request)
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch exe As Exception
                    '
                End Try
            End If
        Catch ex As Exception
        End Try
        '
    End Sub
    Private Sub fakeresponsecallback(ByVal ar As IAsyncResult)
        '
        Dim requestobject As HttpWebRequest = ar.AsyncState
        Dim responseobject As HttpWebResponse
        Try
            ' The response content is never read. Error responses attached to a WebException are
            ' closed as well.
            responseobject = requestobject.EndGetResponse(ar)
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch exe As Exception
                    '
                End Try
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try
        '
        Try
            responseobject.Close()
        Catch ex As Exception
        End Try
        '
    End Sub
    Private Sub parametertimercallback(ByVal state As Object)
        '
        Dim rtspstate As cRTSPState = state
        ' This is a zero-timeout take: a keepalive already running, or detachcore holding the
        ' handle, makes this tick do nothing.
        If rtspstate.keepalivehandle.WaitOne(0, False) = False Then
            Exit Sub
        End If
        ' Keepalives start only after PLAY succeeded, and only for a method the OPTIONS reply
        ' advertised.
        If rtspstate.teardown = 1 Then
            Select Case rtspkeepalive
                Case "SET_PARAMETER"
                    If rtspstate.setparameterflag = False Then
                        rtspstate.keepalivehandle.Set()
                        Exit Sub
                    End If
                Case "GET_PARAMETER"
                    If rtspstate.getparameterflag = False Then
                        rtspstate.keepalivehandle.Set()
                        Exit Sub
                    End If
                Case Else
                    rtspstate.keepalivehandle.Set()
                    Exit Sub
            End Select
            rtspstate.cseq += 1
            rtspstate.maincommand = rtspkeepalive
            ' reconnected = True turns off the one-time reconnect for this command, so a failed
            ' keepalive send opens no new connection. The CSeq check is also skipped for its
            ' reply.
            rtspstate.reconnected = True
            sendcontrolcommand(rtspstate)
        End If
        ' Released on every path, so the next tick and detachcore can take it.
        rtspstate.keepalivehandle.Set()
        '
    End Sub
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** NESTED TYPES
    Private Class cRTCPSendState
        ''' <summary>
        ''' Send progress of one interleaved RTCP frame: the socket it started on, the framed bytes,
        ''' their length and how many have been sent.
        ''' </summary>
        Public rtspstate As cRTSPState
        Public socket As Socket
        Public report As Byte()
        Public reportsize As Integer
        Public reportoffset As Integer
    End Class
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** NESTED OBJECTS
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '//////////////////////////////////////////
    '*** NESTED VARIABLES
End Class
