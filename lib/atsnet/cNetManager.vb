''' <summary>Makes the media senders and closes those still open when it closes.</summary>
Public Class cNetManager

    Private senders As New List(Of cMediaSender)

    Public Function CreateTCPSender(ByVal socket As Socket, ByVal synchronous As Boolean, ByVal connectionid As Long, ByVal disconnected As cMediaSender.DisconnectedMethodInvoker) As cMediaSender
        socket.NoDelay = True
        Return keep(New cMediaSender(socket, False, synchronous, connectionid, disconnected))
    End Function

    ''' <summary>The socket is a UDP socket connected to its destination (a multicast group).</summary>
    Public Function CreateUDPSender(ByVal socket As Socket) As cMediaSender
        Return keep(New cMediaSender(socket, True, False, 0, Nothing))
    End Function

    Public Sub Close()
        Dim open As cMediaSender()
        SyncLock senders
            open = senders.ToArray()
            senders.Clear()
        End SyncLock
        For Each sender As cMediaSender In open
            sender.Close()
        Next
    End Sub

    Private Function keep(ByVal sender As cMediaSender) As cMediaSender
        SyncLock senders
            senders.RemoveAll(Function(s) Not s.Connected)
            senders.Add(sender)
        End SyncLock
        Return sender
    End Function

End Class
