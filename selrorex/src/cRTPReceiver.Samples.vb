''' <summary>
''' Sample building shared by the payload receivers: the 28-byte header in host byte order (start
''' code 204 204, media type * 256 + subtype, device id, absolute time, size, relative time, source
''' id), followed by the payload. cRTSPParser stamps the device id.
''' </summary>
Partial Public Class cRTPReceiver

    Protected Function createsample(ByVal mediatype As MediaTypeEnum, ByVal mediasubtype As Short, ByVal payloadsize As Integer, ByVal absolutetimestamp As Long, ByVal relativetimestamp As Long) As cSample
        Dim sample As New cSample
        sample.mediatype = mediatype
        sample.mediasubtype = mediasubtype
        sample.size = cSample.HEADERSIZE + payloadsize
        sample.specialdatasize = sample.size
        sample.specialvideokeyframe = (mediatype = MediaTypeEnum.VIDEO) AndAlso cCommon.IsKeyFrame(CType(mediasubtype, VideoSubTypeEnum))
        sample.absolutetimestamp = absolutetimestamp
        sample.relativetimestamp = relativetimestamp
        ReDim sample.samplebuffer(sample.size - 1)
        sample.samplebuffer(0) = 204
        sample.samplebuffer(1) = 204
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(mediatype * 256 + mediasubtype)), 0, sample.samplebuffer, 2, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(absolutetimestamp), 0, sample.samplebuffer, 6, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(sample.size), 0, sample.samplebuffer, 14, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(relativetimestamp), 0, sample.samplebuffer, 18, 8)
        Return sample
    End Function

    ''' <summary>
    ''' For codecs that carry whole frames in each packet: the payload becomes one sample, stamped
    ''' with the packet's RTP time.
    ''' </summary>
    Protected Sub firepayloadsample(ByVal packet As cRTPPacket, ByVal mediatype As MediaTypeEnum, ByVal mediasubtype As Short)
        Dim absolutetimestamp, relativetimestamp As Long
        If packet.payloadsize <= 0 Then Exit Sub
        getrealtimestamps(packet.rtptimestamp, absolutetimestamp, relativetimestamp)
        Dim sample As cSample = createsample(mediatype, mediasubtype, packet.payloadsize, absolutetimestamp, relativetimestamp)
        Buffer.BlockCopy(packet.packetdata, packet.payloadoffset, sample.samplebuffer, cSample.HEADERSIZE, packet.payloadsize)
        firemediasample(sample)
    End Sub

End Class
