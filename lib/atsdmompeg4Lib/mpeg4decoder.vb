''' <summary>
''' The MPEG-4 Visual decoder object as the RTSP client uses it: ParseSize reads the picture size
''' from the video object layer header (ISO/IEC 14496-2 6.2.3) in the decoder configuration.
''' </summary>
Public Class mpeg4decoder

    Private data() As Byte
    Private bitposition As Integer
    Private bitcount As Integer

    ''' <summary>
    ''' Returns 0 and sets width and height, or -1 when no rectangular VOL header is found.
    ''' </summary>
    Public Function ParseSize(ByVal config() As Byte, ByVal size As Integer, ByRef width As Integer, ByRef height As Integer) As Integer
        If config Is Nothing Then Return -1
        data = config
        bitcount = Math.Min(size, config.Length) * 8
        ' The VOL start code is 00 00 01 20 to 00 00 01 2F.
        bitposition = -1
        For i As Integer = 0 To Math.Min(size, config.Length) - 4
            If config(i) = 0 AndAlso config(i + 1) = 0 AndAlso config(i + 2) = 1 AndAlso (config(i + 3) And &HF0) = &H20 Then
                bitposition = (i + 4) * 8
                Exit For
            End If
        Next
        If bitposition < 0 Then Return -1
        Try
            bits(9) 'random_accessible_vol, video_object_type_indication
            Dim verid As Integer = 1
            If bits(1) = 1 Then
                verid = bits(4)
                bits(3)
            End If
            If bits(4) = 15 Then bits(16) 'extended pixel aspect ratio
            If bits(1) = 1 Then
                bits(3) 'chroma_format, low_delay
                If bits(1) = 1 Then bits(79) 'vbv parameters with their markers
            End If
            Dim shape As Integer = bits(2)
            If shape = 3 AndAlso verid <> 1 Then bits(4)
            bits(1)
            Dim resolution As Integer = bits(16)
            bits(1)
            If bits(1) = 1 Then
                Dim increment As Integer = 1
                Do While (1 << increment) < resolution
                    increment += 1
                Loop
                bits(increment)
            End If
            If shape <> 0 Then Return -1
            bits(1)
            width = bits(13)
            bits(1)
            height = bits(13)
        Catch ex As IndexOutOfRangeException
            Return -1
        End Try
        Return 0
    End Function

    Private Function bits(ByVal count As Integer) As Integer
        Dim value As Integer
        For i As Integer = 1 To count
            If bitposition >= bitcount Then Throw New IndexOutOfRangeException()
            value = (value << 1) Or ((data(bitposition >> 3) >> (7 - (bitposition And 7))) And 1)
            bitposition += 1
        Next
        Return value
    End Function

End Class
