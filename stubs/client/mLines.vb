''' <summary>
''' Part of the stand-ins for the client and the administration server (no part of the program):
''' the line syntax of their input and output, and their command-line options.
''' One command a line, fields separated by " | " (a field may hold spaces; "a |  | b" has an empty
''' middle field, a line ending in " |" an empty last one). In a field a backslash starts an
''' escape: \\ a backslash, \n, \r, \t, \xHH the character HH (\x1f and \x1e are the separators of
''' the program's lists, \x7c a bar). Printed fields are escaped the same way, so a printed line can
''' be typed back. Lines of the stand-in's own begin with "# ".
''' </summary>
Module mLines

    Public Const SEPARATOR As String = " | "

    Private output As IO.TextWriter = IO.TextWriter.Synchronized(New IO.StreamWriter(Console.OpenStandardOutput(), New Text.UTF8Encoding(False)) With {.AutoFlush = True})

    Public Function OpenInput() As IO.TextReader
        Return New IO.StreamReader(Console.OpenStandardInput(), New Text.UTF8Encoding(False))
    End Function

    Public Function SplitLine(ByVal line As String) As String()
        If line.EndsWith(" |") Then line &= " "
        Return Array.ConvertAll(line.Split(New String() {SEPARATOR}, StringSplitOptions.None), AddressOf unescape)
    End Function

    ''' <summary>The fields from first on, escaped and joined; Nothing prints as an empty field.</summary>
    Public Function JoinLine(ByVal values() As String, ByVal first As Integer) As String
        Dim fields As New List(Of String)
        For i As Integer = first To values.Length - 1
            fields.Add(escape(If(values(i), "")))
        Next
        Return String.Join(SEPARATOR, fields)
    End Function

    Public Sub Print(ByVal line As String)
        output.WriteLine(line)
    End Sub

    ''' <summary>A line of the stand-in's own: "# " and the fields.</summary>
    Public Sub Note(ByVal ParamArray fields() As Object)
        Print("# " & JoinLine(Array.ConvertAll(fields, Function(f) atscomm.cConvert.ToString(f)), 0))
    End Sub

    ''' <summary>The value after name on the command line ("--port 8502"), else defaultvalue.</summary>
    Public Function GetOption(ByVal args() As String, ByVal name As String, ByVal defaultvalue As String) As String
        Dim i As Integer = Array.IndexOf(args, name)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Return defaultvalue
    End Function

    Private Function escape(ByVal text As String) As String
        Dim result As New Text.StringBuilder
        For Each c As Char In text
            Select Case c
                Case "\"c : result.Append("\\")
                Case ChrW(10) : result.Append("\n")
                Case ChrW(13) : result.Append("\r")
                Case ChrW(9) : result.Append("\t")
                Case "|"c : result.Append("\x7c")
                Case Else
                    If AscW(c) < 32 Then result.Append("\x" & AscW(c).ToString("x2")) Else result.Append(c)
            End Select
        Next
        Return result.ToString()
    End Function

    Private Function unescape(ByVal text As String) As String
        Dim result As New Text.StringBuilder
        Dim i As Integer = 0
        While i < text.Length
            Dim taken As Integer = 1
            Dim c As String = text(i)
            If text(i) = "\"c AndAlso i + 1 < text.Length Then
                Dim code As Integer
                Select Case text(i + 1)
                    Case "\"c : c = "\" : taken = 2
                    Case "n"c : c = vbLf : taken = 2
                    Case "r"c : c = vbCr : taken = 2
                    Case "t"c : c = vbTab : taken = 2
                    Case "x"c
                        If i + 3 < text.Length AndAlso Integer.TryParse(text.Substring(i + 2, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, code) Then
                            c = ChrW(code) : taken = 4
                        End If
                End Select
            End If
            result.Append(c)
            i += taken
        End While
        Return result.ToString()
    End Function

End Module
