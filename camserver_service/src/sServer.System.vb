' Handles one server's incoming commands and notifications. Event-notification settings become
' rows in the administrator dataset. Event mails are built from HTML templates. System, media,
' device and metadata requests are carried out, and replies go back through clientcommander,
' either to the requesting client context or to every client. The handlers share the server and
' administrator datasets, the per-device entries in basedevicedescriptors and the
' eventsourcetimers map. Metadata and recorder-disk handling run between centrallock and
' centralunlock, and the restriction rewrite runs between serverdata.EnsureAtomicStart and
' EnsureAtomicStop so its delete and inserts stay together.
Option Explicit On

Imports atscommon
Imports atscomm.cConvert
Imports atscomm.cConnection
Imports atscomm.cReceiver
Imports atscomm.cAddresses
Imports atscomm.mStrings
Imports atscommon.mLog
Imports atsasqlnet.cASQLResultSet
Imports atsasqlnet.cASQLData
Imports atscommon.cCommon
Imports System.Threading

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region " Variables "

#End Region

#Region " Methods "

#Region " Handling - Event - Device "

    ''' <summary>
    ''' Stores a mail-notification rule for a device event and creates or updates the SMTP settings
    ''' kept for the same server id, so one server id always has at most one SMTP row touched here.
    ''' </summary>
    Private Sub handleeventdevicemail(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal addressto As String, ByVal snapshotnumber As Short, ByVal snapshotdelay As Short, ByVal smtpserver As String, ByVal addressfrom As String, ByVal username As String, ByVal password As String)
        Dim newid As Integer
        Dim eventmailrow As atscommon.cAdministratorDataSet.EVENTMAILRow
        Dim smtprow As atscommon.cAdministratorDataSet.SMTPRow
        Dim r() As atscommon.cAdministratorDataSet.EVENTMAILRow
        Dim t() As atscommon.cAdministratorDataSet.SMTPRow

        ' The new id is the id of the last row returned by Select plus one, and 1 for an empty
        ' table; for rows with ids 1, 2 and 5 in that order the new row gets 6.
        r = CType(administratordataset.EVENTMAIL.Select, atscommon.cAdministratorDataSet.EVENTMAILRow())
        If UBound(r) = -1 Then
            newid = 1
        Else
            newid = r(UBound(r)).id + 1
        End If
        eventmailrow = administratordataset.EVENTMAIL.NewEVENTMAILRow
        With eventmailrow
            .id = newid
            .eventsourceid = eventsourceid
            .serverid = CInt(serverid)
            .deviceid = CInt(deviceid)
            .addressto = addressto
            .snapshotnumber = snapshotnumber
            .snapshotdelay = snapshotdelay
        End With
        administratordataset.EVENTMAIL.AddEVENTMAILRow(eventmailrow)
        ' The SMTP table is keyed here by the server id, so the mail settings passed with each
        ' rule replace whatever that server had before.
        t = CType(administratordataset.SMTP.Select("id=" + atscomm.cConvert.ToString(serverid)), atscommon.cAdministratorDataSet.SMTPRow())
        If UBound(t) = -1 Then
            smtprow = administratordataset.SMTP.NewSMTPRow
            smtprow.id = CInt(serverid)
            smtprow.server = smtpserver
            smtprow.addressfrom = addressfrom
            smtprow.username = username
            smtprow.password = password
            administratordataset.SMTP.AddSMTPRow(smtprow)
        Else
            t(0).server = smtpserver
            t(0).addressfrom = addressfrom
            t(0).username = username
            t(0).password = password
            ' AcceptChanges commits the edited fields on the existing row so it returns to the
            ' Unchanged state; a newly added row is left in the Added state instead.
            t(0).AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Stores a URL-notification rule with ten URL slots for a device event, using the same
    ''' last-id-plus-one numbering as the mail rules.
    ''' </summary>
    Private Sub handleeventdeviceurl(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal url0 As String, ByVal url1 As String, ByVal url2 As String, ByVal url3 As String, ByVal url4 As String, ByVal url5 As String, ByVal url6 As String, ByVal url7 As String, ByVal url8 As String, ByVal url9 As String)
        Dim newid As Integer
        Dim eventurlrow As atscommon.cAdministratorDataSet.EVENTURLRow
        Dim r() As atscommon.cAdministratorDataSet.EVENTURLRow

        r = CType(administratordataset.EVENTURL.Select, atscommon.cAdministratorDataSet.EVENTURLRow())
        If UBound(r) = -1 Then
            newid = 1
        Else
            newid = r(UBound(r)).id + 1
        End If
        eventurlrow = administratordataset.EVENTURL.NewEVENTURLRow
        With eventurlrow
            .id = newid
            .eventsourceid = eventsourceid
            .serverid = CInt(serverid)
            .deviceid = CInt(deviceid)
            .url0 = url0
            .url1 = url1
            .url2 = url2
            .url3 = url3
            .url4 = url4
            .url5 = url5
            .url6 = url6
            .url7 = url7
            .url8 = url8
            .url9 = url9
        End With
        administratordataset.EVENTURL.AddEVENTURLRow(eventurlrow)
    End Sub

