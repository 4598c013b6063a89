' Turns device meta data sentences and PTZ client commands into event, database and driver actions
' for the service. The ping, license plate, motion and analytic handlers keep per-device on/off
' flags in basedevicedescriptors and act only when a flag changes. On such a change they either
' start an event through getscheduledeventsignificancy, writemetadata and eventstartcore, or
' switch the event timer in eventsourcetimers that is already running for that source. The PTZ
' handlers check basedevicedescriptors and baseptzdrivers by 1-based device id, write SQL through
' serverdata and reload the cached tables with refreshserverdataset. They then tell every client
' through clientcommander, and attachtour and detachtour own the cTour objects behind running
' tours.
Imports System.IO
Imports System.Threading

Imports atscommon
Imports atscomm
Imports atsasqlnet
Imports atstiming
Imports atsasqlnet.cASQLData
Imports atscomm.cCommander
Imports atscomm.cConvert
Imports atscomm.cMessageReceiver
Imports atscommon.cCommon
Imports atscommon.cServerDataSet
Imports atscommon.cAdministratorDataSet
Imports atsasqlnet.mSQL
Imports atscomm.mStrings
Imports atstiming.cTimer
Imports privaza
Imports zalvatra.cServerMatrix
Imports atscomm.cMessageSender
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Messaging
Imports Microsoft.Web.Services3.Addressing
Imports dalvenia
Imports parsing_de_Entitys
Imports selrorex
Imports atsupdate
Imports atsnet
Imports atsnet.atsnetsdp
Imports drasario
Imports atsva

Partial Public Class sServer

    Inherits System.ServiceProcess.ServiceBase


