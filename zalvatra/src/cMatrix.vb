' Routes media samples from per-device parsers to many output streams: unicast sockets, multicast
' UDP sockets, snapshot files, recorders and bitmap decoders. It attaches or detaches each
' device's parsers according to how many streams and recordings currently need them. Streams sit
' in a flat slot table guarded by matrixhandle, and each device has a channel record at index
' deviceid - 1 that holds its stream list, its counters and its parser references. Every open path
' follows the same order: claim a slot, raise the channel's counts under its Lock, call
' managedeviceconnection, then add the stream to the channel list. Parser events then fan samples
' out to the listed streams, and export and disconnect events lower the counts again.
Imports atscommon
Imports atscomm
Imports atsnet
Imports selrorex
Imports priraren
Imports atstiming
Imports privaza
Imports atsdecode
Imports atsva
Imports drasario

Public Class cMatrix

    ''' <summary>
    ''' Raised by exportedhandler only after the device's video count has been lowered, and only
    ''' while the shared mutex could be entered.
    ''' </summary>
    Public Event FileData(ByVal path As String, ByVal userdata As Object)
    ''' <summary>
    ''' Raised by the video analytics bitmap callback with context -1 and the joined motion result
    ''' string.
    ''' </summary>
    Public Event MetaData(ByVal context As Short, ByVal deviceid As Short, ByVal data As String)

    ''' <summary>
    ''' Signature of the callbacks handed to a decode stream; UpdateVideoDecodeStream picks one
    ''' according to the decode reason.
    ''' </summary>
    Public Delegate Sub BitmapMethodInvoker(ByVal deviceid As Short, ByVal bitmap() As Byte)

    ''' <summary>
    ''' The public fields below are set by the host; timer and netmanager are copied into each new
    ''' stream, recorders is indexed by record context, and motiondetectors by deviceid - 1.
    ''' </summary>
    Public timer As cTimer
    Public netmanager As cNetManager
    Public recorders() As cMediaRecorder
    Public lprengine As cLPREngineBase
    Public motiondetectors() As cMotionDetector

    ''' <summary>
    ''' Size of the slot table; getstreamcontext returns -1 once every slot holds a connected
    ''' stream.
    ''' </summary>
    Private Const MAXSTREAMS As Integer = 200000
    Private matrixmulticastport As Integer
    Private matrixrootpath As String
    Private matrixkey() As Byte
    ''' <summary>
    ''' Channel records are indexed by deviceid - 1, so device ids run from 1 to 400; OpenChannel
    ''' creates them.
    ''' </summary>
    Private matrixchannels(399) As cMatrixChannel
    Private matrixstreams(MAXSTREAMS - 1) As cMatrixStream
    ''' <summary>
    ''' Highest slot ever handed out, starting at -1; it only grows, and checkstreamcontext scans up
    ''' to it.
    ''' </summary>
    Private matrixstreamindex As Integer = -1
    ''' <summary>
    ''' Per-device AutoResetEvents created signalled, so WaitOne/Set pairs act as a lock around the
    ''' channel's stream list and flags.
    ''' </summary>
    Private matrixchannelhandles(399) As Threading.AutoResetEvent
    ''' <summary>
    ''' Last connection id handed out; 0 means no id has been issued yet.
    ''' </summary>
    Private remoteconnectionid As Long
    ''' <summary>
    ''' matrixhandle guards the slot table and getstreamcontext; unicasthandle orders
    ''' OpenUnicastStream against the unicast disconnect handler.
    ''' </summary>
    Private matrixhandle As New Threading.AutoResetEvent(True)
    Private unicasthandle As New Threading.AutoResetEvent(True)

    Private sharedmutex As New cSharedMutex
    ''' <summary>
    ''' Set to 1 by Suspend; both sample handlers drop incoming samples while it is 1.
    ''' </summary>
    Private suspendflag As Integer

#Region "Constructors"
    ''' <summary>
    ''' Stores the multicast base port, the root path handed to file streams, and the key used for
    ''' channels opened with encryption.
    ''' </summary>
    Public Sub New(ByVal multicastport As Integer, ByVal rootpath As String, ByVal key() As Byte)
        matrixmulticastport = multicastport
        matrixrootpath = rootpath
        matrixkey = key
    End Sub
#End Region

