''' <summary>
''' DVI4 audio (RFC 3551, static payload 5, 8000 Hz): each packet's payload, with its
''' 4-byte predictor header, is one sample. AudioSubTypeEnum has no DVI4 member: the subtype is
''' Undefined.
''' </summary>
Public Class cAudioDVI4Receiver
    Inherits cRTPReceiver

    Public Sub New(ByVal state As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal udpport As Integer, ByVal initialclocktimestamp As Long)
        MyBase.New(state, ssrc, 5, transport, timer, udpport, PACKETREORDERING, 8000, False, True, initialclocktimestamp)
    End Sub

    Protected Overrides Sub processrtppacket(ByVal packet As cRTPPacket)
        firepayloadsample(packet, MediaTypeEnum.AUDIO, AudioSubTypeEnum.Undefined)
    End Sub

End Class
