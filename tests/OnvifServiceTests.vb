Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports atscomm
Imports atscommon
Imports Xunit

''' <summary>
''' The service with ONVIF camera stand-ins as detected devices, in the rows that device add writes
''' after a detection: device 5 an ONVIF 1.02 camera (ver20 PTZ driver, WS-Discovery on 127.0.0.1,
''' a manual clock that the periodic job syncs, its digital input 1 event source 120 of the
''' service, not kept streaming), device 37 an ONVIF 1.01 camera (ver10 PTZ driver, streaming from
''' the start; its RTP ports are far from those of other runs' first devices). One more ONVIF
''' camera and an Axis camera are there to be detected; the RTSP stand-in on 554 serves the stream
''' URIs.
''' </summary>
Public Class OnvifFixture
    Inherits ServiceHost

    Public ReadOnly OnvifPort As Integer = FreePort()
    Public ReadOnly Onvif101Port As Integer = FreePort()
    Public ReadOnly DetectPort As Integer = FreePort()
    Public ReadOnly HttpPort As Integer
    Public ReadOnly EventSource As Integer = cCommon.GetDeviceEventSource(ADMINID, 5, CType(120, DeviceSource))
    Public ReadOnly Started As Date
    Private ReadOnly lines As New List(Of Tuple(Of Integer, Date, String))

    Public Sub New()
        Try
            Dim stubs As String = Path.Combine(New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Parent.Parent.Parent.FullName, "stubs", "camera")
            standin(stubs, OnvifPort, "--version 1.02 --tz CET-1CEST")
            standin(stubs, Onvif101Port, "--version 1.01 --discovery-port 0")
            standin(stubs, DetectPort, "--discovery-port 0")
            HttpPort = Camera("axis", Sub(line) Return, "--model 214 --user root --password pass")
            ' The service connects RTSP to 554 only: a stand-in that another run keeps there is
            ' waited for, and one that is there still serves as well.
            Dim free As Date = Date.Now.AddMinutes(10)
            While listens(554) AndAlso Date.Now < free
                Thread.Sleep(1000)
            End While
            Run("/usr/bin/python3", """" & Path.Combine(stubs, "rtspcamera.py") & """ --port 554 --user root --password pass", Sub(line) Return)
            waitport(554)
            onvifdevice(5, OnvifPort, "1.0,1.1,1.2")
            onvifdevice(37, Onvif101Port, "1.0,1.1")
            Sql("UPDATE DEVICES SET timesync=1,persistent=0 WHERE id=5")
            Dim schedule As String = New String("1"c, 96)
            Sql("INSERT INTO EVENTSOURCES(id,deviceid,devicesourceid,usermessage,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,eventduration,eventresettime,active) VALUES(?,5,120,'door',?,?,?,?,?,?,?,10,5,1)", EventSource, schedule, schedule, schedule, schedule, schedule, schedule, schedule)
            Sql("INSERT INTO DYNAMICEVENT(deviceid,sourceid,name,topic,data,source,resettime) VALUES(5,120,'door','Device\Trigger\DigitalInput','true','',0)")
            Started = Date.Now
            Start()
            ' PTZ drivers, pull point and relay outputs are set up once the device answered.
            For Each port As Integer In {OnvifPort, Onvif101Port}
                WaitLine(port, "GetConfigurationOptions user=root ok")
                WaitLine(port, "GetPresets user=root ok")
            Next
            WaitLine(OnvifPort, "DO subscribe")
            WaitLine(OnvifPort, "GetRelayOutputs user=root ok")
            Thread.Sleep(1000)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Sub standin(ByVal stubs As String, ByVal port As Integer, ByVal arguments As String)
        Run("/usr/bin/python3", """" & Path.Combine(stubs, "onvifcamera.py") & """ --port " & port & " --user root --password pass " & arguments,
            Sub(line)
                SyncLock lines
                    lines.Add(Tuple.Create(port, Date.Now, line))
                    Monitor.PulseAll(lines)
                End SyncLock
            End Sub)
        waitport(port)
    End Sub

    Private Shared Sub waitport(ByVal port As Integer)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        While Not listens(port)
            If Date.Now > deadline Then Assert.Fail("nothing listens on " & port)
            Thread.Sleep(200)
        End While
    End Sub

    Private Shared Function listens(ByVal port As Integer) As Boolean
        Try
            Call New TcpClient("127.0.0.1", port).Close()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>The rows that device add writes for a detected ONVIF device (its port 1, so with its symbolic names).</summary>
    Private Sub onvifdevice(ByVal id As Integer, ByVal port As Integer, ByVal versions As String)
        Dim service As String = ":" & port & "/onvif/"
        Sql("INSERT INTO DEVICES(id,name,devicetypeid,address,port,username,password,ptz,recordingruleid,audiomode,persistent,tourid,geolevel,geocoorx,geocoory,geofontset,geosymbol,geocolor,lpr,usessl,mediastoreid,audiodeviceid,lprrepeat,detailoffset,recordoffset,encrypt,timesync) VALUES(?,?,0,?,1,'root','pass',1,0,0,1,0,0,0,0,'Webdings',78,9109504,0,0,1,0,0,0,0,0,0)", id, "onvif" & id, "127.0.0.1:" & port)
        Sql("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,resolutionid,framerate,primaryframerate,secondaryframerate,compression,profile,bitrate,maxbitrate,bitratepriority,rotation,custom,virtual,token,buffer) VALUES(?,1,0,0,0,600,180,0,'axrtpu',0,0,0,0,1,0,'profile_1',0)", id)
        Sql("INSERT INTO MOTIONCONFIGURATION(id,sensitivity,history,objectsize,fpm,mask) VALUES(?,60,30,20,60,?)", id, New String("F"c, 300))
        Sql("INSERT INTO DEVICERECORDINGRULE(deviceid,recordingruleid2,recordingruleid3,recordingruleid4,recordingruleid5) VALUES(?,-1,-1,-1,-1)", id)
        Sql("INSERT INTO DYNAMICTYPES(id,typename,autptz,ports,brandid,motiondetection,inputs,outputs,audiomode,friendname,customstreams,autotracking,patrolling,relativezoom,fakevideo,virtualports,sharedtypeid,analytics,authtype) VALUES(?,'ONVIF-Camera',1,1,0,0,2,2,1,'ONVIF-Camera',0,0,0,0,0,0,0,0,2)", id)
        Sql("INSERT INTO DYNAMICPROFILE(deviceid,profileid,token,name,removed) VALUES(?,1,'profile_1','MainStream',0),(?,2,'profile_2','JPEGStream',0)", id, id)
        Sql("INSERT INTO DYNAMICVERSION(id,versions) VALUES(?,?)", id, versions)
        Sql("INSERT INTO DYNAMICADDRESS(id,deviceservice,mediaservice,ptzservice,eventservice,analyticsservice,imagingservice) VALUES(?,'/onvif/device_service',?,?,?,'','')", id, service & "media_service", service & "ptz_service", service & "event_service")
        Sql("INSERT INTO SYMBOLICNAMES(id,deviceid,[group],nameid,name) VALUES(?,?,'INPUT',1,''),(?,?,'INPUT',2,''),(?,?,'OUTPUT',1,''),(?,?,'OUTPUT',2,'')", id * 10, id, id * 10 + 1, id, id * 10 + 2, id, id * 10 + 3, id)
    End Sub

    ''' <summary>The number of lines the ONVIF stand-ins printed so far: where a later search starts.</summary>
    Public Function Mark() As Integer
        SyncLock lines
            Return lines.Count
        End SyncLock
    End Function

    ''' <summary>The index of the first line from first on that the stand-in at port printed with text in it.</summary>
    Public Function WaitLine(ByVal port As Integer, ByVal text As String, Optional ByVal first As Integer = 0, Optional ByVal seconds As Integer = 30) As Integer
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        SyncLock lines
            Do
                For i As Integer = first To lines.Count - 1
                    If lines(i).Item1 = port AndAlso lines(i).Item3.Contains(text) Then Return i
                Next
                Monitor.Wait(lines, 200)
            Loop While Date.Now < deadline
        End SyncLock
        Assert.Fail("camera " & port & " printed no " & text)
        Return -1
    End Function

    Public Function Line(ByVal index As Integer) As Tuple(Of Integer, Date, String)
        SyncLock lines
            Return lines(index)
        End SyncLock
    End Function

    ''' <summary>When the stand-in at port last printed a line with text in it.</summary>
    Public Function Last(ByVal port As Integer, ByVal text As String) As Date
        SyncLock lines
            Return lines.Last(Function(l) l.Item1 = port AndAlso l.Item3.Contains(text)).Item2
        End SyncLock
    End Function

