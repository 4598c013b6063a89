' Runs a continuous asynchronous receive loop on a socket supplied by the caller, reading into one
' fixed 10 KB buffer. Each completed receive raises Packet with the byte count, then posts the
' next receive on that same buffer.
Imports System.Net.Sockets

Public Class cUDPReceiver
	Public Event Packet(ByVal data() As Byte, ByVal datasize As Integer)
	Private Const PACKETSIZE As Integer = 10 * 1024
	Private udpsocket As Socket
	Private receivebuffer(PACKETSIZE - 1) As Byte
	Public Sub New(ByVal socket As Socket)
		udpsocket = socket
		Try
			udpsocket.BeginReceive(receivebuffer, 0, PACKETSIZE, SocketFlags.None, AddressOf receivecallback, udpsocket)
		Catch ex As Exception
		End Try
	End Sub
	Private Sub receivecallback(ByVal ar As IAsyncResult)
		Dim tempsocket As Socket = CType(ar.AsyncState, Socket)
		Dim tempreadlength As Integer
		Try
			tempreadlength = tempsocket.EndReceive(ar)
		Catch ex As Exception
			' If EndReceive fails, no further receive is posted and the loop stops for good.
			Return
		End Try
		If tempreadlength > 0 Then
			' Handlers get the shared buffer itself, not a copy. The next receive is posted only
			' after they return, so they must use or copy the bytes before returning.
			RaiseEvent Packet(receivebuffer, tempreadlength)
		End If
		Try
			tempsocket.BeginReceive(receivebuffer, 0, PACKETSIZE, SocketFlags.None, AddressOf receivecallback, tempsocket)
		Catch ex As Exception
		End Try
	End Sub
End Class
