Imports System.Text.RegularExpressions

''' <summary>
''' Inline choices and the markers of the mail templates. A template holds "marker" words that
''' MailReplace fills, and optional blocks &lt;!--am7--&gt;...&lt;!--/am7--&gt; that
''' MailValidateMarker keeps when their number is the given value and removes otherwise.
''' </summary>
Public Module mCommon
    Public Function mIfS(ByVal condition As Boolean, ByVal truevalue As String, ByVal falsevalue As String) As String
        If condition Then Return truevalue
        Return falsevalue
    End Function

    Public Function mIfI(ByVal condition As Boolean, ByVal truevalue As Integer, ByVal falsevalue As Integer) As Integer
        If condition Then Return truevalue
        Return falsevalue
    End Function

    Public Sub MailReplace(ByRef text As String, ByVal marker As String, ByVal value As String)
        If text Is Nothing OrElse String.IsNullOrEmpty(marker) Then Return
        text = text.Replace(marker, If(value, ""))
    End Sub

    Public Sub MailValidateMarker(ByRef text As String, ByVal marker As String, ByVal value As Integer)
        If text Is Nothing Then Return
        Dim pattern As String = "<!--" & Regex.Escape(marker) & "(\d+)-->(.*?)<!--/" & Regex.Escape(marker) & "\1-->"
        text = Regex.Replace(text, pattern, Function(m As Match) If(m.Groups(1).Value = value.ToString(Globalization.CultureInfo.InvariantCulture), m.Groups(2).Value, ""), RegexOptions.Singleline)
    End Sub
End Module
