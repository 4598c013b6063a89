''' <summary>
''' Stand-in for JetEngineClass of JRO (Jet and Replication Objects), the Windows COM library that
''' compacts Access (.mdb) files. No package provides it and nothing else can do its work here, so
''' compaction is not supported: the caller reports it as failed (-2) and goes on without it.
''' </summary>
Public Class JetEngineClass

    Public Sub CompactDatabase(ByVal sourceconnection As String, ByVal destconnection As String)
        Throw New PlatformNotSupportedException("Compacting an Access database needs the Jet engine, which this platform lacks.")
    End Sub

End Class
