''' <summary>
''' contains information to access mediafiles stored in the temporary / permanent file-locations.
''' </summary>
Public Class cEdgeRecording

  Public id As String
  Public starttime As DateTime
  Public stoptime As DateTime
  ''' <summary>
  ''' 100 ns FILETIME ticks in UTC; starttime and stoptime are derived from them.
  ''' </summary>
  Public starttimestamp As Int64
  Public stoptimestamp As Int64

End Class
