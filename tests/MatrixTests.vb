Imports System.IO
Imports System.Net.Sockets
Imports Xunit
Imports atscommon
Imports atsasqlnet
Imports atsnet
Imports atstiming
Imports zalvatra

''' <summary>A camera parser of device 1 that hands on the samples a test gives it.</summary>
Friend Class cFeedParser
    Inherits priraren.cMJPEGParser

    ''' <summary>
    ''' Set by Attach and cleared by Detach, so a test can tell whether the matrix asked the parser
    ''' to start: opening a unicast or recording stream must turn it from False to True.
    ''' </summary>
    Public attached As Boolean

    Public Sub New()
        MyBase.New("127.0.0.1", "", "", 0, 0, 1, 1, 0, Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Passes a test-built sample to firesample with 1 as its first argument, so samples reach the
    ''' matrix with no camera connection at all.
    ''' </summary>
    Public Sub Feed(ByVal sample As cSample)
        firesample(1, sample)
    End Sub

    Public Overrides Sub Attach()
        attached = True
    End Sub

    Public Overrides Sub Detach()
        attached = False
    End Sub

    Public Overrides Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)
    End Sub

    Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
    End Sub
End Class

Public Class MatrixTests

    Private timer As New cTimer
    Private parser As New cFeedParser
    Private matrix As New cMatrix(0, Path.GetTempPath(), Nothing)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh matrix whose
    ''' channel 1 is wired to the feed parser.
    ''' </summary>
    Public Sub New()
        matrix.timer = timer
        matrix.netmanager = New cNetManager
        matrix.OpenChannel(1, False)
        matrix.SetVideoParserReference(1, parser)
    End Sub

    <Fact>
    Public Sub UnicastViewerGetsSamplesThinnedToItsFrameRate()
        Dim client As Socket = Nothing
        Assert.Equal(0, matrix.AddConnectionEx(cRecorderSetup.connectpair(client)))
        Dim id As Long = BitConverter.ToInt64(cRecorderSetup.readexact(client, 8), 0)
        Assert.False(parser.attached)
        matrix.OpenUnicastStream(1, id, 2, 0)
        Assert.True(parser.attached)

        ' Ten frames a second for a second, and one more: at two frames a second, 0, 5 and 10 go out.
        Dim start As Long = timer.GetRelativeTimeStamp()
        ' The timestamp step of 1000000 in 100-ns units is 0.1 s. Eleven frames at 0 to 1.0 s,
        ' thinned to 2 frames a second, leave frames 0, 5 and 10.
        For i As Integer = 0 To 10
            parser.Feed(cRecorderSetup.makesample(1, 0, start + i * 1000000L, CByte(i)))
        Next
        For Each expected As Byte In New Byte() {0, 5, 10}
            ' Each sample is 128 bytes (see the mediasize check below). Its last byte carries the
            ' number given to makesample, so the reads must come in the order 0, 5, 10.
            Assert.Equal(expected, cRecorderSetup.receive(client)(127))
        Next
        matrix.Close()
    End Sub

    <Fact>
    Public Sub RecordingStreamHandsSamplesAndEventsToTheRecorder()
        Dim setup As New cRecorderSetup
        ' FILETIME counts 100-ns ticks. The step of 5000000 is half a second, so the three samples
        ' fall at t0, t0+0.5 s and t0+1 s, the span the query below asks for.
        Dim t0 As Long = New Date(2024, 6, 1, 10, 0, 10, DateTimeKind.Utc).ToFileTimeUtc()
        matrix.recorders = New privaza.cMediaRecorder() {setup.recorder}
        ' The 7 and "motion" given here are the values the recorder's rows must return in columns
        ' 1 and 3 below.
        matrix.UpdateRecordStream(0, 1, 0, 7, 1, "motion", True, 0, False, 0, False)
        Assert.True(parser.attached)
        For i As Integer = 0 To 2
            parser.Feed(cRecorderSetup.makesample(1, t0 + i * 5000000L, 0, CByte(i)))
        Next
        setup.recorder.Close()
        matrix.Close()

        Dim result As cASQLResultSet = setup.data.RunResult(100, , , , 1, t0, t0 + 10000000L)
        Assert.True(result.Read())
        Assert.Equal("7", result.Item(1))
        Assert.Equal("motion", result.Item(3))
        result = setup.data.RunResult("SELECT mediasize FROM atom WHERE deviceid=1")
        Assert.True(result.Read())
        Assert.Equal(CStr(3 * (128 + 24)), result.Item(0))   ' three samples, each with its 24-byte link
        setup.remove()
    End Sub

End Class
