''' <summary>
''' Sends samples to one viewer. Over TCP the bytes are the sample as it is (28-byte header and
''' payload, specialdatasize bytes); an empty sample (cSample.Zero) goes out as a bare header of
''' size 28 that marks the end of a stream. Over UDP each sample is cut into datagrams of at most
''' 1400 data bytes, each led by 12 bytes (little-endian): Int32 sample number, Int16 fragment
''' index, Int16 fragment count, Int32 sample length.
''' An asynchronous TCP sender queues samples and writes them on a pool thread; a synchronous one
''' writes on the caller's thread. SendSample gives 0 when the sample is taken, 1 when the queue is
''' full, -1 when the link is gone.
''' </summary>
Public Class cMediaSender

    Public Delegate Sub DisconnectedMethodInvoker(ByVal sender As cMediaSender, ByVal connectionid As Long)

    Private Const FRAGMENTSIZE As Integer = 1400

    Public connectionid As Long
    ' Kept for the recorder between requests of one viewer.
    Public userint1 As Integer
    Public userbool1 As Boolean
    Public userlong1 As Long
    Public userlong2 As Long
    Public userlong3 As Long
    Public userlong4 As Long
    Public userlong5 As Long

    Private socket As Socket
    Private udp As Boolean
    Private synchronous As Boolean
    Private disconnected As DisconnectedMethodInvoker
    Private isconnected As Boolean = True
    Private queue As New Queue(Of Byte())
    Private sending As Boolean
    Private level As Integer = 16
    Private reserve As Integer = 16
    Private udpnumber As Integer
    Private receivebuffer(255) As Byte

    Friend Sub New(ByVal socket As Socket, ByVal udp As Boolean, ByVal synchronous As Boolean, ByVal connectionid As Long, ByVal disconnected As DisconnectedMethodInvoker)
        Me.socket = socket
        Me.udp = udp
        Me.synchronous = synchronous
        Me.connectionid = connectionid
        Me.disconnected = disconnected
        ' Whatever the viewer sends is read and dropped; the read ends when the viewer goes.
        If Not udp Then beginreceive()
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return isconnected
        End Get
    End Property

    ''' <summary>
    ''' An asynchronous sender takes samples while fewer than level wait; key frames, audio and
    ''' end markers may use reserve places more.
    ''' </summary>
    Public Sub SetBufferLevel(ByVal level As Integer, ByVal reserve As Integer)
        SyncLock queue
            Me.level = level
            Me.reserve = reserve
        End SyncLock
    End Sub

    Public Function SendSample(ByVal sample As cSample) As Integer
        If Not isconnected Then Return -1
        Dim data As Byte() = getbytes(sample)
        If udp Then Return senddatagrams(data)
        If synchronous Then
            Try
                SyncLock socket
                    socket.Send(data)
                End SyncLock
                Return 0
            Catch ex As Exception
                fail()
                Return -1
            End Try
        End If
        Dim important As Boolean = sample.specialvideokeyframe OrElse sample.mediatype = 1 OrElse data.Length = cSample.HEADERSIZE
        SyncLock queue
            If queue.Count >= level + If(important, reserve, 0) Then Return 1
            queue.Enqueue(data)
            If Not sending Then
                sending = True
                ThreadPool.QueueUserWorkItem(AddressOf drain)
            End If
        End SyncLock
        Return 0
    End Function

    Public Sub Close()
        isconnected = False
        SyncLock queue
            queue.Clear()
        End SyncLock
        Try
            socket.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>A copy of the bytes to send, so the caller may reuse the sample.</summary>
    Private Shared Function getbytes(ByVal sample As cSample) As Byte()
        Dim buffer As Byte() = sample.samplebuffer
        Dim count As Integer = If(sample.specialdatasize > 0, sample.specialdatasize, sample.size)
        If buffer Is Nothing Then count = 0 Else count = Math.Min(count, buffer.Length)
        If count < cSample.HEADERSIZE Then
            Dim marker(cSample.HEADERSIZE - 1) As Byte
            marker(0) = &HCC : marker(1) = &HCC
            System.Buffer.BlockCopy(BitConverter.GetBytes(cSample.HEADERSIZE), 0, marker, 14, 4)
            Return marker
        End If
        Dim data(count - 1) As Byte
        System.Buffer.BlockCopy(buffer, 0, data, 0, count)
        Return data
    End Function

    Private Function senddatagrams(ByVal data As Byte()) As Integer
        Dim number As Integer = Interlocked.Increment(udpnumber)
        Dim count As Integer = (data.Length + FRAGMENTSIZE - 1) \ FRAGMENTSIZE
        Try
            For index As Integer = 0 To count - 1
                Dim size As Integer = Math.Min(FRAGMENTSIZE, data.Length - index * FRAGMENTSIZE)
                Dim datagram(11 + size) As Byte
                Buffer.BlockCopy(BitConverter.GetBytes(number), 0, datagram, 0, 4)
                Buffer.BlockCopy(BitConverter.GetBytes(CShort(index)), 0, datagram, 4, 2)
                Buffer.BlockCopy(BitConverter.GetBytes(CShort(count)), 0, datagram, 6, 2)
                Buffer.BlockCopy(BitConverter.GetBytes(data.Length), 0, datagram, 8, 4)
                Buffer.BlockCopy(data, index * FRAGMENTSIZE, datagram, 12, size)
                socket.Send(datagram)
            Next
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Sub drain(ByVal state As Object)
        Do
            Dim data As Byte()
            SyncLock queue
                If queue.Count = 0 OrElse Not isconnected Then
                    sending = False
                    Return
                End If
                data = queue.Dequeue()
            End SyncLock
            Try
                socket.Send(data)
            Catch ex As Exception
                fail()
            End Try
        Loop
    End Sub

    Private Sub beginreceive()
        Try
            socket.BeginReceive(receivebuffer, 0, receivebuffer.Length, SocketFlags.None, AddressOf receivecallback, Nothing)
        Catch ex As Exception
            fail()
        End Try
    End Sub

    Private Sub receivecallback(ByVal ar As IAsyncResult)
        Dim n As Integer
        Try
            n = socket.EndReceive(ar)
        Catch ex As Exception
            n = 0
        End Try
        If n > 0 Then beginreceive() Else fail()
    End Sub

    ''' <summary>The link broke: the disconnect callback runs once, unless Close came first.</summary>
    Private Sub fail()
        SyncLock queue
            If Not isconnected Then Return
            isconnected = False
            queue.Clear()
        End SyncLock
        Try
            socket.Close()
        Catch ex As Exception
        End Try
        Try
            If disconnected IsNot Nothing Then disconnected(Me, connectionid)
        Catch ex As Exception
            Trace.WriteLine("cMediaSender: disconnect handler failed: " & ex.Message)
        End Try
    End Sub

End Class
