Imports atsasqlnet
Imports atscomm
Imports Xunit

Public Class AsqlTests

    ''' <summary>
    ''' Each call opens a database file with a new random name in the temp folder, so every test
    ''' starts with its own empty table t; [group] is bracketed because GROUP is an SQL keyword.
    ''' </summary>
    Private Shared Function opendata() As cASQLData
        Dim data As New cASQLData()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Assert.True(data.Open(path))
        Assert.True(data.RunOnce("CREATE TABLE t(id INTEGER PRIMARY KEY, [group] TEXT, mask INTEGER)"))
        Return data
    End Function

    <Fact>
    Public Sub AtomicBlockRowsReadBackWithOffsetAndCount()
        Dim data As cASQLData = opendata()
        data.EnsureAtomicStart()
        For i As Integer = 1 To 5
            ' The id and group come from the current row count, so the five runs give ids 1 to 5
            ' and groups g1 to g5.
            data.RunOnce("INSERT INTO t(id,[group]) SELECT COUNT(*)+1,'g'||(COUNT(*)+1) FROM t")
        Next
        data.EnsureAtomicStop()
        ' Offset 1 skips id 1 and count 2 keeps ids 2 and 3, so row 0 holds g2 in column 1 and row
        ' 1 holds 3 in column 0.
        Dim result As cASQLResultSet = data.RunResult("SELECT id,[group] FROM t ORDER BY id", 1, 2)
        Assert.Equal(2, result.RowCount)
        Assert.True(result.Read())
        Assert.Equal("g2", result.Item(1))
        Assert.True(result.Read())
        Assert.Equal("3", result.Item(0))
        Assert.False(result.Read())
        ' The header's first field is expected to be 5, the rows the query matched, not the 2 it
        ' kept.
        Assert.Equal("5", ASplit(0, ASplit(1, result.ToString())(0))(0))
        data.Close()
    End Sub

    <Fact>
    Public Sub FailedStatementInNestedBlockRollsBackTheWholeBlock()
        Dim data As cASQLData = opendata()
        data.EnsureAtomicStart()
        Assert.True(data.RunOnce("INSERT INTO t(id) VALUES(1)"))
        data.EnsureAtomicStart()
        ' The table does not exist, so this fails inside the inner block; after both stops the
        ' outer insert of id 1 must be gone too, while a later insert outside any block stays.
        Assert.False(data.RunOnce("INSERT INTO missing(id) VALUES(2)"))
        data.EnsureAtomicStop()
        data.EnsureAtomicStop()
        Assert.Equal(0, data.RunResult("SELECT id FROM t").RowCount)
        Assert.True(data.RunOnce("INSERT INTO t(id) VALUES(3)"))
        Assert.Equal(1, data.RunResult("SELECT id FROM t").RowCount)
        data.Close()
    End Sub

    <Fact>
    Public Sub NumberedStatementsBindTheirArguments()
        Dim data As cASQLData = opendata()
        data.PrepareQuery(1, "INSERT INTO t(id,[group],mask) VALUES(?,?,?)")
        data.PrepareQuery(2, "SELECT [group],mask FROM t WHERE id=?")
        ' The arguments bind to the placeholders in order: a Short, a string whose quote and
        ' semicolon must be stored as text, and a UInteger above Int32.MaxValue.
        Assert.True(data.RunOnce(1, CShort(7), "O'Brien; DROP TABLE t", 2147483648UI))
        Dim result As cASQLResultSet = data.RunResult(2, , , , 7)
        Assert.True(result.Read())
        Assert.Equal("O'Brien; DROP TABLE t", result.Item(0))
        Assert.Equal("2147483648", result.Item(1))
        ' Statement 3 was never prepared, so running it reports failure.
        Assert.False(data.RunOnce(3))
        data.Close()
    End Sub

    <Fact>
    Public Sub ResultSetTextSplitsBackAndUpdateRecordFolds()
        Dim result As New cASQLResultSet(3)
        result.AddRecord(New String() {"1", "2", "5"})
        ' The expected text shows an update folding into the stored field instead of replacing it:
        ' 5 with 2147483648 gives 2147483653, and 0140 with 0305 gives 0345, leading zero kept.
        result.UpdateRecord(New String() {"1", "2", "2147483648"}, 1, 2)
        result.AddRecord(New String() {"2", "2", "0140"})
        result.UpdateRecord(New String() {"2", "2", "0305"}, 2, 2)
        Dim items() As String = ASplit(1, result.ToString())
        Assert.Equal(New String() {"2", "3"}, ASplit(0, items(0)))
        Assert.Equal(New String() {"1", "2", "2147483653"}, ASplit(0, items(1)))
        Assert.Equal(New String() {"2", "2", "0345"}, ASplit(0, items(2)))
    End Sub

End Class
