Imports System.Threading
Imports atscomm
Imports Xunit

''' <summary>
''' The service with a PTZ camera for each vendor driver, each an HTTP camera stand-in whose PTZ
''' requests are kept with the time they came in: 1 Axis (AXIS214), 2 Panasonic (WV-NS202, a model
''' that gets the stop hack), 3 Sanyo (VCC-HD3400).
''' </summary>
Public Class PtzFixture
    Inherits ServiceHost

    Private ReadOnly requests As New List(Of Tuple(Of Integer, Date, String))

    Public Sub New()
        Dim brands() As String = {"axis", "panasonic", "sanyo"}
        Dim types() As Integer = {110, 51, 40}
        For i As Integer = 0 To 2
            Dim deviceid As Integer = i + 1
            Dim port As Integer = Camera(brands(i), Sub(line) record(deviceid, line))
            AddDevice(deviceid, types(i), 1, 1)
            Sql("UPDATE DEVICES SET address=? WHERE id=?", "127.0.0.1:" & port, deviceid)
        Next
        Start()
    End Sub

    ''' <summary>The stand-in prints "HH:MM:SS PTZ url" for each PTZ request.</summary>
    Private Sub record(ByVal deviceid As Integer, ByVal line As String)
        If Not line.Substring(Math.Min(8, line.Length)).StartsWith(" PTZ ") Then Return
        SyncLock requests
            requests.Add(Tuple.Create(deviceid, Date.Now, line.Substring(13)))
            Monitor.PulseAll(requests)
        End SyncLock
    End Sub

    ''' <summary>The number of PTZ requests so far: where a later search starts.</summary>
    Public Function Mark() As Integer
        SyncLock requests
            Return requests.Count
        End SyncLock
    End Function

    ''' <summary>The index of the device's first request for url from index first on, -1 if none came in seconds.</summary>
    Public Function Find(ByVal deviceid As Integer, ByVal url As String, ByVal first As Integer, Optional ByVal seconds As Integer = 15) As Integer
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        SyncLock requests
            Do
                For i As Integer = first To requests.Count - 1
                    If requests(i).Item1 = deviceid AndAlso requests(i).Item3 = url Then Return i
                Next
                If Date.Now >= deadline Then Return -1
                Monitor.Wait(requests, 200)
            Loop
        End SyncLock
    End Function

    Public Function WaitPtz(ByVal deviceid As Integer, ByVal url As String, ByVal first As Integer) As Integer
        WaitPtz = Find(deviceid, url, first)
        Assert.True(WaitPtz >= 0, "camera " & deviceid & " got no " & url)
    End Function

    Public Function Time(ByVal index As Integer) As Date
        SyncLock requests
            Return requests(index).Item2
        End SyncLock
    End Function

End Class

