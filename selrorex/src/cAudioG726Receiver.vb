''' <summary>
''' G.726 audio at 32 or 24 kbit/s (RFC 3551, dynamic payload, 8000 Hz): each packet's payload is
''' one sample.
''' </summary>
Public Class cAudioG726Receiver
    Inherits cRTPReceiver

    Public Sub New(ByVal state As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal udpport As Integer, ByVal payload As Integer, ByVal bitrate As Integer, ByVal initialclocktimestamp As Long)
        MyBase.New(state, ssrc, payload, transport, timer, udpport, PACKETREORDERING, 8000, False, True, initialclocktimestamp)
    End Sub

    Protected Overrides Sub processrtppacket(ByVal packet As cRTPPacket)
        firepayloadsample(packet, MediaTypeEnum.AUDIO, AudioSubTypeEnum.G726_ADPCM)
    End Sub

End Class
