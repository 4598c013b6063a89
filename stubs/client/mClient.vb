''' <summary>
''' Stand-in for a client of the service (no part of the program): a console program that logs on
''' to the service's SERVERPORT as a command client, sends the commands typed on its input, prints
''' every reply and broadcast, and saves the media it receives as files.
''' mono client.exe [--port 8502] [--out media] [--user client] [--password ""]
''' The command link is AES-encrypted with zero keys, as the service's client commander sets it.
''' Input (syntax in mLines), besides the service's commands:
''' !matrix, !sender: opens a live (Matrix) or recorded (MediaSender) media connection and prints
''' "# media | matrix | id"; a field "$matrix" or "$sender" in a later command is replaced by that
''' connection id. Each sample received is saved as out/deviceid_n.jpg (JPEG), .h264 (H.264) or
''' .bin, and printed as "# sample | connection id | device id | media type | subtype | time |
''' file"; an end-of-stream marker prints "# media | id | end".
''' !upload: opens a MediaUpload connection ("$upload", as above); !send | file | subtype then
''' sends the file's bytes on it as audio samples of 800 bytes (audio subtype, default 2: G.711
''' mu-law) at 8000 bytes a second.
''' !multicast | group | port: joins the multicast group on 127.0.0.1 and saves its samples as a
''' media connection does, printed with connection id "group:port".
''' !wait | ms: pauses the input.
''' After the input ends, the client stays until nothing has come in for 2 s.
''' </summary>
Module mClient

    Private Const QUIET As Integer = 2000
    Private Const MAXSAMPLE As Integer = 64 * 1024 * 1024

    Private WithEvents commander As cCommander
    Private connected As New ManualResetEvent(False)
    Private connectresult As Integer = -1
    Private lastactivity As Date = Date.Now
    Private port As Integer
    Private outdir As String
    Private mediaids As New Dictionary(Of String, String)
    Private samplecounts As New Dictionary(Of Short, Integer)
    Private uploadsocket As Socket

    Function Main(ByVal args() As String) As Integer
        port = CInt(GetOption(args, "--port", "8502"))
        outdir = GetOption(args, "--out", "media")
        IO.Directory.CreateDirectory(outdir)
        commander = New cCommander(ConnectionType.Client, GetOption(args, "--user", "client"), GetOption(args, "--password", ""), 0)
        commander.SetConnectionParams(1, New Byte(7) {}, New Byte(7) {}, New Byte(15) {}, New Byte(15) {})
        commander.Connect("127.0.0.1", port, "")
        connected.WaitOne(40000)
        If connectresult <> 0 Then
            Note("connection failed", port)
            Return 1
        End If
        Note("connected", port)

        Dim input As IO.TextReader = OpenInput()
        Do
            Dim line As String = input.ReadLine()
            If line Is Nothing Then Exit Do
            If line.Trim() = "" Then Continue Do
            Dim fields() As String = SplitLine(line)
            Select Case fields(0)
                Case "!matrix" : openmedia(eConnectionGroup.Matrix, "matrix")
                Case "!sender" : openmedia(eConnectionGroup.MediaSender, "sender")
                Case "!upload" : openmedia(eConnectionGroup.MediaUpload, "upload")
                Case "!send" : sendaudio(fields(1), If(fields.Length > 2, cConvert.ToShort(fields(2)), 2S))
                Case "!multicast" : joinmulticast(fields(1), cConvert.ToInteger(fields(2)))
                Case "!wait" : Thread.Sleep(If(fields.Length > 1, cConvert.ToInteger(fields(1)), 1000))
                Case Else
                    SyncLock mediaids
                        For i As Integer = 0 To fields.Length - 1
                            If mediaids.ContainsKey(fields(i)) Then fields(i) = mediaids(fields(i))
                        Next
                    End SyncLock
                    commander.SendCommand(fields, 0, False, 0, False)
            End Select
        Loop
        Do While (Date.Now - lastactivity).TotalMilliseconds < QUIET
            Thread.Sleep(100)
        Loop
        commander.Close()
        Return 0
    End Function

    Private Sub commander_Status1(ByVal sender As cCommander, ByVal result As Integer, ByVal address As String, ByVal servercontext As Short) Handles commander.Status1
        connectresult = result
        connected.Set()
    End Sub

    Private Sub commander_Status2(ByVal sender As cCommander, ByVal clientcontext As Short, ByVal servercontext As Short) Handles commander.Status2
        Note("disconnected")
        Environment.Exit(2)
    End Sub

    Private Sub commander_Command(ByVal sender As cCommander, ByVal values() As String, ByVal clientcontext As Short, ByVal servercontext As Short) Handles commander.Command
        lastactivity = Date.Now
        ' values(0) and values(1) are the link's own: the user at the other end and the message number.
        Print(JoinLine(values, 2))
    End Sub

