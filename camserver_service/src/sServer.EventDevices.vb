' Maintains the event configuration of devices for the camera server service. Event devices, PTZ
' presets, outputs, mail and URL actions and dynamic schedules live in the in-memory administrator
' dataset, and the removal and add handlers edit only that dataset. Event sources and symbolic
' names are written to the database through serverdata first, then reloaded with
' refreshserverdataset and broadcast to clients through clientcommander, so the order is always
' write, then refresh, then broadcast. getscheduledeventsignificancy reads the refreshed
' serverdataset to rate an event source for a given day and quarter. The handlers share the
' serverset reader, basedevicedescriptors and baseioparsers, all indexed or keyed by device id.
Imports atscommon.cCommon
Imports atscomm.cConvert
Imports atscomm.mStrings
Imports atscomm
Imports System.ServiceProcess

Partial Public Class sServer
    Inherits ServiceBase

#Region " Thread functions "

    ''' <summary>
    ''' Removes all event configuration tied to each device in a comma-separated id list, in two
    ''' passes. The first pass deletes rows whose event source belongs to the device. The second
    ''' deletes rows where the device is the target of some other source's action, along with its
    ''' dynamic schedules. Only the administrator dataset changes. A device listed twice finds no
    ''' rows on its second pass.
    ''' </summary>
    Private Sub handleadmindeviceremovebatch(ByVal serverid As Short, ByVal deviceids As String)
        'Argument parsing
        Dim af() As String = deviceids.Split(","c)
        Dim eventsource As Short
        For i As Integer = 0 To UBound(af)
            ' Each list item is the device id, which is also passed to GetDeviceEventSource as the
            ' device part of the event source id.
            eventsource = ToShort(af(i))
            'Update the event configuration
            ' Remove all event devices
            Dim eventsourceidmin As Integer = GetDeviceEventSource(serverid, eventsource, 0)
            ' The ids returned for source 0 and source 255 are used as inclusive bounds covering
            ' every event source of this device on this server.
            Dim eventsourceidmax As Integer = GetDeviceEventSource(serverid, eventsource, 255)
            ' Select returns an array snapshot, so removing rows from the table inside the loop
            ' does not disturb the iteration.
            Dim eventdevicerows() As atscommon.cAdministratorDataSet.EVENTDEVICESRow = administratordataset.EVENTDEVICES.Select("eventsourceid>=" & cConvert.ToString(eventsourceidmin) & " AND eventsourceid<=" & cConvert.ToString(eventsourceidmax))
            For j As Integer = 0 To UBound(eventdevicerows)
                administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(eventdevicerows(j))
            Next j
            ' Remove all event device ptzs
            Dim eventptzrows() As atscommon.cAdministratorDataSet.EVENTPTZRow = administratordataset.EVENTPTZ.Select("eventsourceid>=" & cConvert.ToString(eventsourceidmin) & " AND eventsourceid<=" & cConvert.ToString(eventsourceidmax))
            For j As Integer = 0 To UBound(eventptzrows)
                administratordataset.EVENTPTZ.RemoveEVENTPTZRow(eventptzrows(j))
            Next j
            ' Remove in the event outputs
            Dim eventoutputrows() As atscommon.cAdministratorDataSet.EVENTOUTPUTRow = administratordataset.EVENTOUTPUT.Select("eventsourceid>=" & cConvert.ToString(eventsourceidmin) & " AND eventsourceid<=" & cConvert.ToString(eventsourceidmax))
            For j As Integer = 0 To UBound(eventoutputrows)
                administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(eventoutputrows(j))
            Next j
            ' Remove in the event mail
            Dim eventmailrows() As atscommon.cAdministratorDataSet.EVENTMAILRow = administratordataset.EVENTMAIL.Select("eventsourceid>=" & cConvert.ToString(eventsourceidmin) & " AND eventsourceid<=" & cConvert.ToString(eventsourceidmax))
            For j As Integer = 0 To UBound(eventmailrows)
                administratordataset.EVENTMAIL.RemoveEVENTMAILRow(eventmailrows(j))
            Next j
            ' Remove in the event url
            Dim eventurlrows() As atscommon.cAdministratorDataSet.EVENTURLRow = administratordataset.EVENTURL.Select("eventsourceid>=" & cConvert.ToString(eventsourceidmin) & " AND eventsourceid<=" & cConvert.ToString(eventsourceidmax))
            For j As Integer = 0 To UBound(eventurlrows)
                administratordataset.EVENTURL.RemoveEVENTURLRow(eventurlrows(j))
            Next j
            'Remove the devices in other event source
            ' Remove all event devices
            eventdevicerows = administratordataset.EVENTDEVICES.Select("serverid=" & cConvert.ToString(serverid) & " AND deviceid=" & cConvert.ToString(eventsource))
            ' Second pass: the same tables are now filtered by serverid and deviceid, which
            ' catches rows where this device is acted on by another device's event.
            For j As Integer = 0 To UBound(eventdevicerows)
                administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(eventdevicerows(j))
            Next j
            ' Remove all event device ptzs
            eventptzrows = administratordataset.EVENTPTZ.Select("serverid=" & cConvert.ToString(serverid) & " AND deviceid=" & cConvert.ToString(eventsource))
            For j As Integer = 0 To UBound(eventptzrows)
                administratordataset.EVENTPTZ.RemoveEVENTPTZRow(eventptzrows(j))
            Next j
            ' Remove in the event outputs
            eventoutputrows = administratordataset.EVENTOUTPUT.Select("serverid=" & cConvert.ToString(serverid) & " AND deviceid=" & cConvert.ToString(eventsource))
            For j As Integer = 0 To UBound(eventoutputrows)
                administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(eventoutputrows(j))
            Next j
            ' Remove in the event mail
            eventmailrows = administratordataset.EVENTMAIL.Select("serverid=" & cConvert.ToString(serverid) & " AND deviceid=" & cConvert.ToString(eventsource))
            For j As Integer = 0 To UBound(eventmailrows)
                administratordataset.EVENTMAIL.RemoveEVENTMAILRow(eventmailrows(j))
            Next j
            ' Remove in the event url
            eventurlrows = administratordataset.EVENTURL.Select("serverid=" & cConvert.ToString(serverid) & " AND deviceid=" & cConvert.ToString(eventsource))
            For j As Integer = 0 To UBound(eventurlrows)
                administratordataset.EVENTURL.RemoveEVENTURLRow(eventurlrows(j))
            Next j
            ' Remove the dynamical schedules
            Dim dynamicschedulerows() As atscommon.cAdministratorDataSet.DYNAMICSCHEDULERow = administratordataset.DYNAMICSCHEDULE.Select("serverid=" & cConvert.ToString(serverid) & " AND deviceid=" & cConvert.ToString(eventsource))
            For j As Integer = 0 To UBound(dynamicschedulerows)
                administratordataset.DYNAMICSCHEDULE.RemoveDYNAMICSCHEDULERow(dynamicschedulerows(j))
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Writes one event source of a device to the database, reloads active event sources and
    ''' broadcasts the new settings to all clients. produceresult is a bit field. Value 1 first
    ''' marks every source of the device inactive. Value 2 sends an "ok" reply to the caller and
    ''' reinitialises the device's schedules and inputs. With produceresult 3, both steps happen
    ''' around the write.
    ''' </summary>
    Private Sub handledeviceupdateeventsource(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal devicesourceid As atscommon.DeviceSource, ByVal condition As Integer, ByVal usermessage As String, ByVal schedule0 As String, ByVal schedule1 As String, ByVal schedule2 As String, ByVal schedule3 As String, ByVal schedule4 As String, ByVal schedule5 As String, ByVal schedule6 As String, ByVal eventduration As Integer, ByVal eventresettime As Integer, ByVal dynamicsource As Integer, ByVal dynamicschedule As Integer, ByVal produceresult As Integer, ByVal extendedhandling As Integer)
        ' Parse the argument
        Dim args(19) As String
        ' True when none of the seven day strings contains a '1' or a '2'. For example, seven
        ' strings of only '0' mean the source never triggers by schedule.
        Dim schedulecomplete As Boolean = ((schedule0 & schedule1 & schedule2 & schedule3 & schedule4 & schedule5 & schedule6).IndexOfAny(New Char() {"1"c, "2"c}) = -1)
        ' A source with such a schedule and no dynamic source or schedule is not written at all.
        ' If bit 1 was set, it therefore stays inactive.
        schedulecomplete = (schedulecomplete And (dynamicsource = 0) And (dynamicschedule = 0))
        Dim updatestatement As String
        Dim eventsourceid As Integer

        ' Mark inactive all the eventsources
        If (produceresult And 1) = 1 Then
            ' Runs before the write below, so only the source being written ends with active=1.
            serverdata.RunOnce("UPDATE EVENTSOURCES SET active=0 WHERE deviceid=" & cConvert.ToString(deviceid))
        End If

        'Update the server config in this server current running memory
        serverset = serverdata.RunResult("SELECT id FROM EVENTSOURCES WHERE deviceid=" & cConvert.ToString(deviceid) & " AND devicesourceid=" & cConvert.ToString(devicesourceid))

        ' True when a row for this device and source already exists, which selects UPDATE over
        ' INSERT.
        Dim serversetread As Boolean = serverset.Read

        ' Only an eventsource with an incomplete schedule is written: an update if it exists, otherwise an insert
        If Not schedulecomplete Then
            If serversetread Then
                ' Single quotes are doubled so the text values stay inside their SQL string
                ' literals.
                updatestatement = "UPDATE EVENTSOURCES SET condition=" & cConvert.ToString(condition) & ",usermessage='" & usermessage.Replace("'", "''") & "',schedule0='" & schedule0.Replace("'", "''") & "',schedule1='" & schedule1.Replace("'", "''") & "',schedule2='" & schedule2.Replace("'", "''") & "',schedule3='" & schedule3.Replace("'", "''") & "',schedule4='" & schedule4.Replace("'", "''") & "',schedule5='" & schedule5.Replace("'", "''") & "',schedule6='" & schedule6.Replace("'", "''") & "',eventduration=" & cConvert.ToString(eventduration) & ",eventresettime=" & cConvert.ToString(eventresettime) & ",active=1,dynamicsource=" & cConvert.ToString(dynamicsource) & ",dynamicschedule=" & cConvert.ToString(dynamicschedule) & ",extendedhandling=" & cConvert.ToString(extendedhandling) & " WHERE deviceid=" & cConvert.ToString(deviceid) & " AND devicesourceid=" & cConvert.ToString(devicesourceid)
            Else
                ' A new row's id is derived from the class-level serverid, the device id and the
                ' source id.
                eventsourceid = GetDeviceEventSource(serverid, deviceid, devicesourceid)
                updatestatement = "INSERT INTO EVENTSOURCES(id,deviceid,devicesourceid,condition,usermessage,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,eventduration,eventresettime,active,dynamicsource,dynamicschedule,extendedhandling) VALUES (" & cConvert.ToString(eventsourceid) & "," & cConvert.ToString(deviceid) & "," & cConvert.ToString(devicesourceid) & "," & cConvert.ToString(condition) & ",'" & usermessage.Replace("'", "''") & "','" & schedule0.Replace("'", "''") & "','" & schedule1.Replace("'", "''") & "','" & schedule2.Replace("'", "''") & "','" & schedule3.Replace("'", "''") & "','" & schedule4.Replace("'", "''") & "','" & schedule5.Replace("'", "''") & "','" & schedule6.Replace("'", "''") & "'," & cConvert.ToString(eventduration) & "," & cConvert.ToString(eventresettime) & ",1," & cConvert.ToString(dynamicsource) & "," & cConvert.ToString(dynamicschedule) & "," & cConvert.ToString(extendedhandling) & ")"
            End If
            ' This one statement is either the UPDATE or the INSERT built above.
            serverdata.RunOnce(updatestatement)
        End If

        ' Update the local dataset
        refreshserverdataset("EVENTSOURCES", "id", "active=1")

        ' Send the updated information to all the clients
        args(0) = "device"
        ' The broadcast carries every field, including produceresult, in a fixed 20-slot layout
        ' that clients read by position. It is sent even when schedulecomplete skipped the
        ' database write.
        args(1) = "update"
        args(2) = "eventsource"
        args(3) = cConvert.ToString(deviceid)
        args(4) = cConvert.ToString(devicesourceid)
        args(5) = cConvert.ToString(condition)
        args(6) = usermessage
        args(7) = schedule0
        args(8) = schedule1
        args(9) = schedule2
        args(10) = schedule3
        args(11) = schedule4
        args(12) = schedule5
        args(13) = schedule6
        args(14) = cConvert.ToString(eventduration)
        args(15) = cConvert.ToString(eventresettime)
        args(16) = cConvert.ToString(dynamicsource)
        args(17) = cConvert.ToString(dynamicschedule)
        args(18) = cConvert.ToString(produceresult)
        args(19) = cConvert.ToString(extendedhandling)
        clientcommander.SendCommandToAll(args)

        ' Return the result if requested
        If (produceresult And 2) <> 2 Then Exit Sub
        ' This point is reached only when produceresult has the value-2 bit set. Without that bit,
        ' neither the reply nor the device reinitialisation happens.
        ReDim args(3)
        args(0) = "device"
        args(1) = "updatesourceresult"
        args(2) = cConvert.ToString(deviceid)
        args(3) = "ok"
        ' The reply goes only to the requesting client context, unlike the broadcast above.
        clientcommander.SendCommand(args, clientcontext, False, 0, False)

        ' Reinitialise the schedules, motion detection and input of the device
        Dim drs() As atscommon.cServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        ' Reapplies all per-device state for the current day and quarter. cluster is False, so the
        ' motion, input, ping, recognition and analytics managers all run.
        updatedevice(drs(0), getdevicetype(drs(0), False), timer.GetDayIndex(), timer.GetQuarterIndex(), False)

        ' Initialise the recorder states
        sendrecorderstates(-1, deviceid)
    End Sub

    ''' <summary>
    ''' Removes the rows of one event source from the five per-source action tables in the
    ''' administrator dataset. Unlike the batch removal, it leaves rows where a device is the target
    ''' untouched, and it leaves dynamic schedules alone.
    ''' </summary>
    Private Sub handleeventdeviceremove(ByVal eventsourceid As Integer)
        ' Update the local dataset
        Dim eventdevicerows() As atscommon.cAdministratorDataSet.EVENTDEVICESRow = administratordataset.EVENTDEVICES.Select("eventsourceid=" & cConvert.ToString(eventsourceid))
        Dim j As Integer
        For j = 0 To UBound(eventdevicerows)
            administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(eventdevicerows(j))
        Next j
        ' Remove all event device ptzs
        Dim eventptzrows() As atscommon.cAdministratorDataSet.EVENTPTZRow = administratordataset.EVENTPTZ.Select("eventsourceid=" & cConvert.ToString(eventsourceid))
        For j = 0 To UBound(eventptzrows)
            administratordataset.EVENTPTZ.RemoveEVENTPTZRow(eventptzrows(j))
        Next j
        ' Remove in the event outputs
        Dim eventoutputrows() As atscommon.cAdministratorDataSet.EVENTOUTPUTRow = administratordataset.EVENTOUTPUT.Select("eventsourceid=" & cConvert.ToString(eventsourceid))
        For j = 0 To UBound(eventoutputrows)
            administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(eventoutputrows(j))
        Next j
        ' Remove in the event mail
        Dim eventmailrows() As atscommon.cAdministratorDataSet.EVENTMAILRow = administratordataset.EVENTMAIL.Select("eventsourceid=" & cConvert.ToString(eventsourceid))
        For j = 0 To UBound(eventmailrows)
            administratordataset.EVENTMAIL.RemoveEVENTMAILRow(eventmailrows(j))
        Next j
        ' Remove in the event url
        Dim eventurlrows() As atscommon.cAdministratorDataSet.EVENTURLRow = administratordataset.EVENTURL.Select("eventsourceid=" & cConvert.ToString(eventsourceid))
        For j = 0 To UBound(eventurlrows)
            administratordataset.EVENTURL.RemoveEVENTURLRow(eventurlrows(j))
        Next j
    End Sub

    ''' <summary>
    ''' Appends a PTZ preset action to an event source in the administrator dataset. The new id is
    ''' one more than the id of the last row returned by Select, or 1 for an empty table. For
    ''' example, rows returned with ids 1, 2 and 5 give 6.
    ''' </summary>
    Private Sub handleeventdeviceptz(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal presetid As Integer)
        ' Update the local dataset
        Dim findex As Integer
        Dim eventptzrows() As atscommon.cAdministratorDataSet.EVENTPTZRow = administratordataset.EVENTPTZ.Select
        If UBound(eventptzrows) = -1 Then
            findex = 1
        Else
            findex = eventptzrows(UBound(eventptzrows)).id + 1
        End If
        Dim neweventptzrow As atscommon.cAdministratorDataSet.EVENTPTZRow = administratordataset.EVENTPTZ.NewEVENTPTZRow()
        With neweventptzrow
            .id = findex
            .eventsourceid = eventsourceid
            .serverid = serverid
            .deviceid = deviceid
            .presetid = presetid
        End With
        ' Only the dataset is changed here. Nothing is written to the database.
        administratordataset.EVENTPTZ.AddEVENTPTZRow(neweventptzrow)
    End Sub

    ''' <summary>
    ''' Appends an output action to an event source, using the same next-id rule as the PTZ handler.
    ''' pulse1, pulse2, objectid and elementid are stored unchanged.
    ''' </summary>
    Private Sub handleeventdeviceoutput(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal output As Short, ByVal pulse1 As Integer, ByVal pulse2 As Integer, ByVal objectid As Integer, ByVal elementid As Integer)
        ' Update the local dataset
        Dim findex As Integer
        Dim eventoutputrows() As atscommon.cAdministratorDataSet.EVENTOUTPUTRow = administratordataset.EVENTOUTPUT.Select
        If UBound(eventoutputrows) = -1 Then
            findex = 1
        Else
            findex = eventoutputrows(UBound(eventoutputrows)).id + 1
        End If
        Dim neweventoutputrow As atscommon.cAdministratorDataSet.EVENTOUTPUTRow = administratordataset.EVENTOUTPUT.NewEVENTOUTPUTRow()
        With neweventoutputrow
            .id = findex
            .eventsourceid = eventsourceid
            .serverid = serverid
            .deviceid = deviceid
            .output = output
            .pulse1 = pulse1
            .pulse2 = pulse2
            .objectid = objectid
            .elementid = elementid
        End With
        administratordataset.EVENTOUTPUT.AddEVENTOUTPUTRow(neweventoutputrow)
    End Sub

    ''' <summary>
    ''' Returns one more than the largest value of a column, optionally limited by a WHERE
    ''' condition, so a maximum of 7 gives 8. If the reader yields no row, it returns 1. It reuses
    ''' the shared serverset reader.
    ''' </summary>
    Private Function getnewvalue(ByVal tablename As String, ByVal columnname As String, Optional ByVal condition As String = "") As Integer
        ' Retrieve the information from the database
        serverset = serverdata.RunResult("SELECT MAX(" & columnname & ") FROM " & tablename + IIf(condition <> "", " WHERE " & condition, ""))
        If serverset.Read() Then
            Return ToInteger(serverset.Item(0)) + 1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Renames the inputs and outputs of a device, then refreshes and broadcasts the names. The
    ''' number of updates comes from the device type's input and output counts, not from the array
    ''' lengths. Each array must therefore hold at least that many entries.
    ''' </summary>
    Private Sub handledeviceupdatesymbolicnames(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal inputnames As String, ByVal outputnames As String)
        'parse input and output data into array
        Dim args(5) As String
        Dim inputdata() As String = ASplit(0, inputnames)
        Dim outputdata() As String = ASplit(0, outputnames)
        Dim drs() As atscommon.cServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        Dim dt As atscommon.cDeviceType = getdevicetype(drs(0), False)
        Dim inputs As Integer = dt.inputs
        Dim outputs As Integer = dt.outputs
        Dim i As Integer

        ' The per-name updates are grouped between EnsureAtomicStart and EnsureAtomicStop.
        serverdata.EnsureAtomicStart()

        ' Name ids are 1-based, so array element i updates nameid i+1 in the INPUT group.
        For i = 0 To inputs - 1
            serverdata.RunOnce("UPDATE SYMBOLICNAMES SET name='" & inputdata(i).Replace("'", "''") & "' WHERE deviceid=" & cConvert.ToString(deviceid) & " AND [group]='INPUT' AND nameid=" & cConvert.ToString(i + 1))
        Next i
        ' Outputs follow the same 1-based mapping in the OUTPUT group.
        For i = 0 To outputs - 1
            serverdata.RunOnce("UPDATE SYMBOLICNAMES SET name='" & outputdata(i).Replace("'", "''") & "' WHERE deviceid=" & cConvert.ToString(deviceid) & " AND [group]='OUTPUT' AND nameid=" & cConvert.ToString(i + 1))
        Next i

        serverdata.EnsureAtomicStop

        'update dataset
        refreshserverdataset("SYMBOLICNAMES", "id", "")

        ' Send command to all clients carrying along data
        args(0) = "device"
        args(1) = "update"
        args(2) = "symbolicnames"
        args(3) = cConvert.ToString(deviceid)
        args(4) = inputnames
        args(5) = outputnames
        clientcommander.SendCommandToAll(args)
    End Sub

    ''' <summary>
    ''' Applies a device's configuration for a day and quarter. Record streams are always managed,
    ''' while the input, motion, ping, recognition and analytics managers run only when cluster is
    ''' False.
    ''' </summary>
    Private Sub updatedevice(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal devicetype As atscommon.cDeviceType, ByVal day As Integer, ByVal quarter As Integer, ByVal cluster As Boolean)
        ' Set the recordtimes of a certain device
        managerecordstreams(devicerow, day, quarter, False, cluster)
        If Not cluster Then
            ' Set the input and motion detection state
            managemotiondetection(devicerow, devicetype, day, quarter)
            manageinputs(devicerow, devicetype, day, quarter)
            manageping(devicerow, day, quarter)
            managelprecognition(devicerow, day, quarter)
            ' Set the analytics state for the server and the device
            manageserveranalytics(devicerow, devicetype, day, quarter)
            managedeviceanalytics(devicerow, devicetype, day, quarter)
        End If
    End Sub

    ''' <summary>
    ''' Returns the schedule value of an event source for a day and quarter, or -1 when the id is
    ''' not in serverdataset. The row's settings are copied out through the ByRef parameters. A
    ''' fixed schedule gives the digit at the quarter position of that day's string. A dynamic
    ''' schedule gives 2 when its id is in dynamicschedulelist and 0 otherwise.
    ''' </summary>
    Private Function getscheduledeventsignificancy(ByVal eventsourceid As Integer, ByVal day As Integer, ByVal quarter As Integer, Optional ByRef usermessage As String = Nothing, Optional ByRef condition As Integer = 0, Optional ByRef resettime As Integer = 0, Optional ByRef duration As Integer = 0, Optional ByRef dynamicsource As Integer = 0, Optional ByRef extendedhandling As Integer = 0) As Integer
        ' Find the devicesource row that corresponds to the eventsource
        Dim eventsourcerows() As atscommon.cServerDataSet.EVENTSOURCESRow = serverdataset.EVENTSOURCES.Select("id=" & cConvert.ToString(eventsourceid))
        If UBound(eventsourcerows) = -1 Then Return -1 ' the input is incorrect

        ' Update the arguments
        If Not usermessage Is Nothing Then usermessage = eventsourcerows(0).usermessage
        condition = eventsourcerows(0).condition
        resettime = eventsourcerows(0).eventresettime
        duration = eventsourcerows(0).eventduration
        dynamicsource = eventsourcerows(0).dynamicsource
        extendedhandling = eventsourcerows(0).extendedhandling

        ' Calculate the result
        Dim schedule As String
        Dim result As Integer
        ' For a fixed schedule, day 2 and quarter 5 read character 5 of schedule2, so quarter must
        ' lie within that day's string.
        If eventsourcerows(0).dynamicschedule = 0 Then
            ' Get the correct day
            Select Case day
                Case 0
                    schedule = eventsourcerows(0).schedule0
                Case 1
                    schedule = eventsourcerows(0).schedule1
                Case 2
                    schedule = eventsourcerows(0).schedule2
                Case 3
                    schedule = eventsourcerows(0).schedule3
                Case 4
                    schedule = eventsourcerows(0).schedule4
                Case 5
                    schedule = eventsourcerows(0).schedule5
                Case 6
                    schedule = eventsourcerows(0).schedule6
                Case Else
                    schedule = ""
            End Select
            ' Get the correct quarter
            result = ToInteger(schedule.Substring(quarter, 1))
        Else
            ' Search if the schedule holds according to the dynamicschedules loaded
            If dynamicschedulelist.Contains(eventsourcerows(0).dynamicschedule) Then
                ' Dynamic schedules yield only 2 or 0, never 1.
                result = 2
            Else
                result = 0
            End If
        End If
        Return result
    End Function

#End Region

#Region " Devicethread handling "

    ''' <summary>
    ''' Device ids are 1-based, so the descriptor for device n sits at index n-1.
    ''' </summary>
    Private Sub handledevicelockevents(ByVal clientcontext As Short, ByVal deviceid As Short)
        basedevicedescriptors(deviceid - 1).eventlock = True
    End Sub

    ''' <summary>
    ''' Clears the same eventlock flag set by the lock handler.
    ''' </summary>
    Private Sub handledeviceunlockevents(ByVal clientcontext As Short, ByVal deviceid As Short)
        basedevicedescriptors(deviceid - 1).eventlock = False
    End Sub

    ''' <summary>
    ''' Adds one event device row per entry of four parallel lists. The server list sets the loop
    ''' count, so the other three lists need at least as many entries. position is the 1-based list
    ''' order, and no id is assigned here.
    ''' </summary>
    Private Sub handleeventdeviceadd(ByVal eventsourceid As Integer, ByVal servers As String, ByVal devices As String, ByVal alarmviews As String, ByVal recordviews As String)
        ' Parse the argument
        Dim serverargument() As String = ASplit(0, servers)
        Dim deviceargument() As String = ASplit(0, devices)
        Dim alarmviewargument() As String = ASplit(0, alarmviews)
        Dim recordviewargument() As String = ASplit(0, recordviews)

        ' Update the local dataset
        For i As Integer = 0 To UBound(serverargument)
            Dim serverid As Short = ToShort(serverargument(i))
            Dim deviceid As Short = ToShort(deviceargument(i))
            Dim alarmview As Integer = ToInteger(alarmviewargument(i))
            Dim recordview As Integer = ToInteger(recordviewargument(i))
            Dim neweventdevicerow As atscommon.cAdministratorDataSet.EVENTDEVICESRow = administratordataset.EVENTDEVICES.NewEVENTDEVICESRow()
            With neweventdevicerow
                .eventsourceid = eventsourceid
                .position = i + 1
                .serverid = serverid
                .deviceid = deviceid
                .alarmview = alarmview
                .recordview = recordview
            End With
            administratordataset.EVENTDEVICES.AddEVENTDEVICESRow(neweventdevicerow)
        Next i
    End Sub

    ''' <summary>
    ''' Drives an output of a device through its IO parser. It returns without action when there is
    ''' no parser, no device row, or an output number above the count of a configured device type.
    ''' </summary>
    Private Sub handleoutputpulse(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal output As Integer, ByVal pulsetime As Integer)
        ' Retrieve inputparser no support, just return
        If baseioparsers(deviceid - 1) Is Nothing Then Exit Sub

        ' Check if the output does exists
        Dim devicez() As atscommon.cServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        If UBound(devicez) = -1 Then Exit Sub
        ' A devicetypeid of 0 or below skips the output range check.
        If devicez(0).devicetypeid > 0 Then
            Dim devicetypez() As atscommon.cAdministratorDataSet.DEVICETYPESRow = administratordataset.DEVICETYPES.Select("id=" & cConvert.ToString(devicez(0).devicetypeid))
            If output > devicetypez(0).outputs Then Exit Sub
        End If

        ' Activate affected output
        Select Case pulsetime
            ' -1 switches the output off and 0 switches it on, each with Integer.MaxValue as the
            ' duration.
            Case -1
                baseioparsers(deviceid - 1).DeactivateOutput(clientcontext, output, 2147483647)
            Case 0
                baseioparsers(deviceid - 1).ActivateOutput(clientcontext, output, 2147483647)
            Case Else
                ' A positive pulsetime is scaled by INPUTCHECKINTERVAL. Negative values other than
                ' -1 also reach this branch.
                baseioparsers(deviceid - 1).ActivateOutput(clientcontext, output, pulsetime * INPUTCHECKINTERVAL)
        End Select
    End Sub

#End Region

End Class
