''' <summary>
''' Rows of text values, read one at a time with Read and Item. ToString is the form sent to clients:
''' AJoin level 1 of a head item and one item per row; the head is AJoin level 0 of the total count
''' and the column count, a row AJoin level 0 of its values. ASplit level 1, then level 0, gives them
''' back.
''' </summary>
Public Class cASQLResultSet

    Private ReadOnly columns As Integer
    Private ReadOnly records As New List(Of String())
    Private position As Integer = -1
    Private totalcount As Integer

    Public Sub New(ByVal columns As Integer)
        Me.columns = columns
    End Sub

    Public ReadOnly Property ColumnCount As Integer
        Get
            Return columns
        End Get
    End Property

    Public ReadOnly Property RowCount As Integer
        Get
            Return records.Count
        End Get
    End Property

    ''' <summary>Moves to the next row; False when there is none.</summary>
    Public Function Read() As Boolean
        If position < records.Count Then position += 1
        Return position < records.Count
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return records(position)(index)
        End Get
    End Property

    ''' <summary>Adds a copy of the values as the last row, and counts it in the total count.</summary>
    Public Sub AddRecord(ByVal values() As String)
        records.Add(CType(values.Clone(), String()))
        totalcount += 1
    End Sub

    ''' <summary>
    ''' Folds the values into the last row, from column first on: mode 1 ORs them as integers (the
    ''' hour bitmasks of stat), mode 2 ORs them digit by digit as hex text (the minute strings of
    ''' statex). With no row yet, the values are added.
    ''' </summary>
    Public Sub UpdateRecord(ByVal values() As String, ByVal mode As Integer, ByVal first As Integer)
        If records.Count = 0 Then
            AddRecord(values)
            Return
        End If
        Dim last() As String = records(records.Count - 1)
        For i As Integer = first To Math.Min(last.Length, values.Length) - 1
            Select Case mode
                Case 1
                    last(i) = (tolong(last(i)) Or tolong(values(i))).ToString(Globalization.CultureInfo.InvariantCulture)
                Case 2
                    last(i) = orhex(If(last(i), ""), If(values(i), ""))
            End Select
        Next
    End Sub

    Public Sub SetTotalCount(ByVal count As Integer)
        totalcount = count
    End Sub

    Public Overrides Function ToString() As String
        Dim items(records.Count) As String
        items(0) = AJoin(0, totalcount.ToString(Globalization.CultureInfo.InvariantCulture), columns.ToString(Globalization.CultureInfo.InvariantCulture))
        For i As Integer = 0 To records.Count - 1
            items(i + 1) = AJoin(0, records(i))
        Next
        Return AJoin(1, items)
    End Function

    Private Shared Function tolong(ByVal text As String) As Long
        Dim value As Long
        Long.TryParse(text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value)
        Return value
    End Function

    Private Shared Function orhex(ByVal a As String, ByVal b As String) As String
        Const digits As String = "0123456789ABCDEF"
        Dim result(Math.Max(a.Length, b.Length) - 1) As Char
        For i As Integer = 0 To result.Length - 1
            Dim x As Integer = If(i < a.Length, Math.Max(0, digits.IndexOf(Char.ToUpperInvariant(a(i)))), 0)
            Dim y As Integer = If(i < b.Length, Math.Max(0, digits.IndexOf(Char.ToUpperInvariant(b(i)))), 0)
            result(i) = digits(x Or y)
        Next
        Return New String(result)
    End Function

End Class
