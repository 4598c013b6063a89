''' <summary>
''' One SQLite database file. Statements run one at a time: a call from another thread waits until
''' the running statement ends, and an atomic block (EnsureAtomicStart to EnsureAtomicStop) keeps
''' every other thread out until the block ends. Blocks nest; the outermost pair is one transaction,
''' rolled back as a whole when any statement inside it failed. A failed statement returns False or
''' an empty result set; it throws nothing.
''' </summary>
Public Class cASQLData

    ''' <summary>
    ''' Receives the rows of a RunResult query instead of the result set. It is not named
    ''' cProgressCallback: that name is imported as a type (Imports ...cASQLData.cProgressCallback),
    ''' and VB imports no delegate.
    ''' </summary>
    Public Delegate Sub cDataCallback(ByVal row As String())

    Private ReadOnly locker As New Object
    Private ReadOnly statements As New Dictionary(Of Integer, String)
    Private connection As SqliteConnection
    Private atomicdepth As Integer
    Private atomicfailed As Boolean

    ''' <summary>Opens the database file, creating it when it does not exist.</summary>
    Public Function Open(ByVal path As String) As Boolean
        SyncLock locker
            Close()
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = path
            Try
                connection = New SqliteConnection(builder.ConnectionString)
                connection.Open()
                Return True
            Catch ex As Exception
                Trace.WriteLine("ASQL open " & path & ": " & ex.Message)
                connection = Nothing
                Return False
            End Try
        End SyncLock
    End Function

    Public Sub Close()
        SyncLock locker
            If connection IsNot Nothing Then
                connection.Dispose()
                connection = Nothing
            End If
        End SyncLock
    End Sub

    Public Sub EnsureAtomicStart()
        Threading.Monitor.Enter(locker)
        atomicdepth += 1
        If atomicdepth = 1 Then
            atomicfailed = False
            execute("BEGIN", Nothing)
        End If
    End Sub

    Public Sub EnsureAtomicStop()
        If Not Threading.Monitor.IsEntered(locker) OrElse atomicdepth = 0 Then Return
        If atomicdepth = 1 Then
            If atomicfailed OrElse Not execute("COMMIT", Nothing) Then execute("ROLLBACK", Nothing)
        End If
        atomicdepth -= 1
        Threading.Monitor.Exit(locker)
    End Sub

    ''' <summary>Registers the SQL of a numbered statement; its ? marks take the arguments in order.</summary>
    Public Sub PrepareQuery(ByVal statement As Integer, ByVal sql As String)
        SyncLock locker
            statements(statement) = sql
        End SyncLock
    End Sub

    Public Function RunOnce(ByVal sql As String) As Boolean
        Return execute(sql, Nothing)
    End Function

    Public Function RunOnce(ByVal statement As Integer, ByVal ParamArray args() As Object) As Boolean
        Return execute(getstatement(statement), args)
    End Function

    ''' <summary>
    ''' Runs a query. Of the rows it gives, offset are skipped and count (0 for all) are kept; the
    ''' total count of the result is the number of rows the query gave. With a callback, the kept
    ''' rows go to the callback and the result set holds none.
    ''' </summary>
    Public Function RunResult(ByVal sql As String, Optional ByVal offset As Integer = 0, Optional ByVal count As Integer = 0, Optional ByVal callback As cDataCallback = Nothing) As cASQLResultSet
        Return query(sql, offset, count, callback, Nothing)
    End Function

    ''' <remarks>VB declares no Optional beside a ParamArray; these attributes make offset, count and
    ''' callback optional for the callers all the same, as in RunResult(1010, , , , day, ...).</remarks>
    Public Function RunResult(ByVal statement As Integer, <Runtime.InteropServices.Optional, Runtime.InteropServices.DefaultParameterValue(0)> ByVal offset As Integer, <Runtime.InteropServices.Optional, Runtime.InteropServices.DefaultParameterValue(0)> ByVal count As Integer, <Runtime.InteropServices.Optional, Runtime.InteropServices.DefaultParameterValue(Nothing)> ByVal callback As cDataCallback, ByVal ParamArray args() As Object) As cASQLResultSet
        Return query(getstatement(statement), offset, count, callback, args)
    End Function

    Private Function getstatement(ByVal statement As Integer) As String
        Dim sql As String = Nothing
        SyncLock locker
            statements.TryGetValue(statement, sql)
        End SyncLock
        Return sql
    End Function

    Private Function execute(ByVal sql As String, ByVal args() As Object) As Boolean
        SyncLock locker
            Try
                Using command As SqliteCommand = createcommand(sql, args)
                    command.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                failed(sql, ex)
                Return False
            End Try
        End SyncLock
    End Function

    Private Function query(ByVal sql As String, ByVal offset As Integer, ByVal count As Integer, ByVal callback As cDataCallback, ByVal args() As Object) As cASQLResultSet
        SyncLock locker
            Try
                Using command As SqliteCommand = createcommand(sql, args), reader As SqliteDataReader = command.ExecuteReader()
                    Dim result As New cASQLResultSet(reader.FieldCount)
                    Dim index As Integer = 0
                    While reader.Read()
                        If index >= offset AndAlso (count <= 0 OrElse index < offset + count) Then
                            Dim row(reader.FieldCount - 1) As String
                            For i As Integer = 0 To row.Length - 1
                                row(i) = totext(reader.GetValue(i))
                            Next
                            If callback Is Nothing Then result.AddRecord(row) Else callback(row)
                        End If
                        index += 1
                    End While
                    If callback Is Nothing Then result.SetTotalCount(index)
                    Return result
                End Using
            Catch ex As Exception
                failed(sql, ex)
                Return New cASQLResultSet(0)
            End Try
        End SyncLock
    End Function

    Private Function createcommand(ByVal sql As String, ByVal args() As Object) As SqliteCommand
        If sql Is Nothing Then Throw New ArgumentException("no such statement")
        Dim command As SqliteCommand = connection.CreateCommand()
        command.CommandText = sql
        If args IsNot Nothing Then
            For Each arg As Object In args
                command.Parameters.Add(New SqliteParameter() With {.Value = arg})
            Next
        End If
        Return command
    End Function

    Private Sub failed(ByVal sql As String, ByVal ex As Exception)
        If atomicdepth > 0 Then atomicfailed = True
        Trace.WriteLine("ASQL " & sql & ": " & ex.Message)
    End Sub

    Private Shared Function totext(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
