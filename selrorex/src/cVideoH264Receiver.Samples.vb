''' <summary>
''' Turns NAL units into samples (Annex B, 3-byte start codes). Parameter sets, SEI and other
''' non-slice units wait, at most MAXNALUNITS of them, and go out in front of the next slice. A
''' slice makes one sample: the first slice of an IDR picture is the keyframe (H264I) and carries
''' the SDP's SPS and PPS first; other slices are H264P, H264B or H264OTHER by slice type.
''' </summary>
Partial Public Class cVideoH264Receiver

    Private Sub processcompactnalu(ByVal nalu As NALUType, ByVal data() As Byte, ByVal offset As Integer, ByVal size As Integer, ByVal rtptimestamp As UInteger)
        Dim absolutetimestamp, relativetimestamp As Long
        getrealtimestamps(rtptimestamp, absolutetimestamp, relativetimestamp)
        processnalu(nalu, data, offset, size, absolutetimestamp, relativetimestamp)
    End Sub

    ''' <summary>
    ''' Rebuilds the unit from its FU-A fragments: the header from the indicator's F and NRI bits and
    ''' the original type, then each fragment's data (userdata1 offset, userdata2 length).
    ''' </summary>
    Private Sub processfragmentednalu()
        Dim nal(fragmenttotalsize) As Byte
        Dim index As Integer = 1
        nal(0) = CByte((actualindicator And &HE0) Or actualnalu)
        For Each packet As cRTPPacket In fragmentlist
            Buffer.BlockCopy(packet.packetdata, packet.userdata1, nal, index, packet.userdata2)
            index += packet.userdata2
        Next
        fragmentlist.Clear()
        processnalu(actualnalu, nal, 0, nal.Length, actualabsolutetimestamp, actualrelativetimestamp)
    End Sub

    Private Sub processnalu(ByVal nalu As NALUType, ByVal data() As Byte, ByVal offset As Integer, ByVal size As Integer, ByVal absolutetimestamp As Long, ByVal relativetimestamp As Long)
        If nalu > NALUType.NALUTIDRSLICE Then
            If accnalulist.Count < MAXNALUNITS Then
                Dim unit(size - 1) As Byte
                Buffer.BlockCopy(data, offset, unit, 0, size)
                accnalulist.Add(unit)
                accnalusize += 3 + size
            End If
            Exit Sub
        End If
        Dim subtype As VideoSubTypeEnum = slicesubtype(nalu, data, offset, size)
        Dim configsize As Integer = If(subtype = VideoSubTypeEnum.H264I, configurationdatasize, 0)
        sample = createsample(MediaTypeEnum.VIDEO, subtype, configsize + accnalusize + 3 + size, absolutetimestamp, relativetimestamp)
        Dim index As Integer = cSample.HEADERSIZE
        If configsize > 0 Then Buffer.BlockCopy(configurationdata, 0, sample.samplebuffer, index, configsize)
        index += configsize
        For Each unit As Byte() In accnalulist
            index = appendnalu(unit, 0, unit.Length, index)
        Next
        appendnalu(data, offset, size, index)
        accnalulist.Clear()
        accnalusize = 0
        firemediasample(sample)
    End Sub

    Private Function appendnalu(ByVal data() As Byte, ByVal offset As Integer, ByVal size As Integer, ByVal index As Integer) As Integer
        sample.samplebuffer(index + 2) = 1
        Buffer.BlockCopy(data, offset, sample.samplebuffer, index + 3, size)
        Return index + 3 + size
    End Function

    ''' <summary>
    ''' Reads first_mb_in_slice and slice_type, the first two Exp-Golomb codes after the NAL header.
    ''' </summary>
    Private Shared Function slicesubtype(ByVal nalu As NALUType, ByVal data() As Byte, ByVal offset As Integer, ByVal size As Integer) As VideoSubTypeEnum
        Dim position As Integer = (offset + 1) * 8
        Dim limit As Integer = (offset + size) * 8
        Dim firstmb As Integer = readgolomb(data, position, limit)
        Dim slicetype As Integer = readgolomb(data, position, limit)
        If nalu = NALUType.NALUTIDRSLICE And firstmb = 0 Then Return VideoSubTypeEnum.H264I
        If nalu <> NALUType.NALUTSLICE Or slicetype < 0 Then Return VideoSubTypeEnum.H264OTHER
        Select Case slicetype Mod 5
            Case 0, 3
                Return VideoSubTypeEnum.H264P
            Case 1
                Return VideoSubTypeEnum.H264B
        End Select
        Return VideoSubTypeEnum.H264OTHER
    End Function

    ''' <summary>Unsigned Exp-Golomb code at a bit position; -1 past the limit.</summary>
    Private Shared Function readgolomb(ByVal data() As Byte, ByRef position As Integer, ByVal limit As Integer) As Integer
        Dim zeros As Integer
        Dim value As Integer = 1
        Do While position < limit AndAlso ((data(position >> 3) >> (7 - (position And 7))) And 1) = 0
            zeros += 1
            position += 1
        Loop
        If zeros > 30 Or position + zeros >= limit Then Return -1
        For i As Integer = 0 To zeros
            If i > 0 Then value = (value << 1) Or ((data(position >> 3) >> (7 - (position And 7))) And 1)
            position += 1
        Next
        Return value - 1
    End Function

End Class
