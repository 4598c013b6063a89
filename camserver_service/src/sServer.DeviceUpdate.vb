' Applies client requests that change camera devices and their video streams. Each handler writes
' the change to the database, reloads the affected tables into the cached server dataset, and
' broadcasts the change to every connected client; the configuration handler also rebuilds the
' device's live objects. Per-device arrays and descriptors are indexed by device id minus one, so
' ids are treated as starting at 1. Also in this class: picking the recording frame rate from a
' schedule, adding motion windows, subscribing a client to metadata, and opening events. Later
' lookups in serverdataset only see a write after the matching refresh call has run.
Imports atsasqlnet.cASQLResultSet
Imports atscommon
Imports atscomm
Imports atscommon.cServerDataSet
Imports atscommon.cCommon
Imports atscommon.cDecode
Imports atscomm.cConvert
Imports atscommon.cServerDataSet.DEVICESRow

Imports System.EventArgs
Imports System.Math
Imports System.Threading

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Reloads every cached table at once. The second argument names the key columns, which for
    ''' several tables are composite such as "deviceid,windowid". The third is either empty or a
    ''' condition such as "active=1" or "removed=0".
    ''' </summary>
    Private Sub readserverdataset()
        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("MEDIASTORES", "id", "")
        refreshserverdataset("PRESETS", "deviceid,id", "")
        refreshserverdataset("RECORDINGRULES", "id", "")
        refreshserverdataset("MOTIONWINDOWS", "deviceid,windowid", "")
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
        refreshserverdataset("SYMBOLICNAMES", "id", "")
        refreshserverdataset("RESTRICTIONS", "userinternalid", "")
        refreshserverdataset("TOURS", "id", "")
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
        refreshserverdataset("STREAMS", "deviceid,streamid", "")
        refreshserverdataset("ADMINEMAIL", "id", "")
        refreshserverdataset("NOTIFICATION", "id", "")
        refreshserverdataset("SYSTEM2", "variable", "")
        refreshserverdataset("SPECIALDATES", "id", "removed=0")
        refreshserverdataset("TIMESOURCE", "id", "")
        refreshserverdataset("MOTIONCONFIGURATION", "id", "")
        refreshserverdataset("DYNAMICTYPES", "id", "")
        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")
        refreshserverdataset("DYNAMICVERSION", "id", "")
        refreshserverdataset("DYNAMICADDRESS", "id", "")
        refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
        refreshserverdataset("BACKUPTASK", "id", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
    End Sub


    ''' <summary>
    ''' Normalizes a comma-separated id list so it can be placed directly inside an SQL IN clause.
    ''' Each entry must parse as a Short; otherwise Short.Parse throws FormatException or
    ''' OverflowException and nothing is written. An empty input also throws, because splitting it
    ''' yields one empty entry.
    ''' </summary>
    Private Function getdeviceidlist(ByVal deviceids As String) As String
        Dim ids() As String = deviceids.Split(","c)
        Dim values(UBound(ids)) As String
        Dim index As Integer

        For index = 0 To UBound(ids) Step 1
            ' NumberStyles.Integer accepts surrounding blanks and a sign, and the invariant round
            ' trip strips them. For example, " 3, 012" becomes "3,12".
            values(index) = Short.Parse(ids(index), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next index
        Return String.Join(",", values)
    End Function

    ''' <summary>
    ''' Integer.MinValue and the text "##NA" mean "leave this column unchanged". Only stream 1 of
    ''' each listed device is written. The refresh and the client broadcast happen even when no
    ''' column was supplied.
    ''' </summary>
    Private Sub handledeviceupdatevideostream(ByVal clientcontext As Short, ByVal mode As Integer, ByVal deviceids As String, ByVal mediatypeid As Integer, ByVal resolutionid As Integer, ByVal framerate As Integer, ByVal primaryframerate As Integer, ByVal secondaryframerate As Integer, ByVal compression As Integer, ByVal profile As String, ByVal bitrate As Integer, ByVal maxbitrate As Integer, ByVal bitratepriority As Integer, ByVal rotation As Integer, ByVal customstream As Integer, ByVal virtual As Integer, ByVal token As String, ByVal buffer As Integer)
        Dim s As String

        ' This list is what goes into the SQL. The broadcast below forwards the caller's original
        ' deviceids string instead.
        Dim deviceidlist As String = getdeviceidlist(deviceids)
        Dim ids() As String = deviceidlist.Split(",")

        s = "UPDATE STREAMS SET "
        ' Each supplied value appends "column=value," to the statement, so the SET list contains
        ' exactly the columns the caller provided.
        If mediatypeid <> Integer.MinValue Then s = s & "mediatypeid=" & cConvert.ToString(mediatypeid) & ","
        If resolutionid <> Integer.MinValue Then s = s & "resolutionid=" & cConvert.ToString(resolutionid) & ","
        If framerate <> Integer.MinValue Then s = s & "framerate=" & cConvert.ToString(framerate) & ","
        If primaryframerate <> Integer.MinValue Then s = s & "primaryframerate=" & cConvert.ToString(primaryframerate) & ","
        If secondaryframerate <> Integer.MinValue Then s = s & "secondaryframerate=" & cConvert.ToString(secondaryframerate) & ","
        If compression <> Integer.MinValue Then s = s & "compression=" & cConvert.ToString(compression) & ","
        ' Single quotes are doubled so the text stays one SQL string literal. The same is done for
        ' token below.
        If profile <> "##NA" Then s = s & "profile='" & Replace(profile, "'", "''") & "',"
        If bitrate <> Integer.MinValue Then s = s & "bitrate=" & cConvert.ToString(bitrate) & ","
        If maxbitrate <> Integer.MinValue Then s = s & "maxbitrate=" & cConvert.ToString(maxbitrate) & ","
        If bitratepriority <> Integer.MinValue Then s = s & "bitratepriority=" & cConvert.ToString(bitratepriority) & ","
        If rotation <> Integer.MinValue Then s = s & "rotation=" & cConvert.ToString(rotation) & ","
        If customstream <> Integer.MinValue Then s = s & "custom=" & cConvert.ToString(customstream) & ","
        If virtual <> Integer.MinValue Then s = s & "virtual=" & cConvert.ToString(virtual) & ","
        If token <> "##NA" Then s = s & "token='" & Replace(token, "'", "''") & "',"
        If buffer <> Integer.MinValue Then s = s & "buffer=" & cConvert.ToString(buffer) & ","

        ' If nothing was appended, the statement still equals its prefix and no UPDATE is issued.
        If s = "UPDATE STREAMS SET " Then
        Else
            ' Removes the trailing comma left by the last appended column. For example,
            ' mediatypeid=2 and bitrate=4000 on devices "3,12" give "UPDATE STREAMS SET
            ' mediatypeid=2,bitrate=4000 WHERE deviceid IN (3,12) AND streamid=1".
            s = s.TrimEnd(",")
            s = s & " WHERE deviceid IN (" & deviceidlist & ") AND streamid=1"
            serverdata.RunOnce(s)
        End If


        ' refresh serverdataset
        refreshserverdataset("STREAMS", "deviceid,streamid", "")


        ' send update to clients
        Dim command() As String = New String(19) {}
        ' The field order here is the order in which clients read the message. Unsupplied fields
        ' go out as their sentinel values, so receivers can tell which fields changed.
        command(0) = "device"
        command(1) = "update"
        command(2) = "videostream"
        command(3) = cConvert.ToString(mode)
        command(4) = deviceids
        command(5) = cConvert.ToString(mediatypeid)
        command(6) = cConvert.ToString(resolutionid)
        command(7) = cConvert.ToString(framerate)
        command(8) = cConvert.ToString(primaryframerate)
        command(9) = cConvert.ToString(secondaryframerate)
        command(10) = cConvert.ToString(compression)
        command(11) = profile
        command(12) = cConvert.ToString(bitrate)
        command(13) = cConvert.ToString(maxbitrate)
        command(14) = cConvert.ToString(bitratepriority)
        command(15) = cConvert.ToString(rotation)
        command(16) = cConvert.ToString(customstream)
        command(17) = cConvert.ToString(virtual)
        command(18) = token
        command(19) = cConvert.ToString(buffer)

        ' All clients get this notice, including the one that asked. No separate result message is
        ' sent to the requester.
        clientcommander.SendCommandToAll(command)
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: optional clearing of tours and presets, the DEVICES update,
    ''' broadcast, reply to the requester, detaching every listed device, reattaching them from the
    ''' refreshed rows, recalculating recorder states, and a final reattach broadcast. Unsupplied
    ''' values use the same Integer.MinValue and "##NA" sentinels as the stream handler.
    ''' </summary>
    Private Sub handledeviceupdateconfiguration(ByVal clientcontext As Short, ByVal mode As Integer, ByVal deviceids As String, ByVal devicename As String, ByVal ptz As Integer, ByVal recordingruleid As Integer, ByVal audiomode As Integer, ByVal persistent As Integer, ByVal geofontset As String, ByVal geosymbol As Integer, ByVal geocolor As Integer, ByVal usessl As Integer, ByVal audiodeviceid As Integer, ByVal detailoffset As Integer, ByVal recordoffset As Integer, ByVal encrypt As Integer, ByVal timesync As Integer)
        Dim devices() As DEVICESRow
        Dim audiodevicerow As DEVICESRow
        Dim streams() As STREAMSRow
        Dim backupinfos As New Generic.Dictionary(Of Short, cBackupDescriptor)

        Dim s As String
        Dim command(18) As String
        Dim deviceid As Short
        Dim deviceindex As Integer
        ' The normalized list feeds both the SQL and the detach and reattach loops. Client
        ' messages carry the raw deviceids text.
        Dim deviceidlist As String = getdeviceidlist(deviceids)
        Dim deviceisids() As String = deviceidlist.Split(",")


        ' if tourid is set then clear it
        If ptz = 0 Then
            ' When ptz is explicitly 0, the tour reference, tour actions, tours and presets are
            ' all removed inside one atomic section. A missing ptz value is Integer.MinValue, not
            ' 0, so it never triggers this clearing.
            serverdata.EnsureAtomicStart()
            serverdata.RunOnce("UPDATE DEVICES SET tourid=0 WHERE id IN(" & deviceidlist & ")")
            serverdata.RunOnce("DELETE FROM TOURACTIONS WHERE deviceid IN(" & deviceidlist & ")")
            serverdata.RunOnce("DELETE FROM TOURS WHERE deviceid IN(" & deviceidlist & ")")
            serverdata.RunOnce("DELETE FROM PRESETS WHERE deviceid IN(" & deviceidlist & ")")
            serverdata.EnsureAtomicStop()
            ' All four tables changed above are reloaded, so the reattach below does not see stale
            ' tours or presets.
            refreshserverdataset("DEVICES", "id", "")
            refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
            refreshserverdataset("TOURS", "id", "")
            refreshserverdataset("PRESETS", "deviceid,id", "")
        End If

        ' synchronize presets of given devices
        If detailoffset <> Integer.MinValue And detailoffset <> 0 Then
            ' Runs only for a supplied, nonzero offset. It happens before the new detailoffset is
            ' written to DEVICES below.
            synchronizepresets(deviceidlist, deviceisids, detailoffset)
        End If

        ' construct command
        s = "UPDATE DEVICES SET "
        ' The device name is quoted and its single quotes doubled; numeric fields are appended
        ' unquoted.
        If devicename <> "##NA" Then s = s & "name='" & devicename.Replace("'", "''") & "',"
        If ptz <> Integer.MinValue Then s = s & "ptz=" & cConvert.ToString(ptz) & ","
        If recordingruleid <> Integer.MinValue Then s = s & "recordingruleid=" & cConvert.ToString(recordingruleid) & ","
        If audiomode <> Integer.MinValue Then s = s & "audiomode=" & cConvert.ToString(audiomode) & ","
        If persistent <> Integer.MinValue Then s = s & "persistent=" & cConvert.ToString(persistent) & ","
        If geofontset <> "##NA" Then s = s & "geofontset='" & geofontset.Replace("'", "''") & "',"
        If geosymbol <> Integer.MinValue Then s = s & "geosymbol=" & cConvert.ToString(geosymbol) & ","
        If geocolor <> Integer.MinValue Then s = s & "geocolor=" & cConvert.ToString(geocolor) & ","
        If usessl <> Integer.MinValue Then s = s & "usessl=" & cConvert.ToString(usessl) & ","
        If audiodeviceid <> Integer.MinValue Then s = s & "audiodeviceid=" & cConvert.ToString(audiodeviceid) & ","
        ' Here 0 is a valid value and is written, unlike the preset synchronization above, which
        ' skips 0.
        If detailoffset <> Integer.MinValue Then s = s & "detailoffset=" & cConvert.ToString(detailoffset) & ","
        If recordoffset <> Integer.MinValue Then s = s & "recordoffset=" & cConvert.ToString(recordoffset) & ","
        If encrypt <> Integer.MinValue Then s = s & "encrypt=" & cConvert.ToString(encrypt) & ","
        If timesync <> Integer.MinValue Then s = s & "timesync=" & cConvert.ToString(timesync) & ","

        ' update devices
        If s = "UPDATE DEVICES SET " Then
        Else
            s = s.TrimEnd(",")
            s = s & " WHERE id IN(" & deviceidlist & ")"
            serverdata.RunOnce(s)
        End If

        ' refresh serverdataset and send command update notifications
        refreshserverdataset("DEVICES", "id", "")
        ' DEVICES was refreshed just before this, so the broadcast follows the stored state.
        command(0) = "device"
        command(1) = "update"
        command(2) = "configuration"
        command(3) = cConvert.ToString(mode)
        ' The nineteen slots (0 to 18) match this layout. Adding a field means enlarging command
        ' and updating every receiver.
        command(4) = deviceids
        command(5) = devicename
        command(6) = cConvert.ToString(ptz)
        command(7) = cConvert.ToString(recordingruleid)
        command(8) = cConvert.ToString(audiomode)
        command(9) = cConvert.ToString(persistent)
        command(10) = geofontset
        command(11) = cConvert.ToString(geosymbol)
        command(12) = cConvert.ToString(geocolor)
        command(13) = cConvert.ToString(usessl)
        command(14) = cConvert.ToString(audiodeviceid)
        command(15) = cConvert.ToString(detailoffset)
        command(16) = cConvert.ToString(recordoffset)
        command(17) = cConvert.ToString(encrypt)
        command(18) = cConvert.ToString(timesync)
        clientcommander.SendCommandToAll(command)


        ' send reply to client
        command = New String(3) {}
        ' Only the requesting client gets "updateresult". It is sent before devices are detached
        ' and reattached.
        command(0) = "device"
        command(1) = "updateresult"
        command(2) = deviceids
        command(3) = "ok"
        clientcommander.SendCommand(command, clientcontext, False, 0, False)


        ' keep backup info and detach devices
        For deviceindex = 0 To UBound(deviceisids) Step 1
            ' Converts an id back from the normalized list. It is used as a dictionary key and,
            ' minus one, as an array index.
            deviceid = cConvert.ToShort(deviceisids(deviceindex))
            ' If an id appears twice in the list, it is detached only once.
            If backupinfos.ContainsKey(deviceid) Then Continue For
            ' The backup descriptor must be captured before detaching, because detaching tears
            ' down the device objects that hold this state.
            backupinfos.Add(deviceid, getbackupdescriptor(basedevicedescriptors(deviceid - 1)))
            ' Every listed device is detached before any is reattached.
            detachdevice(deviceid, False)
        Next deviceindex


        ' reattach devices
        For deviceindex = 0 To UBound(deviceisids) Step 1
            ' Each id's backup entry is removed after reattaching, so a repeated id in the list is
            ' skipped the second time.
            If Not backupinfos.ContainsKey(cConvert.ToShort(deviceisids(deviceindex))) Then Continue For
            ' The rows come from the refreshed dataset, so the device is rebuilt with its new
            ' configuration.
            devices = serverdataset.DEVICES.Select("id=" & deviceisids(deviceindex))

            ' attach devices
            streams = serverdataset.STREAMS.Select("deviceid=" & deviceisids(deviceindex) & " AND streamid=1")
            ' The audio device row determines the device type passed to attachdevice.
            audiodevicerow = getaudiodevicerow(devices(0), serverdataset)
            ' The stored backup descriptor lets the reattached device pick up the state it had
            ' before detaching.
            attachdevice(devices(0), streams(0), audiodevicerow, getdevicetype(audiodevicerow, False), getdynamicaddressrow(devices(0).id, serverdataset), backupinfos(devices(0).id), False)
            backupinfos.Remove(devices(0).id)

        Next deviceindex


        ' adjust recording
        sendrecorderstates(-1, cMode.Apply)


        ' reattach notifications
        command = New String(2) {}
        ' Once all devices are reattached, sendrecorderstates(-1, Apply) recalculates recording.
        ' Clients are then told which devices were reattached.
        command(0) = "device"
        command(1) = "reattach"
        command(2) = deviceids
        clientcommander.SendCommandToAll(command)
    End Sub

    ''' <summary>
    ''' Returns the frame rate to record at, or -1 for no recording. It also sets recordaudio,
    ''' prealarm and prealarmduration through ByRef. The rule comes from the device-recording-rule
    ''' row for the given context, and that rule's schedule for the given day and quarter selects a
    ''' mode digit.
    ''' </summary>
    Private Function getrecordframerate(ByVal context As Integer, ByVal devicerow As DEVICESRow, ByVal streamrow As STREAMSRow, ByVal masterrecordingruleid As Integer, ByVal day As Integer, ByVal quarter As Integer, ByRef recordaudio As Boolean, ByRef prealarm As Boolean, ByRef prealarmduration As Integer, ByVal cluster As Boolean) As Integer
        Dim recordingruleid As Integer
        Dim recordingrules() As RECORDINGRULESRow
        Dim recordingmode As Integer
        Dim recordingruleschedule As String
        Dim positiveeventoccurred As Boolean

        ' Both prealarm outputs are reset first, so any early return reports no prealarm.
        prealarm = False
        prealarmduration = 0

        Dim serverdataset2 As atscommon.cServerDataSet
        Dim deviceid As Short
        ' In cluster mode the rules come from clusterdataset, and descriptors are looked up at
        ' device id plus 200. The DEVICERECORDINGRULE lookup still uses the unbiased id.
        If Not cluster Then
            deviceid = devicerow.id
            serverdataset2 = serverdataset
        Else
            ' device id is biased in case of cluster mode
            deviceid = devicerow.id + 200
            serverdataset2 = clusterdataset
        End If


        ' default USER CASE: static recording rules
        ' determine record rule: look up recording rule id in DRR 
        Dim rows() As DEVICERECORDINGRULERow = serverdataset2.DEVICERECORDINGRULE.Select("deviceid=" & cConvert.ToString(devicerow.id))
        ' A device without a device-recording-rule row never records.
        If UBound(rows) = -1 Then
            recordaudio = False
            Return (-1)
        End If

        ' determine recording rule to apply
        If context = 0 Then
            ' no context -> use master recording rule
            recordingruleid = masterrecordingruleid
        Else
            ' Contexts 1 to 4 select recordingruleid2 to recordingruleid5, and -1 falls back to
            ' the master rule. Any other context leaves recordingruleid at 0, which turns
            ' recording off below. For example, context 5 returns -1.
            Select Case context
                Case 1
                    recordingruleid = rows(0).recordingruleid2
                Case 2
                    recordingruleid = rows(0).recordingruleid3
                Case 3
                    recordingruleid = rows(0).recordingruleid4
                Case 4
                    recordingruleid = rows(0).recordingruleid5
            End Select
            ' an unset alternative rule (-1) -> use master recording rule
            If recordingruleid = -1 Then recordingruleid = masterrecordingruleid
        End If

        ' if no recording rule is set, then switch recording off
        If recordingruleid = 0 Then
            ' A rule id of 0 means recording is explicitly off.
            recordaudio = False
            Return (-1)
        End If

        ' get recording rule info 
        recordingrules = serverdataset2.RECORDINGRULES.Select("id=" & cConvert.ToString(recordingruleid))

        ' if DRR or recording rule was not configured, recording is switched off
        If streamrow Is Nothing Or UBound(recordingrules) = -1 Then
            ' A missing stream row or a dangling rule id also turns recording off.
            recordaudio = False
            Return (-1)
        End If


        ' default: take default rule for context 0
        Select Case day
            ' Day 0 to 6 selects schedule0 to schedule6. Any other day gives an empty schedule,
            ' and the Substring call that reads the mode then throws ArgumentOutOfRangeException.
            Case 0
                recordingruleschedule = recordingrules(0).schedule0
            Case 1
                recordingruleschedule = recordingrules(0).schedule1
            Case 2
                recordingruleschedule = recordingrules(0).schedule2
            Case 3
                recordingruleschedule = recordingrules(0).schedule3
            Case 4
                recordingruleschedule = recordingrules(0).schedule4
            Case 5
                recordingruleschedule = recordingrules(0).schedule5
            Case 6
                recordingruleschedule = recordingrules(0).schedule6
            Case Else
                recordingruleschedule = ""
        End Select

        ' determine recording mode
        recordingmode = cConvert.ToInteger(recordingruleschedule.Substring(quarter, 1))

        ' get positive event occurance info
        positiveeventoccurred = (basedevicedescriptors(deviceid - 1).recordeventcounter > 0)

        ' determine recording mode
        Select Case recordingmode
            ' The mode is the single schedule character at position quarter. A digit outside 0 to
            ' 4 matches no case: the function returns 0, and recordaudio keeps whatever value it
            ' had on entry.
            Case 0
                ' no recording
                recordaudio = False
                getrecordframerate = -1
            Case 1
                ' continuous recording with low framerate
                recordaudio = True
                ' Speedup only matters while recordeventcounter is above 0. For example, with
                ' low=2, high=25, speedup=1 and an active event, a stream with mediatypeid 1
                ' records at 25 and any other stream at 0.
                getrecordframerate = recordingrules(0).low
                ' check for speedup - PROD000022
                If (positiveeventoccurred) And (recordingrules(0).speedup = 1) Then
                    ' The high rate applies only to mediatypeid 1; every other media type gets 0
                    ' wherever the high rate is chosen.
                    getrecordframerate = IIf(streamrow.mediatypeid = 1, recordingrules(0).high, 0)
                End If

            Case 2
                ' continuous recording with average framerate
                recordaudio = True                                                                  ' AUDIO
                getrecordframerate = recordingrules(0).average
                ' check for speedup - PROD000022 
                If (positiveeventoccurred) And (recordingrules(0).speedup = 1) Then
                    getrecordframerate = IIf(streamrow.mediatypeid = 1, recordingrules(0).high, 0)
                End If

            Case 3
                ' continuous recording with high framerate
                recordaudio = True
                ' Mode 3 always uses the high rate, with no dependence on events.
                getrecordframerate = IIf(streamrow.mediatypeid = 1, recordingrules(0).high, 0)

            Case 4
                ' recording upon event

                ' time to switch on recording?
                getrecordframerate = -1
                recordaudio = False
                If positiveeventoccurred Then
                    recordaudio = True
                    ' An active event switches on full recording with audio.
                    getrecordframerate = IIf(streamrow.mediatypeid = 1, recordingrules(0).high, 0)
                Else
                    ' check for prealarm recording
                    If recordingrules(0).prealarm = 1 Then
                        ' check for prealarm rate override per event source config
                        prealarm = True
                        ' Prealarm is flagged even when prealarmrate is not 1, 2 or 3. In that
                        ' case the rate stays at -1.
                        prealarmduration = recordingrules(0).prealarmduration

                        ' The prealarm rate is one of low (1), average (2) or high (3). The same
                        ' mediatypeid rule applies to high.
                        Select Case recordingrules(0).prealarmrate
                            Case 1
                                getrecordframerate = recordingrules(0).low
                            Case 2
                                getrecordframerate = recordingrules(0).average
                            Case 3
                                getrecordframerate = IIf(streamrow.mediatypeid = 1, recordingrules(0).high, 0)

                        End Select
                    End If
                End If

                ' in case of a failing camera, record all
                If cluster Then
                    ' Cluster mode overrides the whole mode-4 result: it records at the low rate
                    ' with audio and no prealarm, whether or not an event occurred.
                    recordaudio = True
                    prealarm = False
                    getrecordframerate = recordingrules(0).low
                End If

        End Select

        ' check for audio override
        If recordaudio And recordingrules(0).audio = 0 Then recordaudio = False
    End Function

    ''' <summary>
    ''' Replaces whatever motion parser is in the device's slot, built from the row's address,
    ''' credentials, SSL flag and port. Any earlier parser there should be released first with
    ''' detachmotionparser.
    ''' </summary>
    Private Sub attachmotionparser(ByVal devicerow As DEVICESRow, ByVal devicetype As cDeviceType)
        Dim deviceid As Short = devicerow.id

        With devicerow
            basemotionparsers(deviceid - 1) = New priraren.cMotionParser(.address, .username, .password, DEVICETIMEOUT, .usessl, deviceid, .port)
        End With
        ' Motion metadata is delivered on channel "M" through the synchronous handler.
        basemotionparsers(deviceid - 1).ProvideMetaData("M", AddressOf metadatahandlersync)
    End Sub

    ''' <summary>
    ''' Chooses the IO parser class by the device type's brand. A brand not listed here leaves the
    ''' slot as it was, and no metadata channel is registered unless a parser is already in it.
    ''' </summary>
    Private Sub attachioparser(ByVal devicerow As DEVICESRow, ByVal devicetype As cDeviceType, ByVal dynamicaddressrow As DYNAMICADDRESSRow)
        Dim metadatacodes As New Generic.List(Of String)
        Dim hasmotiondetection, hasanalytics, hasvideoanalytics As Boolean
        Dim deviceid As Short

        With devicerow
            deviceid = .id

            ' Axis, IQeye, ioImage and Panasonic parsers need only address, credentials, timeout,
            ' SSL and id. Sanyo and ONVIF take extra arguments.
            Select Case devicetype.brandid
                Case cDeviceType.Brands.axis
                    baseioparsers(deviceid - 1) = New priraren.cAxisIOParser(.address, .username, .password, DEVICETIMEOUT, .usessl, deviceid)

                Case cDeviceType.Brands.IQeye
                    baseioparsers(deviceid - 1) = New priraren.cIQeyeIOParser(.address, .username, .password, DEVICETIMEOUT, .usessl, deviceid)

                Case cDeviceType.Brands.ioImage
                    baseioparsers(deviceid - 1) = New priraren.cioImageIOParser(.address, .username, .password, DEVICETIMEOUT, .usessl, deviceid)

                Case cDeviceType.Brands.Sanyo
                    ' Any motiondetection value above 0 counts as support.
                    hasmotiondetection = devicetype.motiondetection > 0
                    ' The analytics bitmask is split in two: crowded/exclusion counts as
                    ' analytics, and camera/faceprotect/areadetection counts as video analytics.
                    hasanalytics = (devicetype.analytics And (cDeviceType.Analytics.crowded Or cDeviceType.Analytics.exclusion)) > 0
                    hasvideoanalytics = (devicetype.analytics And (cDeviceType.Analytics.camera Or cDeviceType.Analytics.faceprotect Or cDeviceType.Analytics.areadetection)) > 0

                    ' Only Sanyo adds metadata codes. Other brands register channel "I" with an
                    ' empty code array.
                    If hasmotiondetection Then metadatacodes.Add("M")
                    If hasanalytics Or hasvideoanalytics Then metadatacodes.Add("A")

                    ' The parser also gets the device type's input count.
                    baseioparsers(deviceid - 1) = New priraren.cSanyoIOParser(.address, .username, .password, DEVICETIMEOUT, .usessl, deviceid, devicetype.inputs, hasmotiondetection, hasanalytics, hasvideoanalytics)

                Case cDeviceType.Brands.Panasonic
                    baseioparsers(deviceid - 1) = New priraren.cPanasonicIOParser(.address, .username, .password, DEVICETIMEOUT, .usessl, deviceid)

                Case cDeviceType.Brands.ONVIF
                    ' ONVIF needs the device service address from the dynamic address row and the
                    ' type's auth type. This row must be present for ONVIF devices.
                    baseioparsers(deviceid - 1) = New priraren.cONVIFIOParser(.address, .username, .password, DEVICETIMEOUT, .usessl, deviceid, dynamicaddressrow.deviceservice, devicetype.authtype)

            End Select

            ' provide metadata channel
            If Not baseioparsers(deviceid - 1) Is Nothing Then
                ' IO metadata uses channel "I" and the synchronous handler, like the motion
                ' parser.
                baseioparsers(deviceid - 1).ProvideMetaData("I", AddressOf metadatahandlersync, metadatacodes.ToArray)
            End If

        End With

    End Sub

    ''' <summary>
    ''' The ping object uses the row's address and SSL flag.
    ''' </summary>
    Private Sub attachipping(ByVal devicerow As DEVICESRow)
        Dim deviceid As Short = devicerow.id

        With devicerow
            baseippings(deviceid - 1) = New atsnet.cIPPing(.address, .usessl, deviceid)
        End With
        ' Ping results come on channel "P" through the asynchronous handler, unlike motion and IO
        ' data.
        baseippings(deviceid - 1).ProvideMetaData("P", AddressOf metadatahandlerasync)
    End Sub

    ''' <summary>
    ''' Each detach helper releases the object and then clears its slot. Calling it again, or for a
    ''' device that never had the object, does nothing.
    ''' </summary>
    Private Sub detachmotionparser(ByVal deviceid As Short)
        If Not basemotionparsers(deviceid - 1) Is Nothing Then
            basemotionparsers(deviceid - 1).DetachAll()
            basemotionparsers(deviceid - 1) = Nothing
        End If
    End Sub

    Private Sub detachioparser(ByVal deviceid As Short)
        If Not baseioparsers(deviceid - 1) Is Nothing Then
            ' IO parsers release with Detach; motion parsers use DetachAll, and pings use Close.
            baseioparsers(deviceid - 1).Detach()
            baseioparsers(deviceid - 1) = Nothing
        End If
    End Sub

    Private Sub detachipping(ByVal deviceid As Short)
        If Not baseippings(deviceid - 1) Is Nothing Then
            baseippings(deviceid - 1).Close()
            baseippings(deviceid - 1) = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Creates a default motion window for a device in the lowest free window id, stores it, and
    ''' broadcasts it. Only the caller receives the "addresult" reply.
    ''' </summary>
    Private Sub handlemotiondetectionadd(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim firstwindow As Integer
        Dim command(10) As String
        Dim sql As String
        Dim motionwindows() As MOTIONWINDOWSRow
        Dim left, top, right, bottom As Integer
        Dim threshold As Integer
        Dim history As Integer
        Dim objectsize As Integer

        ' The default window is inset 500 units from 0 and 9499 on each side, with threshold 90,
        ' history 90 and object size 15.
        left = 500
        top = 500
        right = 9499
        bottom = 9499
        threshold = 90
        history = 90
        objectsize = 15

        ' find free window id
        serverset = serverdata.RunResult("SELECT * FROM MOTIONWINDOWS WHERE deviceid=" & cConvert.ToString(deviceid) & " ORDER BY windowid")
        ' Window ids are read in ascending order, and the first gap is taken. For example,
        ' existing ids 1, 2 and 4 stop the loop at 4 and give 3; ids 1, 2 and 3 give 4; no rows
        ' gives 1.
        firstwindow = 1
        Do Until Not serverset.Read
            ' is current record first window not taken by current device?
            If firstwindow < cConvert.ToInteger(serverset.Item(1)) Then Exit Do
            ' The current id is taken, so the candidate moves to the next id.
            firstwindow = firstwindow + 1
        Loop

        ' add motionwindow record to database
        sql = "INSERT INTO MOTIONWINDOWS (deviceid,windowid,left,top,right,bottom,sensitivity,history,objectsize) " & _
                "VALUES (" & _
                    cConvert.ToString(deviceid) & "," & _
                    cConvert.ToString(firstwindow) & "," & _
                    cConvert.ToString(left) & "," & _
                    cConvert.ToString(top) & "," & _
                    cConvert.ToString(right) & "," & _
                    cConvert.ToString(bottom) & "," & _
                    cConvert.ToString(threshold) & "," & _
                    cConvert.ToString(history) & "," & _
                    cConvert.ToString(objectsize) & _
                ")"
        ' The threshold value is stored in the sensitivity column.
        serverdata.RunOnce(sql)

        ' refresh serverdataset for attach or detach
        refreshserverdataset("MOTIONWINDOWS", "deviceid,windowid", "")

        ' get window descriptors
        motionwindows = serverdataset.MOTIONWINDOWS.Select("deviceid=" & cConvert.ToString(deviceid))

        ' attach window
        ' Only an attached Axis motion parser has a core per window; another would get Axis cores.
        If basedevicedescriptors(deviceid - 1).motionattached AndAlso basedevicedescriptors(deviceid - 1).brandid = cDeviceType.Brands.axis Then
            ' Rebuilding from the refreshed window list gives the new window its own core next to
            ' the existing ones.
            basemotionparsers(deviceid - 1).DetachAll()
            basemotionparsers(deviceid - 1).AttachAll(cDeviceType.Detections.mowing, 0, motionwindows)
        End If


        ' send updates to clients
        command(0) = "motiondetection"
        ' The broadcast carries the full window geometry so every client can draw it.
        command(1) = "add"
        command(2) = cConvert.ToString(deviceid)
        command(3) = cConvert.ToString(firstwindow)
        command(4) = cConvert.ToString(left)
        command(5) = cConvert.ToString(top)
        command(6) = cConvert.ToString(right)
        command(7) = cConvert.ToString(bottom)
        command(8) = cConvert.ToString(threshold)
        command(9) = cConvert.ToString(history)
        command(10) = cConvert.ToString(objectsize)
        clientcommander.SendCommandToAll(command)

        ' The id of the new window goes back only to the requesting client.
        command = New String(4) {}
        command(0) = "motiondetection"
        command(1) = "addresult"
        command(2) = cConvert.ToString(deviceid)
        command(3) = cConvert.ToString(firstwindow)
        command(4) = "ok"
        clientcommander.SendCommand(command, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Subscribes one client to a device's metadata. For "M" and "L", the shared
    ''' metadataclientcontext, metadatacode and metadatadeviceid fields are overwritten, so only one
    ''' such subscriber exists at a time. "I" triggers an input check without touching those fields.
    ''' </summary>
    Private Sub handlemetadataattach(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal datacode As String)
        Dim devicerow() As DEVICESRow
        Dim devicetype As cDeviceType
        Dim inpno, inpcnt As Integer
        Dim inputs() As Integer

        ' The device row is assumed to exist here; only the detach handler checks for it.
        devicerow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        devicetype = getdevicetype(devicerow(0), False)

        Select Case datacode
            Case "M"
                ' If the device has no motion parser, the subscription request is ignored.
                If basemotionparsers(deviceid - 1) Is Nothing Then Exit Sub
                ' The shared fields are set before managemotiondetection runs, so it sees the new
                ' subscriber for the current day and quarter.
                metadataclientcontext = clientcontext
                metadatacode = "M"
                metadatadeviceid = deviceid
                basemotionparsers(deviceid - 1).MetaDataContext = clientcontext
                managemotiondetection(devicerow(0), devicetype, timer.GetDayIndex, timer.GetQuarterIndex)

            Case "I"
                If baseioparsers(deviceid - 1) Is Nothing Then Exit Sub

                ' attach all inputs
                inpcnt = devicetype.inputs
                If inpcnt = 0 Then Exit Sub
                ' Inputs are numbered from 1. For example, a type with 4 inputs gives {1,2,3,4}. A
                ' type with no inputs exits before any check.
                ReDim inputs(inpcnt - 1)
                For inpno = 0 To inpcnt - 1 Step 1
                    inputs(inpno) = inpno + 1
                Next inpno
                ' The requesting client's context goes with the input list.
                baseioparsers(deviceid - 1).CheckInput(clientcontext, inputs)

            Case "L"
                If lprengine Is Nothing Then Exit Sub
                ' LPR subscriptions go to the shared lprengine, not a per-device object.
                metadataclientcontext = clientcontext
                metadatacode = "L"
                metadatadeviceid = deviceid
                lprengine.MetaDataContext = clientcontext
                ' Rerunning recognition management with the new context lets it react for the
                ' current day and quarter.
                managelprecognition(devicerow(0), timer.GetDayIndex, timer.GetQuarterIndex)

        End Select
    End Sub

    ''' <summary>
    ''' Ends a metadata subscription and clears the shared subscriber fields for any data code,
    ''' including ones without a case here. It returns early without clearing them when the device
    ''' row is missing or, for "L", when there is no lprengine.
    ''' </summary>
    Private Sub handlemetadatadetach(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal datacode As String)
        Dim devicerow() As DEVICESRow
        Dim devicetype As cDeviceType
        Dim windowno As Integer

        devicerow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        ' A missing device row ends the call before any shared state changes.
        If UBound(devicerow) = -1 Then Exit Sub
        devicetype = getdevicetype(devicerow(0), False)

        Select Case datacode
            Case "M"
                ' Motion status and every window flag are reset even when the device has no motion
                ' parser.
                basedevicedescriptors(deviceid - 1).motionstatus = 0
                For windowno = 0 To UBound(basedevicedescriptors(deviceid - 1).motionawindows) Step 1
                    basedevicedescriptors(deviceid - 1).motionawindows(windowno) = 0
                Next windowno
                If Not basemotionparsers(deviceid - 1) Is Nothing Then
                    ' A context of -1 marks the parser as having no subscriber before motion
                    ' management runs again.
                    basemotionparsers(deviceid - 1).MetaDataContext = (-1)
                    managemotiondetection(devicerow(0), devicetype, timer.GetDayIndex, timer.GetQuarterIndex)
                End If

            Case "L"
                ' This early exit also skips the clearing of the shared fields below.
                If lprengine Is Nothing Then Exit Sub
                lprengine.MetaDataContext = (-1)
                managelprecognition(devicerow(0), timer.GetDayIndex, timer.GetQuarterIndex)

        End Select

        ' These are the same fields the attach handler sets; -1, "" and 0 mark that no
        ' subscription is active.
        metadataclientcontext = (-1)
        metadatacode = ""
        metadatadeviceid = 0
    End Sub


    ''' <summary>
    ''' Opens an event for a source only when no timer is registered for it. It resolves a display
    ''' name, registers a reset timer, optionally creates an extended event, reports the event to
    ''' administrators and all clients, and hands it to handleevent.
    ''' </summary>
    Private Sub eventstartcore(ByVal eventsourceid As Integer, ByVal significancy As Integer, ByVal usermessage As String, ByVal resettime As Integer, ByVal duration As Integer, ByVal data As String, ByVal activesource As Boolean, ByVal extendedhandling As Integer)
        Dim sourcetext, servereventid, devicesourcetext As String
        Dim devicerow() As DEVICESRow
        Dim deviceserverid, deviceid As Short
        Dim devicesource As DeviceSource
        Dim timeserverid As Short
        Dim timesource As Integer
        Dim timesourcerow() As TIMESOURCERow
        Dim eventsourcetimer As cEventTimer
        Dim time As Date
        Dim command(12) As String

        ' check for open event source - PROD000029
        If eventsourcetimers.ContainsKey(eventsourceid) Then
            ' A source that already has a timer is still open, so the repeated start is ignored.
            Exit Sub
        Else
            sourcetext = ""
            devicesourcetext = ""

            ' device event
            If IsEventSourceDevice(eventsourceid) Then
                ' A device source id is split into server id, device id and device source. The
                ' device name becomes the event's source text.
                ParseDeviceEventSource(eventsourceid, deviceserverid, deviceid, devicesource)

                devicerow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid)) ' name resolution
                ' An unknown device or time source ends the call before any timer is registered.
                If UBound(devicerow) = -1 Then Exit Sub
                sourcetext = devicerow(0).name
                devicesourcetext = getdevicesourcetext(deviceid, devicesource)
            End If

            ' time event
            If IsEventSourceTime(eventsourceid) Then
                ' A time source id is split into server id and time source. The time source's name
                ' becomes the source text.
                ParseTimeEventSource(eventsourceid, timeserverid, timesource)

                timesourcerow = serverdataset.TIMESOURCE.Select("id=" & cConvert.ToString(timesource)) ' name resolution
                If UBound(timesourcerow) = -1 Then Exit Sub
                sourcetext = timesourcerow(0).name
            End If
        End If

        ' validate significancy
        If significancy < 1 Then
            ' Significancy below 1 is dropped after name resolution but before any state changes.
            Exit Sub
        End If

        ' open new event
        eventsourcetimer = New cEventTimer(resettime * INPUTCHECKINTERVAL, eventsourceid, 0, data)
        ' The timer's interval is resettime times INPUTCHECKINTERVAL. Registering it under the
        ' source id is what blocks repeated starts above.
        AddHandler eventsourcetimer.Elapsed, AddressOf eventsourcetimerelapsedhandler
        eventsourcetimers.Add(eventsourceid, eventsourcetimer)


        ' open related event in case of extended handling
        time = Now
        ' Without an extended event, the server event id is sent as an empty string.
        servereventid = ""
        ' An extended event is created only for alerts that request extended handling, and only
        ' while eventdictionary holds fewer than EVENTMAXOPEN entries.
        If significancy = cEvent.Significancies.alert And extendedhandling = 1 Then
            ' check if volume of extended opened events exceeds limit - PROD000027
            If eventdictionary.Count < EVENTMAXOPEN Then
                ' The same id is passed to the extended event, the report and handleevent, which
                ' links them.
                servereventid = getservereventid()
                createextendedevent(eventsourceid, time, significancy, usermessage, duration, resettime, servername, sourcetext, data, devicesourcetext, servereventid)
            Else
                ' disable extended handling if more events are opened than allowed
                extendedhandling = 0
            End If
        End If

        ' report event
        command(0) = "event"
        ' extendedhandling is reported after the limit check, so clients see 0 when the limit
        ' blocked it.
        command(1) = cConvert.ToString(eventsourceid)
        command(2) = cConvert.ToString(time)
        command(3) = cConvert.ToString(significancy)
        command(4) = usermessage
        command(5) = cConvert.ToString(duration)
        command(6) = cConvert.ToString(resettime)
        command(7) = servername
        command(8) = sourcetext
        command(9) = data
        command(10) = devicesourcetext
        command(11) = servereventid
        command(12) = cConvert.ToString(extendedhandling)
        ' Administrators and every client receive the same thirteen-field event message.
        administratorcommander.SendCommand(command, 0, True, 0, False)
        clientcommander.SendCommandToAll(command)

        ' handleevent gets the same values as the report, including the possibly reset
        ' extendedhandling.
        handleevent(eventsourceid, time, significancy, usermessage, duration, resettime, servername, sourcetext, data, servereventid, extendedhandling)

        ' check for active source - registration suppressed - PROD000031
        If Not activesource Then
            ' The timer is enabled here only for a source that is not active. For an active source
            ' it keeps the state it was constructed with.
            eventsourcetimers.Item(eventsourceid).Enabled = True
        End If
    End Sub

End Class
