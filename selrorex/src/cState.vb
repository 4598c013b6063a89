' Bundles an RTSP state object with one transport handle, a socket, a stream or an HTTP request.
' Each constructor sets the state plus exactly one handle and leaves the other two Nothing.
Imports belnotec
Imports System.Net.Sockets

Public Class cState
    Public rtspstate As cRTSPState
    Public socketstate As Socket
    Public streamstate As IO.Stream
    Public requeststate As Net.HttpWebRequest

    Public Sub New(ByVal rtspstate As cRTSPState, ByVal socketstate As Socket)
        Me.rtspstate = rtspstate
        Me.socketstate = socketstate
    End Sub

    Public Sub New(ByVal rtspstate As cRTSPState, ByVal streamstate As IO.Stream)
        Me.rtspstate = rtspstate
        Me.streamstate = streamstate
    End Sub

    Public Sub New(ByVal rtspstate As cRTSPState, ByVal requeststate As Net.HttpWebRequest)
        Me.rtspstate = rtspstate
        Me.requeststate = requeststate
    End Sub

End Class
