Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit
Imports atscommon
Imports atsasqlnet
Imports atsnet
Imports atstiming
Imports privaza

''' <summary>A recorder on a media store in a fresh folder, with its two databases.</summary>
Friend Class cRecorderSetup
    ''' <summary>
    ''' Each setup gets its own folder named by a new GUID, and the path ends in a separator so file
    ''' and folder names can simply be appended to it.
    ''' </summary>
    Public root As String = Path.Combine(Path.GetTempPath(), "rec_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' The control and data databases stay open for the whole setup and are closed only by remove,
    ''' after the recorder is closed.
    ''' </summary>
    Public control As New cASQLData
    Public data As New cASQLData
    ''' <summary>
    ''' This field is replaced by every newrecorder call, so the previous recorder must be closed
    ''' before a new one is made, as reopen does.
    ''' </summary>
    Public recorder As cMediaRecorder
    ''' <summary>
    ''' The same map engine is handed to every recorder this setup opens.
    ''' </summary>
    Public mapengine As New cAtomMapEngine
    ''' <summary>The smallest store: 1 GiB.</summary>
    Public Const STORESIZE As Long = 1L << 30

    ''' <summary>
    ''' The order matters: create the folder, open both databases, prepare their tables, open a
    ''' recorder on them, create the store, and only then start recording.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(root)
        control.Open(root & "control.db")
        data.Open(root & "data.db")
        cMediaRecorder.PrepareDatabases(control, data)
        ' newrecorder assigns the recorder field, so Start on the next line runs on the recorder
        ' that has just created the store.
        Assert.Equal(0, newrecorder().CreateMediaStore(root & "store" & Path.DirectorySeparatorChar, STORESIZE, 0, False))
        recorder.Start()
    End Sub

    Public Function newrecorder() As cMediaRecorder
        recorder = New cMediaRecorder(1, New cTimer, 0, "")
        ' Without this handler the timestamps of test samples would go unconfirmed; confirm
        ' accepts every one.
        AddHandler recorder.VerifyTimestamp, AddressOf confirm
        ' Recorder atoms go to their own folder under root, beside the store and the databases.
        Assert.Equal(0, recorder.Open(control, data, root & "atoms" & Path.DirectorySeparatorChar, New Byte(15) {}, mapengine))
        Return recorder
    End Function

    ''' <summary>Closing drains the queue; the store is then opened again by a new recorder.</summary>
    Public Sub reopen()
        recorder.Close()
        ' The new recorder opens the existing store instead of creating it, with the same path and
        ' size the constructor used.
        Assert.Equal(0, newrecorder().OpenMediaStore(root & "store" & Path.DirectorySeparatorChar, STORESIZE, 0, False))
    End Sub

    ''' <summary>Closes the databases and deletes the folder, once the recorder is closed.</summary>
    Public Sub remove()
        control.Close()
        data.Close()
        ' The delete is recursive and takes the databases, atoms and store folders with it.
        Directory.Delete(root, True)
    End Sub

    Private Sub confirm(ByVal id As Integer, ByVal deviceid As Short, ByVal mediatype As MediaTypeEnum, ByVal timestamp As Long, ByRef valid As Boolean)
        ' valid is passed ByRef, so setting it here is how the handler answers the recorder.
        valid = True
    End Sub

    ''' <summary>A JPEG sample whose payload is its number repeated.</summary>
    Public Shared Function makesample(ByVal deviceid As Short, ByVal timestamp As Long, ByVal relative As Long, ByVal number As Byte) As cSample
        ' The 28-byte header (indices 0 to 27) is exactly what receive reads before the payload.
        Dim header(27) As Byte
        header(0) = &HCC : header(1) = &HCC : header(2) = 1
        ' The device id is 2 bytes at offset 4, the timestamp 8 bytes at 6, the total size 4 bytes
        ' at 14, and the relative time 8 bytes at 18.
        Buffer.BlockCopy(BitConverter.GetBytes(deviceid), 0, header, 4, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(timestamp), 0, header, 6, 8)
        ' The total size of 128 includes the header, so the payload is 100 bytes.
        Buffer.BlockCopy(BitConverter.GetBytes(128), 0, header, 14, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(relative), 0, header, 18, 8)
        Dim sample As cSample = cSample.FromHeader(header, True, 0)
        ' Bytes 28 to 127 all hold number, so byte 127 tells which sample arrived; for example,
        ' makesample(3, t, 0, 2) ends in 2.
        For i As Integer = 28 To 127
            sample.samplebuffer(i) = number
        Next
        Return sample
    End Function

    ''' <summary>A media sender writing to a loopback socket; client is the viewer's end.</summary>
    Public Shared Function viewer(ByRef client As Socket) As cMediaSender
        ' The sender writes on the server end returned by connectpair, while the caller reads from
        ' client.
        viewer = New cNetManager().CreateTCPSender(connectpair(client), True, 1, Nothing)
    End Function

    ''' <summary>A loopback connection: client is one end, the other is returned.</summary>
    Public Shared Function connectpair(ByRef client As Socket) As Socket
        ' Port 0 lets the system choose a free port, which is then read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' A 10-second receive timeout makes a missing sample fail the test with a SocketException
        ' instead of hanging it.
        client.ReceiveTimeout = 10000
        client.Connect(CType(listener.LocalEndpoint, IPEndPoint))
        connectpair = listener.AcceptSocket()
        ' Stopping the listener does not affect the socket already accepted.
        listener.Stop()
    End Function

    ''' <summary>The next sample the viewer gets, header and payload; 28 bytes for the end marker.</summary>
    Public Shared Function receive(ByVal client As Socket) As Byte()
        Dim header As Byte() = readexact(client, 28)
        ' The size at offset 14 counts the header itself: a 128-byte sample leaves 100 bytes to
        ' read, and an end marker of size 28 leaves 0, so the result is 28 bytes.
        Dim rest As Byte() = readexact(client, BitConverter.ToInt32(header, 14) - 28)
        Return header.Concat(rest).ToArray()
    End Function

    Public Shared Function readexact(ByVal socket As Socket, ByVal count As Integer) As Byte()
        ' With count 0 the array is empty and the loop never runs.
        Dim result(count - 1) As Byte
        Dim offset As Integer = 0
        While offset < count
            ' Receive may return fewer bytes than asked, so the loop keeps reading until count
            ' bytes have arrived; a return of 0 means the peer closed the connection.
            Dim n As Integer = socket.Receive(result, offset, count - offset, SocketFlags.None)
            If n = 0 Then Throw New IOException("closed")
            offset += n
        End While
        Return result
    End Function
