' Runs this service's side of the link to the administrator server and the commands that arrive
' over it. On connect, the service sends an identification. The administrator answers with a
' "system identification" message, and an accepted answer leads to a dataset request. The dataset
' reply loads the administrator tables, finishes startup on first load and replays the current
' events. Incoming administrator messages, event-source timer ticks and the motion-window edits
' all run under centrallock/centralunlock. The reconnect and disconnect paths instead use
' sharedmutex and a one-shot administratorwatchdog timer that reopens the commander 30 seconds
' after a failure or disconnect.
Imports System.ServiceProcess
Imports atsCommon
Imports atsCommon.cCommon
Imports atsComm
Imports atsASQLNet
Imports priraRen

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Ends the event tied to an event source's timer and announces the end. With testtimer True
    ''' the stop only happens while the timer is still enabled, which is how the elapsed handler
    ''' calls it. With testtimer False the event is stopped regardless of the timer's state. The
    ''' stop goes out as a four-field "event" message with the source id, the stop time and "0", and
    ''' is then recorded locally through handleevent.
    ''' </summary>
    Private Sub eventstopcore(ByVal eventsourceid As Integer, ByVal testtimer As Boolean)
        Dim eventtimer As cEventTimer
        Dim eventstop As DateTime
        Dim values(3) As String
        ' A source without a timer is silently ignored. Because the entry is removed below, a
        ' second call for the same id does nothing.
        If (Not eventsourcetimers.ContainsKey(eventsourceid)) Then
            Return
        End If
        eventtimer = eventsourcetimers(eventsourceid)
        If (testtimer) Then
            If (Not eventtimer.Enabled) Then
                Return
            End If
        End If
        ' The handler is detached before the timer is removed and closed, so no further Elapsed
        ' callback reaches eventsourcetimerelapsedhandler for a timer that is no longer in
        ' eventsourcetimers.
        RemoveHandler eventtimer.Elapsed, AddressOf eventsourcetimerelapsedhandler
        eventsourcetimers.Remove(eventsourceid)
        eventtimer.Close()
        ' One timestamp is taken and used for both the broadcast and handleevent, so the
        ' administrator, the clients and the local record all carry the same stop time.
        eventstop = Now()
        values(0) = "event"
        values(1) = cConvert.ToString(eventsourceid)
        values(2) = cConvert.ToString(eventstop)
        values(3) = "0"
        ' The same array goes first to the administrator and then to every connected client.
        administratorcommander.SendCommand(values, 0, True, 0, False)
        clientcommander.SendCommandToAll(values)
        ' The stop time is passed in the event-time slot, and every other field is zero or empty.
        handleevent(eventsourceid, eventstop, 0, "", 0, 0, "", "", "", "", 0)
    End Sub

    ''' <summary>
    ''' Timer callback for an event source. It only stops the event if it gets the central lock.
    ''' When centrallock fails, this tick does nothing. The sender carries the event source id, and
    ''' the True flag makes eventstopcore skip timers that are no longer enabled.
    ''' </summary>
    Private Sub eventsourcetimerelapsedhandler(ByVal sender As cEventTimer)
        If (Not centrallock()) Then
            Return
        End If
        eventstopcore(sender.eventsourceid, True)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Deletes every motion window of one device, rebuilds the device's motion parser from what
    ''' remains, broadcasts "reset" to all clients and answers the requesting client with
    ''' "resetresult ok".
    ''' </summary>
    Private Sub handlemotiondetectionreset(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim motionwindows() As cServerDataSet.MOTIONWINDOWSRow
        Dim values(2) As String
        serverdata.RunOnce("DELETE FROM MOTIONWINDOWS WHERE deviceid=" + cConvert.ToString(deviceid))
        ' The cached MOTIONWINDOWS table must be refreshed after the database change, because the
        ' Select below reads the in-memory dataset and would otherwise still see the deleted rows.
        refreshserverdataset("MOTIONWINDOWS", "deviceid,windowid", "")
        ' After the delete, this selection for the device is normally empty, so AttachAll receives
        ' no windows.
        motionwindows = CType(serverdataset.MOTIONWINDOWS.Select("deviceid=" + cConvert.ToString(deviceid)), cServerDataSet.MOTIONWINDOWSRow())
        ' Device ids are 1-based. Device 1 uses basemotionparsers(0).
        ' Only an attached Axis motion parser has a core per window; another would get Axis cores.
        If basedevicedescriptors(deviceid - 1).motionattached AndAlso basedevicedescriptors(deviceid - 1).brandid = cDeviceType.Brands.axis Then
            ' The parser is detached and then re-attached with the current row set, so its windows
            ' match the table exactly.
            basemotionparsers(deviceid - 1).DetachAll()
            basemotionparsers(deviceid - 1).AttachAll(1, 0, motionwindows)
        End If
        values(0) = "motiondetection"
        values(1) = "reset"
        values(2) = cConvert.ToString(deviceid)
        clientcommander.SendCommandToAll(values)
        ' The array is reallocated with one more slot, because the reply to the requester carries
        ' the "ok" status that the broadcast does not.
        values = New String(3) {}
        values(0) = "motiondetection"
        values(1) = "resetresult"
        values(2) = cConvert.ToString(deviceid)
        values(3) = "ok"
        clientcommander.SendCommand(values, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Deletes one motion window of a device and re-attaches the device's remaining windows to its
    ''' motion parser. It then tells all clients about the removal and replies "removeresult ok" to
    ''' the client identified by clientcontext. Other windows of the same device stay in place and
    ''' are attached again.
    ''' </summary>
    Private Sub handlemotiondetectionremove(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal windowid As Integer)
        Dim motionwindows() As cServerDataSet.MOTIONWINDOWSRow
        Dim values(3) As String
        serverdata.RunOnce("DELETE FROM MOTIONWINDOWS WHERE deviceid=" + cConvert.ToString(deviceid) + " AND windowid=" + cConvert.ToString(windowid))
        refreshserverdataset("MOTIONWINDOWS", "deviceid,windowid", "")
        motionwindows = CType(serverdataset.MOTIONWINDOWS.Select("deviceid=" + cConvert.ToString(deviceid)), cServerDataSet.MOTIONWINDOWSRow())
        If basedevicedescriptors(deviceid - 1).motionattached AndAlso basedevicedescriptors(deviceid - 1).brandid = cDeviceType.Brands.axis Then
            basemotionparsers(deviceid - 1).DetachAll()
            basemotionparsers(deviceid - 1).AttachAll(1, 0, motionwindows)
        End If
        values(0) = "motiondetection"
        values(1) = "remove"
        values(2) = cConvert.ToString(deviceid)
        values(3) = cConvert.ToString(windowid)
        clientcommander.SendCommandToAll(values)
        ' Grown to five slots for the reply, which repeats device and window id and adds the "ok"
        ' status.
        values = New String(4) {}
        values(0) = "motiondetection"
        values(1) = "removeresult"
        values(2) = cConvert.ToString(deviceid)
        values(3) = cConvert.ToString(windowid)
        values(4) = "ok"
        clientcommander.SendCommand(values, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Writes a motion window's rectangle, sensitivity, history and object size, reloads the
    ''' device's windows into its motion parser and broadcasts the new values to every client.
    ''' Unlike reset and remove, it sends no result message back to the requesting client.
    ''' </summary>
    Private Sub handlemotiondetectionupdate(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal windowid As Integer, ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal sensitivity As Integer, ByVal history As Integer, ByVal objectsize As Integer)
        Dim motionwindows() As cServerDataSet.MOTIONWINDOWSRow
        Dim values(10) As String
        ' Only the row matching both deviceid and windowid changes. If no such window exists, the
        ' UPDATE touches nothing, yet the broadcast below still goes out.
        serverdata.RunOnce("UPDATE MOTIONWINDOWS SET left=" + cConvert.ToString(left) + ",top=" + cConvert.ToString(top) + ",right=" + cConvert.ToString(right) + ",bottom=" + cConvert.ToString(bottom) + ",sensitivity=" + cConvert.ToString(sensitivity) + ",history=" + cConvert.ToString(history) + ",objectsize=" + cConvert.ToString(objectsize) + " WHERE deviceid = " + cConvert.ToString(deviceid) + " AND windowid = " + cConvert.ToString(windowid))
        refreshserverdataset("MOTIONWINDOWS", "deviceid,windowid", "")
        motionwindows = CType(serverdataset.MOTIONWINDOWS.Select("deviceid=" + cConvert.ToString(deviceid)), cServerDataSet.MOTIONWINDOWSRow())
        If basedevicedescriptors(deviceid - 1).motionattached AndAlso basedevicedescriptors(deviceid - 1).brandid = cDeviceType.Brands.axis Then
            basemotionparsers(deviceid - 1).DetachAll()
            basemotionparsers(deviceid - 1).AttachAll(1, 0, motionwindows)
        End If
        ' The eleven-field broadcast repeats the values in the same order they were written to the
        ' table.
        values(0) = "motiondetection"
        values(1) = "update"
        values(2) = cConvert.ToString(deviceid)
        values(3) = cConvert.ToString(windowid)
        values(4) = cConvert.ToString(left)
        values(5) = cConvert.ToString(top)
        values(6) = cConvert.ToString(right)
        values(7) = cConvert.ToString(bottom)
        values(8) = cConvert.ToString(sensitivity)
        values(9) = cConvert.ToString(history)
        values(10) = cConvert.ToString(objectsize)
        clientcommander.SendCommandToAll(values)
    End Sub

    ''' <summary>
    ''' Dispatches one administrator message under the central lock. values(2) selects the subject
    ''' and, for most subjects, values(3) the action. The remaining fields are read by fixed
    ''' position and converted before the matching handle routine is called. A message whose keys
    ''' match no case falls through to the final centralunlock and is dropped. The lock is held for
    ''' the whole handler call, so the handlers run serialized with the timer and motion-window
    ''' code.
    ''' </summary>
    Private Sub administratorcommandhandler(ByVal sender As cCommander, ByVal values() As String, ByVal clientcontext As Short, ByVal servercontext As Short)
        If (Not centrallock()) Then
            Return
        End If
        ' Messages that arrive after the commander lost its server connection are discarded. The
        ' lock is released on this early exit, as on the others.
        If (Not sender.ServerConnected) Then
            centralunlock()
            Return
        End If
        Select Case values(2)
            Case "system"
                Select Case values(3)
                    Case "identification"
                        Dim result As String
                        Dim devices As Integer
                        Dim id As Short
                        Dim httpport As Integer
                        Dim name As String
                        Dim subdevices As Integer
                        Dim sublocations As Integer
                        Dim minutesresume As Integer
                        Dim sessionid As Long
                        Dim aesstring As String
                        Dim level As Integer
                        ' Fields 4 to 7 are always read. Fields 8 to 13 are optional and keep
                        ' their defaults of 0 or "" when the message is shorter. For example, with
                        ' UBound(values) = 10, fields 8, 9 and 10 are read, while sessionid stays
                        ' 0, aesstring stays "" and level stays 0.
                        result = values(4)
                        id = cConvert.ToShort(values(5))
                        httpport = cConvert.ToInteger(values(6))
                        name = values(7)
                        subdevices = 0
                        sublocations = 0
                        minutesresume = 0
                        sessionid = 0
                        aesstring = ""
                        level = 0
                        ' Fields 8 and 9 are read as a pair. A message that ends at index 8 leaves
                        ' both at 0.
                        If (UBound(values) >= 9) Then
                            subdevices = cConvert.ToInteger(values(8))
                            sublocations = cConvert.ToInteger(values(9))
                        End If
                        If (UBound(values) >= 10) Then
                            minutesresume = cConvert.ToInteger(values(10))
                        End If
                        If (UBound(values) >= 11) Then
                            sessionid = cConvert.ToLong(values(11))
                        End If
                        If (UBound(values) >= 12) Then
                            aesstring = values(12)
                        End If
                        If (UBound(values) >= 13) Then
                            level = cConvert.ToInteger(values(13))
                        End If
                        ' Arguments are passed by position into handlesystemidentification's
                        ' parameter list.
                        handlesystemidentification(result, id, httpport, name, subdevices, sublocations, minutesresume, sessionid, aesstring, level)
                    Case "close"
                        Dim servercontext2 As Short
                        servercontext2 = cConvert.ToShort(values(4))
                        handlesystemclose(servercontext2)
                    Case "time"
                        Dim sysutc As Long
                        sysutc = cConvert.ToLong(values(4))
                        handlesystemtime(sysutc)
                End Select
            Case "dataset"
                Select Case values(3)
                    Case "get"
                        Select Case values(4)
                            Case "administrator"
                                Dim dataset As String
                                Dim checksum As String
                                dataset = values(5)
                                checksum = values(6)
                                handledatasetgetadministrator(dataset)
                        End Select
                End Select
            Case "device"
                Select Case values(3)
                    Case "removebatch"
                        Dim servercontext2 As Short
                        Dim deviceids As String
                        servercontext2 = cConvert.ToShort(values(4))
                        deviceids = values(5)
                        handleadmindeviceremovebatch(servercontext2, deviceids)
                End Select
            Case "eventdevice"
                Select Case values(3)
                    Case "remove"
                        Dim deviceid As Integer
                        deviceid = cConvert.ToInteger(values(4))
                        handleeventdeviceremove(deviceid)
                    Case "ptz"
                        Dim eventsourceid As Integer
                        Dim deviceid As Short
                        Dim ptzcommand As Short
                        Dim preset As Integer
                        eventsourceid = cConvert.ToInteger(values(4))
                        deviceid = cConvert.ToShort(values(5))
                        ptzcommand = cConvert.ToShort(values(6))
                        preset = cConvert.ToInteger(values(7))
                        handleeventdeviceptz(eventsourceid, deviceid, ptzcommand, preset)
                    Case "output"
                        Dim eventsourceid As Integer
                        Dim servercontext2 As Short
                        Dim deviceid As Short
                        Dim delay As Short
                        Dim action As Integer
                        Dim additional As Integer
                        Dim manualtimer As Integer
                        Dim manualduration As Integer
                        eventsourceid = cConvert.ToInteger(values(4))
                        servercontext2 = cConvert.ToShort(values(5))
                        deviceid = cConvert.ToShort(values(6))
                        delay = cConvert.ToShort(values(7))
                        action = cConvert.ToInteger(values(8))
                        additional = cConvert.ToInteger(values(9))
                        manualtimer = cConvert.ToInteger(values(10))
                        manualduration = cConvert.ToInteger(values(11))
                        handleeventdeviceoutput(eventsourceid, servercontext2, deviceid, delay, action, additional, manualtimer, manualduration)
                    Case "mail"
                        Dim eventsourceid As Integer
                        Dim servercontext2 As Short
                        Dim deviceid As Short
                        Dim address As String
                        Dim format As Short
                        Dim actionduration As Short
                        Dim actiontimer As String
                        Dim actiontext As String
                        Dim preimageoffset1 As String
                        Dim preimageoffset2 As String
                        eventsourceid = cConvert.ToInteger(values(4))
                        servercontext2 = cConvert.ToShort(values(5))
                        deviceid = cConvert.ToShort(values(6))
                        address = values(7)
                        format = cConvert.ToShort(values(8))
                        actionduration = cConvert.ToShort(values(9))
                        actiontimer = values(10)
                        actiontext = values(11)
                        preimageoffset1 = values(12)
                        preimageoffset2 = values(13)
                        handleeventdevicemail(eventsourceid, servercontext2, deviceid, address, format, actionduration, actiontimer, actiontext, preimageoffset1, preimageoffset2)
                    Case "url"
                        Dim eventsourceid As Integer
                        Dim servercontext2 As Short
                        Dim deviceid As Short
                        Dim herefiles As String
                        Dim visiblefiles As String
                        Dim url As String
                        Dim mode As String
                        Dim httpintervaltriggers As String
                        Dim httpintervalmilliseconds As String
                        Dim httpusername As String
                        Dim httppassword As String
                        Dim hereurl As String
                        Dim visibleurl As String
                        eventsourceid = cConvert.ToInteger(values(4))
                        servercontext2 = cConvert.ToShort(values(5))
                        deviceid = cConvert.ToShort(values(6))
                        herefiles = values(7)
                        visiblefiles = values(8)
                        url = values(9)
                        mode = values(10)
                        httpintervaltriggers = values(11)
                        httpintervalmilliseconds = values(12)
                        httpusername = values(13)
                        httppassword = values(14)
                        hereurl = values(15)
                        visibleurl = values(16)
                        handleeventdeviceurl(eventsourceid, servercontext2, deviceid, herefiles, visiblefiles, url, mode, httpintervaltriggers, httpintervalmilliseconds, httpusername, httppassword, hereurl, visibleurl)
                    Case "add"
                        Dim serverid As Integer
                        Dim servername As String
                        Dim devicename As String
                        Dim devicetype As String
                        Dim sourcedevicetype As String
                        serverid = cConvert.ToInteger(values(4))
                        servername = values(5)
                        devicename = values(6)
                        devicetype = values(7)
                        sourcedevicetype = values(8)
                        handleeventdeviceadd(serverid, servername, devicename, devicetype, sourcedevicetype)
                End Select
            ' Handles an event reported by the administrator. Every field from 3 to 13 must be
            ' present.
            Case "event"
                Dim eventsourceid As Integer
                Dim eventstart As Date
                Dim eventuserid As Integer
                Dim eventusermessage As String
                Dim eventduration As Integer
                Dim eventresettime As Integer
                Dim eventname1 As String
                Dim eventname2 As String
                Dim eventdata As String
                Dim eventname3 As String
                Dim eventid As Integer
                eventsourceid = cConvert.ToInteger(values(3))
                eventstart = cConvert.ToDate(values(4))
                eventuserid = cConvert.ToInteger(values(5))
                eventusermessage = values(6)
                eventduration = cConvert.ToInteger(values(7))
                eventresettime = cConvert.ToInteger(values(8))
                eventname1 = values(9)
                eventname2 = values(10)
                eventdata = values(11)
                eventname3 = values(12)
                eventid = cConvert.ToInteger(values(13))
                ' Device event sources owned by this server are skipped. Exit Select leaves the
                ' outer Select, so control goes straight to centralunlock without calling
                ' handleevent.
                If (IsEventSourceDevice(eventsourceid)) Then
                    Dim eventsourceserverid As Short
                    Dim eventsourcedeviceid As Short
                    Dim eventsourcedevicesourceid As DeviceSource
                    ParseDeviceEventSource(eventsourceid, eventsourceserverid, eventsourcedeviceid, eventsourcedevicesourceid)
                    If (eventsourceserverid = serverid) Then
                        Exit Select
                    End If
                End If
                ' Time event sources owned by this server are skipped the same way. Sources of any
                ' other kind, or owned by another server, reach handleevent.
                If (IsEventSourceTime(eventsourceid)) Then
                    Dim eventsourceserverid As Short
                    Dim timesourceid As Integer
                    ParseTimeEventSource(eventsourceid, eventsourceserverid, timesourceid)
                    If (eventsourceserverid = serverid) Then
                        Exit Select
                    End If
                End If
                handleevent(eventsourceid, eventstart, eventuserid, eventusermessage, eventduration, eventresettime, eventname1, eventname2, eventdata, eventname3, eventid)
            Case "eventex"
                Select Case values(3)
                    Case "confirm"
                        Dim systemnotificationid As String
                        systemnotificationid = values(4)
                        handleeventexconfirm(systemnotificationid)
                End Select
            Case "server"
                Select Case values(3)
                    Case "update"
                        Dim serverid As Short
                        Dim name As String
                        Dim ipaddresslocal As String
                        Dim ipaddressrouter As String
                        Dim timezone As Integer
                        Dim port As Integer
                        Dim uniqueid As Integer
                        serverid = cConvert.ToShort(values(4))
                        name = values(5)
                        ipaddresslocal = values(6)
                        ipaddressrouter = values(7)
                        timezone = cConvert.ToInteger(values(8))
                        port = cConvert.ToInteger(values(9))
                        uniqueid = cConvert.ToInteger(values(10))
                        handleserverupdate(serverid, name, ipaddresslocal, ipaddressrouter, timezone, port, uniqueid)
                End Select
            Case "deviceeventsource"
                Select Case values(3)
                    Case "add"
                        Dim deviceeventsourceid As Integer
                        Dim deviceeventsourcekeyname As String
                        Dim deviceeventsourcekeyvalue As String
                        deviceeventsourceid = cConvert.ToInteger(values(4))
                        deviceeventsourcekeyname = values(5)
                        deviceeventsourcekeyvalue = values(6)
                        handledeviceeventsourceadd(deviceeventsourceid, deviceeventsourcekeyname, deviceeventsourcekeyvalue)
                    Case "remove"
                        Dim deviceeventsourceid As Integer
                        deviceeventsourceid = cConvert.ToInteger(values(4))
                        handledeviceeventsourceremove(deviceeventsourceid)
                End Select
            Case "object"
                Select Case values(3)
                    Case "remove"
                        Dim objectid As Integer
                        objectid = cConvert.ToInteger(values(4))
                        handleobjectremove(objectid)
                End Select
            Case "objectelement"
                Select Case values(3)
                    Case "remove"
                        Dim objectid As Integer
                        Dim objectelementid As Integer
                        objectid = cConvert.ToInteger(values(4))
                        objectelementid = cConvert.ToInteger(values(5))
                        handleobjectelementremove(objectid, objectelementid)
                End Select
            Case "dynamicschedule"
                Select Case values(3)
                    Case "update"
                        Dim deviceid As Integer
                        Dim devicesourceid As Integer
                        deviceid = cConvert.ToInteger(values(4))
                        devicesourceid = cConvert.ToInteger(values(5))
                        handledynamicscheduleupdate(deviceid, devicesourceid)
                End Select
            Case "cluster"
                Select Case values(3)
                    Case "failover"
                        Dim serverid As Short
                        Dim clusterclients As String
                        Dim clustersessionid As Integer
                        serverid = cConvert.ToShort(values(4))
                        clusterclients = values(5)
                        clustersessionid = cConvert.ToInteger(values(6))
                        handleclusterfailover(serverid, clusterclients, clustersessionid)
                    Case "resume"
                        Dim serverid As Short
                        serverid = cConvert.ToShort(values(4))
                        handleclusterresume(serverid)
                End Select
            Case "timesource"
                Select Case values(3)
                    Case "remove"
                        Dim clientcontext2 As Short
                        Dim timesourceid As Integer
                        clientcontext2 = cConvert.ToShort(values(4))
                        timesourceid = cConvert.ToInteger(values(5))
                        handleadmintimesourceremove(clientcontext2, timesourceid)
                End Select
            Case "data"
                Select Case values(3)
                    Case "replicate"
                        ' Replication messages carry a third key in values(4), which chooses
                        ' between control messages and data-row messages.
                        Select Case values(4)
                            Case "control"
                                Dim replicateid As Integer
                                Dim [type] As Short
                                replicateid = cConvert.ToInteger(values(5))
                                [type] = cConvert.ToShort(values(6))
                                handledatareplicatecontrol(replicateid, [type])
                            Case "datarows"
                                Dim replicateid As Integer
                                Dim [type] As Short
                                Dim rows As Integer
                                Dim tablecode As Integer
                                Dim eventsourceid As Integer
                                Dim datacode As Integer
                                Dim datax As String
                                replicateid = cConvert.ToInteger(values(5))
                                [type] = cConvert.ToShort(values(6))
                                rows = cConvert.ToInteger(values(7))
                                tablecode = cConvert.ToInteger(values(8))
                                eventsourceid = cConvert.ToInteger(values(9))
                                datacode = cConvert.ToInteger(values(10))
                                datax = values(11)
                                handledatareplicatedatarows(replicateid, [type], rows, tablecode, eventsourceid, datacode, datax)
                        End Select
                End Select
        End Select
        ' Every path that gets past the lock and the connection check ends here, including
        ' unmatched keys and skipped events.
        centralunlock()
    End Sub

    ''' <summary>
    ''' Called when an administrator connect attempt finishes. On failure (result &lt; 0), it arms
    ''' the watchdog for one retry in 30 seconds. On success, it sends the identification that the
    ''' administrator answers with "system identification".
    ''' </summary>
    Private Sub administratorconnectedhandler(ByVal sender As cCommander, ByVal result As Integer, ByVal address As String, ByVal servercontext As Short)
        Dim values(4) As String
        If (Not centrallock()) Then
            Return
        End If
        If (administratorwatchdog Is Nothing) Then
            ' The watchdog is created on first use with due time and period -1, meaning disabled,
            ' and is armed later through Change.
            administratorwatchdog = New System.Threading.Timer(AddressOf administratorwatchdogelapsed, Nothing, -1, -1)
        End If
        If (result < 0) Then
            ' Period -1 makes the retry one-shot. Another retry only happens if a later failure or
            ' disconnect arms the timer again.
            administratorwatchdog.Change(30000, -1)
            centralunlock()
            Return
        End If
        ' The identification carries the service version, the commander's local address and
        ' keyforcedserverid.
        values(0) = "system"
        values(1) = "identification"
        values(2) = atssystem.version
        values(3) = administratorcommander.LocalAddress2
        values(4) = cConvert.ToString(keyforcedserverid)
        administratorcommander.SendCommand(values, 0, False, 0, False)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Requests the administrator dataset. The reply arrives as "dataset get administrator" through
    ''' administratorcommandhandler and is loaded by handledatasetgetadministrator.
    ''' </summary>
    Private Sub getadministratordataset()
        Dim values(2) As String
        values(0) = "dataset"
        values(1) = "get"
        values(2) = "administrator"
        administratorcommander.SendCommand(values, 0, False, 0, False)
    End Sub

    ''' <summary>
    ''' Applies the administrator's identification reply and decides whether the session continues.
    ''' If accepted, it stores the identity, raises the feature level if needed, renumbers event
    ''' sources to the current serverid, resumes a pending cluster and requests the dataset. If not,
    ''' it closes the commander and either calls updateserver or schedules a reconnect.
    ''' </summary>
    Private Sub handlesystemidentification(ByVal result As String, ByVal id As Short, ByVal devices As Integer, ByVal name As String, ByVal updatecode As Integer, ByVal httpport As Integer, ByVal availableoffline As Integer, ByVal sessionid As Long, ByVal aesstring As String, ByVal level As Integer)
        Dim idrecentlyassigned As Boolean
        ' An id of 1000 or more is accepted only when no DEVICES row has an id above 128. For
        ' example, id 1005 with a device row of id 200 is not accepted. Ids below 1000 are always
        ' accepted.
        If (id >= 1000) Then
            ' UBound of an empty row array is -1, so the comparison is True exactly when the
            ' selection finds no rows.
            idrecentlyassigned = UBound(CType(serverdataset.DEVICES.Select("id>128"), cServerDataSet.DEVICESRow())) = -1
        Else
            idrecentlyassigned = True
        End If
        If (idrecentlyassigned) Then
            ' An id of 0 leaves the current serverid unchanged, although the other identity fields
            ' are still replaced.
            If id > 0 Then
                serverid = id
            End If
            serverdevices = devices
            servername = name
            serveravailableoffline = availableoffline
            serversessionid = sessionid
            serveraesstring = aesstring
            ' The key bytes are decoded from the Base64 text that is also stored as
            ' serveraesstring.
            serveraeskey = Convert.FromBase64String(aesstring)
        End If
        ' License status is only refreshed once startup has completed. During the first
        ' connection, the dataset load below triggers start2 instead.
        If (startupcompleted) Then
            updatelicensestatus()
        End If
        ' The session is dropped for id 0, for a level below the local feature level, or for an id
        ' that was not accepted. Only updatecode 2 leads to updateserver. Every other value
        ' retries the connection after 30 seconds.
        If (id = 0 Or level < atssystem.featurelevel Or Not idrecentlyassigned) Then
            closeadministratorcommander()
            If (updatecode = 2) Then
                updateserver(httpport)
            Else
                administratorwatchdog.Change(30000, -1)
            End If
            Return
        End If
        ' The feature level is only ever raised here, both in the SYSTEM table and in memory, so a
        ' lower level from a later reply leads to the rejection branch above instead.
        If (level > atssystem.featurelevel) Then
            serverdata.RunOnce("UPDATE SYSTEM SET value='" + cConvert.ToString(level) + "' WHERE variable='FEATURELEVEL'")
            atssystem.featurelevel = level
        End If
        Dim eventsourceid As Integer
        Dim deviceid As Short
        Dim devicesourceid As DeviceSource
        Dim eventsourceserverid As Short
        Dim eventsourcedeviceid As Short
        Dim eventsourcedevicesourceid As DeviceSource
        Dim modified As Boolean
        ' Every EVENTSOURCES row is parsed as a device event source. Any row whose encoded server
        ' id differs from the current serverid gets a new id, built from serverid and the row's
        ' own deviceid and devicesourceid. This keeps ids consistent after the server id changes.
        For i As Integer = 0 To serverdataset.EVENTSOURCES.Rows.Count() - 1
            eventsourceid = serverdataset.EVENTSOURCES(i).id
            ParseDeviceEventSource(eventsourceid, eventsourceserverid, eventsourcedeviceid, eventsourcedevicesourceid)
            deviceid = CShort(serverdataset.EVENTSOURCES(i).deviceid)
            devicesourceid = CType(serverdataset.EVENTSOURCES(i).devicesourceid, DeviceSource)
            If (eventsourceserverid <> serverid) Then
                Dim neweventsourceid As Integer
                neweventsourceid = GetDeviceEventSource(serverid, deviceid, devicesourceid)
                serverdata.RunOnce("UPDATE EVENTSOURCES SET id=" + cConvert.ToString(neweventsourceid) + " WHERE id=" + cConvert.ToString(eventsourceid))
                modified = True
            End If
        Next
        ' The cached table is reloaded, with the active=1 filter, only when at least one id was
        ' rewritten.
        If (modified) Then
            refreshserverdataset("EVENTSOURCES", "id", "active=1")
        End If
        ' A cluster server id above 0 resumes that cluster through clusterresumecore before the
        ' dataset is requested.
        If (clusterserverid > 0) Then
            clusterresumecore(clusterserverid)
        End If
        ' Only an accepted identification gets this far. The dataset request leads to
        ' handledatasetgetadministrator.
        getadministratordataset()
    End Sub

    ''' <summary>
    ''' One-shot watchdog callback. It rebuilds the administrator commander and starts a new
    ''' connection, whose outcome arrives in administratorconnectedhandler. If sharedmutex is
    ''' already held, the callback returns without reconnecting. The order matters: close the old
    ''' commander, open a new one, set the connection keys and then connect.
    ''' </summary>
    Private Sub administratorwatchdogelapsed(ByVal sender As Object)
        If (Not sharedmutex.TryEnter()) Then
            Return
        End If
        closeadministratorcommander()
        openadministratorcommander()
        administratorcommander.SetConnectionParams(1, connectiondeskey, connectiondesiv, connectionaeskey, connectionaesiv)
        administratorcommander.Connect(keyadmin, atssystem.administratorport, keylocalip)
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Called when the administrator link drops. It arms the reconnect watchdog for 30 seconds,
    ''' stops the dataset timer until a new dataset is loaded and raises system notification 1002.
    ''' If sharedmutex is busy, none of this happens for that disconnect.
    ''' </summary>
    Private Sub administratordisconnectedhandler(ByVal sender As cCommander, ByVal clientcontext As Short, ByVal servercontext As Short)
        If (Not sharedmutex.TryEnter()) Then
            Return
        End If
        administratorwatchdog.Change(30000, -1)
        datasettimer.Change(-1, -1)
        runsystemnotifications2(1002, keyadmin)
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Loads the administrator dataset from XML and resumes normal operation. Every table is
    ''' emptied first, so the XML replaces rows rather than merging with rows from an earlier load.
    ''' The reader prohibits DTDs and has no resolver.
    ''' </summary>
    Private Sub handledatasetgetadministrator(ByVal administratorxml As String)
        Dim t As DataTable
        For Each t In administratordataset.Tables()
            t.Clear()
        Next
        Dim reader As New IO.StringReader(administratorxml)
        Dim settings As New System.Xml.XmlReaderSettings()
        settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        settings.XmlResolver = Nothing
        Using xmlreader As System.Xml.XmlReader = System.Xml.XmlReader.Create(reader, settings)
            administratordataset.ReadXml(xmlreader)
        End Using
        reader.Close()
        ' Startup is finished on the first load only. Later reloads after a reconnect just refresh
        ' the tables.
        If (Not startupcompleted) Then
            start2()
        End If
        ' The dataset timer is restarted here, reversing the stop done in
        ' administratordisconnectedhandler.
        datasettimer.Change(INPUTCHECKINTERVAL, DATASETINTERVAL)
        runsystemnotifications(2001, keyadmin)
        ' The same array is reused for each event. All thirteen slots are overwritten on every
        ' pass, so nothing carries over between events.
        Dim values(12) As String
        Dim kvp As KeyValuePair(Of String, cEvent)
        ' Replays each event currently held in eventdictionary to the administrator as an "eventex
        ' event" message, so the administrator learns of events that are already running after the
        ' link comes back.
        For Each kvp In eventdictionary
            Dim e As cEvent
            e = kvp.Value()
            values(0) = "eventex"
            values(1) = "event"
            values(2) = cConvert.ToString(e.eventsourceid)
            values(3) = cConvert.ToString(e.time)
            values(4) = cConvert.ToString(e.significancy)
            values(5) = e.usermessage
            values(6) = cConvert.ToString(e.duration)
            values(7) = cConvert.ToString(e.resettime)
            values(8) = e.name1
            values(9) = e.name2
            values(10) = e.data
            values(11) = e.name3
            values(12) = e.eventid
            administratorcommander.SendCommand(values, 0, True, 0, False)
        Next
    End Sub

End Class
