Partial Public Class sServer

#Region "Server dataset"
    ''' <summary>
    ''' Reloads serverdataset.table from server.db: afterwards the table holds exactly the rows that
    ''' filter (an SQL condition, "" for all) selects, in the order of keycolumns. Columns the
    ''' database has beyond the typed table are added to it as text. Dates are stored as ticks
    ''' (ASQLSaveDate). A query that fails leaves the table as it was.
    ''' </summary>
    Private Sub refreshserverdataset(ByVal table As String, ByVal keycolumns As String, ByVal filter As String)
        Dim target As DataTable = serverdataset.Tables(table)
        Dim columns As New List(Of String)
        Dim info As cASQLResultSet = serverdata.RunResult("PRAGMA table_info(" & table & ")")
        While info.Read()
            columns.Add(info.Item(1))
            If Not target.Columns.Contains(info.Item(1)) Then target.Columns.Add(info.Item(1), GetType(String))
        End While
        If columns.Count = 0 Then Exit Sub
        Dim rows As cASQLResultSet = serverdata.RunResult("SELECT [" & String.Join("],[", columns) & "] FROM " & table & If(filter = "", "", " WHERE " & filter) & If(keycolumns = "", "", " ORDER BY " & keycolumns))
        If rows.ColumnCount <> columns.Count Then Exit Sub

        target.BeginLoadData()
        target.Clear()
        While rows.Read()
            Dim row As DataRow = target.NewRow()
            For i As Integer = 0 To columns.Count - 1
                row(columns(i)) = datasetvalue(rows.Item(i), target.Columns(columns(i)).DataType)
            Next
            target.Rows.Add(row)
        End While
        target.EndLoadData()
        target.AcceptChanges()
    End Sub

    Private Shared Function datasetvalue(ByVal text As String, ByVal type As Type) As Object
        Dim ticks As Long
        If type Is GetType(String) Then Return text
        If text = "" Then Return DBNull.Value
        If type Is GetType(Double) Then Return cConvert.ToDouble(text)
        If type Is GetType(Date) Then
            If Long.TryParse(text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ticks) Then Return New Date(ticks)
            Return cConvert.ToDate(text)
        End If
        Return cConvert.ToInteger(text)
    End Function

    ''' <summary>
    ''' A device and its detail device (id + detailoffset, 1 to 200) share their presets, as
    ''' handleptzconfigsetpreset keeps them: each detail device takes over the presets of its
    ''' device. Clients hear of every preset removed and set.
    ''' </summary>
    Private Sub synchronizepresets(ByVal deviceidlist As String, ByVal deviceids() As String, ByVal detailoffset As Integer)
        Dim targets As New List(Of Integer)
        For Each id As String In deviceids
            Dim target As Integer = cConvert.ToInteger(id) + detailoffset
            If target >= 1 AndAlso target <= 200 AndAlso Not targets.Contains(target) Then targets.Add(target)
        Next

        For Each target As Integer In targets
            For Each row As DataRow In serverdataset.PRESETS.Select("deviceid=" & cConvert.ToString(target))
                sendpreset(row, "")
            Next
        Next
        serverdata.EnsureAtomicStart()
        For Each target As Integer In targets
            runparameterized(serverdata, "DELETE FROM PRESETS WHERE deviceid=?", target)
            runparameterized(serverdata, "INSERT INTO PRESETS(deviceid,id,type,name) SELECT ?,id,type,name FROM PRESETS WHERE deviceid=?", target, target - detailoffset)
        Next
        serverdata.EnsureAtomicStop()
        refreshserverdataset("PRESETS", "deviceid,id", "")
        For Each target As Integer In targets
            For Each row As DataRow In serverdataset.PRESETS.Select("deviceid=" & cConvert.ToString(target))
                sendpreset(row, cConvert.ToString(row("name")))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The ptzconfig setpreset broadcast of handleptzconfigsetpreset; an empty name removes the
    ''' preset. No user made the change, so userid and userinternalid are 0.
    ''' </summary>
    Private Sub sendpreset(ByVal row As DataRow, ByVal name As String)
        clientcommander.SendCommandToAll(New String() {"ptzconfig", "setpreset", cConvert.ToString(row("deviceid")), cConvert.ToString(row("id")), cConvert.ToString(row("type")), name, "0", "0"})
    End Sub
#End Region

#Region "Licence"
    ''' <summary>
    ''' The code that binds the licence to this machine: the serial number of the volume the
    ''' service runs from, 0 when it cannot be read.
    ''' </summary>
    Private Function getcontrolcode() As Long
        Dim serial, maxlength, flags As UInteger
        If Not GetVolumeInformation(IO.Path.GetPathRoot(exepath), New StringBuilder(261), 261, serial, maxlength, flags, New StringBuilder(261), 261) Then Return 0
        Return serial
    End Function

    ''' <summary>
    ''' Applies the licence the administration server gave: data replication runs only while it
    ''' holds replicatedata1, and clients learn how many device licences the devices take, how
    ''' many the server has and its offline allowance: system license used devices availableoffline.
    ''' </summary>
    Private Sub updatelicensestatus()
        If serverreplicatedata1 = 0 Then stopdatareplication()
        clientcommander.SendCommandToAll(New String() {"system", "license", cConvert.ToString(cCommon.GetLicensedNumber(serverdataset)), cConvert.ToString(serverdevices), cConvert.ToString(serveravailableoffline)})
    End Sub
