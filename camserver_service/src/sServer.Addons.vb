Imports atscomm
Imports atscommon
Imports atscomm.atspackets.va
Imports atscomm.Hashing
Imports atsasqlnet
Imports atstiming
Imports privaza
Imports zalvatra
Imports atsupdate
Imports drasario
Imports System.ServiceProcess
Imports System.Threading
Imports System.ComponentModel
Imports System.Net.Sockets

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    'PRECONDITION: COMPUTER MUST BE SYNCHRONIZED SO BOTH CHANGING TIMEZONES AND SUMMER TIME MUST WORK


    'path of "bin" directory
    'path of "temp" directory
    'path of "update" directory
    'data object to modify operational database
    'data object to modify meta database
    'data table to keep a working copy of the server db table on memory
    'data table to keep a working copy of the administrator db table on memory
    'the derived key that the administrator uses to access the server
    'for direct HTTP command queries
    'object to manage synchronization accross components, related methods and threads
    'handle to synchronize access to server windows event log
    'object to time base several server components and orchestrate events accordingly
    'watchdog that retries the update download
    'object to manage sending tcp streams to clients and serving realtime media content
    'object to manage chaining devices in generic groups,
    'relayed media channels from servers to clients
    'object to manage "upload" audio connections to devices
    'that support audio upload through custom formats
    'object to hold connected device classes
    'object to handle device PTZ functions
    'regular player tours
    'tours triggered by events
    'object to register the "atssystem" structure inside the server
    'object to reference the class that handles update events
    'object to hold abstract license plate engine

