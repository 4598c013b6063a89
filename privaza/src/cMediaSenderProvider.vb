' Keeps a fixed table of up to 16000 media senders, one per accepted socket, and finds a sender
' again by its connection id. AddConnectionEx gives each socket a new 64-bit id and places its
' sender in the first free slot, then writes the id to the socket as 8 bytes. An AutoResetEvent
' that starts signalled acts as a lock around the id counter and the table. The net manager from
' Open is used to build senders.
Imports atsnet
Imports atscommon
Imports System.Threading

Public Class cMediaSenderProvider
    'Constants
    Private Const MAXCONNECTIONS As Integer = 16000

    Private mediasenders(MAXCONNECTIONS - 1) As cMediaSender
    ''' <summary>
    ''' Highest slot index handed out so far; scans for close and lookup stop here.
    ''' </summary>
    Private maxsendercontext As Integer = -1
    Private netmanager As cNetManager
    Private remoteconnectionid As Int64
    Private mediasenderhandle As New AutoResetEvent(True)

    Public Sub Open(ByVal netmanager As cNetManager)
        Me.netmanager = netmanager
    End Sub

    Public Function AddConnectionEx(ByVal socket As Net.Sockets.Socket, ByVal synchronous As Boolean) As Integer
        Dim newremoteconnectionid As Int64

        Dim bytes(7) As Byte
        mediasenderhandle.WaitOne()
        If Me.remoteconnectionid = 0 Then
            ' The first id is hundredths of a second since 2000-01-01 UTC, so 10 seconds after
            ' that date gives 1000. Later ids add one each.
            Dim time As Int64 = (Date.UtcNow - New Date(2000, 1, 1)).TotalSeconds() * 100
            ' Kept at 1 or more so that 0 still means the counter is unset.
            If time < 1 Then
                Me.remoteconnectionid = 1
            Else
                Me.remoteconnectionid = time
            End If
        Else
            Me.remoteconnectionid += 1
        End If
        newremoteconnectionid = Me.remoteconnectionid
        Dim sendercontext As Integer = getmediasendercontext()
        If sendercontext = -1 Then
            ' The event must be set again before returning, or every later caller would block on
            ' WaitOne.
            mediasenderhandle.Set()
            Return -1
        End If
        If synchronous Then
            Me.mediasenders(sendercontext) = Me.netmanager.CreateTCPSender(socket, True, newremoteconnectionid, Nothing)
        Else
            Me.mediasenders(sendercontext) = Me.netmanager.CreateTCPSender(socket, False, newremoteconnectionid, Nothing)
            Me.mediasenders(sendercontext).SetBufferLevel(1, 7) 'Testline
        End If
        ' The lock is released before the network write so that sending does not hold other
        ' callers.
        mediasenderhandle.Set()

        ' The id goes out in the machine's byte order.
        bytes = BitConverter.GetBytes(newremoteconnectionid)
        Dim state As New cSendState
        state.socket = socket
        state.bytes = bytes
        state.sent = 0
        Try
            ' Failure to start the send is ignored. The sender stays in the table and 0 is still
            ' returned.
            socket.BeginSend(bytes, 0, 8, Net.Sockets.SocketFlags.None, AddressOf Me.sendcallback, state)
        Catch ex As Exception
        End Try

        Return 0
    End Function

    Public Sub Close()
        Dim counter As Integer = 0
        Dim n As Integer
        For n = counter To Me.maxsendercontext
            Me.mediasenders(n).Close()
        Next
    End Sub

    Public Function ResolveConnection(ByVal connectionid As Int64, ByRef sendercontext As Integer) As cMediaSender
        Me.mediasenderhandle.WaitOne()
        ' The lookup runs under the same lock, so the table cannot change during the scan.
        sendercontext = checkmediasendercontext(connectionid)
        Dim mediasender As cMediaSender
        If sendercontext > -1 Then
            mediasender = Me.mediasenders(sendercontext)
        Else
            mediasender = Nothing
        End If
        mediasenderhandle.Set()
        Return mediasender
    End Function

    Private Sub sendcallback(ByVal ar As IAsyncResult)
        Dim state As cSendState
        state = ar.AsyncState()
        Try
            state.sent += state.socket.EndSend(ar)
        Catch ex As Exception
            Exit Sub
        End Try
        ' A partial send is continued from the bytes already written. With 3 bytes sent, the next
        ' send writes 5 bytes from offset 3.
        If state.sent < 8 Then
            Try
                state.socket.BeginSend(state.bytes, state.sent, 8 - state.sent, Net.Sockets.SocketFlags.None, AddressOf Me.sendcallback, state)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Function getmediasendercontext() As Integer
        Dim counter As Integer = 0
        Dim n As Integer
        For n = counter To UBound(Me.mediasenders)
            ' First fit: an empty slot or one whose sender is no longer connected is reused. The
            ' old reference is overwritten.
            If Me.mediasenders(n) Is Nothing Then
                If n > Me.maxsendercontext Then Me.maxsendercontext = n
                Return n
            ElseIf Me.mediasenders(n).Connected = False Then
                If n > Me.maxsendercontext Then Me.maxsendercontext = n
                Return n
            End If
        Next
        Return -1
    End Function

    Private Function checkmediasendercontext(ByVal connectionid As Int64) As Integer
        Dim counter As Integer = 0
        Dim n As Integer
        For n = counter To Me.maxsendercontext
            If Not Me.mediasenders(n) Is Nothing Then
                If Me.mediasenders(n).connectionid = connectionid Then
                    Return n
                End If
            End If
        Next
        ' -1 means no sender up to the high-water mark has this id.
        Return -1
    End Function

End Class
