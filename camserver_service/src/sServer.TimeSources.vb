Option Strict On
Option Explicit On 

Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32
Imports SelroRex
Imports ATSNet
Imports ATSNet.NetCom
Imports ATSAsqlNet
Imports ATSComm
Imports ATSCommon
Imports ZalvaTra.ZalvaTraCore
Imports ATSTiming
Imports PrivaZa
Imports ATSVA
Imports ATSVA.ATSVACore
Imports System.Math
Imports System.Web.Services
Imports PriraRen

Imports DalveNia

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ' Constants --------------------------------------------------------------

    ' Member variables ---------------------------------------------------------

    ' Database access
    ' Axis edge recording

    ' Our id

    ' Timekeeper and recorders

    ' Timed events
    ' Metadata queueing

    ' Dataset clusterdataset

    ' Dictionary holding database stats for a mediastore query.

    ' Client communication

    ' Timesource functions -----------------------------------------------------

    Private Sub handletimesourceadd(ByVal clientcontext As Short, ByVal name As String, ByVal basedate As Date, ByVal period As Integer, ByVal significancy As Integer, ByVal duration As Integer, ByVal extendedhandling As Integer)
        ' Called by handleclientcommand, when it receives a ("timesource","create") command
        ' Handles the reprogramming of the server's timesources
        ' Input strings: name - the new timesource's name
        '                basedate - the new timesource's starting date
        '                period - the new timesource's period in seconds (average seconds in month for monthly period)
        '                significancy - the new timesource's significancy
        '                duration - the deault duration of events using this timesource 
        ' Input flags: extendedhandling - how to handle an ongoing extended times (trigger a new event / slave new event / ignore new event)
        ' Output strings: -
        ' Output flags: -

        Dim scratch(8) As String
        Dim timeid As Integer

        ' Add the timesource to the DB
        timeid = getnewvalue("TIMESOURCE", "id", "")
        ' The id is taken before the insert. Single quotes in the name are doubled for the SQL
        ' text.
        serverdata.RunOnce("INSERT INTO TIMESOURCE(id,name,basedate,period,significancy,duration,extendedhandling) VALUES(" & cConvert.ToString(timeid) & ",'" & name.Replace("'", "''") & "'," & cConvert.ToString(ASQLSaveDate(basedate)) & "," & cConvert.ToString(period) & "," & cConvert.ToString(significancy) & "," & cConvert.ToString(duration) & "," & cConvert.ToString(extendedhandling) & ")")
        ' Refreshing keeps serverdataset in line with the database row just written.
        refreshserverdataset("TIMESOURCE", "id", "")

        ' Refresh the serverds and notify other clients
        scratch(0) = "timesource"
        ' Clients read these fields by position: type, action, id, then the values in the order of
        ' the method's parameters.
        scratch(1) = "add"
        scratch(2) = cConvert.ToString(timeid)
        scratch(3) = name
        scratch(4) = cConvert.ToString(basedate)
        scratch(5) = cConvert.ToString(period)
        scratch(6) = cConvert.ToString(significancy)
        scratch(7) = cConvert.ToString(duration)
        scratch(8) = cConvert.ToString(extendedhandling)
        clientcommander.SendCommandToAll(scratch)

        ' All clients are told about the change first, then only the requesting client gets the
        ' result.
        scratch = {"timesource", "addresult", cConvert.ToString(timeid), "ok"}
        clientcommander.SendCommand(scratch, clientcontext, False, 0, False)

        ' The alarm is installed after the dataset refresh above. When it fires, timeralarmhandler
        ' looks the id up in serverdataset.TIMESOURCE and exits early if the row is not there yet.
        timer.InstallAlarm(timeid, basedate, period)

    End Sub

    Private Sub handletimesourceupdate(ByVal clientcontext As Short, ByVal timeid As Integer, ByVal name As String, ByVal basedate As Date, ByVal period As Integer, ByVal significancy As Integer, ByVal duration As Integer, ByVal extendedhandling As Integer)
        ' Called by handleclientcommand, when it receives a ("timesource","update") command
        ' Handles the reprogramming of the server's timesources
        ' Input strings: name - the new timesource's name
        '                basedate - the new timesource's starting date
        '                period - the new timesource's period in seconds (average seconds in month for monthly period)
        '                significancy - the new timesource's significancy
        '                duration - the deault duration of events using this timesource 
        ' Input flags: extendedhandling - how to handle an ongoing extended times (trigger a new event / slave new event / ignore new event)
        ' Output strings: - 
        ' Output flags: - 

        Dim scratch(8) As String

        ' Update the timesource to the DB
        serverdata.RunOnce("UPDATE TIMESOURCE SET name='" & name.Replace("'", "''") & "',basedate=" & cConvert.ToString(ASQLSaveDate(basedate)) & ",period=" & cConvert.ToString(period) & ",significancy=" & cConvert.ToString(significancy) & ",duration=" & cConvert.ToString(duration) & ",extendedhandling=" & cConvert.ToString(extendedhandling) & " WHERE id=" & cConvert.ToString(timeid))
        refreshserverdataset("TIMESOURCE", "id", "")

        scratch(0) = "timesource"
        scratch(1) = "update"
        scratch(2) = cConvert.ToString(timeid)
        scratch(3) = name
        scratch(4) = cConvert.ToString(basedate)
        scratch(5) = cConvert.ToString(period)
        scratch(6) = cConvert.ToString(significancy)
        scratch(7) = cConvert.ToString(duration)
        scratch(8) = cConvert.ToString(extendedhandling)
        clientcommander.SendCommandToAll(scratch)

        scratch = {"timesource", "updateresult", cConvert.ToString(timeid), "ok"}
        clientcommander.SendCommand(scratch, clientcontext, False, 0, False)

        ' Reprogram the server timers
        timer.InstallAlarm(timeid, basedate, period)

    End Sub

    Private Sub handleservertimesourceremove(ByVal clientcontext As Short, ByVal timeid As Integer)
        ' Called by handleclientcommand, after a ("timesource","remove") command is resolved to only the server's timesources
        ' Removes the given server timer from the database and reloads the timesources

        Dim scratch(2) As String

        ' Remove the timer from the DB
        serverdata.RunOnce("DELETE FROM TIMESOURCE WHERE id=" & cConvert.ToString(timeid))
        refreshserverdataset("TIMESOURCE", "id", "")

        scratch(0) = "timesource"
        scratch(1) = "remove"
        scratch(2) = cConvert.ToString(timeid)
        clientcommander.SendCommandToAll(scratch)

        ' The row and dataset entry are removed before the alarm. If the alarm fires in between,
        ' timeralarmhandler finds no row and exits.
        scratch = {"timesource", "removeresult", cConvert.ToString(timeid), "ok"}
        clientcommander.SendCommand(scratch, clientcontext, False, 0, False)

        ' Remove the alarm from the timer
        timer.RemoveAlarm(timeid)
    End Sub

    ''' <summary>
    ''' The serverid parameter hides the member of the same name. Event rows are found for the
    ''' server that was passed in. Rows are removed only from administratordataset.
    ''' </summary>
    Private Sub handleadmintimesourceremove(ByVal serverid As Short, ByVal timeid As Integer)
        ' Called by handleclientcommand, after a ("timesource","remove") command is resolved to only the administrationserver's timesources
        ' Removes all linked events of the timesource

        Dim eventsourceid As Integer
        Dim devicerows() As cAdministratorDataSet.EVENTDEVICESRow
        Dim tmprows() As cAdministratorDataSet.EVENTPTZRow
        Dim outputrows() As cAdministratorDataSet.EVENTOUTPUTRow
        Dim mailrows() As cAdministratorDataSet.EVENTMAILRow
        Dim urlrows() As cAdministratorDataSet.EVENTURLRow
        Dim counter As Integer

        ' Remove any associated events
        eventsourceid = cCommon.GetTimeEventSource(serverid, timeid)

        ' Select returns a separate array, so removing rows from the table while looping over it
        ' does not disturb the loop.
        devicerows = CType(administratordataset.EVENTDEVICES.Select("eventsourceid=" & cConvert.ToString(eventsourceid)), cAdministratorDataSet.EVENTDEVICESRow())
        For counter = 0 To UBound(devicerows)
            administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(devicerows(counter))
        Next

        tmprows = CType(administratordataset.EVENTPTZ.Select("eventsourceid=" & cConvert.ToString(eventsourceid)), cAdministratorDataSet.EVENTPTZRow())
        For counter = 0 To UBound(tmprows)
            administratordataset.EVENTPTZ.RemoveEVENTPTZRow(tmprows(counter))
        Next

        outputrows = CType(administratordataset.EVENTOUTPUT.Select("eventsourceid=" & cConvert.ToString(eventsourceid)), cAdministratorDataSet.EVENTOUTPUTRow())
        For counter = 0 To UBound(outputrows)
            administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(outputrows(counter))
        Next

        mailrows = CType(administratordataset.EVENTMAIL.Select("eventsourceid=" & cConvert.ToString(eventsourceid)), cAdministratorDataSet.EVENTMAILRow())
        For counter = 0 To UBound(mailrows)
            administratordataset.EVENTMAIL.RemoveEVENTMAILRow(mailrows(counter))
        Next

        urlrows = CType(administratordataset.EVENTURL.Select("eventsourceid=" & cConvert.ToString(eventsourceid)), cAdministratorDataSet.EVENTURLRow())
        For counter = 0 To UBound(urlrows)
            administratordataset.EVENTURL.RemoveEVENTURLRow(urlrows(counter))
        Next

    End Sub

    ' Timekeeper functions -----------------------------------------------------

    Private Sub timeralarmhandler(ByVal id As Integer)
        ' Callback function for cTimer object.
        ' Called on event alarm / backup alarm
        ' Called in a thread-safe manner.
        ' Starts event / backup task.

        Dim eventsource As Integer
        Dim sourcerows() As cServerDataSet.TIMESOURCERow
        Dim backuprows() As cServerDataSet.BACKUPTASKRow
        Dim difftime As Integer
        Dim starttime As Date
        Dim timestamp As Long
        Dim recorderid As Integer
        Dim task As cBackupTask
        Dim cameraid_s As Short
        Dim cameraids_s() As String
        Dim ptr2 As Integer

        ' Every way out of this method must call centralunlock, and each early Exit Sub below does
        ' so.
        If Not centrallock() Then Exit Sub

        ' Check if this is an event alarm or a backup alarm.
        If id <= BACKUPALARMOFFSET Then

            ' Event alarm

            ' Look up the time source.
            sourcerows = CType(serverdataset.TIMESOURCE.Select("id=" & cConvert.ToString(id)), cServerDataSet.TIMESOURCERow())
            ' Select returns an empty array when no row matches, and UBound of an empty array is
            ' -1.
            If UBound(sourcerows) = -1 Then ' This timer was not found
                centralunlock()
                Exit Sub
            End If

            ' Check if the event is still ongoing, and therefore should not be retriggered.
            eventsource = cCommon.GetTimeEventSource(serverid, sourcerows(0).id)
            ' A running timer for this event source means the previous event has not ended, so the
            ' alarm is dropped rather than starting a second event.
            If eventsourcetimers.ContainsKey(eventsource) Then
                centralunlock()
                Exit Sub
            End If

            ' Run an event on one camera - default duration is "duration" + 15
            ' 15 is an "in case we are late"-value, it gives us an extra 15 sec before event termination
            eventstartcore(eventsource, sourcerows(0).significancy, "", sourcerows(0).duration, sourcerows(0).duration + 15, "", False, sourcerows(0).extendedhandling)

        Else

            ' Backup alarm

            ' Look up the backuptask.
            id = id - BACKUPALARMOFFSET
            ' id is now the BACKUPTASK id.
            backuprows = CType(serverdataset.BACKUPTASK.Select("id=" & cConvert.ToString(id)), cServerDataSet.BACKUPTASKRow())
            If UBound(backuprows) = -1 Then ' This timer was not found
                centralunlock()
                Exit Sub
            End If

            ' Determine the correct starting time.
            difftime = CType(Now.Subtract(backuprows(0).taskstart).TotalHours, Integer)
            starttime = backuprows(0).downloadstart.AddHours(difftime)
            ' starttime is taken as local time and turned into UTC file time, the same unit as the
            ' recorder timestamps passed to getrecordercontext.
            timestamp = starttime.ToUniversalTime.ToFileTimeUtc

            ' Split the device ids string and loop through it, starting a backuptask for each id.
            cameraids_s = backuprows(0).deviceids.Split(","c)

            ' Delete the camera clips that are older than our daylimit value.
            If backuprows(0).daylimit > 0 Then
                ' Old files are deleted on the thread pool without waiting. This deletion may run
                ' at the same time as the backups started below.
                ThreadPool.QueueUserWorkItem(AddressOf backupdeleteoldfiles, New cAsyncBackupParams(backuprows(0).targetpath, backuprows(0).daylimit))
            End If
            ' Do the backup.
            For ptr2 = 0 To UBound(cameraids_s)

                cameraid_s = cConvert.ToShort(cameraids_s(ptr2))

                ' storage 0 means the backup is taken from a server recorder. Any other value uses
                ' the camera's edge storage, indexed by camera id - 1.
                If backuprows(0).storage = 0 Then
                    ' Find a recorder that should send video for this camera.
                    recorderid = getrecordercontext(cameraid_s, timestamp, False)
                    ' getrecordercontext returns -1 when no recorder here holds this camera at
                    ' that time.
                    If recorderid = -1 Then Continue For ' The server doesn't handle this camera; try next one.

                    ' Start a backup task with the right data.
                    task = New cBackupTask(serverid, backuprows(0).id, backuprows(0).targetpath, backuprows(0).taskpassword, cameraid_s, 0, starttime, backuprows(0).downloadduration, backuprows(0).framerate, backuprows(0).daylimit)
                    task.taskcallback = New BackupTaskCallback(AddressOf serverbackuptaskcallback)
                    recorders(recorderid).Backup(task)
                Else
                    ' Edge storage
                    If baseedgestorage(cameraid_s - 1) Is Nothing Then Continue For
                    ' Start a backup task with the right data.
                    task = New cBackupTask(serverid, backuprows(0).id, backuprows(0).targetpath, backuprows(0).taskpassword, cameraid_s, 1, starttime, backuprows(0).downloadduration, backuprows(0).framerate, backuprows(0).daylimit)
                    task.taskcallback = New BackupTaskCallback(AddressOf edgebackuptaskcallback)
                    baseedgestorage(cameraid_s - 1).Backup(task)
                End If
            Next

        End If

        centralunlock()

    End Sub

    ' Device type flag handling ------------------------------------------------

    Private Function getaudiodevicerow(ByVal devicerow As cServerDataSet.DEVICESRow, ByVal dataset As cServerDataSet) As cServerDataSet.DEVICESRow
        ' Grabs the audio device row from the given devicerow's audiodeviceid
        ' Returns Nothing if the audio device row was not found.

        If devicerow.audiodeviceid > 0 Then
            ' An audiodeviceid of 0 or less means the device has no audio device.
            Dim audiodevicerows() As cServerDataSet.DEVICESRow
            audiodevicerows = CType(dataset.DEVICES.Select("id=" & cConvert.ToString(devicerow.audiodeviceid)), cServerDataSet.DEVICESRow())
            If UBound(audiodevicerows) = -1 Then
                Return Nothing
            Else
                getaudiodevicerow = audiodevicerows(0)
            End If
        Else
            getaudiodevicerow = Nothing
        End If

    End Function

    Private Function getdynamicaddressrow(ByVal deviceid As Short, ByVal dataset As cServerDataSet) As cServerDataSet.DYNAMICADDRESSRow
        ' Grabs the dynamicaddress row for the given id in the given dataset.
        ' Returns Nothing if the dynamicaddress row was not found.

        Dim dynamicaddressrows() As cServerDataSet.DYNAMICADDRESSRow
        dynamicaddressrows = CType(dataset.DYNAMICADDRESS.Select("id=" & cConvert.ToString(deviceid)), cServerDataSet.DYNAMICADDRESSRow())

        If UBound(dynamicaddressrows) = -1 Then
            Return Nothing
        Else
            Return dynamicaddressrows(0)
        End If
    End Function

    ' Serverside device discovery (onvif) --------------------------------------

    Private Function getbackupdescriptor(ByVal descriptor As cDeviceDescriptor) As cBackupDescriptor
        ' This fucntion is used to "create backup of certain descriptor values.
        ' These values are then used in the management of device states.
        getbackupdescriptor = New cBackupDescriptor
        ' setbackupdescriptor restores exactly these four fields. A field added here must also be
        ' added there.
        getbackupdescriptor.recordeventcounter = descriptor.recordeventcounter
        getbackupdescriptor.manualrecording = descriptor.manualrecording
        getbackupdescriptor.recordoffcounter = descriptor.recordoffcounter
        getbackupdescriptor.distributionoffcounter = descriptor.distributionoffcounter

    End Function

    Private Sub setbackupdescriptor(ByVal descriptor As cDeviceDescriptor, ByVal backup As cBackupDescriptor)
        ' This fucntion is used to "restore" backup values to a certain descriptor.

        descriptor.recordeventcounter = backup.recordeventcounter
        descriptor.manualrecording = backup.manualrecording
        descriptor.recordoffcounter = backup.recordoffcounter
        descriptor.distributionoffcounter = backup.distributionoffcounter

    End Sub

    ' Configuration with motion discovery

    Private Shared Function getdefaultmotionmask() As String
        ' Returns a disabled mask

        getdefaultmotionmask = StrDup(300, "F"c)

    End Function

    ''' <summary>
    ''' Two hex characters make each byte, for example "F0" → 240. The mask must hold at least 300
    ''' characters, or Substring throws. The default mask of 300 "F" becomes 150 bytes of 255.
    ''' </summary>
    Private Function convertmotionmask(ByVal mask As String) As Byte()
        ' Converts the 300 hex value backupstring mask from the db to the 150 byte value motionmask used in the server.

        Dim counter As Integer
        Dim scratch(149) As Byte

        For counter = 0 To 149
            scratch(counter) = Convert.ToByte(mask.Substring(counter * 2, 2), 16)
        Next

        convertmotionmask = scratch

    End Function

    Private Sub handledevicemotionconfigurationupdate(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sensitivity As Integer, ByVal history As Integer, ByVal objectsize As Integer, ByVal fpm As Integer, ByVal mask As String)
        ' A command received from a visible Client, request from the Camera View subwindow to set a new motion configuration. 
        ' It handles validation and sends an error in case the settings were invalid.

        Dim rows() As cServerDataSet.DEVICESRow
        Dim devicetype As cDeviceType
        Dim scratch(8) As String

        ' Update the DB.
        serverdata.RunOnce("UPDATE MOTIONCONFIGURATION SET sensitivity=" & cConvert.ToString(sensitivity) & _
                            ",history=" & cConvert.ToString(history) & _
                            ",objectsize=" & cConvert.ToString(objectsize) & _
                            ",fpm=" & cConvert.ToString(fpm) & _
                            ",mask='" & mask.Replace("'", "''") & _
                            "' WHERE id=" & cConvert.ToString(deviceid))

        ' Update the serverdataset and clients.
        refreshserverdataset("MOTIONCONFIGURATION", "id", "")

        rows = CType(serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid)), cServerDataSet.DEVICESRow())

        ' Refresh analytics setup in case motion detection module was enabled/disabled.
        devicetype = getdevicetype(rows(0), False)
        ' The analytics setup is run again from the device's current type, so enabling or
        ' disabling motion detection takes effect.
        manageserveranalytics(rows(0), devicetype, timer.GetDayIndex, timer.GetQuarterIndex)

        scratch(0) = "device"
        scratch(1) = "motionconfiguration"
        scratch(2) = "update"
        scratch(3) = cConvert.ToString(deviceid)
        scratch(4) = cConvert.ToString(sensitivity)
        scratch(5) = cConvert.ToString(history)
        scratch(6) = cConvert.ToString(objectsize)
        scratch(7) = cConvert.ToString(fpm)
        scratch(8) = mask
        clientcommander.SendCommandToAll(scratch)

        scratch = {"device", "motionconfiguration", "updateresult", cConvert.ToString(deviceid), "ok"}
        clientcommander.SendCommand(scratch, clientcontext, False, 0, False)

    End Sub

    Private Sub metadatathreadwork()
        ' This workthread function is supposed to handle the metadatahandling, number of threads varies based on the number of reading threads.
        ' Work thread will alwaus check for a new entry to be returned from camera, if it is there, the work thread will check if the entry is a
        ' new state, if it is, the handler is chaged before returning to waiting of new data state. If the data is not a new state, it will be handled
        ' by the current handler of the reading thread.
        ' The handled data will be returned to where it came from by using the supplied Queue.

        Dim data As cMetadataState
        Dim wait(1) As ManualResetEvent

        ' The close handle is at index 0. WaitAny returns the lowest signalled index, so a close
        ' request wins over pending data.
        wait(0) = metadataclosehandle
        wait(1) = metadatastatehandle

        While True
            Select Case WaitHandle.WaitAny(wait)
                Case 0
                    ' Abortion requested
                    Exit Sub
                Case Else
                    ' metadataqueuehandle is used as a lock around the queue. Every WaitOne must
                    ' be followed by Set, or all worker threads block here.
                    metadataqueuehandle.WaitOne()
                    If metadataqueue.Count = 0 Then
                        ' Another worker already took the item that woke this one.
                        metadataqueuehandle.Set()
                        Continue While
                    End If
                    data = metadataqueue.Dequeue
                    ' The empty check and the Reset happen while the queue event is held, so they
                    ' stay together. Once the queue is empty, workers wait in WaitAny until
                    ' metadatastatehandle is set again.
                    If metadataqueue.Count = 0 Then
                        metadatastatehandle.Reset()
                    End If
                    metadataqueuehandle.Set()

                    ' Handling runs after the queue event is released, so other workers can
                    ' dequeue while this item is processed.
                    metadatahandlersync(data.context, data.deviceid, data.metadata)
            End Select
        End While

    End Sub

    Private Sub handlemediastorestats(ByVal clientcontext As Short, ByVal id As Integer, ByVal daytext As String, ByVal sessionid As Long)
        ' Return back some stats to the client side. (the amount of e.g. recorded events for today) when requested,
        ' clearly could be more in the future but for now it should suffice.

        Dim allocatedsize As Long
        Dim wherestring As String
        Dim scratch() As String
        Dim start As Date
        Dim [end] As Date
        Dim day As Integer
        Dim month As Integer
        Dim year As Integer
        Dim atomstart As Integer
        Dim atomend As Integer
        Dim streamstart As Long
        Dim streamend As Long
        Dim sqlstring As String
        Dim resultset As cASQLResultSet
        Dim resultstring As String
        Dim pair As KeyValuePair(Of Short, Long)

        ' Grab a few stats
        allocatedsize = recorders(id - 1).GetAllocatedSize()

        ' Create the where string
        If daytext = "ALL" Then
            wherestring = ""
        Else
            ' daytext is read as DDMMYYYY: two day digits, two month digits, then the year. An
            ' invalid day or month makes New Date throw.
            day = cConvert.ToInteger(daytext.Substring(0, 2))
            month = cConvert.ToInteger(daytext.Substring(2, 2))
            year = cConvert.ToInteger(daytext.Substring(4))
            start = New Date(year, month, day)
            ' The end is the last second of the same day, so start and end together cover one
            ' whole local day.
            [end] = start.AddDays(1).AddSeconds(-1)
            ' Day limits are local midnights turned into UTC, so the atom range follows the
            ' server's time zone.
            streamstart = start.ToUniversalTime.ToFileTimeUtc
            streamend = [end].ToUniversalTime.ToFileTimeUtc

            'Because of the dataorder in the database, the atomic id is easiest to use.
            'The days will always start on the quarter between 00:00-00:14
            'atomid contains the number of quarters 15 whole min from media began time up until the day it represents, and as that is about the same for all
            'cameras we can set the query for atomid like we want.
            atomstart = CType(Int(streamstart / 1200000000), Integer)
            atomend = CType(Int(streamend / 1200000000), Integer)

            ' The string ends with " AND " so it can be placed in front of the mediasize
            ' condition. For "ALL" it is empty and every atom with media is counted.
            wherestring = "atomid>=" & cConvert.ToString(atomstart) & " AND atomid<=" & cConvert.ToString(atomend) & " AND "

        End If
        sqlstring = "SELECT deviceid,mediasize FROM atom WHERE " & wherestring & "mediasize>0"

        ' Initiate database query
        mediastorestatdictionary = New Dictionary(Of Short, Long)(10)
        resultset = recorddata(id - 1).RunResult(sqlstring, 0, 0, AddressOf mediastorestatdatacallback)

        ' Search the dictionary and add missing keys to the resultset
        For Each pair In mediastorestatdictionary
            ' One record per device is added, holding the summed size from the dictionary.
            resultset.AddRecord(New String() {cConvert.ToString(pair.Key), cConvert.ToString(pair.Value)})
        Next

        ' Send back the data to the client.
        resultstring = resultset.ToString
        ' Seven fields: type, action, recorder id, the day text as received, session id, allocated
        ' size, and the result set text.
        scratch = New String(6) {"mediastore", "stats", cConvert.ToString(id), daytext, cConvert.ToString(sessionid), cConvert.ToString(allocatedsize), resultstring}
        clientcommander.SendCommand(scratch, clientcontext, False, 0, False)


    End Sub


    Private Sub mediastorestatdatacallback(ByVal row As String())
        ' This is the datacallback for all queries regarding the mediastore. Here data is saved in a dictionary containing the
        ' id first and all that matched the day as the value.

        ' Variables
        Dim id As Short
        Dim value As Long  'Value is allways first totalsize then totalcount

        ' Unpack data from datafunctions.
        id = cConvert.ToShort(row(0))
        value = cConvert.ToLong(row(1))

        ' Sums mediasize over all matching atoms of one device. Example: atoms of 100 and 250 for
        ' device 3 give one entry, 3 → 350.
        If mediastorestatdictionary.ContainsKey(id) Then ' We have encountered this id on the current day, add the values
            mediastorestatdictionary(id) += value
        Else ' This is the first atom we found for this id
            mediastorestatdictionary.Add(id, value)
        End If


    End Sub

    ''' <summary>
    ''' The type row must exist. An empty Select in getstaticdevicetype or getdynamicdevicetype
    ''' makes rows(0) throw. Nothing is returned only for a Nothing devicerow.
    ''' </summary>
    Private Function getdevicetype(ByVal devicerow As cServerDataSet.DEVICESRow, ByVal cluster As Boolean) As cDeviceType
        ' Retrieves the device type either from a static type, or a dynamic type with the devicerow's id

        If devicerow Is Nothing Then Return Nothing

        ' devicetypeid of 0 or less marks a dynamic type, stored under the device's own id.
        If devicerow.devicetypeid > 0 Then
            ' Static
            getdevicetype = getstaticdevicetype(devicerow.devicetypeid)
        Else
            ' Dynamic
            getdevicetype = getdynamicdevicetype(CType(devicerow.id, Short), cluster)
        End If

    End Function

    Private Function getstaticdevicetype(ByVal devicetypeid As Integer) As cDeviceType
        ' Returns the static device type for the given devicetypeid

        Dim rows() As cAdministratorDataSet.DEVICETYPESRow

        getstaticdevicetype = New cDeviceType

        rows = CType(administratordataset.DEVICETYPES.Select("id=" & cConvert.ToString(devicetypeid)), cAdministratorDataSet.DEVICETYPESRow())

        With getstaticdevicetype
            .typename = rows(0).typename
            .autptz = rows(0).autptz
            .ports = rows(0).ports
            .brandid = rows(0).brandid
            .motiondetection = rows(0).motiondetection
            .inputs = rows(0).inputs
            .outputs = rows(0).outputs
            .audiomode = rows(0).audiomode
            .friendname = rows(0).friendname
            .customstreams = rows(0).customstreams
            .autotracking = rows(0).autotracking
            .patrolling = rows(0).patrolling
            .relativezoom = rows(0).relativezoom
            .fakevideo = rows(0).fakevideo
            .virtualports = rows(0).virtualports
            .sharedtypeid = rows(0).sharedtypeid
            .analytics = CType(rows(0).analytics, AnalyticFlags)

            ' Static types always use no authentication. Dynamic types read authtype from their
            ' row.
            .authtype = cDeviceType.AUTHTYPE.NONE
        End With

        ' A sharedtypeid of 0 means the type is its own shared type.
        If getstaticdevicetype.sharedtypeid = 0 Then getstaticdevicetype.sharedtypeid = devicetypeid

    End Function

    Private Function getdynamicdevicetype(ByVal deviceid As Short, ByVal cluster As Boolean) As cDeviceType
        ' Retreives the dynamic type for the given deviceid

        Dim rows() As cServerDataSet.DYNAMICTYPESRow

        getdynamicdevicetype = New cDeviceType

        If Not cluster Then
            rows = CType(serverdataset.DYNAMICTYPES.Select("id=" & cConvert.ToString(deviceid)), cServerDataSet.DYNAMICTYPESRow())
        Else
            rows = CType(clusterdataset.DYNAMICTYPES.Select("id=" & cConvert.ToString(deviceid)), cServerDataSet.DYNAMICTYPESRow())
        End If

        With getdynamicdevicetype
            .typename = rows(0).typename
            .autptz = rows(0).autptz
            .ports = rows(0).ports
            .brandid = rows(0).brandid
            .motiondetection = rows(0).motiondetection
            .inputs = rows(0).inputs
            .outputs = rows(0).outputs
            .audiomode = rows(0).audiomode
            .friendname = rows(0).friendname
            .customstreams = rows(0).customstreams
            .autotracking = rows(0).autotracking
            .patrolling = rows(0).patrolling
            .relativezoom = rows(0).relativezoom
            .fakevideo = rows(0).fakevideo
            .virtualports = rows(0).virtualports
            .sharedtypeid = rows(0).sharedtypeid
            ' Dynamic types always get no analytics flags, while static types take them from their
            ' row.
            .analytics = CType(0, AnalyticFlags)
            .authtype = rows(0).authtype
        End With

    End Function

    Private Sub handledynamicprofilerefresh(ByVal clientcontext As Short, ByVal deviceid As Short)
        ' The client (global administration) sends a command to refresh the dynamic (ONVIF) device's profiles.
        ' The deviceid specifies the device id. Other clients will be informed again about the device when the refresh is complete.

        ' The first step in handling this command is re-fetching profiles for onvif devices
        ' This is then followed by fetching the onvif device name, rtsp uri and ptz uri.

        onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetprofiles, "getprofiles", clientcontext, deviceid, "")

    End Sub

    Private Sub onvifmaincommand(ByVal binding As ONVIFBinding, ByVal method As WaitCallback, ByVal name As String, ByVal clientcontext As Short, ByVal deviceid As Short, ByVal uuid As String, ByVal ParamArray userparams As String())
        ' Pick the first onvif device (and service) for the given deviceid and then perform the initial_state change method for that device.

        Dim devicerows() As cServerDataSet.DEVICESRow
        Dim onvifrows() As cServerDataSet.DYNAMICADDRESSRow
        Dim devicetype As cDeviceType

        devicerows = CType(serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid)), cServerDataSet.DEVICESRow())
        onvifrows = CType(serverdataset.DYNAMICADDRESS.Select("id=" & cConvert.ToString(deviceid)), cServerDataSet.DYNAMICADDRESSRow())

        If UBound(devicerows) <> -1 Then
            ' Only dynamic devices are handled. A static type, an unknown device or a missing
            ' address row ends here without a reply to the client.
            If devicerows(0).devicetypeid > 0 Then Exit Sub

            If UBound(onvifrows) = -1 Then
                ' Camera not found
                Exit Sub
            End If

            devicetype = getdevicetype(devicerows(0), False)
            If devicetype Is Nothing Then
                ' Camera type not found
                Exit Sub
            End If

            Dim onvifdevice As DeviceBinding = Nothing
            Dim onvifmedia As MediaBinding = Nothing
            Dim onvifptzold As PTZ = Nothing
            Dim onvifptz As PTZBinding = Nothing

            ' Only the binding that was asked for is created, using that service's address. The
            ' other fields stay Nothing in the parameters.
            Select Case binding
                Case ONVIFBinding.DEVICE
                    onvifdevice = New DeviceBinding
                    setupsoapclient(onvifdevice, devicerows(0), onvifrows(0).deviceservice, devicetype.authtype)
                Case ONVIFBinding.MEDIA
                    onvifmedia = New MediaBinding
                    setupsoapclient(onvifmedia, devicerows(0), onvifrows(0).mediaservice, devicetype.authtype)
                Case ONVIFBinding.PTZOLD
                    onvifptzold = New PTZ
                    setupsoapclient(onvifptzold, devicerows(0), onvifrows(0).ptzservice, devicetype.authtype)
                Case ONVIFBinding.PTZ
                    onvifptz = New PTZBinding
                    setupsoapclient(onvifptz, devicerows(0), onvifrows(0).ptzservice, devicetype.authtype)
            End Select

            Dim ws As New cAsyncONVIFParams
            ws.binding = binding
            ws.commandname = name
            ws.clientcontext = clientcontext
            ws.deviceid = deviceid
            ws.uuid = uuid
            ws.onvifdevice = onvifdevice
            ws.onvifmedia = onvifmedia
            ws.onvifptzold = onvifptzold
            ws.onvifptz = onvifptz
            ws.userparams = userparams

            ' The given method runs on a thread pool thread with the parameter object as its
            ' state.
            ThreadPool.QueueUserWorkItem(method, ws)

        End If

    End Sub

    ''' <summary>
    ''' The completion handler is added before the async call. If starting the call throws, the same
    ''' callback is invoked with cancelled set and no result, and no timeout is registered.
    ''' Otherwise a one-time wait of ONVIFTIMEOUT, 40,000 ms, is registered on the parameter
    ''' object's wait handle.
    ''' </summary>
    Private Sub onvifmediagetprofiles(ByVal state As Object)
        ' Initial state of the device. It loads the new set of profiles from the device.

        Dim ws As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        With ws.onvifmedia
            AddHandler .GetProfilesCompleted, AddressOf onvifmediagetprofilescallback

            Try
                .GetProfilesAsync(CObj(ws))
            Catch ex As Exception
                onvifmediagetprofilescallback(ws.onvifmedia, New GetProfilesCompletedEventArgs(Nothing, Nothing, True, CObj(ws)))
                Exit Sub
            End Try

            ' Register this action with a timer so that we may perform actions on timeout.
            ThreadPool.RegisterWaitForSingleObject(ws.waithandle, AddressOf onviftimeoutcallback, CObj(ws), ONVIFTIMEOUT, True)
        End With
    End Sub

End Class
