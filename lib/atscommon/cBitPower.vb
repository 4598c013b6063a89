''' <summary>
''' Big-endian (network order) reads and writes of 16- and 32-bit values in byte arrays.
''' </summary>
Public Class cBitPower
    ''' <summary>
    ''' Big-endian: bytes &amp;H12 &amp;H34 at offset give &amp;H1234, so the result lies in
    ''' 0..65535.
    ''' </summary>
    Public Shared Function FastConvert2(ByVal data As Byte(), ByVal offset As Integer) As Integer
        Return (CInt(data(offset)) << 8) Or data(offset + 1)
    End Function

    ''' <summary>
    ''' Widening each byte with CUInt before shifting keeps the top byte from overflowing an
    ''' Integer.
    ''' </summary>
    Public Shared Function FastConvert4(ByVal data As Byte(), ByVal offset As Integer) As UInteger
        Return (CUInt(data(offset)) << 24) Or (CUInt(data(offset + 1)) << 16) Or (CUInt(data(offset + 2)) << 8) Or data(offset + 3)
    End Function

    ''' <summary>
    ''' Only the low 16 bits of value are stored, and FastConvert2 reads them back unsigned, so -1
    ''' returns as 65535.
    ''' </summary>
    Public Shared Sub FastConvertBack2(ByVal data As Byte(), ByVal offset As Integer, ByVal value As Integer)
        data(offset) = CByte((value >> 8) And &HFF)
        data(offset + 1) = CByte(value And &HFF)
    End Sub

    Public Shared Sub FastConvertBack4(ByVal data As Byte(), ByVal offset As Integer, ByVal value As UInteger)
        data(offset) = CByte((value >> 24) And &HFFUI)
        data(offset + 1) = CByte((value >> 16) And &HFFUI)
        data(offset + 2) = CByte((value >> 8) And &HFFUI)
        data(offset + 3) = CByte(value And &HFFUI)
    End Sub
End Class
