''' <summary>
''' Client commands of the dataset, device, system, LPR and camera groups whose handlers the
''' dispatcher (clientcommander_Command) calls.
''' </summary>
Partial Public Class sServer

    ''' <summary>
    ''' Device type of the program's own mobile camera: its address starts with "[atsm]", and its
    ''' video and audio come in over a connection of the Proxy group (clientmediareceivers).
    ''' </summary>
    Private Const MOBILECAMERATYPEID As Integer = 10001

#Region " Dataset "

    ''' <summary>
    ''' A client's logon and refresh: the server dataset, then this client's copy of the state
    ''' that changes without a dataset change. The fields are the client's and are not read.
    ''' </summary>
    Private Sub handledatasetgetserver(ByVal clientcontext As Short, ByVal logonstatus As String, ByVal ntevents As Short, ByVal ntpendingevents As Integer, ByVal uid As Long)
        sendserverdataset(clientcontext, "server")
    End Sub

    ''' <summary>
    ''' The same for a mobile client.
    ''' </summary>
    Private Sub handledatasetgetmserver(ByVal clientcontext As Short, ByVal macaddress As String, ByVal deviceid As Short, ByVal sensorindex As Integer, ByVal sensornumber As Integer, ByVal uid As Long)
        sendserverdataset(clientcontext, "mserver")
    End Sub

    Private Sub sendserverdataset(ByVal clientcontext As Short, ByVal kind As String)
        clientcommander.SendCommand(New String() {"dataset", "get", kind, cConvert.ToString(serverid), serverdataset.GetXml}, clientcontext, False, 0, False)
        sendtimezoneinfo(clientcontext)
        sendptzlocksall(clientcontext)
        sendrecorderstates(clientcontext, 0)
        sendlivestates(clientcontext, 0)
    End Sub

#End Region

#Region " Device "

    ''' <summary>
    ''' New address and credentials, then the device is reattached. The licence counts one device
    ''' per distinct address and port (see handledeviceadd): a change that takes a pair no other
    ''' device holds while another device keeps the old pair needs a free licence, else it is
    ''' refused.
    ''' </summary>
    Private Sub handledeviceupdateaddress(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal address As String, ByVal username As String, ByVal password As String)
        Dim rows As cServerDataSet.DEVICESRow() = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        Dim result As String = "error"

        If rows.Length > 0 Then
            Dim others As String = "' AND port=" & cConvert.ToString(rows(0).port) & " AND id<>" & cConvert.ToString(deviceid)
            If serverdataset.DEVICES.Select("address='" & address.Replace("'", "''") & others).Length = 0 _
                AndAlso serverdataset.DEVICES.Select("address='" & rows(0).address.Replace("'", "''") & others).Length > 0 _
                AndAlso cCommon.GetLicensedNumber(serverdataset) >= serverdevices Then
                result = "refused"
            Else
                runparameterized(serverdata, "UPDATE DEVICES SET address=?,username=?,password=? WHERE id=?", address, username, password, deviceid)
                refreshserverdataset("DEVICES", "id", "")
                clientcommander.SendCommandToAll(New String() {"device", "update", "address", cConvert.ToString(deviceid), address, username, password})
                result = "ok"
            End If
        End If
        clientcommander.SendCommand(New String() {"device", "update", "addressresult", cConvert.ToString(deviceid), result}, clientcontext, False, 0, False)

        If result = "ok" Then handledevicereattach(clientcontext, deviceid)
    End Sub

    ''' <summary>
    ''' The alternative recording rules of recorders 2 to 5 (DEVICERECORDINGRULE, read by
    ''' getrecordframerate) for a list of devices, then their record streams are set anew.
    ''' </summary>
    Private Sub handledeviceupdaterecordingrules(ByVal clientcontext As Short, ByVal deviceids As String, ByVal recordingruleid2 As Integer, ByVal recordingruleid3 As Integer, ByVal recordingruleid4 As Integer, ByVal recordingruleid5 As Integer)
        Dim deviceidlist As String = getdeviceidlist(deviceids)

        serverdata.EnsureAtomicStart()
        For Each id As String In deviceidlist.Split(","c)
            runparameterized(serverdata, "INSERT OR REPLACE INTO DEVICERECORDINGRULE(deviceid,recordingruleid2,recordingruleid3,recordingruleid4,recordingruleid5) VALUES(?,?,?,?,?)", cConvert.ToShort(id), recordingruleid2, recordingruleid3, recordingruleid4, recordingruleid5)
        Next
        serverdata.EnsureAtomicStop()
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")

        clientcommander.SendCommandToAll(New String() {"device", "update", "recordingrules", deviceids, cConvert.ToString(recordingruleid2), cConvert.ToString(recordingruleid3), cConvert.ToString(recordingruleid4), cConvert.ToString(recordingruleid5)})
        clientcommander.SendCommand(New String() {"device", "update", "recordingrulesresult", deviceids, "ok"}, clientcontext, False, 0, False)

        For Each devicerow As cServerDataSet.DEVICESRow In serverdataset.DEVICES.Select("id IN(" & deviceidlist & ")")
            managerecordstreams(devicerow, timer.GetDayIndex, timer.GetQuarterIndex, False, False)
        Next
        sendrecorderstates(-1, 0)
    End Sub

#End Region

#Region " Device - dynamic events "

    ''' <summary>
    ''' The events (topics) the camera's event service offers, each with the name of its source
    ''' and of its data parameter. sessionid comes back in the reply.
    ''' </summary>
    Private Sub handledevicedynamiceventload(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sessionid As Long)
        Dim sources As New List(Of String)

        If baseeventparsers(deviceid - 1) IsNot Nothing Then
            For Each source As cDynamicEventSource In baseeventparsers(deviceid - 1).GetDynamicSources()
                sources.Add(AJoin(0, source.fullname, String.Join(",", source.sourceparameters.Keys), String.Join(",", source.dataparameters.Keys)))
            Next
        End If
        clientcommander.SendCommand(New String() {"device", "dynamicevent", "load", cConvert.ToString(deviceid), cConvert.ToString(sessionid), AJoin(1, sources.ToArray())}, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' A DYNAMICEVENT row makes the camera's event of the given topic, whose source parameter
    ''' has the value source, the device's event source sourceid; data is the value of its data
    ''' parameter that means active, resettime the seconds after which the event ends.
    ''' </summary>
    Private Sub handledevicedynamiceventadd(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal name As String, ByVal topic As String, ByVal data As String, ByVal source As String, ByVal resettime As Integer)
        Dim ok As Boolean = runparameterized(serverdata, "INSERT INTO DYNAMICEVENT(deviceid,sourceid,name,topic,data,source,resettime) VALUES(?,?,?,?,?,?,?)", deviceid, sourceid, name, topic, data, source, resettime)
        dynamiceventresult(clientcontext, ok, New String() {"device", "dynamicevent", "add", cConvert.ToString(deviceid), cConvert.ToString(sourceid), name, topic, data, source, cConvert.ToString(resettime)})
    End Sub

    ''' <summary>
    ''' The topic and source stay; name, data and resettime change.
    ''' </summary>
    Private Sub handledevicedynamiceventupdate(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal name As String, ByVal data As String, ByVal resettime As Integer)
        Dim ok As Boolean = runparameterized(serverdata, "UPDATE DYNAMICEVENT SET name=?,data=?,resettime=? WHERE deviceid=? AND sourceid=?", name, data, resettime, deviceid, sourceid)
        dynamiceventresult(clientcontext, ok, New String() {"device", "dynamicevent", "update", cConvert.ToString(deviceid), cConvert.ToString(sourceid), name, data, cConvert.ToString(resettime)})
    End Sub

    ''' <summary>
    ''' clientdata is the client's own and not read.
    ''' </summary>
    Private Sub handledevicedynamiceventremove(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal clientdata As Integer)
        Dim ok As Boolean = runparameterized(serverdata, "DELETE FROM DYNAMICEVENT WHERE deviceid=? AND sourceid=?", deviceid, sourceid)
        dynamiceventresult(clientcontext, ok, New String() {"device", "dynamicevent", "remove", cConvert.ToString(deviceid), cConvert.ToString(sourceid)})
    End Sub

    ''' <summary>
    ''' After a change: the dataset is refreshed and the change broadcast, and the sender gets
    ''' device dynamicevent &lt;action&gt;result deviceid sourceid ok|error.
    ''' </summary>
    Private Sub dynamiceventresult(ByVal clientcontext As Short, ByVal ok As Boolean, ByVal change As String())
        If ok Then
            refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
            clientcommander.SendCommandToAll(change)
        End If
        clientcommander.SendCommand(New String() {"device", "dynamicevent", change(2) & "result", change(3), change(4), If(ok, "ok", "error")}, clientcontext, False, 0, False)
    End Sub