#Region "Meta data handlers"

    'Ping meta data
    Private Sub metadatapingsentence(ByVal deviceid As Short, ByVal metawords() As String)
        Dim ping_willinform As Integer
        Dim ping_wantsrecord As Integer
        Dim ping_significancy As Integer
        Dim ping_visibleforuser As Integer
        Dim pingstatus As Integer
        Dim pingstate As Integer
        Dim tag As Integer
        Dim value As Integer
        Dim etdfound As Boolean
        Dim etd As cEventTimer
        Dim eventdata As String

        ' Only fields 1 and 2 of the sentence are read, so metawords needs at least three entries
        ' or the index throws.
        tag = cConvert.ToInteger(metawords(1))
        value = cConvert.ToInteger(metawords(2))

        ' Device ids are 1-based; entry deviceid-1 of basedevicedescriptors holds the device, and
        ' ping sentences for devices without ping attached are dropped.
        If Not basedevicedescriptors(deviceid - 1).pingattached Then Return

        eventdata = ""
        ' The event source id built from server, device and source kind is the key for both the
        ' schedule lookup below and eventsourcetimers.
        pingstatus = getdeviceeventsource(serverid, deviceid, DeviceSource.Event_ping)

        '2.2r8, use alarm list
        pingstate = getscheduledeventsignificancy(pingstatus, timer.GetDayIndex, timer.GetQuarterIndex, eventdata, ping_willinform, ping_wantsrecord, ping_significancy, 0, ping_visibleforuser)

        ' Schedule results of -1 or 0 stop here. Only a positive result, tested again before
        ' starting, can open a new event.
        If pingstate = -1 Or pingstate = 0 Then Return

        ' For ping, a value of 0 means the condition came on and any other value means it went
        ' off, which is the reverse of the analytic handler.
        If value = 0 Then 'meta data on
            ' pingstatus works as an edge detector: only the 0 to 1 change acts, so repeated "on"
            ' sentences do nothing until an "off" arrives.
            If basedevicedescriptors(deviceid - 1).pingstatus = 0 Then 'ping meta data was off before 
                basedevicedescriptors(deviceid - 1).pingstatus = 1

                ' A timer present for this source means an event for it is already live.
                etdfound = eventsourcetimers.ContainsKey(pingstatus)
                If etdfound Then etd = eventsourcetimers(pingstatus) Else etd = Nothing

                If etdfound Then
                    ' The live event is kept and its timer switched off, instead of starting a
                    ' second event for the same source.
                    etd.Enabled = False
                Else
                    'ver 1.8.0, start only 'scheduled' events
                    If pingstate > 0 Then
                        ' The meta data record is written before the event is started, both with
                        ' the same absolute timestamp source.
                        writemetadata(DeviceSource.Event_ping, deviceid, "", "", timer.GetAbsoluteTimeStamp)
                        '2.2.0.0, use event source
                        eventstartcore(pingstatus, pingstate, eventdata, ping_wantsrecord, ping_significancy, "", True, ping_visibleforuser)
                    End If
                End If
            End If
        Else  'meta data off
            ' Only the 1 to 0 change acts; an "off" for a device already off is ignored.
            If basedevicedescriptors(deviceid - 1).pingstatus = 1 Then
                basedevicedescriptors(deviceid - 1).pingstatus = 0

                '2.2.0.0, use event source
                If eventsourcetimers.ContainsKey(pingstatus) Then
                    ' If no timer exists for the source, nothing is left to switch and the flag
                    ' change is the only effect.
                    eventsourcetimers(pingstatus).Enabled = True
                End If
            End If
        End If

    End Sub

    'Licence plates meta data
    Private Sub metadatalicenseplatesentence(ByVal deviceid As Short, ByVal metawords() As String)
        Dim lpr_willinform As Integer
        Dim lpr_wantsrecord As Integer
        Dim lpr_significancy As Integer
        Dim lpr_visibleforuser As Integer
        Dim lpr_source As DeviceSource
        Dim lpr_sourceid As Integer
        Dim licenseplateexcluded As Boolean
        Dim isplatefoundinmemory As Boolean
        Dim k As Integer

        '2.2.0.0
        Dim scheduled1 As Integer
        '2.2.0.0, use recently modified eventtimer
        Dim lpr_etd As cEventTimer
        '2.2r7, code optimized
        Dim eventdata As String
        '2.2r7, thread save
        Dim licenseplatmemsearchers(4) As Integer
        ' Left at its default of 0 unless the plate comes from the matrix source, so other sources
        ' map to DeviceSource 7.
        Dim eventcode As Integer

        Dim tag As Integer
        Dim licenseplate As String
        Dim zonetag As Integer
        Dim confidence As Double '2.2r5
        Dim sourcetype As Integer
        Dim extrainfo As String
        Dim confidencetag As Integer
        Dim reliability As Integer 'not now
        Dim remoteserverid As Integer
        Dim extracode As Integer
        Dim lastoccurence As Long '2.3.0.1953, changed from integer

        '2.3.0.2044, parsing current string arguments
        tag = cConvert.ToInteger(metawords(1))
        ' Fields 1 to 11 are read, so metawords needs at least twelve entries before the attached
        ' check below can run.
        licenseplate = metawords(2)
        zonetag = cConvert.ToInteger(metawords(3))
        confidence = cConvert.ToDouble(metawords(4))
        sourcetype = cConvert.ToInteger(metawords(5))
        extrainfo = metawords(6)
        confidencetag = cConvert.ToInteger(metawords(7))
        reliability = cConvert.ToInteger(metawords(8))
        remoteserverid = cConvert.ToInteger(metawords(9))
        extracode = cConvert.ToInteger(metawords(10))
        lastoccurence = cConvert.ToLong(metawords(11))
        '2.3.0.2044-end


        If Not basedevicedescriptors(deviceid - 1).licenseplatesattached Then 'optimize 
            ' Parsing happens first, so a short sentence throws even for devices without license
            ' plates attached.
            Return
        End If

        'We initialize the excluded condition
        licenseplateexcluded = False

        For Each s As Char In licenseplate.ToUpperInvariant
            If Not s = "I"c And Not s = "?"c Then
                licenseplateexcluded = True
                Exit For
            End If
        Next

        'We will filter the license plates with illegibles only
        If Not licenseplateexcluded Then
            Return
        End If


        '2.2r5, last minute bug fix
        If sourcetype = 0 Then 'matrix 
            ' Only matrix-sourced plates get an event code from the plate text; it selects which
            ' of the license plate sources is used.
            eventcode = readlicenseplatecode(licenseplate)
        End If

        ' The event code is an offset from source 7: code 0 gives source 7 and code 2 gives source
        ' 9. Codes 0 to 4 line up with the five sources searched below.
        lpr_source = CType(eventcode + 7, DeviceSource)

        eventdata = ""
        lpr_sourceid = getdeviceeventsource(serverid, deviceid, lpr_source)
        scheduled1 = getscheduledeventsignificancy(lpr_sourceid, timer.GetDayIndex, timer.GetQuarterIndex, eventdata, lpr_willinform, lpr_wantsrecord, lpr_significancy, 0, lpr_visibleforuser)
        ' Results of 0 or below, which includes -1, end the call without touching any live plate
        ' event.
        If scheduled1 < 1 Then Exit Sub

        ' Starts True, meaning a new event will be started; it is cleared only when the same plate
        ' is found live.
        isplatefoundinmemory = True

        ' Checks license plate sources 7 to 11 (k = 0..4) for a live timer and stops at the first
        ' one found, so at most one live plate event is examined.
        For k = 0 To UBound(licenseplatmemsearchers)
            licenseplatmemsearchers(k) = getdeviceeventsource(serverid, deviceid, CType(k + 7, DeviceSource))
            If eventsourcetimers.ContainsKey(licenseplatmemsearchers(k)) Then
                lpr_etd = eventsourcetimers.Item(licenseplatmemsearchers(k))
                ' The same plate only re-arms its timer, with no new event or record. A different
                ' plate stops the old event with eventstopcore, and a new one is started below.
                If lpr_etd.eventdata = licenseplate Then '2.0.0.1
                    '2.2r8, don't restart the timeout timer for license plate, but reactivate it if off
                    lpr_etd.Enabled = True
                    isplatefoundinmemory = False
                Else
                    eventstopcore(lpr_etd.eventsourceid, False)
                End If
                ' Leaving after the first live source means later sources are never checked, even
                ' if they also hold timers.
                Exit For
            End If
        Next

        ' The plate text goes to eventstartcore as event data, with False as the seventh argument,
        ' where the ping, motion and analytic handlers pass True.
        If isplatefoundinmemory Then
            writemetadata(lpr_source, deviceid, licenseplate, "", timer.GetAbsoluteTimeStamp)
            eventstartcore(lpr_sourceid, scheduled1, eventdata, lpr_wantsrecord, lpr_significancy, licenseplate, False, lpr_visibleforuser)

        End If

    End Sub

    'Motion meta data
    Private Sub metadatamotion2sentence(ByVal deviceid As Short, ByVal metawords() As String)
        Dim mot2_willinform As Integer
        Dim mot2_wantsrecord As Integer
        Dim mot2_significancy As Integer
        Dim mot2_visibleforuser As Integer
        Dim motion2state As Integer
        Dim isevenstarted As Boolean
        Dim motion2source As Integer
        Dim etd As cEventTimer
        Dim s1 As String
        Dim tag As Integer
        Dim value As Integer

        tag = cConvert.ToInteger(metawords(1))
        value = cConvert.ToInteger(metawords(2))

        ' The event starts when tag is at least value: tag 50 and value 40 start it, tag 30 and
        ' value 40 release it, and equal values start it.
        If tag >= value Then 'start event
            ' motionstatus2 is the edge flag here; only the 0 to 1 change does any work.
            If basedevicedescriptors(deviceid - 1).motionstatus2 = 0 Then
                basedevicedescriptors(deviceid - 1).motionstatus2 = 1

                motion2source = getdeviceeventsource(serverid, deviceid, DeviceSource.Event_motion_2)
                isevenstarted = eventsourcetimers.ContainsKey(motion2source)

                ' The schedule is looked up only when no timer exists, so a live event is kept
                ' with its timer switched off whatever the schedule says now.
                If isevenstarted Then
                    etd = eventsourcetimers(motion2source)
                    etd.Enabled = False
                Else
                    s1 = ""
                    motion2state = getscheduledeventsignificancy(motion2source, timer.GetDayIndex, timer.GetQuarterIndex, s1, mot2_willinform, mot2_wantsrecord, mot2_significancy, 0, mot2_visibleforuser)
                    ' Only a positive schedule result starts the event; 0 and negative results
                    ' leave the flag set but start nothing.
                    If motion2state > 0 Then
                        writemetadata(DeviceSource.Event_motion_2, deviceid, "", "", timer.GetAbsoluteTimeStamp)

                        '2.2.0.0, use event source and new code flow
                        eventstartcore(motion2source, motion2state, s1, mot2_wantsrecord, mot2_significancy, "", True, mot2_visibleforuser)
                    End If
                End If
            End If
        Else  'release event
            ' Release acts only on the 1 to 0 change. The source id is rebuilt here because it was
            ' computed only in the start branch.
            If basedevicedescriptors(deviceid - 1).motionstatus2 = 1 Then
                basedevicedescriptors(deviceid - 1).motionstatus2 = 0

                '2.2.0.0, use event source
                motion2source = getdeviceeventsource(serverid, deviceid, DeviceSource.Event_motion_2)
                If eventsourcetimers.ContainsKey(motion2source) Then
                    ' Switching the timer on is the only action on release; the event itself is
                    ' not stopped here.
                    eventsourcetimers.Item(motion2source).Enabled = True
                End If
            End If
        End If
    End Sub

    'Current analytic mechanism
    Private Sub metadataanalyticsentence(ByVal deviceid As Short, ByVal metawords() As String)
        Dim analytic_willinform As Integer
        Dim analytic_wantsrecord As Integer
        Dim analytic_significancy As Integer
        Dim analytic_visibleforuser As Integer
        Dim isanalyticstartedagain As Boolean
        Dim isanalyticstarted As Boolean
        Dim analyticstate As Integer
        Dim videoanalyticflag As AnalyticFlags
        Dim analyticpchtag As Integer
        Dim analyticsource As Integer

        Dim tag As Integer
        Dim value As Integer
        Dim etd As cEventTimer

        tag = cConvert.ToInteger(metawords(1))
        value = cConvert.ToInteger(metawords(2))


        ' convertanalyticsource turns the tag into a bit flag, which is tested against the
        ' analyticattached bitmask of the device.
        videoanalyticflag = convertanalyticsource(tag)
        ' A zero result means this analytic is not attached to the device, and the sentence is
        ' ignored.
        If (basedevicedescriptors(deviceid - 1).analyticattached And videoanalyticflag) = 0 Then Exit Sub

        ' The raw tag itself serves as the DeviceSource for both the event source lookup and
        ' writemetadata.
        analyticpchtag = tag

        ' Only a value of 1 means "on"; every other value goes to the release branch.
        If value = 1 Then
            ' analyticstates holds one bit per active analytic. With states 0010 and flag 0100,
            ' the bit is clear, so the start path runs and states become 0110.
            If (basedevicedescriptors(deviceid - 1).analyticstates And videoanalyticflag) = 0 Then
                basedevicedescriptors(deviceid - 1).analyticstates = basedevicedescriptors(deviceid - 1).analyticstates Or videoanalyticflag

                analyticsource = getdeviceeventsource(serverid, deviceid, analyticpchtag)

                isanalyticstartedagain = eventsourcetimers.ContainsKey(analyticsource)
                ' As in the other handlers, a live timer is switched off and no second event is
                ' started.
                If isanalyticstartedagain Then
                    etd = eventsourcetimers.Item(analyticsource)
                    etd.Enabled = False
                Else
                    Dim eventdata As String
                    eventdata = String.Empty
                    ' The schedule is read only on a fresh start; its outputs fill the flags and
                    ' data that eventstartcore receives.
                    analyticstate = getscheduledeventsignificancy(analyticsource, timer.GetDayIndex, timer.GetQuarterIndex, eventdata, analytic_willinform, analytic_wantsrecord, analytic_significancy, 0, analytic_visibleforuser)
                    If analyticstate > 0 Then
                        writemetadata(analyticpchtag, deviceid, "", "", timer.GetAbsoluteTimeStamp)
                        eventstartcore(analyticsource, analyticstate, eventdata, analytic_wantsrecord, analytic_significancy, "", True, analytic_visibleforuser)
                    End If
                End If
            End If
        Else

            ' The release runs only if the bit is set, so a repeated "off" is ignored.
            If (basedevicedescriptors(deviceid - 1).analyticstates And videoanalyticflag) > 0 Then
                ' Clears just this bit: 0110 And Not 0100 gives 0010, leaving other active
                ' analytics untouched.
                basedevicedescriptors(deviceid - 1).analyticstates = basedevicedescriptors(deviceid - 1).analyticstates And (Not videoanalyticflag)

                analyticsource = getdeviceeventsource(serverid, deviceid, analyticpchtag)
                isanalyticstarted = eventsourcetimers.ContainsKey(analyticsource)
                If isanalyticstarted Then
                    ' Releasing only switches the timer on; no stop call is made here.
                    eventsourcetimers.Item(analyticsource).Enabled = True
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Callback that receives a file path and userdata, which must be a cAsyncEventParams or the
    ''' CType throws. It composes the event mail and queues it with that path.
    ''' </summary>
    Private Sub matrixfiledatahandler(ByVal path As String, ByVal userdata As Object)
        Dim params As cAsyncEventParams
        Dim subject As String
        Dim body As String
        Dim smtpdatarow As cAdministratorDataSet.SMTPRow

        params = CType(userdata, cAsyncEventParams)
        subject = ""
        body = ""

        ' If the central lock cannot be taken, no mail is composed or queued. Once taken, it is
        ' released at the end on every path through the block.
        If Not centrallock() Then Exit Sub
        With params
            'ver 1.8.0, call directly centralunlock, do not passed as argument to composeeventmail
            composeeventmail(.eventsourceid, .time, .significancy, .usermessage, .name1, .name2, .data, subject, body)

            'ver 1.7.2, its neccesary to know if there is a smtp installed to fill the queue
            smtpdatarow = getsmtpdatarow()
            ' Without an SMTP row the composed message is discarded, and the lock is still
            ' released below.
            If smtpdatarow IsNot Nothing Then 'queue only if smtp found
                ' The recipient comes from the event parameters, while server, sender and login
                ' come from the SMTP row; the file path goes to the mailer with the message.
                mainmailer.QueueEmail(.addressto, subject, body, smtpdatarow.server, smtpdatarow.addressfrom, smtpdatarow.username, smtpdatarow.password, path, True)
            End If
        End With
        centralunlock()

    End Sub
    'Ver 1697, no further realtime entry
    Private Sub handledeviceeventsourceadd(ByVal id As Integer, ByVal eventcode As String, ByVal eventdescription As String)
        Dim dataRow As cAdministratorDataSet.DEVICEEVENTSOURCESRow

        ' Adds the row only to the in-memory administrator dataset; no database statement is run
        ' here.
        dataRow = administratordataset.DEVICEEVENTSOURCES.NewDEVICEEVENTSOURCESRow
        dataRow.id = id
        dataRow.code = eventcode
        dataRow.description = eventdescription
        administratordataset.DEVICEEVENTSOURCES.AddDEVICEEVENTSOURCESRow(dataRow)

    End Sub
    'Ver 1697, no further realtime entry for remove
    Private Sub handledeviceeventsourceremove(ByVal id As Integer)
        Dim datarows() As cAdministratorDataSet.DEVICEEVENTSOURCESRow

        ' The row is removed only when exactly one match exists (UBound = 0). No match, or several
        ' matches, leaves the table unchanged.
        datarows = administratordataset.DEVICEEVENTSOURCES.Select("id=" + cConvert.ToString(id))
        If UBound(datarows) = 0 Then administratordataset.DEVICEEVENTSOURCES.RemoveDEVICEEVENTSOURCESRow(datarows(0))

    End Sub

    '2.2r5, tour initial implementation
    Private Sub handleptztouradd(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal name As String)
        Dim rows() As TOURSRow
        Dim tourid As Integer
        Dim parts(5) As String

        'case of max tours per device here
        rows = CType(serverdataset.TOURS.Select("deviceid=" + cConvert.ToString(deviceid)), TOURSRow())
        ' A device that already has PTZMAXTOURS tours gets no more.
        If UBound(rows) + 1 >= PTZMAXTOURS Then Return

        ' The tour count limit is checked before the device and driver, so a full device is
        ' refused even before validation.
        If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        If baseptzdrivers(deviceid - 1) Is Nothing Then Return

        ' The new tour id comes from getnewvalue on TOURS.id before the insert.
        tourid = getnewvalue("TOURS", "id", "")

        ' Single quotes in the name are doubled to keep the SQL literal intact. New tours get the
        ' default resume time and random set to 0.
        serverdata.RunOnce("INSERT INTO TOURS(id,deviceid,name,resumetime,random) VALUES(" & cConvert.ToString(tourid) & "," & cConvert.ToString(deviceid) & ",'" & name.Replace("'", "''") & "'," & cConvert.ToString(PTZTOURRESUMETIMEDEFAULT) & ",0)")
        ' The cached TOURS table is reloaded so later Select calls see the new tour.
        refreshserverdataset("TOURS", "id", "")

        parts(0) = "ptztour"
        parts(1) = "add"
        parts(2) = cConvert.ToString(tourid)
        parts(3) = cConvert.ToString(deviceid)
        parts(4) = name
        parts(5) = cConvert.ToString(PTZTOURRESUMETIMEDEFAULT)
        ' Every client receives the new tour, including the one that asked for it, with the same
        ' id and default resume time that was stored.
        clientcommander.SendCommandToAll(parts)

    End Sub


    '2.2r5, tour initial implementation
    Private Sub handleptztourremove(ByVal clientcontext As Short, ByVal tourid As Integer, ByVal deviceid As Short)
        Dim devicerows() As DEVICESRow
        Dim parts(3) As String

        If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        If baseptzdrivers(deviceid - 1) Is Nothing Then Return

        ' If the device is currently running this tour, its tour objects are closed before the
        ' rows go away.
        devicerows = CType(serverdataset.DEVICES.Select("id=" + cConvert.ToString(deviceid)), DEVICESRow())
        If UBound(devicerows) > -1 Then
            If devicerows(0).tourid = tourid Then detachtour(deviceid)
        End If

        ' The three statements are grouped between EnsureAtomicStart and EnsureAtomicStop. They
        ' clear the device link first, then the actions, then the tour, each limited to this
        ' device.
        serverdata.EnsureAtomicStart()
        serverdata.RunOnce("UPDATE DEVICES SET tourid=0 WHERE id=" & cConvert.ToString(deviceid) & " AND tourid=" & cConvert.ToString(tourid))
        serverdata.RunOnce("DELETE FROM TOURACTIONS WHERE tourid=" & cConvert.ToString(tourid) & " AND deviceid=" & cConvert.ToString(deviceid))
        serverdata.RunOnce("DELETE FROM TOURS WHERE id=" & cConvert.ToString(tourid) & " AND deviceid=" & cConvert.ToString(deviceid))
        serverdata.EnsureAtomicStop()

        ' All three cached tables touched above are reloaded before clients are told.
        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
        refreshserverdataset("TOURS", "id", "")

        parts(0) = "ptztour"
        parts(1) = "remove"
        parts(2) = cConvert.ToString(tourid)
        parts(3) = cConvert.ToString(deviceid)
        clientcommander.SendCommandToAll(parts)

    End Sub

    Private Sub handleptztourupdate(ByVal clientcontext As Short, ByVal tourid As Integer, ByVal deviceid As Short, ByVal tourdata As String, ByVal tourresumetime As Integer, ByVal tourrandom As Integer)
        Dim tourdataactions() As String
        Dim tourdataaction() As String
        Dim i As Integer
        Dim presetid As Integer
        Dim presettype As Integer
        Dim speed As Integer
        Dim delay As Integer
        Dim parts(6) As String

        If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        If baseptzdrivers(deviceid - 1) Is Nothing Then Return

        ' The update is refused unless the tour exists and belongs to this device.
        If UBound(CType(serverdataset.TOURS.Select("id=" + cConvert.ToString(tourid) + " AND deviceid=" + cConvert.ToString(deviceid)), TOURSRow())) = -1 Then Return

        ' Actions are replaced as a whole: all old rows are deleted, then the new list is inserted
        ' inside the same atomic block.
        serverdata.EnsureAtomicStart()
        serverdata.RunOnce("DELETE FROM TOURACTIONS WHERE tourid=" & cConvert.ToString(tourid) & " AND deviceid=" & cConvert.ToString(deviceid))
        ' ASplit level 1 splits tourdata into actions, and level 0 splits each action into preset
        ' id, speed and delay, in that order.
        tourdataactions = ASplit(1, tourdata)
        For i = 0 To UBound(tourdataactions)
            tourdataaction = ASplit(0, tourdataactions(i))
            presetid = cConvert.ToInteger((tourdataaction(0))) '2.2r6, was 1
            presettype = 0 'not used for tours in 2.2r5, should be removed from db and dataset
            speed = cConvert.ToInteger((tourdataaction(1))) '2.2r6, was 2
            delay = cConvert.ToInteger((tourdataaction(2))) '2.2r6, was 3
            ' actionid is the 1-based position in the list, so the first action gets 1 and the
            ' third gets 3, which keeps the order of tourdata.
            serverdata.RunOnce("INSERT INTO TOURACTIONS(tourid,actionid,deviceid,presetid,presettype,speed,delay) VALUES(" & cConvert.ToString(tourid) & "," & cConvert.ToString(i + 1) & "," & cConvert.ToString(deviceid) & "," & cConvert.ToString(presetid) & "," & cConvert.ToString(presettype) & "," & cConvert.ToString(speed) & "," & cConvert.ToString(delay) & ")")
        Next i
        serverdata.EnsureAtomicStop()
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")

        ' Resume time and random are updated after the atomic block closes, as a separate
        ' statement.
        serverdata.RunOnce("UPDATE TOURS SET resumetime=" & cConvert.ToString(tourresumetime) & ",random=" & cConvert.ToString(tourrandom) & " WHERE id=" & cConvert.ToString(tourid))
        refreshserverdataset("TOURS", "id", "")

        parts(0) = "ptztour"
        parts(1) = "update"
        parts(2) = cConvert.ToString(tourid)
        parts(3) = cConvert.ToString(deviceid)
        ' The tour data string is sent on unchanged, so clients receive the same encoded action
        ' list.
        parts(4) = tourdata
        parts(5) = cConvert.ToString(tourresumetime)
        parts(6) = cConvert.ToString(tourrandom)
        clientcommander.SendCommandToAll(parts)

    End Sub


    Private Sub handleptzpantilt(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal panvalue As Integer, ByVal tiltvalue As Integer, ByVal userid As Integer, ByVal userinternalid As Integer, ByVal priority As Integer)
        Dim s1 As String
        Dim ptznoopisdifferent As Boolean
        ptznoopisdifferent = False

        If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        If baseptzdrivers(deviceid - 1) Is Nothing Then Return


        ' A nonzero ptzdeviceid sends the command to that other device, which is checked again.
        ' Only one hop is followed.
        If basedevicedescriptors(deviceid - 1).ptzdeviceid Then
            deviceid = basedevicedescriptors(deviceid - 1).ptzdeviceid
            If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
            If baseptzdrivers(deviceid - 1) Is Nothing Then Return
        End If

        ' commonptzhandlerex decides whether this user and priority may drive the camera.
        ' ptznoopisdifferent is passed in and tested after the call, and it starts False.
        If Not commonptzhandlerex(deviceid, userinternalid, priority, True, ptznoopisdifferent, False) Then Return
        baseptzdrivers(deviceid - 1).PanTilt(panvalue, tiltvalue)

        ' A log item goes to the administrator only when the call left ptznoopisdifferent True.
        If ptznoopisdifferent Then
            s1 = AJoin(0, cConvert.ToString(serverid), cConvert.ToString(deviceid))
            sendlogitemtoadministrator(userid, userinternalid, "PTZCORE", s1)
        End If
    End Sub

    Private Sub handleptzzoom(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal zoomvalue As Integer, ByVal userid As Integer, ByVal userinternalid As Integer, ByVal priority As Integer)
        Dim s1 As String
        Dim ptznoopisdifferent As Boolean
        ptznoopisdifferent = False

        If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        If baseptzdrivers(deviceid - 1) Is Nothing Then Return

        ' Same one-hop redirect through ptzdeviceid as for pan and tilt.
        If basedevicedescriptors(deviceid - 1).ptzdeviceid Then
            deviceid = basedevicedescriptors(deviceid - 1).ptzdeviceid
            If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
            If baseptzdrivers(deviceid - 1) Is Nothing Then Return
        End If

        If Not commonptzhandlerex(deviceid, userinternalid, priority, True, ptznoopisdifferent, False) Then Return
        ' The zoom value is passed to the driver of the device after any redirect.
        baseptzdrivers(deviceid - 1).Zoom(zoomvalue)

        If ptznoopisdifferent Then
            s1 = AJoin(0, cConvert.ToString(serverid), cConvert.ToString(deviceid))
            sendlogitemtoadministrator(userid, userinternalid, "PTZCORE", s1)
        End If
    End Sub

    Private Sub handleptznoop(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal userid As Integer, ByVal userinternalid As Integer, ByVal priority As Integer)
        Dim s1 As String
        Dim ptznoopisdifferent As Boolean
        ptznoopisdifferent = False

        If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        If baseptzdrivers(deviceid - 1) Is Nothing Then Return

        If basedevicedescriptors(deviceid - 1).ptzdeviceid Then
            deviceid = basedevicedescriptors(deviceid - 1).ptzdeviceid
            If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
            If baseptzdrivers(deviceid - 1) Is Nothing Then Return
        End If

        ' The last argument is True only here, and no driver command follows, so this call only
        ' goes through commonptzhandlerex and the optional log.
        If Not commonptzhandlerex(deviceid, userinternalid, priority, True, ptznoopisdifferent, True) Then Return

        If ptznoopisdifferent Then
            s1 = AJoin(0, cConvert.ToString(serverid), cConvert.ToString(deviceid))
            sendlogitemtoadministrator(userid, userinternalid, "PTZCORE", s1)
        End If
    End Sub

    Private Sub handleptzgotopreset(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer, ByVal userid As Integer, ByVal userinternalid As Integer, ByVal priority As Integer)
        Dim s1 As String

        If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        If baseptzdrivers(deviceid - 1) Is Nothing Then Return

        If basedevicedescriptors(deviceid - 1).ptzdeviceid Then
            deviceid = basedevicedescriptors(deviceid - 1).ptzdeviceid
            If basedevicedescriptors(deviceid - 1) Is Nothing Then Return
            If baseptzdrivers(deviceid - 1) Is Nothing Then Return
        End If

        ' The fourth and fifth arguments are False here, and unlike pan, tilt and zoom, the preset
        ' move is logged on every successful call.
        If Not commonptzhandlerex(deviceid, userinternalid, priority, False, False, False) Then Return
        baseptzdrivers(deviceid - 1).GotoPreset(presetid, presettype, speed)
        s1 = AJoin(0, cConvert.ToString(serverid), cConvert.ToString(deviceid), cConvert.ToString(presetid))
        sendlogitemtoadministrator(userid, userinternalid, "PTZGOPRESET", s1)
    End Sub

    Private Sub handleptzconfigsetpreset(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal presetid As Integer, ByVal presettype As Integer, ByVal presetname As String, ByVal userid As Integer, ByVal userinternalid As Integer)
        Dim s1 As String
        Dim driverindex As Integer
        '2.2r5
        Dim devicearray As New Generic.List(Of Short) 'will contains all devices ids on which to perfom the action
        Dim devicerows() As DEVICESRow 'used multiple times
        Dim detailsdeviceid As Short
        Dim presetrows() As cServerDataSet.PRESETSRow
        Dim q1 As String
        Dim strArray(7) As String

        ' devicearray starts with the requested device and gathers every linked device that should
        ' receive the same preset.
        devicearray.Add(deviceid)
        devicerows = CType(serverdataset.DEVICES.Select("id=" + cConvert.ToString(deviceid)), DEVICESRow())
        If UBound(devicerows) > -1 Then
            ' A nonzero detailoffset names a detail device: device 5 with offset 100 adds 105, but
            ' only ids in 1..200 are taken.
            If devicerows(0).detailoffset Then
                detailsdeviceid = CType(deviceid + devicerows(0).detailoffset, Short)
                If detailsdeviceid >= 1 And detailsdeviceid <= 200 Then devicearray.Add(detailsdeviceid)
            End If
        End If
        For Each devicerow As DEVICESRow In CType(serverdataset.DEVICES.Select("detailoffset<>0"), DEVICESRow())
            ' Devices whose offset points back here are added too: device 7 with offset -2 gives 7
            ' + -2 = 5, so it joins a request for device 5.
            If devicerow.id + devicerow.detailoffset = deviceid Then
                If Not devicearray.Contains(CType(devicerow.id, Short)) Then devicearray.Add(CType(devicerow.id, Short))
            End If
        Next

        '2.2r5
        For Each deviceid In devicearray
            ' The loop reuses the deviceid parameter as its variable, so from here on deviceid is
            ' the linked device being handled.
            driverindex = deviceid - 1

            If basedevicedescriptors(driverindex) Is Nothing Then Continue For 'skip actions for wrong devices
            If baseptzdrivers(driverindex) Is Nothing Then Continue For 'skip actions for wrong devices

            ' A non-empty name stores the preset on the camera, and an empty name deletes it; the
            ' database rows below follow the same rule.
            If presetname <> "" Then
                baseptzdrivers(driverindex).SetPreset(presetid, presettype)
            Else
                baseptzdrivers(driverindex).DeletePreset(presetid, presettype)
            End If
            If presetname <> "" Then
                presetrows = CType(serverdataset.PRESETS.Select("deviceid=" + cConvert.ToString(deviceid) + " AND id=" + cConvert.ToString(presetid)), PRESETSRow())
                ' If no row exists for this device and preset it is inserted, otherwise its type
                ' and name are updated, with quotes doubled in the name.
                If UBound(presetrows) = -1 Then
                    q1 = "INSERT INTO PRESETS(deviceid,id,type,name) VALUES (" & cConvert.ToString(deviceid) & "," & cConvert.ToString(presetid) & "," & cConvert.ToString(presettype) & ",'" & presetname.Replace("'", "''") & "')"
                Else
                    q1 = "UPDATE PRESETS SET type=" & cConvert.ToString(presettype) & ",name='" & presetname.Replace("'", "''") & "'WHERE deviceid=" & cConvert.ToString(deviceid) & " AND id=" & cConvert.ToString(presetid)
                End If
            Else
                q1 = "DELETE FROM PRESETS WHERE deviceid=" & cConvert.ToString(deviceid) & " AND id=" & cConvert.ToString(presetid)
            End If
            serverdata.RunOnce(q1)

            strArray(0) = "ptzconfig"
            strArray(1) = "setpreset"
            strArray(2) = cConvert.ToString(deviceid)
            strArray(3) = cConvert.ToString(presetid)
            strArray(4) = cConvert.ToString(presettype)
            strArray(5) = presetname
            strArray(6) = cConvert.ToString(userid)
            strArray(7) = cConvert.ToString(userinternalid)
            ' Clients get one setpreset command per device handled, each carrying the user ids.
            clientcommander.SendCommandToAll(strArray)
        Next
        ' The cached PRESETS table is reloaded once, after all devices are written.
        refreshserverdataset("PRESETS", "deviceid,id", "")

        ' The log names devicearray(0), the device that was requested, even when linked devices
        ' were changed too.
        s1 = AJoin(0, cConvert.ToString(serverid), cConvert.ToString(devicearray(0)), cConvert.ToString(presetid))
        sendlogitemtoadministrator(userid, userinternalid, "PTZSETPRESET", s1)

    End Sub


    Private Sub handleptzruntour(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal tourid As Integer, ByVal userid As Integer, ByVal userinternalid As Integer, ByVal priority As Integer)
        Dim driverindex As Integer
        Dim s1 As String
        Dim devicerows() As DEVICESRow
        Dim tourrows() As TOURSRow
        Dim parts(5) As String

        ' Unlike the move handlers, no ptzdeviceid redirect is applied before running a tour.
        driverindex = deviceid - 1
        If basedevicedescriptors(driverindex) Is Nothing Then Exit Sub
        If baseptzdrivers(driverindex) Is Nothing Then Exit Sub

        If Not commonptzhandlerex(deviceid, userinternalid, priority, False, False, False) Then Exit Sub

        ' A tourid of 0 or below means stop touring and skips the check. A positive id must name a
        ' tour of this device.
        If tourid > 0 Then
            tourrows = CType(serverdataset.TOURS.Select("id=" + cConvert.ToString(tourid) + " AND deviceid=" + cConvert.ToString(deviceid)), TOURSRow())
            If UBound(tourrows) = -1 Then Exit Sub
        End If

        ' The tour id is stored on the device first and the table reloaded, because attachtour
        ' reads tourid from the refreshed device row.
        serverdata.RunOnce("UPDATE DEVICES SET tourid=" & cConvert.ToString(tourid) & " WHERE id=" & cConvert.ToString(deviceid))
        refreshserverdataset("DEVICES", "id", "")

        devicerows = CType(serverdataset.DEVICES.Select("id=" + cConvert.ToString(deviceid)), DEVICESRow())

        ' The old tour objects are always closed first. A new one is opened only for a positive
        ' id, so tourid 0 leaves the device without a tour.
        detachtour(deviceid)
        If tourid > 0 Then attachtour(devicerows(0), False)


        parts(0) = "ptz"
        parts(1) = "runtour"
        parts(2) = cConvert.ToString(deviceid)
        parts(3) = cConvert.ToString(tourid)
        parts(4) = cConvert.ToString(userid)
        parts(5) = cConvert.ToString(userinternalid)
        clientcommander.SendCommandToAll(parts)

        s1 = AJoin(0, cConvert.ToString(serverid), cConvert.ToString(deviceid), cConvert.ToString(tourid))
        sendlogitemtoadministrator(userid, userinternalid, "PTZRUNTOUR", s1)

    End Sub


    Private Overloads Sub attachtour(ByVal devicerow As DEVICESRow, ByVal cluster As Boolean)
        Dim tourid As Integer
        Dim tourdeviceid As Short
        Dim touractionrows() As TOURACTIONSRow
        Dim tourrows() As TOURSRow

        '2.3.0.2044, note pch offsetting
        tourid = devicerow.tourid
        ' Cluster devices use slots shifted by 200: cluster device 3 becomes tourdeviceid 203,
        ' stored at index 202. Its rows are looked up in clusterdataset as deviceid 203 - 200 = 3.
        If Not cluster Then tourdeviceid = CType(devicerow.id, Short) Else tourdeviceid = CType(devicerow.id + 200, Short)

        If Not cluster Then
            tourrows = CType(serverdataset.TOURS.Select("id=" + cConvert.ToString(tourid) + " AND deviceid=" + cConvert.ToString(tourdeviceid)), TOURSRow())
        Else
            tourrows = CType(clusterdataset.TOURS.Select("id=" + cConvert.ToString(tourid) + " AND deviceid=" + cConvert.ToString(tourdeviceid - 200)), TOURSRow())
        End If
        ' If the tour row is missing, nothing is created and the slot keeps its current value.
        If UBound(tourrows) = -1 Then Return

        ' A new cTour replaces whatever is in the slot, so callers close the old one first, as
        ' handleptzruntour does through detachtour.
        baseregulartours(tourdeviceid - 1) = New cTour
        AddHandler baseregulartours(tourdeviceid - 1).Action, AddressOf touractionhandler

        If Not cluster Then
            touractionrows = CType(serverdataset.TOURACTIONS.Select("tourid=" + cConvert.ToString(devicerow.tourid) + " AND deviceid=" + cConvert.ToString(tourdeviceid)), TOURACTIONSRow())
        Else
            touractionrows = CType(clusterdataset.TOURACTIONS.Select("tourid=" + cConvert.ToString(devicerow.tourid) + " AND deviceid=" + cConvert.ToString(tourdeviceid - 200)), TOURACTIONSRow())
        End If
        ' The tour opens with the resume time and random setting of its single tour row and the
        ' matching action rows.
        baseregulartours(tourdeviceid - 1).Open(tourid, tourdeviceid, tourrows(0).resumetime, tourrows(0).random, touractionrows, False)

    End Sub

    Private Overloads Sub detachtour(ByVal deviceid As Short)

        ' Both the event tour and the regular tour of the device are handled. Each handler is
        ' removed before Close, so touractionhandler stops receiving its Action events, and the
        ' slot is set to Nothing.
        If baseeventtours(deviceid - 1) IsNot Nothing Then
            RemoveHandler baseeventtours(deviceid - 1).Action, AddressOf touractionhandler
            baseeventtours(deviceid - 1).Close()
            baseeventtours(deviceid - 1) = Nothing
        End If

        If baseregulartours(deviceid - 1) IsNot Nothing Then
            RemoveHandler baseregulartours(deviceid - 1).Action, AddressOf touractionhandler
            baseregulartours(deviceid - 1).Close()
            baseregulartours(deviceid - 1) = Nothing
        End If

    End Sub

End Class
