''' <summary>
''' The program's command link, both ends in one class.
''' Server end: sockets accepted by atsnet.cMasterListener come in through AddConnectionEx; each
''' gets a client context. Client end: Connect opens a link to such a server.
''' Wire format (all integers Int32 little-endian):
''' - the client first sends one byte, eConnectionGroup.Client, read by the master listener;
''' - then both sides send frames: length, then that many bytes of body. With SetConnectionParams
'''   mode 1 the body is AES-CBC (aeskey, aesiv), mode 2 DES-CBC (deskey, desiv), PKCS7 padding,
'''   each frame encrypted on its own; mode 0 leaves it plain.
''' - a plain body is one kind byte (0 command, 1 hello, 2 welcome), the field count, and per field
'''   its UTF-8 byte count (-1 for Nothing) and bytes.
''' The client's first frame is hello {connection type, user, password}. A server built with a
''' user name answers only a hello with the same user and password; it replies welcome {its user}
''' and drops the link otherwise. A received command is handed over with two header fields in
''' front: values(0) the user at the other end, values(1) the message number on the link.
''' </summary>
Public Class cCommander

    Public Event Command(ByVal sender As cCommander, ByVal values() As String, ByVal clientcontext As Short, ByVal servercontext As Short)
    Public Event Status1(ByVal sender As cCommander, ByVal result As Integer, ByVal address As String, ByVal servercontext As Short)
    Public Event Status2(ByVal sender As cCommander, ByVal clientcontext As Short, ByVal servercontext As Short)

    Private Const MAXCONTEXTS As Integer = 1024
    Private Const MAXFRAME As Integer = 256 * 1024 * 1024
    Private Const DROPLEVEL As Integer = 256
    Private Const KINDCOMMAND As Byte = 0
    Private Const KINDHELLO As Byte = 1
    Private Const KINDWELCOME As Byte = 2

    Private linktype As ConnectionType
    Private username As String
    Private password As String
    Private servercontext As Short
    Private cryptmode As Integer
    Private cryptkey As Byte()
    Private cryptiv As Byte()

    Private linklock As New Object
    Private links(MAXCONTEXTS - 1) As cLink
    Private dictionaries(MAXCONTEXTS - 1) As Dictionary(Of Long, Integer)
    Private maxcontext As Short = -1
    Private nextcontext As Integer
    Private serverlink As cLink
    Private closed As Boolean

    Private Class cOutgoing
        Public data As Byte()
        Public done As Threading.ManualResetEvent
        Public closeafter As Boolean
    End Class

    ''' <summary>One socket and its reader and writer threads.</summary>
    Private Class cLink
        Public socket As Socket
        Public context As Short
        Public peeruser As String = ""
        Public ready As Boolean
        Public failed As Boolean
        Public received As Long
        Public queue As New Queue(Of cOutgoing)
    End Class

    Public Sub New(ByVal linktype As ConnectionType, ByVal username As String, ByVal password As String, ByVal servercontext As Integer)
        Me.linktype = linktype
        Me.username = If(username, "")
        Me.password = If(password, "")
        Me.servercontext = CShort(servercontext)
    End Sub

    ''' <summary>Mode 0 plain, 1 AES (aeskey, aesiv), 2 DES (deskey, desiv). Set before links open.</summary>
    Public Sub SetConnectionParams(ByVal mode As Integer, ByVal deskey() As Byte, ByVal desiv() As Byte, ByVal aeskey() As Byte, ByVal aesiv() As Byte)
        cryptmode = mode
        Select Case mode
            Case 1
                cryptkey = aeskey : cryptiv = aesiv
            Case 2
                cryptkey = deskey : cryptiv = desiv
            Case Else
                cryptmode = 0
        End Select
    End Sub

