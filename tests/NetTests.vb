Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit
Imports atscommon
Imports atscomm
Imports atsnet

Public Class NetTests

    ''' <summary>
    ''' Binding to port 0 lets the OS choose an unused port. Its number is read and the listener is
    ''' stopped, so the caller can bind that port itself.
    ''' </summary>
    Private Shared Function freeport() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Receive may return fewer bytes than asked, so it loops until count bytes arrive. If the peer
    ''' closes (Receive returns 0), it stops early and the unfilled tail stays zero.
    ''' </summary>
    Private Shared Function readexact(ByVal socket As Socket, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim offset As Integer = 0
        While offset < count
            Dim n As Integer = socket.Receive(data, offset, count - offset, SocketFlags.None)
            If n = 0 Then Exit While
            offset += n
        End While
        Return data
    End Function

    ''' <summary>A server commander behind a master listener, with the link encrypted.</summary>
    Private Shared Function startserver(ByRef listener As cMasterListener, ByRef port As Integer) As cCommander
        ' The server's key is bytes 1 to 16 with sixteen zero bytes beside it. A client must use
        ' the same key and password, or it is refused.
        Dim server As New cCommander(ConnectionType.Client, "viewer", "secret", 0)
        server.SetConnectionParams(1, Nothing, Nothing, Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray(), New Byte(15) {})
        port = freeport()
        ' Any socket that is not in the Client group, or that AddConnectionEx rejects with a
        ' negative result, is closed at once.
        listener = New cMasterListener("127.0.0.1", port, Sub(socket, group)
                                                                      If group <> eConnectionGroup.Client OrElse server.AddConnectionEx(socket) < 0 Then socket.Close()
                                                                  End Sub)
        Return server
    End Function

    ''' <summary>
    ''' keystart shifts the 16-byte key. For example, 2 gives bytes 2 to 17, which no longer matches
    ''' the server. result receives the code from Status1: 0 on success and negative on refusal in
    ''' the tests below.
    ''' </summary>
    Private Shared Function connect(ByVal port As Integer, ByVal password As String, ByRef result As Integer, Optional ByVal keystart As Integer = 1) As cCommander
        Dim client As New cCommander(ConnectionType.Client, "viewer", password, 0)
        client.SetConnectionParams(1, Nothing, Nothing, Enumerable.Range(keystart, 16).Select(Function(i) CByte(i)).ToArray(), New Byte(15) {})
        Dim status As New ManualResetEvent(False)
        Dim r As Integer = 1
        AddHandler client.Status1, Sub(sender, res, address, servercontext)
                                       r = res
                                       status.Set()
                                   End Sub
        ' Connect returns before the handshake ends. The outcome arrives through Status1, which is
        ' awaited for up to ten seconds, so a hung handshake fails the assert.
        client.Connect("127.0.0.1", port, "127.0.0.1")
        Assert.True(status.WaitOne(10000))
        result = r
        Return client
    End Function

    <Fact>
    Public Sub CommanderExchangesEncryptedCommandsAndRefusesWrongCredentials()
        Dim listener As cMasterListener = Nothing, port As Integer
        Dim server As cCommander = startserver(listener, port)
        Dim serverseen As String() = Nothing, clientseen As String() = Nothing
        Dim context As Short = -1
        ' One AutoResetEvent serves both handlers. Each WaitOne consumes one Set, so the second
        ' wait needs the client's handler to fire.
        Dim got As New AutoResetEvent(False)
        AddHandler server.Command, Sub(sender, values, clientcontext, servercontext)
                                       serverseen = values
                                       context = clientcontext
                                       got.Set()
                                   End Sub
        Dim result As Integer
        Dim client As cCommander = connect(port, "secret", result)
        AddHandler client.Command, Sub(sender, values, clientcontext, servercontext)
                                       clientseen = values
                                       got.Set()
                                   End Sub
        Assert.Equal(0, result)
        Assert.True(client.ServerConnected)
        Assert.Equal("127.0.0.1", client.LocalAddress2)

        ' The values cover a nested AJoin, non-ASCII text, an empty string and Nothing. The server
        ' must see all six unchanged after its first two values, the first being the user name.
        Dim sent As String() = {"device", "update", AJoin(1, AJoin(0, "a", "b"), "c"), "Grüße, 東京 ✓", "", Nothing}
        client.SendCommand(sent, 0, False, 0, False)
        Assert.True(got.WaitOne(10000))
        Assert.Equal("viewer", serverseen(0))
        Assert.Equal(sent, serverseen.Skip(2).ToArray())
        Assert.True(server.ClientConnected(context))

        ' context is the client context captured in the server's Command handler, so the reply is
        ' addressed to that one client.
        server.SendCommand(New String() {"reply", "ø" & vbCrLf}, context, True, 0, False)
        Assert.True(got.WaitOne(10000))
        Assert.Equal(New String() {"reply", "ø" & vbCrLf}, clientseen.Skip(2).ToArray())

        ' A wrong password, or the right one under another key, is refused.
        connect(port, "wrong", result)
        Assert.True(result < 0)
        connect(port, "secret", result, 2)
        Assert.True(result < 0)
        client.Close()
        server.Close()
        listener.Close()
    End Sub

    <Fact>
    Public Sub CommanderRaisesStatus2WhenAClientGoes()
        Dim listener As cMasterListener = Nothing, port As Integer
        Dim server As cCommander = startserver(listener, port)
        Dim gone As Short = -1
        Dim status As New ManualResetEvent(False)
        AddHandler server.Status2, Sub(sender, clientcontext, servercontext)
                                       gone = clientcontext
                                       status.Set()
                                   End Sub
        Dim result As Integer
        Dim client As cCommander = connect(port, "secret", result)
        Assert.Equal(0, result)
        ' Closing the client makes the server raise Status2 with its context. After that, the
        ' context is no longer connected, yet its user dictionary can still be fetched and
        ' GetMaxContext still covers it.
        client.Close()
        Assert.True(status.WaitOne(10000))
        Assert.False(server.ClientConnected(gone))
        Assert.NotNull(server.GetUserDictionary2(gone))
        Assert.True(server.GetMaxContext() >= gone)
        server.Close()
        listener.Close()
    End Sub

    <Fact>
    Public Sub MediaSenderDeliversWholeSampleAndReportsDisconnect()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim viewer As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        viewer.Connect(CType(listener.LocalEndpoint, IPEndPoint))
        Dim accepted As Socket = listener.AcceptSocket()
        listener.Stop()
        Dim disconnected As New ManualResetEvent(False)
        Dim goneid As Long
        Dim manager As New cNetManager
        Dim sender As cMediaSender = manager.CreateTCPSender(accepted, False, 42, Sub(s, id)
                                                                                     goneid = id
                                                                                     disconnected.Set()
                                                                                 End Sub)

        ' A 28-byte header is followed by 200000 payload bytes. Bytes 0 and 1 hold 0xCC and offset
        ' 2 holds the short 1. The device id 5 at offset 4 and the total size at offset 14 must
        ' parse back as deviceid and specialdatasize.
        Dim size As Integer = 28 + 200000
        Dim sample As New cSample
        sample.samplebuffer = New Byte(size - 1) {}
        sample.samplebuffer(0) = &HCC : sample.samplebuffer(1) = &HCC
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(1)), 0, sample.samplebuffer, 2, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(5)), 0, sample.samplebuffer, 4, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(size), 0, sample.samplebuffer, 14, 4)
        ' The payload pattern is i mod 251, and 251 is prime, so it never lines up with
        ' power-of-two chunk sizes. A dropped, repeated or reordered chunk therefore fails the
        ' payload comparison.
        For i As Integer = 28 To size - 1
            sample.samplebuffer(i) = CByte(i Mod 251)
        Next
        sample.size = size
        sample.specialdatasize = size
        Assert.Equal(0, sender.SendSample(sample))

        Dim header As Byte() = readexact(viewer, 28)
        Dim parsed As cSample = cSample.FromHeader(header, True, 0)
        Assert.Equal(CShort(5), parsed.deviceid)
        Assert.Equal(size, parsed.specialdatasize)
        Assert.Equal(sample.samplebuffer.Skip(28).ToArray(), readexact(viewer, size - 28))

        ' Closing the viewer end makes the sender call its callback with the id 42 given at
        ' creation. From then on SendSample returns -1 instead of 0.
        viewer.Close()
        Assert.True(disconnected.WaitOne(10000))
        Assert.Equal(42L, goneid)
        Assert.False(sender.Connected)
        Assert.Equal(-1, sender.SendSample(sample))
    End Sub

    <Fact>
    Public Sub PortForwarderCarriesBytesBothWays()
        Dim device As New TcpListener(IPAddress.Loopback, 0)
        device.Start()
        Dim forwarder As New cTCPPortForwarder("127.0.0.1")
        Dim port As Integer = freeport()
        ' The forwarder listens on port and relays each connection to the device listener's port.
        ' The accepted socket far is the forwarder's outgoing side.
        forwarder.Forward(port, "127.0.0.1", CType(device.LocalEndpoint, IPEndPoint).Port)

        Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        client.Connect(IPAddress.Loopback, port)
        Dim far As Socket = device.AcceptSocket()
        client.Send(Text.Encoding.ASCII.GetBytes("GET /"))
        Assert.Equal("GET /", Text.Encoding.ASCII.GetString(readexact(far, 5)))
        far.Send(Text.Encoding.ASCII.GetBytes("200 OK"))
        Assert.Equal("200 OK", Text.Encoding.ASCII.GetString(readexact(client, 6)))

        ' Closing the device side must close the client side too, so Receive returns 0. The
        ' ten-second ReceiveTimeout turns a hang into an exception instead of a block.
        far.Close()
        client.ReceiveTimeout = 10000
        Assert.Equal(0, client.Receive(New Byte(0) {}))
        forwarder.Close()
        device.Stop()
    End Sub

End Class
