' Routes TCP connections to per-device senders through a table of 200 channel slots.
' AddConnectionEx claims a slot, gives the socket a new connection id and sends that id back as 8
' bytes. OpenChannelEx later binds a device id and a sender to that connection id, after which the
' slot's SampleData events are forwarded to the sender. matrixhandle guards every change to a
' slot, and a disconnect clears the slot's ids on a pool thread so the slot can be reused.
Imports atscommon
Imports atsnet
Imports selrorex
Imports priraren
Imports System.Net.Sockets
Imports System.Threading

Public Class cUploadMatrix

    ''' <summary>
    ''' It starts signalled, so the first WaitOne passes and it works as a lock; every exit path
    ''' must call Set, or all later callers block.
    ''' </summary>
    Private matrixhandle As New AutoResetEvent(True)

    Private Class cUploadChannel
        Public connectionid As Long
        Public deviceid As Int16
        Public serverreceiver As cTCPServerReceiver
        Public uploader As cSimpleHTTPSender
        Public uploadflag As Boolean

    End Class

    Private sharedmutex As New cSharedMutex

    Private remoteconnectionid As Long
    ''' <summary>
    ''' A slot is free when it is empty or its connectionid is 0; no code shown here sets a slot
    ''' back to Nothing.
    ''' </summary>
    Private uploadchannels(0 To 199) As cUploadChannel


    Public Function AddConnectionEx(ByVal socket As Socket) As Integer
        Dim context As Integer
        Dim connectionid As Long
        Dim buffer(0 To 7) As Byte
        matrixhandle.WaitOne()

        context = getnewchannelcontext()
        If context = -1 Then
            matrixhandle.Set()
            Return -1
        End If

        remoteconnectionid += 1
        connectionid = remoteconnectionid

        ' GetBytes uses the machine's byte order, so the peer receives the id in that order.
        buffer = BitConverter.GetBytes(connectionid)

        uploadchannels(context) = New cUploadChannel
        uploadchannels(context).connectionid = connectionid
        uploadchannels(context).serverreceiver = New cTCPServerReceiver(context, socket, connectionid, AddressOf channeldisconnectedhandler)
        AddHandler uploadchannels(context).serverreceiver.SampleData, AddressOf sampledatahandler
        ' The lock is released before the send so that socket I/O does not hold up other callers;
        ' the result is 0 even when BeginSend throws.
        matrixhandle.Set()


        Dim state As New cSendState
        state.socket = socket
        state.bytes = buffer
        state.sent = 0

        Try
            socket.BeginSend(buffer, 0, 8, SocketFlags.None, New AsyncCallback(AddressOf sendcallback), state)

        Catch ex As Exception

        End Try

        Return 0
    End Function

    Public Sub Close()
        sharedmutex.ReleaseWait()

        For i As Integer = 0 To uploadchannels.Length - 1
            If uploadchannels(i) IsNot Nothing Then
                uploadchannels(i).serverreceiver.Close()
                If uploadchannels(i).uploadflag And uploadchannels(i).connectionid > 0 Then
                    uploadchannels(i).uploader.Close()
                End If

            End If
        Next

    End Sub


    Public Function OpenChannelEx(ByVal connectionid As Long, ByVal deviceid As Int16, ByVal address As String, ByVal username As String, ByVal password As String, ByVal brandid As Integer) As Integer
        Dim context As Integer = -1

        matrixhandle.WaitOne()

        Dim errorcode As Integer

        ' A slot already holding this device id gives -1. The connection's slot is the last match
        ' found, -2 means no slot has that connection id, and errorcode is never assigned, so
        ' success returns 0.
        For i As Integer = 0 To uploadchannels.Length - 1
            If uploadchannels(i) IsNot Nothing Then
                If uploadchannels(i).deviceid = deviceid Then
                    matrixhandle.Set()
                    Return -1
                End If

                If uploadchannels(i).connectionid = connectionid Then context = i
            End If
        Next

        If context = -1 Then
            matrixhandle.Set()
            Return -2
        End If

        ' A second open on the same connection closes the uploader it replaces.
        If uploadchannels(context).uploadflag Then uploadchannels(context).uploader.Close()

        ' Brand ids 1 and 4 each choose their own receiver setup values and sender class.
        Select Case brandid
            Case 1
                uploadchannels(context).serverreceiver.Setup(480, 0)
                uploadchannels(context).uploader = New cAxisAudioSender(address, username, password)

            Case 4
                uploadchannels(context).serverreceiver.Setup(2950, 20)
                uploadchannels(context).uploader = New cSanyoAudioSender(address, username, password)

        End Select

        uploadchannels(context).deviceid = deviceid
        uploadchannels(context).uploadflag = True
        matrixhandle.Set()

        Return errorcode

    End Function


    Public Sub CloseChannel(ByVal deviceid As Int16)
        matrixhandle.WaitOne()

        For i As Integer = 0 To uploadchannels.Length - 1
            If uploadchannels(i) IsNot Nothing Then
                If uploadchannels(i).deviceid = deviceid Then
                    ' Only the receiver is closed here; the slot's ids are cleared in
                    ' channeldisconnectedhandlerasync.
                    uploadchannels(i).serverreceiver.Close()
                    Exit For
                End If
            End If
        Next

        matrixhandle.Set()


    End Sub

    Private Sub sendcallback(ByVal ar As IAsyncResult)
        Dim state As cSendState = CType(ar.AsyncState, cSendState)

        Try
            state.sent += state.socket.EndSend(ar)

        Catch ex As Exception
            Return

        End Try

        ' EndSend can report fewer bytes than were asked for, so the rest of the 8-byte id is sent
        ' from offset sent; any exception ends the send silently.
        If state.sent < 8 Then
            Try
                state.socket.BeginSend(state.bytes, state.sent, 8 - state.sent, SocketFlags.None, New AsyncCallback(AddressOf sendcallback), state)

            Catch ex As Exception

            End Try

        End If


    End Sub


    ''' <summary>
    ''' The caller must hold matrixhandle; this returns the first free slot, or -1 when all 200 are
    ''' in use.
    ''' </summary>
    Private Function getnewchannelcontext() As Integer

        For i As Integer = 0 To uploadchannels.Length - 1
            If uploadchannels(i) Is Nothing Then Return i
            If uploadchannels(i).connectionid = 0 Then Return i


        Next

        Return -1


    End Function

    Private Sub channeldisconnectedhandler(ByVal sender As cMediaSender, ByVal connectionid As Long)
        ' Handing off to the pool lets the receiver's callback return at once instead of waiting
        ' on matrixhandle, which CloseChannel holds while it closes a receiver.
        ThreadPool.QueueUserWorkItem(AddressOf channeldisconnectedhandlerasync, connectionid)


    End Sub

    Private Sub channeldisconnectedhandlerasync(ByVal state As Object)

        Dim connectionid As Long = CType(state, Long)

        If Not sharedmutex.TryEnter Then Return

        matrixhandle.WaitOne()

        For i As Integer = 0 To uploadchannels.Length - 1
            If uploadchannels(i) IsNot Nothing AndAlso uploadchannels(i).connectionid = connectionid Then

                RemoveHandler uploadchannels(i).serverreceiver.SampleData, AddressOf sampledatahandler
                If uploadchannels(i).uploadflag Then uploadchannels(i).uploader.Close()
                ' A zero connectionid frees the slot for getnewchannelcontext and stops
                ' sampledatahandler from forwarding; uploadflag stays set.
                uploadchannels(i).connectionid = 0
                uploadchannels(i).deviceid = 0

                Exit For
            End If

        Next

        matrixhandle.Set()
        sharedmutex.Leave()

    End Sub

    Private Sub sampledatahandler(ByVal context As Integer, ByVal data() As Byte, ByVal datasize As Integer)

        ' The slot is read without matrixhandle, so it is copied once into channel and checked,
        ' and the handler returns on an empty, unopened or disconnected slot.
        Dim channel As cUploadChannel = uploadchannels(context)
        If channel Is Nothing Then Return
        If Not channel.uploadflag Then Return
        If channel.connectionid = 0 Then Return

        channel.uploader.PassData(data, datasize)

    End Sub

End Class
''' <summary>
''' Members without an explicit value continue from 10, so VIDEOSECONDARYMULTICAST is 11,
''' AUDIOMULTICAST is 12 and VIDEODECODE is 13.
''' </summary>
Friend Enum WELLKNOWNSTREAMS
    VIDEORECORDFIRST = 0
    AUDIORECORDFIRST = 5
    VIDEOPRIMARYMULTICAST = 10
    VIDEOSECONDARYMULTICAST

    AUDIOMULTICAST
    VIDEODECODE
End Enum