#Region "Public Interface"
    ''' <summary>
    ''' Wraps an accepted socket in a unicast stream under a new connection id and sends that id to
    ''' the peer as 8 bytes. OpenUnicastStream later finds the stream by this id. The function
    ''' returns -1 when no slot is free and 0 otherwise.
    ''' </summary>
    Public Function AddConnectionEx(ByVal socket As System.Net.Sockets.Socket) As Integer

        Dim id As Long
        Dim bytes(7) As Byte

        matrixhandle.WaitOne()
        Dim context As Integer = getstreamcontext()
        If (context = -1) Then
            matrixhandle.Set()
            Return -1
        End If
        matrixstreams(context) = New cUnicastStream(context)
        matrixstreams(context).timer = timer
        matrixstreams(context).netmanager = netmanager
        If (remoteconnectionid = 0) Then
            ' The first id is the count of hundredths of a second since a fixed epoch, so 12.34
            ' seconds after it gives 1234. Values below 1 are clamped to 1 so the id never stays
            ' at the 0 that means unseeded. Later ids add 1, which keeps them distinct within this
            ' instance even when two connections arrive in the same hundredth.
            Dim d As Long = CLng((DateTime.UtcNow - New DateTime(2000, 1, 1)).TotalSeconds * 100)
            If (d < 1) Then remoteconnectionid = 1 Else remoteconnectionid = d
        Else
            remoteconnectionid += 1
        End If
        id = remoteconnectionid
        ' BitConverter writes the 8 bytes in the machine's byte order.
        bytes = BitConverter.GetBytes(id)
        AddHandler CType(matrixstreams(context), cUnicastStream).Disconnected, AddressOf unicastdisconnectedhandler
        CType(matrixstreams(context), cUnicastStream).Open(socket, id)
        ' The table lock is released before sending, so a slow peer never holds up other slot
        ' claims.
        matrixhandle.Set()

        Dim sendstate As New cSendState
        sendstate.socket = socket
        sendstate.bytes = bytes
        sendstate.sent = 0
        Try
            ' Errors starting the send are swallowed; sendcallback finishes any partial send.
            socket.BeginSend(bytes, 0, 8, Net.Sockets.SocketFlags.None, AddressOf sendcallback, sendstate)
        Catch ex As Exception
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Calls ReleaseWait on the shared mutex first; the export and disconnect handlers leave early
    ''' when their TryEnter on it fails. It then closes every stream still connected across the
    ''' whole slot table.
    ''' </summary>
    Public Sub Close()
        sharedmutex.ReleaseWait()
        Dim i As Integer
        For i = 0 To MAXSTREAMS - 1
            If Not matrixstreams(i) Is Nothing Then
                If matrixstreams(i).connected Then matrixstreams(i).Close()
            End If
        Next
    End Sub
#End Region

