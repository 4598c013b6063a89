Imports System.IO

''' <summary>
''' MPEG-4 Visual (RFC 3016, dynamic payload). The payloads of one frame, in unbroken sequence, are
''' joined until the marker bit. The VOP coding type gives the subtype (MPEG4I, MPEG4P, MPEG4B); an
''' I frame without its own VOL header gets the SDP configuration in front and is the keyframe.
''' </summary>
Public Class cVideoMP4VESReceiver
    Inherits cRTPReceiver

    Private configurationdata() As Byte
    Private configurationdatasize As Integer
    Private framedata As New MemoryStream
    Private framevalid As Boolean
    Private framertptimestamp As UInteger
    Private frameexpectedsequenceex As Long
    Private frameabsolutetimestamp As Long
    Private framerelativetimestamp As Long

    Public Sub New(ByVal state As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal udpport As Integer, ByVal payload As Integer, ByVal rate As Integer, ByVal configuration() As Byte, ByVal configurationsize As Integer, ByVal width As Integer, ByVal height As Integer, ByVal parseextension As Boolean, ByVal initialclocktimestamp As Long)
        MyBase.New(state, ssrc, payload, transport, timer, udpport, PACKETREORDERING, If(rate > 0, rate, 90000), parseextension, True, initialclocktimestamp)
        configurationdata = configuration
        configurationdatasize = configurationsize
    End Sub

    Protected Overrides Sub processrtppacket(ByVal packet As cRTPPacket)
        If framedata.Length = 0 Or packet.rtptimestamp <> framertptimestamp Then
            ' A new frame; a frame whose marker was lost is dropped.
            framedata.SetLength(0)
            framevalid = True
            framertptimestamp = packet.rtptimestamp
            getrealtimestamps(packet.rtptimestamp, frameabsolutetimestamp, framerelativetimestamp)
        ElseIf packet.sequenceex <> frameexpectedsequenceex Then
            framevalid = False
        End If
        frameexpectedsequenceex = packet.sequenceex + 1
        If framevalid And packet.payloadsize > 0 Then framedata.Write(packet.packetdata, packet.payloadoffset, packet.payloadsize)
        If Not packet.ismarked Then Exit Sub
        If framevalid Then firemp4v()
        framedata.SetLength(0)
    End Sub

    Private Sub firemp4v()
        Dim data() As Byte = framedata.GetBuffer()
        Dim size As Integer = CInt(framedata.Length)
        Dim subtype As VideoSubTypeEnum = 0
        Dim hasvol As Boolean
        For i As Integer = 0 To size - 5
            If data(i) = 0 AndAlso data(i + 1) = 0 AndAlso data(i + 2) = 1 Then
                If data(i + 3) = &HB0 Or (data(i + 3) And &HF0) = &H20 Then hasvol = True
                ' VOP start code: the next two bits are the coding type I, P, B or S(prite).
                If data(i + 3) = &HB6 Then
                    subtype = If((data(i + 4) >> 6) = 0, VideoSubTypeEnum.MPEG4I, If((data(i + 4) >> 6) = 2, VideoSubTypeEnum.MPEG4B, VideoSubTypeEnum.MPEG4P))
                    Exit For
                End If
            End If
        Next
        If subtype = 0 Then Exit Sub
        Dim configsize As Integer = If(subtype = VideoSubTypeEnum.MPEG4I And Not hasvol, configurationdatasize, 0)
        Dim sample As cSample = createsample(MediaTypeEnum.VIDEO, subtype, configsize + size, frameabsolutetimestamp, framerelativetimestamp)
        If configsize > 0 Then Buffer.BlockCopy(configurationdata, 0, sample.samplebuffer, cSample.HEADERSIZE, configsize)
        Buffer.BlockCopy(data, 0, sample.samplebuffer, cSample.HEADERSIZE + configsize, size)
        firemediasample(sample)
    End Sub

End Class
