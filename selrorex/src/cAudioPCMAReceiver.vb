''' <summary>
''' PCMA audio (RFC 3551, static payload 8, 8000 Hz): each packet's payload is one sample.
''' </summary>
Public Class cAudioPCMAReceiver
    Inherits cRTPReceiver

    Public Sub New(ByVal state As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal udpport As Integer, ByVal initialclocktimestamp As Long)
        MyBase.New(state, ssrc, 8, transport, timer, udpport, PACKETREORDERING, 8000, False, True, initialclocktimestamp)
    End Sub

    Protected Overrides Sub processrtppacket(ByVal packet As cRTPPacket)
        firepayloadsample(packet, MediaTypeEnum.AUDIO, AudioSubTypeEnum.Pcma)
    End Sub

End Class