#Region "Local Functions"

    'this method locks all devices, as tours are handling arbitrary calls to the devices
    Private Sub touractionhandler(ByVal deviceid As Short, ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)
        If centrallock() = False Then Exit Sub

        If basedevicedescriptors(deviceid - 1) Is Nothing Or baseptzdrivers(deviceid - 1) Is Nothing Then
        Else
            baseptzdrivers(deviceid - 1).GotoPreset(presetid, presettype, speed)
        End If

        centralunlock()
    End Sub

    Private Function commonptzhandlerex(ByVal deviceid As Short, ByVal userinternalid As Integer, ByVal priority As Integer, ByVal wantlog As Boolean, ByRef mustlog As Boolean, ByVal isnoop As Boolean) As Boolean
        Dim tid As Integer = deviceid - 1
        'this function assumes that the centralmutex is on
        Dim now As Long

        'regular case, a ptzcommand is issued
        'there is a new user with conditions:
        '  1. the current user is different from the new one
        '  2. if isnoop is true return false
        '  3. if priority of the new user > priority of the current user return true
        '  4. if priority of the new user <= priority of the current user and the current user has issued a ptz command since less than 30 seconds return false
        '  5. if priority of the new user <= priority of the current user and the current user has not issued a ptz command since more than 30 seconds return true
        'the same user continues sending ptz commands
        '  6. store new timestamp

        'this function must be called from a seriazlied context only
        'it is not really thread safe and must not be used
        'in commandhandler functions unless they are already serialized

        'now contains the current timestamp expressed in 100-nanosecond interval
        now = timer.GetRelativeTimeStamp()

        'a non-zero userid has been specified
        If userinternalid > 0 Then
            Dim commit As Boolean = False

            'a new user is being replaced or the first lock is being established
            If userinternalid <> basedevicedescriptors(tid).ptzuserinternalid Then
                'in this case the command is from a noop script to test an existing user
                'do not block or replace and exit immediately
                If isnoop Then
                    Return False
                End If

                'a higher priority is being imposed by a higher priority user
                If priority > basedevicedescriptors(tid).ptzuserpriority Then
                    If wantlog Then
                        mustlog = True
                    End If
                    commit = True
                    'a new sub-priority has been established for the same priority
                Else
                    'block while the current user is still active
                    If now - basedevicedescriptors(tid).ptzlastcommandtime <= PTZTIMEWINDOW100NS Then
                        Return False
                    End If
                    If wantlog Then
                        mustlog = True
                    End If
                    commit = True
                End If
            Else
                'this code if for the same user resending more commands
                If wantlog Then
                    'caculate if a log must be issued
                    If now - basedevicedescriptors(tid).ptzlastlogtime <= 12 * 100000000L Then
                        'if commands are from rPTZ, prevent logging to slowdown logs caused by clients orbiting on a camera
                        mustlog = False
                    Else
                        mustlog = True
                    End If
                End If
                'do not lock again already locked devices
                If basedevicedescriptors(tid).ptzlocked = False Then
                    commit = True
                End If
            End If

            'the user owned device could be locked and automatically remains locked
            basedevicedescriptors(tid).ptzlastcommandtime = now
            basedevicedescriptors(tid).ptzuserinternalid = userinternalid
            basedevicedescriptors(tid).ptzuserpriority = priority

            'if the new user should be locking the device then call ptzlockdevice which will trigger a media reconfigure
            If commit Then
                ptzlockdevice(deviceid, userinternalid)
            End If

            'in any case, no matter the user, the lock is prolonged for another 30 seconds
            basedevicedescriptors(tid).ptzunlocker.Change(30000, Timeout.Infinite)
        End If

        If mustlog Then
            basedevicedescriptors(tid).ptzlastlogtime = now
        End If

        'a device cannot be under the puppett string of more than one tour at the time
        If baseregulartours(deviceid - 1) IsNot Nothing Then
            baseregulartours(deviceid - 1).Pause(False)
        End If
        If baseeventtours(deviceid - 1) IsNot Nothing Then
            baseeventtours(deviceid - 1).Pause(False)
        End If

        Return True
    End Function

    'this function removes a specific object (a group object) to be monitored as an event source instance from the working server dataset
    Private Sub handleobjectelementremove(ByVal groupid As Integer, ByVal elementid As Integer)
        Dim eventsource As Integer
        Dim rows As cAdministratorDataSet.EVENTOUTPUTRow()
        Dim i As Integer

        eventsource = cCommon.GetExternalEventSource(groupid, elementid)

        'FIRST REMOVE ANY TARGET DEVICE (NOTE EVENTDEVICES IS DRIVEN ONLY BY DEVICE EVENTSOURCE)
        handleeventdeviceremove(eventsource)

        'NOW SELECT EVENTOUTPUT RECORDS
        rows = administratordataset.EVENTOUTPUT.Select("objectid=" & cConvert.ToString(groupid) & " AND elementid=" & cConvert.ToString(elementid))
        For i = 0 To UBound(rows)
            'REMOVE THIS ACTION ROW FROM THE ADMINISTRATOR DATASET
            administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(rows(i))
        Next i

    End Sub

    'this function removes a specific object defined by its internalid from the working server dataset
    Private Sub handleobjectremove(ByVal id As Integer)
        Dim eventsource As Integer
        Dim maxeventsource As Integer
        Dim rows1 As cAdministratorDataSet.EVENTDEVICESRow()
        Dim rows2 As cAdministratorDataSet.EVENTMAILRow()
        Dim rows3 As cAdministratorDataSet.EVENTOUTPUTRow()
        Dim rows4 As cAdministratorDataSet.EVENTPTZRow()
        Dim rows5 As cAdministratorDataSet.EVENTURLRow()
        Dim i As Integer

        eventsource = cCommon.GetExternalEventSource(id, 0)
        maxeventsource = cCommon.GetExternalEventSource(id, 99)

        'NOW SELECT EVENTDEVICES RECORDS
        'SELECT ALL MATCHING SOURCES DEVICESOURCE IN AN EVENT WITH GIVEN GROUPID
        'SELECT ALL MATCHING SOURCES FOR DEVICESOURCE IN AN EVENT WITH ELEMENTID=[0..99]
        rows1 = administratordataset.EVENTDEVICES.Select("eventsourceid>=" & cConvert.ToString(eventsource) & " AND eventsourceid<=" & cConvert.ToString(maxeventsource))
        For i = 0 To UBound(rows1)
            'REMOVE THIS ACTION ROW FROM THE ADMINISTRATOR DATASET
            administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(rows1(i))
        Next i


        'NOW SELECT EVENTPTZ RECORDS
        'SELECT ALL MATCHING SOURCES DEVICESOURCE IN AN EVENT WITH GIVEN GROUPID
        'SELECT ALL MATCHING SOURCES FOR DEVICESOURCE IN AN EVENT WITH ELEMENTID=[0..99]
        rows4 = administratordataset.EVENTPTZ.Select("eventsourceid>=" & cConvert.ToString(eventsource) & " AND eventsourceid<=" & cConvert.ToString(maxeventsource))
        For i = 0 To UBound(rows4)
            'REMOVE THIS ACTION ROW FROM THE ADMINISTRATOR DATASET
            administratordataset.EVENTPTZ.RemoveEVENTPTZRow(rows4(i))
        Next i


        'NOW SELECT EVENTOUTPUT RECORDS
        'SELECT ALL MATCHING SOURCES DEVICESOURCE IN AN EVENT WITH GIVEN GROUPID
        'SELECT ALL MATCHING SOURCES FOR DEVICESOURCE IN AN EVENT WITH ELEMENTID=[0..99]
        rows3 = administratordataset.EVENTOUTPUT.Select("eventsourceid>=" & cConvert.ToString(eventsource) & " AND eventsourceid<=" & cConvert.ToString(maxeventsource))
        For i = 0 To UBound(rows3)
            'REMOVE THIS ACTION ROW FROM THE ADMINISTRATOR DATASET
            administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(rows3(i))
        Next i


        'NOW SELECT EVENTMAIL RECORDS
        'SELECT ALL MATCHING SOURCES DEVICESOURCE IN AN EVENT WITH GIVEN GROUPID
        'SELECT ALL MATCHING SOURCES FOR DEVICESOURCE IN AN EVENT WITH ELEMENTID=[0..99]
        rows2 = administratordataset.EVENTMAIL.Select("eventsourceid>=" & cConvert.ToString(eventsource) & " AND eventsourceid<=" & cConvert.ToString(maxeventsource))
        For i = 0 To UBound(rows2)
            'REMOVE THIS ACTION ROW FROM THE ADMINISTRATOR DATASET
            administratordataset.EVENTMAIL.RemoveEVENTMAILRow(rows2(i))
        Next i


        'NOW SELECT EVENTURL RECORDS
        'SELECT ALL MATCHING SOURCES DEVICESOURCE IN AN EVENT WITH GIVEN GROUPID
        'SELECT ALL MATCHING SOURCES FOR DEVICESOURCE IN AN EVENT WITH ELEMENTID=[0..99]
        rows5 = administratordataset.EVENTURL.Select("eventsourceid>=" & cConvert.ToString(eventsource) & " AND eventsourceid<=" & cConvert.ToString(maxeventsource))
        For i = 0 To UBound(rows5)
            'REMOVE THIS ACTION ROW FROM THE ADMINISTRATOR DATASET
            administratordataset.EVENTURL.RemoveEVENTURLRow(rows5(i))
        Next i


        'NOW SELECT EVENTOUTPUT RECORDS
        rows3 = administratordataset.EVENTOUTPUT.Select("objectid=" & cConvert.ToString(id))
        For i = 0 To UBound(rows3)
            'REMOVE THIS ACTION ROW FROM THE ADMINISTRATOR DATASET
            administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(rows3(i))
        Next i

    End Sub
