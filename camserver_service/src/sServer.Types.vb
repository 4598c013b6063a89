' Holds the private data types the sServer service keeps for per-device state, asynchronous work
' items, ONVIF calls and one-shot event timers, along with a few helper routines.
' periodictimercallback runs under centrallock and counts its ticks. Data cleaning and time zone
' refresh run on every 36th tick, the license check on every 6th, and device time sync on every
' tick. Time sync covers the server's device ids in batches of five, so successive ticks reach
' different devices. createextendedevent keeps events in eventdictionary keyed by event id and
' refuses duplicates.
Imports System.ServiceProcess
Imports atscomm.cConvert
Imports atscomm.cLogger
Imports atscomm.sLogger
Imports atscomm.atsstate
Imports atsasqlnet.cASQLSelect

Imports System
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Data
Imports System.Collections.Generic
Imports atscommon.cStreamableDataSet
Imports atscommon.cAdministratorDataSet
Imports atscommon.cServerDataSet
Imports atsasqlnet.cASQLData
Imports atsasqlnet.cASQLData.cProgressCallback

Imports drasario
Imports zalvatra
Imports privaza

Imports atstiming
Imports atstiming.cTimer
Imports atstiming.cTimer.cTimerEventArgs

Imports atsupdate
Imports atsupdate.cUpdate.cVersionNode
Imports atsupdate.cUpdate.cVersionNode.cLication
Imports atsupdate.cUpdate.eDownloadMode
Imports atsupdate.cUpdate.eTargetPath

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    'Components

    'Internal types

    Private Structure sSystem
        ''' <summary>
        ''' Plain value fields with no logic, so assigning an sSystem copies every setting rather
        ''' than sharing it.
        ''' </summary>
        Public administratorport As Integer 'Administrator port
        Public serverport As Integer        'Server port
        Public multicastmediaport As Integer
        Public primaryframerate As Integer
        Public secondaryframerate As Integer
        Public version As String
        Public eventport As Integer
        Public eventencoding As Integer
        Public lprthreshold As Integer
        Public lprunknownchars As Integer
        Public virtualport As Integer
        Public featurelevel As Integer
        Public lprgrammarfilter As Integer
        Public controlcode As Long
    End Structure

    ''' <summary>
    ''' Runtime state for one device: which motion, input, ping, plate and analytic sources are
    ''' attached and their status, the event source currently live or recording, who owns PTZ
    ''' control, and multicast counters.
    ''' </summary>
    Private Class cDeviceDescriptor
        Public brandid As Integer
        Public deviceid As Short

        Public motionattached As Boolean
        Public motionstatus As Integer
        ''' <summary>
        ''' VB array bounds are inclusive, so motionawindows has five elements (0 to 4) and the
        ''' input arrays have eight (0 to 7).
        ''' </summary>
        Public motionawindows(4) As Integer
        Public inputattached(7) As Boolean
        Public inputstatus(7) As Integer
        Public pingattached As Boolean
        Public pingstatus As Integer
        Public licenseplatesattached As Boolean
        Public motionstatus2 As Integer
        Public analyticattached As atscommon.AnalyticFlags
        Public analyticstates As atscommon.AnalyticFlags

        Public eventlock As Boolean             'To lock the event critical section
        Public liveeventsourceid As Integer
        Public liveeventrecorderid As Long
        Public liveeventdata As String

        Public recordeventsourceid As Integer
        Public recordeventrecorderid As Long
        Public recordeventdata As String
        Public recordeventcounter As Integer    ' yields real value + 1!!!!
        Public recordoffcounter As Integer
        Public distributionoffcounter As Integer
        Public ptzlastcommandtime As Long       'Last PTZ comand time in absolute value
        Public ptzlastlogtime As Long
        Public ptzuserinternalid As Integer     'zero if automated
        Public ptzuserpriority As Integer       'zero to infinity
        Public ptzlocked As Boolean             'True if asynchronous unit locking has begun but still not finished
        ''' <summary>
        ''' Created stopped by the constructor and owned by this descriptor; Dispose releases it.
        ''' </summary>
        Public ptzunlocker As Threading.Timer   'the actual timer object
        Public ptzdeviceid As Short
        Public multicastprimarycounter As Integer
        Public multicastsecondarycounter As Integer
        Public multicastaudiocounter As Integer

        ''' <summary>
        ''' Jagged array of five rows; the constructor gives each row two Long slots.
        ''' </summary>
        Public recordertimestamps(4)() As Long
        Public manualrecording As Boolean       'True if current event source tried to start a permanent recording

        ''' <summary>
        ''' The unlock timer gets Infinite due time and period, so it never fires until some caller
        ''' schedules it with Change. Its state object is the device id, which the callback
        ''' receives.
        ''' </summary>
        Public Sub New(ByVal brand As Integer, ByVal id As Short, ByVal ptzunlockcallback As Threading.TimerCallback)
            brandid = brand
            deviceid = id
            ptzunlocker = New Threading.Timer(ptzunlockcallback, deviceid, Timeout.Infinite, Timeout.Infinite)

            Dim recindex As Integer
            For recindex = 0 To 4
                ' Without this ReDim each row would be Nothing and indexing (0) or (1) would
                ' throw; the zero assignments make the starting values explicit.
                ReDim recordertimestamps(recindex)(1)
                recordertimestamps(recindex)(0) = 0
                recordertimestamps(recindex)(1) = 0
            Next

        End Sub

        ''' <summary>
        ''' Releases only the PTZ unlock timer; the other fields need no cleanup.
        ''' </summary>
        Public Sub Dispose()
            ptzunlocker.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Holds the same four recording counters and flags as cDeviceDescriptor, under the same names,
    ''' so those values can be kept apart from a descriptor.
    ''' </summary>
    Private Class cBackupDescriptor
        Public recordeventcounter As Integer
        Public manualrecording As Boolean
        Public recordoffcounter As Integer
        Public distributionoffcounter As Integer
    End Class

    Private Class cAsyncEventParams
        Public eventsourceid As Integer
        Public time As Date
        Public significancy As Integer
        Public usermessage As String
        Public duration As Integer
        Public resettime As Integer
        Public name1 As String
        Public name2 As String
        Public data As String
        Public addressto As String
    End Class

    Private Class cAsyncNotificationParams
        Public notification As Integer
        Public userdata As String
    End Class

    Private Class cAsyncONVIFParams
        Public binding As ONVIFBinding

        Public commandname As String
        Public clientcontext As Short
        Public deviceid As Short
        Public uuid As String

        Public onvifdevice As dalvenia.DeviceBinding
        Public onvifmedia As dalvenia.MediaBinding

        Public onvifptzold As dalvenia.PTZ
        Public onvifptz As dalvenia.PTZBinding

        Public userparams() As String

        ''' <summary>
        ''' Each instance starts unsignaled, so a thread that waits on it blocks until Set is called
        ''' for that request.
        ''' </summary>
        Public waithandle As New ManualResetEvent(False)
    End Class

    ''' <summary>
    ''' PTZOLD and PTZ match the onvifptzold and onvifptz fields of cAsyncONVIFParams.
    ''' </summary>
    Private Enum ONVIFBinding
        NONE = 0
        DEVICE = 100
        MEDIA = 200
        PTZOLD = 300
        PTZ = 301
    End Enum

    Private Class cAsyncEdgeParams
        Public usercontext As Integer
        Public sessionid As Long
        Public recordlimits As String
    End Class

    Private Class cAsyncBackupParams
        Public targetpath As String
        Public daylimit As Integer
        Public Sub New(ByVal path As String, ByVal limit As Integer)
            targetpath = path
            daylimit = limit
        End Sub
    End Class

    ''' <summary>
    ''' One-shot timer carrying the device and output rows and the event identity it was built for;
    ''' it raises Elapsed once per enable.
    ''' </summary>
    Private Class cEventTimer

        Public eventdevicerows() As EVENTDEVICESRow
        Public eventoutputrows() As EVENTOUTPUTRow
        Public eventbrokentours As New List(Of Short)
        Public eventfinalpresets As New Dictionary(Of Short, Integer)
        Public eventsourceid As Integer
        Public eventrecorderid As Long
        Public eventdata As String

        Private enabledproperty As Boolean

        Private timerinterval As Integer

        Public Event Elapsed(ByVal sender As cEventTimer)

        Private coretimer As Threading.Timer

        Public Sub New(ByVal interval As Integer, ByVal eventsourceid As Integer, ByVal eventrecorderid As Long, ByVal eventdata As String)
            timerinterval = interval
            ' For example, New(0, ...) stores -1, so setting Enabled True later schedules nothing
            ' and Elapsed never fires.
            If interval = 0 Then   'Interval of zero would fire immediately (and once) at object initialization, negative interval is infinite
                timerinterval = -1
            End If
            Me.eventsourceid = eventsourceid
            Me.eventrecorderid = eventrecorderid
            Me.eventdata = eventdata
            ' Created stopped; the Nothing state is never read because timerelapsed passes Me
            ' instead.
            coretimer = New Threading.Timer(AddressOf timerelapsed, Nothing, Timeout.Infinite, Timeout.Infinite)
        End Sub

        Public Property Enabled() As Boolean
            Get
                Return enabledproperty
            End Get
            Set(ByVal Value As Boolean)
                enabledproperty = Value
                If Value Then
                    ' A period of Infinite makes each enable a single shot counted from the moment
                    ' of the call: with interval 5000, Elapsed fires once about five seconds
                    ' later. Setting Enabled True again restarts the countdown.
                    coretimer.Change(timerinterval, Timeout.Infinite)
                Else
                    coretimer.Change(Timeout.Infinite, Timeout.Infinite)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stops before disposing so no further callback is scheduled; after Close, setting Enabled
        ''' calls Change on a disposed timer, which throws ObjectDisposedException.
        ''' </summary>
        Public Sub Close()
            coretimer.Change(Timeout.Infinite, Timeout.Infinite)
            coretimer.Dispose()
        End Sub

        Private Sub timerelapsed(ByVal sender As Object)
            ' Runs on a thread pool thread, so Elapsed handlers run on that thread, not on the
            ' thread that enabled the timer.
            RaiseEvent Elapsed(Me)
        End Sub

    End Class

    Private Class cRecordingStatus

        Public regularstatus As Integer
        Public speciallock As Boolean

        ''' <summary>
        ''' speciallock overrides the regular value: regularstatus 3 with speciallock True gives 0,
        ''' and with speciallock False gives 3.
        ''' </summary>
        Public Function GetStatus() As Integer
            Return CInt(IIf(speciallock, 0, regularstatus))
        End Function

    End Class

    Private Class cMetadataState
        Public context As Short
        Public deviceid As Short
        Public metadata As String
    End Class

    Private Class cLicensePlate
        Public id As Integer 'This shall be used for searching, reading and debugging, not used in logic
        Public plate As String
        Public code As Integer
    End Class

    ''' <summary>
    ''' Describes one column by position, name and OleDb type.
    ''' </summary>
    Private Class cColumnState
        Public index As Integer
        Public name As String
        Public type As OleDb.OleDbType

        Public Sub New(ByVal index As Integer, ByVal name As String, ByVal type As OleDb.OleDbType)
            Me.index = index
            Me.name = name
            Me.type = type
        End Sub
    End Class

    ' Needed because the sASQLEvent class is defined in another solution
    ' and dependency causes some cross-references between solutions.
    Private Class cEvent
        Public Enum Significancies
            alert = 2
        End Enum

        Public eventid As String
        Public eventsourceid As Integer
        Public time As Date
        Public significancy As Integer
        Public usermessage As String
        Public duration As Integer
        Public resettime As Integer
        Public name1 As String
        Public name2 As String
        Public name3 As String
        Public data As String
    End Class


    ''' <summary>
    ''' The three name parameters go to name1 (server), name2 (device) and name3 (source). For a
    ''' repeated eventid it returns False and leaves the stored event unchanged, so the first event
    ''' with an id is kept.
    ''' </summary>
    Private Function createextendedevent(ByVal eventsourceid As Integer, ByVal time As Date, ByVal significancy As Integer, _
            ByVal usermessage As String, ByVal duration As Integer, ByVal resettime As Integer, ByVal servername As String, _
            ByVal devicename As String, ByVal data As String, ByVal sourcename As String, ByVal eventid As String) As Boolean

        If eventdictionary.ContainsKey(eventid) Then Return False

        Dim buffer As New cEvent
        With buffer
            .eventid = eventid
            .eventsourceid = eventsourceid
            .time = time
            .significancy = significancy
            .usermessage = usermessage
            .duration = duration
            .resettime = resettime
            .name1 = servername
            .name2 = devicename
            .name3 = sourcename
            .data = data
        End With

        eventdictionary.Add(eventid, buffer)
        Return True

    End Function

    ''' <summary>
    ''' When centrallock fails, the tick does nothing and no counter moves. Finally runs only after
    ''' the lock was taken, so each successful lock is released even if an action throws.
    ''' </summary>
    Private Sub periodictimercallback(ByVal state As Object)
        If Not centrallock() Then Return
        Try

        periodicdatacleaningcounter += 1
        periodictimezonecounter += 1
        periodiclicencecheckcounter += 1
        periodictimesynccounter += 1

        ' The "= 0" test is only true when the counter held -1 before the increment, so setting it
        ' to -1 makes the action run on the next tick instead of waiting 36.
        If periodicdatacleaningcounter >= 36 Or periodicdatacleaningcounter = 0 Then
            periodicdatacleaningcounter = 0
            periodicdatacleaningaction()
        End If
        If periodictimezonecounter >= 36 Or periodictimezonecounter = 0 Then
            periodictimezonecounter = 0
            periodictimezoneaction()
        End If
        If periodiclicencecheckcounter >= 6 Then
            periodiclicencecheckcounter = 0
            periodiclicensecheckaction()
        End If
        ' After the increment this counter is always at least 1 when it starts from 0, so time
        ' sync runs on every tick.
        If periodictimesynccounter >= 1 Then
            periodictimesynccounter = 0
            periodictimesyncaction()
        End If

        Finally
        centralunlock()
        End Try

    End Sub

    ''' <summary>
    ''' Needs a METADATALIMIT row in SYSTEM2; if none exists, settingrows(0) throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Sub periodicdatacleaningaction()

        'data cleaning
        Dim datathreshold As Long
        Dim datalimit As Integer
        Dim settingrows() As SYSTEM2Row = serverdataset.SYSTEM2.Select("variable='METADATALIMIT'")
        datalimit = ToInteger(settingrows(0).value)
        ' The Long literal makes the product Long, so a large limit does not overflow Integer. For
        ' example, a limit of 24 gives a threshold of the current timestamp minus 864,000,000,000.
        datathreshold = timer.GetAbsoluteTimeStamp() - datalimit * 36000000000

        metadata.RunOnce(100, datathreshold)

    End Sub

    Private Sub periodictimezoneaction()

        'It may be a little aggresive, but only once a hour, of blind reset
        ' but the correct solution is to track the brand and sync the time
        ' depending on This.
        sendtimezoneinfo(-1)

    End Sub

    ''' <summary>
    ''' Acts only when the flag changes. islicensehackedlast is updated even when basematrix is
    ''' Nothing, so that change is not applied later once a matrix exists.
    ''' </summary>
    Private Sub periodiclicensecheckaction()

        If islicensehackednow <> islicensehackedlast Then
            islicensehackedlast = islicensehackednow
            If basematrix Is Nothing = False Then
                If islicensehackednow Then
                    basematrix.Suspend()
                Else
                    basematrix.Resume()
                End If
            End If
        End If

    End Sub

    Private Sub periodictimesyncaction()

        Dim datakits() As DEVICESRow
        ' Selects the half-open id range [periodicdeviceid, periodicdeviceid + 5); at 196 this is
        ' ids 196 to 200.
        datakits = serverdataset.DEVICES.Select("id>=" & atscomm.cConvert.ToString(periodicdeviceid) & " AND id<" & atscomm.cConvert.ToString(periodicdeviceid + 5))
        ' An empty selection gives UBound -1, so the loop does not run.
        For x = 0 To UBound(datakits)
            ' Only devices with devicetypeid 0 and timesync 1 are queried. Each query goes through
            ' onvifmaincommand with client context -1 and empty extra parameters.
            If datakits(x).devicetypeid = 0 And datakits(x).timesync = 1 Then
                onvifmaincommand(ONVIFBinding.DEVICE, New WaitCallback(AddressOf onvifdevicegetsystemdateandtime), _
                                "getsystemdateandtime", -1, CShort(datakits(x).id), "", "")
            End If
        Next

        periodicdeviceid += 5S
        ' Batches start at 1 and cover 1-5 through 196-200, then wrap to 1. The server's own devices
        ' have ids 1 to 200; 201 to 400 are the slots of cluster devices, which are not synced.
        If periodicdeviceid > 200S Then periodicdeviceid = 1S

    End Sub

    ''' <summary>
    ''' Rounds in place to the nearest whole second, half up: 10:00:00.500 becomes 10:00:01 and
    ''' 10:00:00.499 becomes 10:00:00.
    ''' </summary>
    Private Sub roundsecond(ByRef datetime As Date)
        If datetime.Millisecond >= 500 Then
            datetime = datetime.AddMilliseconds(-datetime.Millisecond)
            datetime = datetime.AddSeconds(1)
        Else
            datetime = datetime.AddMilliseconds(-datetime.Millisecond)
        End If
    End Sub

End Class
