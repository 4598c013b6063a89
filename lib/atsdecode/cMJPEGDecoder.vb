''' <summary>Decodes JPEG samples (the payload from offset to size) into bitmaps (see mBitmap).</summary>
Public Class cMJPEGDecoder

    ''' <summary>Returns the bitmap and its size, or Nothing when the data is no image.</summary>
    Public Function DecodeMJPEGSample(ByVal offset As Integer, ByVal data() As Byte, ByVal size As Integer, ByRef width As Integer, ByRef height As Integer) As Byte()
        If size <= offset Then Return Nothing
        Try
            Using stream As New IO.MemoryStream(data, offset, size - offset, False), image As New Drawing.Bitmap(stream)
                Dim bits As Drawing.Imaging.BitmapData = image.LockBits(New Drawing.Rectangle(0, 0, image.Width, image.Height), Drawing.Imaging.ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format24bppRgb)
                Try
                    width = image.Width
                    height = image.Height
                    Return CreateBitmap(bits.Scan0, bits.Stride, width, height)
                Finally
                    image.UnlockBits(bits)
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub Close()
    End Sub

End Class