#End Region

#Region "Event Handlers"

    Private Sub connectionhandler(ByVal socket As Socket, ByVal group As Integer)
        Dim tag As Integer

        If sharedmutex.TryEnter() = False Then
            'we would rather block connections coming in than delaying the response excessively ...
            closestreamsocket(socket)
            Exit Sub
        End If

        Select Case group
            Case eConnectionGroup.Client, eConnectionGroup.CustomClient
                tag = clientcommander.AddConnectionEx(socket)
            Case eConnectionGroup.Matrix
                tag = basematrix.AddConnectionEx(socket)
            Case eConnectionGroup.MediaSender
                tag = recordersenderprovider.AddConnectionEx(socket, True)
            Case eConnectionGroup.CustomSender
                tag = recordersenderprovider.AddConnectionEx(socket, False)
            Case eConnectionGroup.MediaUpload
                tag = uploadmatrix.AddConnectionEx(socket)
            Case eConnectionGroup.Proxy
                'else pass the connection to the mediahandler
                tag = clientmediaaddconnectionex(socket)
            Case Else
                tag = -1
        End Select

        If tag < 0 Then
            closestreamsocket(socket)
        End If

        sharedmutex.Leave()
    End Sub

    Private Sub closestreamsocket(ByVal socket As Socket)
        'this function manages the acceptance of a streamsocket and forces compliance of components

        If socket Is Nothing Then
            'meaning connection not accepted
            Exit Sub
        End If

        'close things forcefully and remove things
        Try
            socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try
        socket.Close()
    End Sub

    Private Sub handledeviceupdategeolocation(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal maplevel As Integer, ByVal coorx As Double, ByVal coory As Double)
        Dim cmd(6) As String

        'NOW UPDATE THE LOCAL COPY OF THIS REFERENCE
        serverdata.RunOnce("UPDATE DEVICES SET geolevel=" & cConvert.ToString(maplevel) & ",geocoorx=" & cConvert.ToString(coorx) & ",geocoory=" & cConvert.ToString(coory) & " WHERE id=" & cConvert.ToString(deviceid))
        refreshserverdataset("DEVICES", "id", "")

        'SEND UNSOLICITED MESSAGE TO THE OTHER CLIENTS
        cmd(0) = "device"
        cmd(1) = "update"
        cmd(2) = "geolocation"
        cmd(3) = cConvert.ToString(deviceid)
        cmd(4) = cConvert.ToString(maplevel)
        cmd(5) = cConvert.ToString(coorx)
        cmd(6) = cConvert.ToString(coory)
        clientcommander.SendCommandToAll(cmd)

        'SEND SPECIFIC ACKNOWLEDGMENT CONFIRMATION MESSAGE TO SENDER ONLY
        ReDim cmd(4)
        cmd(0) = "device"
        cmd(1) = "update"
        cmd(2) = "geolocationresult"
        cmd(3) = cConvert.ToString(deviceid)
        cmd(4) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)

    End Sub

    Private Sub handlemediaupload(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal connectionid As Long)
        Dim drows As cServerDataSet.DEVICESRow()
        Dim devicetype As cDeviceType
        Dim ret As Integer

        drows = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        If UBound(drows) = -1 Then
            'the requested device is not in a valid format
            Exit Sub
        End If

        'only devices capable of upload audio are selected
        If drows(0).audiomode <> 2 Then
            Exit Sub
        End If

        devicetype = getdevicetype(drows(0), False)

        Select Case devicetype.brandid
            Case 1, 4
                'CASE V2D devives will use the generic uploadmatrix to implement stream multiplication
                ret = uploadmatrix.OpenChannelEx(connectionid, deviceid, drows(0).address, drows(0).username, drows(0).password, devicetype.brandid)
                'CASE V2D devices will use the specific device copy stream mechanisms to multiply encoder output
            Case 2, 3
                'in these cases nothing has to be executed
        End Select
    End Sub

    Private Sub updateserver(ByVal httpport As Integer)
        Dim files() As String
        Dim i As Integer
        Dim msifile As String
        Dim accessurl As String

        files = New String() {}

        'erase all files inside the "temp" path
        If IO.Directory.Exists(updatepath) = False Then
            Try
                IO.Directory.CreateDirectory(updatepath)
            Catch ex As Exception

            End Try
        End If
        Try
            files = IO.Directory.GetFiles(updatepath)
        Catch ex As Exception

        End Try
        For i = 0 To UBound(files)
            Try
                IO.File.Delete(files(i))
            Catch ex As Exception

            End Try
        Next i

        accessurl = HTTP & keyadmin
        If httpport <> 80 Then
            accessurl &= ":" & cConvert.ToString(httpport)
        End If

        'IF THIS IS A 32 BIT INSTALLATION ...
        If IntPtr.Size = 4 Then
            accessurl &= "/install/camserver_service_setup.msi"
            msifile = updatepath & "camserver_service_setup.msi"
        Else 'IF THIS IS A 64 BIT INSTALLATION ...
            accessurl &= "/install/camserver_service_setup_64.msi"
            msifile = updatepath & "camserver_service_setup_64.msi"
        End If

        'GET IT FROM IIS
        updater = New cUpdate
        AddHandler updater.Downloaded, AddressOf downloadedhandler
        updater.DownloadUpdate(accessurl, msifile)
    End Sub

    Private Sub downloadedhandler(ByVal result As Integer)
        ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf downloadedhandlerinpool), result)
    End Sub

    Private Sub downloadedhandlerinpool(ByVal state As Object)
        Dim result As Integer
        Dim thread As cParametrizedThread
        Dim updatestate As cUpdateState
        Dim e As Exception

        result = CType(state, Integer)

        If centrallock() = False Then Exit Sub

        If result < 0 Then
            'meaning connection is not working at the lowest level, a watchdog will
            'each 30 seconds try to "download" to see if it is back online again
            administratorwatchdog.Change(30000, Timeout.Infinite)
        Else
            'NOW COPY THE UPDATER INSIDE THE CAMSERVER_SERVICE\UPDATE PATH
            updatestate = New cUpdateState
            'create the "update" execution path
            If IO.Directory.Exists(updatebinpath) = False Then
                Try
                    IO.Directory.CreateDirectory(updatebinpath)
                Catch ex As Exception

                End Try
            End If
            'update the "update" files in a safe path copying from the "bin" path
            Try
                IO.File.Copy(rootpath & "iupdate.exe", updatebinpath & "update.exe", True)
                IO.File.Copy(rootpath & "atscomm.dll", updatebinpath & "atscomm.dll", True)
                IO.File.Copy(rootpath & "atscommon.dll", updatebinpath & "atscommon.dll", True)
                IO.File.Copy(rootpath & "atssupport.dll", updatebinpath & "atssupport.dll", True)
                IO.File.Copy(rootpath & "atsupdate.dll", updatebinpath & "atsupdate.dll", True)
                IO.File.Copy(rootpath & "atsvbpower.dll", updatebinpath & "atsvbpower.dll", True)
            Catch e
                writeloginfo("update files could not be copied: " & e.Message, EventLogEntryType.Error)
            End Try

            'compose an update struct for the thread based on the asynchronous download complete event
            'make the server update from the update directory of camserver_service so that update of update is possible
            updatestate.executable = updatebinpath & "update.exe"
            If IntPtr.Size = 4 Then
                updatestate.cmdline = mStrings.AJoin(0, "nortevio2202", "SERVER", updatepath & "camserver_service_setup.msi", rootpath.TrimEnd(IO.Path.DirectorySeparatorChar))
            Else
                updatestate.cmdline = mStrings.AJoin(0, "nortevio2202", "SERVER", updatepath & "camserver_service_setup_64.msi", rootpath.TrimEnd(IO.Path.DirectorySeparatorChar))
            End If

            'JUMP IN A SINGLE THREADED APARTMENT AND START UPDATE
            If e Is Nothing Then
                thread = New cParametrizedThread(AddressOf updatethreadjob, updatestate)
                thread.ApartmentState = ApartmentState.STA
                thread.Start()
            End If
        End If

        'remove myself from the update class, execute and execute only once
        RemoveHandler updater.Downloaded, AddressOf downloadedhandler
        updater = Nothing

        centralunlock()
    End Sub

    Private Sub updatethreadjob(ByVal state As Object)
        'this method suppries ONLY the execution path
        Dim updatestate As cUpdateState
        Dim e As Exception

        updatestate = CType(state, cUpdateState)

        Try
            Process.Start(updatestate.executable, updatestate.cmdline)
        Catch e
        End Try
    End Sub

    Private Sub writeloginfo(ByVal message As String, ByVal type As EventLogEntryType)

        eventloghandle.WaitOne()
        Try
            EventLog1.WriteEntry(message, type)
        Catch ex As Exception

        End Try
        eventloghandle.Set()
    End Sub

