''' <summary>
''' Forwards each connection made to a local port to a device's address and port, bytes both
''' ways, until Close. Forward may be called again after Close.
''' </summary>
Public Class cTCPPortForwarder

    Private localaddress As String
    Private listener As TcpListener
    Private sockets As New List(Of Socket)

    ''' <summary>localaddress "" listens on every interface.</summary>
    Public Sub New(Optional ByVal localaddress As String = "")
        Me.localaddress = localaddress
    End Sub

    Public Sub Forward(ByVal localport As Integer, ByVal host As String, ByVal port As Integer)
        Close()
        Dim newlistener As New TcpListener(If(String.IsNullOrEmpty(localaddress), IPAddress.Any, IPAddress.Parse(localaddress)), localport)
        newlistener.Start()
        listener = newlistener
        Dim worker As New Thread(Sub() acceptloop(newlistener, host, port))
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub Close()
        If listener IsNot Nothing Then listener.Stop()
        listener = Nothing
        SyncLock sockets
            For Each socket As Socket In sockets
                socket.Close()
            Next
            sockets.Clear()
        End SyncLock
    End Sub

    Private Sub acceptloop(ByVal listener As TcpListener, ByVal host As String, ByVal port As Integer)
        Do
            Dim inner As Socket
            Try
                inner = listener.AcceptSocket()
            Catch ex As Exception
                Return
            End Try
            Dim outer As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Try
                outer.Connect(host, port)
            Catch ex As Exception
                inner.Close()
                outer.Close()
                Continue Do
            End Try
            SyncLock sockets
                sockets.Add(inner)
                sockets.Add(outer)
            End SyncLock
            startpump(inner, outer)
            startpump(outer, inner)
        Loop
    End Sub

    Private Sub startpump(ByVal source As Socket, ByVal target As Socket)
        Dim worker As New Thread(Sub() pump(source, target))
        worker.IsBackground = True
        worker.Start()
    End Sub

    ''' <summary>Copies until source ends, then ends target's sending side; the later of the two closes both.</summary>
    Private Sub pump(ByVal source As Socket, ByVal target As Socket)
        Dim buffer(16383) As Byte
        Try
            Do
                Dim n As Integer = source.Receive(buffer)
                If n <= 0 Then Exit Do
                target.Send(buffer, n, SocketFlags.None)
            Loop
            target.Shutdown(SocketShutdown.Send)
        Catch ex As Exception
            source.Close()
            target.Close()
        End Try
        SyncLock sockets
            ' The first pump to finish finds target still listed and only drops source; the
            ' second finds its target gone and closes both.
            If Not sockets.Contains(target) Then
                source.Close()
                target.Close()
            End If
            sockets.Remove(source)
        End SyncLock
    End Sub

End Class
