Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports atsasqlnet
Imports atscomm
Imports atscommon
Imports privaza
Imports Xunit

''' <summary>
''' The service with four Axis MJPEG cameras, all on camera stand-ins: 1 recorded by schedule (this
''' quarter and the next of today's weekday), 2 on its input 1 with pre-alarm, 3 on manual
''' recording, 4 with edge storage (its stand-in replays on 554). Media store 1 holds recorder 1 with
''' a limit of one hour and, as a system running before would, an atom of device 1 three hours old.
''' </summary>
Public Class RecordingFixture
    Inherits ServiceHost

    ''' <summary>
    ''' Devices 1 to 3 connect to CameraPort and device 4 to EdgePort.
    ''' </summary>
    Public CameraPort, EdgePort As Integer
    ''' <summary>
    ''' EdgeStart is taken just before the edge camera starts; the edge test loads from 2 s after
    ''' it.
    ''' </summary>
    Public EdgeStart As Date
    ''' <summary>
    ''' This id is used as the EVENTSOURCES row id, in the administrator XML, and to match event
    ''' rows and waits in the tests.
    ''' </summary>
    Public ReadOnly InputSource As Integer = cCommon.GetDeviceEventSource(ADMINID, 2, DeviceSource.Input1)
    ''' <summary>
    ''' Atoms are file time divided by 1,200,000,000 ticks (120 s), so three hours back is 10,800 s
    ''' / 120 = 90 atoms before the current one.
    ''' </summary>
    Public ReadOnly OldAtom As Integer = CInt(Date.UtcNow.AddHours(-3).ToFileTimeUtc() \ 1200000000L)
    Public Started As Date

    Public Sub New()
        Try
            ' The empty handler ignores the camera's output lines.
            CameraPort = Camera("axis", Sub(line) Return, "--user root --password pass")
            EdgeStart = Date.UtcNow
            EdgePort = Camera("axis", Sub(line) Return, "--user root --password pass --replay 554")
            rule(1, "3"c, 0)
            rule(2, "4"c, 1)
            For id As Integer = 1 To 4
                AddDevice(id, 10, 1, 0)
                ' Device 4 gets rule 0, device 1 gets rule 1, and devices 2 and 3 get rule 2; only
                ' device 4 uses EdgePort.
                Sql("UPDATE DEVICES SET address=?,recordingruleid=? WHERE id=?", "127.0.0.1:" & If(id = 4, EdgePort, CameraPort), If(id = 1, 1, If(id = 4, 0, 2)), id)
            Next
            ' A day has 96 quarter-hour slots (24 × 4), all set to 2 here.
            Dim always As String = New String("2"c, 96)
            Sql("INSERT INTO EVENTSOURCES(id,deviceid,devicesourceid,usermessage,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,eventduration,eventresettime,active) VALUES(?,2,?,'input',?,?,?,?,?,?,?,3,3,1)", InputSource, CInt(DeviceSource.Input1), always, always, always, always, always, always, always)
            Dim admin As String = Path.Combine(Root, "adminserver", "administrator.xml")
            ' The EVENTDEVICES element is spliced in before the closing tag, linking the input
            ' source to device 2 on this server.
            File.WriteAllText(admin, File.ReadAllText(admin).Replace("</cAdministratorDataSet>", "<EVENTDEVICES><eventsourceid>" & InputSource & "</eventsourceid><position>1</position><serverid>" & ADMINID & "</serverid><deviceid>2</deviceid><recordview>1</recordview></EVENTDEVICES></cAdministratorDataSet>"))
            Sql("INSERT INTO MEDIASTORES(id,path,size,medialimit) VALUES(1,?,'1073741824',1)", Path.Combine(Root, "store1") & Path.DirectorySeparatorChar)
            ' The recorder databases are prepared and seeded before Start, then closed so the
            ' service opens them itself.
            Dim control As New cASQLData, data As New cASQLData
            control.Open(Path.Combine(ServiceFolder, "data", "recordcontrol.db"))
            data.Open(Path.Combine(ServiceFolder, "data", "recorddata1.db"))
            cMediaRecorder.PrepareDatabases(control, data)
            ' This inserts the row of the three-hour-old atom for device 1 that the cleaner test
            ' expects to be removed.
            Assert.True(data.RunOnce(1000, OldAtom, 1, 1, 0))
            control.Close()
            data.Close()
            Directory.CreateDirectory(Path.GetDirectoryName(AtomFile(OldAtom)))
            ' An empty index file is enough for the cleaner test to check that the file is
            ' deleted.
            File.WriteAllBytes(AtomFile(OldAtom), New Byte() {})
            Start()
            ' Started is taken after Start, and running measures its waits from it.
            Started = Date.Now
        Catch
            ' Whatever was started before the failure is disposed, and the exception is rethrown
            ' so the fixture still fails.
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>The index file of a device 1 atom, where recorder 1 keeps it.</summary>
    Public Function AtomFile(ByVal atom As Integer) As String
        ' The atom number is split into a folder (atom \ 1000) and a file (atom Mod 1000); for
        ' example, 12345678 gives 12345\678.atm.
        Return Path.Combine(ServiceFolder, "record1", "1", cConvert.ToString(atom \ 1000), cConvert.ToString(atom Mod 1000) & ".atm")
    End Function

    ''' <summary>
    ''' A rule at 300 frames a minute (high) whose quarters say mode: rule 1 this quarter and the next
    ''' only (0 the others), rule 2 every quarter.
    ''' </summary>
    Private Sub rule(ByVal id As Integer, ByVal mode As Char, ByVal prealarm As Integer)
        Dim days As Char()() = New Char(6)() {}
        For day As Integer = 0 To 6
            ' Rule 1 starts with every slot at 0, while other rules have every slot set to their
            ' mode.
            days(day) = New String(If(id = 1, "0"c, mode), 96).ToCharArray()
        Next
        For Each t As Date In {Date.Now, Date.Now.AddMinutes(15)}
            ' DayOfWeek indexes the day from Sunday = 0, and the slot is hour × 4 + minute \ 15;
            ' for example, 10:37 gives 42. When 15 minutes ahead crosses midnight, the next day's
            ' slot 0 is marked.
            days(t.DayOfWeek)(t.Hour * 4 + t.Minute \ 15) = mode
        Next
        Dim s() As String = days.Select(Function(d) New String(d)).ToArray()
        ' The low, average and high rates are 60, 120 and 300; the pre-alarm duration is 5 and the
        ' rate 3.
        Sql("INSERT INTO RECORDINGRULES(id,name,low,average,high,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,prealarm,prealarmduration,prealarmrate) VALUES(?,?,60,120,300,?,?,?,?,?,?,?,?,5,3)", id, "rule" & id, s(0), s(1), s(2), s(3), s(4), s(5), s(6), prealarm)
    End Sub

    ''' <summary>Polls a condition for up to seconds.</summary>
    Public Shared Sub Eventually(ByVal condition As Func(Of Boolean), ByVal seconds As Integer, ByVal what As String)
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        While Not condition()
            ' Assert.Fail throws, which is what ends the loop on timeout; otherwise the condition
            ' is checked every 200 ms.
            If Date.Now > deadline Then Assert.Fail(what)
            Thread.Sleep(200)
        End While
    End Sub

    ''' <summary>
    ''' A media connection (group MediaSender): its id, and the device and time of each sample that
    ''' arrives; an empty sample counts as an end.
    ''' </summary>
    Public Class cMediaLink
        Implements IDisposable
        Public ReadOnly Id As String
        Public ReadOnly Samples As New List(Of Long())
        Public Ends As Integer
        Private ReadOnly client As TcpClient

        Public Sub New(ByVal port As Integer)
            client = New TcpClient("127.0.0.1", port)
            ' The first byte sent selects the connection group; the server answers with an 8-byte
            ' id, which media requests use as text.
            client.GetStream().WriteByte(eConnectionGroup.MediaSender)
            Dim reader As New BinaryReader(client.GetStream())
            Id = cConvert.ToString(reader.ReadInt64())
            Dim receiver As New Thread(
                Sub()
                    Try
                        Do
                            Dim sample As cSample = cSample.FromHeader(reader.ReadBytes(cSample.HEADERSIZE), False, 0)
                            ' Only the header is parsed; the rest of the sample is read just to
                            ' keep the stream aligned.
                            reader.ReadBytes(sample.size - cSample.HEADERSIZE)
                            SyncLock Samples
                                ' A sample no bigger than its header is an end marker; Ends and
                                ' Samples change under the same lock the waiting code takes.
                                If sample.size = cSample.HEADERSIZE Then Ends += 1 Else Samples.Add({sample.deviceid, sample.absolutetimestamp})
                            End SyncLock
                        Loop
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            receiver.Start()
        End Sub

        ''' <summary>The sample times once done says the transfer is complete (30 s at most).</summary>
        Public Function Wait(ByVal done As Func(Of List(Of Long()), Boolean)) As List(Of Long)
            ' The done condition runs under the lock, so it never sees the list while the receiver
            ' is adding to it.
            Eventually(Function()
                           SyncLock Samples
                               Return done(Samples)
                           End SyncLock
                       End Function, 30, "media incomplete: " & Samples.Count & " samples")
            SyncLock Samples
                Return Samples.Select(Function(s) s(1)).ToList()
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            client.Close()
        End Sub
    End Class
End Class

<Collection("service")>
Public Class RecordingTests
    Implements IClassFixture(Of RecordingFixture)

    Private ReadOnly host As RecordingFixture

    Public Sub New(ByVal fixture As RecordingFixture)
        host = fixture
    End Sub

    ''' <summary>
    ''' This gives a UTC file time in the same units as sample timestamps.
    ''' </summary>
    Private Shared Function ago(ByVal seconds As Double) As Long
        Return Date.UtcNow.AddSeconds(-seconds).ToFileTimeUtc()
    End Function

    ''' <summary>The first field of a query on a database of the service's data folder.</summary>
    Private Function query(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object) As String
        Dim data As New cASQLData
        data.Open(Path.Combine(host.ServiceFolder, "data", database))
        data.PrepareQuery(1, sql)
        Dim result As cASQLResultSet = data.RunResult(1, , , , values)
        data.Close()
        ' The function returns Nothing when the query yields no row.
        Return If(result.Read(), result.Item(0), Nothing)
    End Function

    ''' <summary>Waits until the service has run seconds (its cameras record from the start).</summary>
    Private Sub running(ByVal seconds As Integer)
        Dim wait As TimeSpan = host.Started.AddSeconds(seconds) - Date.Now
        ' Only the time still remaining is slept, so later tests on the shared fixture don't wait
        ' again.
        If wait > TimeSpan.Zero Then Thread.Sleep(wait)
    End Sub

    ''' <summary>The rows (fields) of a result set sent as text, without its head.</summary>
    Private Shared Function rows(ByVal resultset As String) As List(Of String())
        ' ASplit level 1 splits the text into rows and level 0 splits a row into fields.
        Return ASplit(1, resultset).Skip(1).Select(Function(r) ASplit(0, r)).ToList()
    End Function

    <Fact>
    Public Sub MediaStoreCreateUpdateMapStatsRemove()
        Dim folder As String = Path.Combine(host.Root, "store2")
        host.Ask("mediastore | create | " & folder & " | 1073741824 | 24 | 0", "mediastore", "createresult", "0")
        Assert.Equal(folder & Path.DirectorySeparatorChar & ",24", host.Value("SELECT path||','||medialimit FROM MEDIASTORES WHERE id=2"))
        ' The folder is there now: a second store on it is refused.
        host.Ask("mediastore | create | " & folder & " | 1073741824 | 24 | 0", "mediastore", "createresult", "-4")
        host.Ask("mediastore | update | 2 | 2147483648 | 48 | 0", "mediastore", "updateresult", "0")
        Assert.Equal("2147483648,48", host.Value("SELECT size||','||medialimit FROM MEDIASTORES WHERE id=2"))
        host.Ask("mediastore | map | 3=3", "mediastore", "mapresult", "ok")
        Assert.Equal("3", host.Value("SELECT mediastoreid FROM DEVICES WHERE id=3"))
        ' Device 3 is mapped back to store 1 so that store 2 can be removed.
        host.Ask("mediastore | map | 3=1", "mediastore", "mapresult", "ok")
        running(3)
        ' Field 5 of the stats reply for store 1 must be positive once devices have recorded for 3
        ' s.
        Assert.True(cConvert.ToLong(host.Ask("mediastore | stats | 1 | ALL | 5", "mediastore", "stats", "1")(5)) > 0)
        host.Ask("mediastore | remove | 2", "mediastore", "removeresult", "0")
        Assert.Null(host.Value("SELECT id FROM MEDIASTORES WHERE id=2"))
        ' Removing the store deletes both its row and the mediastore.dat file in its folder.
        Assert.False(File.Exists(Path.Combine(folder, "mediastore.dat")))
        Assert.NotEmpty(ASplit(1, host.Ask("storage | getdrives", "storage", "getdrives")(2)))
    End Sub

    <Fact>
    Public Sub ScheduledRecordingShowsInStatsAndPlaysBackInOrder()
        running(4)
        For Each request As String In {"loadstats | 5 | 6 | 0 | 1 | ", "loadstats | 5 | 6 | 1 | 1 | ", "loadstatsm | 1 | 5 | 6 | "}
            Dim reply() As String = host.Ask("media | " & request, "media", request.Split(" "c)(0))
            ' The table is field 5 of a loadstatsm reply and field 4 otherwise; device 1's row
            ' must have a nonzero hour.
            Dim row() As String = rows(reply(If(request.StartsWith("loadstatsm"), 5, 4))).Single(Function(r) r(1) = "1")
            Assert.Contains(row.Skip(2), Function(hour) hour.Trim("0"c) <> "")
        Next
        Using link As New RecordingFixture.cMediaLink(host.ServerPort)
            ' The window is 2 s; at 300 frames a minute (5 per second) about 10 samples are
            ' expected, hence 5 to 15.
            Dim first As Long = ago(3), last As Long = ago(1)
            host.Send("media | load | 1 | 2 | 1 | " & first & " | " & last & " | " & link.Id & " | 0 | 0")
            Dim times As List(Of Long) = link.Wait(Function(s) link.Ends = 1)
            Assert.InRange(times.Count, 5, 15)
            Assert.Equal(times.OrderBy(Function(t) t), times)
            Assert.All(times, Sub(t) Assert.InRange(t, first, last))
        End Using
    End Sub

    <Fact>
    Public Sub SingleFramesStepForwardAndBackAndPreviewIsTimeLapse()
        running(6)
        Using link As New RecordingFixture.cMediaLink(host.ServerPort)
            Dim t As Long = ago(2)
            Dim frames As New List(Of Long)
            For Each request As String In {"loadsample | 1 | {0} | {1} | 0 | 1 | 0", "loadsample | 1 | {0} | {1} | 0 | 0 | 0", "loadsamplem | 1 | {0} | {1} | 0 | 1 | 0 | 0"}
                host.Send("media | " & String.Format(request, t, link.Id))
                ' frames.Count inside the lambda is the previous list's count, because frames is
                ' reassigned only after Wait returns, so each request waits for one more sample.
                frames = link.Wait(Function(s) s.Count = frames.Count + 1)
            Next
            Assert.InRange(frames(0), t, t + 10000000)
            Assert.InRange(frames(1), t - 10000000, t)
            ' The samples arrive in the order sent: forward from t, back from t, and forward again
            ' in the second form, which must give the same frame as the first.
            Assert.Equal(frames(0), frames(2))
        End Using
        Using link As New RecordingFixture.cMediaLink(host.ServerPort)
            host.Send("media | loadpreview | 1 | 2 | 1 | " & ago(5) & " | " & ago(1) & " | 1 | " & link.Id)
            Dim times As List(Of Long) = link.Wait(Function(s) link.Ends = 1)
            Assert.InRange(times.Count, 3, 5)
            ' Gaps between 0.8 s and 2 s show about one frame a second, against the 5 recorded.
            Assert.All(times.Zip(times.Skip(1), Function(a, b) b - a), Sub(gap) Assert.InRange(gap, 8000000, 20000000))
        End Using
    End Sub

    <Fact>
    Public Sub BookmarkCreateLoadDelete()
        running(3)
        Dim t As Long = ago(1)
        ' loadbookmarks takes a range of local Date ticks, not file times.
        Dim today As String = Date.Now.AddHours(-1).Ticks & " | " & Date.Now.Ticks
        ' Request id 55 is echoed in the reply, and field 3 of the reply is the new bookmark id.
        Dim id As String = host.Ask("bookmark | create | 1 | " & t & " | 7 | door | opened | 55", "bookmark", "createresult", "55")(3)
        ' The row's field 0 is the id, field 2 the time, and field 5 the text.
        Assert.Contains(rows(host.Ask("media | loadbookmarks | 1 | " & today, "media", "loadbookmarks")(5)), Function(r) r(0) = id AndAlso r(2) = CStr(t) AndAlso r(5) = "door")
        host.Ask("bookmark | delete | " & id & " | 1 | " & t, "bookmark", "deleteresult", id, "ok")
        Assert.Empty(rows(host.Ask("media | loadbookmarks | 1 | " & today, "media", "loadbookmarks")(5)))
        ' No recording then: refused.
        host.Ask("bookmark | create | 1 | " & New Date(2001, 1, 1).ToFileTimeUtc() & " | 7 | old |  | 56", "bookmark", "createresult", "56", "0", "error")
    End Sub

    <Fact>
    Public Sub InputEventRecordsWithPreAlarmAndIsListed()
        running(8)
        Dim source As String = cConvert.ToString(host.InputSource)
        ' Calling this URL with state 1 and then 0 raises and then clears the camera's input 1.
        Dim control As String = "http://127.0.0.1:" & host.CameraPort & "/control?input=1&state="
        Dim t0 As Long = ago(0)
        Dim began As Long
        host.Send("net | ping")
        Using web As New Net.WebClient
            web.DownloadString(control & "1")
            ' The test waits for the event of the input source and takes its start time from field
            ' 2 of that message.
            began = cConvert.ToDate(host.WaitFor("event", source)(2)).ToFileTime()
            Thread.Sleep(2000)
            web.DownloadString(control & "0")
        End Using
        Using link As New RecordingFixture.cMediaLink(host.ServerPort)
            ' The load reaches 10 s (100,000,000 ticks) before t0, to catch the pre-alarm frames
            ' of device 2.
            host.Send("media | load | 1 | 2 | 2 | " & t0 - 100000000 & " | " & ago(0) & " | " & link.Id & " | 0 | 0")
            Dim times As List(Of Long) = link.Wait(Function(s) link.Ends = 1)
            ' The pre-alarm (5 s) reaches back before the event began.
            Assert.InRange(times.First(), began - 60000000, began - 20000000)
            Assert.True(times.Last() > began)
        End Using
        Dim range As String = Date.Now.AddMinutes(-1).Ticks & " | " & Date.Now.Ticks
        ' The table is field 5 in the loadevents reply and field 6 in loadeventsm; both must list
        ' the input source.
        Assert.Contains(rows(host.Ask("media | loadevents | 2 | " & range, "media", "loadevents", "2")(5)), Function(r) r(1) = source)
        Assert.Contains(rows(host.Ask("media | loadeventsm | 2 | " & range & " | 9", "media", "loadeventsm", "2")(6)), Function(r) r(1) = source)
    End Sub

    <Fact>
    Public Sub ManualRecordingStartStop()
        running(3)
        Dim t0 As Long = ago(0)
        host.Ask("device | manualrecordingstart | 3 | 9 | 20 | 0 | 0", "device", "manualrecordingstart", "3", "9", "ok")
        ' A second start while recording is running is answered with isrunning, and a second stop
        ' with notrunning.
        host.Ask("device | manualrecordingstart | 3 | 9 | 20 | 0 | 0", "device", "manualrecordingstart", "3", "9", "isrunning")
        Thread.Sleep(2000)
        host.Ask("device | manualrecordingstop | 3 | 9 | 0 | 0", "device", "manualrecordingstop", "3", "9", "ok")
        host.Ask("device | manualrecordingstop | 3 | 9 | 0 | 0", "device", "manualrecordingstop", "3", "9", "notrunning")
        Using link As New RecordingFixture.cMediaLink(host.ServerPort)
            host.Send("media | load | 1 | 2 | 3 | " & t0 & " | " & ago(0) & " | " & link.Id & " | 0 | 0")
            ' About 2 s at 5 frames a second gives roughly 10 samples, allowed as 5 to 20.
            Assert.InRange(link.Wait(Function(s) link.Ends = 1).Count, 5, 20)
        End Using
    End Sub

    <Fact>
    Public Sub MediaCleanerFreesRecordingsBeyondTheStoreLimit()
        ' The cleaner gets up to 150 s to drop the old atom row; COUNT comes back as the text "0".
        RecordingFixture.Eventually(Function() query("recorddata1.db", "SELECT COUNT(*) FROM atom WHERE atomid=?", host.OldAtom) = "0", 150, "old atom kept")
        Assert.False(File.Exists(host.AtomFile(host.OldAtom)))
        ' Device 1's current atoms are within the limit and must remain.
        Assert.Equal("1", query("recorddata1.db", "SELECT COUNT(*)>0 FROM atom WHERE deviceid=1"))
    End Sub

    <Fact>
    Public Sub BackupTasksOfRecorderAndEdgeRunOnTheirAlarmAndWriteAts()
        running(10)
        Dim target As String = Path.Combine(host.Root, "backup")
        Dim format As String = "yyyy-MM-ddTHH:mm:ss.fffffff"
        ' Both tasks share the same times: starting 2 s from now and reaching back to 8 s ago.
        Dim times As String = " | " & Date.Now.AddSeconds(2).ToString(format) & " | 3600 | " & Date.Now.AddSeconds(-8).ToString(format) & " | 5 | 0 | 0"
        Dim id As String = host.Ask("backuptask | create | bk1 | 1 | " & target & " |  | 0" & times, "backuptask", "createresult")(2)
        ' The edge task differs from the recorder task only by the 1 in its type field and by
        ' device 4.
        host.Ask("backuptask | create | edge | 4 | " & target & " |  | 1" & times, "backuptask", "createresult")
        For Each device As String In {"1", "4"}
            Dim folder As String = Path.Combine(target, "S" & ServiceHost.ADMINID, device)
            Dim header() As Byte = {}
            RecordingFixture.Eventually(Function()
                                            ' The file is read only when exactly one .ats file
                                            ' exists in the device folder.
                                            Dim files() As String = If(Directory.Exists(folder), Directory.GetFiles(folder, "*.ats", SearchOption.AllDirectories), {})
                                            If files.Length = 1 Then header = File.ReadAllBytes(files(0))
                                            ' The sample count is written when the file is complete.
                                            Return header.Length > 8 AndAlso BitConverter.ToInt32(header, 4) > 0 AndAlso files(0).EndsWith("_EXT.ats") = (device = "4")
                                        End Function, 40, "no backup of " & device)
            ' Every backup file, from the recorder or from the edge camera, starts with the same
            ' four bytes.
            Assert.Equal(New Byte() {10, 10, 10, 11}, header.Take(4).ToArray())
        Next
        host.Ask("backuptask | update | " & id & " | bk2 | 1 | " & target & " |  | 0" & times, "backuptask", "updateresult", id, "ok")
        ' The update keeps the task id and changes only its name.
        Assert.Equal("bk2", host.Value("SELECT name FROM BACKUPTASK WHERE id=?", CInt(id)))
        host.Ask("backuptask | remove | " & id, "backuptask", "removeresult", id, "ok")
        Assert.Null(host.Value("SELECT id FROM BACKUPTASK WHERE id=?", CInt(id)))
    End Sub

    <Fact>
    Public Sub EdgeStorageStatsRangeLoadAndReplay()
        running(6)
        Dim reply() As String = host.Ask("media | loadstats2 | 4 | 5 | 6 | ", "media", "loadstats2", "5", "6")
        Assert.Contains(rows(reply(4)).Single(Function(r) r(1) = "4").Skip(2), Function(hour) hour.Trim("0"c) <> "")
        ' The window is the 2 s starting 2 s after the edge camera began, which lies within its
        ' replayed recording.
        Dim first As Long = host.EdgeStart.AddSeconds(2).ToFileTimeUtc(), last As Long = first + 20000000
        Using link As New RecordingFixture.cMediaLink(host.ServerPort)
            host.Send("media | load2 | 1 | 2 | 4 | " & first & " | " & last & " | " & link.Id & " | 0 | 0")
            Dim times As List(Of Long) = link.Wait(Function(s) link.Ends = 1)
            Assert.InRange(times.Count, 5, 15)
            Assert.All(times, Sub(t) Assert.InRange(t, first, last))
        End Using
        Using link As New RecordingFixture.cMediaLink(host.ServerPort)
            ' Replay at a time of the recording as the list above has it, in real time.
            host.Send("media | loadsample2 | 4 | " & first & " | " & link.Id & " | 1 | 1 | 1 | 0 | 0")
            ' The test waits for at least five replayed samples, each no earlier than first and no
            ' later than now.
            Assert.All(link.Wait(Function(s) s.Count >= 5), Sub(time) Assert.InRange(time, first, ago(0)))
        End Using
    End Sub
End Class