#Region "ADDON MANAGEMENT"

    Private Sub handleaddonlprconfigurationread(ByVal clientcontext As Short)
        Dim exists As Boolean
        Dim conf As sLPRConfig
        Dim sysdata As String
        Dim cmd(11) As String

        'CHECK ADDON LICENSING FIRST
        sysdata = ""

        If lprengine Is Nothing Then
            exists = False
        Else
            conf = lprengine.ReadConfigurationData()
            sysdata = lprengine.ReadSystemData()
            exists = sysdata <> ""
        End If

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "configuration"
        cmd(3) = "read"
        cmd(4) = IIf(exists, cConvert.ToString(conf.license), "0")
        cmd(5) = IIf(exists, cConvert.ToString(atssystem.lprthreshold), "0")
        cmd(6) = IIf(exists, cConvert.ToString(conf.badchars), "0")
        cmd(7) = IIf(exists, cConvert.ToString(conf.selections), "0")
        cmd(8) = IIf(exists, cConvert.ToString(conf.squareplates), "0")
        cmd(9) = IIf(exists, cConvert.ToString(conf.blackbackground), "0")
        cmd(10) = IIf(exists, sysdata, "")
        cmd(11) = IIf(exists, cConvert.ToString(atssystem.lprgrammarfilter), "0")
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprconfigurationsave(ByVal clientcontext As Short, ByVal threshold As Integer, ByVal badchars As Integer, ByVal selections As Integer, ByVal squareplates As Integer, ByVal blackbackground As Integer, ByVal systemdata As String, ByVal grammarfilter As Integer)
        Dim cmd(4) As String
        Dim conf As sLPRConfig

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "configuration"
        cmd(3) = "save"
        cmd(4) = "error"

        If lprengine Is Nothing Then
            'CHECK ADDON LICENSING FIRST
            clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
            Exit Sub
        End If

        serverdata.EnsureAtomicStart()
        serverdata.RunOnce("UPDATE SYSTEM SET value='" & cConvert.ToString(threshold) & "' WHERE variable='LPRTHRESHOLD'")
        serverdata.RunOnce("UPDATE SYSTEM SET value='" & cConvert.ToString(badchars) & "' WHERE variable='LPRUNKNOWNCHARS'")
        serverdata.RunOnce("UPDATE SYSTEM SET value='" & cConvert.ToString(grammarfilter) & "' WHERE variable='LPRGRAMMARFILTER'")
        serverdata.EnsureAtomicStop()

        atssystem.lprthreshold = threshold
        atssystem.lprunknownchars = badchars
        atssystem.lprgrammarfilter = grammarfilter
        lprengine.SetParams(threshold, badchars, grammarfilter)

        conf.badchars = badchars
        conf.selections = selections
        conf.squareplates = squareplates
        conf.blackbackground = blackbackground

        If lprengine.SaveConfigurationData(conf) = False Then
            clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
            Exit Sub
        End If

        If lprengine.SaveSystemData(systemdata) = False Then
            clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
            Exit Sub
        End If

        'SEND A DIFFERENT ACKNOWLEDGMENT FROM A CLIENTCONTEXT THREAD, CAUSE
        'RESTARTING THE ENGINE IS A LENGHTLY PROCESS AND MUST BE DONE ASYNCHRONOUSLY
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf asyncaddonlprreattach, clientcontext)
    End Sub

    Private Sub asyncaddonlprreattach(ByVal state As Object)
        Dim clientcontext As Short
        Dim cmd(4) As String

        If sharedmutex.TryEnter() = False Then
            Exit Sub
        End If

        clientcontext = CType(state, Short)

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "configuration"
        cmd(3) = "save"
        cmd(4) = "ok"
        lprengine.Reattach()
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)

        sharedmutex.Leave()
    End Sub

    Private Sub handleaddonlprdeviceadd(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim cmd(4) As String

        'SET THE FLAG FOR DEVICE APPLICATION LPR AND ADD THE APPLICATION
        'UPDATE CORRECTLY ACCORDING TO EXISTING LPR COLLECTION ON DEVICES
        serverdata.RunOnce("UPDATE DEVICES SET lpr=2,lprrepeat=1 WHERE id=" & cConvert.ToString(deviceid))
        refreshserverdataset("DEVICES", "id", "")

        'ADD THIS DEVICE IN THE ENGINE COLLECTION
        If lprengine IsNot Nothing Then
            lprengine.SetDevice(deviceid, 1)
        End If

        'SEND UNSOLICITED MESSAGE TO THE OTHER CLIENTS
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "device"
        cmd(3) = "add"
        cmd(4) = cConvert.ToString(deviceid)
        clientcommander.SendCommandToAll(cmd)

        'SEND SPECIFIC ACKNOWLEDGMENT CONFIRMATION MESSAGE TO SENDER ONLY
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "device"
        cmd(3) = "addresult"
        cmd(4) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprdeviceremove(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim cmd(4) As String
        Dim drows As cServerDataSet.DEVICESRow()

        'SET THE FLAG FOR DEVICE APPLICATION LPR AND REMOVE THE APPLICATION
        serverdata.RunOnce("UPDATE DEVICES SET lpr=0,lprrepeat=0 WHERE id=" & cConvert.ToString(deviceid))
        refreshserverdataset("DEVICES", "id", "")
        removelprecognitioneventsources(deviceid)

        'REMOVE THIS DEVICE IN THE ENGINE COLLECTION
        If lprengine IsNot Nothing Then
            lprengine.SetDevice(deviceid, 0)
        End If

        'REMOVE LPR OUTPUTS AND STOP DEVICE LPR FUNCTIONALITY
        drows = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        managelprecognition(drows(0), timer.GetDayIndex(), timer.GetQuarterIndex())

        'SEND UNSOLICITED MESSAGE TO THE OTHER CLIENTS
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "device"
        cmd(3) = "remove"
        cmd(4) = cConvert.ToString(deviceid)
        clientcommander.SendCommandToAll(cmd)

        'SEND SPECIFIC ACKNOWLEDGMENT CONFIRMATION MESSAGE TO SENDER ONLY
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "device"
        cmd(3) = "removeresult"
        cmd(4) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprdeviceoptions(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal framerate As Integer, ByVal repeat As Integer)
        Dim cmd(6) As String
        Dim rframerate As Integer
        Dim drows As cServerDataSet.DEVICESRow()

        'SET THE FLAG FOR DEVICE APPLICATION LPR AND UPDATE THE APPLICATION
        'UPDATE CORRECTLY ACCORDING TO EXISTING LPR COLLECTION ON DEVICES

        rframerate = framerate
        If framerate = 0 Then rframerate = DEVICETIMEOUT
        serverdata.RunOnce("UPDATE DEVICES SET lpr=" & cConvert.ToString(rframerate) & ",lprrepeat=" & cConvert.ToString(repeat) & " WHERE id=" & cConvert.ToString(deviceid))
        refreshserverdataset("DEVICES", "id", "")

        'ADD THIS DEVICE IN THE ENGINE COLLECTION
        If lprengine IsNot Nothing Then
            lprengine.SetDevice(deviceid, repeat)
        End If

        'APPLY OPTIONS
        drows = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        managelprecognition(drows(0), timer.GetDayIndex(), timer.GetQuarterIndex())

        'SEND UNSOLICITED MESSAGE TO THE OTHER CLIENTS
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "device"
        cmd(3) = "options"
        cmd(4) = cConvert.ToString(deviceid)
        cmd(5) = cConvert.ToString(framerate)
        cmd(6) = cConvert.ToString(repeat)
        clientcommander.SendCommandToAll(cmd)

        'SEND SPECIFIC ACKNOWLEDGMENT CONFIRMATION MESSAGE TO SENDER ONLY
        ReDim cmd(4)
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "device"
        cmd(3) = "optionsresult"
        cmd(4) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub removelprecognitioneventsources(ByVal deviceid As Short)
        serverdata.RunOnce("DELETE FROM EVENTSOURCES WHERE deviceid=" & cConvert.ToString(deviceid) & " AND devicesourceid IN (7,8,9,10,11)")
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
    End Sub

    Private Sub handleaddonlprplatetest(ByVal clientcontext As Short, ByVal plate As String)
        Dim code As Integer
        Dim cmd(5) As String

        code = readlicenseplatecode(plate)

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "plate"
        cmd(3) = "test"
        cmd(4) = plate
        cmd(5) = cConvert.ToString(code)
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Function readlicenseplatecode(ByVal plate As String) As Integer
        Dim rset As cASQLResultSet

        rset = metadata.RunResult("SELECT id,code FROM plate WHERE plate='" & plate.Replace("'", "''") & "'")
        If rset.Read() Then
            Return cConvert.ToInteger(rset.Item(1))
        End If
    End Function

    Private Sub handleaddonlprplateadd(ByVal clientcontext As Short, ByVal code As Integer, ByVal plate As String)
        Dim cmd(4) As String

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "plate"
        cmd(3) = "addresult"
        'check for fields violation first ...
        If readlicenseplatecode(plate) > 0 Then
            cmd(4) = "error"
            clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
            Exit Sub
        End If
        metadata.RunOnce("INSERT INTO plate(id,plate,code) VALUES(NULL,'" & plate.Replace("'", "''") & "'," & cConvert.ToString(code) & ")")
        cmd(4) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprplateimport(ByVal clientcontext As Short, ByVal sessionid As Long, ByVal code As Integer, ByVal plate As String)
        Dim cmd(5) As String

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "plate"
        cmd(3) = "importresult"
        cmd(4) = cConvert.ToString(sessionid)
        'check for fields violation first ...
        If readlicenseplatecode(plate) > 0 Then
            cmd(5) = "error"
            clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
            Exit Sub
        End If
        metadata.RunOnce("INSERT INTO plate(id,plate,code) VALUES(NULL,'" & plate.Replace("'", "''") & "'," & cConvert.ToString(code) & ")")
        cmd(5) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprplateremove(ByVal clientcontext As Short, ByVal code As Integer, ByVal plate As String)
        Dim cmd(4) As String

        metadata.RunOnce("DELETE FROM plate WHERE plate='" & plate.Replace("'", "''") & "' AND code=" & cConvert.ToString(code))

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "plate"
        cmd(3) = "removeresult"
        cmd(4) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprplateremoveall(ByVal clientcontext As Short, ByVal code As Integer)
        Dim cmd(4) As String

        metadata.RunOnce("DELETE FROM plate WHERE code=" & cConvert.ToString(code))

        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "plate"
        cmd(3) = "removeallresult"
        cmd(4) = "ok"
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprlist(ByVal clientcontext As Short, ByVal sessionid As Long, ByVal code As Integer, ByVal offset As Integer, ByVal count As Integer)
        Dim buffer As String
        Dim cmd(4) As String

        buffer = metadata.RunResult("SELECT plate FROM plate WHERE code=" & cConvert.ToString(code) & " ORDER BY plate", offset, count, Nothing).ToString()
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "list"
        cmd(3) = cConvert.ToString(sessionid)
        cmd(4) = buffer
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub

    Private Sub handleaddonlprexport(ByVal clientcontext As Short, ByVal sessionid As Long, ByVal code As Integer, ByVal offset As Integer, ByVal count As Integer)
        Dim buffer As String
        Dim cmd(4) As String

        buffer = metadata.RunResult("SELECT plate FROM plate WHERE code=" & cConvert.ToString(code) & " ORDER BY plate", offset, count, Nothing).ToString()
        cmd(0) = "addon"
        cmd(1) = "lpr"
        cmd(2) = "export"
        cmd(3) = cConvert.ToString(sessionid)
        cmd(4) = buffer
        clientcommander.SendCommand(cmd, clientcontext, False, 0, False)
    End Sub
#End Region

#End Region
End Class
