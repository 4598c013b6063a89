''' <summary>
''' Decodes a stream of MPEG-4 (codec 2) or H.264 (codec 3) samples into bitmaps (see mBitmap)
''' with FFmpeg's libavcodec and libswscale. Each sample's payload, from offset to size, is one
''' packet of the elementary stream (H.264 in Annex B form). A new source id starts a new decoder.
''' </summary>
Public Class cMPEGDecoder

    Private Const AV_PIX_FMT_BGR24 As Integer = 3
    Private Const SWS_BILINEAR As Integer = 2
    Private Const AV_INPUT_BUFFER_PADDING_SIZE As Integer = 64
    Private Const AV_LOG_FATAL As Integer = 8

    Private Declare Sub av_log_set_level Lib "avutil" (ByVal level As Integer)
    Private Declare Function av_malloc Lib "avutil" (ByVal size As IntPtr) As IntPtr
    Private Declare Sub av_free Lib "avutil" (ByVal ptr As IntPtr)
    Private Declare Function av_frame_alloc Lib "avutil" () As IntPtr
    Private Declare Sub av_frame_free Lib "avutil" (ByRef frame As IntPtr)
    Private Declare Function av_opt_set Lib "avutil" (ByVal obj As IntPtr, ByVal name As String, ByVal value As String, ByVal flags As Integer) As Integer
    Private Declare Function avcodec_find_decoder_by_name Lib "avcodec" (ByVal name As String) As IntPtr
    Private Declare Function avcodec_alloc_context3 Lib "avcodec" (ByVal codec As IntPtr) As IntPtr
    Private Declare Function avcodec_open2 Lib "avcodec" (ByVal context As IntPtr, ByVal codec As IntPtr, ByVal options As IntPtr) As Integer
    Private Declare Sub avcodec_free_context Lib "avcodec" (ByRef context As IntPtr)
    Private Declare Function av_packet_alloc Lib "avcodec" () As IntPtr
    Private Declare Sub av_packet_free Lib "avcodec" (ByRef packet As IntPtr)
    Private Declare Function av_packet_from_data Lib "avcodec" (ByVal packet As IntPtr, ByVal data As IntPtr, ByVal size As Integer) As Integer
    Private Declare Sub av_packet_unref Lib "avcodec" (ByVal packet As IntPtr)
    Private Declare Function avcodec_send_packet Lib "avcodec" (ByVal context As IntPtr, ByVal packet As IntPtr) As Integer
    Private Declare Function avcodec_receive_frame Lib "avcodec" (ByVal context As IntPtr, ByVal frame As IntPtr) As Integer
    Private Declare Function sws_getCachedContext Lib "swscale" (ByVal context As IntPtr, ByVal srcw As Integer, ByVal srch As Integer, ByVal srcformat As Integer, ByVal dstw As Integer, ByVal dsth As Integer, ByVal dstformat As Integer, ByVal flags As Integer, ByVal srcfilter As IntPtr, ByVal dstfilter As IntPtr, ByVal param As IntPtr) As IntPtr
    Private Declare Function sws_scale Lib "swscale" (ByVal context As IntPtr, ByVal srcslice As IntPtr, ByVal srcstride As IntPtr, ByVal slicey As Integer, ByVal sliceh As Integer, ByVal dst() As IntPtr, ByVal dststride() As Integer) As Integer
    Private Declare Sub sws_freeContext Lib "swscale" (ByVal context As IntPtr)

    ' AVFrame starts with data(8) pointers, linesize(8) integers, extended_data, width, height,
    ' nb_samples and format.
    Private Shared ReadOnly FRAMELINESIZE As Integer = 8 * IntPtr.Size
    Private Shared ReadOnly FRAMEWIDTH As Integer = 8 * IntPtr.Size + 32 + IntPtr.Size

    Private codecname As String
    Private sourceid As Integer = -1
    Private context, packet, frame, scaler, rgb As IntPtr
    Private rgbsize As Integer
    Private held() As Byte

    Public Sub New(ByVal codec As Integer)
        codecname = If(codec = 3, "h264", "mpeg4")
    End Sub

    ''' <summary>
    ''' Passes one sample to the decoder. Returns the bitmap of the newest picture it gave out, and
    ''' its size, or Nothing when it gave none (it may hold pictures back, or the data is broken).
    ''' </summary>
    Public Function DecodeMPEGSample(ByVal offset As Integer, ByVal subtype As Short, ByVal sourceid As Short, ByVal data() As Byte, ByVal size As Integer, ByVal flags As Integer, ByRef width As Integer, ByRef height As Integer) As Byte()
        If size <= offset Then Return Nothing
        If sourceid <> Me.sourceid Then
            Close()
            If Not open() Then Return Nothing
            Me.sourceid = sourceid
        End If

        ' An MPEG-4 sample with headers but no picture (VOP) is held and goes before the next one.
        If codecname = "mpeg4" AndAlso Not haspicture(data, offset, size) Then
            held = New Byte(size - offset - 1) {}
            Array.Copy(data, offset, held, 0, held.Length)
            Return Nothing
        End If
        Dim payload As New IO.MemoryStream()
        If held IsNot Nothing Then payload.Write(held, 0, held.Length)
        held = Nothing
        ' A NAL unit without a start code gets one.
        If codecname = "h264" AndAlso Not hasstartcode(data, offset, size) Then payload.Write(New Byte() {0, 0, 0, 1}, 0, 4)
        payload.Write(data, offset, size - offset)

        ' The packet owns a padded copy of the payload.
        Dim length As Integer = CInt(payload.Length)
        Dim buffer As IntPtr = av_malloc(New IntPtr(length + AV_INPUT_BUFFER_PADDING_SIZE))
        Marshal.Copy(payload.GetBuffer(), 0, buffer, length)
        Marshal.Copy(New Byte(AV_INPUT_BUFFER_PADDING_SIZE - 1) {}, 0, IntPtr.Add(buffer, length), AV_INPUT_BUFFER_PADDING_SIZE)
        If av_packet_from_data(packet, buffer, length) < 0 Then
            av_free(buffer)
            Return Nothing
        End If
        Dim result As Integer = avcodec_send_packet(context, packet)
        av_packet_unref(packet)
        If result < 0 Then Return Nothing

        Dim bitmap() As Byte = Nothing
        Do While avcodec_receive_frame(context, frame) = 0
            bitmap = convertframe(width, height)
        Loop
        Return bitmap
    End Function

    Public Sub Close()
        If context <> IntPtr.Zero Then avcodec_free_context(context)
        If packet <> IntPtr.Zero Then av_packet_free(packet)
        If frame <> IntPtr.Zero Then av_frame_free(frame)
        If scaler <> IntPtr.Zero Then sws_freeContext(scaler)
        If rgb <> IntPtr.Zero Then av_free(rgb)
        scaler = IntPtr.Zero
        rgb = IntPtr.Zero
        rgbsize = 0
        held = Nothing
        sourceid = -1
    End Sub

    Private Function open() As Boolean
        Try
            av_log_set_level(AV_LOG_FATAL)
            Dim codec As IntPtr = avcodec_find_decoder_by_name(codecname)
            If codec = IntPtr.Zero Then Return False
            context = avcodec_alloc_context3(codec)
            ' A picture may come in several samples (one a slice); it is given out once complete.
            av_opt_set(context, "flags2", "+chunks", 0)
            If avcodec_open2(context, codec, IntPtr.Zero) < 0 Then
                avcodec_free_context(context)
                Return False
            End If
            packet = av_packet_alloc()
            frame = av_frame_alloc()
            Return True
        Catch ex As DllNotFoundException
            Return False
        End Try
    End Function

    Private Shared Function haspicture(ByVal data() As Byte, ByVal offset As Integer, ByVal size As Integer) As Boolean
        For i As Integer = offset To size - 4
            If data(i) = 0 AndAlso data(i + 1) = 0 AndAlso data(i + 2) = 1 AndAlso data(i + 3) = &HB6 Then Return True
        Next
        Return False
    End Function

    Private Shared Function hasstartcode(ByVal data() As Byte, ByVal offset As Integer, ByVal size As Integer) As Boolean
        If size - offset < 4 OrElse data(offset) <> 0 OrElse data(offset + 1) <> 0 Then Return False
        Return data(offset + 2) = 1 OrElse (data(offset + 2) = 0 AndAlso data(offset + 3) = 1)
    End Function

    ''' <summary>Converts the decoded frame to BGR and from there to the bitmap.</summary>
    Private Function convertframe(ByRef width As Integer, ByRef height As Integer) As Byte()
        Dim w As Integer = Marshal.ReadInt32(frame, FRAMEWIDTH)
        Dim h As Integer = Marshal.ReadInt32(frame, FRAMEWIDTH + 4)
        Dim format As Integer = Marshal.ReadInt32(frame, FRAMEWIDTH + 12)
        Dim stride As Integer = (w * 3 + 31) And Not 31
        If stride * h > rgbsize Then
            If rgb <> IntPtr.Zero Then av_free(rgb)
            rgbsize = stride * h
            rgb = av_malloc(New IntPtr(rgbsize))
        End If
        scaler = sws_getCachedContext(scaler, w, h, format, w, h, AV_PIX_FMT_BGR24, SWS_BILINEAR, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        If scaler = IntPtr.Zero Then Return Nothing
        sws_scale(scaler, frame, IntPtr.Add(frame, FRAMELINESIZE), 0, h, New IntPtr() {rgb, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero}, New Integer() {stride, 0, 0, 0})
        width = w
        height = h
        Return CreateBitmap(rgb, stride, w, h)
    End Function

End Class