#Region " Media "

    ''' <summary>
    ''' A media connection: the group byte, then the service sends the connection id (8 bytes,
    ''' Int64 little-endian) and from then on samples as they are (28-byte header and payload).
    ''' </summary>
    Private Sub openmedia(ByVal group As eConnectionGroup, ByVal name As String)
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            socket.Connect("127.0.0.1", port)
            socket.Send(New Byte() {CByte(group)})
            socket.ReceiveTimeout = 10000
            Dim idbytes(7) As Byte
            If Not readexact(socket, idbytes) Then Throw New IO.EndOfStreamException("no connection id")
            socket.ReceiveTimeout = 0
            Dim id As String = cConvert.ToString(BitConverter.ToInt64(idbytes, 0))
            SyncLock mediaids
                mediaids("$" & name) = id
            End SyncLock
            Note("media", name, id)
            If group = eConnectionGroup.MediaUpload Then
                uploadsocket = socket
                Return
            End If
            Dim reader As New Thread(Sub() receivemedia(socket, id))
            reader.IsBackground = True
            reader.Start()
        Catch ex As Exception
            Note("media", name, "failed", ex.Message)
            socket.Close()
        End Try
    End Sub

    Private Sub receivemedia(ByVal socket As Socket, ByVal id As String)
        Dim header(cSample.HEADERSIZE - 1) As Byte
        Do While readexact(socket, header)
            lastactivity = Date.Now
            Dim sample As cSample = cSample.FromHeader(header, False, 0)
            If sample Is Nothing OrElse sample.size > MAXSAMPLE Then
                Note("media", id, "bad sample header")
                Exit Do
            End If
            If sample.size = cSample.HEADERSIZE Then
                Note("media", id, "end")
                Continue Do
            End If
            Dim payload(sample.size - cSample.HEADERSIZE - 1) As Byte
            If Not readexact(socket, payload) Then Exit Do
            Note("sample", id, sample.deviceid, sample.mediatype, sample.mediasubtype, sample.absolutetimestamp, savesample(sample, header(1) = &HCD, payload))
        Loop
        Note("media", id, "closed")
        socket.Close()
    End Sub

    Private Sub sendaudio(ByVal file As String, ByVal subtype As Short)
        Dim data() As Byte = IO.File.ReadAllBytes(file)
        Try
            For offset As Integer = 0 To data.Length - 1 Step 800
                Dim size As Integer = Math.Min(800, data.Length - offset)
                Dim sample(cSample.HEADERSIZE + size - 1) As Byte
                sample(0) = &HCC
                sample(1) = &HCC
                Array.Copy(BitConverter.GetBytes(CShort(256 + subtype)), 0, sample, 2, 2)
                Array.Copy(BitConverter.GetBytes(Date.UtcNow.ToFileTimeUtc), 0, sample, 6, 8)
                Array.Copy(BitConverter.GetBytes(sample.Length), 0, sample, 14, 4)
                Array.Copy(data, offset, sample, cSample.HEADERSIZE, size)
                uploadsocket.Send(sample)
                Thread.Sleep(size \ 8)
            Next
            Note("send", file, data.Length)
        Catch ex As Exception
            Note("send", file, "failed", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Datagrams of a multicast stream: a 12-byte head (Int32 sample number, Int16 fragment
    ''' index, Int16 fragment count, Int32 sample length) before each part of the sample.
    ''' </summary>
    Private Sub joinmulticast(ByVal group As String, ByVal groupport As Integer)
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Dim id As String = group & ":" & cConvert.ToString(groupport)
        socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        socket.Bind(New Net.IPEndPoint(Net.IPAddress.Any, groupport))
        socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(Net.IPAddress.Parse(group), Net.IPAddress.Loopback))
        Note("media", "multicast", id)
        Dim reader As New Thread(
            Sub()
                Dim datagram(65535) As Byte
                Dim sample() As Byte = Nothing
                Dim number, parts As Integer
                Do
                    Dim n As Integer = socket.Receive(datagram)
                    lastactivity = Date.Now
                    If n < 12 Then Continue Do
                    Dim index As Integer = BitConverter.ToInt16(datagram, 4)
                    If index = 0 OrElse BitConverter.ToInt32(datagram, 0) <> number Then
                        number = BitConverter.ToInt32(datagram, 0)
                        sample = New Byte(BitConverter.ToInt32(datagram, 8) - 1) {}
                        parts = 0
                    End If
                    Array.Copy(datagram, 12, sample, Math.Min(index * 1400, sample.Length), Math.Min(n - 12, sample.Length - Math.Min(index * 1400, sample.Length)))
                    parts += 1
                    If parts < BitConverter.ToInt16(datagram, 6) Then Continue Do
                    Dim header As cSample = cSample.FromHeader(sample, False, 0)
                    If header Is Nothing OrElse sample.Length <= cSample.HEADERSIZE Then Continue Do
                    Note("sample", id, header.deviceid, header.mediatype, header.mediasubtype, header.absolutetimestamp, savesample(header, sample(1) = &HCD, sample.Skip(cSample.HEADERSIZE).ToArray()))
                Loop
            End Sub)
        reader.IsBackground = True
        reader.Start()
    End Sub

    ''' <summary>Writes the payload to out/deviceid_n with the extension of its kind; the file's path.</summary>
    Private Function savesample(ByVal sample As cSample, ByVal encrypted As Boolean, ByVal payload As Byte()) As String
        Dim extension As String = ".bin"
        If sample.mediatype = MediaTypeEnum.VIDEO AndAlso Not encrypted Then
            If sample.mediasubtype = VideoSubTypeEnum.JPEG Then extension = ".jpg"
            If sample.mediasubtype >= VideoSubTypeEnum.H264I AndAlso sample.mediasubtype <= VideoSubTypeEnum.H264OTHER Then extension = ".h264"
        End If
        Dim n As Integer
        SyncLock samplecounts
            samplecounts.TryGetValue(sample.deviceid, n)
            n += 1
            samplecounts(sample.deviceid) = n
        End SyncLock
        Dim path As String = IO.Path.Combine(outdir, cConvert.ToString(sample.deviceid) & "_" & cConvert.ToString(n) & extension)
        IO.File.WriteAllBytes(path, payload)
        Return path
    End Function

    Private Function readexact(ByVal socket As Socket, ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        Try
            While offset < buffer.Length
                Dim n As Integer = socket.Receive(buffer, offset, buffer.Length - offset, SocketFlags.None)
                If n <= 0 Then Return False
                offset += n
            End While
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#End Region

End Module
