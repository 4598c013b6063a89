''' <summary>
''' Listens on the service's port. Whoever connects announces what the connection is for in its
''' first byte, an eConnectionGroup value; the socket then goes with that group to the handler,
''' which keeps it or closes it.
''' </summary>
Public Class cMasterListener

    Public Delegate Sub ConnectionHandler(ByVal socket As Socket, ByVal group As Integer)

    Private listener As TcpListener
    Private handler As ConnectionHandler
    Private closed As Boolean

    ''' <summary>localaddress "" listens on every interface.</summary>
    Public Sub New(ByVal localaddress As String, ByVal port As Integer, ByVal handler As ConnectionHandler)
        Me.handler = handler
        listener = New TcpListener(If(String.IsNullOrEmpty(localaddress), IPAddress.Any, IPAddress.Parse(localaddress)), port)
        listener.Start()
        listener.BeginAcceptSocket(AddressOf acceptcallback, Nothing)
    End Sub

    Public Sub Close()
        closed = True
        listener.Stop()
    End Sub

    Private Sub acceptcallback(ByVal ar As IAsyncResult)
        Dim socket As Socket
        Try
            socket = listener.EndAcceptSocket(ar)
        Catch ex As Exception
            If Not closed Then listener.BeginAcceptSocket(AddressOf acceptcallback, Nothing)
            Return
        End Try
        Try
            listener.BeginAcceptSocket(AddressOf acceptcallback, Nothing)
        Catch ex As Exception
        End Try
        ThreadPool.QueueUserWorkItem(AddressOf announce, socket)
    End Sub

    Private Sub announce(ByVal state As Object)
        Dim socket As Socket = CType(state, Socket)
        Dim group(0) As Byte
        Try
            ' A connection that names no group within 10 s is dropped.
            socket.ReceiveTimeout = 10000
            If socket.Receive(group, 0, 1, SocketFlags.None) <> 1 Then Throw New SocketException(CInt(SocketError.ConnectionReset))
            socket.ReceiveTimeout = 0
            handler(socket, group(0))
        Catch ex As Exception
            socket.Close()
        End Try
    End Sub

End Class
