' Runs an HTTP client that keeps one long-lived main GET stream open and also sends one-off GET
' and POST requests, all asynchronously on the thread pool. Attach opens the main page through
' attachcore and openurlget. openurlgetcore starts the request, responsecallback takes the
' response, and readcallback loops BeginRead. Each main-stream chunk goes to attachdatacallback,
' while one-off GET bodies are collected and delivered whole through executedatacallback. A
' one-shot reconnect timer is rearmed by every main-stream chunk, so about a minute without data,
' or the optional six-hour timer, tears the connection down and reopens it. Each pending wait is
' guarded by a thread-pool timeout that aborts the request or closes the stream.
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Text
Imports atscommon
Imports atstiming
Imports atsnet
Imports atscomm
Imports atsvbpower

''' <summary>
''' Subclasses set page1/page2 and implement the two data callbacks; onresponseheaders and
''' onexecuteresult are optional hooks.
''' </summary>
Public MustInherit Class cHTTPParser

    ''' <summary>
    ''' One-shot delay after which the main connection is rebuilt, unless readcallback pushes it
    ''' forward because a chunk arrived.
    ''' </summary>
    Protected Const STANDARDRECONNECTINTERVAL As Integer = 60 * 1000  'milliseconds =  1 minute
    ''' <summary>
    ''' Armed only when forcereconnect is set and never rearmed by data, so it rebuilds the
    ''' connection about six hours after each attach, whatever the traffic.
    ''' </summary>
    Protected Const FORCEDRECONNECTINTERVAL As Integer = 360 * 60 * 1000  'milliseconds = 6 hours
    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"
    Private Const DEFAULTTIMEOUT As Integer = 15 * 1000  'milliseconds = 15 seconds
    ''' <summary>
    ''' Initial value of metadatacontextproperty until a caller sets MetaDataContext.
    ''' </summary>
    Private Const DEFAULTCONTEXT As Short = -2
    Private Const DEFAULTCACHESIZE As Integer = 8 * 1024  'bytes = 8KB
    ''' <summary>
    ''' Upper bound for the body buffer of one-off GET requests; once buffer2 reaches it, further
    ''' chunks are read but discarded.
    ''' </summary>
    Private Const MAXCACHESIZE As Integer = 10 * 1024 * 1024

    ''' <summary>
    ''' State of the main stream; attachcore replaces it on each attach and detachcore closes it.
    ''' </summary>
    Private mainstate As cHTTPState
    ''' <summary>
    ''' Serializes calls into attachdatacallback, so chunk handling from overlapping read
    ''' completions never runs concurrently.
    ''' </summary>
    Private datahandle As New AutoResetEvent(True)
    Private standardreconnecttimer As System.Threading.Timer
    Private forcedreconnecttimer As System.Threading.Timer
    ''' <summary>
    ''' Guards the reconnect timers, so readcallback cannot rearm a timer while detachcore is
    ''' stopping and disposing it.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Gate that the reconnect paths must TryEnter before rebuilding; Attach resets it and Detach
    ''' calls ReleaseWait on it.
    ''' </summary>
    Private sharedmutex As New cSharedMutex
    ''' <summary>
    ''' Held across detachcore/attachcore in both reconnect paths, so two rebuilds never interleave.
    ''' </summary>
    Private reconnecthandle As New AutoResetEvent(True)

    'properties
    Protected metadatacontextproperty As Short = DEFAULTCONTEXT
    Protected metadataidproperty As Integer

    'general parameters
    Protected address As String
    Protected username As String
    Protected password As String
    Protected timeout As Integer
    Protected cachesize As Integer
    Protected keepalive As Boolean
    ''' <summary>
    ''' 0 means plain HTTP on the address as given; any other value is used as the HTTPS port (see
    ''' composeurl).
    ''' </summary>
    Protected usessl As Integer
    ''' <summary>
    ''' When true, attachcore also arms the six-hour forced reconnect timer.
    ''' </summary>
    Protected forcereconnect As Boolean

    'customizable pages
    Protected page1 As String
    Protected page2 As String
    ''' <summary>
    ''' Selects the page attachcore opens: 0 for page1, 1 for page2. Any other value opens nothing.
    ''' </summary>
    Protected pagestatus As Integer

    'flags
    Protected startflag As Boolean
    ''' <summary>
    ''' While true, main-stream chunks are dropped and the reconnect timer is not rearmed, so the
    ''' next standard tick rebuilds the connection; attachcore clears it.
    ''' </summary>
    Protected parseerror As Boolean

    'metadata parameters
    Protected metadatamaincode As String
    Protected metadatacallback As MetaDataCallback
    Protected metadataforeigncodes() As String

    'protected variables
    Protected firstattachedflag As Boolean

    ''' <summary>
    ''' Receives each raw chunk of the main stream; only the first datasize bytes of data are valid.
    ''' Calls are serialized by datahandle.
    ''' </summary>
    Protected MustOverride Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
    ''' <summary>
    ''' Receives the whole body of a one-off GET when the read ends, or datasize 0 when the stream
    ''' could not be read. It is not called for the main stream or for POST.
    ''' </summary>
    Protected MustOverride Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    ''' <summary>
    ''' A zero timeout becomes 15 seconds and a zero cachesize becomes 8 KB. The cache size is both
    ''' the read chunk size and the starting body buffer size of every request state.
    ''' </summary>
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal cachesize As Integer, ByVal keepalive As Boolean, ByVal usessl As Integer, ByVal forcereconnect As Boolean)

        With Me
            .address = address
            .username = username
            .password = password
            .timeout = timeout
            .cachesize = cachesize
            .keepalive = keepalive
            .usessl = usessl
            .forcereconnect = forcereconnect
        End With

        If Me.timeout = 0 Then Me.timeout = DEFAULTTIMEOUT
        If Me.cachesize = 0 Then Me.cachesize = DEFAULTCACHESIZE

    End Sub

    Public Property MetaDataContext() As Short
        Get
            Return Me.metadatacontextproperty
        End Get
        Set(ByVal value As Short)
            Me.metadatacontextproperty = value
        End Set
    End Property

    Public Property MetaDataID() As Integer
        Get
            Return Me.metadataidproperty
        End Get
        Set(ByVal value As Integer)
            Me.metadataidproperty = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the shared gate used by the reconnect paths, then opens the main page;
    ''' firstattachedflag is set only after that request has been queued.
    ''' </summary>
    Public Overridable Sub Attach()
        Me.sharedmutex.Reset()
        Me.attachcore(Nothing)
        Me.firstattachedflag = True
    End Sub

    ''' <summary>
    ''' Calls ReleaseWait on the gate that the reconnect paths TryEnter, then closes the main
    ''' connection and stops both timers.
    ''' </summary>
    Public Overridable Sub Detach()
        Me.sharedmutex.ReleaseWait()
        Me.detachcore()
    End Sub

    ''' <summary>
    ''' Only stores the metadata codes and callback for subclasses; nothing in this class calls
    ''' them.
    ''' </summary>
    Public Sub ProvideMetaData(ByVal datacode As String, ByVal datacallback As MetaDataCallback, ByVal ParamArray foreigndatacodes As String())
        Me.metadatamaincode = datacode
        Me.metadatacallback = datacallback
        Me.metadataforeigncodes = foreigndatacodes
    End Sub

    Protected Sub executeget(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal waitfordata As Boolean, ByVal userdata As Object, ByVal customheaders As WebHeaderCollection, Optional ByVal username As String = "", Optional ByVal password As String = "")
        Dim us As String
        Dim un As String
        Dim pw As String

        If page.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) Or page.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) Then

            us = page
            un = username
            pw = password

        Else

            If Not page.StartsWith("/", StringComparison.OrdinalIgnoreCase) Then page = "/" + page

            us = Me.composeurl(Me.usessl, page)

            If username = "" Then
                un = Me.username
                pw = Me.password
            Else
                un = username
                pw = password
            End If

        End If

        ' Results come back later through onexecuteresult and, when waitfordata is true, the body
        ' through executedatacallback.
        Me.openurlget(clientcontext, us, command, waitfordata, userdata, customheaders, un, pw)

    End Sub

    ''' <summary>
    ''' page is appended to the composed base without adding a slash, and the stored credentials are
    ''' used; no result or body is reported back to the subclass.
    ''' </summary>
    Protected Sub executepost(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal postdata As String)

        Dim url As String = Me.composeurl(Me.usessl, page)
        Me.openurlpost(clientcontext, url, command, postdata)

    End Sub

    ''' <summary>
    ''' Lets a subclass rebuild the main connection with extra headers; unlike reconnectcallback, it
    ''' keeps the current pagestatus. If another reconnect holds the gate, it returns without doing
    ''' anything.
    ''' </summary>
    Protected Sub internalreconnect(ByVal customheaders As WebHeaderCollection)

        If Not Me.sharedmutex.TryEnter Then Return

        ' detachcore must run before attachcore, so the old timers are disposed before new ones
        ' replace them and before mainstate is recreated.
        Me.reconnecthandle.WaitOne()

        Me.detachcore()
        Me.attachcore(customheaders)

        Me.reconnecthandle.Set()

        Me.sharedmutex.Leave()

    End Sub

    Protected Overridable Sub onresponseheaders(ByVal response As System.Net.HttpWebResponse)
        'nothing to do
    End Sub

    ''' <summary>
    ''' result is 0 when a response arrived and -2 on a bad URL or request failure. httpstatus is 0
    ''' when no HTTP response was received. It is raised only for one-off requests, never for the
    ''' main stream (clientcontext -1).
    ''' </summary>
    Protected Overridable Sub onexecuteresult(ByVal clientcontext As Short, ByVal command As String, ByVal result As Integer, ByVal userdata As Object, ByVal httpstatus As Integer, ByVal response As System.Net.HttpWebResponse)
        'nothing to do
    End Sub

    Private Function composeurl(ByVal usessl As Integer, ByVal page As String) As String

        'get the common part of the address
        Dim index As Integer = Me.address.IndexOf(":"c)
        Dim justaddress As String

        If index > -1 Then
            justaddress = Me.address.Substring(0, index)
        Else
            justaddress = Me.address
        End If

        'compose the url
        Dim url As String

        If usessl = 0 Then
            url = HTTP + Me.address + page
        Else
            url = HTTPS + justaddress + ":" + cConvert.ToString(usessl) + page
        End If

        Return url

    End Function

    ''' <summary>
    ''' Runs on Attach and after detachcore on every reconnect. The timers are created before the
    ''' page check, so even when pagestatus selects no page, a reconnect tick still follows and
    ''' resets pagestatus to 0.
    ''' </summary>
    Private Sub attachcore(ByVal customheaders As WebHeaderCollection)

        'init the flags
        Me.parseerror = False

        'create the timers
        standardreconnecttimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf reconnectcallback), Nothing, STANDARDRECONNECTINTERVAL, -1)
        If Me.forcereconnect Then forcedreconnecttimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf reconnectcallback), Nothing, FORCEDRECONNECTINTERVAL, -1)

        'init the state
        mainstate = New cHTTPState(Me.cachesize)

        'compose and open general url
        Dim url As String

        Select Case Me.pagestatus
            Case 0
                url = Me.composeurl(Me.usessl, Me.page1)
            Case 1
                url = Me.composeurl(Me.usessl, Me.page2)
            Case Else
                Return
        End Select

        ' Context -1 marks the main stream: openurlget reuses mainstate, and the callbacks stream
        ' chunks to attachdatacallback instead of reporting results.
        Me.openurlget(-1, url, "", True, Nothing, customheaders, Me.username, Me.password)
    End Sub

    ''' <summary>
    ''' If a response was received, its stream and the response are closed, which ends a pending
    ''' read; otherwise the outstanding request is aborted. Close errors are ignored because the
    ''' connection may already be gone.
    ''' </summary>
    Private Sub detachcore()

        'close every connection
        If Me.mainstate IsNot Nothing Then

            If Me.mainstate.response IsNot Nothing Then
                If Me.mainstate.responsestream IsNot Nothing Then
                    Try
                        Me.mainstate.responsestream.Close()
                    Catch ex As Exception
                    End Try
                End If
                Try
                    Me.mainstate.response.Close()
                Catch ex As Exception
                End Try
            Else
                If Me.mainstate.request IsNot Nothing Then
                    Try
                        Me.mainstate.request.Abort()
                    Catch ex As Exception
                    End Try
                End If
            End If

        End If

        'manage the reconnect
        timerhandle.WaitOne()

        ' Stopping before disposing keeps the timer from firing again, and clearing the field
        ' makes the rearm in readcallback skip it.
        If Me.standardreconnecttimer IsNot Nothing Then
            Me.standardreconnecttimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            Me.standardreconnecttimer.Dispose()
            Me.standardreconnecttimer = Nothing
        End If

        If Me.forcereconnect And Me.forcedreconnecttimer IsNot Nothing Then
            Me.forcedreconnecttimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            Me.forcedreconnecttimer.Dispose()
            Me.forcedreconnecttimer = Nothing
        End If

        timerhandle.Set()

    End Sub

    ''' <summary>
    ''' Builds and configures the request on the caller's thread, then hands it to openurlgetcore on
    ''' the thread pool so the caller never waits for the connection. An unparsable URL is reported
    ''' as result -2 for one-off requests and silently dropped for the main stream.
    ''' </summary>
    Private Sub openurlget(ByVal clientcontext As Short, ByVal url As String, ByVal command As String, ByVal waitfordata As Boolean, ByVal userdata As Object, ByVal customheaders As WebHeaderCollection, ByVal username As String, ByVal password As String)

        Dim uri As Uri

        Try
            uri = New Uri(url)
        Catch ex As System.UriFormatException
            If clientcontext <> -1 Then Me.onexecuteresult(clientcontext, command, -2, userdata, 0, Nothing)
            Return
        End Try

        'create and configure the request
        Dim request As System.Net.HttpWebRequest = WebRequest.Create(uri)
        request.PreAuthenticate = True

        'provide authentication
        If (username & "" <> "") Or (password & "" <> "") Then
            Dim credential As New NetworkCredential(username, password)
            request.Credentials = credential
        End If

        request.Headers.Add("Cache-Control", "no-cache")
        request.KeepAlive = Me.keepalive

        If Not customheaders Is Nothing Then
            request.Headers.Add(customheaders)
        End If

        ' Raises the per-endpoint connection limit so the long-lived main stream and parallel
        ' one-off requests to the same host are not held back by the default limit.
        If request.ServicePoint.ConnectionLimit <> 100 Then request.ServicePoint.ConnectionLimit = 100

        'init request
        Dim state As cHTTPState

        ' The main stream reuses mainstate so detachcore can find its request and response; each
        ' one-off request gets a fresh state with its own buffers.
        If clientcontext = -1 Then
            state = Me.mainstate
        Else
            state = New cHTTPState(Me.cachesize)
        End If

        state.clientcontext = clientcontext
        state.url = url
        state.request = request
        state.command = command
        state.waitfordata = waitfordata
        state.userdata = userdata

        'start async request
        ThreadPool.QueueUserWorkItem(AddressOf openurlgetcore, state)

    End Sub

    ''' <summary>
    ''' A failure to start the request is reported as result -2 for one-off requests; for the main
    ''' stream nothing is reported and the already armed reconnect timer retries. Otherwise a
    ''' one-time wait makes timeoutcallback abort the request if no response arrives within timeout
    ''' milliseconds.
    ''' </summary>
    Private Sub openurlgetcore(ByVal state As Object)

        'init request
        Dim cursorstate As cHTTPState = DirectCast(state, cHTTPState)
        Dim cursorrequest As HttpWebRequest = cursorstate.request
        Dim cursorresult As IAsyncResult = Nothing

        'get response
        Dim erroroccurred As Boolean

        Try
            cursorresult = cursorrequest.BeginGetResponse(New AsyncCallback(AddressOf responsecallback), cursorstate)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Try
                    ex.Response.Close()
                Catch ex1 As Exception
                End Try
            End If
            erroroccurred = True
        Catch ex As Exception
            erroroccurred = True
        End Try

        'check for errors
        If erroroccurred Then

            If cursorstate.clientcontext <> -1 Then Me.onexecuteresult(cursorstate.clientcontext, cursorstate.command, -2, cursorstate.userdata, 0, Nothing)

        Else

            'register request callback
            ThreadPool.RegisterWaitForSingleObject(cursorresult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), cursorstate, timeout, True)

        End If

    End Sub

    ''' <summary>
    ''' On error, the status code of the error response is kept, so onexecuteresult gets e.g. 401
    ''' instead of 0. On success, the main stream sets startflag and passes the headers to
    ''' onresponseheaders, while one-off requests report result 0 before any body is read.
    ''' </summary>
    Private Sub responsecallback(ByVal ar As IAsyncResult)

        'init response
        Dim state As cHTTPState = DirectCast(ar.AsyncState, cHTTPState)
        Dim request As HttpWebRequest = state.request
        Dim response As HttpWebResponse = Nothing
        Dim responsestream As System.IO.Stream = Nothing
        Dim result As IAsyncResult

        'get the response
        Dim httpstatus As Integer
        Dim erroroccurred As Boolean

        Try
            response = request.EndGetResponse(ar)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Dim resp As HttpWebResponse = ex.Response
                httpstatus = resp.StatusCode
                Try
                    ex.Response.Close()
                Catch ex1 As Exception
                End Try
            End If
            erroroccurred = True
        Catch ex As Exception
            erroroccurred = True
        End Try

        'check for errors
        If erroroccurred Then

            If state.clientcontext <> -1 Then Me.onexecuteresult(state.clientcontext, state.command, -2, state.userdata, httpstatus, Nothing)

        Else

            'maintain response
            state.response = response
            httpstatus = response.StatusCode

            'app inform
            If state.clientcontext = -1 Then
                startflag = True
                Me.onresponseheaders(response)
            Else
                Me.onexecuteresult(state.clientcontext, state.command, 0, state.userdata, httpstatus, response)
            End If

            'clean up (normally is already terminated)
            If Not state.waitfordata Then

                ' Without waitfordata only the headers matter, so the response is closed and
                ' executedatacallback is never called.
                Try
                    response.Close()
                Catch
                End Try

            Else

                'get the stream
                Dim anyerror As Boolean

                Try
                    responsestream = response.GetResponseStream
                Catch
                    anyerror = True
                End Try

                If Not anyerror Then

                    'begin read
                    state.responsestream = responsestream

                    Try
                        ' Each read fills at most buffersize bytes of buffer1; readcallback
                        ' continues the loop.
                        result = responsestream.BeginRead(state.buffer1, 0, state.buffersize, AddressOf readcallback, state)
                    Catch
                        result = Nothing
                        erroroccurred = True
                    End Try

                    'register request callback
                    If Not erroroccurred Then
                        ' The wait is keyed to the stream, not the state: if the read stays
                        ' pending for 65 seconds, readtimercallback closes the stream, which ends
                        ' the read with an error and so a zero count.
                        ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf readtimercallback), state.responsestream, 65000, True)
                    End If

                End If

                ' If the body cannot be read at all, one-off requests still get an end-of-page
                ' call with size 0, so the caller is not left waiting.
                If anyerror Or erroroccurred Then

                    'close the response
                    Try
                        response.Close()
                    Catch
                    End Try

                    'signal the end of the page
                    If Not state.clientcontext = -1 Then Me.executedatacallback(state.clientcontext, state.command, state.buffer2, 0, state.userdata)

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Completes one read and starts the next until the stream returns zero bytes or fails; a
    ''' failed EndRead counts as end of data.
    ''' </summary>
    Private Sub readcallback(ByVal ar As IAsyncResult)

        'prepare the context
        Dim state As cHTTPState = DirectCast(ar.AsyncState, cHTTPState)
        Dim count As Integer
        Dim result As IAsyncResult

        'read completed asynchronously
        Try
            count = state.responsestream.EndRead(ar)
        Catch ex As Exception
            count = 0
        End Try

        'analyze result
        If count > 0 Then

            ' Main-stream chunks are passed on at once and not kept, and each one pushes the
            ' standard reconnect timer a full minute forward.
            If state.clientcontext = -1 Then

                If Not Me.parseerror Then

                    'start the check timer
                    timerhandle.WaitOne()
                    If standardreconnecttimer IsNot Nothing Then
                        standardreconnecttimer.Change(STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)
                    End If
                    timerhandle.Set()

                    'parse the data
                    datahandle.WaitOne()
                    Me.attachdatacallback(state.buffer1, count)
                    datahandle.Set()

                End If

            Else
                'check if limit is reached
                If state.buffer2.Length >= MAXCACHESIZE Then
                    ' Past the cap the chunk is dropped but reading goes on, so the delivered body
                    ' is cut off near the cap. Below it, the buffer grows by one chunk size when
                    ' needed: with 8 KB buffers, totalread 8000 and count 500, it grows from 8192
                    ' to 16384, which is enough because a read never exceeds buffer1.
                    count = 0
                Else
                    'resize the buffer
                    If state.totalread + count > state.buffer2.Length Then ReDim Preserve state.buffer2(0 To state.buffer2.Length + state.buffer1.Length - 1)
                End If

                'copy the content of the newly arrived data to the buffer
                If count > 0 Then Buffer.BlockCopy(state.buffer1, 0, state.buffer2, state.totalread, count)
                ' totalread is both the fill level and the next write offset in buffer2.
                state.totalread += count

            End If

        Else

            'close the stream
            Try
                ' A zero count means the body ended or a read failed or timed out. One-off
                ' requests then get the bytes collected so far. The main stream just stops, and
                ' since its timer is no longer rearmed, the reconnect timer rebuilds it.
                state.responsestream.Close()
            Catch ex As Exception
            End Try

            'signal the end of the page
            If Not state.clientcontext = -1 Then Me.executedatacallback(state.clientcontext, state.command, state.buffer2, state.totalread, state.userdata)

            'the connection is terminated, quit now
            Return

        End If

        'read again
        Dim erroroccurred As Boolean

        Try
            result = state.responsestream.BeginRead(state.buffer1, 0, state.buffersize, AddressOf readcallback, state)
        Catch ex As Exception
            result = Nothing
            erroroccurred = True
        End Try

        'register request callback
        If Not erroroccurred Then
            ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf readtimercallback), state.responsestream, 65000, True)
        End If

        'if an error occurred, end the page
        If erroroccurred Then

            'close the stream
            Try
                ' If the next read cannot start, the page ends with whatever was collected so far.
                state.responsestream.Close()
            Catch
            End Try

            'signal the end of the page
            If Not state.clientcontext = -1 Then Me.executedatacallback(state.clientcontext, state.command, state.buffer2, state.totalread, state.userdata)

        End If

    End Sub

    ''' <summary>
    ''' Registered once per wait and does nothing when the operation finished in time. On timeout,
    ''' aborting makes the pending response or request-stream call complete with an error, which its
    ''' own callback then handles.
    ''' </summary>
    Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

        If Not timedout Then Return

        'prepare read params
        Dim cursorstate As cHTTPState = DirectCast(state, cHTTPState)

        'close the request
        If cursorstate.request IsNot Nothing Then
            Try
                cursorstate.request.Abort()
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Shared by both timers. It skips the tick when another reconnect holds the gate; otherwise it
    ''' forces pagestatus back to 0 so the rebuild opens page1, then tears down and reattaches
    ''' without custom headers.
    ''' </summary>
    Private Sub reconnectcallback(ByVal state As Object)

        If Not Me.sharedmutex.TryEnter Then Return

        Me.reconnecthandle.WaitOne()

        Me.pagestatus = 0
        Me.detachcore()
        Me.attachcore(Nothing)

        Me.reconnecthandle.Set()

        Me.sharedmutex.Leave()

    End Sub

    ''' <summary>
    ''' Sends postdata as UTF-8 through a chain of callbacks: requeststreamcallback starts the
    ''' write, writecallback closes the stream, and readresponseasync fetches and discards the
    ''' response. Unlike GET, a bad URL or any failure is never reported to the subclass.
    ''' </summary>
    Private Sub openurlpost(ByVal clientcontext As Short, ByVal url As String, ByVal command As String, ByVal postdata As String)

        Dim uri As Uri

        Try
            uri = New Uri(url)
        Catch ex As System.UriFormatException
            Return
        End Try

        'create and configure the request
        Dim request As System.Net.HttpWebRequest = WebRequest.Create(uri)

        request.PreAuthenticate = True

        'provide authentication
        If (Me.username & "" <> "") Or (Me.password & "" <> "") Then
            Dim credential As New NetworkCredential(Me.username, Me.password)
            request.Credentials = credential
        End If

        request.Headers.Add("Cache-Control", "no-cache")
        request.KeepAlive = keepalive
        request.Method = "POST"

        If request.ServicePoint.ConnectionLimit <> 100 Then request.ServicePoint.ConnectionLimit = 100

        'init request
        Dim state As cHTTPState

        state = New cHTTPState(Me.cachesize)
        state.clientcontext = clientcontext
        state.url = url
        state.request = request
        state.command = command
        state.postdata = postdata

        'write data
        state.buffer1 = System.Text.Encoding.UTF8.GetBytes(state.postdata)
        ' buffer1 now holds the encoded body, so ContentLength is its byte count, not the
        ' character count of postdata.
        request.ContentLength = state.buffer1.Length

        Dim result As IAsyncResult

        Try
            ' If the request stream cannot be requested, the response is still fetched and closed
            ' through readresponseasync.
            result = request.BeginGetRequestStream(New AsyncCallback(AddressOf requeststreamcallback), state)
        Catch ex As Exception
            Me.readresponseasync(request)
            Return
        End Try

        'register request callback
        ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), state, timeout, True)

    End Sub

    ''' <summary>
    ''' Each exit path that fails ends in readresponseasync, and a successful write continues in
    ''' writecallback, which ends there too, so the request is always completed.
    ''' </summary>
    Private Sub requeststreamcallback(ByVal ar As IAsyncResult)

        'init response
        Dim state As cHTTPState = DirectCast(ar.AsyncState, cHTTPState)

        'get the request stream and write
        Dim erroroccurred As Boolean

        Try
            state.requeststream = state.request.EndGetRequestStream(ar)
        Catch ex As Exception
            Me.readresponseasync(state.request)
            Return
        End Try

        Try
            state.requeststream.BeginWrite(state.buffer1, 0, state.buffer1.Length, New AsyncCallback(AddressOf writecallback), state)
        Catch ex As Exception
            erroroccurred = True
        End Try

        If erroroccurred Then
            Try
                state.requeststream.Close()
            Catch ex As Exception
            End Try
            Me.readresponseasync(state.request)
        End If

    End Sub

    ''' <summary>
    ''' The request stream is closed whether or not EndWrite succeeded, which finishes the body
    ''' before the response is requested.
    ''' </summary>
    Private Sub writecallback(ByVal ar As IAsyncResult)

        'init response
        Dim state As cHTTPState = DirectCast(ar.AsyncState, cHTTPState)

        'terminate the write operation
        Dim erroroccurred As Boolean

        Try
            state.requeststream.EndWrite(ar)
        Catch ex As Exception
            erroroccurred = True
        End Try

        Try
            state.requeststream.Close()
        Catch ex As Exception
        End Try

        Me.readresponseasync(state.request)

    End Sub

    ''' <summary>
    ''' Starts the response fetch for a POST; an immediate WebException carrying a response has that
    ''' response closed, and other errors are ignored.
    ''' </summary>
    Private Sub readresponseasync(ByVal request As HttpWebRequest)

        'try to read the response
        Try
            request.BeginGetResponse(New AsyncCallback(AddressOf fakeresponsecallback), request)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Try
                    ex.Response.Close()
                Catch ex1 As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The POST response is only closed; its status and body are not examined.
    ''' </summary>
    Private Sub fakeresponsecallback(ByVal ar As IAsyncResult)

        'init response
        Dim request As HttpWebRequest = DirectCast(ar.AsyncState, HttpWebRequest)
        Dim response As HttpWebResponse

        'get the response
        Try
            response = request.EndGetResponse(ar)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Try
                    ex.Response.Close()
                Catch ex1 As Exception
                End Try
            End If
            Return
        Catch ex As Exception
            Return
        End Try

        'close the response as we have no use of it
        Try
            response.Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Receives the response stream itself as state; closing it on timeout forces the pending
    ''' BeginRead to complete, so readcallback can end the page.
    ''' </summary>
    Private Sub readtimercallback(ByVal state As Object, ByVal timedout As Boolean)

        If Not timedout Then Return

        'read will terminate
        Dim cursorstream As Stream = DirectCast(state, Stream)
        Try
            cursorstream.Close()
        Catch ex As Exception
        End Try

    End Sub

#Region "cHTTPState Class"

    ''' <summary>
    ''' Per-request context passed through every async callback. buffer1 receives each read (or
    ''' holds the POST body), and buffer2 collects one-off GET bodies, with totalread as its fill
    ''' level.
    ''' </summary>
    Private Class cHTTPState

        Public buffersize As Integer
        Public buffer1() As Byte
        Public buffer2() As Byte
        Public clientcontext As Short
        Public request As HttpWebRequest
        Public response As HttpWebResponse
        Public responsestream As Stream
        Public requeststream As Stream
        Public url As String
        Public totalread As Integer
        Public waitfordata As Boolean
        Public command As String
        Public userdata As Object
        Public postdata As String

        ''' <summary>
        ''' Both buffers start at size bytes; only buffer2 grows later, in readcallback.
        ''' </summary>
        Public Sub New(ByVal size As Integer)
            Me.buffersize = size
            ReDim Me.buffer1(0 To buffersize - 1)
            ReDim Me.buffer2(0 To buffersize - 1)
        End Sub

    End Class

#End Region

End Class
