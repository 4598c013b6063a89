''' <summary>
''' AAC in the AAC-hbr mode of RFC 3640 (mpeg4-generic). Each packet starts with the bit length of
''' its AU headers, one header (sizeLength bits of size, indexLength bits of index) per access unit,
''' then the units. Each complete unit becomes one sample laid out as the HTTP audio parsers lay
''' theirs: the config length (2), the two config bytes, the AAC frame. Units that run past their
''' packet (fragments) are dropped.
''' </summary>
Public Class cAudioAAChbrReceiver
    Inherits cRTPReceiver

    ''' <summary>Samples per AAC frame, the RTP time step between units.</summary>
    Private Const AACFRAMESAMPLES As Integer = 1024

    Private aacconfig(1) As Byte
    Private aacsizelength As Integer
    Private aacindexlength As Integer
    Private aacsubtype As AudioSubTypeEnum

    Public Sub New(ByVal state As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal udpport As Integer, ByVal payload As Integer, ByVal rate As Integer, ByVal config As String, ByVal sizelength As Integer, ByVal indexlength As Integer, ByVal bitrate As Integer, ByVal initialclocktimestamp As Long)
        MyBase.New(state, ssrc, payload, transport, timer, udpport, PACKETREORDERING, rate, False, True, initialclocktimestamp)
        aacconfig(0) = cCommon.FromHex(config, 0)
        aacconfig(1) = cCommon.FromHex(config, 2)
        aacsizelength = sizelength
        aacindexlength = indexlength
        ' Config 1588 has the plain names, 1408 and 1288 a suffix; an unknown pair stays Undefined.
        [Enum].TryParse("m_d_S_PCMAAC_" & bitrate & If(config = "1588", "", "_" & config), aacsubtype)
    End Sub

    Protected Overrides Sub processrtppacket(ByVal packet As cRTPPacket)
        Dim data() As Byte = packet.packetdata
        Dim last As Integer = packet.payloadoffset + packet.payloadsize
        If packet.payloadsize < 2 Then Exit Sub
        Dim headerbits As Integer = cBitPower.FastConvert2(data, packet.payloadoffset)
        Dim bitposition As Integer = (packet.payloadoffset + 2) * 8
        Dim unitindex As Integer = packet.payloadoffset + 2 + (headerbits + 7) \ 8
        Dim unit As Integer
        Do While headerbits >= aacsizelength + aacindexlength
            Dim unitsize As Integer = readbits(data, bitposition, aacsizelength)
            bitposition += aacsizelength + aacindexlength
            headerbits -= aacsizelength + aacindexlength
            If unitsize = 0 Or unitindex + unitsize > last Then Exit Sub
            Dim absolutetimestamp, relativetimestamp As Long
            getrealtimestamps(CLng(packet.rtptimestamp) + unit * AACFRAMESAMPLES, absolutetimestamp, relativetimestamp)
            Dim sample As cSample = createsample(MediaTypeEnum.AUDIO, aacsubtype, 3 + unitsize, absolutetimestamp, relativetimestamp)
            sample.samplebuffer(cSample.HEADERSIZE) = 2
            Buffer.BlockCopy(aacconfig, 0, sample.samplebuffer, cSample.HEADERSIZE + 1, 2)
            Buffer.BlockCopy(data, unitindex, sample.samplebuffer, cSample.HEADERSIZE + 3, unitsize)
            firemediasample(sample)
            unitindex += unitsize
            unit += 1
        Loop
    End Sub

    Private Shared Function readbits(ByVal data() As Byte, ByVal position As Integer, ByVal count As Integer) As Integer
        Dim value As Integer
        For i As Integer = position To position + count - 1
            value = (value << 1) Or ((data(i >> 3) >> (7 - (i And 7))) And 1)
        Next
        Return value
    End Function

End Class
