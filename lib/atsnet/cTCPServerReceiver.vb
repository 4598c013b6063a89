''' <summary>
''' Reads the samples a client pushes on its socket (talk-back audio, a client's own video): each
''' a 28-byte header (cSample) and its payload. SampleData carries the payloads. After
''' Setup(blocksize, headersize) the payload bytes are regrouped into blocks of blocksize bytes,
''' each preceded by headersize zero bytes for the receiver's own packet header.
''' </summary>
Public Class cTCPServerReceiver

    ''' <summary>
    ''' This bounds the announced sample size (header included) to 16 MiB. A larger value ends the
    ''' connection instead of allocating the payload.
    ''' </summary>
    Private Const MAXSAMPLE As Integer = 16 * 1024 * 1024

    Public Event SampleData(ByVal context As Integer, ByVal data() As Byte, ByVal datasize As Integer)

    Private context As Integer
    Private socket As Socket
    Private connectionid As Long
    Private disconnected As cMediaSender.DisconnectedMethodInvoker
    ''' <summary>
    ''' Close sets this, so that readloop ending because of Close does not call the disconnect
    ''' callback.
    ''' </summary>
    Private closed As Boolean
    Private blocksize As Integer
    Private headersize As Integer
    ''' <summary>
    ''' This is the block being filled. Its first headersize bytes stay zero; payload starts at
    ''' headersize + blockfill.
    ''' </summary>
    Private block As Byte()
    Private blockfill As Integer

    Public Sub New(ByVal context As Integer, ByVal socket As Socket, ByVal connectionid As Long, ByVal disconnected As cMediaSender.DisconnectedMethodInvoker)
        Me.context = context
        Me.socket = socket
        Me.connectionid = connectionid
        Me.disconnected = disconnected
        ' Blocking reads run on this thread until the socket ends or fails.
        Dim reader As New Thread(AddressOf readloop)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Public Sub Setup(ByVal blocksize As Integer, ByVal headersize As Integer)
        SyncLock Me
            Me.blocksize = blocksize
            Me.headersize = headersize
            ' A blocksize of 0 or less turns regrouping off, and each payload goes out as it
            ' arrives. Any partly filled block is discarded.
            block = If(blocksize > 0, New Byte(headersize + blocksize - 1) {}, Nothing)
            blockfill = 0
        End SyncLock
    End Sub

    Public Sub Close()
        closed = True
        Try
            socket.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub readloop()
        Dim header(cSample.HEADERSIZE - 1) As Byte
        Try
            Do
                If Not readexact(header, header.Length) Then Exit Do
                Dim sample As cSample = cSample.FromHeader(header, False, 0)
                If sample Is Nothing OrElse sample.specialdatasize > MAXSAMPLE Then Exit Do
                ' The payload length is specialdatasize minus the 28 header bytes: 1028 gives
                ' 1000, and 28 gives an empty payload that is not delivered.
                Dim payload(sample.specialdatasize - cSample.HEADERSIZE - 1) As Byte
                If Not readexact(payload, payload.Length) Then Exit Do
                If payload.Length > 0 Then deliver(payload)
            Loop
        Catch ex As Exception
        End Try
        ' Only an end the loop reached by itself closes the socket and reports the disconnect. The
        ' sender argument is Nothing because there is no cMediaSender.
        If Not closed Then
            Close()
            Try
                If disconnected IsNot Nothing Then disconnected(Nothing, connectionid)
            Catch ex As Exception
                Trace.WriteLine("cTCPServerReceiver: disconnect handler failed: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub deliver(ByVal payload As Byte())
        Dim ready As New List(Of Byte())
        SyncLock Me
            If block Is Nothing Then
                ready.Add(payload)
            Else
                Dim offset As Integer = 0
                While offset < payload.Length
                    ' With blocksize 160, headersize 20, blockfill 100 and a 200-byte payload: n
                    ' is 60, which completes a 180-byte block. Then n is 140, and blockfill stays
                    ' 140 for the next payload.
                    Dim n As Integer = Math.Min(blocksize - blockfill, payload.Length - offset)
                    Buffer.BlockCopy(payload, offset, block, headersize + blockfill, n)
                    blockfill += n
                    offset += n
                    If blockfill = blocksize Then
                        ready.Add(block)
                        ' A fresh array is made because the full one goes to the handlers and must
                        ' not be overwritten.
                        block = New Byte(headersize + blocksize - 1) {}
                        blockfill = 0
                    End If
                End While
            End If
        End SyncLock
        ' Events are raised outside the lock, so handlers do not block Setup. A failing handler is
        ' traced, and the remaining blocks are still delivered.
        For Each data As Byte() In ready
            Try
                RaiseEvent SampleData(context, data, data.Length)
            Catch ex As Exception
                Trace.WriteLine("cTCPServerReceiver: sample handler failed: " & ex.Message)
            End Try
        Next
    End Sub

    Private Function readexact(ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim offset As Integer = 0
        While offset < count
            Dim n As Integer = socket.Receive(buffer, offset, count - offset, SocketFlags.None)
            ' Receive returning 0 means the client closed its side.
            If n <= 0 Then Return False
            offset += n
        End While
        Return True
    End Function

End Class
