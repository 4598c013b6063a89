' Turns event-source occurrences into device actions and undoes them when the event ends, and
' cleans up multicast and metadata state when a client disconnects. handleevent reads the
' configured event rows for a source and drives recording, live distribution, PTZ presets and
' tours, IO outputs, mails and URL calls. It then stores a cEventTimer in eventhandletimers, keyed
' by source id, so the same source is not started twice. When that timer elapses under
' centrallock, or a zero significancy arrives, handleeventstop uses the rows saved in the timer to
' reverse the changes and removes the entry. Client disconnects are passed to the thread pool and
' handled under centrallock, where per-stream multicast counters are decremented.
#Region "Imports"

Imports atscommon
Imports atscomm
Imports zalvatra
Imports privaza
Imports System.IO
Imports priraren
Imports System.ServiceProcess
Imports atsupdate
Imports System.Threading
Imports System.Web.Services.Protocols
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports atsnet
Imports drasario
Imports atstiming

#End Region

''' <summary>
''' The main class of the camera server service. The class is split into several partial class files.
''' </summary>
''' <remarks></remarks>
Partial Public Class sServer
    Inherits ServiceBase

#Region "Types"
#End Region

#Region "Constants"

#End Region

#Region "Declarations"

#End Region

#Region "Eventsource handling and monitoring"

    ''' <summary>
    ''' Starts handling for one event source when significancy is positive, and stops it otherwise.
    ''' Only one handling per source runs at a time: a source already in eventhandletimers is
    ''' ignored until its timer or a stop removes it. The per-device counters raised here
    ''' (recordeventcounter, recordoffcounter, distributionoffcounter) are lowered again by
    ''' handleeventstop, which works from the rows kept in the timer.
    ''' </summary>
    Private Sub handleevent(ByVal eventsourceid As Integer, ByVal time As DateTime, ByVal significancy As Integer, ByVal usermessage As String, ByVal duration As Integer, ByVal resettime As Integer, ByVal name1 As String, ByVal name2 As String, ByVal data As String, ByVal eventid As String, ByVal extendedhandling As Integer)

        ' construct a list of devices to which the source is limited, and form a device-based where subquery
        Dim eventdevice As Short
        Dim temprow As cAdministratorDataSet.EVENTDEVICESRow
        Dim temptable As cAdministratorDataSet.EVENTDEVICESDataTable
        Dim devicerows As cServerDataSet.DEVICESRow()
        Dim eventdevicerows As cAdministratorDataSet.EVENTDEVICESRow()

        ' Device ids taken from the configured EVENTDEVICES rows that have a descriptor on this
        ' server; they become an OR filter appended to every later Select.
        Dim devicelist As New List(Of Short)
        Dim devicefilterstring As String = ""
        Dim devicefiltertype As String = ""

        Dim fulldescriptiontext As String = ""

        ' Zero or negative significancy means the source went inactive, so the else branch stops
        ' any running handling instead.
        If significancy > 0 Then

            ' The recorder id is advanced before the duplicate check, so an ignored repeat
            ' occurrence still uses up one id.
            eventrecorderid = eventrecorderid + 1

            Dim timerexists As Boolean = eventhandletimers.ContainsKey(eventsourceid)
            If timerexists Then
                Return
            End If

            ' either this input is not handled yet or it got new occurence since the handling ended, so start a new handling sequence
            Dim newtimer As New cEventTimer(duration * INPUTCHECKINTERVAL, eventsourceid, eventrecorderid, "")

            ' Rows for this source on this server, ordered by position; used here only to find
            ' which devices have a descriptor.
            eventdevicerows = administratordataset.EVENTDEVICES.Select("eventsourceid=" + cConvert.ToString(eventsourceid) + " AND serverid=" + cConvert.ToString(serverid), "[position]")

            ' formulate live/recording status changes to subsequent devices over eventsourceid
            For p As Integer = 0 To UBound(eventdevicerows)
                eventdevice = eventdevicerows(p).deviceid
                If basedevicedescriptors(eventdevice - 1) IsNot Nothing Then
                    devicelist.Add(eventdevice)
                End If
            Next
            ' For devices 3 and 5 the loop builds " AND (deviceid=3 OR deviceid=5)". Rows for
            ' devices without a descriptor are dropped from every later table.
            If devicelist.Count > 0 Then
                devicefilterstring = " AND ("
                devicefiltertype = " OR "
                For p As Integer = 0 To devicelist.Count - 1
                    If p > 0 Then
                        devicefilterstring += devicefiltertype
                    End If
                    devicefilterstring += "deviceid=" + cConvert.ToString(devicelist(p))
                Next
                devicefilterstring += ")"
            End If
            ' With no usable device the filter becomes " AND deviceid=0", so later selects only
            ' find rows stored with device id 0.
            If devicefilterstring = "" Then
                devicefilterstring = " AND deviceid=0"
            End If

            Dim deviceserverid As Short
            Dim deviceid As Short
            Dim devicesource As DeviceSource
            ' If the id is not a device event source, devicesource keeps its default value 0 and
            ' the configured rows are used below.
            If cCommon.IsEventSourceDevice(eventsourceid) Then
                cCommon.ParseDeviceEventSource(eventsourceid, deviceserverid, deviceid, devicesource)
            End If
            ' The range check admits only source 110. For that source the configured rows are
            ' replaced by one row built here, which targets the source's own device with both
            ' alarmview and recordview set to 1.
            If devicesource >= 110 And devicesource <= 110 Then

                temptable = New cAdministratorDataSet.EVENTDEVICESDataTable

                Select Case devicesource
                    Case 110
                        temprow = temptable.NewEVENTDEVICESRow
                        With temprow
                            .eventsourceid = eventsourceid
                            .position = 1
                            .serverid = deviceserverid
                            .deviceid = deviceid
                            .alarmview = 1
                            .recordview = 1
                        End With
                        ' The row is kept only when the device belongs to this server and has a
                        ' descriptor. Otherwise temptable stays empty and no device is changed;
                        ' manualrecording is then not set.
                        If deviceserverid = serverid Then
                            If basedevicedescriptors(deviceid - 1) IsNot Nothing Then
                                temptable.AddEVENTDEVICESRow(temprow)
                                basedevicedescriptors(deviceid - 1).manualrecording = True
                            End If
                        End If
                End Select
                eventdevicerows = temptable.Select("eventsourceid=" + cConvert.ToString(eventsourceid) + " AND serverid=" + cConvert.ToString(serverid), "[position]")

            Else
                ' Selecting from a copy detaches the rows that are later stored in the timer from
                ' changes made to the live administrator table while the event runs.
                eventdevicerows = administratordataset.EVENTDEVICES.Copy.Select("eventsourceid=" + cConvert.ToString(eventsourceid) + " AND serverid=" + cConvert.ToString(serverid) + devicefilterstring, "[position]")
            End If

            For p As Integer = 0 To UBound(eventdevicerows)
                eventdevice = eventdevicerows(p).deviceid

                ' No descriptor check is needed here: both branches above only produce rows for
                ' devices that have a descriptor.
                basedevicedescriptors(eventdevice - 1).liveeventsourceid = eventsourceid
                basedevicedescriptors(eventdevice - 1).liveeventrecorderid = eventrecorderid
                basedevicedescriptors(eventdevice - 1).liveeventdata = data

                ' recordview 1 forces recording on. The counter allows overlapping events on one
                ' device, and managerecordstreams is called with True to start or keep the stream.
                If eventdevicerows(p).recordview = 1 Then
                    basedevicedescriptors(eventdevice - 1).recordeventsourceid = eventsourceid
                    basedevicedescriptors(eventdevice - 1).recordeventrecorderid = eventrecorderid
                    basedevicedescriptors(eventdevice - 1).recordeventdata = data
                    basedevicedescriptors(eventdevice - 1).recordeventcounter += 1

                    devicerows = serverdataset.DEVICES.Select("id=" + cConvert.ToString(eventdevice))
                    managerecordstreams(devicerows(0), timer.GetDayIndex, timer.GetQuarterIndex, True, False)
                    sendrecorderstates(-1, eventdevice)
                End If

                ' recordview -1 suppresses recording: all five recorders get SpecialAction1 with
                ' False, and the counter records how many events currently hold it off.
                If eventdevicerows(p).recordview = -1 Then
                    basedevicedescriptors(eventdevice - 1).recordoffcounter += 1
                    For recorderindex As Integer = 0 To 4
                        recorders(recorderindex).SpecialAction1(eventdevice, False)
                    Next

                    updatedevicerecordingstatus(eventdevice, -1, 1)
                    sendrecorderstates(-1, eventdevice)
                End If
                ' alarmview -1 suppresses live distribution through the matrix. It is counted the
                ' same way, so handleeventstop re-enables it only when the last event holding it
                ' ends.
                If eventdevicerows(p).alarmview = -1 Then
                    basedevicedescriptors(eventdevice - 1).distributionoffcounter += 1
                    basematrix.SpecialAction1(eventdevice, False)

                    updatedevicelivestatus(eventdevice, 1)
                    sendlivestates(-1, eventdevice)
                End If
            Next

            ' summon the event mechanical parts also (PTZ and relays and commands)

            ' formulate presetting
            Dim eventptzrows As cAdministratorDataSet.EVENTPTZRow() = administratordataset.EVENTPTZ.Select("eventsourceid=" + cConvert.ToString(eventsourceid) + " AND serverid=" + cConvert.ToString(serverid) + devicefilterstring)
            For p As Integer = 0 To UBound(eventptzrows)
                eventdevice = eventptzrows(p).deviceid
                ' The row is skipped unless the device has both a descriptor and a PTZ driver.
                If basedevicedescriptors(eventdevice - 1) IsNot Nothing And baseptzdrivers(eventdevice - 1) IsNot Nothing Then
                    Dim preset As Integer = eventptzrows(p).presetid
                    ' A preset below INPUTCHECKINTERVAL goes straight to that preset. Any regular
                    ' tour is paused first and noted in the timer so handleeventstop resumes it.
                    If preset < INPUTCHECKINTERVAL Then
                        If baseregulartours(eventdevice - 1) IsNot Nothing Then
                            baseregulartours(eventdevice - 1).Pause(True)
                            newtimer.eventbrokentours.Add(eventdevice)
                        End If
                        commonptzhandlerex(eventdevice, 0, 0, False, Nothing, False)

                        preset = eventptzrows(p).presetid
                        baseptzdrivers(eventdevice - 1).GotoPreset(preset, 0, 80)
                    Else
                        ' Larger values select an event tour. The tour id is the value divided by
                        ' 1000 and rounded down by Int (2500 gives 2), and the rest becomes the
                        ' final preset. No tour starts if the device already has an event tour
                        ' running.
                        If baseeventtours(eventdevice - 1) Is Nothing Then
                            Dim tourid As Integer = Int(preset / 1000)
                            preset = preset - tourid * INPUTCHECKINTERVAL
                            ' PTZ tour handling
                            Dim touroynos As cServerDataSet.TOURSRow() = serverdataset.TOURS.Select("id=" + cConvert.ToString(tourid) + " AND deviceid=" + cConvert.ToString(eventdevice))
                            ' Nothing happens unless a TOURS row exists for that tour id and
                            ' device.
                            If UBound(touroynos) > -1 Then
                                If baseregulartours(eventdevice - 1) IsNot Nothing Then
                                    baseregulartours(eventdevice - 1).Pause(True)
                                    newtimer.eventbrokentours.Add(eventdevice)
                                End If
                                baseeventtours(eventdevice - 1) = New cTour
                                AddHandler baseeventtours(eventdevice - 1).Action, AddressOf touractionhandler
                                Dim tourrows As cServerDataSet.TOURACTIONSRow() = serverdataset.TOURACTIONS.Select("tourid=" + cConvert.ToString(tourid) + " AND deviceid=" + cConvert.ToString(eventdevice))
                                ' The tour is opened with its TOURACTIONS rows, and its Action
                                ' events go to touractionhandler. handleeventstop closes it and
                                ' moves to the stored final preset, so only tour-started devices
                                ' get a final preset.
                                baseeventtours(eventdevice - 1).Open(tourid, eventdevice, MINTOURRESUMETIMEINTERVAL, touroynos(0).random, tourrows, False)
                                newtimer.eventfinalpresets.Add(eventdevice, preset)
                            End If
                        End If
                    End If
                End If
            Next

            ' formulate output changes to subsequent devices via IO
            Dim eventoutputrows As cAdministratorDataSet.EVENTOUTPUTRow() = administratordataset.EVENTOUTPUT.Copy.Select("eventsourceid=" + cConvert.ToString(eventsourceid) + " AND serverid=" + cConvert.ToString(serverid) + devicefilterstring)
            For p As Integer = 0 To UBound(eventoutputrows)
                eventdevice = eventoutputrows(p).deviceid
                ' Devices without an IO parser are skipped. pulse2 = 1 activates the output and
                ' any other value deactivates it.
                If baseioparsers(eventdevice - 1) IsNot Nothing Then
                    Dim output As Integer = eventoutputrows(p).output
                    Dim interval As Integer = eventoutputrows(p).pulse1
                    Dim activator As Integer = eventoutputrows(p).pulse2
                    If activator = 1 Then
                        ' A pulse1 of -1 or Int32.MaxValue is passed on as Int32.MaxValue, meaning
                        ' the output stays switched. handleeventstop reverses only those rows;
                        ' other values are handed over as a finite interval.
                        If interval = -1 Or interval = Int32.MaxValue Then
                            baseioparsers(eventdevice - 1).ActivateOutput(-2, output, Int32.MaxValue)
                        Else
                            baseioparsers(eventdevice - 1).ActivateOutput(-2, output, interval)
                        End If
                    Else
                        If interval = -1 Or interval = Int32.MaxValue Then
                            baseioparsers(eventdevice - 1).DeactivateOutput(-2, output, Int32.MaxValue)
                        Else
                            baseioparsers(eventdevice - 1).DeactivateOutput(-2, output, interval)
                        End If
                    End If
                End If
            Next

            ' mailing
            Dim eventmailrows As cAdministratorDataSet.EVENTMAILRow() = administratordataset.EVENTMAIL.Select("eventsourceid=" + cConvert.ToString(eventsourceid) + " AND serverid=" + cConvert.ToString(serverid) + devicefilterstring)
            Dim freq As Single
            Dim smtprowa As cAdministratorDataSet.SMTPRow
            Dim cfgmsg As String = ""
            Dim asyncparams As cAsyncEventParams
            For p As Integer = 0 To UBound(eventmailrows)
                eventdevice = eventmailrows(p).deviceid
                ' snapshotdelay is taken as milliseconds between snapshots and turned into a rate,
                ' so a 500 ms delay gives 2.
                freq = 1000 / eventmailrows(p).snapshotdelay

                ' composeeventmail fills cfgmsg and fulldescriptiontext, which QueueEmail then
                ' uses. It runs for every mail row, including the snapshot rows that do not use
                ' them.
                composeeventmail(eventsourceid, time, significancy, usermessage, name1, name2, data, cfgmsg, fulldescriptiontext)

                ' With no snapshots the mail is queued at once, and only if getsmtpdatarow returns
                ' SMTP settings; otherwise the row is skipped without error.
                If eventmailrows(p).snapshotnumber = 0 Then
                    ' just a mail without snapshots
                    smtprowa = getsmtpdatarow()
                    If smtprowa IsNot Nothing Then
                        mainmailer.QueueEmail(eventmailrows(p).addressto, cfgmsg, fulldescriptiontext, smtprowa.server, smtprowa.addressfrom, smtprowa.username, smtprowa.password, "", False)
                    End If
                Else
                    ' For snapshot mails the event data is packed into cAsyncEventParams and
                    ' handed to the matrix with the snapshot count and delay. Nothing further for
                    ' that mail happens in this method.
                    asyncparams = New cAsyncEventParams
                    asyncparams.eventsourceid = eventsourceid
                    asyncparams.time = time
                    asyncparams.significancy = significancy
                    asyncparams.usermessage = usermessage
                    asyncparams.duration = duration
                    asyncparams.resettime = resettime
                    asyncparams.name1 = name1
                    asyncparams.name2 = name2
                    asyncparams.data = data
                    asyncparams.addressto = eventmailrows(p).addressto

                    basematrix.OpenFileStream(eventdevice, freq, eventmailrows(p).snapshotnumber, eventmailrows(p).snapshotdelay, asyncparams)
                End If
            Next


            ' url handling
            Dim eventurlrows As cAdministratorDataSet.EVENTURLRow() = administratordataset.EVENTURL.Select("eventsourceid=" + cConvert.ToString(eventsourceid) + " AND serverid=" + cConvert.ToString(serverid) + devicefilterstring)
            For p As Integer = 0 To UBound(eventurlrows)
                eventdevice = eventurlrows(p).deviceid
                ' Each URL row opens one cSimpleParser with the device's address, credentials and
                ' SSL flag; it serves all ten URL slots of that row.
                devicerows = serverdataset.DEVICES.Select("id=" + cConvert.ToString(eventdevice))
                Dim spr As New cSimpleParser(devicerows(0).address, devicerows(0).username, devicerows(0).password, DEVICETIMEOUT, devicerows(0).usessl)

                ' A slot is used only if it splits on '@' into exactly three parts, such as
                ' "a@b@c", which are passed in order to RunPage. Empty slots and strings with any
                ' other number of '@' are skipped.
                If eventurlrows(p).url0 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url0.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url1 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url1.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url2 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url2.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url3 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url3.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url4 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url4.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url5 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url5.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url6 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url6.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url7 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url7.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url8 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url8.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
                If eventurlrows(p).url9 <> "" Then
                    Dim urloyno As String() = eventurlrows(p).url9.Split("@")
                    If UBound(urloyno) = 2 Then
                        spr.RunPage(urloyno(0), urloyno(1), urloyno(2))
                    End If
                End If
            Next

            ' continue the event source handling, store the timeout timer in the runtimers table
            newtimer.eventdevicerows = eventdevicerows
            newtimer.eventoutputrows = eventoutputrows
            AddHandler newtimer.Elapsed, AddressOf eventhandletimerelapsedhandler
            eventhandletimers.Add(eventsourceid, newtimer)
            newtimer.Enabled = True
        Else

            ' taking action on brotherly eventsourceids
            handleeventstop(eventsourceid, False)
        End If

    End Sub

    ' the timer elapse, handles the end of the event timeout and leads to daemon-working reset
    Private Sub eventhandletimerelapsedhandler(ByVal sender As cEventTimer)

        If Not centrallock() Then
            Return
        End If

        ' taking action on brotherly eventsourceids
        handleeventstop(sender.eventsourceid, True)

        centralunlock()

    End Sub

    ' the daemon- timer or user stops the event
    Private Sub handleeventstop(ByVal eventsourceid As Integer, ByVal forced As Boolean)

        If Not eventhandletimers.ContainsKey(eventsourceid) Then
            Return
        End If

        Dim eventdevice As Short
        Dim devicerows As cServerDataSet.DEVICESRow()

        Dim stoppedtimer As cEventTimer = eventhandletimers.Item(eventsourceid)

        Dim deviceserverid As Short
        Dim deviceid As Short
        Dim devicesource As DeviceSource
        ' The source is parsed again so that manualrecording, which handleevent set only for
        ' source 110, can be cleared.
        If cCommon.IsEventSourceDevice(eventsourceid) Then
            cCommon.ParseDeviceEventSource(eventsourceid, deviceserverid, deviceid, devicesource)
        End If

        ' release the devices from the recording status
        If stoppedtimer.eventdevicerows IsNot Nothing Then
            For p As Integer = 0 To UBound(stoppedtimer.eventdevicerows)
                eventdevice = stoppedtimer.eventdevicerows(p).deviceid
                If basedevicedescriptors(eventdevice - 1) IsNot Nothing Then

                    ' This runs once per stored row, but it only ever sets the same flag to False.
                    If devicesource >= 110 And devicesource <= 110 Then
                        Select Case devicesource
                            Case 110
                                If deviceserverid = serverid Then
                                    If basedevicedescriptors(deviceid - 1) IsNot Nothing Then
                                        basedevicedescriptors(deviceid - 1).manualrecording = False
                                    End If
                                End If
                        End Select
                    End If

                    If stoppedtimer.eventdevicerows(p).recordview = 1 Then
                        ' Counters never go below zero. managerecordstreams is then called with
                        ' False so the recording decision is made again for the device.
                        If basedevicedescriptors(eventdevice - 1).recordeventcounter > 0 Then
                            basedevicedescriptors(eventdevice - 1).recordeventcounter -= 1
                        End If
                        devicerows = serverdataset.DEVICES.Select("id=" + cConvert.ToString(eventdevice))
                        managerecordstreams(devicerows(0), timer.GetDayIndex, timer.GetQuarterIndex, False, False)

                        sendrecorderstates(-1, eventdevice)
                    End If
                    If stoppedtimer.eventdevicerows(p).recordview = -1 Then
                        If basedevicedescriptors(eventdevice - 1).recordoffcounter > 0 Then
                            basedevicedescriptors(eventdevice - 1).recordoffcounter -= 1
                        End If
                        ' Recording is re-enabled only when no event still holds it off. With two
                        ' overlapping events the counter goes 2 to 1, recorders stay off, and the
                        ' second stop brings it to 0 and re-enables them.
                        If basedevicedescriptors(eventdevice - 1).recordoffcounter = 0 Then
                            For recorderindex As Integer = 0 To 4
                                recorders(recorderindex).SpecialAction1(eventdevice, True)
                            Next

                            updatedevicerecordingstatus(eventdevice, -1, 0)

                            sendrecorderstates(-1, eventdevice)
                        End If
                    End If
                    If stoppedtimer.eventdevicerows(p).alarmview = -1 Then
                        If basedevicedescriptors(eventdevice - 1).distributionoffcounter > 0 Then
                            basedevicedescriptors(eventdevice - 1).distributionoffcounter -= 1
                        End If
                        ' Live distribution is restored on the same last-holder rule as recording.
                        If basedevicedescriptors(eventdevice - 1).distributionoffcounter = 0 Then

                            basematrix.SpecialAction1(eventdevice, True)

                            updatedevicelivestatus(eventdevice, 0)

                            sendlivestates(-1, eventdevice)
                        End If
                    End If
                End If
            Next
        End If

        ' release the output relays on the boards
        If stoppedtimer.eventoutputrows IsNot Nothing Then
            For p As Integer = 0 To UBound(stoppedtimer.eventoutputrows)
                eventdevice = stoppedtimer.eventoutputrows(p).deviceid
                If baseioparsers(eventdevice - 1) IsNot Nothing Then
                    Dim output As Integer = stoppedtimer.eventoutputrows(p).output
                    Dim interval As Integer = stoppedtimer.eventoutputrows(p).pulse1
                    Dim activator As Integer = stoppedtimer.eventoutputrows(p).pulse2
                    ' Only rows whose stored pulse1 is -1 or Int32.MaxValue are reversed
                    ' here. Each output is switched to the opposite of what the start step
                    ' set.
                    If interval = -1 Or interval = Int32.MaxValue Then
                        If activator = 1 Then
                            baseioparsers(eventdevice - 1).DeactivateOutput(-2, output, Int32.MaxValue)
                        Else
                            baseioparsers(eventdevice - 1).ActivateOutput(-2, output, Int32.MaxValue)
                        End If
                    End If
                End If
            Next
        End If

        ' eventfinalpresets only has entries for devices where handleevent opened an event tour.
        For Each kvp As KeyValuePair(Of Short, Integer) In stoppedtimer.eventfinalpresets
            eventdevice = kvp.Key
            Dim preset As Integer = kvp.Value
            If basedevicedescriptors(eventdevice - 1) IsNot Nothing Then

                ' check for event tours and put those out of the working state
                If baseeventtours(eventdevice - 1) IsNot Nothing Then
                    RemoveHandler baseeventtours(eventdevice - 1).Action, AddressOf touractionhandler
                    baseeventtours(eventdevice - 1).Close()
                    baseeventtours(eventdevice - 1) = Nothing
                End If

                If baseptzdrivers(eventdevice - 1) IsNot Nothing Then
                    ' After the event tour is closed, the device moves to the final preset through
                    ' GotoPresetIn, using INPUTCHECKINTERVAL as its extra argument. A preset of
                    ' zero or less leaves the camera where the tour left it.
                    If preset > 0 Then
                        ' inform the daemon that command is taking place
                        commonptzhandlerex(eventdevice, 0, 0, False, Nothing, False)

                        baseptzdrivers(eventdevice - 1).GotoPresetIn(preset, 0, 80, INPUTCHECKINTERVAL)
                    End If
                End If
            End If
        Next

        ' resume the regular tours that the event has paused
        For p As Integer = 0 To stoppedtimer.eventbrokentours.Count - 1
            eventdevice = stoppedtimer.eventbrokentours(p)
            If basedevicedescriptors(eventdevice - 1) IsNot Nothing Then
                If baseregulartours(eventdevice - 1) IsNot Nothing Then
                    baseregulartours(eventdevice - 1).Resume()
                End If
            End If
        Next

        ' remove the handler and dispose the timer
        RemoveHandler stoppedtimer.Elapsed, AddressOf eventhandletimerelapsedhandler
        eventhandletimers.Remove(eventsourceid)
        stoppedtimer.Close()

        ' if it was forced from the outside or the code was reentered by interrupt, also kill the autoreset monitor
        If forced Then
            If eventsourcetimers.ContainsKey(eventsourceid) Then
                Dim deadtimer As cEventTimer = eventsourcetimers.Item(eventsourceid)
                RemoveHandler deadtimer.Elapsed, AddressOf eventsourcetimerelapsedhandler
                eventsourcetimers.Remove(eventsourceid)
                deadtimer.Enabled = False
                deadtimer.Close()
            End If
        End If

    End Sub

#End Region

#Region "Selective Multicast and Streamming"

    Private Sub clientcommander_Status2(ByVal sender As cCommander, ByVal clientcontext As Short, ByVal servercontext As Short) Handles clientcommander.Status2
        ' If sharedmutex is busy, the disconnect notification is dropped. Otherwise the work is
        ' queued to the thread pool so the commander's event thread is not held while central
        ' state is cleaned up.
        If Not sharedmutex.TryEnter() Then
            Return
        End If
        ThreadPool.QueueUserWorkItem(AddressOf clientdisconnectedhandler, clientcontext)
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Runs on a pool thread under centrallock. The state argument is the boxed Short client
    ''' context queued by clientcommander_Status2.
    ''' </summary>
    Private Sub clientdisconnectedhandler(ByVal state As Object)

        If Not centrallock() Then
            Return
        End If

        ' close all the multicast streams
        Dim clientcontext As Short = CType(state, System.Int16)
        ' Each dictionary value encodes a device and a stream as (deviceid - 1) * 3 + stream.
        ' Value 7 gives deviceid Int(7/3)+1 = 3 and stream 7 - 2*3 = 1.
        Dim dictionary As Dictionary(Of Long, Integer) = clientcommander.GetUserDictionary2(clientcontext)
        If dictionary IsNot Nothing Then
            Dim deviceid As Short
            Dim stream As Integer
            For Each kvp As KeyValuePair(Of Long, Integer) In dictionary
                deviceid = Int(kvp.Value / 3) + 1
                stream = kvp.Value - (deviceid - 1) * 3
                multicastdecrementstreamcore(deviceid, stream)
            Next
            ' Clearing the client's dictionary keeps a second cleanup for the same context from
            ' decrementing the counters again.
            dictionary.Clear()
        End If

        ' close the metadata connection from the client, thus killing off the long processing connection
        ' that is, unless the same client (admin) does not use more long processings
        If clientcontext = metadataclientcontext Then
            Dim devicerows As cServerDataSet.DEVICESRow() = serverdataset.DEVICES.Select("id=" + cConvert.ToString(metadatadeviceid))
            Dim devicetype As cDeviceType
            If UBound(devicerows) > -1 Then
                devicetype = getdevicetype(devicerows(0), False)
                Select Case metadatacode
                    Case "M"
                        ' Motion code "M": motion status and all window values are zeroed and the
                        ' parser's MetaDataContext is set to -1 before managemotiondetection
                        ' reconfigures the device.
                        basedevicedescriptors(metadatadeviceid - 1).motionstatus = 0
                        For p As Integer = 0 To UBound(basedevicedescriptors(metadatadeviceid - 1).motionawindows)
                            basedevicedescriptors(metadatadeviceid - 1).motionawindows(p) = 0
                        Next
                        basemotionparsers(metadatadeviceid - 1).MetaDataContext = -1
                        managemotiondetection(devicerows(0), devicetype, timer.GetDayIndex, timer.GetQuarterIndex)
                    Case "L"
                        ' LPR code "L": the engine's context is cleared only if an engine exists,
                        ' but managelprecognition runs in either case.
                        If lprengine IsNot Nothing Then
                            lprengine.MetaDataContext = -1
                        End If
                        managelprecognition(devicerows(0), timer.GetDayIndex, timer.GetQuarterIndex)
                End Select
            End If
            ' The session fields are reset even when the device row no longer exists, so a later
            ' client can open a new session.
            metadataclientcontext = -1
            metadatacode = ""
            metadatadeviceid = 0
        End If

        centralunlock()

    End Sub

    ''' <summary>
    ''' Releases one client's use of a multicast stream: 0 is primary, 1 secondary, 2 audio. The
    ''' matrix stream is closed only when the matching counter drops from 1 to 0. A counter already
    ''' at 0 is left alone, so extra releases never close a stream twice, and any other stream value
    ''' is ignored.
    ''' </summary>
    Private Sub multicastdecrementstreamcore(ByVal deviceid As Short, ByVal stream As Integer)

        If basedevicedescriptors(deviceid - 1) Is Nothing Then
            Return
        End If

        Select Case stream
            Case 0
                If basedevicedescriptors(deviceid - 1).multicastprimarycounter > 0 Then
                    basedevicedescriptors(deviceid - 1).multicastprimarycounter -= 1
                    If basedevicedescriptors(deviceid - 1).multicastprimarycounter = 0 Then
                        basematrix.CloseMulticastStream(deviceid, stream)
                    End If
                End If
            Case 1
                If basedevicedescriptors(deviceid - 1).multicastsecondarycounter > 0 Then
                    basedevicedescriptors(deviceid - 1).multicastsecondarycounter -= 1
                    If basedevicedescriptors(deviceid - 1).multicastsecondarycounter = 0 Then
                        basematrix.CloseMulticastStream(deviceid, stream)
                    End If
                End If
            Case 2
                If basedevicedescriptors(deviceid - 1).multicastaudiocounter > 0 Then
                    basedevicedescriptors(deviceid - 1).multicastaudiocounter -= 1
                    If basedevicedescriptors(deviceid - 1).multicastaudiocounter = 0 Then
                        basematrix.CloseMulticastStream(deviceid, stream)
                    End If
                End If
        End Select

    End Sub

#End Region


End Class
