''' <summary>What the update thread runs: the updater program and its command line.</summary>
Public Class cUpdateState
    Public executable As String
    Public cmdline As String
End Class
