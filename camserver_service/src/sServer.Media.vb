''' <summary>
''' Client commands of live, recorded and edge media, bookmarks, media stores, storage and backup
''' tasks. Recorded media goes out on the client's media connection (recordersenderprovider), live
''' media on its matrix connection (basematrix), each named by the connection id the client got
''' when it connected. Times are UTC file times, as the recorder,
''' the edge storage and the bookmark rows hold them.
''' </summary>
Partial Public Class sServer

    ''' <summary>
    ''' Numbered statement that runparameterized prepares anew for each of the handlers' own SQL.
    ''' </summary>
    Private Const HANDLERQUERY As Integer = 300

    ''' <summary>
    ''' Runs sql on data with its ? marks bound to args in order.
    ''' </summary>
    Private Function runparameterized(ByVal data As cASQLData, ByVal sql As String, ByVal ParamArray args() As Object) As Boolean
        data.PrepareQuery(HANDLERQUERY, sql)
        Return data.RunOnce(HANDLERQUERY, args)
    End Function

#Region " Media "

    Private Function resolvemediasender(ByVal connectionid As Long) As cMediaSender
        Dim sendercontext As Integer
        Return recordersenderprovider.ResolveConnection(connectionid, sendercontext)
    End Function

    ''' <summary>
    ''' The first time a user with a record limit of recordlimit days may see: local midnight that
    ''' many days ago, counted as the recorder's Load counts it. 0 (no limit) for 0 or less.
    ''' </summary>
    Private Function getrecordlimitstamp(ByVal recordlimit As Integer) As Long
        If recordlimit <= 0 Then Return 0
        Return Date.Today.AddDays(-recordlimit).ToUniversalTime.ToFileTimeUtc
    End Function

    ''' <summary>
    ''' The recorder holding the device's media from timestamp on; recorder 0 when none does, as in
    ''' handlemedialoadevents, so that the load still ends with its end sample.
    ''' </summary>
    Private Function getloadrecorder(ByVal deviceid As Short, ByVal timestamp As Long) As cMediaRecorder
        Dim recorderid As Integer = getrecordercontext(deviceid, timestamp, False)
        If recorderid < 0 Then recorderid = 0
        Return recorders(recorderid)
    End Function

    ''' <summary>
    ''' One frame (and with ONLYAUDIO its audio) at or next to timestamp from the server recorder.
    ''' optimize, forward and options as cMediaRecorder.LoadSample takes them; the user's record
    ''' limit keeps the time within the days the user may see.
    ''' </summary>
    Private Sub handlemedialoadsample(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal optimize As Integer, ByVal forward As Integer, ByVal options As Integer, ByVal recordlimit As Integer)
        Dim sendercontext As Integer
        Dim mediasender As cMediaSender = recordersenderprovider.ResolveConnection(connectionid, sendercontext)
        If mediasender Is Nothing Then Exit Sub

        timestamp = Math.Max(timestamp, getrecordlimitstamp(recordlimit))
        ' With the cache, a time no recorder holds gives 255.
        Dim recorderid As Integer = getrecordercontext(deviceid, timestamp, True)
        If recorderid < 0 Or recorderid >= MAXRECORDERS Then Exit Sub
        recorders(recorderid).LoadSample(clientcontext, deviceid, timestamp, optimize, forward, mediasender, sendercontext, options)
    End Sub

    ''' <summary>
    ''' The same request from a mobile client, whose messages always carry the record limit.
    ''' </summary>
    Private Sub handlemedialoadsamplem(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal optimize As Integer, ByVal forward As Integer, ByVal options As Integer, ByVal recordlimit As Integer)
        handlemedialoadsample(clientcontext, deviceid, timestamp, connectionid, optimize, forward, options, recordlimit)
    End Sub

    ''' <summary>
    ''' Replay from the camera's edge storage at timestamp, in the given direction and speed.
    ''' </summary>
    Private Sub handlemedialoadsample2(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal replaydirection As Integer, ByVal speednumerator As Integer, ByVal speeddenominator As Integer, ByVal paused As Boolean, ByVal recordlimit As Integer)
        Dim mediasender As cMediaSender = resolvemediasender(connectionid)
        If mediasender Is Nothing OrElse baseedgestorage(deviceid - 1) Is Nothing Then Exit Sub
        baseedgestorage(deviceid - 1).LoadSample(clientcontext, deviceid, Math.Max(timestamp, getrecordlimitstamp(recordlimit)), connectionid, replaydirection, speednumerator, speeddenominator, paused, mediasender)
    End Sub

    ''' <summary>
    ''' Plays firststamp to laststamp from the server recorder (timelapse as mediatimelapse), ending
    ''' with an empty sample. clientdata1 and clientdata2 are the client's own and not read here.
    ''' </summary>
    Private Sub handlemediaload(ByVal clientcontext As Short, ByVal clientdata1 As Integer, ByVal clientdata2 As Integer, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal connectionid As Long, ByVal timelapse As Integer, ByVal recordlimit As Integer)
        Dim mediasender As cMediaSender = resolvemediasender(connectionid)
        If mediasender Is Nothing Then Exit Sub
        getloadrecorder(deviceid, firststamp).Load(clientcontext, deviceid, firststamp, laststamp, timelapse, mediasender, recordlimit)
    End Sub

    ''' <summary>
    ''' The same from the camera's edge storage, which has no time lapse.
    ''' </summary>
    Private Sub handlemediaload2(ByVal clientcontext As Short, ByVal clientdata1 As Integer, ByVal clientdata2 As Integer, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal connectionid As Long, ByVal timelapse As Integer, ByVal recordlimit As Integer)
        Dim mediasender As cMediaSender = resolvemediasender(connectionid)
        If mediasender Is Nothing OrElse baseedgestorage(deviceid - 1) Is Nothing Then Exit Sub
        baseedgestorage(deviceid - 1).Load(clientcontext, deviceid, firststamp, laststamp, connectionid, mediasender, recordlimit)
    End Sub

    ''' <summary>
    ''' One key frame every timeresolution seconds from firststamp to laststamp.
    ''' </summary>
    Private Sub handlemedialoadpreview(ByVal clientcontext As Short, ByVal clientdata1 As Integer, ByVal clientdata2 As Integer, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal timeresolution As Integer, ByVal connectionid As Long)
        Dim mediasender As cMediaSender = resolvemediasender(connectionid)
        If mediasender Is Nothing Then Exit Sub
        getloadrecorder(deviceid, firststamp).LoadPreview(clientcontext, deviceid, firststamp, laststamp, timeresolution, mediasender)
    End Sub

    ''' <summary>
    ''' A client's live view of a device through the matrix: stream 0 primary video, 1 secondary
    ''' video, 2 audio; framerate in frames a minute (0 every frame). multicast 0: unicast on the
    ''' client's matrix connection connectionid. multicast 1: the device's multicast group (sent
    ''' from MULTICASTSOURCEIP), opened by the first viewer and shared, counted under the client's
    ''' own id connectionid until media close or the client's disconnect; the reply then names the
    ''' group and port. clientdata is the client's own.
    ''' </summary>
    Private Sub handlemediaopen(ByVal clientcontext As Short, ByVal stream As Integer, ByVal multicast As Integer, ByVal deviceid As Short, ByVal connectionid As Long, ByVal clientdata As Integer, ByVal framerate As Integer)
        Dim reply As New List(Of String)(New String() {"media", "openresult", cConvert.ToString(deviceid), cConvert.ToString(connectionid), "error"})
        Dim dictionary As Dictionary(Of Long, Integer) = clientcommander.GetUserDictionary2(clientcontext)

        If deviceid >= 1 AndAlso deviceid <= basedevicedescriptors.Length AndAlso stream >= 0 AndAlso stream <= 2 AndAlso basematrix.IsChannelOpen(deviceid) Then
            If multicast = 0 Then
                basematrix.OpenUnicastStream(deviceid, connectionid, framerate / 60, stream)
                reply(4) = "ok"
            ElseIf dictionary IsNot Nothing AndAlso Not dictionary.ContainsKey(connectionid) Then
                dictionary.Add(connectionid, (deviceid - 1) * 3 + stream)
                With basedevicedescriptors(deviceid - 1)
                    Dim counter As Integer = Choose(stream + 1, .multicastprimarycounter, .multicastsecondarycounter, .multicastaudiocounter)
                    If counter = 0 Then basematrix.OpenMulticastStream(serverid, deviceid, framerate / 60, stream, keymulticastsourceip)
                    Select Case stream
                        Case 0 : .multicastprimarycounter += 1
                        Case 1 : .multicastsecondarycounter += 1
                        Case 2 : .multicastaudiocounter += 1
                    End Select
                End With
                reply(4) = "ok"
                reply.Add(cCommon.GetMulticastAddressesIPv4(serverid, deviceid)(stream))
                reply.Add(cConvert.ToString(atssystem.multicastmediaport + cCommon.GetMulticastPortOffset(deviceid, stream)))
            End If
        End If
        clientcommander.SendCommand(reply.ToArray(), clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Ends the client's multicast view connectionid (a unicast view ends when the client closes
    ''' its matrix connection); the group closes with its last viewer. The fields as in media open.
    ''' </summary>
    Private Sub handlemediaclose(ByVal clientcontext As Short, ByVal stream As Integer, ByVal multicast As Integer, ByVal deviceid As Short, ByVal connectionid As Long, ByVal clientdata As Integer)
        Dim dictionary As Dictionary(Of Long, Integer) = clientcommander.GetUserDictionary2(clientcontext)
        Dim found As Boolean = dictionary IsNot Nothing AndAlso dictionary.ContainsKey(connectionid)

        If found Then
            found = dictionary(connectionid) = (deviceid - 1) * 3 + stream
            If found Then
                dictionary.Remove(connectionid)
                multicastdecrementstreamcore(deviceid, stream)
            End If
        End If
        clientcommander.SendCommand(New String() {"media", "closeresult", cConvert.ToString(deviceid), cConvert.ToString(connectionid), If(found, "ok", "error")}, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Recording days of the cameras' edge storage. Each camera answers on its own; its rows
    ''' reach the client through edgemediastatshandler.
    ''' </summary>
    Private Sub handlemedialoadstats2(ByVal clientcontext As Short, ByVal deviceids As String, ByVal usercontext As Integer, ByVal sessionid As Long, ByVal recordlimits As String)
        Dim params As New cAsyncEdgeParams
        Dim storage As cAxisEdgeStorage

        params.usercontext = usercontext
        params.sessionid = sessionid
        params.recordlimits = recordlimits
        For Each id As String In getdeviceidlist(deviceids).Split(","c)
            storage = baseedgestorage(cConvert.ToShort(id) - 1)
            If storage Is Nothing Then Continue For
            ' Removing first keeps exactly one subscription per storage.
            RemoveHandler storage.MediaStats, AddressOf edgemediastatshandler
            AddHandler storage.MediaStats, AddressOf edgemediastatshandler
            storage.LoadStats(clientcontext, params)
        Next
    End Sub

    ''' <summary>
    ''' Rows of one camera's edge storage (day, deviceid and 24 hours of per-minute flags), sent
    ''' as media loadstats sends the recorder's.
    ''' </summary>
    Private Sub edgemediastatshandler(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal resultset As cASQLResultSet, ByVal userdata As Object, ByVal extended As Boolean)
        Dim params As cAsyncEdgeParams = TryCast(userdata, cAsyncEdgeParams)
        If params Is Nothing Then Exit Sub
        If Not centrallock() Then Exit Sub

        applyrecordlimits(resultset, params.recordlimits)
        resultset.SetTotalCount(resultset.RowCount)
        If clientcommander.ClientConnected(clientcontext) Then
            clientcommander.SendCommand(New String() {"media", "loadstats2", cConvert.ToString(params.usercontext), cConvert.ToString(params.sessionid), resultset.ToString, cConvert.ToString(extended)}, clientcontext, False, 0, False)
        End If

        centralunlock()
    End Sub

#End Region

#Region " Bookmarks "

    ''' <summary>
    ''' Bookmark ids stay unique over all recorders. The recorder refuses a time it holds no
    ''' recording for. usercontext is the client's own and comes back in the reply.
    ''' </summary>
    Private Sub handlebookmarkcreate(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal timestamp As Long, ByVal userinternalid As Integer, ByVal name As String, ByVal description As String, ByVal usercontext As Integer)
        Dim result As Integer = -1
        Dim recorderid As Integer = getrecordercontext(deviceid, timestamp, False)

        If recorderid >= 0 Then
            bookmarkid = Math.Max(bookmarkid + 1, recorders(recorderid).GetNewBookmarkId())
            result = recorders(recorderid).WriteBookmark(bookmarkid, deviceid, timestamp, userinternalid, name, description)
        End If

        If result = 0 Then
            clientcommander.SendCommandToAll(New String() {"bookmark", "create", cConvert.ToString(bookmarkid), cConvert.ToString(deviceid), cConvert.ToString(timestamp), cConvert.ToString(userinternalid), name, description})
        End If
        clientcommander.SendCommand(New String() {"bookmark", "createresult", cConvert.ToString(usercontext), cConvert.ToString(If(result = 0, bookmarkid, 0)), If(result = 0, "ok", "error")}, clientcontext, False, 0, False)
    End Sub

    Private Sub handlebookmarkdelete(ByVal clientcontext As Short, ByVal id As Long, ByVal deviceid As Short, ByVal timestamp As Long)
        Dim recorderid As Integer = getrecordercontext(deviceid, timestamp, False)

        If recorderid >= 0 Then
            recorders(recorderid).DeleteBookmark(id, deviceid, timestamp)
            clientcommander.SendCommandToAll(New String() {"bookmark", "delete", cConvert.ToString(id), cConvert.ToString(deviceid), cConvert.ToString(timestamp)})
        End If
        clientcommander.SendCommand(New String() {"bookmark", "deleteresult", cConvert.ToString(id), If(recorderid >= 0, "ok", "error")}, clientcontext, False, 0, False)
    End Sub

#End Region

#Region " Media stores and storage "

    ''' <summary>
    ''' A new store goes to the first recorder without one (a MEDIASTORES row of path EMPTY holds
    ''' no store). The reply carries CreateMediaStore's code (0 ok, -1 to -6), or -7 when every
    ''' recorder has a store.
    ''' </summary>
    Private Sub handlemediastorecreate(ByVal clientcontext As Short, ByVal path As String, ByVal size As Long, ByVal limit As Integer, ByVal encrypt As Boolean)
        Dim id As Integer
        Dim result As Integer = -7

        For id = 1 To MAXRECORDERS
            If serverdataset.MEDIASTORES.Select("id=" & cConvert.ToString(id) & " AND path<>'EMPTY'").Length = 0 Then Exit For
        Next
        If id <= MAXRECORDERS Then
            ' The recorder takes the store folder with a closing separator.
            If Not path.EndsWith(IO.Path.DirectorySeparatorChar) Then path &= IO.Path.DirectorySeparatorChar
            result = recorders(id - 1).CreateMediaStore(path, size, limit, encrypt)
        End If

        If result = 0 Then
            runparameterized(serverdata, "INSERT OR REPLACE INTO MEDIASTORES(id,path,size,medialimit) VALUES(?,?,?,?)", id, path, cConvert.ToString(size), limit)
            refreshserverdataset("MEDIASTORES", "id", "")
            clientcommander.SendCommandToAll(New String() {"mediastore", "create", cConvert.ToString(id), path, cConvert.ToString(size), cConvert.ToString(limit), cConvert.ToString(encrypt)})
        End If
        clientcommander.SendCommand(New String() {"mediastore", "createresult", cConvert.ToString(result)}, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' The reply carries UpdateMediaStore's code (0 ok, -1 to -3).
    ''' </summary>
    Private Sub handlemediastoreupdate(ByVal clientcontext As Short, ByVal id As Integer, ByVal size As Long, ByVal limit As Integer, ByVal encrypt As Boolean)
        Dim result As Integer = recorders(id - 1).UpdateMediaStore(size, limit, encrypt)

        If result = 0 Then
            runparameterized(serverdata, "UPDATE MEDIASTORES SET size=?,medialimit=? WHERE id=?", cConvert.ToString(size), limit, id)
            refreshserverdataset("MEDIASTORES", "id", "")
            clientcommander.SendCommandToAll(New String() {"mediastore", "update", cConvert.ToString(id), cConvert.ToString(size), cConvert.ToString(limit), cConvert.ToString(encrypt)})
        End If
        clientcommander.SendCommand(New String() {"mediastore", "updateresult", cConvert.ToString(result)}, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' The fixed drives a media store can be made on: name, total and free bytes each.
    ''' </summary>
    Private Sub handlestoragegetdrives(ByVal clientcontext As Short)
        Dim drives As New List(Of String)

        For Each drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
            If drive.DriveType = IO.DriveType.Fixed AndAlso drive.IsReady Then
                drives.Add(AJoin(0, drive.Name, cConvert.ToString(drive.TotalSize), cConvert.ToString(drive.AvailableFreeSpace)))
            End If
        Next
        clientcommander.SendCommand(New String() {"storage", "getdrives", AJoin(1, drives.ToArray())}, clientcontext, False, 0, False)
    End Sub

#End Region

#Region " Backup tasks "

    ''' <summary>
    ''' A task copies, every period seconds from taskstart on, downloadduration seconds of the
    ''' devices' media from downloadstart on (moved on by the time passed since taskstart) to
    ''' targetpath, from the server recorders (storage 0) or the cameras' edge storage; see
    ''' timeralarmhandler. taskpassword is kept as the client gives it, encrypted with
    ''' cCrypt.EncryptString, as cBackupTask reads it.
    ''' </summary>
    Private Sub handlebackuptaskcreate(ByVal clientcontext As Short, ByVal name As String, ByVal deviceids As String, ByVal targetpath As String, ByVal taskpassword As String, ByVal storage As Integer, ByVal taskstart As Date, ByVal period As Integer, ByVal downloadstart As Date, ByVal downloadduration As Integer, ByVal framerate As Integer, ByVal daylimit As Integer)
        savebackuptask(clientcontext, "create", getnewvalue("BACKUPTASK", "id"), name, deviceids, targetpath, taskpassword, storage, taskstart, period, downloadstart, downloadduration, framerate, daylimit)
    End Sub

    Private Sub handlebackuptaskupdate(ByVal clientcontext As Short, ByVal id As Integer, ByVal name As String, ByVal deviceids As String, ByVal targetpath As String, ByVal taskpassword As String, ByVal storage As Integer, ByVal taskstart As Date, ByVal period As Integer, ByVal downloadstart As Date, ByVal downloadduration As Integer, ByVal framerate As Integer, ByVal daylimit As Integer)
        savebackuptask(clientcontext, "update", id, name, deviceids, targetpath, taskpassword, storage, taskstart, period, downloadstart, downloadduration, framerate, daylimit)
    End Sub

    Private Sub savebackuptask(ByVal clientcontext As Short, ByVal action As String, ByVal id As Integer, ByVal name As String, ByVal deviceids As String, ByVal targetpath As String, ByVal taskpassword As String, ByVal storage As Integer, ByVal taskstart As Date, ByVal period As Integer, ByVal downloadstart As Date, ByVal downloadduration As Integer, ByVal framerate As Integer, ByVal daylimit As Integer)
        Dim sql As String

        deviceids = getdeviceidlist(deviceids)
        If action = "create" Then
            sql = "INSERT INTO BACKUPTASK(name,taskstart,downloadstart,deviceids,daylimit,targetpath,storage,taskpassword,downloadduration,framerate,period,id) VALUES(?,?,?,?,?,?,?,?,?,?,?,?)"
        Else
            sql = "UPDATE BACKUPTASK SET name=?,taskstart=?,downloadstart=?,deviceids=?,daylimit=?,targetpath=?,storage=?,taskpassword=?,downloadduration=?,framerate=?,period=? WHERE id=?"
        End If
        runparameterized(serverdata, sql, name, ASQLSaveDate(taskstart), ASQLSaveDate(downloadstart), deviceids, daylimit, targetpath, storage, taskpassword, downloadduration, framerate, period, id)
        refreshserverdataset("BACKUPTASK", "id", "")

        clientcommander.SendCommandToAll(New String() {"backuptask", action, cConvert.ToString(id), name, deviceids, targetpath, taskpassword, cConvert.ToString(storage), cConvert.ToString(taskstart), cConvert.ToString(period), cConvert.ToString(downloadstart), cConvert.ToString(downloadduration), cConvert.ToString(framerate), cConvert.ToString(daylimit)})
        clientcommander.SendCommand(New String() {"backuptask", action & "result", cConvert.ToString(id), "ok"}, clientcontext, False, 0, False)

        timer.InstallAlarm(BACKUPALARMOFFSET + id, taskstart, period)
    End Sub

    Private Sub handlebackuptaskremove(ByVal clientcontext As Short, ByVal id As Integer)
        runparameterized(serverdata, "DELETE FROM BACKUPTASK WHERE id=?", id)
        refreshserverdataset("BACKUPTASK", "id", "")

        clientcommander.SendCommandToAll(New String() {"backuptask", "remove", cConvert.ToString(id)})
        clientcommander.SendCommand(New String() {"backuptask", "removeresult", cConvert.ToString(id), "ok"}, clientcontext, False, 0, False)

        timer.RemoveAlarm(BACKUPALARMOFFSET + id)
    End Sub

#End Region

End Class
