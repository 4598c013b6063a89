Imports System.IO
Imports System.Net
Imports System.Threading
Imports atsasqlnet
Imports atscomm
Imports atscommon
Imports Xunit

''' <summary>
''' The service with two Axis camera stand-ins and the mail sink. Device 1 (AXIS214, PTZ) records
''' on events (rule 1); device 2 (AXIS211) records by rule 2: continuously on tomorrow's weekday
''' only. Device 3 is an ioImage camera (its own analytics), device 4 a Sanyo camera (its analytics
''' tags). Every line the stand-ins print goes to
''' one log.
''' </summary>
Public Class EventFixture
    Inherits ServiceHost

    Public ReadOnly Ports(4) As Integer
    Public ReadOnly MailPort As Integer = FreePort()
    ''' <summary>
    ''' DayOfWeek counts Sunday as 0, so Saturday wraps: (6 + 1) Mod 7 is 0.
    ''' </summary>
    Public ReadOnly Tomorrow As Integer = (CInt(Date.Now.DayOfWeek) + 1) Mod 7
    Private ReadOnly log As New Text.StringBuilder

    Public Sub New()
        For id As Integer = 1 To 2
            Ports(id) = Camera("axis", AddressOf record, "--user root --password pass")
            AddDevice(id, If(id = 1, 110, 10), 1, 2 - id)
            ' The id is bound twice, so device 1 gets rule 1 and device 2 rule 2.
            Sql("UPDATE DEVICES SET address=?,recordingruleid=? WHERE id=?", "127.0.0.1:" & Ports(id), id, id)
            Dim days(6) As String
            For day As Integer = 0 To 6
                ' Each string has 96 characters, one per quarter hour: device 1 gets 4 everywhere,
                ' device 2 gets 3 on tomorrow's weekday and 0 otherwise.
                days(day) = New String(If(id = 1, "4"c, If(day = Tomorrow, "3"c, "0"c)), 96)
            Next
            ' The weekday strings go into schedule0 to schedule6 in DayOfWeek order, the same
            ' numbering Tomorrow uses.
            Sql("INSERT INTO RECORDINGRULES(id,name,low,average,high,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(?,'rule',60,120,300,?,?,?,?,?,?,?)", id, days(0), days(1), days(2), days(3), days(4), days(5), days(6))
        Next
        Ports(3) = Camera("ioimage", AddressOf record, "--user root --password pass")
        AddDevice(3, 30, 1, 0)
        Sql("UPDATE DEVICES SET address=? WHERE id=3", "127.0.0.1:" & Ports(3))
        Sql("UPDATE STREAMS SET mediatypeid=3,profile='' WHERE deviceid=3")
        Ports(4) = Camera("sanyo", AddressOf record, "--user root --password pass")
        AddDevice(4, 40, 1, 0)
        Sql("UPDATE DEVICES SET address=? WHERE id=4", "127.0.0.1:" & Ports(4))
        ' The repository root is four folders above the test binaries' folder.
        Dim repository As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Parent.Parent.Parent.FullName
        ' The mail sink listens on MailPort and its output joins the same log, so tests can wait
        ' for its MAIL lines.
        Run("/usr/bin/python3", """" & Path.Combine(repository, "stubs", "smtp", "smtpsink.py") & """ --out mails --port " & MailPort, AddressOf record)
        Sql("UPDATE MOTIONCONFIGURATION SET mask=? WHERE id=1", New String("0"c, 300))
        Start()
    End Sub

    Private Sub record(ByVal line As String)
        SyncLock log
            log.AppendLine(line)
            ' PulseAll wakes any waiting WaitLog so it searches the new text at once rather than
            ' after its 500 ms timeout.
            Monitor.PulseAll(log)
        End SyncLock
    End Sub

    ''' <summary>Where the log ends now: a later search starts there.</summary>
    Public Function Mark() As Integer
        SyncLock log
            Return log.Length
        End SyncLock
    End Function

    ''' <summary>The first line holding text from first on.</summary>
    Public Function WaitLog(ByVal text As String, ByVal first As Integer) As String
        ' The search starts at character offset first, normally a Mark taken before the action, so
        ' older matches are ignored; it retries on each new line or every 500 ms for up to 30
        ' seconds.
        Dim deadline As Date = Date.Now.AddSeconds(30)
        SyncLock log
            Do
                Dim found As Integer = log.ToString().IndexOf(text, first)
                ' The result runs from the match to the next line feed, so the part of the line
                ' before the match is cut off.
                If found >= 0 Then Return log.ToString().Substring(found).Split(ChrW(10))(0)
                ' Monitor.Wait releases the lock while waiting, which lets record append and
                ' pulse.
                Monitor.Wait(log, 500)
            Loop While Date.Now < deadline
        End SyncLock
        ' Reached only when the deadline passes without a match; Assert.Fail throws, so the Return
        ' is never used.
        Assert.Fail("no " & text)
        Return Nothing
    End Function

    Public Sub Control(ByVal deviceid As Integer, ByVal query As String)
        Using web As New WebClient
            web.DownloadString("http://127.0.0.1:" & Ports(deviceid) & "/control?" & query)
        End Using
    End Sub
End Class

''' <summary>Events, their actions, metadata, mail and time sources through the running service.</summary>
<Collection("service")>
Public Class EventTests
    Implements IClassFixture(Of EventFixture)

    ''' <summary>
    ''' 96 ones: every quarter hour of the day active.
    ''' </summary>
    Private Shared ReadOnly ALL As String = New String("1"c, 96)
    Private ReadOnly host As EventFixture

    Public Sub New(ByVal fixture As EventFixture)
        host = fixture
    End Sub

    ''' <summary>Sets a source up (duration 60 s, reset time 1 s), applied to the device at once.</summary>
    Private Function eventsource(ByVal deviceid As Integer, ByVal source As Integer, Optional ByVal schedule As String = Nothing, Optional ByVal condition As Integer = 0, Optional ByVal dynamicsource As Integer = 0, Optional ByVal dynamicschedule As Integer = 0, Optional ByVal extended As Integer = 0) As Integer
        ' The same schedule is sent once per weekday, and the call waits for the device's
        ' updatesourceresult before returning.
        schedule = If(schedule, ALL)
        host.Ask(String.Join(" | ", "device", "update", "eventsource", deviceid, source, condition, "msg", schedule, schedule, schedule, schedule, schedule, schedule, schedule, 60, 1, dynamicsource, dynamicschedule, 2, extended), "device", "updatesourceresult", CStr(deviceid))
        ' The packed id is what event messages carry in their field 1, built with the service's
        ' server id.
        Return cCommon.GetDeviceEventSource(ServiceHost.ADMINID, CShort(deviceid), CType(source, DeviceSource))
    End Function

    ''' <summary>The event message of the source with that significancy (0: its end).</summary>
    Private Function waitevent(ByVal id As Integer, ByVal significancy As String) As String()
        Dim deadline As Date = Date.Now.AddSeconds(40)
        Do
            ' Event messages carry the source id in field 1 and the significancy in field 3; the
            ' length check guards those accesses.
            Dim found() As String = host.Messages().FirstOrDefault(Function(v) v.Length > 3 AndAlso v(0) = "event" AndAlso v(1) = CStr(id) AndAlso v(3) = significancy)
            If found IsNot Nothing Then Return found
            Thread.Sleep(200)
        Loop While Date.Now < deadline
        Assert.Fail("no event " & id & " " & significancy)
        Return Nothing
    End Function

    Private Sub noevent(ByVal id As Integer, ByVal seconds As Integer)
        Thread.Sleep(seconds * 1000)
        ' The full time is waited first, then no event message of any significancy may name the
        ' id.
        Assert.DoesNotContain(host.Messages(), Function(v) v(0) = "event" AndAlso v(1) = CStr(id))
    End Sub

    Private Sub input(ByVal state As Integer)
        host.Control(1, "input=1&state=" & state)
    End Sub

    ''' <summary>The device's recording state in a states recording message (device,state,...).</summary>
    Private Shared Function recording(ByVal message() As String, ByVal deviceid As Integer) As String
        ' Field 2 is a comma list of device,state pairs: for 1,2,2,0 and device 2 the pair index
        ' is 1, so field 3, 0, is returned.
        Dim fields() As String = message(2).Split(","c)
        Return fields(2 * Enumerable.Range(0, fields.Length \ 2).First(Function(i) fields(2 * i) = CStr(deviceid)) + 1)
    End Function

    Private Function mail(ByVal first As Integer) As String
        ' After the 5-character MAIL prefix, the first space-separated word is the mail file's
        ' path under Root.
        Return File.ReadAllText(Path.Combine(host.Root, host.WaitLog("MAIL ", first).Substring(5).Split(" "c)(0)))
    End Function

    <Fact>
    Public Sub InputChangeIsAnEventForClientsAndAdministrationUntilItsResetTime()
        ' The input is at 0 before the source is set, so the change to 1 below is a transition the
        ' service sees.
        input(0)
        Dim id As Integer = eventsource(1, 32)
        ' A reattached device is polled again at once.
        host.Ask("device | reattach | 1", "device", "reattach", "1")
        input(1)
        Dim started() As String = waitevent(id, "1")
        ' Fields 4 to 8 of the start message: the text, duration, reset time, then Server and the
        ' device name camera1.
        Assert.Equal({"msg", "60", "1", "Server", "camera1"}, started.Skip(4).Take(5))
        ' The administration connection must receive the same first five fields, joined with " |
        ' ".
        host.AdminWaitFor(String.Join(" | ", started.Take(5)))
        input(0)
        waitevent(id, "0")
    End Sub

    ''' <summary>Condition 1 makes an open input the active state; a locked device or an unscheduled quarter raises nothing.</summary>
    <Fact>
    Public Sub ConditionLockAndScheduleDecideWhetherAnInputIsAnEvent()
        ' The input starts at 1, so with condition 1 setting it to 0 starts the event and setting
        ' it back to 1 ends it.
        input(1)
        Dim id As Integer = eventsource(1, 32, condition:=1)
        input(0)
        waitevent(id, "1")
        input(1)
        waitevent(id, "0")
        ' Current quarter of the day, 0 to 95; the schedule below turns on only the quarter two
        ' ahead, so the current one is off.
        Dim quarter As Integer = Date.Now.Hour * 4 + Date.Now.Minute \ 15
        ' Remove and Insert replace one character; at 23:45, quarter 95, the active quarter is 97
        ' Mod 96 = 1.
        eventsource(1, 32, New String("0"c, 96).Remove((quarter + 2) Mod 96, 1).Insert((quarter + 2) Mod 96, "1"), 1)
        input(0)
        noevent(id, 3)
        input(1)
        ' The full schedule with condition 1 is restored first, so only the lock decides the next
        ' step.
        eventsource(1, 32, condition:=1)
        host.Send("device | lockevents | 1")
        input(0)
        noevent(id, 3)
        host.Send("device | unlockevents | 1")
        ' Unlocking lets the input already held at 0 start the event without another change.
        waitevent(id, "1")
        input(1)
        waitevent(id, "0")
    End Sub

    <Fact>
    Public Sub MotionReportIsAnEvent()
        ' Both commands travel in one message separated by a line feed; the reply awaited is the
        ' add's result for device 1, window 1.
        host.Ask("motiondetection | reset | 1" & vbLf & "motiondetection | add | 1", "motiondetection", "addresult", "1", "1", "ok")
        Dim id As Integer = eventsource(1, 1)
        host.Control(1, "motion=1")
        waitevent(id, "1")
        host.Control(1, "motion=0")
        waitevent(id, "0")
    End Sub

    <Fact>
    Public Sub LostPingIsAnEvent()
        Dim id As Integer = eventsource(2, 2)
        host.Control(2, "down=12")
        waitevent(id, "1")
        waitevent(id, "0")
    End Sub

    <Fact>
    Public Sub CameraAnalyticsNotificationIsAnEventUntilItsResetTime()
        Dim id As Integer = eventsource(3, DeviceSource.intrusion)
        ' The event ends by itself after its reset time, with no second notification.
        host.Control(3, "event=intrusion_detection&channel=1")
        waitevent(id, "1")
        waitevent(id, "0")
    End Sub

    ''' <summary>The Sanyo camera's digital-motion tag (21) starts and ends an event of its own.</summary>
    <Fact>
    Public Sub SanyoAnalyticsTagIsAnEvent()
        Dim id As Integer = eventsource(4, 21)
        host.Control(4, "motion=1")
        waitevent(id, "1")
        host.Control(4, "motion=0")
        waitevent(id, "0")
    End Sub

    ''' <summary>An input event records, goes to a preset, pulses an output, calls a URL and mails two snapshots.</summary>
    <Fact>
    Public Sub EventRunsItsActions()
        input(0)
        Dim id As Integer = eventsource(1, 32)
        ' Each line is formatted with the source id and remove comes first; the later asserts tie
        ' the arguments to their effects: preset 3, pulse 2000, the URL path, and 2 at the end of
        ' the MAIL line.
        For Each action As String In {"remove | {0}", "add | {0} | 7 | 1 | 0 | 1", "ptz | {0} | 7 | 1 | 3", "output | {0} | 7 | 1 | 1 | 2000 | 1 | 0 | 0",
                                      "url | {0} | 7 | 1 | /local/event.cgi?n=1@root@pass |  |  |  |  |  |  |  |  | ",
                                      "mail | {0} | 7 | 1 | to@test | 2 | 500 | 127.0.0.1:" & host.MailPort & " | from@test |  | "}
            host.AdminSend("eventdevice | " & String.Format(action, id))
        Next
        ' The pause gives the actions time to apply before the mark and the input change.
        Thread.Sleep(1000)
        Dim first As Integer = host.Mark()
        input(1)
        ' Device 1 records with state 2 while the event lasts and drops to 0 once it ends.
        host.WaitFor("states", "recording", "1,2")
        host.WaitLog("PTZ /axis-cgi/com/ptz.cgi?gotoserverpresetno=3&speed=80", first)
        host.WaitLog("OUTPUT 1 1 pulse=2000", first)
        host.WaitLog("GET /local/event.cgi?n=1", first)
        ' Fields 1 and 2 of the MAIL line are sender and recipient; the last must be 2.
        Dim sent() As String = host.WaitLog("MAIL ", first).Trim().Split({" | "}, StringSplitOptions.None)
        Assert.Equal({"from@test", "to@test"}, sent.Skip(1).Take(2))
        Assert.Equal("2", sent.Last())
        Assert.Contains("Input 1 of the camera changed.", mail(first))
        input(0)
        waitevent(id, "0")
        host.WaitFor("states", "recording", "1,0")
        ' Removal leaves the source without actions for the next tests' events.
        host.AdminSend("eventdevice | remove | " & id)
    End Sub

    <Fact>
    Public Sub OutputPulseCommandSwitchesTheCameraOutput()
        Dim first As Integer = host.Mark()
        host.Send("output | pulse | 1 | 1 | 3")
        host.WaitLog("OUTPUT 1 1 pulse=3000", first)
    End Sub

    <Fact>
    Public Sub TestMailGoesToTheAdministratorAddresses()
        host.Ask("notification | define | 9999=1", "notification", "defineresult", "ok")
        host.Ask("adminemail | add | 127.0.0.1 | from@test | admin@test |  | ", "adminemail", "addresult", "ok")
        ' The new row's id is read from the database, as the add reply is only checked for ok.
        Dim id As String = host.Value("SELECT id FROM ADMINEMAIL WHERE addressto='admin@test'")
        ' The update points the entry at the mail sink's port and changes the recipient, so the
        ' test mail must go to admin2@test.
        host.Ask("adminemail | update | " & id & " | 127.0.0.1:" & host.MailPort & " | from@test | admin2@test |  | ", "adminemail", "updateresult", "ok")
        Dim first As Integer = host.Mark()
        host.Ask("adminemail | test", "adminemail", "testresult", "ok")
        Assert.Contains("| admin2@test |", host.WaitLog("MAIL ", first))
        Assert.Contains("test mail of the notification settings", mail(first))
        host.Ask("adminemail | remove | " & id, "adminemail", "removeresult", "ok")
    End Sub

    <Fact>
    Public Sub MetadataStreamsToTheClientUntilDetached()
        host.Ask("motiondetection | reset | 1" & vbLf & "motiondetection | add | 1", "motiondetection", "addresult", "1", "1", "ok")
        Assert.StartsWith(AJoin(0, "I", "1", ""), host.Ask("metadata | attach | 1 | I", "metadata", "data", "1")(3))
        Assert.StartsWith(AJoin(0, "M", "1", ""), host.Ask("metadata | attach | 1 | M", "metadata", "data", "1")(3))
        host.Send("metadata | detach | 1 | M")
        ' The pause, a ping round trip and a further pause give any stray metadata message time to
        ' arrive before the check.
        Thread.Sleep(1000)
        host.Ask("net | ping", "net", "ping")
        Thread.Sleep(1500)
        Assert.DoesNotContain(host.Messages(), Function(v) v(0) = "metadata")
    End Sub

    <Fact>
    Public Sub MetadataStatisticsAndDetailsListTheEvents()
        input(0)
        Dim id As Integer = eventsource(1, 32)
        input(1)
        waitevent(id, "1")
        input(0)
        waitevent(id, "0")
        Dim now As Date = Date.Now
        ' The reply, matched on request id 5, must carry in field 6 an item of today's year,
        ' month, day and 1 for the single event.
        Dim stats As String = host.Ask(String.Join(" | ", "metadata", "loadstats", 5, 1, 32, "", now.Year, now.Month, 0, 0), "metadata", "loadstats", "5")(6)
        Assert.Contains(AJoin(0, CStr(now.Year), CStr(now.Month), CStr(now.Day), "1"), stats)
        ' loaddetails narrows to today's hour; field 4 must hold, after character &H1E, an item
        ' starting with source 32 and an empty field.
        Dim details As String = host.Ask(String.Join(" | ", "metadata", "loaddetails", 6, 1, 32, "", now.Year, now.Month, now.Day, now.Hour), "metadata", "loaddetails", "6", "1")(4)
        Assert.Contains(ChrW(&H1E) & AJoin(0, "32", ""), details)
    End Sub

    <Fact>
    Public Sub MotionWindowsAreAddedUpdatedRemovedAndReset()
        ' The third line adds a second window, so the awaited reply names window 2.
        host.Ask("motiondetection | reset | 1" & vbLf & "motiondetection | add | 1" & vbLf & "motiondetection | add | 1", "motiondetection", "addresult", "1", "2", "ok")
        eventsource(1, 1)
        Dim first As Integer = host.Mark()
        host.Ask("motiondetection | update | 1 | 1 | 100 | 200 | 9000 | 9100 | 77 | 50 | 10", "motiondetection", "update", "1", "1")
        host.WaitLog("Left=100&Top=200&Right=9000&Bottom=9100&Sensitivity=77&History=50&ObjectSize=10", first)
        host.Ask("motiondetection | remove | 1 | 2", "motiondetection", "removeresult", "1", "2", "ok")
        Assert.Equal("1", host.Value("SELECT COUNT(*) FROM MOTIONWINDOWS WHERE deviceid=1"))
        host.Ask("motiondetection | reset | 1", "motiondetection", "resetresult", "1", "ok")
        Assert.Equal("0", host.Value("SELECT COUNT(*) FROM MOTIONWINDOWS WHERE deviceid=1"))
    End Sub

    ''' <summary>The server's own detector finds motion in the camera's changing pictures, and none once they are masked out.</summary>
    <Fact>
    Public Sub ServerMotionDetectionRaisesMotionAsConfigured()
        host.Ask("device | motionconfiguration | update | 1 | 80 | 10 | 5 | 120 | " & New String("0"c, 300), "device", "motionconfiguration", "updateresult", "1", "ok")
        Dim id As Integer = eventsource(1, 4)
        waitevent(id, "1")
        host.Ask("device | motionconfiguration | update | 1 | 80 | 10 | 5 | 120 | " & New String("F"c, 300), "device", "motionconfiguration", "updateresult", "1", "ok")
        waitevent(id, "0")
        ' Afterwards source 4 gets empty schedules, so no quarter is active for it.
        host.Ask(String.Join(" | ", "device", "update", "eventsource", 1, 4, 0, "", "", "", "", "", "", "", "", 0, 0, 0, 0, 3, 0), "device", "updatesourceresult", "1")
    End Sub

    <Fact>
    Public Sub TimeSourceFiresItsAlarmEventsUntilRemoved()
        ' The start is sent as local time with seven fractional digits.
        Dim format As String = "yyyy-MM-ddTHH:mm:ss.fffffff"
        ' The start lies 2 seconds ahead; field 2 of the add reply is the new time source's id.
        Dim timeid As String = host.Ask("timesource | add | ts1 | " & Date.Now.AddSeconds(2).ToString(format) & " | 3600 | 1 | 1 | 0", "timesource", "addresult")(2)
        Dim id As Integer = cCommon.GetTimeEventSource(ServiceHost.ADMINID, CInt(timeid))
        ' Field 8 of the event carries the time source's name, which the update below changes to
        ' ts2.
        Assert.Equal("ts1", waitevent(id, "1")(8))
        waitevent(id, "0")
        host.Ask("timesource | update | " & timeid & " | ts2 | " & Date.Now.AddSeconds(2).ToString(format) & " | 3600 | 1 | 1 | 0", "timesource", "updateresult", timeid, "ok")
        Assert.Equal("ts2", waitevent(id, "1")(8))
        waitevent(id, "0")
        ' Update and remove go in one message; the removal must win, so no event may come in 4
        ' seconds although the update set a start 2 seconds ahead.
        host.Ask("timesource | update | " & timeid & " | ts2 | " & Date.Now.AddSeconds(2).ToString(format) & " | 3600 | 1 | 1 | 0" & vbLf & "timesource | remove | " & timeid, "timesource", "removeresult", timeid, "ok")
        noevent(id, 4)
    End Sub

    ''' <summary>Today taken as tomorrow's weekday records device 2 by tomorrow's schedule.</summary>
    <Fact>
    Public Sub SpecialDateTakesTheScheduleOfAnotherDay()
        Dim today As Date = Date.Today
        ' String.Join appends year, month, day and Tomorrow, comma separated, making today take
        ' tomorrow's weekday; device 2 then records with state 2.
        Assert.Equal("2", recording(host.Ask(String.Join(",", "recordingrule | exceptions | " & today.Year, today.Month, today.Day, host.Tomorrow), "states", "recording"), 2))
        ' An empty exception list clears it and device 2 returns to 0.
        Assert.Equal("0", recording(host.Ask("recordingrule | exceptions | ", "states", "recording"), 2))
    End Sub

    <Fact>
    Public Sub EventRelayedByTheAdministrationRunsItsActionsUntilItEnds()
        Dim id As Integer = cCommon.GetExternalEventSource(1, 5)
        host.AdminSend("eventdevice | add | " & id & " | 7 | 1 | 0 | 0")
        host.AdminSend("eventdevice | output | " & id & " | 7 | 1 | 1 | 2147483647 | 1 | 0 | 0")
        ' Output 1 gets duration 2147483647 and output 2 gets -1; both must be switched off once
        ' the relayed event ends.
        host.AdminSend("eventdevice | output | " & id & " | 7 | 1 | 2 | -1 | 1 | 0 | 0")
        Thread.Sleep(1000)
        Dim first As Integer = host.Mark()
        ' Significancy 1 starts the event and the message below with 0, five seconds later by its
        ' timestamp, ends it with the text fields empty.
        host.AdminSend("event | " & id & " | 2024-01-01T00:00:00.0000000 | 1 | relayed | 60 | 5 | other | element |  |  | 0")
        host.WaitLog("OUTPUT 1 1", first)
        host.AdminSend("event | " & id & " | 2024-01-01T00:00:05.0000000 | 0 |  | 0 | 0 |  |  |  |  | 0")
        host.WaitLog("OUTPUT 1 0", first)
        host.WaitLog("OUTPUT 2 0", first)
        host.AdminSend("eventdevice | remove | " & id)
    End Sub

    ''' <summary>
    ''' Alert events with extended handling stay open for the administration server, which gets
    ''' them again with its next dataset, until it confirms them.
    ''' </summary>
    <Fact>
    Public Sub ConfirmedExtendedEventIsNotSentAgain()
        input(0)
        ' Schedule character 2 is expected to raise the events with significancy 2, as the waits
        ' below check.
        Dim id As Integer = eventsource(1, 32, New String("2"c, 96), extended:=1)
        Dim eventids As New List(Of String)
        For i As Integer = 0 To 1
            host.Send("net | ping")
            input(1)
            ' Field 11 of the start message is the event id that confirmation uses.
            eventids.Add(waitevent(id, "2")(11))
            input(0)
            waitevent(id, "0")
        Next
        host.AdminSend("eventex | confirm | " & eventids(0))
        Dim xml As String = File.ReadAllText(Path.Combine(host.Root, "adminserver", "administrator.xml"))
        ' The dataset travels on one protocol line: backslashes are escaped first, so the \x7c and
        ' \n added next are not doubled; pipes become \x7c, CR is dropped, LF becomes \n.
        host.AdminSend("dataset | get | administrator | " & xml.Replace("\", "\\").Replace("|", "\x7c").Replace(vbCr, "").Replace(vbLf, "\n") & " | 0")
        ' Open events are listed as " | id" ending a line; waiting for the second id's line, then
        ' finding the first absent, shows the confirmed event was not resent.
        Dim output As String = host.AdminWaitFor(" | " & eventids(1) & vbLf)
        Assert.DoesNotContain(" | " & eventids(0) & vbLf, output)
    End Sub

    ''' <summary>An input that is a dynamic source reports its state; a dynamic schedule that the administration switches on attaches the input.</summary>
    <Fact>
    Public Sub DynamicScheduleIsReportedAndFollowed()
        input(0)
        ' An all-0 schedule has no active quarter, so only dynamic schedule 777, switched on next,
        ' can make the input an event.
        Dim id As Integer = eventsource(1, 32, New String("0"c, 96), dynamicsource:=1, dynamicschedule:=777)
        host.AdminSend("dynamicschedule | update | 777 | 1")
        Thread.Sleep(1000)
        input(1)
        waitevent(id, "2")
        ' As a dynamic source the input's state goes to the administration under the packed id.
        host.AdminWaitFor("dynamicschedule | update | " & id & " | 1")
        input(0)
        waitevent(id, "0")
        host.AdminSend("dynamicschedule | update | 777 | 0")
    End Sub

    <Fact>
    Public Sub DynamicEventsAreAddedUpdatedAndRemoved()
        host.Ask("device | dynamicevent | add | 1 | 5 | door | tns1:Device/Trigger/DigitalInput | true | 1 | 3", "device", "dynamicevent", "addresult", "1", "5", "ok")
        ' The || operator joins the stored columns into one comma list, so a single value checks
        ' them all.
        Assert.Equal("door,true,1,3", host.Value("SELECT name||','||data||','||source||','||resettime FROM DYNAMICEVENT WHERE deviceid=1 AND sourceid=5 AND topic='tns1:Device/Trigger/DigitalInput'"))
        ' The update changes name, data and reset time, as the next query checks.
        host.Ask("device | dynamicevent | update | 1 | 5 | gate | false | 4", "device", "dynamicevent", "updateresult", "1", "5", "ok")
        Assert.Equal("gate,false,4", host.Value("SELECT name||','||data||','||resettime FROM DYNAMICEVENT WHERE deviceid=1 AND sourceid=5"))
        host.Ask("device | dynamicevent | remove | 1 | 5 | 0", "device", "dynamicevent", "removeresult", "1", "5", "ok")
        ' With no row left, Value returns Nothing.
        Assert.Null(host.Value("SELECT sourceid FROM DYNAMICEVENT WHERE deviceid=1"))
    End Sub

End Class

''' <summary>
''' The service whose clock the tests set forward (libfaketime, Debian's libfaketime, reads the
''' offset from a file): one device, recording by a rule that is off in the quarter of the start
''' only; metadata kept for an hour, with one item three hours old and one new.
''' </summary>
Public Class ClockFixture
    Inherits ServiceHost

    ''' <summary>
    ''' The faketime library reads the clock offset from this file; +0 starts at the real time.
    ''' </summary>
    Private ReadOnly clockfile As String = Path.Combine(Root, "faketime")
    Private ReadOnly jump As Lazy(Of List(Of String()))

    Public Sub New()
        File.WriteAllText(clockfile, "+0")
        ' Preloading the library into the service makes it follow clockfile; a cache duration of 1
        ' lets a changed offset take effect within about a second.
        ServiceVariables("LD_PRELOAD") = "/usr/lib/x86_64-linux-gnu/faketime/libfaketime.so.1"
        ServiceVariables("FAKETIME_TIMESTAMP_FILE") = clockfile
        ServiceVariables("FAKETIME_CACHE_DURATION") = "1"
        AddDevice(1, 10, 1, 0)
        Dim quarter As Integer = Date.Now.Hour * 4 + Date.Now.Minute \ 15
        ' Every quarter is 3 except the current one, which is 0, so recording starts only once the
        ' clock moves a quarter on.
        Dim schedule As String = New String("3"c, 96).Remove(quarter, 1).Insert(quarter, "0")
        Sql("INSERT INTO RECORDINGRULES(id,name,low,average,high,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(1,'rule',60,120,300,?,?,?,?,?,?,?)", schedule, schedule, schedule, schedule, schedule, schedule, schedule)
        Sql("UPDATE DEVICES SET recordingruleid=1")
        ' A limit of 1 makes the three-hour-old item written below exceed it while the new one
        ' does not.
        Sql("UPDATE SYSTEM2 SET value='1' WHERE variable='METADATALIMIT'")
        Start()
        Dim data As cASQLData = metadata()
        ' Rows go straight into the service's metadata database; the timestamp is a UTC file time
        ' and the date columns are zero.
        data.PrepareQuery(1, "INSERT INTO source(devicesourceid,deviceid,data1,data2,timestamp,year,month,day,hour) VALUES(32,1,?,'',?,0,0,0,0)")
        data.RunOnce(1, "old", Date.UtcNow.AddHours(-3).ToFileTimeUtc())
        data.RunOnce(1, "new", Date.UtcNow.ToFileTimeUtc())
        data.Close()
        ' Lazy runs jumpquarter on the first Jumped call only, so both clock tests share one jump.
        jump = New Lazy(Of List(Of String()))(AddressOf jumpquarter)
    End Sub

    Public Function metadata() As cASQLData
        ' Assigning to the function name sets the return value; the caller must Close it.
        metadata = New cASQLData
        metadata.Open(Path.Combine(ServiceFolder, "data", "metadata.db"))
    End Function

    ''' <summary>The client's messages once the service's clock was set 15 minutes forward (done once).</summary>
    Public Function Jumped() As List(Of String())
        Return jump.Value
    End Function

    Private Function jumpquarter() As List(Of String())
        ' A ping round trip confirms the service answers before the offset is set to +900 seconds,
        ' one quarter.
        Ask("net | ping", "net", "ping")
        File.WriteAllText(clockfile, "+900")
        ' Waits for the timezone and recording-state messages after the jump, then returns all
        ' messages seen.
        WaitFor("system", "timezone")
        WaitFor("states", "recording")
        Return Messages()
    End Function
End Class

''' <summary>The quarter-hour schedule and the periodic jobs, their time brought forward.</summary>
<Collection("service")>
Public Class ClockTests
    Implements IClassFixture(Of ClockFixture)

    Private ReadOnly host As ClockFixture

    Public Sub New(ByVal fixture As ClockFixture)
        host = fixture
    End Sub

    <Fact>
    Public Sub QuarterTickAppliesTheNewQuarterSchedule()
        ' State 2 for device 1 shows the next quarter's 3 was applied.
        Assert.Contains(host.Jumped(), Function(v) v(0) = "states" AndAlso v(1) = "recording" AndAlso v(2) = "1,2")
    End Sub

    <Fact>
    Public Sub PeriodicJobsCleanOldMetadataAndTellClientsTheTimeZone()
        Dim zone() As String = host.Jumped().First(Function(v) v(0) = "system" AndAlso v(1) = "timezone")
        ' The timezone message carries the UTC offset in whole minutes, as the local machine
        ' computes it.
        Assert.Equal(CStr(CInt(TimeZoneInfo.Local.GetUtcOffset(Date.Now).TotalMinutes)), zone(2))
        Dim data As cASQLData = host.metadata()
        ' group_concat joins every remaining data1 value, so exactly new means old was deleted and
        ' new kept.
        Dim rows As cASQLResultSet = data.RunResult("SELECT group_concat(data1) FROM source")
        data.Close()
        Assert.True(rows.Read())
        Assert.Equal("new", rows.Item(0))
    End Sub

End Class