#Region "Server end"

    ''' <summary>Takes an accepted socket as a client; the context, or -1 when all are taken.</summary>
    Public Function AddConnectionEx(ByVal socket As Socket) As Integer
        Dim link As New cLink
        link.socket = socket
        SyncLock linklock
            If closed Then Return -1
            Dim context As Integer = -1
            ' Contexts are handed out round robin, so a context that just went stays unused (and its
            ' dictionary readable) as long as possible.
            For i As Integer = 0 To MAXCONTEXTS - 1
                Dim c As Integer = (nextcontext + i) Mod MAXCONTEXTS
                If links(c) Is Nothing OrElse links(c).failed Then context = c : Exit For
            Next
            If context = -1 Then Return -1
            nextcontext = (context + 1) Mod MAXCONTEXTS
            link.context = CShort(context)
            links(context) = link
            dictionaries(context) = New Dictionary(Of Long, Integer)
            If context > maxcontext Then maxcontext = CShort(context)
        End SyncLock
        ' A client has 30 s to say hello.
        socket.ReceiveTimeout = 30000
        startlink(link)
        Return link.context
    End Function

    Public Function ClientConnected(ByVal clientcontext As Short) As Boolean
        Dim link As cLink = getlink(clientcontext)
        Return link IsNot Nothing AndAlso link.ready AndAlso Not link.failed
    End Function

    ''' <summary>The highest context handed out so far, -1 when none.</summary>
    Public Function GetMaxContext() As Short
        Return maxcontext
    End Function

    ''' <summary>
    ''' The dictionary kept for a context, created empty when a client takes it, still there after
    ''' the client went until another takes the context. Nothing for a context never used.
    ''' </summary>
    Public Function GetUserDictionary2(ByVal clientcontext As Short) As Dictionary(Of Long, Integer)
        If clientcontext < 0 OrElse clientcontext >= MAXCONTEXTS Then Return Nothing
        SyncLock linklock
            Return dictionaries(clientcontext)
        End SyncLock
    End Function

#End Region

