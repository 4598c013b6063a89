Imports System.IO
Imports atscommon
Imports atscomm
Imports Xunit

''' <summary>
''' The service with the LPR engine stand-in installed in lpr\ (stubs/lpr), a fake-video device 1
''' set up for recognition as addon lpr device add leaves it, with an event source for plates of no
''' list, and a device 2 with an LPR event source.
''' </summary>
Public Class LprFixture
    Inherits ServiceHost

    Public Sub New()
        Dim lpr As String = Path.Combine(ServiceFolder, "lpr")
        Directory.CreateDirectory(lpr)
        File.Copy(Path.Combine(buildoutput("stubs", "lpr"), "lprengine.dll"), Path.Combine(lpr, "lprengine.dll"))
        Directory.CreateDirectory(Path.Combine(ServiceFolder, "fake"))
        File.Copy(Path.GetFullPath(Path.Combine(buildoutput("stubs", "camera"), "..", "..", "..", "media", "frame3.jpg")), Path.Combine(ServiceFolder, "fake", "fake.jpg"))
        AddDevice(1, 10002, FreePort(), 0)
        AddDevice(2, 10, FreePort(), 0)
        Sql("UPDATE DEVICES SET lpr=2,lprrepeat=1 WHERE id=1")
        eventsource(1, DeviceSource.Lineinputnumbersrecognition)
        eventsource(2, DeviceSource.Lineinputnumbersrecognition + 1)
        Start()
    End Sub

    Private Sub eventsource(ByVal deviceid As Short, ByVal source As DeviceSource)
        Dim always As New String("1"c, 96)
        Sql("INSERT INTO EVENTSOURCES(id,deviceid,devicesourceid,usermessage,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,eventduration,eventresettime,active) VALUES(?,?,?,'plate',?,?,?,?,?,?,?,5,5,1)",
            cCommon.GetDeviceEventSource(ADMINID, deviceid, source), deviceid, CInt(source), always, always, always, always, always, always, always)
    End Sub
End Class

<Collection("service")>
Public Class LprTests
    Implements IClassFixture(Of LprFixture)

    Private ReadOnly host As LprFixture

    Public Sub New(ByVal fixture As LprFixture)
        host = fixture
    End Sub

    <Fact>
    Public Sub ConfigurationSaveAndRead()
        host.Ask("addon | lpr | configuration | save | 900 | 2 | 1 | 0 | 1 | system data | 1", "addon", "lpr", "configuration", "save", "ok")
        Assert.Equal("LPRGRAMMARFILTER=1,LPRTHRESHOLD=900,LPRUNKNOWNCHARS=2", host.Value("SELECT group_concat(variable||'='||value) FROM (SELECT * FROM SYSTEM WHERE variable LIKE 'LPR%' ORDER BY variable)"))
        ' The licence field is the engine's own: still 0, as no key licenses it.
        Dim reply() As String = host.Ask("addon | lpr | configuration | read", "addon", "lpr", "configuration", "read")
        Assert.Equal({"0", "900", "2", "1", "0", "1", "system data", "1"}, reply.Skip(4).ToArray())
    End Sub

    <Fact>
    Public Sub DeviceAddOptionsRemove()
        host.Ask("addon | lpr | device | add | 2", "addon", "lpr", "device", "addresult", "ok")
        Assert.Equal("2,1", host.Value("SELECT lpr||','||lprrepeat FROM DEVICES WHERE id=2"))
        host.Ask("addon | lpr | device | options | 2 | 5 | 3", "addon", "lpr", "device", "optionsresult", "ok")
        Assert.Equal("5,3", host.Value("SELECT lpr||','||lprrepeat FROM DEVICES WHERE id=2"))
        host.Ask("addon | lpr | device | remove | 2", "addon", "lpr", "device", "removeresult", "ok")
        Assert.Equal("0,0", host.Value("SELECT lpr||','||lprrepeat FROM DEVICES WHERE id=2"))
        Assert.Null(host.Value("SELECT id FROM EVENTSOURCES WHERE deviceid=2"))
    End Sub

    <Fact>
    Public Sub PlateAddTestUpdateRemove()
        host.Ask("addon | lpr | plate | add | 3 | XY100", "addon", "lpr", "plate", "addresult", "ok")
        ' A plate stands on one list only.
        host.Ask("addon | lpr | plate | add | 4 | XY100", "addon", "lpr", "plate", "addresult", "error")
        host.Ask("addon | lpr | plate | test | XY100", "addon", "lpr", "plate", "test", "XY100", "3")
        host.Ask("addon | lpr | plate | update | 4 | XY101 | 3 | XY100", "addon", "lpr", "plate", "updateresult", "ok")
        host.Ask("addon | lpr | plate | test | XY101", "addon", "lpr", "plate", "test", "XY101", "4")
        host.Ask("addon | lpr | plate | remove | 4 | XY101", "addon", "lpr", "plate", "removeresult", "ok")
        host.Ask("addon | lpr | plate | test | XY101", "addon", "lpr", "plate", "test", "XY101", "0")
    End Sub

    <Fact>
    Public Sub PlateImportListExportRemoveAll()
        host.Ask("addon | lpr | plate | import | 77 | 5 | CD200", "addon", "lpr", "plate", "importresult", "77", "ok")
        host.Ask("addon | lpr | plate | import | 77 | 5 | CD100", "addon", "lpr", "plate", "importresult", "77", "ok")
        ' Paged, in plate order: from offset 1, one row of the two.
        Dim rows As String = mStrings.AJoin(1, mStrings.AJoin(0, "2", "1"), "CD200")
        host.Ask("addon | lpr | list | 88 | 5 | 1 | 1", "addon", "lpr", "list", "88", rows)
        host.Ask("addon | lpr | export | 89 | 5 | 1 | 1", "addon", "lpr", "export", "89", rows)
        host.Ask("addon | lpr | plate | removeall | 5", "addon", "lpr", "plate", "removeallresult", "ok")
        host.Ask("addon | lpr | plate | test | CD100", "addon", "lpr", "plate", "test", "CD100", "0")
    End Sub

    ''' <summary>
    ''' Device 1's frames go to the engine, and its plate event source is scheduled; but the
    ''' engine's licence field licenses no recognition, so neither a
    ''' plate event nor plate metadata comes, for the events or for a client watching.
    ''' </summary>
    <Fact>
    Public Sub RecognitionIsRefusedWithoutTheLicence()
        host.Ask("net | ping", "net", "ping")
        Threading.Thread.Sleep(10000)
        Assert.DoesNotContain(host.Messages(), Function(values) values(0) = "event")
        host.Ask("metadata | attach | 1 | L" & vbLf & "net | ping", "net", "ping")
        Threading.Thread.Sleep(10000)
        Assert.DoesNotContain(host.Messages(), Function(values) values(0) = "metadata")
        host.Ask("metadata | detach | 1 | L" & vbLf & "net | ping", "net", "ping")
    End Sub

End Class