#End Region

#Region " Handling - Event - Common "

    ''' <summary>
    ''' Fills subject and body by reference from one of three templates, chosen by the kind of event
    ''' source id. Each kind is tested on its own and a later match would overwrite an earlier one.
    ''' If a template reads as empty, the method leaves at once with the subject already set and the
    ''' body empty, so callers must check the body.
    ''' </summary>
    Private Sub composeeventmail(ByVal eventsourceid As Integer, ByVal time As Date, ByVal significancy As Integer, ByVal usermessage As String, ByVal name1 As String, ByVal name2 As String, ByVal data As String, ByRef subject As String, ByRef body As String)
        Dim serverid1 As Short
        Dim deviceid As Short
        Dim source As DeviceSource
        Dim serverid2 As Integer
        Dim id As Integer
        Dim externals() As atscommon.cAdministratorDataSet.DEVICEEVENTSOURCESRow
        Dim external As String

        ' Device
        If IsEventSourceDevice(eventsourceid) Then
            ' Splits the event source id into its server id, device id and device source, which
            ' pick the placeholders below.
            ParseDeviceEventSource(eventsourceid, serverid1, deviceid, source)
            subject = "NORTEVIO Security - " + name1
            body = reademailbody("event1mail.htm")
            If body = "" Then Exit Sub
            MailReplace(body, "atsserverid", atscomm.cConvert.ToString(serverid1))
            MailReplace(body, "atsservername", name1)
            MailReplace(body, "atsdeviceid", atscomm.cConvert.ToString(deviceid))
            MailReplace(body, "atsdevicename", name2)
            ' The time is formatted as day.month.year with day and month lacking leading zeros and
            ' a 24-hour clock, for example 9.3 style dates rather than 09.03.
            MailReplace(body, "atstime", Format(time, "d.M.yyyy HH:mm:ss"))
            MailReplace(body, "atseventdata", data)
            MailReplace(body, "atsusermessage", usermessage)
            MailValidateMarker(body, "am", CInt(source))
            ' Sources 51 to 100 are mapped onto DEVICEEVENTSOURCES ids 1 to 50 by subtracting 50,
            ' so source 53 looks up id 3; a missing row or any other source fills the external
            ' placeholder with an empty string.
            If source >= 51 And source <= 100 Then
                externals = CType(administratordataset.DEVICEEVENTSOURCES.Select("id=" + atscomm.cConvert.ToString(CInt(source) - 51 + 1)), atscommon.cAdministratorDataSet.DEVICEEVENTSOURCESRow())
                If UBound(externals) > -1 Then
                    external = externals(0).description
                Else
                    external = ""
                End If
                MailReplace(body, "atsexternal", external)
            Else
                MailReplace(body, "atsexternal", "")
            End If
        End If

        ' External
        If IsEventSourceExternal(eventsourceid) Then
            ParseExternalEventSource(eventsourceid, serverid2, id)
            subject = "NORTEVIO Security - " + name1
            ' The external template has no event-data placeholder filled, unlike the device and
            ' time templates.
            body = reademailbody("event2mail.htm")
            If body = "" Then Exit Sub
            MailReplace(body, "atsserverid", atscomm.cConvert.ToString(serverid2))
            MailReplace(body, "atsservername", name1)
            MailReplace(body, "atsdeviceid", atscomm.cConvert.ToString(id))
            MailReplace(body, "atsdevicename", name2)
            MailReplace(body, "atstime", Format(time, "d.M.yyyy HH:mm:ss"))
            MailReplace(body, "atsusermessage", usermessage)
        End If

        ' Time
        Dim serverid3 As Short
        Dim id3 As Integer

        If IsEventSourceTime(eventsourceid) Then
            ParseTimeEventSource(eventsourceid, serverid3, id3)
            subject = "NORTEVIO Security - " + name1
            body = reademailbody("event3mail.htm")
            If body = "" Then Exit Sub
            MailReplace(body, "atsserverid", atscomm.cConvert.ToString(serverid3))
            MailReplace(body, "atsservername", name1)
            MailReplace(body, "atsid", atscomm.cConvert.ToString(id3))
            MailReplace(body, "atsname", name2)
            MailReplace(body, "atstime", Format(time, "d.M.yyyy HH:mm:ss"))
            MailReplace(body, "atseventdata", data)
            MailReplace(body, "atsusermessage", usermessage)
        End If
    End Sub


#End Region