End Class

Public Class RecorderTests

    ' 10:00:10 UTC, 10 s into a 2-minute atom; samples follow every 0.5 s.
    Private Shared ReadOnly t0 As Long = New Date(2024, 6, 1, 10, 0, 10, DateTimeKind.Utc).ToFileTimeUtc()
    ''' <summary>
    ''' Timestamps are file times in 100 ns ticks, so 5,000,000 is 0.5 s and 10,000,000 elsewhere is
    ''' one second.
    ''' </summary>
    Private Const SPACING As Long = 5000000

    ''' <summary>
    ''' The function queues count samples for device 3 at t0 + i × SPACING, each with payload i, and
    ''' returns False at the first nonzero result; reopen then hands the store to a fresh recorder
    ''' so reads see what was written.
    ''' </summary>
    Private Shared Function record(ByVal setup As cRecorderSetup, ByVal count As Integer) As Boolean
        For i As Integer = 0 To count - 1
            If setup.recorder.QueueSample(cRecorderSetup.makesample(3, t0 + i * SPACING, 0, CByte(i))) <> 0 Then Return False
        Next
        setup.reopen()
        Return True
    End Function

    <Fact>
    Public Sub StoredSamplesAreReadBackBySampleAndInTimeOrder()
        Dim setup As New cRecorderSetup
        Assert.True(record(setup, 5))
        Dim client As Socket = Nothing
        ' The load covers t0 to t0 + 60 s for device 3, and viewer sets client to the end the test
        ' reads from.
        setup.recorder.Load(0, 3, t0, t0 + 60 * 10000000L, mediatimelapse.INPUT_NONE, cRecorderSetup.viewer(client), 0)
        For i As Integer = 0 To 4
            Dim sample As Byte() = cRecorderSetup.receive(client)
            Assert.Equal(t0 + i * SPACING, BitConverter.ToInt64(sample, 6))
            Assert.Equal(CByte(i), sample(127))
        Next
        ' After the five samples, an end marker follows: a 28-byte header with no payload.
        Assert.Equal(28, cRecorderSetup.receive(client).Length)

        ' A single frame: the first at or after the time asked for.
        setup.recorder.LoadSample(0, 3, t0 + 2 * SPACING - 1, mediaoptimizelow.SAMPLE, 1, cRecorderSetup.viewer(client), 1, 0)
        ' The request time is one tick before sample 2, so sample 2 is the first at or after it.
        Assert.Equal(CByte(2), cRecorderSetup.receive(client)(127))
        setup.recorder.Close()
        setup.remove()
    End Sub

    ''' <summary>The stat hour of t0: bit 0 for its recorded 2-minute block, bit 31 for a bookmark.</summary>
    Private Shared Function hour10(ByVal setup As cRecorderSetup) As String
        Dim result As cASQLResultSet = setup.control.RunResult("SELECT h10 FROM stat WHERE deviceid=3")
        Assert.True(result.Read())
        Return result.Item(0)
    End Function

    <Fact>
    Public Sub BookmarkIsWrittenOnRecordedTimeAndDeleted()
        Dim setup As New cRecorderSetup
        Assert.True(record(setup, 2))
        Dim recorder As cMediaRecorder = setup.recorder
        ' The time t0 + 1 h has no recording, so the bookmark is refused with -1.
        Assert.Equal(-1, recorder.WriteBookmark(1, 3, t0 + 3600 * 10000000L, 7, "x", ""))
        ' Here the new id is 1, the same id DeleteBookmark uses below; after the write the next id
        ' is 2.
        Assert.Equal(0, recorder.WriteBookmark(recorder.GetNewBookmarkId(), 3, t0 + SPACING, 7, "door's open", "d"))
        Assert.Equal(2L, recorder.GetNewBookmarkId())
        ' 2147483649 is 2^31 + 1, the bookmark bit plus the bit of the recorded block.
        Assert.Equal("2147483649", hour10(setup))

        Assert.Equal(0, recorder.DeleteBookmark(1, 3, t0 + SPACING))
        Assert.Equal(1L, recorder.GetNewBookmarkId())
        ' The next id returns to 1, and the hour keeps only bit 0 for the recording.
        Assert.Equal("1", hour10(setup))
        recorder.Close()
        setup.remove()
    End Sub

    <Fact>
    Public Sub BackupWritesTheTimeRangeToAnAtsFile()
        Dim setup As New cRecorderSetup
        Assert.True(record(setup, 4))
        ' The range starts at the second sample; cBackupTask takes local time, so the UTC file
        ' time is converted.
        Dim task As New cBackupTask(1, 1, setup.root & "backup", "", 3, 0, Date.FromFileTimeUtc(t0 + SPACING).ToLocalTime(), 60, 0, 0)
        Dim done As New ManualResetEvent(False)
        ' The callback signals the event, and the test waits up to 10 s for the backup to finish.
        task.taskcallback = Sub(t) done.Set()
        setup.recorder.Backup(task)
        Assert.True(done.WaitOne(10000))

        Dim file As Byte() = IO.File.ReadAllBytes(task.GetFolder() & task.GetFile())
        ' The file's folder sits two levels below backup\S1\3.
        Assert.Equal(Path.Combine(setup.root & "backup", "S1", "3"), Path.GetDirectoryName(Path.GetDirectoryName(task.GetFolder())))
        Assert.Equal(3, BitConverter.ToInt32(file, 4))
        ' The file is a 16-byte head followed by the three 128-byte samples from t0 + SPACING
        ' onward, out of the four recorded.
        Assert.Equal(16 + 3 * 128, file.Length)
        Assert.Equal(t0 + SPACING, BitConverter.ToInt64(file, 16 + 6))
        setup.recorder.Close()
        setup.remove()
    End Sub

    <Fact>
    Public Sub RemovedStoreStartsAfreshInANewOne()
        Dim setup As New cRecorderSetup
        Assert.Equal(0, setup.recorder.QueueSample(cRecorderSetup.makesample(3, t0, 0, 1)))
        ' The test polls for up to 5 s until an atom row exists, so the first sample is written to
        ' the first store before that store is removed.
        Assert.True(SpinWait.SpinUntil(Function() setup.data.RunResult("SELECT atomid FROM atom").Read(), 5000))
        setup.recorder.RemoveMediaStore()
        Assert.Equal(0, setup.recorder.CreateMediaStore(setup.root & "store2" & Path.DirectorySeparatorChar, cRecorderSetup.STORESIZE, 0, False))
        setup.recorder.QueueSample(cRecorderSetup.makesample(3, t0 + SPACING, 0, 2))
        setup.recorder.Close()
        ' Close drained the queue, so sample 2 is in store2 when a new recorder opens it.
        Assert.Equal(0, setup.newrecorder().OpenMediaStore(setup.root & "store2" & Path.DirectorySeparatorChar, cRecorderSetup.STORESIZE, 0, False))

        Dim client As Socket = Nothing
        setup.recorder.Load(0, 3, t0, t0 + 60 * 10000000L, mediatimelapse.INPUT_NONE, cRecorderSetup.viewer(client), 0)
        ' Only sample 2 comes back, because sample 1 went with the removed store; the end marker
        ' follows.
        Assert.Equal(CByte(2), cRecorderSetup.receive(client)(127))
        Assert.Equal(28, cRecorderSetup.receive(client).Length)
        setup.recorder.Close()
        setup.remove()
    End Sub

End Class