#Region "Channel Interface"
    ''' <summary>
    ''' Replaces any existing record for the device with a new open channel, which drops its
    ''' previous stream list and counters. The device's event is created on first use. The other
    ''' channel and stream methods dereference this record, so OpenChannel must run first.
    ''' </summary>
    Public Sub OpenChannel(ByVal deviceid As Short, ByVal encrypt As Boolean)

        If (matrixchannelhandles(deviceid - 1) Is Nothing) Then matrixchannelhandles(deviceid - 1) = New Threading.AutoResetEvent(True)
        matrixchannelhandles(deviceid - 1).WaitOne()
        matrixchannels(deviceid - 1) = New cMatrixChannel()
        matrixchannels(deviceid - 1).open = True
        matrixchannels(deviceid - 1).encrypt = encrypt
        If (encrypt) Then matrixchannels(deviceid - 1).encryptor = New cCrypt(matrixkey)
        matrixchannelhandles(deviceid - 1).Set()

    End Sub
    ''' <summary>
    ''' Unsubscribes every parser handler so no further samples arrive, then marks the channel
    ''' closed. When finalclose is False, it also closes the listed streams and re-evaluates the
    ''' parsers after Reset. When finalclose is True, the streams are left alone and no attach or
    ''' detach decision is made.
    ''' </summary>
    Public Sub CloseChannel(ByVal deviceid As Short, ByVal finalclose As Boolean)

        If (matrixchannels(deviceid - 1) Is Nothing) Then Exit Sub

        matrixchannels(deviceid - 1).Lock()
        If ((matrixchannels(deviceid - 1).mjpegparser Is Nothing) = False) Then
            RemoveHandler matrixchannels(deviceid - 1).mjpegparser.MediaSample, AddressOf videosamplehandler
        End If
        If ((matrixchannels(deviceid - 1).rtspparser Is Nothing) = False) Then
            RemoveHandler matrixchannels(deviceid - 1).rtspparser.MediaSample, AddressOf videosamplehandler
        End If
        If ((matrixchannels(deviceid - 1).onvifrtspparser Is Nothing) = False) Then
            RemoveHandler matrixchannels(deviceid - 1).onvifrtspparser.MediaSample, AddressOf videosamplehandler
        End If
        If ((matrixchannels(deviceid - 1).audioparser Is Nothing) = False) Then
            RemoveHandler matrixchannels(deviceid - 1).audioparser.Sample, AddressOf audiosamplehandler
        End If
        ' Once open is False, the export and disconnect handlers skip their count updates for this
        ' channel.
        matrixchannels(deviceid - 1).open = False
        If (finalclose = False) Then
            Dim i As Integer
            For i = 0 To matrixchannels(deviceid - 1).streamindex
                If matrixchannels(deviceid - 1).streams(i).connected Then
                    matrixchannels(deviceid - 1).streams(i).Close()
                End If
            Next
        End If
        ' Reset runs before managedeviceconnection, so attachment is decided on the state after
        ' Reset.
        matrixchannels(deviceid - 1).Reset()
        If (finalclose = False) Then managedeviceconnection(matrixchannels(deviceid - 1))
        matrixchannels(deviceid - 1).Unlock()

    End Sub
    ''' <summary>
    ''' Reads the flag under the device's event, so the read waits for any sample fan-out in
    ''' progress.
    ''' </summary>
    Public Function IsChannelOpen(ByVal deviceid As Short) As Boolean

        If (matrixchannels(deviceid - 1) Is Nothing) Then Return False

        matrixchannelhandles(deviceid - 1).WaitOne()
        Dim open As Boolean = matrixchannels(deviceid - 1).open
        matrixchannelhandles(deviceid - 1).Set()
        Return open

    End Function
    ''' <summary>Whether the channel holds its video parser (audio False) or its audio parser attached.</summary>
    Public Function IsParserAttached(ByVal deviceid As Short, ByVal audio As Boolean) As Boolean

        If (matrixchannels(deviceid - 1) Is Nothing) Then Return False
        Return If(audio, matrixchannels(deviceid - 1).audioattached, matrixchannels(deviceid - 1).videoattached)

    End Function
    ''' <summary>
    ''' parsertype 0, 1 or 2 tells managedeviceconnection which of the three video parsers to attach
    ''' or detach. Subscribing here does not attach the parser; that happens on the next
    ''' managedeviceconnection call.
    ''' </summary>
    Public Sub SetVideoParserReference(ByVal deviceid As Short, ByVal mjpgparser As cMJPEGParser)

        matrixchannels(deviceid - 1).mjpegparser = mjpgparser
        matrixchannels(deviceid - 1).parsertype = 0
        AddHandler matrixchannels(deviceid - 1).mjpegparser.MediaSample, AddressOf videosamplehandler

    End Sub
    Public Sub SetVideoParserReference(ByVal deviceid As Short, ByVal rtspparser As cRTSPParser)

        matrixchannels(deviceid - 1).rtspparser = rtspparser
        matrixchannels(deviceid - 1).parsertype = 1
        AddHandler matrixchannels(deviceid - 1).rtspparser.MediaSample, AddressOf videosamplehandler

    End Sub
    Public Sub SetVideoParserReference(ByVal deviceid As Short, ByVal onvifrtspparser As cONVIFRTSPParser)

        matrixchannels(deviceid - 1).onvifrtspparser = onvifrtspparser
        matrixchannels(deviceid - 1).parsertype = 2
        AddHandler matrixchannels(deviceid - 1).onvifrtspparser.MediaSample, AddressOf videosamplehandler

    End Sub
    ''' <summary>
    ''' The audio parser is used only when set; managedeviceconnection skips all audio handling
    ''' while it is Nothing.
    ''' </summary>
    Public Sub SetAudioParserReference(ByVal deviceid As Short, ByVal audioparser As cAudioParser)

        matrixchannels(deviceid - 1).audioparser = audioparser
        AddHandler matrixchannels(deviceid - 1).audioparser.Sample, AddressOf audiosamplehandler

    End Sub
    ''' <summary>
    ''' A persistence above 0 keeps the parsers attached whatever the counts are. The value is
    ''' applied at once through managedeviceconnection under the channel's Lock.
    ''' </summary>
    Public Sub SetParserPersistence(ByVal deviceid As Short, ByVal parserpersistence As Integer)

        matrixchannels(deviceid - 1).Lock()
        matrixchannels(deviceid - 1).parserpersistence = parserpersistence
        managedeviceconnection(matrixchannels(deviceid - 1))
        matrixchannels(deviceid - 1).Unlock()

    End Sub
#End Region

#Region "Stream Interface"

    ''' <summary>
    ''' Binds a connection made by AddConnectionEx to a device. Stream 0 or 1 counts as video and
    ''' stream 2 as audio; any other value leaves mediatype at its default 0. The call returns
    ''' silently when the id is unknown or the connection has already dropped.
    ''' </summary>
    Public Sub OpenUnicastStream(ByVal deviceid As Short, ByVal connectionid As Long, ByVal framerate As Double, ByVal stream As Integer)

        Dim mediatype As Short
        Select Case stream
            Case 0, 1 : mediatype = 0
            Case 2 : mediatype = 1
        End Select

        ' unicasthandle stays held until the stream is updated and listed. A disconnect arriving
        ' meanwhile therefore waits, and then sees a mediatype that matches the count raised here.
        unicasthandle.WaitOne()
        matrixhandle.WaitOne()
        Dim context As Integer = checkstreamcontext(connectionid)
        If (context = -1) Then
            matrixhandle.Set()
            unicasthandle.Set()
            Exit Sub
        End If
        If (matrixstreams(context).connected = False) Then
            matrixhandle.Set()
            unicasthandle.Set()
            Exit Sub
        End If
        ' Only the table lock is released here; unicasthandle is kept until the end of the method.
        matrixhandle.Set()

        'register stream
        matrixchannels(deviceid - 1).Lock()
        If (mediatype = 0) Then matrixchannels(deviceid - 1).videostreamcount += 1
        If (mediatype = 1) Then matrixchannels(deviceid - 1).audiostreamcount += 1
        ' The count is raised and the parser attached before the stream joins the channel list.
        managedeviceconnection(matrixchannels(deviceid - 1))
        matrixchannels(deviceid - 1).Unlock()

        'initialize stream with defaults
        matrixstreams(context).Update(matrixchannels(deviceid - 1), deviceid, mediatype, framerate)

        addstreamtochannel(deviceid, matrixstreams(context))
        unicasthandle.Set()

    End Sub
    ''' <summary>
    ''' Choose maps stream 0 and 1 to video (0) and stream 2 to audio (1). Any other stream makes
    ''' Choose return Nothing, which converts to 0. The socket is connected to a per-device
    ''' multicast group and port, and its slot is remembered so CloseMulticastStream can find it.
    ''' </summary>
    Public Sub OpenMulticastStream(ByVal serverid As Short, ByVal deviceid As Short, ByVal framerate As Double, ByVal stream As Integer, ByVal forceinterface As String)

        Dim mediatype As Short = Choose(stream + 1, 0, 0, 1)

        matrixhandle.WaitOne()
        Dim context As Integer = getstreamcontext()
        If (context = -1) Then
            matrixhandle.Set()
            Exit Sub
        End If
        Dim multicaststream As New cMulticastStream(context)
        multicaststream.timer = timer
        multicaststream.netmanager = netmanager
        matrixstreams(context) = multicaststream

        Dim mstream As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
        ' The group address is taken by stream index from the list for this server and device; the
        ' port is the base port plus a per-device, per-stream offset.
        Dim ep As New Net.IPEndPoint(Net.IPAddress.Parse(cCommon.GetMulticastAddressesIPv4(serverid, deviceid)(stream)), matrixmulticastport + cCommon.GetMulticastPortOffset(deviceid, stream))
        ' An empty forceinterface keeps the system default interface; a value that does not parse
        ' as an address is ignored.
        If ((forceinterface = String.Empty) = False) Then
            'force to particular interface if specified
            Dim ipaddress As Net.IPAddress
            Try
                ipaddress = Net.IPAddress.Parse(forceinterface)
            Catch ex As Exception
                ipaddress = Nothing
            End Try
            If (Not ipaddress Is Nothing) Then
                Try
                    mstream.SetSocketOption(Net.Sockets.SocketOptionLevel.IP, Net.Sockets.SocketOptionName.MulticastInterface, ipaddress.GetAddressBytes())
                Catch ex As Exception
                End Try
            End If
        End If
        Try
            ' Connect on a UDP socket only sets its default destination; a failure is swallowed
            ' and the stream is opened anyway.
            mstream.Connect(ep)
        Catch ex As Exception
        End Try
        multicaststream.Open(mstream)
        matrixhandle.Set()

        'register stream
        matrixchannels(deviceid - 1).Lock()
        ' specials layout as used here: 0 + context holds the video record slot, 5 + context the
        ' audio record slot, 10 + stream the multicast slot and 13 the decode slot; -1 marks an
        ' empty entry.
        matrixchannels(deviceid - 1).specials(10 + stream) = context
        If (mediatype = 0) Then matrixchannels(deviceid - 1).videostreamcount += 1
        If (mediatype = 1) Then matrixchannels(deviceid - 1).audiostreamcount += 1
        managedeviceconnection(matrixchannels(deviceid - 1))
        matrixchannels(deviceid - 1).Unlock()

        'initialize stream with defaults
        matrixstreams(context).Update(matrixchannels(deviceid - 1), deviceid, mediatype, framerate)

        addstreamtochannel(deviceid, matrixstreams(context))

    End Sub
    ''' <summary>
    ''' Creates a snapshot stream that counts as one video stream until it raises Exported.
    ''' exportedhandler then lowers the count and raises FileData with the path and the caller's
    ''' userdata. No specials entry is kept for it.
    ''' </summary>
    Public Sub OpenFileStream(ByVal deviceid As Short, ByVal framerate As Double, ByVal snapshotnumber As Integer, ByVal snapshotdelay As Integer, ByVal userdata As Object)
        matrixhandle.WaitOne()
        Dim context As Integer = getstreamcontext()
        If (context = -1) Then
            matrixhandle.Set()
            Exit Sub
        End If
        Dim filestream As New cFileStream(context, snapshotnumber, snapshotdelay, matrixrootpath, userdata)
        filestream.timer = timer
        filestream.netmanager = netmanager
        AddHandler filestream.Exported, AddressOf exportedhandler
        matrixstreams(context) = filestream
        matrixhandle.Set()

        'register stream
        matrixchannels(deviceid - 1).Lock()
        matrixchannels(deviceid - 1).videostreamcount += 1
        managedeviceconnection(matrixchannels(deviceid - 1))
        matrixchannels(deviceid - 1).Unlock()

        'initialize stream with defaults
        CType(matrixstreams(context), cFileStream).Update(matrixchannels(deviceid - 1), deviceid, 0, framerate)

        addstreamtochannel(deviceid, matrixstreams(context))
    End Sub
    ''' <summary>
    ''' Clears the specials entry before closing, and lowers a count only if the stream was still
    ''' connected. A repeated call, or a stream that has already dropped, therefore never subtracts
    ''' twice. For example, stream 2 reads specials(12) and, if that stream is live, lowers the
    ''' audio count by 1.
    ''' </summary>
    Public Sub CloseMulticastStream(ByVal deviceid As Short, ByVal stream As Integer)

        Dim mediatype As Short = Choose(stream + 1, 0, 0, 1)
        Dim context As Integer = matrixchannels(deviceid - 1).specials(10 + stream)
        If (context = -1) Then Exit Sub
        matrixchannels(deviceid - 1).specials(10 + stream) = -1
        Dim matrixstream As cMatrixStream = matrixstreams(context)
        Dim videocount As Integer
        Dim audiocount As Integer
        If (Not matrixstream Is Nothing) Then
            If (matrixstream.connected) Then
                matrixstream.Close()
                If (mediatype = 0) Then videocount = 1
                If (mediatype = 1) Then audiocount = 1
            End If
        End If
        If ((videocount = 1) Or (audiocount = 1)) Then
            matrixchannels(deviceid - 1).Lock()
            matrixchannels(deviceid - 1).videostreamcount -= videocount
            matrixchannels(deviceid - 1).audiostreamcount -= audiocount
            managedeviceconnection(matrixchannels(deviceid - 1))
            matrixchannels(deviceid - 1).Unlock()
        End If

    End Sub
    ''' <summary>
    ''' Creates the record stream for this context and media type on the first call, storing its
    ''' slot in specials. It then records the frame rate in the channel's per-context record rate
    ''' arrays and re-evaluates parser attachment. Finally it passes every event and prealarm
    ''' parameter to the stream's Update.
    ''' </summary>
    Public Sub UpdateRecordStream(ByVal context As Integer, ByVal deviceid As Short, ByVal framerate As Double, ByVal eventsourceid As Integer, ByVal eventrecorderid As Long, ByVal eventdata As String, ByVal eventrunning As Boolean, ByVal mediatype As Short, ByVal prealarm As Boolean, ByVal prealarmduration As Integer, ByVal recordaudio As Boolean)

        Dim streamcontext As Integer

        If ((mediatype = 0) And (matrixchannels(deviceid - 1).specials(0 + context) = -1)) Then
            streamcontext = openrecordstreamcore(context, deviceid, mediatype)
            If (streamcontext = -1) Then Exit Sub
        End If
        If ((mediatype = 1) And (matrixchannels(deviceid - 1).specials(5 + context) = -1)) Then
            streamcontext = openrecordstreamcore(context, deviceid, mediatype)
            If (streamcontext = -1) Then Exit Sub
        End If
        matrixchannels(deviceid - 1).Lock()
        If (mediatype = 0) Then matrixchannels(deviceid - 1).videorecordframerates(context) = framerate
        If (mediatype = 1) Then matrixchannels(deviceid - 1).audiorecordframerates(context) = framerate
        ' Attachment is re-evaluated after the rate changes; managedeviceconnection consults
        ' IsVideoRecorded and IsAudioRecorded.
        managedeviceconnection(matrixchannels(deviceid - 1))
        matrixchannels(deviceid - 1).Unlock()

        ' The slot is read back from specials because streamcontext keeps its default 0 when the
        ' stream already existed.
        If (mediatype = 0) Then
            streamcontext = matrixchannels(deviceid - 1).specials(0 + context)
        Else
            streamcontext = matrixchannels(deviceid - 1).specials(5 + context)
        End If
        CType(matrixstreams(streamcontext), cRecordStream).Update(matrixchannels(deviceid - 1), deviceid, mediatype, framerate, prealarm, prealarmduration, eventsourceid, eventrecorderid, eventdata, eventrunning, recordaudio)

    End Sub
    ''' <summary>
    ''' A frame rate of -1 removes the decode reason, and any other rate registers it. A rate of
    ''' 10000 is stored as 0 before any check. The decode stream is created on demand, counts as one
    ''' video stream, and is closed once UnregisterBitmapCallback returns True.
    ''' </summary>
    Public Sub UpdateVideoDecodeStream(ByVal deviceid As Short, ByVal decodereason As Integer, ByVal framerate As Double)

        If (framerate = 10000) Then framerate = 0

        Dim streamcontext As Integer = matrixchannels(deviceid - 1).specials(13)
        ' A removal request for a device without a decode stream does nothing instead of creating
        ' one.
        If ((streamcontext = -1) And (framerate = -1)) Then Exit Sub
        If (streamcontext = -1) Then
            streamcontext = openvideodecodestreamcore(deviceid)
            If (streamcontext = -1) Then Exit Sub
        End If
        Dim decodestream As cDecodeStream = CType(matrixstreams(streamcontext), cDecodeStream)
        If (decodestream Is Nothing = False) Then
            If (decodestream.connected = False) Then Exit Sub
            If (framerate = -1) Then
                Dim flag As Boolean = decodestream.UnregisterBitmapCallback(decodereason)
                If (flag) Then
                    decodestream.Close()
                    matrixchannels(deviceid - 1).Lock()
                    ' Clearing specials(13) lets the next registration build a fresh decode
                    ' stream.
                    matrixchannels(deviceid - 1).specials(13) = -1
                    matrixchannels(deviceid - 1).videostreamcount -= 1
                    managedeviceconnection(matrixchannels(deviceid - 1))
                    matrixchannels(deviceid - 1).Unlock()
                End If
            Else
                Dim cb As BitmapMethodInvoker
                ' Reason 1 feeds the plate recognition callback and reason 2 the motion analytics
                ' callback; other reasons register with no callback.
                Select Case decodereason
                    Case 1 : cb = AddressOf bitmaplprecognitioncallback
                    Case 2 : cb = AddressOf bitmapvideoanalyticscallback
                    Case Else
                        cb = Nothing
                End Select
                decodestream.RegisterBitmapCallback(decodereason, framerate, cb)
            End If
        End If

    End Sub
#End Region

#Region "Special Action Interface"
    ''' <summary>
    ''' Sets redistributionenabled under the device's event. While it is False, the sample handlers
    ''' forward only to streams whose type is above 1.
    ''' </summary>
    Public Sub SpecialAction1(ByVal deviceid As Short, ByVal value As Boolean)

        If (matrixchannels(deviceid - 1) Is Nothing) Then Exit Sub

        matrixchannelhandles(deviceid - 1).WaitOne()
        matrixchannels(deviceid - 1).redistributionenabled = value
        matrixchannelhandles(deviceid - 1).Set()

    End Sub
#End Region

#Region "Suspend/Resume Handling"

    ''' <summary>
    ''' A plain integer write with no lock; the handlers read the flag once at entry.
    ''' </summary>
    Public Sub Suspend()

        suspendflag = 1

    End Sub
    Public Sub [Resume]()

        suspendflag = 0

    End Sub

