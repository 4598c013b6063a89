Partial Public Class cAxisEdgeStorage

  ''' <summary>
  ''' Reads an Axis recording time, ISO 8601 in UTC such as 2012-01-02T03:04:05.123456Z, into a UTC
  ''' DateTime. False for empty or unreadable text, as the stop time of a running recording is.
  ''' </summary>
  Private Function parsedatetimevalue(ByVal value As String, ByRef result As DateTime) As Boolean
    Return DateTime.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, result)
  End Function

End Class
