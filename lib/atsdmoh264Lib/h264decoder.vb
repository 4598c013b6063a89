''' <summary>
''' The H.264 decoder object as the RTSP client uses it: ParseSize reads the picture size from the
''' sequence parameter set (ITU-T H.264 7.3.2.1.1) in a configuration of Annex B units (start code,
''' SPS, start code, PPS) or in a bare SPS.
''' </summary>
Public Class h264decoder

    Private data() As Byte
    Private bitposition As Integer
    Private bitcount As Integer

    ''' <summary>
    ''' Returns 0 and sets width and height (after cropping), or -1 when no readable SPS is found.
    ''' </summary>
    Public Function ParseSize(ByVal config() As Byte, ByVal size As Integer, ByRef width As Integer, ByRef height As Integer) As Integer
        Dim start As Integer = findsps(config, size)
        If start < 0 Then Return -1
        ' Emulation prevention bytes (00 00 03) are removed before the bits are read.
        Dim rbsp As New List(Of Byte)
        Dim zeros As Integer
        For i As Integer = start To size - 1
            If zeros >= 2 AndAlso config(i) = 3 Then
                zeros = 0
            Else
                If i > start AndAlso zeros >= 2 AndAlso config(i) = 1 Then Exit For
                rbsp.Add(config(i))
                zeros = If(config(i) = 0, zeros + 1, 0)
            End If
        Next
        data = rbsp.ToArray()
        bitposition = 8
        bitcount = data.Length * 8
        Try
            Dim profile As Integer = bits(8)
            bits(16) 'constraint flags, level
            golomb()
            Dim chromaformat As Integer = 1
            Dim separateplanes As Integer = 0
            Select Case profile
                Case 100, 110, 122, 244, 44, 83, 86, 118, 128, 138, 139, 134, 135
                    chromaformat = golomb()
                    If chromaformat = 3 Then separateplanes = bits(1)
                    golomb()
                    golomb()
                    bits(1)
                    If bits(1) = 1 Then
                        For i As Integer = 0 To If(chromaformat = 3, 11, 7)
                            If bits(1) = 1 Then skipscalinglist(If(i < 6, 16, 64))
                        Next
                    End If
            End Select
            golomb()
            Dim pocttype As Integer = golomb()
            If pocttype = 0 Then
                golomb()
            ElseIf pocttype = 1 Then
                bits(1)
                golomb()
                golomb()
                Dim cycle As Integer = golomb()
                For i As Integer = 1 To cycle
                    golomb()
                Next
            End If
            golomb()
            bits(1)
            Dim mbwidth As Integer = golomb() + 1
            Dim mapheight As Integer = golomb() + 1
            Dim frameonly As Integer = bits(1)
            If frameonly = 0 Then bits(1)
            bits(1)
            Dim cropleft, cropright, croptop, cropbottom As Integer
            If bits(1) = 1 Then
                cropleft = golomb()
                cropright = golomb()
                croptop = golomb()
                cropbottom = golomb()
            End If
            ' Crop units follow the chroma sampling: 4:2:0 crops in 2x2 luma samples.
            Dim unitx As Integer = 1
            Dim unity As Integer = 2 - frameonly
            If chromaformat > 0 AndAlso separateplanes = 0 Then
                If chromaformat < 3 Then unitx = 2
                If chromaformat = 1 Then unity *= 2
            End If
            width = mbwidth * 16 - unitx * (cropleft + cropright)
            height = (2 - frameonly) * mapheight * 16 - unity * (croptop + cropbottom)
        Catch ex As IndexOutOfRangeException
            Return -1
        End Try
        Return 0
    End Function

    ''' <summary>Offset of the first SPS NAL header (type 7) after a start code, or at 0.</summary>
    Private Shared Function findsps(ByVal config() As Byte, ByVal size As Integer) As Integer
        If config Is Nothing Then Return -1
        If size > config.Length Then size = config.Length
        If size > 0 AndAlso (config(0) And 31) = 7 Then Return 0
        For i As Integer = 0 To size - 4
            If config(i) = 0 AndAlso config(i + 1) = 0 AndAlso config(i + 2) = 1 AndAlso (config(i + 3) And 31) = 7 Then Return i + 3
        Next
        Return -1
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

    ''' <summary>Unsigned Exp-Golomb code; the signed form is only skipped here.</summary>
    Private Function golomb() As Integer
        Dim zeros As Integer
        Do While bits(1) = 0
            zeros += 1
            If zeros > 31 Then Throw New IndexOutOfRangeException()
        Loop
        Return (1 << zeros) - 1 + bits(zeros)
    End Function

    Private Sub skipscalinglist(ByVal count As Integer)
        Dim lastscale As Integer = 8
        Dim nextscale As Integer = 8
        For j As Integer = 1 To count
            If nextscale <> 0 Then
                Dim code As Integer = golomb()
                Dim delta As Integer = If((code And 1) = 1, (code + 1) \ 2, -(code \ 2))
                nextscale = (lastscale + delta + 256) Mod 256
            End If
            If nextscale <> 0 Then lastscale = nextscale
        Next
    End Sub

End Class
