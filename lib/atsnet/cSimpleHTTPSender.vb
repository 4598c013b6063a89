''' <summary>
''' Streams data to a camera as the body of one HTTP POST (basic authentication) that stays open
''' until Close. The connection is made with the first data and made again, at most every 5 s,
''' after it breaks; data passed while there is none is dropped.
''' </summary>
Public Class cSimpleHTTPSender

    Private Const RETRYDELAY As Integer = 5000

    Private host As String
    Private port As Integer
    Private request As String
    Private socket As Socket
    Private lastattempt As Integer
    Private attempted As Boolean
    Private closed As Boolean

    ''' <summary>address is host or host:port.</summary>
    Protected Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal page As String, ByVal contenttype As String)
        Dim addressport As Integer = cCommon.GetNetworkPort(address, host)
        port = If(addressport > 0, addressport, 80)
        request = "POST " & page & " HTTP/1.0" & vbCrLf &
            "Host: " & host & vbCrLf &
            "Content-Type: " & contenttype & vbCrLf &
            "Content-Length: 9999999" & vbCrLf &
            "Connection: Keep-Alive" & vbCrLf &
            "Authorization: Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(username & ":" & password)) & vbCrLf & vbCrLf
    End Sub

    Public Overridable Sub PassData(ByVal data() As Byte, ByVal datasize As Integer)
        SyncLock Me
            If closed Then Return
            If socket Is Nothing Then
                If attempted AndAlso Environment.TickCount - lastattempt < RETRYDELAY Then Return
                attempted = True
                lastattempt = Environment.TickCount
                Try
                    socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    socket.Connect(host, port)
                    socket.Send(Text.Encoding.ASCII.GetBytes(request))
                Catch ex As Exception
                    dropsocket()
                    Return
                End Try
            End If
            Try
                socket.Send(data, datasize, SocketFlags.None)
            Catch ex As Exception
                dropsocket()
            End Try
        End SyncLock
    End Sub

    Public Sub Close()
        SyncLock Me
            closed = True
            dropsocket()
        End SyncLock
    End Sub

    Private Sub dropsocket()
        If socket Is Nothing Then Return
        socket.Close()
        socket = Nothing
    End Sub

End Class

''' <summary>Talk-back to an Axis camera: G.711 µ-law, 8 kHz.</summary>
Public Class cAxisAudioSender
    Inherits cSimpleHTTPSender

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String)
        MyBase.New(address, username, password, "/axis-cgi/audio/transmit.cgi", "audio/basic")
    End Sub

End Class

''' <summary>
''' Talk-back to a Sanyo camera. Each block comes with 20 bytes in front for the packet header
''' that the camera's own audio stream uses too: bytes 18-19 the payload length, big-endian.
''' </summary>
Public Class cSanyoAudioSender
    Inherits cSimpleHTTPSender

    Private Const PACKETHEADER As Integer = 20

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String)
        MyBase.New(address, username, password, "/cgi-bin/put_audio.cgi", "application/octet-stream")
    End Sub

    Public Overrides Sub PassData(ByVal data() As Byte, ByVal datasize As Integer)
        If datasize < PACKETHEADER Then Return
        data(18) = CByte((datasize - PACKETHEADER) >> 8)
        data(19) = CByte((datasize - PACKETHEADER) And &HFF)
        MyBase.PassData(data, datasize)
    End Sub

End Class
