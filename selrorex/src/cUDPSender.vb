' Starts asynchronous sends on a socket supplied by the caller. Failures at start or at completion
' are swallowed, and the byte count that was sent is not reported to anyone.
Imports System.Net.Sockets

Public Class cUDPSender
	Private udpsocket As Socket
	Public Sub New(ByVal socket As Socket)
		udpsocket = socket
	End Sub
	Public Sub SendPacket(ByVal data() As Byte, ByVal datasize As Integer)
		Try
			' The socket reads from data until the send completes, so the caller must not change
			' the array before then.
			udpsocket.BeginSend(data, 0, datasize, SocketFlags.None, AddressOf sendcallback, udpsocket)
		Catch ex As Exception
		End Try
	End Sub
	Private Sub sendcallback(ByVal ar As IAsyncResult)
		Dim tempsocket As Socket = CType(ar.AsyncState, Socket)
		Dim tempsentlength As Integer
		Try
			tempsentlength = tempsocket.EndSend(ar)
		Catch ex As Exception
		End Try
	End Sub
End Class
