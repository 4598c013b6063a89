Imports System.IO
Imports System.Threading
Imports atscomm
Imports atscommon
Imports atscommon.cCommon

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    'a handle to the serverdatabase:
    'the handle to the metadata database

    'a dataset containing the datafrom the serverdataset tables:

    'the administratorcommander object:


    'the timer object accounting for every quarter of the day elapse:

    'devicedescriptor:

    'video analytics support
    'the serverside motion detector

    'the atssystem - the sysyem object for this server


    'This port forwarer redirects port 80 (not understood by ATSM) incoming streams
    'to the given device on the channel (its address is specified by channel)



    Private Sub handlemetadataloadstats(ByVal clientcontext As Short, ByVal sessionid As Long, ByVal devices As String, ByVal devicesources As String, ByVal sourcedata As String, ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal initial As Integer)
        Dim result As String
        Dim wherestatement As String
        Dim command(7) As String
        Dim sourceda As String
        Dim pc As DateTime
        Dim sc As DateTime
        Dim utspc As Long
        Dim utssc As Long

        'convert the deviceid:
        wherestatement = "devicesourceid IN(" & toidlist(devicesources) & ")"

        sourceda = ""

        'add a filter on devices to wherestatement:
        If devices <> "" Then
            wherestatement = wherestatement & " AND deviceid IN(" & toidlist(devices) & ")"
        End If

        If sourcedata <> "" Then
            'convert the sourcedata:
            'remove apostrophes:
            'then encapsulate the filter with apostrophes:
            sourceda = sourcedata.Replace("'", "''")
            ' convert questionmark wildcards with reserved to underscores:
            sourceda = sourceda.Replace("?"c, "_"c)
            ' convert multiple * wildcards to reserved %-sign wildcard:
            sourceda = sourceda.Replace("*"c, "%"c)
            sourceda = "data1 LIKE '" & sourceda & "'"
        End If

        If sourceda <> "" Then
            wherestatement = wherestatement & " AND " & sourceda
        End If

        Dim selectexp As String

        selectexp = "year,month,deviceid"

        If year > 0 Then
            If day > 0 Then
                pc = New DateTime(year, month, day)
                sc = pc.AddDays(1)
                utspc = pc.ToUniversalTime.ToFileTimeUtc
                utssc = sc.ToUniversalTime.ToFileTimeUtc
                selectexp = "year,month,day,hour,deviceid"
            Else
                If month > 0 Then
                    pc = New DateTime(year, month, 1)
                    sc = pc.AddMonths(1)
                Else
                    pc = New DateTime(year, 1, 1)
                    sc = pc.AddYears(1)
                End If
                utspc = pc.ToUniversalTime.ToFileTimeUtc
                utssc = sc.ToUniversalTime.ToFileTimeUtc
                If initial = 0 Then
                    selectexp = "year,month,day,deviceid"
                End If
            End If
            wherestatement = wherestatement & " AND timestamp>=" & cConvert.ToString(utspc) & " AND timestamp<" & cConvert.ToString(utssc)
        End If

        'the result is a string "year1\tmonth1\tcount1\tdata1+year2\tmonth2\tcount2\tdata2+..."
        result = metadata.RunResult("SELECT DISTINCT " & selectexp & " FROM source WHERE " & wherestatement).ToString

        command(0) = "metadata"
        command(1) = "loadstats"
        command(2) = cConvert.ToString(sessionid)
        command(3) = cConvert.ToString(year)
        command(4) = cConvert.ToString(month)
        command(5) = cConvert.ToString(day)
        command(6) = result
        command(7) = cConvert.ToString(initial)

        'send the result to the client:
        clientcommander.SendCommand(command, clientcontext, False, 0, False)

    End Sub

    Private Sub handlemetadataloaddetails(ByVal clientcontext As Short, ByVal sessionid As Long, ByVal deviceid As Short, ByVal devicesources As String, ByVal sourcedata As String, ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Integer)
        Dim result As String
        Dim wherestatement As String
        Dim sourceda As String
        Dim pc As DateTime
        Dim sc As DateTime
        Dim utspc As Long
        Dim utssc As Long
        Dim command(4) As String

        'convert the deviceid:
        wherestatement = "devicesourceid IN(" & toidlist(devicesources) & ")"
        wherestatement = wherestatement & " AND deviceid=" & cConvert.ToString(deviceid)

        sourceda = ""

        'add a filter on the sourcedata to wherestatement:
        If sourcedata <> "" Then
            sourceda = sourcedata.Replace("'", "''")
            sourceda = sourceda.Replace("?"c, "_"c)
            sourceda = sourceda.Replace("*"c, "%"c)
            sourceda = "data1 LIKE '" & sourceda & "'"
        End If

        If sourceda <> "" Then
            wherestatement = wherestatement & " AND " & sourceda
        End If

        pc = New DateTime(year, month, day, hour, 0, 0)
        sc = pc.AddHours(1)
        utspc = pc.ToUniversalTime.ToFileTimeUtc
        utssc = sc.ToUniversalTime.ToFileTimeUtc

        'the result is a string "time1\tdata11...\ttimestamp1+time2\tdata2...\timestamp2+..."

        wherestatement = wherestatement & " AND timestamp>=" & cConvert.ToString(utspc) & " AND timestamp<" & cConvert.ToString(utssc)

        result = metadata.RunResult("SELECT devicesourceid,data1,timestamp FROM source WHERE " & wherestatement & " ORDER BY timestamp").ToString

        command(0) = "metadata"
        command(1) = "loaddetails"
        command(2) = cConvert.ToString(sessionid)
        command(3) = cConvert.ToString(deviceid)
        command(4) = result

        'send the result to the client:
        clientcommander.SendCommand(command, clientcontext, False, 0, False)

    End Sub

    'rebuilds a comma separated list of ids keeping only numeric values:
    Private Function toidlist(ByVal list As String) As String
        Dim ids As New List(Of String)
        Dim n As Long

        If list Is Nothing Then Return ""

        For Each part As String In list.Split(","c)
            If Long.TryParse(part.Trim, n) Then ids.Add(n.ToString)
        Next

        Return String.Join(",", ids)
    End Function

    Private Sub handledevicevirtualport(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim addr As String
        Dim devicerow() As atscommon.cServerDataSet.DEVICESRow
        Dim lp As Integer
        Dim port As Integer
        Dim res() As String

        port = 80

        virtualserver.Close()

        If deviceid = 0 Then
            Exit Sub
        End If

        devicerow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        If UBound(devicerow) = -1 Then
            Exit Sub
        End If

        addr = devicerow(0).address
        lp = addr.IndexOf(":"c)

        If addr.StartsWith("[atsm]", StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        If lp > -1 Then
            res = addr.Split(":"c)
            addr = res(0)
            port = cConvert.ToInteger(res(1))
        End If

        virtualserver.Forward(atssystem.virtualport, addr, port)
    End Sub

    Private Sub timerquarterhandler(ByVal day As Integer, ByVal quarter As Integer)
        Dim i As Integer

        ' update server recorderstatus:
        'set a lock on the server manager component of the service to prevent data modifications during the loop:
        If Not centrallock() Then
            Exit Sub
        End If

        For i = 0 To serverdataset.DEVICES.Count - 1
            updatedevice(serverdataset.DEVICES(i), getdevicetype(serverdataset.DEVICES(i), False), day, quarter, False)
        Next

        If Me.clusterserverid > 0 Then
            For i = 0 To Me.clusterdataset.DEVICES.Count - 1
                updatedevice(Me.clusterdataset.DEVICES(i), getdevicetype(Me.clusterdataset.DEVICES(i), True), day, quarter, True)
            Next
        End If

        sendrecorderstates(-1, 0)
        updatedynamicschedulebatch()

        If quarter = 0 Then
            runsystemnotifications(2002, "")
        End If

        centralunlock()

    End Sub

    Private Sub handlemediastoreremove(ByVal clientcontext As Short, ByVal id As Integer)
        Dim command(2) As String

        recorders(id - 1).RemoveMediaStore()

        serverdata.RunOnce("DELETE FROM MEDIASTORES WHERE id=" & cConvert.ToString(id))

        refreshserverdataset("MEDIASTORES", "id", "")

        command(0) = "mediastore"
        command(1) = "remove"
        command(2) = cConvert.ToString(id)
        'broadcast the contents of mediastorelist to all clients:
        clientcommander.SendCommandToAll(command)

        command(0) = "mediastore"
        command(1) = "removeresult"
        command(2) = "0"
        clientcommander.SendCommand(command, clientcontext, False, 0, False)

    End Sub

    Private Sub writemetadata(ByVal devicesourceid As DeviceSource, ByVal deviceid As Short, ByVal data1 As String, ByVal data2 As String, ByVal timestamp As Long)
        Dim y As Integer
        Dim mo As Integer
        Dim d As Integer
        Dim h As Integer
        Dim cnvtimestamp As DateTime

        cnvtimestamp = System.DateTime.FromFileTimeUtc(timestamp).ToLocalTime


        y = cnvtimestamp.Year
        mo = cnvtimestamp.Month
        d = cnvtimestamp.Day
        h = cnvtimestamp.Hour

        metadata.RunOnce(101, CInt(devicesourceid), deviceid, data1, data2, timestamp, y, mo, d, h)

    End Sub

    Private Sub managerecordstreams(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal actualday As Integer, ByVal quarter As Integer, ByVal writeevent As Boolean, ByVal cluster As Boolean)
        Dim deviceid As Short
        Dim rec As Integer
        Dim srcid As Integer
        Dim data1 As String
        Dim recid As Long
        Dim scheduledset As Boolean
        Dim framerate As Integer
        Dim ruleid As Integer
        Dim streamrow() As atscommon.cServerDataSet.STREAMSRow

        Dim recscheduled As Boolean
        Dim recindex As Double
        Dim recspecial As Boolean
        Dim recconfigured As Boolean
        Dim recrange As Integer

        Dim dayinscope As Integer

        Dim result As Integer

        'createinput the recorderstreamrow index:

        If Not cluster Then

            deviceid = CShort(devicerow.id)

            streamrow = serverdataset.STREAMS.Select("deviceid=" & cConvert.ToString(deviceid) & " AND streamid=1")
        Else

            deviceid = CShort(devicerow.id + 200)

            streamrow = clusterdataset.STREAMS.Select("deviceid=" & cConvert.ToString(deviceid - 200) & " AND streamid=1")

        End If

        'get the targetday relative to startingday for record stream spanning multiple days:
        dayinscope = gettargetday(actualday, IIf(cluster = False, serverdataset, clusterdataset))

        For rec = 0 To 4
            recconfigured = False
            recrange = 0
            recspecial = False

            If Not cluster Then
                scheduledset = isbitset(devicerow.mediastoreid, rec)
            Else
                scheduledset = rec + 1 = clusterrecorderid
            End If

            If scheduledset Then
                ruleid = devicerow.recordingruleid

                If ruleid = 0 Then
                    framerate = -1
                Else
                    framerate = getrecordframerate(rec, _
                                                    devicerow, _
                                                    streamrow(0), _
                                                    ruleid, _
                                                    dayinscope, _
                                                    quarter, _
                                                    recspecial, _
                                                    recconfigured, _
                                                    recrange, _
                                                    cluster)
                End If

            Else
                framerate = -1
            End If
            If writeevent And scheduledset Then
                srcid = basedevicedescriptors(deviceid - 1).recordeventsourceid
                recid = basedevicedescriptors(deviceid - 1).recordeventrecorderid
                data1 = basedevicedescriptors(deviceid - 1).recordeventdata
            Else
                srcid = 0
                recid = 0
                data1 = ""
            End If
            recscheduled = basedevicedescriptors(deviceid - 1).recordeventcounter > 0

            'framerate < 0: the amount of seconds after the event to init the stream statistics:
            'framerate = 0: stop recording
            'framerate > 0: start recording
            If framerate = -1 Then
                'no schedule. No stop or start is needed
                recindex = -1
            Else
                'convert the frame rate in frames/minute to frames/second:
                recindex = framerate / 60
            End If

            Call Me.basematrix.UpdateRecordStream(rec, deviceid, recindex, srcid, recid, data1, recscheduled, 0, recconfigured, recrange * INPUTCHECKINTERVAL, recspecial)

            'audio recording:
            If devicerow.audiomode > 0 Or devicerow.audiodeviceid > 0 Then
                Call Me.basematrix.UpdateRecordStream(rec, deviceid, CDbl(IIf(recspecial, 0, -1)), srcid, recid, data1, recscheduled, 1, False, 0, recspecial)
            End If


            'keep track of the device/recorder statuses:
            'valid values are: 0 for schedule:OFF - 1 for schedule:ON but recording:OFF - 2 for recording:ON
            If framerate = -1 Then
                ' no schedule:
                'do not touch the state
                If result < 0 Then result = 0
            ElseIf recconfigured Then
                If result < 1 Then result = 1
            Else
                If result < 2 Then result = 2
            End If
        Next
        'identify which recorder is ON:
        updatedevicerecordingstatus(deviceid, result, -1)

    End Sub

    Private Function isbitset(ByVal value As Integer, ByVal bit As Integer) As Boolean
        Return (value >> bit And &H1) = 1
    End Function

    Private Sub updatedevicerecordingstatus(ByVal deviceid As Short, ByVal status As Integer, ByVal lock As Integer)

        'add the recordstatus if not already present:
        If recorderstates.ContainsKey(deviceid) = False Then
            recorderstates.Add(deviceid, New cRecordingStatus())
        End If

        'set the states only if they differ from -1:
        If status >= 0 Then
            recorderstates(deviceid).regularstatus = status
        End If
        If lock >= 0 Then
            recorderstates(deviceid).speciallock = lock = 1
        End If

    End Sub

    Private Sub updatedevicelivestatus(ByVal deviceid As Short, ByVal status As Integer)

        If livestates.ContainsKey(deviceid) = False Then
            livestates.Add(deviceid, 0)
        End If

        livestates(deviceid) = status
    End Sub

    Private Sub managemotiondetection(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal devicetype As atscommon.cDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short

        Dim eventsourceid As Integer
        Dim motionauto As Integer

        Dim vatype As Integer

        'devicetype.motiondetection values:
        'none: no motiondetection
        'analoguIn: motion detection from serveranalog parser
        'serverside: motion detection from serverside VA
        'ioInput: motion detection from io parser
        'client side is handled by the associated client
        If devicetype.motiondetection = Motiondetection.None Then
            Exit Sub
        End If

        With devicerow
            deviceid = CShort(.id)
            Select Case devicetype.brandid
                Case 2
                    If devicetype.typename.StartsWith("IQ04") Or devicetype.typename.StartsWith("IQD4") Or devicetype.typename.StartsWith("IQD3") Then
                        motionauto = 0
                    Else
                        motionauto = 1
                    End If
                Case 4
                    vatype = 1
                Case 5
                    vatype = 2
            End Select
            'select the motionparser/ioparser/videoanalytic based on the motiondetection info:

            Select Case vatype
                Case 0, 1, 2
                    If vatype = 0 Then
                        If basemotionparsers(deviceid - 1) Is Nothing Then
                            Exit Sub
                        End If
                    ElseIf vatype = 1 Then
                        If baseioparsers(deviceid - 1) Is Nothing Then
                            Exit Sub
                        End If
                    End If
                    Dim deviceMotionWindowRows() As atscommon.cServerDataSet.MOTIONWINDOWSRow
                    deviceMotionWindowRows = serverdataset.MOTIONWINDOWS.Select("deviceid=" & cConvert.ToString(deviceid))

                    'if metadata is set in current context then attach always motionparser low level:
                    If basemotionparsers(deviceid - 1).MetaDataContext > -1 Then
                        'the connection is removed and registered by the parser:
                        If Not Me.basedevicedescriptors(deviceid - 1).motionattached Then
                            If vatype = 0 Then
                                basemotionparsers(deviceid - 1).AttachAll(CInt(devicetype.brandid), CInt(motionauto), deviceMotionWindowRows)
                            ElseIf vatype = 1 Then
                                baseioparsers(deviceid - 1).MainAddUsage()
                            End If
                            Me.basedevicedescriptors(deviceid - 1).motionattached = True
                        End If

                    Else
                        'if metadta is not set in the current context then attach to parser high level only if there is a 
                        'scheduled event at the i-th quarter with a significancy>0:

                        eventsourceid = GetDeviceEventSource(Me.serverid, deviceid, DeviceSource.Motion)

                        If getscheduledeventsignificancy(eventsourceid, day, quarter) > 0 Then
                            If Not Me.basedevicedescriptors(deviceid - 1).motionattached Then
                                If vatype = 0 Then
                                    basemotionparsers(deviceid - 1).AttachAll(CInt(devicetype.brandid), CInt(motionauto), deviceMotionWindowRows)
                                ElseIf vatype = 1 Then
                                    baseioparsers(deviceid - 1).MainAddUsage()
                                End If
                                Me.basedevicedescriptors(deviceid - 1).motionattached = True
                            End If
                        Else
                            If Me.basedevicedescriptors(deviceid - 1).motionattached Then
                                If vatype = 0 Then
                                    basemotionparsers(deviceid - 1).DetachAll()
                                ElseIf vatype = 1 Then
                                    baseioparsers(deviceid - 1).MainRemoveUsage()
                                End If
                                Me.basedevicedescriptors(deviceid - 1).motionattached = False
                            End If
                            'set the motion flag if any turned off:
                            'this deals with the scheduling transitions condition:
                            If Me.basedevicedescriptors(deviceid - 1).motionstatus = MotionStatus.MotionON Then

                                Me.basedevicedescriptors(deviceid - 1).motionstatus = MotionStatus.MotionOFF
                                For i As Integer = 0 To UBound(Me.basedevicedescriptors(deviceid - 1).motionawindows)
                                    Me.basedevicedescriptors(deviceid - 1).motionawindows(i) = 0
                                Next i
                                If eventsourcetimers.ContainsKey(eventsourceid) Then eventsourcetimers(eventsourceid).Enabled = True
                            End If
                        End If
                    End If
                Case Else
                    'do nothing
            End Select
        End With
    End Sub

    Private Sub manageinputs(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal devicetype As atscommon.cDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short
        Dim eventsourceid As Integer
        Dim input As DeviceSource
        Dim inputsource As Integer
        Dim inputsignificancy As Integer
        Dim intervalsignificancy As Integer
        Dim intervalDurationHours As Integer

        If devicetype.inputs = 0 Then
            Exit Sub
        End If

        If devicerow.port > 1 Then
            Exit Sub
        End If

        'define the device id; just after that, check if the parser has been assigned:
        deviceid = CShort(devicerow.id)
        'exit if the parser has not been assigned yet:
        If baseioparsers(deviceid - 1) Is Nothing Then
            Exit Sub
        End If

        'process as many inputs as there are inputs defined for the device type:
        For inputsource = 0 To devicetype.inputs - 1
            input = cDeviceSourceHelp.GetSourceForInput(inputsource + 1)

            'get the eventsourceid from the device id and the source:
            eventsourceid = GetDeviceEventSource(Me.serverid, deviceid, input)

            intervalsignificancy = Me.getscheduledeventsignificancy(eventsourceid, day, quarter, , intervalDurationHours, , , inputsignificancy)

            'if intervalsignificancy > 0 then I attach the input and exit, else I detach it and possibly close the event:
            If intervalsignificancy > 0 Or inputsignificancy > 0 Then
                If Not Me.basedevicedescriptors(deviceid - 1).inputattached(inputsource) Then
                    Me.basedevicedescriptors(deviceid - 1).inputstatus(inputsource) = InputStatus.InputOFF
                    baseioparsers(deviceid - 1).MainInputAdd(inputsource + 1, INPUTCHECKINTERVAL)
                    Me.basedevicedescriptors(deviceid - 1).inputattached(inputsource) = True
                End If
            Else

                If Me.basedevicedescriptors(deviceid - 1).inputattached(inputsource) Then
                    baseioparsers(deviceid - 1).MainInputRemove(inputsource + 1)
                    Me.basedevicedescriptors(deviceid - 1).inputattached(inputsource) = False
                End If
                'set the input sta flag if any turned off:
                'this deals with the scheduling transitions condition:
                If Me.basedevicedescriptors(deviceid - 1).inputstatus(inputsource) = InputStatus.InputON Then
                    Me.basedevicedescriptors(deviceid - 1).inputstatus(inputsource) = InputStatus.InputOFF
                    Call Me.updatedynamicschedule(eventsourceid, False)
                    If eventsourcetimers.ContainsKey(eventsourceid) Then eventsourcetimers(eventsourceid).Enabled = True
                End If
            End If
        Next
    End Sub

    Private Sub manageping(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short
        Dim eventsourceid As Integer

        Dim intervalsignificancy As Integer


        If devicerow.port > 1 Then
            Exit Sub
        End If

        deviceid = CShort(devicerow.id)
        'exit if the ping object has not been assigned yet:
        If baseippings(deviceid - 1) Is Nothing Then
            Exit Sub
        End If

        eventsourceid = GetDeviceEventSource(Me.serverid, deviceid, DeviceSource.Ping)

        intervalsignificancy = getscheduledeventsignificancy(eventsourceid, day, quarter)

        'if intervalsignificancy > 0 then I attach the ping and exit, else I detach it and possibly close the event:
        If intervalsignificancy > 0 Then
            If Not Me.basedevicedescriptors(deviceid - 1).pingattached Then
                Me.basedevicedescriptors(deviceid - 1).pingstatus = PingStatus.PingOFF
                baseippings(deviceid - 1).Start()
                Me.basedevicedescriptors(deviceid - 1).pingattached = True
            End If
        Else

            If Me.basedevicedescriptors(deviceid - 1).pingattached Then
                baseippings(deviceid - 1).Stop()
                Me.basedevicedescriptors(deviceid - 1).pingattached = False
            End If
            'set the input sta flag if any turned off:
            'this deals with the scheduling transitions condition:
            If Me.basedevicedescriptors(deviceid - 1).pingstatus = PingStatus.PingON Then
                Me.basedevicedescriptors(deviceid - 1).pingstatus = PingStatus.PingOFF
                If eventsourcetimers.ContainsKey(eventsourceid) Then eventsourcetimers(eventsourceid).Enabled = True
            End If
        End If
    End Sub

    'this switches on and off licence plate recognition attached to the current device and passed to baseioparser for recognition
    Private Sub managelprecognition(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short
        Dim eventsourceid As Integer
        Dim psignificancy As Integer
        Dim srcid As Integer

        deviceid = CShort(devicerow.id)
        'license plates can only be attached to active devices:
        If Me.lprengine Is Nothing Then
            Exit Sub
        End If

        If Me.lprengine.MetaDataContext > -1 And Me.metadatacode = "L" And Me.metadatadeviceid = deviceid Then
            If Not Me.basedevicedescriptors(deviceid - 1).licenseplatesattached Then
                lprengine.SetDevice(deviceid, CInt(devicerow.lprrepeat))
                basematrix.UpdateVideoDecodeStream(deviceid, 1, Math.Max(CInt(devicerow.lpr), 1))
                Me.basedevicedescriptors(deviceid - 1).licenseplatesattached = True
            End If

        Else

            For srcid = DeviceSource.Lineinputnumbersrecognition To DeviceSource.Xmllineinputnumbersrecognition
                eventsourceid = GetDeviceEventSource(Me.serverid, deviceid, srcid)

                psignificancy = getscheduledeventsignificancy(eventsourceid, day, quarter)
                If psignificancy > 0 Then Exit For
            Next
            If psignificancy > 0 Then
                If devicerow.lpr > 0 Then
                    lprengine.SetDevice(deviceid, CInt(devicerow.lprrepeat))
                    basematrix.UpdateVideoDecodeStream(deviceid, 1, devicerow.lpr)
                    Me.basedevicedescriptors(deviceid - 1).licenseplatesattached = True
                End If
            Else
                If Me.basedevicedescriptors(deviceid - 1).licenseplatesattached Then
                    lprengine.SetDevice(deviceid, 0)
                    basematrix.UpdateVideoDecodeStream(deviceid, 1, -1)
                    Me.basedevicedescriptors(deviceid - 1).licenseplatesattached = False
                End If
            End If
        End If

    End Sub

    Private Sub manageserveranalytics(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal devicetype As atscommon.cDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short
        Dim eventsourceid As Integer
        Dim psignificancy As Integer
        Dim mcrow() As atscommon.cServerDataSet.MOTIONCONFIGURATIONRow
        Dim srcid As Integer

        deviceid = CShort(devicerow.id)
        'skip process if device has fakevideo:
        If devicetype.fakevideo = 1 Then
            Exit Sub
        End If

        For srcid = DeviceSource.Direction To DeviceSource.Virtualline - 1
            eventsourceid = GetDeviceEventSource(Me.serverid, deviceid, srcid)
            psignificancy = getscheduledeventsignificancy(eventsourceid, day, quarter)
            If psignificancy > 0 Then Exit For
        Next
        mcrow = serverdataset.MOTIONCONFIGURATION.Select("id=" & cConvert.ToString(deviceid))

        'if at least one of the servervideo functions (direction, motion, tampering) is significant then attach serverside 
        'input analysis on the device:
        If psignificancy > 0 Then
            Call Me.attachserveranalytics(deviceid)
            Call Me.basematrix.UpdateVideoDecodeStream(deviceid, 2, CDbl(mcrow(0).fpm) / 60)

        Else
            Call Me.basematrix.UpdateVideoDecodeStream(deviceid, 2, -1)
            Me.basemotiondetectors(deviceid - 1) = Nothing
            If Me.basedevicedescriptors(deviceid - 1).motionstatus2 = MotionStatus.MotionON Then
                Me.basedevicedescriptors(deviceid - 1).motionstatus2 = MotionStatus.MotionOFF
                If eventsourcetimers.ContainsKey(eventsourceid) Then eventsourcetimers(eventsourceid).Enabled = True
            End If
        End If

    End Sub


    Private Sub managedeviceanalytics(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal devicetype As atscommon.cDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short
        Dim eventsourceid As Integer
        Dim psignificancy As Integer

        Dim srcid As Integer

        Dim cvrc As atscommon.AnalyticFlags

        deviceid = CShort(devicerow.id)

        If baseioparsers(deviceid - 1) Is Nothing Then Exit Sub

        'devicetype analytics unficator:
        For srcid = DeviceSource.Lineinputnumbers To DeviceSource.Regionofinterest
            'determine which exten function has been asked:
            cvrc = convertanalyticsource(srcid)

            'if this analytics is not available for the device then skip it:
            If (devicetype.analytics And cvrc) = 0 Then Continue For
            'derive the eventsourcid:
            eventsourceid = GetDeviceEventSource(Me.serverid, deviceid, srcid)
            'determine if this source has to be attached, so either it schedules or if there is an event rule attached to this source:
            psignificancy = getscheduledeventsignificancy(eventsourceid, day, quarter)

            'if this single item is significant then attach extended analytics on the device:
            If psignificancy > 0 Then
                If (Me.basedevicedescriptors(deviceid - 1).analyticattached And cvrc) = 0 Then
                    Me.baseioparsers(deviceid - 1).MainAddUsage()
                    Me.basedevicedescriptors(deviceid - 1).analyticattached = Me.basedevicedescriptors(deviceid - 1).analyticattached Or cvrc
                End If

            Else
                'do not attach analytics:
                If (Me.basedevicedescriptors(deviceid - 1).analyticattached And cvrc) > 0 Then
                    Me.baseioparsers(deviceid - 1).MainRemoveUsage()
                    Me.basedevicedescriptors(deviceid - 1).analyticattached = Me.basedevicedescriptors(deviceid - 1).analyticattached And (Not cvrc)
                End If

                If (Me.basedevicedescriptors(deviceid - 1).analyticstates And cvrc) > 0 Then
                    'invert the status
                    Me.basedevicedescriptors(deviceid - 1).analyticstates = Me.basedevicedescriptors(deviceid - 1).analyticstates And (Not cvrc)
                    If eventsourcetimers.ContainsKey(eventsourceid) Then eventsourcetimers(eventsourceid).Enabled = True
                End If
            End If
        Next

    End Sub


    'a function to register the object attachserveranalytics This is the motion, direction a tampering detection on the server:
    Private Sub attachserveranalytics(ByVal deviceid As Short)
        Dim sens As Integer
        Dim hist As Integer
        Dim mask As String
        Dim objectsize As Integer

        'creat the motiondetectionbase if null
        If Me.basemotiondetectors(deviceid - 1) Is Nothing Then
            Me.basemotiondetectors(deviceid - 1) = New atsva.cMotionDetector
        End If

        'setup of the motion detector
        Dim mcrow() As atscommon.cServerDataSet.MOTIONCONFIGURATIONRow
        mcrow = serverdataset.MOTIONCONFIGURATION.Select("id=" & cConvert.ToString(deviceid))


        sens = mcrow(0).sensitivity
        hist = mcrow(0).history
        objectsize = mcrow(0).objectsize
        mask = mcrow(0).mask

        Call Me.basemotiondetectors(deviceid - 1).SetupMotion(sens, objectsize, hist)

        Call Me.basemotiondetectors(deviceid - 1).SetupMask(Me.convertmotionmask(mask))


    End Sub


    Private Sub updatedynamicschedule(ByVal eventsourceid As Integer, ByVal active As Boolean)

        If dynamicsourcelist.ContainsKey(eventsourceid) Then
            dynamicsourcelist(eventsourceid) = active
        Else
            dynamicsourcelist.Add(eventsourceid, active)
        End If

        updatedynamicschedulecore(eventsourceid, active)

    End Sub

    Private Sub updatedynamicschedulebatch()
        Dim s As KeyValuePair(Of Integer, Boolean)

        For Each s In dynamicsourcelist
            updatedynamicschedulecore(s.Key, s.Value)
        Next
    End Sub

    Private Sub updatedynamicschedulecore(ByVal eventsourceid As Integer, ByVal active As Boolean)

        Dim dcommand(3) As String
        'send the recordrulecommand to all the clients:
        dcommand(0) = "dynamicschedule"
        dcommand(1) = "update"
        dcommand(2) = cConvert.ToString(eventsourceid)
        dcommand(3) = IIf(active, "1", "0")

        administratorcommander.SendCommand(dcommand, 0, True, 0, False)

    End Sub

    'when this sub is called and listenerstatus is running, then only the administrator or the configuration_manager should be listening:
    Private Sub handledynamicscheduleupdate(ByVal eventsourceid As Integer, ByVal active As Integer)
        Dim update As Boolean
        Dim day As Integer
        Dim quarter As Integer
        Dim ionum As Integer
        Dim deviceid As Short

        Dim devicerow() As atscommon.cServerDataSet.DEVICESRow
        Dim devicetype As atscommon.cDeviceType

        Dim eventrow() As atscommon.cServerDataSet.EVENTSOURCESRow

        Dim deviceupdatelist As New List(Of Short)


        'exit if no changes apply to the whole system: this happens when schedule is not yet activated or when
        'the changes are already considered:

        If active = 1 Then
            If Not dynamicschedulelist.Contains(eventsourceid) Then
                dynamicschedulelist.Add(eventsourceid)
                update = True
            End If
        Else
            update = dynamicschedulelist.Remove(eventsourceid)
        End If

        If Not update Then Exit Sub

        'a general update of the scenario is required taking advantage of the scheduling slot
        day = timer.GetDayIndex
        quarter = timer.GetQuarterIndex

        'selects the event which is related to the changed eventsourceid:
        eventrow = serverdataset.EVENTSOURCES.Select("dynamicschedule=" & cConvert.ToString(eventsourceid))
        If UBound(eventrow) > -1 Then
            For ionum = 0 To UBound(eventrow)
                'continue if the related device has been already updated:
                deviceid = CShort(eventrow(ionum).deviceid)
                If deviceupdatelist.Contains(deviceid) Then Continue For

                devicerow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
                'update the device:
                devicetype = getdevicetype(devicerow(0), False)


                'use defined procedures to attach or detach properly the chain of motion or ioparsers:
                Call Me.managemotiondetection(devicerow(0), devicetype, day, quarter)
                Call Me.manageinputs(devicerow(0), devicetype, day, quarter)
                Call Me.manageping(devicerow(0), day, quarter)
                Call Me.managelprecognition(devicerow(0), day, quarter)
                Call Me.manageserveranalytics(devicerow(0), devicetype, day, quarter)
                Call Me.managedeviceanalytics(devicerow(0), devicetype, day, quarter)

                deviceupdatelist.Add(deviceid)
            Next
        End If

    End Sub

    Private Sub detachmulticast(ByVal deviceid As Short)
        Dim dd As Short
        Dim uid As Long
        Dim usercontext As Dictionary(Of Long, Integer)
        Dim toremoveuserslist As New List(Of Long)


        'by now iterate on all the possible connectedclients
        For dd = 0 To clientcommander.GetMaxContext()
            usercontext = clientcommander.GetUserDictionary2(dd)
            If usercontext Is Nothing Then Continue For
            toremoveuserslist.Clear()

            For Each p In usercontext

                uid = p.Key
                Dim d2 As Short = CShort(Int(p.Value / 3) + 1)
                If deviceid = d2 Then
                    toremoveuserslist.Add(uid)
                End If
            Next

            'for each client user context signed for the device to be removed
            For i As Integer = 0 To toremoveuserslist.Count - 1
                usercontext.Remove(toremoveuserslist(i))
            Next
        Next


    End Sub

    Private Function certificatecallback(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private Sub handleadminemailadd(ByVal clientcontext As Short, ByVal server As String, ByVal addressfrom As String, ByVal addressto As String, ByVal username As String, ByVal password As String)
        Dim newid As Integer

        Dim command(7) As String


        newid = getnewvalue("ADMINEMAIL", "id", "")


        serverdata.RunOnce("INSERT INTO ADMINEMAIL(id,server,addressfrom,addressto,username,password) VALUES(" & cConvert.ToString(newid) & ",'" & server.Replace("'", "''") & "','" & addressfrom.Replace("'", "''") & "','" & addressto.Replace("'", "''") & "','" & username.Replace("'", "''") & "','" & password.Replace("'", "''") & "')")

        refreshserverdataset("ADMINEMAIL", "id", "")

        'results for completion:
        command(0) = "adminemail"
        command(1) = "add"
        command(2) = cConvert.ToString(newid)
        command(3) = server
        command(4) = addressfrom
        command(5) = addressto
        command(6) = username
        command(7) = password

        'send notifications to all the clients:
        clientcommander.SendCommandToAll(command)

        'reply to the request:
        ReDim command(2)
        command(0) = "adminemail"
        command(1) = "addresult"
        command(2) = "ok"

        'send the result
        clientcommander.SendCommand(command, clientcontext, False, 0, False)

    End Sub

End Class
