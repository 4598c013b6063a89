''' <summary>
''' Joins and splits the program's lists. Level 0 separates the fields of one item, level 1
''' separates items; a level 0 list may sit inside a level 1 item.
''' </summary>
Public Module mStrings

    Private ReadOnly separators() As Char = {ChrW(&H1F), ChrW(&H1E)}

    Public Function AJoin(ByVal level As Integer, ByVal ParamArray parts() As String) As String
        Return String.Join(separators(level), parts)
    End Function

    ''' <summary>The inverse of AJoin; an empty text gives no items.</summary>
    Public Function ASplit(ByVal level As Integer, ByVal text As String) As String()
        If String.IsNullOrEmpty(text) Then Return New String() {}
        Return text.Split(separators(level))
    End Function

    Public Function AReplace(ByVal source As String, ByVal find As String, ByVal replacement As String, ByVal ignorecase As Boolean, ByVal wholeword As Boolean) As String
        If String.IsNullOrEmpty(source) OrElse String.IsNullOrEmpty(find) Then Return source
        Dim pattern As String = Text.RegularExpressions.Regex.Escape(find)
        If wholeword Then pattern = "\b" & pattern & "\b"
        Dim options As Text.RegularExpressions.RegexOptions = If(ignorecase, Text.RegularExpressions.RegexOptions.IgnoreCase, Text.RegularExpressions.RegexOptions.None)
        Return Text.RegularExpressions.Regex.Replace(source, pattern, replacement.Replace("$", "$$"), options)
    End Function

End Module
