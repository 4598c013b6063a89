Imports System.Globalization

''' <summary>
''' Conversions between values and the text of commands, SQL and settings, independent of the
''' machine's culture. Every ToString result reads back with the matching To... function:
''' numbers in invariant form ('.' decimal point), Boolean as "1"/"0", dates as
''' yyyy-MM-ddTHH:mm:ss.fffffff. Text that does not parse gives 0 (False, Date.MinValue).
''' </summary>
Public NotInheritable Class cConvert
    ''' <summary>
    ''' Seven fraction digits hold a whole tick, so ToDate(ToString(d)) gives back the same ticks;
    ''' the Kind is not written, and the parsed date comes back unspecified.
    ''' </summary>
    Private Const DATEFORMAT As String = "yyyy-MM-ddTHH:mm:ss.fffffff"
    Private Shared ReadOnly invariant As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' The first format is the one ToString writes; the shorter forms are also accepted on input,
    ''' and "yyyy-MM-dd" alone gives midnight of that day.
    ''' </summary>
    Private Shared ReadOnly dateformats() As String = {DATEFORMAT, "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}

    ''' <summary>
    ''' Only shared members are used, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The invariant culture fixes the minus sign and digits whatever the machine's culture, so the
    ''' integer overloads read back with ToShort, ToInteger, ToLong or ToUInteger.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal value As Short) As String
        Return value.ToString(invariant)
    End Function

    Public Overloads Shared Function ToString(ByVal value As Integer) As String
        Return value.ToString(invariant)
    End Function

    Public Overloads Shared Function ToString(ByVal value As Long) As String
        Return value.ToString(invariant)
    End Function

    Public Overloads Shared Function ToString(ByVal value As UInteger) As String
        Return value.ToString(invariant)
    End Function

    Public Overloads Shared Function ToString(ByVal value As Single) As String
        Return value.ToString("R", invariant)
    End Function

    Public Overloads Shared Function ToString(ByVal value As Double) As String
        Return value.ToString("R", invariant)
    End Function

    Public Overloads Shared Function ToString(ByVal value As Boolean) As String
        Return If(value, "1", "0")
    End Function

    Public Overloads Shared Function ToString(ByVal value As Date) As String
        Return value.ToString(DATEFORMAT, invariant)
    End Function

    ''' <summary>Nothing and DBNull give ""; other values as their own overload does.</summary>
    Public Overloads Shared Function ToString(ByVal value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
        If TypeOf value Is Boolean Then Return ToString(CBool(value))
        ' An enum is written as its numeric value, so a member with value 3 gives "3", not its
        ' name.
        If TypeOf value Is [Enum] Then Return Convert.ToInt64(value, invariant).ToString(invariant)
        If TypeOf value Is Date Then Return ToString(CDate(value))
        If TypeOf value Is Double Then Return ToString(CDbl(value))
        If TypeOf value Is Single Then Return ToString(CSng(value))
        ' Other numbers, Char and String go through the invariant culture here.
        If TypeOf value Is IConvertible Then Return Convert.ToString(value, invariant)
        Return value.ToString()
    End Function

    ''' <summary>
    ''' This is the shared parser behind the integer and Boolean conversions. Strings are trimmed
    ''' and parsed as Float, so " 1e3 " gives 1000 and "-2.5" gives -2.5, while "1,000" fails.
    ''' Nothing, DBNull and values that cannot be converted give False.
    ''' </summary>
    Private Shared Function todecimal(ByVal value As Object, ByRef result As Decimal) As Boolean
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
        If TypeOf value Is String Then Return Decimal.TryParse(CStr(value).Trim(), NumberStyles.Float, invariant, result)
        If TypeOf value Is Boolean Then result = If(CBool(value), 1D, 0D) : Return True
        Try
            result = Convert.ToDecimal(value, invariant)
            Return True
        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is FormatException
            Return False
        End Try
    End Function

    Public Shared Function ToShort(ByVal value As Object) As Short
        Dim number As Decimal
        ' The range is checked before truncating toward zero, so "-2.9" gives -2 and "40000" gives
        ' 0 rather than being clamped.
        If Not todecimal(value, number) OrElse number < Short.MinValue OrElse number > Short.MaxValue Then Return 0
        Return CShort(Decimal.Truncate(number))
    End Function

    Public Shared Function ToInteger(ByVal value As Object) As Integer
        Dim number As Decimal
        If Not todecimal(value, number) OrElse number < Integer.MinValue OrElse number > Integer.MaxValue Then Return 0
        Return CInt(Decimal.Truncate(number))
    End Function

    Public Shared Function ToLong(ByVal value As Object) As Long
        Dim number As Decimal
        If Not todecimal(value, number) OrElse number < Long.MinValue OrElse number > Long.MaxValue Then Return 0
        Return CLng(Decimal.Truncate(number))
    End Function

    ''' <summary>Negative numbers keep their low 32 bits (a stored bit mask).</summary>
    Public Shared Function ToUInteger(ByVal value As Object) As UInteger
        Dim number As Decimal
        ' The lower bound is Long.MinValue, so a negative stored mask passes. "-1" becomes -1 And
        ' &HFFFFFFFF, which is 4294967295, while "4294967296" gives 0.
        If Not todecimal(value, number) OrElse number < Long.MinValue OrElse number > UInteger.MaxValue Then Return 0
        Return CUInt(CLng(Decimal.Truncate(number)) And &HFFFFFFFFL)
    End Function

    ''' <summary>"1", any other non-zero number and "true" give True.</summary>
    Public Shared Function ToBool(ByVal value As Object) As Boolean
        ' "true" in any case, with spaces trimmed, gives True. A word such as "yes" does not
        ' parse, so it gives False, and "0.5" gives True.
        If TypeOf value Is Boolean Then Return CBool(value)
        If TypeOf value Is String AndAlso String.Equals(CStr(value).Trim(), "true", StringComparison.OrdinalIgnoreCase) Then Return True
        Dim number As Decimal
        Return todecimal(value, number) AndAlso number <> 0D
    End Function

    Public Shared Function ToDouble(ByVal value As Object) As Double
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return 0
        Dim result As Double
        ' Strings use Double parsing directly rather than todecimal, so exponents beyond the
        ' Decimal range still read.
        If TypeOf value Is String Then
            If Double.TryParse(CStr(value).Trim(), NumberStyles.Float, invariant, result) Then Return result
            Return 0
        End If
        Try
            Return Convert.ToDouble(value, invariant)
        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException
            Return 0
        End Try
    End Function

    Public Shared Function ToDate(ByVal value As Object) As Date
        ' Strings must match one of dateformats exactly once trimmed; numbers, Nothing and any
        ' other text give Date.MinValue.
        If TypeOf value Is Date Then Return CDate(value)
        Dim result As Date
        If TypeOf value Is String AndAlso Date.TryParseExact(CStr(value).Trim(), dateformats, invariant, DateTimeStyles.None, result) Then Return result
        Return Date.MinValue
    End Function
End Class