#Region "Client end"

    ''' <summary>Connects in the background; Status1 then reports 0 or a negative result.</summary>
    Public Sub Connect(ByVal host As String, ByVal port As Integer, ByVal localip As String)
        Dim worker As New Thread(Sub() connectwork(host, port, localip))
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public ReadOnly Property ServerConnected As Boolean
        Get
            Dim link As cLink = serverlink
            Return link IsNot Nothing AndAlso link.ready AndAlso Not link.failed
        End Get
    End Property

    ''' <summary>The local IP address of the link to the server, "" without one.</summary>
    Public ReadOnly Property LocalAddress2 As String
        Get
            Try
                Return CType(serverlink.socket.LocalEndPoint, IPEndPoint).Address.ToString()
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Private Sub connectwork(ByVal host As String, ByVal port As Integer, ByVal localip As String)
        Dim link As New cLink
        Try
            link.socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            If Not String.IsNullOrEmpty(localip) Then link.socket.Bind(New IPEndPoint(IPAddress.Parse(localip), 0))
            link.socket.Connect(host, port)
            link.socket.NoDelay = True
            link.socket.Send(New Byte() {CByte(eConnectionGroup.Client)})
            link.socket.ReceiveTimeout = 30000
            SyncLock linklock
                If closed Then Throw New ObjectDisposedException("cCommander")
                serverlink = link
            End SyncLock
            startwriter(link)
            enqueue(link, encode(KINDHELLO, New String() {CStr(CInt(linktype)), username, password}), False, 0, False)
            Dim welcome() As String = readframe(link, KINDWELCOME)
            If welcome Is Nothing Then Throw New SocketException(CInt(SocketError.ConnectionRefused))
            link.peeruser = If(welcome.Length > 0, welcome(0), "")
            link.socket.ReceiveTimeout = 0
            link.ready = True
        Catch ex As Exception
            faillink(link, False)
            raisestatus1(-1, host)
            Return
        End Try
        raisestatus1(0, CType(link.socket.RemoteEndPoint, IPEndPoint).Address.ToString())
        readloop(link)
    End Sub

    Private Sub raisestatus1(ByVal result As Integer, ByVal address As String)
        Try
            RaiseEvent Status1(Me, result, address, servercontext)
        Catch ex As Exception
            Trace.WriteLine("cCommander: status handler failed: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Both ends"

    ''' <summary>
    ''' Sends values to a client context (server end) or to the server (client end). wait: return
    ''' only after the frame is written. priority below 0: dropped when the link is backed up.
    ''' closeafter: close the link once the frame is written.
    ''' </summary>
    Public Sub SendCommand(ByVal values() As String, ByVal context As Short, ByVal wait As Boolean, ByVal priority As Integer, ByVal closeafter As Boolean)
        Dim link As cLink = If(serverlink, getlink(context))
        If link Is Nothing OrElse Not link.ready OrElse link.failed Then Return
        enqueue(link, encode(KINDCOMMAND, values), wait, priority, closeafter)
    End Sub

    Public Sub SendCommandToAll(ByVal values() As String)
        Dim data As Byte() = encode(KINDCOMMAND, values)
        Dim targets As New List(Of cLink)
        SyncLock linklock
            If serverlink IsNot Nothing Then targets.Add(serverlink)
            For i As Integer = 0 To maxcontext
                If links(i) IsNot Nothing Then targets.Add(links(i))
            Next
        End SyncLock
        For Each link As cLink In targets
            If link.ready AndAlso Not link.failed Then enqueue(link, data, False, 0, False)
        Next
    End Sub

    ''' <summary>Closes every link; no Status2 is raised for them.</summary>
    Public Sub Close()
        Dim targets As New List(Of cLink)
        SyncLock linklock
            closed = True
            If serverlink IsNot Nothing Then targets.Add(serverlink)
            For i As Integer = 0 To maxcontext
                If links(i) IsNot Nothing Then targets.Add(links(i))
            Next
        End SyncLock
        For Each link As cLink In targets
            faillink(link, False)
        Next
    End Sub

#End Region

#Region "Links"

    Private Function getlink(ByVal context As Short) As cLink
        If context < 0 OrElse context >= MAXCONTEXTS Then Return Nothing
        SyncLock linklock
            Return links(context)
        End SyncLock
    End Function

    Private Sub startlink(ByVal link As cLink)
        startwriter(link)
        Dim reader As New Thread(Sub() serverwork(link))
        reader.IsBackground = True
        reader.Start()
    End Sub

    Private Sub serverwork(ByVal link As cLink)
        Dim hello() As String = readframe(link, KINDHELLO)
        If hello Is Nothing OrElse hello.Length < 3 OrElse
            (username <> "" AndAlso (hello(1) <> username OrElse hello(2) <> password)) Then
            faillink(link, False)
            Return
        End If
        link.peeruser = If(hello(1), "")
        link.socket.ReceiveTimeout = 0
        link.ready = True
        enqueue(link, encode(KINDWELCOME, New String() {username}), False, 0, False)
        readloop(link)
    End Sub

    Private Sub readloop(ByVal link As cLink)
        Do
            Dim values() As String = readframe(link, KINDCOMMAND)
            If values Is Nothing Then Exit Do
            link.received += 1
            Dim full(values.Length + 1) As String
            full(0) = link.peeruser
            full(1) = link.received.ToString(Globalization.CultureInfo.InvariantCulture)
            Array.Copy(values, 0, full, 2, values.Length)
            Try
                RaiseEvent Command(Me, full, link.context, servercontext)
            Catch ex As Exception
                ' A handler's fault ends that command, not the link.
                Trace.WriteLine("cCommander: command handler failed: " & ex.Message)
            End Try
        Loop
        faillink(link, True)
    End Sub

    ''' <summary>Marks the link gone and closes it; Status2 once, for a link that was ready.</summary>
    Private Sub faillink(ByVal link As cLink, ByVal report As Boolean)
        Dim wasready As Boolean
        SyncLock link
            If link.failed Then Return
            link.failed = True
            wasready = link.ready
            Monitor.PulseAll(link)
        End SyncLock
        Try
            link.socket.Close()
        Catch ex As Exception
        End Try
        If report AndAlso wasready AndAlso Not closed Then
            Try
                RaiseEvent Status2(Me, If(link Is serverlink, CShort(0), link.context), servercontext)
            Catch ex As Exception
                Trace.WriteLine("cCommander: status handler failed: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub startwriter(ByVal link As cLink)
        Dim writer As New Thread(Sub() writeloop(link))
        writer.IsBackground = True
        writer.Start()
    End Sub

    Private Sub enqueue(ByVal link As cLink, ByVal data As Byte(), ByVal wait As Boolean, ByVal priority As Integer, ByVal closeafter As Boolean)
        Dim item As New cOutgoing
        item.data = data
        item.closeafter = closeafter
        If wait Then item.done = New Threading.ManualResetEvent(False)
        SyncLock link
            If link.failed Then Return
            If priority < 0 AndAlso link.queue.Count >= DROPLEVEL Then Return
            link.queue.Enqueue(item)
            Monitor.PulseAll(link)
        End SyncLock
        If wait Then
            item.done.WaitOne(30000)
        End If
    End Sub

    Private Sub writeloop(ByVal link As cLink)
        Do
            Dim item As cOutgoing
            SyncLock link
                While link.queue.Count = 0 AndAlso Not link.failed
                    Monitor.Wait(link)
                End While
                If link.failed Then Exit Do
                item = link.queue.Dequeue()
            End SyncLock
            Try
                link.socket.Send(item.data)
            Catch ex As Exception
                faillink(link, True)
            End Try
            If item.done IsNot Nothing Then item.done.Set()
            If item.closeafter Then faillink(link, True)
        Loop
        ' Release anyone still waiting on frames that will not go out.
        SyncLock link
            For Each item As cOutgoing In link.queue
                If item.done IsNot Nothing Then item.done.Set()
            Next
            link.queue.Clear()
        End SyncLock
    End Sub

#End Region

#Region "Frames"

    Private Function encode(ByVal kind As Byte, ByVal values() As String) As Byte()
        Dim body As Byte()
        Using stream As New IO.MemoryStream, writer As New IO.BinaryWriter(stream)
            If values Is Nothing Then values = New String() {}
            writer.Write(kind)
            writer.Write(values.Length)
            For Each value As String In values
                If value Is Nothing Then
                    writer.Write(-1)
                Else
                    Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(value)
                    writer.Write(bytes.Length)
                    writer.Write(bytes)
                End If
            Next
            writer.Flush()
            body = crypt(stream.ToArray(), True)
        End Using
        Dim frame(body.Length + 3) As Byte
        Buffer.BlockCopy(BitConverter.GetBytes(body.Length), 0, frame, 0, 4)
        If Not BitConverter.IsLittleEndian Then Array.Reverse(frame, 0, 4)
        Buffer.BlockCopy(body, 0, frame, 4, body.Length)
        Return frame
    End Function

    ''' <summary>The fields of the next frame, Nothing when the link ends or the frame is not of kind.</summary>
    Private Function readframe(ByVal link As cLink, ByVal kind As Byte) As String()
        Try
            Dim lengthbytes(3) As Byte
            If Not readexact(link.socket, lengthbytes) Then Return Nothing
            Dim length As Integer = lengthbytes(0) Or (CInt(lengthbytes(1)) << 8) Or (CInt(lengthbytes(2)) << 16) Or (CInt(lengthbytes(3)) << 24)
            If length < 5 OrElse length > MAXFRAME Then Return Nothing
            Dim body(length - 1) As Byte
            If Not readexact(link.socket, body) Then Return Nothing
            body = crypt(body, False)
            Using reader As New IO.BinaryReader(New IO.MemoryStream(body))
                If reader.ReadByte() <> kind Then Return Nothing
                Dim count As Integer = reader.ReadInt32()
                If count < 0 OrElse count > body.Length Then Return Nothing
                Dim values(count - 1) As String
                For i As Integer = 0 To count - 1
                    Dim size As Integer = reader.ReadInt32()
                    If size >= 0 Then
                        Dim bytes As Byte() = reader.ReadBytes(size)
                        If bytes.Length <> size Then Return Nothing
                        values(i) = Text.Encoding.UTF8.GetString(bytes)
                    End If
                Next
                Return values
            End Using
        Catch ex As Exception
            ' Socket errors, bad padding (wrong keys) and short frames all end the link.
            Return Nothing
        End Try
    End Function

    Private Shared Function readexact(ByVal socket As Socket, ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim n As Integer = socket.Receive(buffer, offset, buffer.Length - offset, SocketFlags.None)
            If n <= 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    Private Function crypt(ByVal data As Byte(), ByVal encrypt As Boolean) As Byte()
        If cryptmode = 0 Then Return data
        Using algorithm As Security.Cryptography.SymmetricAlgorithm = If(cryptmode = 1, CType(Security.Cryptography.Aes.Create(), Security.Cryptography.SymmetricAlgorithm), Security.Cryptography.DES.Create())
            algorithm.Mode = Security.Cryptography.CipherMode.CBC
            algorithm.Padding = Security.Cryptography.PaddingMode.PKCS7
            Using transform As Security.Cryptography.ICryptoTransform = If(encrypt, algorithm.CreateEncryptor(cryptkey, cryptiv), algorithm.CreateDecryptor(cryptkey, cryptiv))
                Return transform.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Using
    End Function

#End Region

End Class
