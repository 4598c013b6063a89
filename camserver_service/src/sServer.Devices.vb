Partial Public Class sServer

    ''' <summary>
    ''' Never set. The code names a device type's flag values through its fields
    ''' (cDeviceType.Analytics.crowded, cDeviceType.AUTHTYPE.NONE), and VB, being case-insensitive,
    ''' lets no type nest an enum beside a field of the same name. A member named as its type lets
    ''' such a name bind to the field's enum (only its constants are read, the field is never
    ''' evaluated) while cDeviceType.Brands and As cDeviceType still bind to the type.
    ''' </summary>
    Private Shared ReadOnly cDeviceType As cDeviceType

    ''' <summary>
    ''' Builds one device: its descriptor (with the backed-up counters of a reattach), media parser
    ''' and matrix channel, PTZ driver and tour when the device has PTZ, and for a local device its
    ''' motion, I/O, ping and event parsers and, for Axis, its edge storage; then applies the current
    ''' schedule (updatedevice), so the device works once this returns. Cluster devices take the
    ''' slots id + 200 and get media, matrix and PTZ only.
    ''' </summary>
    Private Sub attachdevice(ByVal devicerow As cServerDataSet.DEVICESRow, ByVal streamrow As cServerDataSet.STREAMSRow, ByVal audiodevicerow As cServerDataSet.DEVICESRow, ByVal audiodevicetype As cDeviceType, ByVal dynamicaddressrow As cServerDataSet.DYNAMICADDRESSRow, ByVal backup As cBackupDescriptor, ByVal cluster As Boolean)
        Dim deviceid As Short = CShort(devicerow.id + If(cluster, 200, 0))
        Dim devicetype As cDeviceType = getdevicetype(devicerow, cluster)

        basedevicedescriptors(deviceid - 1) = New cDeviceDescriptor(devicetype.brandid, deviceid, AddressOf ptzunlockdevicecallback)
        If backup IsNot Nothing Then setbackupdescriptor(basedevicedescriptors(deviceid - 1), backup)

        attachmainmediaparser(devicerow, streamrow, devicetype, audiodevicerow, audiodevicetype, dynamicaddressrow, cluster)
        attachmatrixchannel(devicerow, streamrow, cluster)
        If cConvert.ToInteger(devicerow("ptz")) > 0 Then
            attachptzdriver(devicerow, streamrow, devicetype, dynamicaddressrow, cluster)
            attachtour(devicerow, cluster)
        End If
        If Not cluster Then
            If devicetype.motiondetection <> Motiondetection.None Then attachmotionparser(devicerow, devicetype)
            attachioparser(devicerow, devicetype, dynamicaddressrow)
            attachipping(devicerow)
            attacheventparser(devicerow, devicetype, dynamicaddressrow)
            If devicetype.brandid = cDeviceType.Brands.axis Then
                baseedgestorage(deviceid - 1) = New cAxisEdgeStorage(serverid, devicerow.address, devicerow.username, devicerow.password, devicerow.usessl, deviceid, devicerow.port)
                baseedgestorage(deviceid - 1).timer = timer
            End If
        End If
        updatedevice(devicerow, devicetype, timer.GetDayIndex(), timer.GetQuarterIndex(), cluster)
    End Sub

    Private Sub detachedgestorage(ByVal deviceid As Short)
        If baseedgestorage(deviceid - 1) Is Nothing Then Return
        baseedgestorage(deviceid - 1).Close()
        baseedgestorage(deviceid - 1) = Nothing
    End Sub

    ''' <summary>
    ''' Attaches every device of DEVICES that has its stream 1, then applies the current schedule
    ''' (recording, motion, inputs, ping, LPR, analytics) as the quarter handler does. A device that
    ''' fails to attach is logged and left out; the others go on.
    ''' </summary>
    Private Sub attachbasedevices()
        attachdevices(serverdataset, False)
    End Sub

    ''' <summary>
    ''' Attaches the devices of dataset (the server's own, or a failed cluster peer's with cluster
    ''' True) that have their stream 1.
    ''' </summary>
    Private Sub attachdevices(ByVal dataset As cServerDataSet, ByVal cluster As Boolean)
        Dim streamrows() As cServerDataSet.STREAMSRow
        Dim audiorow As cServerDataSet.DEVICESRow
        Dim devicerow As cServerDataSet.DEVICESRow

        For i As Integer = 0 To dataset.DEVICES.Count - 1
            devicerow = dataset.DEVICES(i)
            streamrows = CType(dataset.STREAMS.Select("deviceid=" & cConvert.ToString(devicerow.id) & " AND streamid=1"), cServerDataSet.STREAMSRow())
            If UBound(streamrows) = -1 Then Continue For
            Try
                audiorow = getaudiodevicerow(devicerow, dataset)
                attachdevice(devicerow, streamrows(0), audiorow, getdevicetype(audiorow, cluster), getdynamicaddressrow(CShort(devicerow.id), dataset), Nothing, cluster)
            Catch ex As Exception
                writeloginfo(If(cluster, "Cluster device ", "Device ") & cConvert.ToString(devicerow.id) & " not attached: " & ex.Message, EventLogEntryType.Warning)
            End Try
        Next
        sendrecorderstates(-1, 0)
    End Sub

    Private Sub detachbasedevices()
        For i As Integer = 0 To serverdataset.DEVICES.Count - 1
            Dim deviceid As Short = CShort(serverdataset.DEVICES(i).id)
            If basedevicedescriptors(deviceid - 1) IsNot Nothing Then detachdevice(deviceid, True)
        Next
    End Sub

    ''' <summary>
    ''' Takes over the devices of the failed cluster peer in clusterdataset and starts their
    ''' recording.
    ''' </summary>
    Private Sub attachclusterdevices()
        attachdevices(clusterdataset, True)
    End Sub

    Private Sub detachclusterdevices(ByVal finalclose As Boolean)
        If clusterdataset Is Nothing Then Return
        For i As Integer = 0 To clusterdataset.DEVICES.Count - 1
            Dim deviceid As Short = CShort(clusterdataset.DEVICES(i).id + 200)
            If basedevicedescriptors(deviceid - 1) IsNot Nothing Then detachdevice(deviceid, finalclose)
        Next
    End Sub

    Private Sub detacheventhandletimers()
        For Each eventtimer As cEventTimer In eventhandletimers.Values
            RemoveHandler eventtimer.Elapsed, AddressOf eventhandletimerelapsedhandler
            eventtimer.Close()
        Next
        eventhandletimers.Clear()
    End Sub

    Private Sub detacheventsourcetimers()
        For Each eventtimer As cEventTimer In eventsourcetimers.Values
            RemoveHandler eventtimer.Elapsed, AddressOf eventsourcetimerelapsedhandler
            eventtimer.Close()
        Next
        eventsourcetimers.Clear()
    End Sub

End Class
