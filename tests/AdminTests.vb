Imports System.IO
Imports System.Net
Imports atscommon
Imports atscomm
Imports atsnet
Imports Xunit

''' <summary>
''' The service with two Axis cameras (nobody answers at their ports) and an ioImage camera
''' stand-in whose intrusion analytics is an event source of device 3; the administration
''' stand-in types what an administration server sends.
''' </summary>
Public Class AdminFixture
    Inherits ServiceHost

    Public ReadOnly CameraPort As Integer

    Public Sub New()
        AddDevice(1, 10, FreePort(), 0)
        AddDevice(2, 10, FreePort(), 0)
        CameraPort = Camera("ioimage", Nothing)
        ' An ioImage device: its address holds the port, DEVICES.port its channel; RTSP video.
        AddDevice(3, 30, 1, 0)
        Sql("UPDATE DEVICES SET address=? WHERE id=3", "127.0.0.1:" & CameraPort)
        Sql("UPDATE STREAMS SET mediatypeid=3 WHERE deviceid=3")
        Dim always As New String("1"c, 96)
        Sql("INSERT INTO EVENTSOURCES(id,deviceid,devicesourceid,usermessage,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,eventduration,eventresettime,active) VALUES(?,3,51,'',?,?,?,?,?,?,?,1,1,1)",
            cCommon.GetDeviceEventSource(ADMINID, 3, DeviceSource.intrusion), always, always, always, always, always, always, always)
        Start()
    End Sub
End Class

<Collection("service")>
Public Class AdminTests
    Implements IClassFixture(Of AdminFixture)

    Private Const EVENTTAIL As String = " | 2024-01-01T00:00:00.0000000 | 1 | message | 1 | 0 | a | b | data | c | 0"
    Private ReadOnly host As AdminFixture

    Public Sub New(ByVal fixture As AdminFixture)
        host = fixture
    End Sub

    ''' <summary>
    ''' The events of first and second come from the administration server; the live view of
    ''' device 1 is an action of first, that of device 2 an action of second (alarm view -1 turns
    ''' the device's live state to 1). After the purge only device 2 may turn.
    ''' </summary>
    Private Sub assertpurged(ByVal purge As String, ByVal first As Integer, ByVal second As Integer)
        host.AdminSend("eventdevice | add | " & first & " | 7 | 1 | -1 | 0" & vbLf & "eventdevice | add | " & second & " | 7 | 2 | -1 | 0")
        host.AdminSend(purge & vbLf & "event | " & first & EVENTTAIL & vbLf & "event | " & second & EVENTTAIL)
        host.WaitFor("states", "live", "2,1")
        Assert.DoesNotContain(host.Messages(), Function(values) values(0) = "states" AndAlso values(2) = "1,1")
    End Sub

    Private Function waitmessage(ByVal match As Func(Of String(), Boolean)) As String()
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            Dim found As String() = host.Messages().FirstOrDefault(match)
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(200)
        Loop While Date.Now < deadline
        Assert.Fail("no such message")
        Return Nothing
    End Function

    <Fact>
    Public Sub DeviceRemoveBatchPurgesTheActionsOnTheDevices()
        Dim source As Integer = cCommon.GetExternalEventSource(11, 1)
        host.AdminSend("eventdevice | add | " & source & " | 7\x1f7 | 1\x1f2 | -1\x1f-1 | 0\x1f0")
        host.AdminSend("device | removebatch | 7 | 1" & vbLf & "event | " & source & EVENTTAIL)
        host.WaitFor("states", "live", "2,1")
        Assert.DoesNotContain(host.Messages(), Function(values) values(0) = "states" AndAlso values(2) = "1,1")
    End Sub

    <Fact>
    Public Sub ObjectRemovePurgesTheActionsOfItsElements()
        assertpurged("object | remove | 12", cCommon.GetExternalEventSource(12, 1), cCommon.GetExternalEventSource(13, 1))
    End Sub

    <Fact>
    Public Sub TimeSourceRemovePurgesTheActionsOfTheTimeSource()
        assertpurged("timesource | remove | 9 | 1", cCommon.GetTimeEventSource(9, 1), cCommon.GetTimeEventSource(9, 2))
    End Sub

    ''' <summary>The device's intrusion events carry the name of device event source 1.</summary>
    <Fact>
    Public Sub DeviceEventSourceRemoveAndAdd()
        host.AdminSend("deviceeventsource | remove | 1" & vbLf & "deviceeventsource | add | 1 | zone | Zone A")
        Threading.Thread.Sleep(1000)
        Using web As New WebClient
            web.DownloadString("http://127.0.0.1:" & host.CameraPort & "/control?event=intrusion_detection")
        End Using
        Dim reply() As String = host.WaitFor("event", cConvert.ToString(cCommon.GetDeviceEventSource(ServiceHost.ADMINID, 3, DeviceSource.intrusion)))
        Assert.Equal("Zone A", reply(10))
    End Sub

    ''' <summary>A second failover is taken only after the first peer's resume.</summary>
    <Fact>
    Public Sub ClusterFailoverAndResume()
        host.AdminSend("cluster | failover | 9 | " & peer(5) & " | 1")
        waitmessage(Function(values) values(0) = "states" AndAlso values(2).Contains("205,"))
        host.AdminSend("cluster | resume | 9" & vbLf & "cluster | failover | 10 | " & peer(6) & " | 1")
        waitmessage(Function(values) values(0) = "states" AndAlso values(2).Contains("206,"))
    End Sub

    ''' <summary>A peer's server dataset with its camera deviceid (at a port nobody answers).</summary>
    Private Function peer(ByVal deviceid As Integer) As String
        Return "<cServerDataSet><DEVICES><id>" & deviceid & "</id><name>peer</name><devicetypeid>10</devicetypeid><address>127.0.0.1</address><port>" & ServiceHost.FreePort() & "</port><persistent>1</persistent><mediastoreid>1</mediastoreid></DEVICES>" &
            "<STREAMS><deviceid>" & deviceid & "</deviceid><streamid>1</streamid><mediatypeid>1</mediatypeid><primaryframerate>600</primaryframerate><secondaryframerate>180</secondaryframerate></STREAMS></cServerDataSet>"
    End Function

    ''' <summary>The stand-in, as licence server, sends the typed device licences as 0.</summary>
    <Fact>
    Public Sub ServerUpdateSendsTheLicenceStatus()
        host.AdminSend("server | update | 7 | Server | lan | wan | 5 | 0 | 0")
        host.WaitFor("system", "license", "3", "0", "0")
    End Sub

    ''' <summary>The stand-in, as licence server, sends the typed data replication licence as 0.</summary>
    <Fact>
    Public Sub DataReplicateIsRefusedWithoutItsLicence()
        host.AdminSend("server | update | 7 | Server | lan | wan | 5 | 0 | 1" & vbLf & "data | replicate | control | 21 | 1" & vbLf &
                       "data | replicate | datarows | 21 | 1 | 1 | 1 | 0 | 6 | AB123")
        host.AdminWaitFor("data | replicate | result | 21 | error")
    End Sub

    <Fact>
    Public Sub SystemTimeLogsTheLocalTimeItWasAskedToSet()
        Dim utc As New Date(2030, 6, 15, 12, 30, 0, DateTimeKind.Utc)
        host.AdminSend("system | time | " & utc.ToFileTimeUtc())
        host.ServiceWaitFor("atsSetLocalTime: " & utc.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss.fff"))
    End Sub

    <Fact>
    Public Sub DatasetUploadSendsTheServerDataset()
        Dim output As String = host.AdminWaitFor("dataset | set | server | 7 | <cServerDataSet>")
        Assert.Contains("<address>127.0.0.1:" & host.CameraPort & "</address>", output)
    End Sub

    ''' <summary>The link closes, and the watchdog opens it again after 30 s; the uploads resume.</summary>
    <Fact>
    Public Sub SystemCloseClosesTheLinkUntilTheWatchdogReopensIt()
        Dim uploads As Integer = countof(host.AdminWaitFor("dataset | set | server"), "dataset | set | server")
        host.AdminSend("system | close | 7")
        host.AdminWaitFor("# disconnected")
        host.AdminWaitFor("system | identification", 2)
        host.AdminWaitFor("dataset | set | server", uploads + 1)
    End Sub

    Private Shared Function countof(ByVal text As String, ByVal part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

End Class

''' <summary>
''' The service with the test itself as its administration server: the stand-in always refuses,
''' so only this test's own lines license data replication, as a licensed installation's are.
''' </summary>
Public Class LicensedAdminFixture
    Inherits ServiceHost

    Private ReadOnly link As New cCommander(ConnectionType.Administrator, "", "", 0)
    Private ReadOnly listener As cMasterListener
    Private ReadOnly received As New Text.StringBuilder

    Public Sub New()
        link.SetConnectionParams(1, New Byte(7) {}, New Byte(7) {}, New Byte(15) {}, New Byte(15) {})
        AddHandler link.Command,
            Sub(sender, values, clientcontext, servercontext)
                If values(2) = "system" AndAlso values(3) = "identification" Then
                    link.SendCommand(New String() {"system", "identification", "ok", CStr(ADMINID), "0", "Server", "0", "0", "0", "1", Convert.ToBase64String(New Byte(15) {}), "1"}, clientcontext, False, 0, False)
                End If
                SyncLock received
                    received.AppendLine(String.Join(" | ", values.Skip(2)))
                    Threading.Monitor.PulseAll(received)
                End SyncLock
            End Sub
        listener = New cMasterListener("127.0.0.1", AdminPort, Sub(socket, group) link.AddConnectionEx(socket))
        RunService()
        WaitFor("system | identification")
    End Sub

    ''' <summary>Sends the lines (fields separated by " | ") to the service.</summary>
    Public Sub Send(ByVal ParamArray lines() As String)
        For Each line As String In lines
            link.SendCommandToAll(line.Split(New String() {" | "}, StringSplitOptions.None))
        Next
    End Sub

    ''' <summary>Waits until the service has sent text.</summary>
    Public Overloads Sub WaitFor(ByVal text As String)
        waitoutput(received, text, 1)
    End Sub

    Public Overrides Sub Dispose()
        listener.Close()
        link.Close()
        MyBase.Dispose()
    End Sub
End Class

<Collection("service")>
Public Class LicensedAdminTests
    Implements IClassFixture(Of LicensedAdminFixture)

    Private ReadOnly host As LicensedAdminFixture

    Public Sub New(ByVal fixture As LicensedAdminFixture)
        host = fixture
    End Sub

    <Fact>
    Public Sub DataReplicateControlAndDataRowsFillAPlateList()
        host.Send("server | update | 7 | Server | lan | wan | 0 | 0 | 1", "data | replicate | control | 21 | 1",
                  "data | replicate | datarows | 21 | 1 | 2 | 1 | 0 | 6 | " & mStrings.AJoin(1, "AB123", "CD456"))
        host.WaitFor("data | replicate | result | 21 | ok")
        Dim metadata As New atsasqlnet.cASQLData
        Assert.True(metadata.Open(Path.Combine(host.ServiceFolder, "data", "metadata.db")))
        Dim plates As atsasqlnet.cASQLResultSet = metadata.RunResult("SELECT plate FROM plate WHERE code=6 ORDER BY plate")
        Dim found As New List(Of String)
        While plates.Read()
            found.Add(plates.Item(0))
        End While
        metadata.Close()
        Assert.Equal(New String() {"AB123", "CD456"}, found.ToArray())
    End Sub

End Class

''' <summary>The service of a self update; the installer is offered over HTTP by a stand-in.</summary>
Public Class AdminUpdateFixture
    Inherits ServiceHost

    Public ReadOnly HttpPort As Integer = FreePort()
    Public ReadOnly Installer As String = "camserver_service_setup" & If(IntPtr.Size = 4, "", "_64") & ".msi"

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "www", "install"))
        File.WriteAllText(Path.Combine(Root, "www", "install", Installer), "installer")
        Run("/usr/bin/python3", "-m http.server " & HttpPort & " --bind 127.0.0.1 --directory """ & Path.Combine(Root, "www") & """", Nothing)
        Start()
    End Sub
End Class

<Collection("service")>
Public Class AdminUpdateTests
    Implements IClassFixture(Of AdminUpdateFixture)

    Private ReadOnly host As AdminUpdateFixture

    Public Sub New(ByVal fixture As AdminUpdateFixture)
        host = fixture
    End Sub

    ''' <summary>
    ''' An identification with no server id and update code 2 closes the link and downloads the
    ''' installer into updates\ (starting it is a Windows installer's work, not done here).
    ''' </summary>
    <Fact>
    Public Sub SelfUpdateDownloadsTheInstaller()
        host.AdminSend("system | identification | ok | 0 | 0 | Server | 2 | " & host.HttpPort & " | 0 | 0 |  | 1")
        host.AdminWaitFor("# disconnected")
        Dim file As String = Path.Combine(host.ServiceFolder, "updates", host.Installer)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        While Not IO.File.Exists(file) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(200)
        End While
        Threading.Thread.Sleep(500)
        Assert.Equal("installer", IO.File.ReadAllText(file))
    End Sub

End Class
