Partial Public Class sServer

#Region "Administration server and clients"
    ''' <summary>
    ''' Reports a user's action to the administration server's log: log add userid userinternalid
    ''' code data (codes PTZCORE, PTZGOPRESET, PTZSETPRESET, PTZRUNTOUR, PTZAUTOTRACK, PTZPATROL,
    ''' MANUALRECORDING; data is AJoin level 0 of serverid, deviceid and the action's value).
    ''' </summary>
    Private Sub sendlogitemtoadministrator(ByVal userid As Integer, ByVal userinternalid As Integer, ByVal code As String, ByVal data As String)
        If administratorcommander Is Nothing Then Exit Sub
        administratorcommander.SendCommand(New String() {"log", "add", cConvert.ToString(userid), cConvert.ToString(userinternalid), code, data}, 0, False, 0, False)
    End Sub

    ''' <summary>
    ''' Tells clients the server's time zone, so that they show its local times: system timezone
    ''' offset (minutes from UTC now), standard offset, daylight saving now, zone id. A
    ''' clientcontext of -1 tells every client.
    ''' </summary>
    Private Sub sendtimezoneinfo(ByVal clientcontext As Short)
        Dim zone As TimeZoneInfo = TimeZoneInfo.Local
        Dim now As Date = Date.Now
        Dim values() As String = {"system", "timezone", cConvert.ToString(CInt(zone.GetUtcOffset(now).TotalMinutes)), cConvert.ToString(CInt(zone.BaseUtcOffset.TotalMinutes)), cConvert.ToString(zone.IsDaylightSavingTime(now)), zone.Id}
        If clientcontext = -1 Then
            clientcommander.SendCommandToAll(values)
        ElseIf clientcommander.ClientConnected(clientcontext) Then
            clientcommander.SendCommand(values, clientcontext, False, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' The administration server has taken the extended event over: it is no longer resent after a
    ''' reconnect and frees its place among the EVENTMAXOPEN open ones.
    ''' </summary>
    Private Sub handleeventexconfirm(ByVal eventid As String)
        eventdictionary.Remove(eventid)
    End Sub
#End Region

#Region "Event parsers"
    ''' <summary>
    ''' A notification of the camera's own event engine (ioImage): it has no end, so its event
    ''' ends after the reset time, counted again on each repeat.
    ''' </summary>
    Private Sub eventparsernotifynativehandler(ByVal deviceid As Short, ByVal devicesourceid As DeviceSource, ByVal status As Integer)
        eventparserevent(deviceid, devicesourceid, status <> 0, False, 0)
    End Sub

    ''' <summary>
    ''' An ONVIF event of the camera. Each DYNAMICEVENT row of the device whose topic it is, and
    ''' whose source value (when set) it carries, makes it that row's event source: active while it
    ''' carries the row's data value (any event when none is set), ending after the row's reset time.
    ''' </summary>
    Private Sub eventparsernotifyonvifhandler(ByVal deviceid As Short, ByVal source As cDynamicEventSource)
        Dim rows() As DataRow = serverdataset.DYNAMICEVENT.Select("deviceid=" & cConvert.ToString(deviceid))
        For Each row As DataRow In rows
            If Not String.Equals(cConvert.ToString(row("topic")), source.fullname, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim sourcevalue As String = cConvert.ToString(row("source"))
            Dim datavalue As String = cConvert.ToString(row("data"))
            If sourcevalue <> "" AndAlso Not source.sourceparameters.ContainsValue(sourcevalue) Then Continue For
            If datavalue = "" Then
                eventparserevent(deviceid, cConvert.ToInteger(row("sourceid")), True, False, cConvert.ToInteger(row("resettime")))
            Else
                eventparserevent(deviceid, cConvert.ToInteger(row("sourceid")), source.dataparameters.ContainsValue(datavalue), True, cConvert.ToInteger(row("resettime")))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts the event of a device source that turns active, when its schedule makes it
    ''' significant. An open event of an active source stays open while it is active; otherwise its
    ''' reset time runs (again). resettime above 0 replaces the source's own.
    ''' </summary>
    Private Sub eventparserevent(ByVal deviceid As Short, ByVal source As Integer, ByVal active As Boolean, ByVal activesource As Boolean, ByVal resettime As Integer)
        Dim usermessage As String = ""
        Dim condition, sourceresettime, duration, dynamicsource, extendedhandling, significancy As Integer
        Dim eventsourceid As Integer = GetDeviceEventSource(serverid, deviceid, CType(source, DeviceSource))

        If Not centrallock() Then Exit Sub
        Try
            If basedevicedescriptors(deviceid - 1) Is Nothing OrElse basedevicedescriptors(deviceid - 1).eventlock Then Exit Sub
            If eventsourcetimers.ContainsKey(eventsourceid) Then
                eventsourcetimers(eventsourceid).Enabled = Not (active AndAlso activesource)
            ElseIf active Then
                significancy = getscheduledeventsignificancy(eventsourceid, timer.GetDayIndex, timer.GetQuarterIndex, usermessage, condition, sourceresettime, duration, dynamicsource, extendedhandling)
                If significancy > 0 Then
                    If resettime > 0 Then sourceresettime = resettime
                    writemetadata(CType(source, DeviceSource), deviceid, "", "", timer.GetAbsoluteTimeStamp)
                    eventstartcore(eventsourceid, significancy, usermessage, sourceresettime, duration, "", activesource, extendedhandling)
                End If
            End If
        Finally
            centralunlock()
        End Try
    End Sub
#End Region

#Region "Backup"
    ''' <summary>
    ''' A recorder has exported one chunk of a backup task: the next chunks follow, each from the
    ''' recorder that holds it; chunks no recorder holds are skipped.
    ''' </summary>
    Private Sub serverbackuptaskcallback(ByVal task As cBackupTask)
        Dim recorderid As Integer
        If Not sharedmutex.TryEnter() Then Exit Sub
        While task.Shift()
            recorderid = getrecordercontext(task.basedeviceid, task.firststamp, False)
            If recorderid <> -1 Then
                recorders(recorderid).Backup(task)
                Exit While
            End If
        End While
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' The camera's edge storage has exported one chunk: the next one follows until the task's
    ''' duration is covered.
    ''' </summary>
    Private Sub edgebackuptaskcallback(ByVal task As cBackupTask)
        If Not sharedmutex.TryEnter() Then Exit Sub
        If task.Shift() AndAlso baseedgestorage(task.basedeviceid - 1) IsNot Nothing Then baseedgestorage(task.basedeviceid - 1).Backup(task)
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Deletes this server's backups (targetpath\S&lt;serverid&gt;\&lt;deviceid&gt;\yyyy_MM_dd, as
    ''' cBackupTask names them) of days more than daylimit days before today.
    ''' </summary>
    Private Sub backupdeleteoldfiles(ByVal state As Object)
        Dim params As cAsyncBackupParams = DirectCast(state, cAsyncBackupParams)
        Dim serverfolder As String = IO.Path.Combine(params.targetpath, "S" & cConvert.ToString(serverid))
        Dim day As Date
        Try
            For Each devicefolder As String In IO.Directory.GetDirectories(serverfolder)
                For Each dayfolder As String In IO.Directory.GetDirectories(devicefolder)
                    If Date.TryParseExact(IO.Path.GetFileName(dayfolder), "yyyy_MM_dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day) AndAlso day < Date.Today.AddDays(-params.daylimit) Then
                        IO.Directory.Delete(dayfolder, True)
                    End If
                Next
            Next
        Catch ex As Exception
            writeloginfo("Backup cleaning of " & serverfolder & ": " & ex.Message, EventLogEntryType.Warning)
        End Try
    End Sub
#End Region

End Class