#End Region

#Region " System and LPR "

    ''' <summary>
    ''' A client reports the control code its licence was issued for. The licence holds only for
    ''' this machine's control code (getcontrolcode): any other code marks the licence as hacked,
    ''' and periodiclicensecheckaction then suspends live distribution. A matching code changes
    ''' nothing.
    ''' </summary>
    Private Sub handlesystemcode(ByVal clientcontext As Short, ByVal code As String)
        Dim valid As Boolean = (code = cConvert.ToString(atssystem.controlcode))

        If Not valid Then islicensehackednow = True
        clientcommander.SendCommand(New String() {"systemcode", If(valid, "ok", "error")}, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Changes the list entry oldcode/oldplate to newcode/newplate. As in
    ''' handleaddonlprplateadd, a plate may stand on one list only.
    ''' </summary>
    Private Sub handleaddonlprplateupdate(ByVal clientcontext As Short, ByVal newcode As Integer, ByVal newplate As String, ByVal oldcode As Integer, ByVal oldplate As String)
        Dim result As String = "error"

        If (newplate = oldplate OrElse readlicenseplatecode(newplate) <= 0) _
            AndAlso runparameterized(metadata, "UPDATE plate SET code=?,plate=? WHERE plate=? AND code=?", newcode, newplate, oldplate, oldcode) Then
            result = "ok"
        End If
        clientcommander.SendCommand(New String() {"addon", "lpr", "plate", "updateresult", result}, clientcontext, False, 0, False)
    End Sub

#End Region

#Region " Camera "

    ''' <summary>
    ''' A mobile camera asks for the id of its device, found by its address (the device's
    ''' "[atsm]..." address); 0 when there is none.
    ''' </summary>
    Private Sub handlecameraprepare(ByVal clientcontext As Short, ByVal address As String)
        Dim rows As cServerDataSet.DEVICESRow() = serverdataset.DEVICES.Select("devicetypeid=" & cConvert.ToString(MOBILECAMERATYPEID) & " AND address='" & address.Replace("'", "''") & "'")
        clientcommander.SendCommand(New String() {"camera", "prepareresult", address, If(rows.Length > 0, cConvert.ToString(rows(0).id), "0")}, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' The mobile camera hands its Proxy connection over as the source of the device's "video"
    ''' (cATEASMJPEGParser2) or "audio" (cNORTEVIOAudioParser); a connection opened before is
    ''' closed.
    ''' </summary>
    Private Sub handlecameraopen(ByVal clientcontext As Short, ByVal address As String, ByVal deviceid As Short, ByVal connectionid As Long, ByVal stream As String)
        Dim receiver As cTCPServerReceiver = Nothing
        Dim result As String = "error"

        If ismobilecamera(address, deviceid) Then
            clientmediahandle.WaitOne()
            If clientmediareceivers.TryGetValue(connectionid, receiver) Then clientmediareceivers.Remove(connectionid)
            clientmediahandle.Set()
        End If

        If receiver IsNot Nothing Then
            Dim video As priraren.cATEASMJPEGParser2 = TryCast(basemjpegparsers(deviceid - 1), priraren.cATEASMJPEGParser2)
            Dim audio As priraren.cNORTEVIOAudioParser = TryCast(baseaudioparsers(deviceid - 1), priraren.cNORTEVIOAudioParser)
            ' The matrix attaches the parser for its first viewer; here it is attached again only
            ' where the matrix holds it attached already.
            If stream = "video" AndAlso video IsNot Nothing Then
                video.Detach()
                video.SetReceiver(receiver)
                If basematrix.IsParserAttached(deviceid, False) Then video.Attach()
                result = "ok"
            ElseIf stream = "audio" AndAlso audio IsNot Nothing Then
                audio.Detach()
                audio.SetReceiver(receiver)
                If basematrix.IsParserAttached(deviceid, True) Then audio.Attach()
                result = "ok"
            Else
                receiver.Close()
            End If
        End If
        clientcommander.SendCommand(New String() {"camera", "openresult", address, cConvert.ToString(deviceid), cConvert.ToString(connectionid), result}, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' The mobile camera stops sending: the connections it opened are closed.
    ''' </summary>
    Private Sub handlecameraclose(ByVal clientcontext As Short, ByVal address As String, ByVal deviceid As Short)
        Dim valid As Boolean = ismobilecamera(address, deviceid)

        If valid Then
            Dim video As priraren.cATEASMJPEGParser2 = TryCast(basemjpegparsers(deviceid - 1), priraren.cATEASMJPEGParser2)
            Dim audio As priraren.cNORTEVIOAudioParser = TryCast(baseaudioparsers(deviceid - 1), priraren.cNORTEVIOAudioParser)
            If video IsNot Nothing Then
                video.Detach()
                video.SetReceiver(Nothing)
            End If
            If audio IsNot Nothing Then
                audio.Detach()
                audio.SetReceiver(Nothing)
            End If
        End If
        clientcommander.SendCommand(New String() {"camera", "closeresult", address, cConvert.ToString(deviceid), If(valid, "ok", "error")}, clientcontext, False, 0, False)
    End Sub

    Private Function ismobilecamera(ByVal address As String, ByVal deviceid As Short) As Boolean
        Return serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid) & " AND devicetypeid=" & cConvert.ToString(MOBILECAMERATYPEID) & " AND address='" & address.Replace("'", "''") & "'").Length > 0
    End Function

#End Region

End Class
