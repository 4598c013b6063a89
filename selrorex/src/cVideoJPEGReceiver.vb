Imports System.IO

''' <summary>
''' JPEG video (RFC 2435, static payload 26, 90000 Hz). The fragments of a frame are joined by
''' their offsets; at the marker bit the JPEG headers the payload leaves out (quantization tables,
''' frame header, the standard Huffman tables, restart interval, scan header) are rebuilt in front
''' of the scan data, and the picture goes out as one keyframe sample. Types 0 and 1 (4:2:2, 4:2:0)
''' and their restart-marker forms 64 and 65 are handled; other types are dropped.
''' </summary>
Public Class cVideoJPEGReceiver
    Inherits cRTPReceiver

    ''' <summary>Zigzag position to natural position of the 8x8 coefficients.</summary>
    Private Const ZIGZAG As String = "000108100902030A11182019120B04050C131A21283029221B140D06070E151C232A313839322B241D160F171E252C333A3B342D261F272E353C3D362F373E3F"
    ''' <summary>The example luminance and chrominance tables of ITU-T T.81 K.1, natural order.</summary>
    Private Const QUANTIZERS As String = "100B0A101828333D0C0C0E131A3A3C370E0D1018283945380E11161D3357503E12162538446D674D182337405168715C31404E5767797865485C5F62706467631112182F6363636312151A4263636363181A3863636363632F426363636363636363636363636363636363636363636363636363636363636363636363636363"
    ''' <summary>DHT body with the four standard tables of ITU-T T.81 K.3.</summary>
    Private Const HUFFMANTABLES As String = "0000010501010101010100000000000000000102030405060708090A0B100002010303020403050504040000017D01020300041105122131410613516107227114328191A1082342B1C11552D1F02433627282090A161718191A25262728292A3435363738393A434445464748494A535455565758595A636465666768696A737475767778797A838485868788898A92939495969798999AA2A3A4A5A6A7A8A9AAB2B3B4B5B6B7B8B9BAC2C3C4C5C6C7C8C9CAD2D3D4D5D6D7D8D9DAE1E2E3E4E5E6E7E8E9EAF1F2F3F4F5F6F7F8F9FA0100030101010101010101010000000000000102030405060708090A0B1100020102040403040705040400010277000102031104052131061241510761711322328108144291A1B1C109233352F0156272D10A162434E125F11718191A262728292A35363738393A434445464748494A535455565758595A636465666768696A737475767778797A82838485868788898A92939495969798999AA2A3A4A5A6A7A8A9AAB2B3B4B5B6B7B8B9BAC2C3C4C5C6C7C8C9CAD2D3D4D5D6D7D8D9DAE2E3E4E5E6E7E8E9EAF2F3F4F5F6F7F8F9FA"

    ''' <summary>
    ''' Gathers the scan data of the current frame; each later fragment's offset must equal its
    ''' length so far.
    ''' </summary>
    Private framedata As New MemoryStream
    ''' <summary>
    ''' Set by a supported packet at fragment offset 0 and cleared by a short or out-of-step packet
    ''' or once a frame is sent, so the rest of a broken frame is dropped until the next offset-0
    ''' packet.
    ''' </summary>
    Private framevalid As Boolean
    Private framertptimestamp As UInteger
    Private frameabsolutetimestamp As Long
    Private framerelativetimestamp As Long
    Private frametype As Integer
    Private framewidth As Integer
    Private frameheight As Integer
    Private framerestartinterval As Integer
    ''' <summary>
    ''' Quantization bytes for firejpeg, 64 or 128 per table; kept across frames so an in-band
    ''' length of zero can reuse them.
    ''' </summary>
    Private frametables() As Byte
    ''' <summary>
    ''' Bit i set makes table i 16-bit (128 bytes); 0 for tables built from Q.
    ''' </summary>
    Private frameprecision As Integer

    Public Sub New(ByVal state As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal udpport As Integer, ByVal initialclocktimestamp As Long)
        MyBase.New(state, ssrc, 26, transport, timer, udpport, PACKETREORDERING, 90000, False, True, initialclocktimestamp)
    End Sub

    Protected Overrides Sub processrtppacket(ByVal packet As cRTPPacket)
        Dim data() As Byte = packet.packetdata
        Dim index As Integer = packet.payloadoffset
        Dim last As Integer = packet.payloadoffset + packet.payloadsize
        ' Fewer than 8 bytes cannot hold the main header, and the whole frame is given up.
        If packet.payloadsize < 8 Then framevalid = False : Exit Sub
        ' Main header: type-specific, 24-bit fragment offset, type, Q, width / 8, height / 8.
        Dim fragmentoffset As Integer = (CInt(data(index + 1)) << 16) Or (CInt(data(index + 2)) << 8) Or data(index + 3)
        Dim type As Integer = data(index + 4)
        Dim q As Integer = data(index + 5)
        ' The width and height bytes now sit at index - 2 and index - 1.
        index += 8
        If fragmentoffset = 0 Then
            ' Clearing bit 64 lets restart-marker types share the test: 65 And &HBF = 1 passes,
            ' type 2 or 66 fails.
            framevalid = (type And &HBF) <= 1
            ' Bit 0 chooses the sampling written into the frame header by firejpeg: 0 gives 4:2:2,
            ' 1 gives 4:2:0.
            frametype = type And 1
            ' Sizes arrive in units of 8 pixels: 80 gives 640.
            framewidth = data(index - 2) * 8
            frameheight = data(index - 1) * 8
            framerestartinterval = 0
            ' Restart types add a 4-byte header whose first two bytes give the restart interval.
            If type >= 64 Then
                If last - index < 4 Then framevalid = False : Exit Sub
                framerestartinterval = cBitPower.FastConvert2(data, index)
                index += 4
            End If
            ' Q of 128 or more means the tables travel in this packet; a lower Q has them
            ' computed.
            If q >= 128 Then
                ' In-band tables; a zero length keeps the ones of an earlier frame.
                If last - index < 4 Then framevalid = False : Exit Sub
                ' Table header: one zero byte, the precision bits, then the table length; the
                ' tables follow these 4 bytes.
                Dim length As Integer = cBitPower.FastConvert2(data, index + 2)
                If last - index - 4 < length Then framevalid = False : Exit Sub
                If length > 0 Then
                    frameprecision = data(index + 1)
                    ReDim frametables(length - 1)
                    Buffer.BlockCopy(data, index + 4, frametables, 0, length)
                End If
                index += 4 + length
                ' A zero length with no earlier tables leaves nothing for the DQT segments.
                If frametables Is Nothing Then framevalid = False
            Else
                frameprecision = 0
                ' Tables built from Q are 8-bit, two of 64 bytes.
                frametables = maketables(q)
            End If
            ' Starting over discards any partial frame left by a lost marker.
            framedata.SetLength(0)
            framertptimestamp = packet.rtptimestamp
            getrealtimestamps(packet.rtptimestamp, frameabsolutetimestamp, framerelativetimestamp)
        Else
            ' Every fragment of a restart type repeats the restart header; tables come only in the
            ' first.
            If type >= 64 Then index += 4
            ' For example, after 1000 bytes the next fragment must carry offset 1000 and the same
            ' timestamp, or the frame is lost.
            If packet.rtptimestamp <> framertptimestamp Or fragmentoffset <> framedata.Length Or index > last Then framevalid = False
        End If
        If Not framevalid Then Exit Sub
        framedata.Write(data, index, last - index)
        ' The marker ends the frame; the next frame needs a fresh offset-0 packet.
        If packet.ismarked Then
            firejpeg()
            framevalid = False
        End If
    End Sub

    ''' <summary>
    ''' Writes SOI, a DQT for each of the two tables, DRI when set, SOF0, DHT and SOS before the
    ''' scan data, then EOI.
    ''' </summary>
    Private Sub firejpeg()
        Dim header As New MemoryStream
        header.WriteByte(&HFF)
        header.WriteByte(&HD8)
        Dim tableoffset As Integer
        For i As Integer = 0 To 1
            Dim tablesize As Integer = If(((frameprecision >> i) And 1) = 1, 128, 64)
            ' Too few table bytes for the precision drops the frame without a sample.
            If tableoffset + tablesize > frametables.Length Then Exit Sub
            Dim body(tablesize) As Byte
            ' High nibble 1 marks 16-bit entries, the low nibble is the table id.
            body(0) = CByte((tablesize \ 128) << 4 Or i)
            Buffer.BlockCopy(frametables, tableoffset, body, 1, tablesize)
            writesegment(header, &HDB, body)
            tableoffset += tablesize
        Next
        If framerestartinterval > 0 Then writesegment(header, &HDD, New Byte() {CByte(framerestartinterval >> 8), CByte(framerestartinterval And &HFF)})
        ' Baseline 8-bit frame of three components: the first samples at 2x1 or 2x2 with table 0,
        ' the other two at 1x1 with table 1.
        writesegment(header, &HC0, New Byte() {8, CByte(frameheight >> 8), CByte(frameheight And &HFF), CByte(framewidth >> 8), CByte(framewidth And &HFF), 3, 0, CByte(&H21 + frametype), 0, 1, &H11, 1, 2, &H11, 1})
        writesegment(header, &HC4, fromhexstring(HUFFMANTABLES))
        ' The first component uses Huffman tables 0, the others tables 1; spectral range 0 to 63
        ' as baseline requires.
        writesegment(header, &HDA, New Byte() {3, 0, 0, 1, &H11, 2, &H11, 0, 63, 0})
        ' GetBuffer can return an array longer than the data, so only Length bytes are copied.
        Dim scansize As Integer = CInt(framedata.Length)
        ' The 2 extra bytes hold the EOI marker.
        Dim sample As cSample = createsample(MediaTypeEnum.VIDEO, VideoSubTypeEnum.JPEG, CInt(header.Length) + scansize + 2, frameabsolutetimestamp, framerelativetimestamp)
        Buffer.BlockCopy(header.GetBuffer(), 0, sample.samplebuffer, cSample.HEADERSIZE, CInt(header.Length))
        Buffer.BlockCopy(framedata.GetBuffer(), 0, sample.samplebuffer, cSample.HEADERSIZE + CInt(header.Length), scansize)
        sample.samplebuffer(sample.size - 2) = &HFF
        sample.samplebuffer(sample.size - 1) = &HD9
        firemediasample(sample)
    End Sub

    ''' <summary>
    ''' The length field counts its own 2 bytes, high byte first: a 65-byte DQT body gives 00 43.
    ''' </summary>
    Private Shared Sub writesegment(ByVal stream As MemoryStream, ByVal marker As Byte, ByVal body() As Byte)
        stream.WriteByte(&HFF)
        stream.WriteByte(marker)
        stream.WriteByte(CByte((body.Length + 2) >> 8))
        stream.WriteByte(CByte((body.Length + 2) And &HFF))
        stream.Write(body, 0, body.Length)
    End Sub

    ''' <summary>RFC 2435 appendix A: the example tables scaled by Q (1 to 99), in zigzag order.</summary>
    Private Shared Function maketables(ByVal q As Integer) As Byte()
        ' Q 0 is treated as 1 and 100 to 127 as 99.
        Dim factor As Integer = Math.Min(Math.Max(q, 1), 99)
        ' Q 50 gives scale 100, the example tables unchanged; Q 25 gives 200; Q 75 gives 50.
        Dim scale As Integer = If(factor < 50, 5000 \ factor, 200 - factor * 2)
        Dim basetables() As Byte = fromhexstring(QUANTIZERS)
        Dim zigzagorder() As Byte = fromhexstring(ZIGZAG)
        Dim tables(127) As Byte
        For i As Integer = 0 To 127
            ' i And 64 picks the luminance or chrominance half and the zigzag entry finds the
            ' natural position; a base value of 16 at scale 50 gives (800 + 50) \ 100 = 8, kept
            ' within 1 to 255.
            tables(i) = CByte(Math.Min(Math.Max((basetables((i And 64) + zigzagorder(i And 63)) * scale + 50) \ 100, 1), 255))
        Next
        Return tables
    End Function

    Private Shared Function fromhexstring(ByVal text As String) As Byte()
        ' Two hex digits make each byte; an odd last digit is ignored.
        Dim result(text.Length \ 2 - 1) As Byte
        For i As Integer = 0 To result.Length - 1
            result(i) = cCommon.FromHex(text, i * 2)
        Next
        Return result
    End Function

End Class