#Region " Handling - System "

    ''' <summary>
    ''' Acts only when the close command names this server. It shuts the administrator connection,
    ''' arms the watchdog to fire once after 30 seconds (a period of -1 means no repeat) and stops
    ''' the dataset timer.
    ''' </summary>
    Private Sub handlesystemclose(ByVal serverid As Short)

        If Me.serverid <> serverid Then Exit Sub

        ' Shutdown
        closeadministratorcommander()

        ' Activate administrator watchdog for 30 seconds
        administratorwatchdog.Change(30000, -1)

        ' Stop dataset timer
        datasettimer.Change(-1, -1)
    End Sub

    ''' <summary>
    ''' Ignores updates for other servers; the stored name and counters change first so that
    ''' updatelicensestatus sees the new device count and flags.
    ''' </summary>
    Private Sub handleserverupdate(ByVal id As Short, ByVal name As String, ByVal lanaddress As String, ByVal wanaddress As String, ByVal devices As Integer, ByVal availableoffline As Integer, ByVal replicatedata1 As Integer)
        If serverid <> id Then Exit Sub
        servername = name
        serverdevices = devices
        serveravailableoffline = availableoffline
        serverreplicatedata1 = replicatedata1
        updatelicensestatus()
    End Sub

    ''' <summary>
    ''' Turns a client-supplied value into a numeric SQL literal, using the invariant culture so
    ''' "1.5" and "1.5e2" parse the same on every locale. The "R" format gives back a string that
    ''' parses to the same double, so "1.5e2" becomes "150". Anything that does not parse, including
    ''' an empty string, becomes NULL, so only a number or NULL reaches the statement text.
    ''' </summary>
    Private Function sqlnumber(ByVal value As String) As String
        Dim number As Double

        If Double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then
            Return number.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    ''' <summary>
    ''' Replaces a user's device restrictions and tells all clients. The comma-separated lists are
    ''' matched by position, so permissions, ptzpriorities and recordlimits need at least as many
    ''' entries as devices or the indexing fails. "ALL" only deletes, leaving no rows for the user.
    ''' </summary>
    Private Sub handlesystemrestrict(ByVal clientcontext As Short, ByVal userid As Integer, ByVal userinternalid As Integer, ByVal devices As String, ByVal permissions As String, ByVal ptzpriorities As String, ByVal recordlimits As String)
        Dim devicerc(), permissionrc(), ptzpriorityrc(), recordlimitrc() As String
        Dim i As Integer
        Dim r(7) As String

        ' The delete and every insert run inside one atomic section; Finally ends it even when a
        ' statement throws, and in that case the exception leaves the method before the refresh
        ' and the messages below.
        serverdata.EnsureAtomicStart()
        Try

        ' Remove any existing restrictions
        serverdata.RunOnce("DELETE FROM RESTRICTIONS WHERE userid=" & atscomm.cConvert.ToString(userid) & " AND userinternalid=" & atscomm.cConvert.ToString(userinternalid))

        If devices <> "ALL" Then
            devicerc = devices.Split(",")
            permissionrc = permissions.Split(",")
            ptzpriorityrc = ptzpriorities.Split(",")
            recordlimitrc = recordlimits.Split(",")
            ' Device, PTZ priority and record limit go through sqlnumber, and single quotes in the
            ' permission text are doubled so it stays one SQL string literal.
            For i = 0 To UBound(devicerc) Step 1
                ' Add device for the user
                serverdata.RunOnce("INSERT INTO RESTRICTIONS(userinternalid,userid,deviceid,rights,ptzpriority,recordlimit) VALUES(" & atscomm.cConvert.ToString(userinternalid) & "," & atscomm.cConvert.ToString(userid) & "," & sqlnumber(devicerc(i)) & ",'" & permissionrc(i).Replace("'", "''") & "'," & sqlnumber(ptzpriorityrc(i)) & "," & sqlnumber(recordlimitrc(i)) & ")")
            Next
        End If

        Finally
            serverdata.EnsureAtomicStop()
        End Try

        ' Refresh server dataset and database rights
        refreshserverdataset("RESTRICTIONS", "userinternalid", "")

        ' Send changes
        r(0) = "system"
        r(1) = "restrict"
        r(2) = atscomm.cConvert.ToString(userid)
        r(3) = atscomm.cConvert.ToString(userinternalid)
        r(4) = devices
        r(5) = permissions
        r(6) = ptzpriorities
        r(7) = recordlimits
        clientcommander.SendCommandToAll(r)
        ReDim r(4)
        r(0) = "system"
        r(1) = "restrictresult"
        r(2) = atscomm.cConvert.ToString(userid)
        r(3) = atscomm.cConvert.ToString(userinternalid)
        r(4) = "ok"
        clientcommander.SendCommand(r, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Sets the machine clock from a UTC file-time stamp converted to local time. If the zone uses
    ''' daylight saving (a non-zero delta counts as True), any time within 5 hours of that year's
    ''' change-over start or end is ignored: a stamp 3 hours after the start gives a span of 3 hours
    ''' and the clock is left alone.
    ''' </summary>
    Private Sub handlesystemtime(ByVal absolutetimestamp As Long)
        Dim time As DateTime
        Dim daylight As TimeZone
        Dim dl As System.Globalization.DaylightTime
        Dim s As TimeSpan
        Dim e As TimeSpan

        time = DateTime.FromFileTimeUtc(absolutetimestamp).ToLocalTime
        daylight = TimeZone.CurrentTimeZone
        dl = daylight.GetDaylightChanges(time.Year)

        ' Check for daylight interventions around start or end
        If dl.Delta.Ticks Then
            s = time.Subtract(dl.Start)
            e = time.Subtract(dl.End)
            If Math.Abs(s.TotalHours) < 5 Or Math.Abs(e.TotalHours) < 5 Then
                Exit Sub
            End If
        End If

        ' Set local time
        atsSetLocalTime(time.Year, time.Month, time.Day, time.Hour, time.Minute, time.Second, time.Millisecond)

        atsSetLocalTime(time.Year, time.Month, time.Day, time.Hour, time.Minute, time.Second, time.Millisecond)
    End Sub

    ''' <summary>
    ''' Answers a ping by sending "net ping" back to the requesting client context only.
    ''' </summary>
    Private Sub handlenetping(ByVal clientcontext As Short)
        Dim r(1) As String

        r(0) = "net"
        r(1) = "ping"
        clientcommander.SendCommand(r, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Turns a recorder disk status code into a system notification and an event log entry.
    ''' Recorder id 0 is ignored and nothing happens unless the central lock is obtained. Codes 1 to
    ''' 3 report the installation disk as the first three characters of rootpath, such as a drive
    ''' root "C:\", while code 0 reports the failing path. Any other code only releases the lock.
    ''' </summary>
    Private Sub recorderdiskstatushandler(ByVal id As Integer, ByVal path As String, ByVal code As Integer)

        If id = 0 Then Exit Sub
        If Not centrallock() Then Exit Sub

        Select Case code
            Case 0
                runsystemnotifications(1, "Recorder " + CStr(id) + ": " + path)
                writeloginfo("Recorder " + CStr(id) + ": A write error occurred in " + path + ".", EventLogEntryType.Error)
            Case 1
                runsystemnotifications(3, "Recorder " + CStr(id) + ": " + rootpath.Substring(0, 3))
                writeloginfo("Recorder " + CStr(id) + ": Free space error on installation disk.", EventLogEntryType.Error)
            Case 2
                runsystemnotifications(2, "Recorder " + CStr(id) + ": " + rootpath.Substring(0, 3))
                writeloginfo("Recorder " + CStr(id) + ": A write error occurred on installation disk.", EventLogEntryType.Error)
            Case 3
                runsystemnotifications(1001, "Recorder " + CStr(id) + ": " + rootpath.Substring(0, 3))
                writeloginfo("Recorder " + CStr(id) + ": Free space warning on installation disk (less than 900 MB).", EventLogEntryType.Warning)
        End Select

        centralunlock()
    End Sub

#End Region

#Region " Administrator Commander "

    ''' <summary>
    ''' The watchdog timer is created once, with due time and period -1 so it stays idle until
    ''' handlesystemclose or others arm it. A new commander is built on every call, with its
    ''' connect, disconnect and command events wired to this class.
    ''' </summary>
    Private Sub openadministratorcommander()
        If administratorwatchdog Is Nothing Then administratorwatchdog = New System.Threading.Timer(AddressOf administratorwatchdogelapsed, Nothing, -1, -1)
        administratorcommander = New atscomm.cCommander(ConnectionType.Administrator, "nortevio", "observer", 0)
        AddHandler administratorcommander.Status1, AddressOf administratorconnectedhandler
        AddHandler administratorcommander.Status2, AddressOf administratordisconnectedhandler
        AddHandler administratorcommander.Command, AddressOf administratorcommandhandler
    End Sub

    ''' <summary>
    ''' Stops the watchdog and detaches the three handlers before Close, so a closed commander
    ''' cannot call back into this class; with no commander only the watchdog is stopped.
    ''' </summary>
    Private Sub closeadministratorcommander()
        If administratorwatchdog IsNot Nothing Then administratorwatchdog.Change(-1, -1)
        If administratorcommander Is Nothing = False Then
            RemoveHandler administratorcommander.Status1, AddressOf administratorconnectedhandler
            RemoveHandler administratorcommander.Status2, AddressOf administratordisconnectedhandler
            RemoveHandler administratorcommander.Command, AddressOf administratorcommandhandler
            administratorcommander.Close()
        End If
    End Sub

#End Region

#Region " Handling - Media "

    ''' <summary>
    ''' Loads a device's events between two stamps and replies with them. The stamps are read as
    ''' DateTime ticks in local time and turned into UTC file times for the recorder query.
    ''' </summary>
    Private Sub handlemedialoadevents(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long)
        Dim events As String
        Dim t0 As Long
        Dim t1 As Long
        Dim rcontext As Integer
        Dim r(5) As String

        ' Convert the absolute timestamps to universal timestamps
        t0 = New Date(firststamp).ToUniversalTime.ToFileTimeUtc
        t1 = New Date(laststamp).ToUniversalTime.ToFileTimeUtc

        ' Get context (default is 0 no matter what)
        rcontext = getrecordercontext(deviceid, t0, False)
        If rcontext = -1 Then
            rcontext = 0
            t1 = 0
        End If

        ' Get data
        events = recorddata(rcontext).RunResult(100, 0, 0, Nothing, New Object() {deviceid, t0, t1}).ToString

        ' Forward data
        r(0) = "media"
        r(1) = "loadevents"
        r(2) = atscomm.cConvert.ToString(deviceid)
        ' The reply echoes the original local stamps, not the converted ones, so the client can
        ' match it to its request.
        r(3) = atscomm.cConvert.ToString(firststamp)
        r(4) = atscomm.cConvert.ToString(laststamp)
        r(5) = events
        clientcommander.SendCommand(r, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Same flow as handlemedialoadevents, but reads bookmarks with an inline query over the
    ''' half-open range t0 up to but excluding t1; with the fallback end of 0 that range is empty
    ''' for any positive t0.
    ''' </summary>
    Private Sub handlemedialoadbookmarks(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long)
        Dim bookmarks As String
        Dim t0 As Long
        Dim t1 As Long
        Dim rcontext As Integer
        Dim r(5) As String

        ' Convert the absolute timestamps to universal timestamps
        t0 = New Date(firststamp).ToUniversalTime.ToFileTimeUtc
        t1 = New Date(laststamp).ToUniversalTime.ToFileTimeUtc

        ' Get context (default is 0 no matter what)
        rcontext = getrecordercontext(deviceid, t0, False)
        If rcontext = -1 Then
            rcontext = 0
            t1 = 0
        End If

        ' Get bookmarks
        bookmarks = recorddata(rcontext).RunResult("SELECT * FROM bookmark WHERE deviceid=" + atscomm.cConvert.ToString(deviceid) + " AND timestamp>=" + atscomm.cConvert.ToString(t0) + " AND timestamp<" + atscomm.cConvert.ToString(t1) + " ORDER BY id").ToString

        ' Forward data
        r(0) = "media"
        r(1) = "loadbookmarks"
        r(2) = atscomm.cConvert.ToString(deviceid)
        r(3) = atscomm.cConvert.ToString(firststamp)
        r(4) = atscomm.cConvert.ToString(laststamp)
        r(5) = bookmarks
        clientcommander.SendCommand(r, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Same as handlemedialoadevents, but the session id is echoed so the client can match the
    ''' reply to its session.
    ''' </summary>
    Private Sub handlemedialoadeventsm(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal sessionid As Long)
        Dim events As String
        Dim t0 As Long
        Dim t1 As Long
        Dim rcontext As Integer
        Dim r(6) As String

        ' Convert the absolute timestamps to universal timestamps
        t0 = New Date(firststamp).ToUniversalTime.ToFileTimeUtc
        t1 = New Date(laststamp).ToUniversalTime.ToFileTimeUtc

        ' Get context (default is 0 no matter what)
        rcontext = getrecordercontext(deviceid, t0, False)
        If rcontext = -1 Then
            rcontext = 0
            t1 = 0
        End If

        ' Get data
        events = recorddata(rcontext).RunResult(100, 0, 0, Nothing, New Object() {deviceid, t0, t1}).ToString

        ' Forward data
        r(0) = "media"
        r(1) = "loadeventsm"
        r(2) = atscomm.cConvert.ToString(deviceid)
        r(3) = atscomm.cConvert.ToString(firststamp)
        r(4) = atscomm.cConvert.ToString(laststamp)
        r(5) = atscomm.cConvert.ToString(sessionid)
        r(6) = events
        clientcommander.SendCommand(r, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Builds per-day, per-device recording statistics. Extended mode reads statex for the listed
    ''' devices, with each id passed through sqlnumber, and the plain mode reads stat for all
    ''' devices. Rows are ordered by day and device so rows sharing a key come one after another and
    ''' are merged into one output row.
    ''' </summary>
    Private Sub handlemedialoadstats(ByVal clientcontext As Short, ByVal usercontext As Integer, ByVal sessionid As Long, ByVal extended As Boolean, ByVal deviceids As String, ByVal recordlimits As String)
        Dim cday As Integer
        Dim cdeviceid As Short
        Dim c As Integer
        Dim d As Short
        Dim l As Integer, m As Integer, n As Integer, m1 As Integer, m2 As Integer
        Dim r As String()
        Dim rs, rsm As atsasqlnet.cASQLResultSet
        Dim data(5) As String

        If extended Then
            ' Each comma-separated id becomes a numeric literal or NULL before being joined back
            ' into the IN list, so "3,x,5" becomes "3,NULL,5".
            If deviceids IsNot Nothing Then deviceids = String.Join(",", Array.ConvertAll(Of String, String)(deviceids.Split(","c), AddressOf sqlnumber))
            rs = recordcontrol.RunResult("SELECT * FROM statex WHERE deviceid IN(" + deviceids + ") ORDER BY day,deviceid")
        Else
            rs = recordcontrol.RunResult("SELECT * FROM stat ORDER BY day,deviceid")
        End If
        ' The output set has one column fewer than the source, because the copy loop below drops
        ' source column 2.
        rsm = New atsasqlnet.cASQLResultSet(rs.ColumnCount - 1)

        While rs.Read
            c = atscomm.cConvert.ToInteger(rs.Item(0))
            d = atscomm.cConvert.ToShort(rs.Item(1))
            ' The copy skips source column 2: with 5 source columns, r gets 4 entries taken from
            ' columns 0, 1, 3 and 4.
            ReDim r(rs.ColumnCount - 2)
            n = 0
            For l = 0 To UBound(r)
                r(l) = rs.Item(n)
                n = n + 1
                If n = 2 Then n = n + 1
            Next
            ' A row with the same day and device as the previous row is merged into the last
            ' output row through UpdateRecord, with different arguments in extended and plain
            ' mode; a new key starts a new output row and becomes the current key.
            If cday = c And cdeviceid = d Then
                If extended Then
                    rsm.UpdateRecord(r, 2, 2)
                Else
                    rsm.UpdateRecord(r, 1, 2)
                End If
            Else
                rsm.AddRecord(r)
                cday = c
                cdeviceid = d
                m = getdaydate(c).Year
                If m1 = 0 Then m1 = m
                m2 = m
            End If
        End While

        ' Apply record limits
        applyrecordlimits(rsm, recordlimits)

        ' Reset total count
        rsm.SetTotalCount(rsm.RowCount)

        ' Reply
        data(0) = "media"
        data(1) = "loadstats"
        data(2) = atscomm.cConvert.ToString(usercontext)
        data(3) = atscomm.cConvert.ToString(sessionid)
        data(4) = rsm.ToString
        data(5) = atscomm.cConvert.ToString(extended)
        clientcommander.SendCommand(data, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Per-device version of handlemedialoadstats: reads stat for one device, drops column 2 the
    ''' same way, merges consecutive rows of the same day, then applies record limits and replies
    ''' with the device, user context and session.
    ''' </summary>
    Private Sub handlemedialoadstatsm(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal usercontext As Integer, ByVal sessionid As Long, ByVal recordlimits As String)
        Dim cday As Integer, ccount As Integer
        Dim c As Integer
        Dim l As Integer, o As Integer
        Dim r As String(), rs As atsasqlnet.cASQLResultSet, rsm As atsasqlnet.cASQLResultSet
        Dim d(5) As String

        rs = recordcontrol.RunResult("SELECT * FROM stat WHERE deviceid=" + atscomm.cConvert.ToString(deviceid) + " ORDER BY day,deviceid")
        rsm = New atsasqlnet.cASQLResultSet(rs.ColumnCount - 1)
        While rs.Read
            c = atscomm.cConvert.ToInteger(rs.Item(0))
            ReDim r(rs.ColumnCount - 2)
            o = 0
            For l = 0 To UBound(r)
                r(l) = rs.Item(o)
                o = o + 1
                If o = 2 Then o = o + 1
            Next
            ' Because the query is filtered to one device, the day alone decides the merge; ccount
            ' rises by one for each new day started.
            If cday = c Then
                rsm.UpdateRecord(r, 1, 2)
            Else
                rsm.AddRecord(r)
                cday = c
                ccount += 1
            End If
        End While

        ' Apply record limits
        applyrecordlimits(rsm, recordlimits)

        ' Reset total count
        rsm.SetTotalCount(rsm.RowCount)

        ' Reply
        d(0) = "media"
        d(1) = "loadstatsm"
        d(2) = atscomm.cConvert.ToString(deviceid)
        d(3) = atscomm.cConvert.ToString(usercontext)
        d(4) = atscomm.cConvert.ToString(sessionid)
        d(5) = rsm.ToString
        clientcommander.SendCommand(d, clientcontext, False, 0, False)
    End Sub

#End Region

#Region " Handling - Device "

    ''' <summary>
    ''' Rebuilds a device from its current dataset rows. It needs both the device row and its stream
    ''' 1 row and does nothing if either is missing.
    ''' </summary>
    Private Sub handledevicereattach(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim d(2) As String
        Dim dr() As atscommon.cServerDataSet.DEVICESRow
        Dim sr() As atscommon.cServerDataSet.STREAMSRow
        Dim db As cBackupDescriptor
        Dim a As atscommon.cServerDataSet.DEVICESRow

        dr = CType(serverdataset.DEVICES.Select("id=" + atscomm.cConvert.ToString(deviceid)), atscommon.cServerDataSet.DEVICESRow())
        sr = CType(serverdataset.STREAMS.Select("deviceid=" + atscomm.cConvert.ToString(deviceid) + " AND streamid=1"), atscommon.cServerDataSet.STREAMSRow())
        If UBound(dr) = -1 Or UBound(sr) = -1 Then Exit Sub

        ' Fill backup descriptor
        db = getbackupdescriptor(basedevicedescriptors(deviceid - 1))

        ' Detach device
        detachdevice(deviceid, False)

        ' Reinitialize
        a = getaudiodevicerow(dr(0), serverdataset)
        ' The audio row, device type and dynamic address row are looked up again from the server
        ' dataset, so the reattached device reflects the current configuration.
        attachdevice(dr(0), sr(0), a, getdevicetype(a, False), getdynamicaddressrow(dr(0).id, serverdataset), db, False)

        ' Send states
        sendrecorderstates(-1, deviceid)

        ' Update all clients
        d(0) = "device"
        d(1) = "reattach"
        d(2) = atscomm.cConvert.ToString(deviceid)
        clientcommander.SendCommandToAll(d)
    End Sub

#End Region

#Region " Handling - Metadata "

    ''' <summary>
    ''' Processes one metadata message under the central lock. A context above -1 means the message
    ''' goes to that client unchanged. Otherwise the device's own metadata is parsed, unless its
    ''' descriptor is missing or its eventlock is set.
    ''' </summary>
    Private Sub metadatahandlersync(ByVal context As Short, ByVal deviceid As Short, ByVal metadata As String)
        Dim r(3) As String, sentences() As String, words() As String

        ' Lock acquire
        If centrallock() = False Then Exit Sub

        If context > -1 Then

            ' Forward visual metadata
            r(0) = "metadata"
            r(1) = "data"
            r(2) = atscomm.cConvert.ToString(deviceid)
            r(3) = metadata
            clientcommander.SendCommand(r, context, False, -1, False)

        ElseIf basedevicedescriptors(deviceid - 1) IsNot Nothing AndAlso Not basedevicedescriptors(deviceid - 1).eventlock Then

            ' Handle client metadata
            sentences = atscomm.mStrings.ASplit(1, metadata)
            For Each metasentence As String In sentences
                words = atscomm.mStrings.ASplit(0, metasentence)
                Select Case words(0)
                    Case "M"
                        metadatamotionsentence(deviceid, words)
                    Case "I"
                        metadatainputsentence(deviceid, words)
                    Case "P"
                        metadatapingsentence(deviceid, words)
                    Case "L"
                        metadatalicenseplatesentence(deviceid, words)
                    Case "N"
                        metadatamotion2sentence(deviceid, words)
                    Case "A"
                        metadataanalyticsentence(deviceid, words)
                End Select
            Next
        End If

        centralunlock()
    End Sub

    ''' <summary>
    ''' Queues metadata for later processing instead of handling it on the caller's thread.
    ''' metadataqueuehandle is waited on before the enqueue and set afterwards, so one producer at a
    ''' time touches the queue; metadatastatehandle is set before that release to wake the consumer.
    ''' </summary>
    Private Sub metadatahandlerasync(ByVal context As Short, ByVal deviceid As Short, ByVal data As String)
        Dim state As cMetadataState

        state = New cMetadataState
        state.context = context
        state.deviceid = deviceid
        state.metadata = data
        metadataqueuehandle.WaitOne()
        metadataqueue.Enqueue(state)
        metadatastatehandle.Set()
        metadataqueuehandle.Set()
    End Sub

    ''' <summary>
    ''' Handles a motion sentence whose words are window index (1 to 5), level and threshold. A
    ''' level at or above the threshold activates that window, and the device's motion state becomes
    ''' active when the first window turns on. It becomes inactive only when all five windows are
    ''' off.
    ''' </summary>
    Private Sub metadatamotionsentence(ByVal deviceid As Short, ByVal metawords() As String)
        Dim t As Boolean
        Dim s, significancy As Integer, m, e, sessionid As Integer
        Dim et As sServer.cEventTimer
        Dim key As Integer
        Dim external As String
        Dim a As Boolean
        Dim index, window, status As Integer

        ' Verify window and status
        index = atscomm.cConvert.ToInteger(metawords(1))
        status = atscomm.cConvert.ToInteger(metawords(2))
        window = atscomm.cConvert.ToInteger(metawords(3))
        If index < 1 Or index > 5 Then Exit Sub

        ' If device has no motion then return
        If basedevicedescriptors(deviceid - 1).motionattached = False Then Exit Sub

        ' With level 40 and threshold 30 the window counts as active; with level 20 it counts as
        ' inactive.
        If status >= window Then

            ' No active window then set it active
            a = basedevicedescriptors(deviceid - 1).motionawindows(index - 1) > 0
            If a = False Then

                ' Set window active
                basedevicedescriptors(deviceid - 1).motionawindows(index - 1) = 1

                ' Handle motion state change from inactive to active
                If basedevicedescriptors(deviceid - 1).motionstatus = 0 Then
                    basedevicedescriptors(deviceid - 1).motionstatus = 1

                    ' Get event timer for motion event
                    key = getdeviceeventsource(serverid, deviceid, DeviceSource.Motion1)
                    t = eventsourcetimers.ContainsKey(key)
                    If t Then et = eventsourcetimers.Item(key) Else et = Nothing
                    ' An existing event timer means an event is still running: disabling it keeps
                    ' the event going rather than starting a new one.
                    If t Then

                        ' There was event timer active, reset timer

                        ' Disable event timer
                        et.Enabled = False
                    Else

                        ' No event timer was active, see if event is started
                        external = ""
                        ' With no running timer the schedule decides: a significancy above 0
                        ' records the metadata first and then starts the event with the schedule's
                        ' values and session id.
                        significancy = getscheduledeventsignificancy(key, timer.GetDayIndex, timer.GetQuarterIndex, external, s, m, e, 0, sessionid)

                        ' Check if there is event and start of event can be accepted
                        If significancy > 0 Then

                            ' Write meta data
                            writemetadata(DeviceSource.Motion1, deviceid, "", "", timer.GetAbsoluteTimeStamp)

                            ' Start event
                            eventstartcore(key, significancy, external, m, e, "", True, sessionid)
                        End If
                    End If
                End If
            End If
        Else

            ' If no active window then return
            a = basedevicedescriptors(deviceid - 1).motionawindows(index - 1) > 0
            If a = False Then Exit Sub

            ' Deactivate window
            basedevicedescriptors(deviceid - 1).motionawindows(index - 1) = 0

            ' Handle motion state change from active to inactive
            If basedevicedescriptors(deviceid - 1).motionstatus = 1 Then

                ' Check if all windows are deactivated (genoro motion)
                a = False
                For i = 0 To 4
                    If basedevicedescriptors(deviceid - 1).motionawindows(i) > 0 Then
                        a = True
                        Exit For
                    End If
                Next

                ' If all windows deactivated switch off the motion detector
                If a = False Then
                    basedevicedescriptors(deviceid - 1).motionstatus = 0

                    ' Start event timer
                    key = getdeviceeventsource(serverid, deviceid, DeviceSource.Motion1)
                    t = eventsourcetimers.ContainsKey(key)
                    If t Then
                        et = eventsourcetimers.Item(key)
                    Else
                        Exit Sub
                    End If
                    et.Enabled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles an input sentence whose words are input index (1 to 8) and status (0 or 1). Inputs
    ''' not attached on the device are ignored, as is a schedule lookup returning -1.
    ''' </summary>
    Private Sub metadatainputsentence(ByVal deviceid As Short, ByVal metawords() As String)
        Dim source As DeviceSource
        Dim t As Boolean
        Dim sa, sid, se, schedulesignificancy, dl, s1 As Integer
        Dim et As sServer.cEventTimer
        Dim key As Integer
        Dim external As String

        ' Verify index and status
        Dim index As Integer = atscomm.cConvert.ToInteger(metawords(1))
        Dim status As Integer = atscomm.cConvert.ToInteger(metawords(2))
        If index < 1 Or index > 8 Then Exit Sub
        If status < 0 Or status > 1 Then Exit Sub

        ' If device has no input then return
        If basedevicedescriptors(deviceid - 1).inputattached(index - 1) = False Then Exit Sub

        ' Get equivalent source
        source = cDeviceSourceHelp.GetSourceForInput(index)

        ' Get event source id
        external = ""
        key = getdeviceeventsource(serverid, deviceid, source)

        ' Get and validate schedule
        schedulesignificancy = getscheduledeventsignificancy(key, timer.GetDayIndex, timer.GetQuarterIndex, external, sa, sid, se, dl, s1)
        If schedulesignificancy = -1 Then Exit Sub

        ' A status different from the schedule value sa is treated as activation: with sa = 1,
        ' status 0 activates and status 1 deactivates.
        If status <> sa Then

            ' Handle input state change from inactive to active
            If basedevicedescriptors(deviceid - 1).inputstatus(index - 1) = 0 Then
                basedevicedescriptors(deviceid - 1).inputstatus(index - 1) = 1

                ' Get event timer for input event
                t = eventsourcetimers.ContainsKey(key)
                If t Then
                    et = eventsourcetimers.Item(key)
                Else
                    et = Nothing
                End If
                ' A running event timer is disabled so the current event continues. Otherwise the
                ' dynamic schedule is updated when dl is above 0, and an event starts if the
                ' schedule's significancy is above 0.
                If t Then

                    ' There was event timer active, reset timer

                    ' Disable event timer
                    et.Enabled = False
                Else

                    ' Update dynamic schedule
                    If dl > 0 Then updatedynamicschedule(key, True)

                    ' No event timer was active, see if event is started

                    ' Check if there is event and start of event can be accepted
                    If schedulesignificancy > 0 Then
                        writemetadata(source, deviceid, "", "", timer.GetAbsoluteTimeStamp)
                        eventstartcore(key, schedulesignificancy, external, sid, se, "", True, s1)
                    End If
                End If
            End If
        Else

            ' Handle input state change from active to inactive
            If basedevicedescriptors(deviceid - 1).inputstatus(index - 1) = 1 Then
                basedevicedescriptors(deviceid - 1).inputstatus(index - 1) = 0

                ' Update dynamic schedule
                updatedynamicschedule(key, False)

                ' Start event timer
                If eventsourcetimers.ContainsKey(key) Then eventsourcetimers.Item(key).Enabled = True
            End If
        End If
    End Sub

#End Region

#End Region

End Class