#End Region

#Region "Private Interface"
    ''' <summary>
    ''' Completes the 8-byte id send by adding each completed count to sendstate.sent and resending
    ''' the rest. If 3 bytes go out first, the next send starts at offset 3 with length 5. Any error
    ''' ends the loop silently.
    ''' </summary>
    Private Sub sendcallback(ByVal ar As IAsyncResult)

        Dim sendstate As cSendState = CType(ar.AsyncState, cSendState)
        Try
            sendstate.sent += sendstate.socket.EndSend(ar)
        Catch ex As Exception
            Exit Sub
        End Try
        If (sendstate.sent < 8) Then
            Try
                sendstate.socket.BeginSend(sendstate.bytes, sendstate.sent, 8 - sendstate.sent, System.Net.Sockets.SocketFlags.None, AddressOf sendcallback, sendstate)
            Catch ex As Exception
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Callers must hold matrixhandle. The function returns the first slot that is empty or whose
    ''' stream has disconnected, so slots are reused. With slot 0 connected and slot 1 disconnected,
    ''' it returns 1, and matrixstreamindex rises to 1 if it was lower.
    ''' </summary>
    Private Function getstreamcontext() As Integer

        Dim i As Integer
        For i = 0 To UBound(matrixstreams)
            If (matrixstreams(i) Is Nothing) Then
                If (i > matrixstreamindex) Then matrixstreamindex = i
                Return i
            Else
                If (matrixstreams(i).connected = False) Then
                    If (i > matrixstreamindex) Then matrixstreamindex = i
                    Return i
                End If
            End If
        Next
        Return -1

    End Function
    ''' <summary>
    ''' Returns the first slot up to matrixstreamindex whose connection id matches, even when that
    ''' stream has disconnected; OpenUnicastStream checks connected separately.
    ''' </summary>
    Private Function checkstreamcontext(ByVal connectionid As Long) As Integer

        Dim i As Integer
        For i = 0 To matrixstreamindex
            If (Not matrixstreams(i) Is Nothing) Then
                If (matrixstreams(i).connectionid = connectionid) Then Return i
            End If
        Next
        Return -1

    End Function
    ''' <summary>
    ''' Creates a record stream bound to recorders(context) and stores its slot in specials under
    ''' the video or audio offset. No stream counts change here; the caller's managedeviceconnection
    ''' call decides attachment. The function returns -1 when no slot is free.
    ''' </summary>
    Private Function openrecordstreamcore(ByVal context As Integer, ByVal deviceid As Short, ByVal mediatype As Short) As Integer

        'initialize stream placeholder
        matrixhandle.WaitOne()
        Dim streamcontext As Integer = getstreamcontext()
        If (streamcontext = -1) Then
            matrixhandle.Set()
            Return -1
        End If
        Dim recordstream As New cRecordStream(streamcontext)
        recordstream.timer = timer
        recordstream.netmanager = netmanager
        recordstream.recorder = recorders(context)
        matrixstreams(streamcontext) = recordstream
        matrixhandle.Set()
        If (mediatype = 0) Then
            matrixchannels(deviceid - 1).specials(0 + context) = streamcontext
        Else
            matrixchannels(deviceid - 1).specials(5 + context) = streamcontext
        End If

        addstreamtochannel(deviceid, matrixstreams(streamcontext))
        Return streamcontext

    End Function
    ''' <summary>
    ''' Creates the decode stream without a netmanager, counts it as video and stores its slot in
    ''' specials(13). It is updated with rate -1, and bitmap callbacks are registered later by the
    ''' caller.
    ''' </summary>
    Private Function openvideodecodestreamcore(ByVal deviceid As Short) As Integer

        'initialize stream placeholder
        matrixhandle.WaitOne()
        Dim streamcontext As Integer = getstreamcontext()
        If (streamcontext = -1) Then
            matrixhandle.Set()
            Return -1
        End If
        Dim decodestream As New cDecodeStream(streamcontext)
        decodestream.timer = timer
        matrixstreams(streamcontext) = decodestream
        matrixhandle.Set()

        'register stream
        matrixchannels(deviceid - 1).Lock()
        matrixchannels(deviceid - 1).specials(13) = streamcontext
        matrixchannels(deviceid - 1).videostreamcount += 1
        managedeviceconnection(matrixchannels(deviceid - 1))
        matrixchannels(deviceid - 1).Unlock()

        'initialize stream with defaults
        matrixstreams(streamcontext).Update(matrixchannels(deviceid - 1), deviceid, 0, -1)

        addstreamtochannel(deviceid, matrixstreams(streamcontext))

        Return streamcontext

    End Function
    ''' <summary>
    ''' Every caller holds the channel's Lock here. With persistence above 0, the method only
    ''' attaches missing parsers and returns before any count is considered, so nothing is detached.
    ''' Otherwise the video parser is attached while any video stream exists or video is recorded,
    ''' and detached when neither holds. Audio follows the same rule when an audio parser is set.
    ''' </summary>
    Private Sub managedeviceconnection(ByVal channel As cMatrixChannel)

        Dim audiorecorded As Boolean
        Dim videorecorded As Boolean

        'operations handled by channel parsertype for:
        'channel.videostreamcount>0 with channel.videoattached=True -> do nothing
        'channel.videostreamcount>0 with channel.videoattached=False -> attach
        'channel.videostreamcount=0 with channel.videoattached=True -> detach
        'channel.videostreamcount=0 with channel.videoattached=False -> do nothing
        With channel

            If (.parserpersistence > 0) Then
                If (.videoattached = False) Then
                    Select Case .parsertype
                        Case 0
                            .mjpegparser.Attach()
                        Case 1
                            .rtspparser.Attach()
                        Case 2
                            .onvifrtspparser.Attach()
                    End Select
                    .videoattached = True
                End If
                If (.audioattached = False And (.audioparser Is Nothing = False)) Then
                    .audioparser.Attach()
                    .audioattached = True
                End If
                Exit Sub
            End If

            ' Recording status is read once and used for both the attach and the detach checks.
            videorecorded = .IsVideoRecorded()
            audiorecorded = .IsAudioRecorded()

            'check for video persistence
            If (.videoattached = False And (.videostreamcount > 0 Or videorecorded)) Then
                Select Case .parsertype
                    Case 0
                        .mjpegparser.Attach()
                    Case 1
                        .rtspparser.Attach()
                    Case 2
                        .onvifrtspparser.Attach()
                End Select
                .videoattached = True
            End If
            ' For example, when the last viewer leaves, videostreamcount drops from 1 to 0; with
            ' no video recording, the parser is detached here.
            If (.videoattached = True And (.videostreamcount = 0 And videorecorded = False)) Then
                Select Case .parsertype
                    Case 0
                        .mjpegparser.Detach()
                    Case 1
                        ' The RTSP parser's Detach is the only one given an argument, and it
                        ' receives False.
                        .rtspparser.Detach(False)
                    Case 2
                        .onvifrtspparser.Detach()
                End Select
                .videoattached = False
            End If

            'check for audio persistence
            If (.audioparser Is Nothing = False) Then
                If (.audioattached = False And (.audiostreamcount > 0 Or audiorecorded = True)) Then
                    .audioparser.Attach()
                    .audioattached = True
                End If
                If (.audioattached = True And (.audiostreamcount = 0 And audiorecorded = False)) Then
                    .audioparser.Detach()
                    .audioattached = False
                End If
            End If

        End With

    End Sub
    ''' <summary>
    ''' id is the device id. The device's event is held during the whole fan-out, so
    ''' addstreamtochannel, IsChannelOpen and SpecialAction1 wait for it. On an encrypted channel
    ''' the sample is encrypted at most once, when the first eligible video stream is found. Only
    ''' type 1 streams receive the encrypted copy; all others get the original.
    ''' </summary>
    Private Sub videosamplehandler(ByVal id As Short, ByVal sample As cSample)

        If (suspendflag = 1) Then Exit Sub

        Dim encryptedcap As Boolean

        Dim encryptedsample As cSample = Nothing
        matrixchannelhandles(id - 1).WaitOne()
        Dim streamcount As Integer
        For streamcount = 0 To matrixchannels(id - 1).streamindex
            If (matrixchannels(id - 1).streams(streamcount).connected) Then
                If (matrixchannels(id - 1).streams(streamcount).mediatype = 0) Then
                    ' A stream is eligible when redistribution is on or its type is above 1. For
                    ' example, with redistribution off, a type 1 stream is skipped and a type 2
                    ' stream is fed.
                    If ((matrixchannels(id - 1).redistributionenabled = True) Or (matrixchannels(id - 1).streams(streamcount).type > 1)) Then
                        If (encryptedcap = False) Then
                            encryptedcap = True
                            'take only the permutation cost of encrypting at the top of the matrix channel stream loop
                            If (matrixchannels(id - 1).encrypt = True) Then
                                encryptedsample = cSample.FromSample(sample)
                                encryptedsample.samplebuffer = matrixchannels(id - 1).encryptor.EncryptSampleData(sample.samplebuffer, sample.size, encryptedsample.specialdatasize)
                            End If
                        End If
                        ' For example, with eligible streams of types 1, 2 and 1 on an encrypted
                        ' channel, one encryption feeds both type 1 streams and the type 2 stream
                        ' gets the raw sample.
                        If ((encryptedsample Is Nothing = False) And (matrixchannels(id - 1).streams(streamcount).type = 1)) Then
                            matrixchannels(id - 1).streams(streamcount).PassSample(encryptedsample)
                        Else
                            matrixchannels(id - 1).streams(streamcount).PassSample(sample)
                        End If
                    End If
                End If
            End If
        Next
        matrixchannelhandles(id - 1).Set()

    End Sub
    ''' <summary>
    ''' Mirrors videosamplehandler for streams of mediatype 1, with the same eligibility rule and
    ''' the same single encryption per sample.
    ''' </summary>
    Private Sub audiosamplehandler(ByVal id As Short, ByVal sample As cSample)

        If (suspendflag = 1) Then Exit Sub

        Dim encryptedcap As Boolean

        Dim encryptedsample As cSample = Nothing
        matrixchannelhandles(id - 1).WaitOne()
        Dim streamcount As Integer
        For streamcount = 0 To matrixchannels(id - 1).streamindex
            If (matrixchannels(id - 1).streams(streamcount).connected) Then
                If (matrixchannels(id - 1).streams(streamcount).mediatype = 1) Then
                    If ((matrixchannels(id - 1).redistributionenabled = True) Or (matrixchannels(id - 1).streams(streamcount).type > 1)) Then
                        If (encryptedcap = False) Then
                            encryptedcap = True
                            'take only the permutation cost of encrypting at the top of the matrix channel stream loop
                            If (matrixchannels(id - 1).encrypt = True) Then
                                encryptedsample = cSample.FromSample(sample)
                                encryptedsample.samplebuffer = matrixchannels(id - 1).encryptor.EncryptSampleData(sample.samplebuffer, sample.size, encryptedsample.specialdatasize)
                            End If
                        End If
                        If ((encryptedsample Is Nothing = False) And (matrixchannels(id - 1).streams(streamcount).type = 1)) Then
                            matrixchannels(id - 1).streams(streamcount).PassSample(encryptedsample)
                        Else
                            matrixchannels(id - 1).streams(streamcount).PassSample(sample)
                        End If
                    End If
                End If
            End If
        Next
        matrixchannelhandles(id - 1).Set()

    End Sub
    ''' <summary>
    ''' Places the stream in the first list entry that is empty or holds a disconnected stream. Only
    ''' when every entry is live does the list grow by one, with streamindex set to the new last
    ''' index. For example, four live entries are grown to five, and streamindex becomes 4.
    ''' </summary>
    Private Sub addstreamtochannel(ByVal deviceid As Short, ByVal matrixstream As cMatrixStream)

        matrixchannelhandles(deviceid - 1).WaitOne()
        Dim i As Integer
        Dim registered As Boolean
        For i = 0 To UBound(matrixchannels(deviceid - 1).streams)
            If (matrixchannels(deviceid - 1).streams(i) Is Nothing) Then
                matrixchannels(deviceid - 1).streams(i) = matrixstream
                registered = True
                Exit For
            Else
                If (matrixchannels(deviceid - 1).streams(i).connected = False) Then
                    matrixchannels(deviceid - 1).streams(i) = matrixstream
                    registered = True
                    Exit For
                End If
            End If
        Next

        If (registered = False) Then
            Dim i_idx As Integer = UBound(matrixchannels(deviceid - 1).streams) + 1
            ReDim Preserve matrixchannels(deviceid - 1).streams(i_idx)
            matrixchannels(deviceid - 1).streamindex = i_idx
            matrixchannels(deviceid - 1).streams(matrixchannels(deviceid - 1).streamindex) = matrixstream
            registered = True
        End If
        matrixchannelhandles(deviceid - 1).Set()

    End Sub
    ''' <summary>
    ''' Unsubscribes first, so each file stream's export is handled once. If the shared mutex cannot
    ''' be entered, the method returns without adjusting counts or raising FileData. The count is
    ''' lowered only while the channel is still open.
    ''' </summary>
    Private Sub exportedhandler(ByVal sender As cFileStream, ByVal path As String, ByVal userdata As Object)

        RemoveHandler sender.Exported, AddressOf exportedhandler
        If (sharedmutex.TryEnter() = False) Then Exit Sub

        sender.matrixchannel.Lock()
        If (sender.matrixchannel.open = True) Then
            sender.matrixchannel.videostreamcount -= 1
            managedeviceconnection(sender.matrixchannel)
        End If
        sender.matrixchannel.Unlock()

        RaiseEvent FileData(path, userdata)
        sharedmutex.Leave()

    End Sub
    ''' <summary>
    ''' Marks the stream disconnected, which frees its slot and list entry for reuse, and then
    ''' lowers the matching device count. A stream whose mediatype is -1 has no count to undo.
    ''' unicasthandle orders this against OpenUnicastStream, so an in-progress bind completes first.
    ''' </summary>
    Private Sub unicastdisconnectedhandler(ByVal sender As cUnicastStream, ByVal connectionid As Long)

        RemoveHandler sender.Disconnected, AddressOf unicastdisconnectedhandler
        If (sharedmutex.TryEnter() = False) Then Exit Sub

        unicasthandle.WaitOne()
        sender.connected = False
        If (sender.mediatype = -1) Then
            unicasthandle.Set()
            sharedmutex.Leave()
            Exit Sub
        End If

        sender.matrixchannel.Lock()
        If (sender.matrixchannel.open = True) Then

            'deregister the stream count of the device
            If (sender.mediatype = 0) Then sender.matrixchannel.videostreamcount -= 1
            If (sender.mediatype = 1) Then sender.matrixchannel.audiostreamcount -= 1
            managedeviceconnection(sender.matrixchannel)
        End If
        sender.matrixchannel.Unlock()

        unicasthandle.Set()
        sharedmutex.Leave()

    End Sub
    ''' <summary>
    ''' Bitmaps are dropped when no plate recognition engine is set.
    ''' </summary>
    Private Sub bitmaplprecognitioncallback(ByVal deviceid As Short, ByVal bitmap() As Byte)
        If (Not lprengine Is Nothing) Then lprengine.PassBitmap(deviceid, bitmap)
    End Sub
    ''' <summary>
    ''' Runs the device's motion detector on the frame with a relative timestamp, then reads the
    ''' event count and running state. It joins them into a nested string and raises MetaData with
    ''' context -1. motiondetectors must hold an entry at deviceid - 1.
    ''' </summary>
    Private Sub bitmapvideoanalyticscallback(ByVal deviceid As Short, ByVal bitmap() As Byte)

        Dim data As String
        Dim result As String

        motiondetectors(deviceid - 1).ProcessFrame(bitmap, timer.GetRelativeTimeStamp)
        Dim events As Integer
        Dim eventrunning As Integer
        motiondetectors(deviceid - 1).GetMotionResults(events, eventrunning)
        data = mStrings.AJoin(0, "N", cConvert.ToString(eventrunning), cConvert.ToString(events))
        result = mStrings.AJoin(1, data)

        RaiseEvent MetaData(-1, deviceid, result)

    End Sub
#End Region

End Class