#End Region

#Region "Events and statistics"
    ''' <summary>
    ''' The name of a device's event source that events carry: an input's symbolic name, or the
    ''' description of one of the device's own event sources (51 to 100, DEVICEEVENTSOURCES id
    ''' source - 50). Other sources have no text of their own.
    ''' </summary>
    Private Function getdevicesourcetext(ByVal deviceid As Short, ByVal source As DeviceSource) As String
        Dim rows() As DataRow = New DataRow() {}
        If source >= DeviceSource.Input1 AndAlso source <= DeviceSource.Input8 Then
            rows = serverdataset.SYMBOLICNAMES.Select("deviceid=" & cConvert.ToString(deviceid) & " AND [group]='INPUT' AND nameid=" & cConvert.ToString(source - DeviceSource.Input1 + 1))
            If rows.Length > 0 Then Return cConvert.ToString(rows(0)("name"))
        ElseIf source >= 51 AndAlso source <= 100 Then
            rows = administratordataset.DEVICEEVENTSOURCES.Select("id=" & cConvert.ToString(source - 50))
            If rows.Length > 0 Then Return cConvert.ToString(rows(0)("description"))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' A new id for an extended event, unique across servers and runs: server id, UTC ticks and a
    ''' running number.
    ''' </summary>
    Private Function getservereventid() As String
        Return cConvert.ToString(serverid) & "-" & cConvert.ToString(Date.UtcNow.Ticks) & "-" & cConvert.ToString(Interlocked.Increment(eventserverid))
    End Function

    ''' <summary>The date of a yyyyMMdd day number.</summary>
    Private Function getdaydate(ByVal day As Integer) As Date
        Return New Date(day \ 10000, (day \ 100) Mod 100, day Mod 100)
    End Function

    ''' <summary>
    ''' The analytic function of a device analytics source, the tag the camera's I/O parser reports:
    ''' as attachioparser polls them, the face tag (31) belongs to the crowded/exclusion group and
    ''' the missing-object (20) and digital-motion (21) tags to the camera/area group; any other
    ''' source has none.
    ''' </summary>
    Private Function convertanalyticsource(ByVal source As Integer) As AnalyticFlags
        Select Case source
            Case 20 : Return AnalyticFlags.camera
            Case 21 : Return AnalyticFlags.areadetection
            Case 31 : Return AnalyticFlags.crowded
        End Select
        Return AnalyticFlags.None
    End Function

    ''' <summary>
    ''' Drops the statistics rows (day yyyyMMdd, deviceid, ...) a user may not see: recordlimits is
    ''' "deviceid=days,..." (a bare number applies to every device), and a limit of days keeps the
    ''' days from that many days before today on, as the recorder's Load does; 0 is no limit.
    ''' </summary>
    Private Sub applyrecordlimits(ByRef resultset As cASQLResultSet, ByVal recordlimits As String)
        Dim limits As New Dictionary(Of Integer, Integer)
        For Each item As String In If(recordlimits, "").Split(","c)
            Dim pair() As String = item.Split("="c)
            If pair.Length = 2 Then
                limits(cConvert.ToInteger(pair(0))) = cConvert.ToInteger(pair(1))
            ElseIf item.Trim() <> "" Then
                limits(0) = cConvert.ToInteger(item)
            End If
        Next
        If limits.Count = 0 Then Exit Sub

        Dim kept As New cASQLResultSet(resultset.ColumnCount)
        While resultset.Read()
            Dim values(resultset.ColumnCount - 1) As String
            For i As Integer = 0 To values.Length - 1
                values(i) = resultset.Item(i)
            Next
            Dim limit As Integer
            If Not limits.TryGetValue(cConvert.ToInteger(values(1)), limit) Then limits.TryGetValue(0, limit)
            If limit <= 0 OrElse getdaydate(cConvert.ToInteger(values(0))) >= Date.Today.AddDays(-limit) Then kept.AddRecord(values)
        End While
        resultset = kept
    End Sub
#End Region

#Region "Data replication"
    Private datareplicationid As Integer

    ''' <summary>
    ''' The administration server replicates metadata into this server, which takes it only while
    ''' its licence holds replicatedata1. "data replicate control id type" opens run id (type 1)
    ''' or closes it (any other type); a run idle for DATAREPLICATEINTERVAL closes.
    ''' </summary>
    Private Sub handledatareplicatecontrol(ByVal replicateid As Integer, ByVal type As Short)
        stopdatareplication()
        If type <> 1 OrElse serverreplicatedata1 = 0 Then Exit Sub
        datareplicationid = replicateid
        datareplicationstep = 0
        datareplicationrunning = True
        If datareplicationtimer Is Nothing Then datareplicationtimer = New System.Threading.Timer(AddressOf datareplicationtimeout, Nothing, -1, -1)
        datareplicationtimer.Change(DATAREPLICATEINTERVAL, -1)
    End Sub

    ''' <summary>
    ''' Rows of the open run: data holds rows (AJoin level 1, at most DATAREPLICATEMAXROWS) of one
    ''' metadata table. tablecode 1: licence plates of list datacode (type 1 replaces the list);
    ''' tablecode 2: metadata of the device event source eventsourceid, each row AJoin level 0 of
    ''' data1, data2 and its UTC file time. The answer is data replicate result id ok|error;
    ''' datareplicationstep counts the rows the run took.
    ''' </summary>
    Private Sub handledatareplicatedatarows(ByVal replicateid As Integer, ByVal type As Short, ByVal rows As Integer, ByVal tablecode As Integer, ByVal eventsourceid As Integer, ByVal datacode As Integer, ByVal data As String)
        Dim items() As String = ASplit(1, data)
        Dim ok As Boolean = datareplicationrunning AndAlso replicateid = datareplicationid AndAlso rows = items.Length AndAlso rows <= DATAREPLICATEMAXROWS AndAlso (tablecode = 1 OrElse (tablecode = 2 AndAlso IsEventSourceDevice(eventsourceid)))
        Dim sourceserverid, deviceid As Short
        Dim source As DeviceSource

        If ok Then
            datareplicationtimer.Change(DATAREPLICATEINTERVAL, -1)
            ParseDeviceEventSource(eventsourceid, sourceserverid, deviceid, source)
            metadata.EnsureAtomicStart()
            If tablecode = 1 AndAlso type = 1 Then runparameterized(metadata, "DELETE FROM plate WHERE code=?", datacode)
            For Each item As String In items
                If tablecode = 1 Then
                    ok = ok And runparameterized(metadata, "INSERT INTO plate(plate,code) VALUES(?,?)", item, datacode)
                Else
                    Dim fields() As String = ASplit(0, item)
                    If fields.Length = 3 Then writemetadata(source, deviceid, fields(0), fields(1), cConvert.ToLong(fields(2))) Else ok = False
                End If
            Next
            metadata.EnsureAtomicStop()
            If ok Then datareplicationstep += rows
        End If
        administratorcommander.SendCommand(New String() {"data", "replicate", "result", cConvert.ToString(replicateid), If(ok, "ok", "error")}, 0, False, 0, False)
    End Sub

    Private Sub datareplicationtimeout(ByVal state As Object)
        If Not centrallock() Then Exit Sub
        stopdatareplication()
        centralunlock()
    End Sub

    Private Sub stopdatareplication()
        datareplicationrunning = False
        If datareplicationtimer IsNot Nothing Then datareplicationtimer.Change(-1, -1)
    End Sub
#End Region

End Class