''' <summary>
''' PTZ through the running service. The commands name user 0 (no PTZ lock) unless the lock is
''' what is tested; moving commands are sent more than the drivers' time filter apart.
''' </summary>
<Collection("service")>
Public Class PtzTests
    Implements IClassFixture(Of PtzFixture)

    Private ReadOnly host As PtzFixture

    Public Sub New(ByVal fixture As PtzFixture)
        host = fixture
    End Sub

    ''' <summary>The command for devices 1 to 3, fields {0} standing for the device.</summary>
    Private Function all(ByVal command As String) As String
        Return String.Join(vbLf, {1, 2, 3}.Select(Function(deviceid) String.Format(command, deviceid)))
    End Function

    ''' <summary>Each device's urls arrive in this order from index first on.</summary>
    Private Sub expect(ByVal first As Integer, ByVal ParamArray urls()() As String)
        For deviceid As Integer = 1 To 3
            Dim index As Integer = first
            For Each url As String In urls(deviceid - 1)
                index = host.WaitPtz(deviceid, url, index) + 1
            Next
        Next
    End Sub

    <Fact>
    Public Sub PanTiltZoomAndStopReachEachCameraAsItsDriversUrls()
        Dim first As Integer = host.Mark()
        For Each command As String In {"pantilt | {0} | 50 | -25", "zoom | {0} | 30", "pantilt | {0} | 0 | 0"}
            host.Send(all("ptz | " & command & " | 0 | 0 | 0"))
            Thread.Sleep(200)
        Next
        expect(first,
               {"/axis-cgi/com/ptz.cgi?continuouspantiltmove=50,-25", "/axis-cgi/com/ptz.cgi?continuouszoommove=30", "/axis-cgi/com/ptz.cgi?continuouspantiltmove=0,0"},
               {"/cgi-bin/directctrl?rpan=128&rtilt=64", "/cgi-bin/directctrl?rzoom=1", "/cgi-bin/directctrl?rpan=1&rtilt=1", "/cgi-bin/directctrl?rpan=0&rtilt=0"},
               {"/cgi-bin/opecmd.cgi?ope=51&cmd=8&p_speed=4&t_speed=2", "/cgi-bin/opecmd.cgi?ope=51&cmd=9&z_speed=2", "/cgi-bin/opecmd.cgi?ope=51&cmd=12"})
    End Sub

    <Fact>
    Public Sub PresetIsSetGoneToAndDeleted()
        Dim first As Integer = host.Mark()
        host.Ask(all("ptzconfig | setpreset | {0} | 5 | 0 | door | 0 | 0"), "ptzconfig", "setpreset", "3", "5", "0", "door")
        Assert.Equal("3", host.Value("SELECT COUNT(*) FROM PRESETS WHERE id=5 AND name='door'"))
        expect(first, {"/axis-cgi/com/ptzconfig.cgi?setserverpresetno=5"}, {"/cgi-bin/camposiset?presetset=5"}, {"/cgi-bin/opecmd.cgi?ope=8&registration=5"})
        first = host.Mark()
        host.Send(all("ptz | gotopreset | {0} | 5 | 0 | 50 | 0 | 0 | 0"))
        expect(first, {"/axis-cgi/com/ptz.cgi?gotoserverpresetno=5&speed=50"}, {"/cgi-bin/camctrl?preset=5"}, {"/cgi-bin/opecmd.cgi?ope=11&execution=5"})
        first = host.Mark()
        host.Ask(all("ptzconfig | setpreset | {0} | 5 | 0 |  | 0 | 0"), "ptzconfig", "setpreset", "3", "5", "0", "")
        Assert.Equal("0", host.Value("SELECT COUNT(*) FROM PRESETS WHERE id=5"))
        host.WaitPtz(2, "/cgi-bin/camposiset?presetdel=5", first)
    End Sub

    ''' <summary>
    ''' A tour of presets 7 and 8, one second apart, runs in order; a manual move holds it for its
    ''' resume time (3 s), then it goes on.
    ''' </summary>
    <Fact>
    Public Sub TourRunsItsPresetsInOrderAndResumesAfterAManualMove()
        Const PRESET7 As String = "/axis-cgi/com/ptz.cgi?gotoserverpresetno=7&speed=40"
        Dim id As String = host.Ask("ptztour | add | 1 | round", "ptztour", "add")(2)
        Dim actions As String = AJoin(1, AJoin(0, "7", "40", "1"), AJoin(0, "8", "60", "1"))
        host.Ask("ptztour | update | " & id & " | 1 | " & actions & " | 3 | 0", "ptztour", "update", id)
        Dim first As Integer = host.Mark()
        host.Ask("ptz | runtour | 1 | " & id & " | 0 | 0 | 0", "ptz", "runtour", "1", id)
        Dim index As Integer = host.WaitPtz(1, PRESET7, first)
        index = host.WaitPtz(1, "/axis-cgi/com/ptz.cgi?gotoserverpresetno=8&speed=60", index + 1)
        host.Send("ptz | pantilt | 1 | 10 | 10 | 0 | 0 | 0")
        Dim moved As Integer = host.WaitPtz(1, "/axis-cgi/com/ptz.cgi?continuouspantiltmove=10,10", index + 1)
        Dim resumed As Integer = host.WaitPtz(1, PRESET7, moved + 1)
        Assert.InRange((host.Time(resumed) - host.Time(moved)).TotalSeconds, 2.5, 8)
        host.Ask("ptz | runtour | 1 | 0 | 0 | 0 | 0", "ptz", "runtour", "1", "0")
        host.Ask("ptztour | remove | " & id & " | 1", "ptztour", "remove", id)
    End Sub

    ''' <summary>
    ''' User 11 takes the lock of device 3 (broadcast to clients); user 12 of the same priority is
    ''' refused while 11 is active; user 13 of a higher priority takes the lock over, and a noop
    ''' (which only keeps its own user's lock) takes it from nobody.
    ''' </summary>
    <Fact>
    Public Sub HigherPriorityUserTakesThePtzLockAndAnEqualOneIsRefused()
        Dim first As Integer = host.Mark()
        host.Ask("ptz | pantilt | 3 | 20 | 20 | 1 | 11 | 1", "ptz", "lock", "3", "11")
        host.WaitPtz(3, "/cgi-bin/opecmd.cgi?ope=51&cmd=3&p_speed=1&t_speed=1", first)
        Thread.Sleep(200)
        host.Send("ptz | pantilt | 3 | -40 | 40 | 2 | 12 | 1" & vbLf & "ptz | pantilt | 3 | -60 | -60 | 3 | 13 | 2" & vbLf & "ptz | noop | 3 | 2 | 12 | 9")
        Dim locks As List(Of String) = host.Messages().Where(Function(values) values(0) = "ptz" AndAlso values(1) = "lock").Select(Function(values) String.Join(",", values)).ToList()
        Assert.Equal({"ptz,lock,3,13"}, locks)
        host.WaitPtz(3, "/cgi-bin/opecmd.cgi?ope=51&cmd=6&p_speed=4&t_speed=4", first)
        Assert.Equal(-1, host.Find(3, "/cgi-bin/opecmd.cgi?ope=51&cmd=1&p_speed=3&t_speed=3", first, 0))
        Assert.Equal("3,13", host.Ask("dataset | get | server", "ptz", "lockall")(2))
    End Sub

    <Fact>
    Public Sub AutoTrackingIsSwitchedOnAndOff()
        Dim first As Integer = host.Mark()
        host.Send(all("ptzspecial | function | {0} | 1 | 1 | 0 | 0 | 0"))
        expect(first, {"/axis-cgi/operator/param.cgi?action=update&AutoTracking.A0.Running=yes"}, {"/cgi-bin/camctrl?atmode=attrack"}, {"/cgi-bin/pan_tilt.cgi?auto_pursuit=1"})
        first = host.Mark()
        host.Send(all("ptzspecial | function | {0} | 1 | 0 | 0 | 0 | 0"))
        expect(first, {"/axis-cgi/operator/param.cgi?action=update&AutoTracking.A0.Running=no"}, {"/cgi-bin/camctrl?atmode=off"}, {"/cgi-bin/pan_tilt.cgi?auto_pursuit=0"})
    End Sub

End Class
