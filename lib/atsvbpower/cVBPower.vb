''' <summary>Fast helpers on byte buffers.</summary>
Public Class cVBPower

    ''' <summary>
    ''' The index of the first occurrence of pattern in data at or after start, or -1. With a
    ''' maxlength above 0 only the maxlength bytes from start are searched (the whole pattern must
    ''' lie within them); 0 searches to the end of data.
    ''' </summary>
    Public Shared Function FastByteIndexOf(ByVal data() As Byte, ByVal start As Integer, ByVal pattern() As Byte, ByVal maxlength As Integer) As Integer
        If data Is Nothing OrElse pattern Is Nothing OrElse pattern.Length = 0 OrElse start < 0 Then Return -1
        Dim limit As Integer = data.Length
        If maxlength > 0 AndAlso CLng(start) + maxlength < limit Then limit = start + maxlength
        Dim last As Integer = limit - pattern.Length
        Dim first As Byte = pattern(0)
        Dim i As Integer = start
        Do While i <= last
            i = Array.IndexOf(data, first, i, last - i + 1)
            If i < 0 Then Return -1
            Dim j As Integer = 1
            Do While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            Loop
            If j = pattern.Length Then Return i
            i += 1
        Loop
        Return -1
    End Function

    Public Shared Sub FastZeroMemory(ByVal data() As Byte, ByVal start As Integer, ByVal count As Integer)
        Array.Clear(data, start, count)
    End Sub

End Class