End Class

''' <summary>ONVIF devices through the running service.</summary>
<Collection("service")>
Public Class OnvifServiceTests
    Implements IClassFixture(Of OnvifFixture)

    Private ReadOnly host As OnvifFixture

    Public Sub New(ByVal fixture As OnvifFixture)
        host = fixture
    End Sub

    ''' <summary>The answer: address, result, ONVIF flag, native type, dynamic id, type name, profiles, service addresses.</summary>
    <Fact>
    Public Sub OnvifDeviceIsDetectedWithProfilesAndAddressesAndItsAddIsRefused()
        Dim address As String = "127.0.0.1:" & host.DetectPort
        Dim reply() As String = host.Ask("device | detect | " & address & " | root | pass | 5000 | 1 | 0", "device", "detectresult", address)
        Assert.Equal({"0", "1", "0"}, reply.Skip(3).Take(3))
        Assert.Equal("ONVIF-Camera", reply(7))
        Assert.Equal(AJoin(1, AJoin(0, "1", "profile_1", "MainStream"), AJoin(0, "2", "profile_2", "JPEGStream")), reply(8))
        Dim service As String = ":" & host.DetectPort & "/onvif/"
        Assert.Equal(AJoin(0, "/onvif/device_service", service & "media_service", service & "ptz_service", service & "event_service", "", ""), reply(9))
        host.Ask("device | add | 9 | camera9 | 0 | " & address & " | 1 | root | pass | " & reply(6), "device", "addresult", "9", "refused")
        Assert.Null(host.Value("SELECT id FROM DEVICES WHERE id=9"))
    End Sub

    <Fact>
    Public Sub HttpCameraIsDetectedAsItsBrandsDeviceType()
        Dim address As String = "127.0.0.1:" & host.HttpPort
        Dim reply() As String = host.Ask("device | detect | " & address & " | root | pass | 5000 | 0 | 0", "device", "detectresult", address)
        Assert.Equal({"0", "0", "110"}, reply.Skip(3).Take(3))
    End Sub

    ''' <summary>
    ''' The client's live view (media open on a matrix connection) is wired apart; this follows the
    ''' stream up to the parser that feeds the matrix: it asks GetStreamUri for the stream's profile
    ''' and plays that URI; without samples coming in it asks again a minute later.
    ''' </summary>
    <Fact>
    Public Sub LiveH264ComesThroughGetStreamUri()
        host.WaitLine(host.Onvif101Port, "GetStreamUri user=root ok")
        Do While Date.Now - host.Last(host.Onvif101Port, "GetStreamUri") < TimeSpan.FromSeconds(70)
            Assert.True(Date.Now < host.Started.AddMinutes(5), "no samples: the stream URI is asked for again and again")
            Thread.Sleep(1000)
        Loop
    End Sub

    <Fact>
    Public Sub DynamicProfilesAreAnsweredWithTheDevicesData()
        Dim refresh() As String = host.Ask("dynamicprofile | refresh | 5", "dynamicprofile", "refresh", "5")
        Assert.Equal({AJoin(0, "profile_1", "profile_2"), AJoin(0, "MainStream", "JPEGStream")}, refresh.Skip(3))
        host.Ask("dynamicprofile | create | 5 | u1 | Third | profile_3", "dynamicprofile", "createresult", "5", "u1", "ok")
        Assert.Equal("Third", host.Value("SELECT name FROM DYNAMICPROFILE WHERE deviceid=5 AND token='profile_3'"))
        host.Ask("dynamicprofile | update | 5 | u2 | profile_3 | addvideoencoderconfiguration | videoencoder_1", "dynamicprofile", "updateresult", "5", "u2", "ok")
        Dim load As String = host.Ask("dynamicprofile | load | 5 | u3 | profile_3", "dynamicprofile", "loadresult", "5", "u3", "ok")(5)
        Assert.Contains("token=""profile_3""", load)
        Assert.Contains("<VideoEncoderConfiguration token=""videoencoder_1""", load)
        Dim list As String = host.Ask("dynamicprofile | list | 5 | u4 | profile_3 | getvideoencoderconfigurations | 1", "dynamicprofile", "listresult", "5", "u4", "profile_3", "getvideoencoderconfigurations", "ok")(7)
        Dim configuration As String = ASplit(1, list)(0)
        Assert.Contains("<Encoding xmlns=""http://www.onvif.org/ver10/schema"">H264</Encoding>", configuration)
        Assert.Contains("<H264", host.Ask("dynamicprofile | options | 5 | u5 | a | b", "dynamicprofile", "optionsresult", "5", "u5", "a", "b", "ok")(7))
        Dim changed As String = configuration.Replace(">50</Quality>", ">70</Quality>").Replace(vbCr, "").Replace(vbLf, "")
        Dim at As Integer = host.Mark()
        host.Ask("dynamicprofile | modify | 5 | u6 | a | b | " & changed, "dynamicprofile", "modifyresult", "5", "u6", "a", "b", "ok")
        host.WaitLine(host.OnvifPort, "DO setvideoencoderconfiguration videoencoder_1 H264 320x240 quality=70", at)
        host.Ask("dynamicprofile | remove | 5 | u7 | profile_3", "dynamicprofile", "removeresult", "5", "u7", "ok")
        Assert.Null(host.Value("SELECT name FROM DYNAMICPROFILE WHERE deviceid=5 AND token='profile_3'"))
    End Sub

    ''' <summary>
    ''' Device 5 has the ver20 PTZ driver, device 37 the ver10 one (which reads the presets back
    ''' after a set). Moves are sent more than the drivers' time filter apart.
    ''' </summary>
    <Fact>
    Public Sub PtzMovesZoomsAndPresetsThroughBothDrivers()
        For Each device As Integer In {5, 37}
            Dim port As Integer = If(device = 5, host.OnvifPort, host.Onvif101Port)
            Dim at As Integer = host.Mark()
            host.Send("ptz | pantilt | " & device & " | 50 | -20 | 0 | 0 | 1")
            at = host.WaitLine(port, "DO move profile_1 pantilt=0.5,-0.2 zoom=-", at)
            Thread.Sleep(200)
            host.Send("ptz | zoom | " & device & " | 30 | 0 | 0 | 1")
            at = host.WaitLine(port, "DO move profile_1 pantilt=- zoom=0.3", at)
            host.Send("ptzconfig | setpreset | " & device & " | 3 | 0 | door | 0 | 0")
            at = host.WaitLine(port, "DO setpreset profile_1 ", at)
            If device = 37 Then at = host.WaitLine(port, "GetPresets user=root ok", at)
            host.Send("ptz | gotopreset | " & device & " | 3 | 0 | 50 | 0 | 0 | 1")
            at = host.WaitLine(port, "DO gotopreset profile_1 ", at)
            Assert.Contains("name=ATEASPRESET3", host.Line(at).Item3)
            host.Send("ptzconfig | setpreset | " & device & " | 3 | 0 |  | 0 | 0")
            host.WaitLine(port, "DO removepreset profile_1 ", at)
        Next
    End Sub

    <Fact>
    Public Sub DigitalInputOfTheDeviceBecomesAnEventOfTheService()
        Call New WebClient().DownloadString("http://127.0.0.1:" & host.OnvifPort & "/control?input=1&state=1")
        Dim reply() As String = host.WaitFor("event", cConvert.ToString(host.EventSource))
        Assert.Equal({"1", "door"}, reply.Skip(3).Take(2))
        Assert.Equal("onvif5", reply(8))
    End Sub

    <Fact>
    Public Sub OutputPulseSwitchesTheRelayOnAndOff()
        Dim at As Integer = host.Mark()
        host.Send("output | pulse | 5 | 2 | 1")
        at = host.WaitLine(host.OnvifPort, "DO relay relay2 active", at)
        Assert.True(host.Line(host.WaitLine(host.OnvifPort, "DO relay relay2 inactive", at)).Item2 >= host.Line(at).Item2.AddMilliseconds(900))
    End Sub

    ''' <summary>The periodic job runs every five minutes from the start; its first run takes devices 1 to 5.</summary>
    <Fact>
    Public Sub PeriodicJobSetsTheManualCameraClock()
        Dim index As Integer = host.WaitLine(host.OnvifPort, "DO clock Manual dst=true tz=CET-1CEST utc=", 0, CInt(Math.Max(1, (host.Started.AddSeconds(420) - Date.Now).TotalSeconds)))
        Dim line As Tuple(Of Integer, Date, String) = host.Line(index)
        Dim utc As Date = Date.Parse(line.Item3.Substring(line.Item3.IndexOf("utc=") + 4), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal)
        Assert.InRange((line.Item2.ToUniversalTime() - utc).TotalSeconds, -5, 5)
    End Sub

    <Fact>
    Public Sub DiscoveryListsTheOnvifCamera()
        Dim reply() As String = host.Ask("discovery | getall", "discovery", "getall")
        Assert.Contains(AJoin(0, "ONVIF-Camera", "http://127.0.0.1:" & host.OnvifPort & "/onvif/device_service"), reply(2))
    End Sub

End Class
