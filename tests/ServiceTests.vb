Imports atscomm
Imports Xunit

''' <summary>The service with one Axis PTZ camera (nobody answers at its port).</summary>
Public Class ServiceFixture
    Inherits ServiceHost

    ''' <summary>
    ''' Device 1 uses type 110 and a free port where nothing listens, so the service never reaches a
    ''' camera. The row must exist before Start, because the dataset reply checked below lists
    ''' devicetypeid 110. The port is not 1, so AddDevice writes no symbolic names.
    ''' </summary>
    Public Sub New()
        AddDevice(1, 110, FreePort(), 1)
        Start()
    End Sub
End Class

<Collection("service")>
Public Class ServiceTests
    Implements IClassFixture(Of ServiceFixture)

    ' Integer.MinValue: the configuration field is left as it is.
    Private Const NA As String = "-2147483648"
    ''' <summary>
    ''' All tests in this class share this one service and database, so rows one test writes stay
    ''' for the next. Each test therefore finds its rows by its own names or ids.
    ''' </summary>
    Private ReadOnly host As ServiceFixture

    Public Sub New(ByVal fixture As ServiceFixture)
        host = fixture
    End Sub

    <Fact>
    Public Sub ServiceReachesStart2AndAnswersWithTheServerDataset()
        ' The handler drops the first two command fields, so fields 0 to 2 echo the request, field
        ' 3 is the administration id and field 4 is the dataset XML.
        Dim reply() As String = host.Ask("dataset | get | server", "dataset", "get", "server")
        Assert.Equal(cConvert.ToString(ServiceHost.ADMINID), reply(3))
        Assert.Contains("<devicetypeid>110</devicetypeid>", reply(4))
    End Sub

    <Fact>
    Public Sub RecordingRuleAddAndRemove()
        host.Ask("recordingrule | add | rule1 | 1 | 5 | 10 | 25 | s0 | s1 | s2 | s3 | s4 | s5 | s6 | 1 | 0 | 0 | 0", "recordingrule", "addresult", "rule1", "ok")
        ' The filter pins the third number and the last schedule, checking that the fields landed
        ' in their own columns.
        Dim id As String = host.Value("SELECT id FROM RECORDINGRULES WHERE name='rule1' AND high=10 AND schedule6='s6'")
        Assert.NotNull(id)
        host.Ask("recordingrule | remove | " & id, "recordingrule", "removeresult", "ok")
        Assert.Null(host.Value("SELECT id FROM RECORDINGRULES WHERE id=?", CInt(id)))
    End Sub

    <Fact>
    Public Sub PtzTourAddUpdateRemove()
        ' Field 2 of the add reply is the new tour's id, which the update and remove below reuse.
        Dim id As String = host.Ask("ptztour | add | 1 | tour1", "ptztour", "add")(2)
        Assert.Equal("tour1", host.Value("SELECT name FROM TOURS WHERE id=? AND deviceid=1", CInt(id)))
        ' Each inner list holds one action: preset, speed and delay. The query below reads the
        ' second one back as 2,60,5.
        Dim actions As String = AJoin(1, AJoin(0, "1", "50", "10"), AJoin(0, "2", "60", "5"))
        host.Ask("ptztour | update | " & id & " | 1 | " & actions & " | 30 | 1", "ptztour", "update", id)
        Assert.Equal("30,1", host.Value("SELECT resumetime||','||random FROM TOURS WHERE id=?", CInt(id)))
        Assert.Equal("2,60,5", host.Value("SELECT presetid||','||speed||','||delay FROM TOURACTIONS WHERE tourid=? AND actionid=2", CInt(id)))
        host.Ask("ptztour | remove | " & id & " | 1", "ptztour", "remove", id)
        Assert.Null(host.Value("SELECT id FROM TOURS WHERE id=?", CInt(id)))
        ' Removing the tour also drops its actions, so COUNT gives "0" rather than no row.
        Assert.Equal("0", host.Value("SELECT COUNT(*) FROM TOURACTIONS WHERE tourid=?", CInt(id)))
    End Sub

    <Fact>
    Public Sub AdminEmailAddUpdateRemove()
        ' The add reply carries no id, so the id is looked up by server and recipient.
        host.Ask("adminemail | add | smtp1 | from@test | to@test | user | pw", "adminemail", "addresult", "ok")
        Dim id As String = host.Value("SELECT id FROM ADMINEMAIL WHERE server='smtp1' AND addressto='to@test'")
        Assert.NotNull(id)
        host.Ask("adminemail | update | " & id & " | smtp2 | from@test | to@test | user | pw", "adminemail", "updateresult", "ok")
        Assert.Equal("smtp2", host.Value("SELECT server FROM ADMINEMAIL WHERE id=?", CInt(id)))
        host.Ask("adminemail | remove | " & id, "adminemail", "removeresult", "ok")
        Assert.Null(host.Value("SELECT id FROM ADMINEMAIL WHERE id=?", CInt(id)))
    End Sub

    <Fact>
    Public Sub SystemRestrictWritesOneRowPerDevice()
        ' The lists pair up by position, so device 2 takes the second entry of each: r, 4 and 20.
        host.Ask("system | restrict | 5 | 7 | 1,2 | rw,r | 3,4 | 10,20", "system", "restrictresult", "5", "7", "ok")
        Assert.Equal("r,4,20", host.Value("SELECT rights||','||ptzpriority||','||recordlimit FROM RESTRICTIONS WHERE userid=5 AND userinternalid=7 AND deviceid=2"))
    End Sub

    <Fact>
    Public Sub System2Set()
        host.Ask("system2 | set | METADATALIMIT | 100", "system2", "setresult", "METADATALIMIT", "ok")
        Assert.Equal("100", host.Value("SELECT value FROM SYSTEM2 WHERE variable='METADATALIMIT'"))
    End Sub

    <Fact>
    Public Sub NotificationDefine()
        host.Ask("notification | define | 1=3", "notification", "defineresult", "ok")
        Assert.Equal("3", host.Value("SELECT email FROM NOTIFICATION WHERE id=1"))
    End Sub

    <Fact>
    Public Sub DeviceUpdateConfigurationChangesAndReattachesTheDevice()
        ' Fields given as NA keep their stored values. The ptz of 1 was written by AddDevice.
        host.Ask(String.Join(" | ", "device", "update", "configuration", "0", "1", "renamed", NA, NA, "1", NA, "##NA", NA, NA, NA, NA, NA, NA, NA, NA), "device", "updateresult", "1", "ok")
        ' WaitFor scans everything received since the Ask, so a reattach that arrived before
        ' updateresult still counts.
        host.WaitFor("device", "reattach", "1")
        Assert.Equal("renamed,1,1", host.Value("SELECT name||','||audiomode||','||ptz FROM DEVICES WHERE id=1"))
    End Sub

    <Fact>
    Public Sub DeviceAddIsRefusedWithoutLicence()
        ' The fresh database holds no licence for a second device, so no row may appear.
        host.Ask("device | add | 2 | camera2 | 110 | 127.0.0.1 | 1 | root | pass | 0", "device", "addresult", "2", "refused")
        Assert.Null(host.Value("SELECT id FROM DEVICES WHERE id=2"))
    End Sub

    ''' <summary>
    ''' A command short of a field ends before its handler with no answer, and the service goes on;
    ''' dataset get server, whose trailing fields are optional, answers without them.
    ''' </summary>
    <Fact>
    Public Sub CommandWithMissingFieldIsAnsweredAsItsHandlerAnswers()
        ' The ptztour add lacks its tour name. The dataset reply after it shows the service still
        ' answers.
        host.Ask("ptztour | add | 1" & vbLf & "dataset | get | server", "dataset", "get", "server")
        ' Messages holds every message since this Ask, so no ptztour answer came before the
        ' dataset reply.
        Assert.DoesNotContain(host.Messages(), Function(values) values(0) = "ptztour")
    End Sub

End Class
