''' <summary>
''' The decoders' output: a complete BMP file image (14-byte file header, 40-byte
''' BITMAPINFOHEADER, 24-bit BGR rows bottom-up, each padded to 4 bytes), so that the bitmap
''' describes itself and can be saved or loaded as it is.
''' </summary>
Friend Module mBitmap

    Friend Const BMPHEADERSIZE As Integer = 54

    ''' <summary>Builds the bitmap from top-down BGR rows at source, stride bytes apart.</summary>
    Friend Function CreateBitmap(ByVal source As IntPtr, ByVal stride As Integer, ByVal width As Integer, ByVal height As Integer) As Byte()
        Dim rowsize As Integer = (width * 3 + 3) And Not 3
        Dim bitmap(BMPHEADERSIZE + rowsize * height - 1) As Byte
        bitmap(0) = AscW("B"c)
        bitmap(1) = AscW("M"c)
        putint(bitmap, 2, bitmap.Length)
        putint(bitmap, 10, BMPHEADERSIZE)
        putint(bitmap, 14, 40)
        putint(bitmap, 18, width)
        putint(bitmap, 22, height)
        putint(bitmap, 26, 1 Or (24 << 16))
        putint(bitmap, 34, rowsize * height)
        For y As Integer = 0 To height - 1
            Marshal.Copy(IntPtr.Add(source, y * stride), bitmap, BMPHEADERSIZE + (height - 1 - y) * rowsize, width * 3)
        Next
        Return bitmap
    End Function

    Private Sub putint(ByVal bitmap() As Byte, ByVal offset As Integer, ByVal value As Integer)
        Buffer.BlockCopy(BitConverter.GetBytes(value), 0, bitmap, offset, 4)
    End Sub

End Module
