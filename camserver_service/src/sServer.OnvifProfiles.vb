' Runs asynchronous ONVIF media-service requests for profiles and video configurations, and turns
' each reply into database changes and client messages. Each starter takes a cAsyncONVIFParams
' state, hooks the matching completion event on its MediaBinding, starts the async call, then
' registers onviftimeoutcallback on the params' wait handle with ONVIFTIMEOUT. Each callback
' unhooks itself, disposes the binding and sets that wait handle. It then decides success from
' Cancelled, Error and Result, and for profiles also from cHTTPDetector.CheckProfile. Only after
' centrallock succeeds and checkdevicecontext accepts the device id does a callback touch
' DYNAMICPROFILE, refresh the cached dataset and notify clients. Changes are broadcast to all
' clients, while request results go only to the requesting client context, tagged with the request
' uuid.
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports System.Xml.Serialization
Imports dalvenia
Imports atscomm
Imports atscomm.mStrings
Imports atsasqlnet

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Rebuilds the device's DYNAMICPROFILE rows from the full list the device returned, then
    ''' broadcasts a refresh. Profile ids are the 1-based positions in the device reply, not a
    ''' counter. For example, with three profiles where the second fails CheckProfile, the kept
    ''' profiles get ids 1 and 3.
    ''' </summary>
    Private Sub onvifmediagetprofilescallback(ByVal sender As Object, ByVal e As GetProfilesCompletedEventArgs)
        Dim cname(4) As String
        Dim c As Short
        Dim sessionid As Integer
        Dim i, j As Integer
        Dim srcindex, pos, listindex As Integer
        Dim alreadyexists As Boolean
        Dim p As cAsyncONVIFParams
        Dim onvifmedia As MediaBinding
        Dim xprofiles As cDynamicProfile()
        Dim token As String()
        Dim name As String()

        Dim xdict As New Dictionary(Of String, Integer)

        onvifmedia = CType(sender, MediaBinding)
        ' The handler is removed and the binding disposed first, so each binding serves exactly
        ' one request and stays released whichever exit is taken below.
        RemoveHandler onvifmedia.GetProfilesCompleted, AddressOf onvifmediagetprofilescallback
        onvifmedia.Dispose()

        p = CType(e.UserState, cAsyncONVIFParams)
        If Not (p Is Nothing) Then
            ' Setting the handle completes the wait the starter registered, even when the reply is
            ' an error, so the timeout path does not also run for this request.
            p.waithandle.Set()
        End If

        ' Cancelled or faulted replies end here silently; this callback sends no error result to
        ' any client.
        If e.Cancelled Or (Not e.Error Is Nothing) Then Exit Sub

        ' Reading Result on failed event args throws, so the read is guarded even after the checks
        ' above.
        Try
            If e.Result Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        ' The rest runs only when centrallock succeeds, and each return path after this point
        ' calls centralunlock.
        If centrallock() = False Then Exit Sub
        c = p.deviceid
        ' c is the device id carried in the request parameters; work stops if checkdevicecontext
        ' refuses it.
        If checkdevicecontext(c) = False Then
            centralunlock()
            Exit Sub
        End If

        'nakopiruju vystup ON VIF dat do lokalnich promennych
        j = UBound(e.Result) + 1
        ' j is the number of profiles in the reply; xprofiles is sized for all of them and i
        ' counts only those kept.
        i = 0
        xprofiles = New cDynamicProfile(j - 1) {}
        For srcindex = 0 To j - 1
            'does alternate for partial profiles
            If cHTTPDetector.CheckProfile(e.Result(srcindex)) = True Then
                xprofiles(i) = New cDynamicProfile
                With xprofiles(i)
                    .id = srcindex + 1
                    .token = e.Result(srcindex).token
                    .name = e.Result(srcindex).Name
                End With
                i += 1
            End If
        Next
        ' Trims the array to the kept count. If no profile passes, i is 0, the array becomes
        ' empty, and both loops below do nothing.
        ReDim Preserve xprofiles(i - 1)

        'depopulate
        serverdata.EnsureAtomicStart()
        ' Every row of the device is first flagged removed=1, and the loop clears the flag for
        ' each profile still reported. Profiles the device no longer lists stay flagged rather
        ' than being deleted.
        serverdata.RunOnce("UPDATE DYNAMICPROFILE SET removed=1 WHERE deviceid=" & cConvert.ToString(c))

        For pos = 0 To UBound(xprofiles)
            sessionid = xprofiles(pos).id

            'test pre existence
            serverset = serverdata.RunResult("SELECT deviceid FROM DYNAMICPROFILE WHERE deviceid=" & cConvert.ToString(c) & " AND profileid=" & cConvert.ToString(sessionid))

            ' alreadyexists is True when the SELECT finds no row, so the True branch inserts a new
            ' row and the False branch updates the existing one.
            alreadyexists = (serverset.Read = False)

            If (alreadyexists = True) Then
                ' Single quotes in token and name are doubled so they stay inside the SQL string
                ' literals.
                serverdata.RunOnce("INSERT INTO DYNAMICPROFILE(deviceid,profileid,token,name,removed) VALUES(" & cConvert.ToString(c) & "," & cConvert.ToString(sessionid) & ",'" & xprofiles(pos).token.Replace("'", "''") & "','" & xprofiles(pos).name.Replace("'", "''") & "',0)")
            Else
                serverdata.RunOnce("UPDATE DYNAMICPROFILE SET token='" & xprofiles(pos).token.Replace("'", "''") & "',name='" & xprofiles(pos).name.Replace("'", "''") & "',removed=0 WHERE deviceid=" & cConvert.ToString(c) & " AND profileid=" & cConvert.ToString(sessionid))
            End If
        Next
        serverdata.EnsureAtomicStop()

        'prepare refresh command as lists
        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")

        ' token and name are parallel to xprofiles index for index, and i equals its length, so
        ' clients can pair tokens with names by position.
        ReDim token(i - 1)
        ReDim name(i - 1)
        For listindex = 0 To UBound(xprofiles)
            token(listindex) = xprofiles(listindex).token
            name(listindex) = xprofiles(listindex).name
        Next

        ' Broadcast fields are: command, action, device id, then the joined tokens and the joined
        ' names.
        cname(0) = "dynamicprofile"
        cname(1) = "refresh"
        cname(2) = cConvert.ToString(c)
        cname(3) = AJoin(0, token)
        cname(4) = AJoin(0, name)

        clientcommander.SendCommandToAll(cname)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Starts CreateProfile, passing userparams(0) and userparams(1) as its two arguments and p as
    ''' the user state returned in the callback.
    ''' </summary>
    Private Sub onvifmediacreateprofile(ByVal state As Object)
        Dim p As cAsyncONVIFParams
        Dim onvifmedia As MediaBinding

        p = CType(state, cAsyncONVIFParams)
        onvifmedia = p.onvifmedia
        AddHandler onvifmedia.CreateProfileCompleted, AddressOf onvifmediacreateprofilecallback
        Try
            ' If the call throws before going async, the callback is invoked directly with
            ' cancelled args. That path still disposes the binding and replies "error" to the
            ' requester, but no timeout wait is registered.
            onvifmedia.CreateProfileAsync(p.userparams(0), p.userparams(1), p)
        Catch ex As Exception
            Dim srddd As New CreateProfileCompletedEventArgs(Nothing, Nothing, True, p)
            onvifmediacreateprofilecallback(onvifmedia, srddd)
            Exit Sub
        End Try
        ' Registered only after the call has started; with executeOnlyOnce set, it fires once,
        ' either when the callback sets the handle or when ONVIFTIMEOUT elapses.
        ThreadPool.RegisterWaitForSingleObject(p.waithandle, AddressOf onviftimeoutcallback, p, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Unlike the GetProfiles callback, this one always sends a createresult to the requester once
    ''' the lock and device check pass, carrying "ok" or "error".
    ''' </summary>
    Private Sub onvifmediacreateprofilecallback(ByVal sender As Object, ByVal e As CreateProfileCompletedEventArgs)
        Dim cname(5) As String
        Dim c As Short
        Dim session As Integer
        Dim onvifmedia As MediaBinding
        Dim p As cAsyncONVIFParams
        Dim profile As Profile
        Dim ok As Boolean

        onvifmedia = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.CreateProfileCompleted, AddressOf onvifmediacreateprofilecallback
        onvifmedia.Dispose()

        p = CType(e.UserState, cAsyncONVIFParams)
        If Not (p Is Nothing) Then
            p.waithandle.Set()
        End If

        ok = True
        ' ok starts True and each failed check below clears it, so a single flag decides both the
        ' database work and the reply status.
        If e.Cancelled Or (Not e.Error Is Nothing) Then ok = False
        profile = Nothing
        If ok = True Then
            Try
                profile = e.Result
            Catch ex As Exception
                ok = False
            End Try
        End If
        ' does alternate for partial profiles
        If ok = True Then
            ' A profile that fails CheckProfile counts as a failure, so nothing is stored and the
            ' requester receives "error".
            If cHTTPDetector.CheckProfile(profile) = False Then ok = False
        End If

        If centrallock() = False Then Exit Sub

        c = p.deviceid
        If checkdevicecontext(c) = False Then
            centralunlock()
            Exit Sub
        End If

        If (ok = True) Then
            'novy profil - vyzaduje nove session id ....
            session = getnewvalue("DYNAMICPROFILE", "profileid", "deviceid=" & cConvert.ToString(c))

            serverdata.RunOnce("INSERT INTO DYNAMICPROFILE(deviceid,profileid,token,name,removed) VALUES(" & cConvert.ToString(c) & "," & cConvert.ToString(session) & ",'" & profile.token.Replace("'", "''") & "','" & profile.Name.Replace("'", "''") & "',0)")
            refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")

            'oznam klientum nove volby
            cname(0) = "dynamicprofile"
            cname(1) = "add"
            cname(2) = cConvert.ToString(c)
            cname(3) = cConvert.ToString(session)
            cname(4) = profile.token
            cname(5) = profile.Name
            clientcommander.SendCommandToAll(cname)
        End If

        'prepare callback
        cname = New String() {"dynamicprofile", "createresult", cConvert.ToString(p.deviceid), p.uuid, IIf(ok, "ok", "error")}
        clientcommander.SendCommand(cname, p.clientcontext, False, 0, False)
        centralunlock()
    End Sub


    ''' <summary>
    ''' Starts DeleteProfile for the token in userparams(0). The callback reuses the same token to
    ''' find the rows to delete.
    ''' </summary>
    Private Sub onvifmediadeleteprofile(ByVal state As Object)
        Dim p As cAsyncONVIFParams
        Dim onvifmedia As MediaBinding

        p = CType(state, cAsyncONVIFParams)
        onvifmedia = p.onvifmedia
        AddHandler onvifmedia.DeleteProfileCompleted, AddressOf onvifmediadeleteprofilecallback
        Try
            onvifmedia.DeleteProfileAsync(p.userparams(0), p)
        Catch ex As Exception
            ' Plain AsyncCompletedEventArgs marked cancelled routes a synchronous failure through
            ' the normal callback, which then replies "error".
            Dim srddd As New AsyncCompletedEventArgs(Nothing, True, p)
            onvifmediadeleteprofilecallback(onvifmedia, srddd)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(p.waithandle, AddressOf onviftimeoutcallback, p, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediadeleteprofilecallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim cname(3) As String
        Dim c As Short
        Dim onvifmedia As MediaBinding
        Dim p As cAsyncONVIFParams
        Dim ok As Boolean

        onvifmedia = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.DeleteProfileCompleted, AddressOf onvifmediadeleteprofilecallback
        onvifmedia.Dispose()

        p = CType(e.UserState, cAsyncONVIFParams)
        If Not (p Is Nothing) Then
            p.waithandle.Set()
        End If

        ok = True
        If e.Cancelled Or (Not e.Error Is Nothing) Then ok = False

        If centrallock() = False Then Exit Sub
        c = p.deviceid
        If checkdevicecontext(c) = False Then
            centralunlock()
            Exit Sub
        End If

        If ok = True Then
            ' Rows matching the token are deleted outright, unlike the GetProfiles refresh, which
            ' only flags missing profiles as removed.
            serverdata.RunOnce("DELETE FROM DYNAMICPROFILE WHERE deviceid=" & cConvert.ToString(c) & " AND token='" & p.userparams(0).Replace("'", "''") & "'")
            refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")

            cname(0) = "dynamicprofile"
            cname(1) = "remove"
            cname(2) = cConvert.ToString(c)
            ' The remove broadcast identifies the profile by token, not by profile id.
            cname(3) = p.userparams(0)
            clientcommander.SendCommandToAll(cname)
        End If

        'prepare callback
        cname = New String() {"dynamicprofile", "removeresult", cConvert.ToString(p.deviceid), p.uuid, IIf(ok, "ok", "error")}
        clientcommander.SendCommand(cname, p.clientcontext, False, 0, False)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Starts GetProfile for the single profile token in userparams(0).
    ''' </summary>
    Private Sub onvifmediagetprofile(ByVal state As Object)
        Dim p As cAsyncONVIFParams
        Dim onvifmedia As MediaBinding

        p = CType(state, cAsyncONVIFParams)
        onvifmedia = p.onvifmedia
        AddHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
        Try
            onvifmedia.GetProfileAsync(p.userparams(0), p)
        Catch ex As Exception
            Dim srddd As New GetProfileCompletedEventArgs(Nothing, Nothing, True, p)
            onvifmediagetprofilecallback(onvifmedia, srddd)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(p.waithandle, AddressOf onviftimeoutcallback, p, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediagetprofilecallback(ByVal sender As Object, ByVal e As GetProfileCompletedEventArgs)
        ' Fields 2 to 5 are filled before sending: device id, request uuid, status, and the
        ' profile as XML, which is empty on failure.
        Dim cname As String() = New String() {"dynamicprofile", "loadresult", "0", "", "", ""}
        Dim c As Short
        Dim onvifmedia As MediaBinding
        Dim p As cAsyncONVIFParams
        Dim profile As Profile
        Dim ok As Boolean

        Dim ser As XmlSerializer
        Dim sw As StringWriter

        onvifmedia = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
        onvifmedia.Dispose()

        p = CType(e.UserState, cAsyncONVIFParams)
        If Not (p Is Nothing) Then
            p.waithandle.Set()
        End If

        ok = True
        If e.Cancelled Or (Not e.Error Is Nothing) Then ok = False
        profile = Nothing
        If ok = True Then
            Try
                profile = e.Result
            Catch ex As Exception
                ok = False
            End Try
        End If
        ' does alternate for partial profiles
        If ok = True Then
            ' A profile that fails CheckProfile is reported as "error" with an empty XML field.
            If cHTTPDetector.CheckProfile(profile) = False Then ok = False
        End If

        If centrallock() = False Then Exit Sub
        c = p.deviceid
        If checkdevicecontext(c) = False Then
            centralunlock()
            Exit Sub
        End If

        If (ok = True) Then
            'export do XML string daneho profilu
            ser = New XmlSerializer(GetType(Profile))
            sw = New StringWriter

            ' xmlupdateattributes runs on the profile before serializing, so the XML reflects any
            ' changes it makes.
            xmlupdateattributes(profile)

            ' On a serialization exception the XML field is sent empty; ok is not changed here, so
            ' the status field still reads "ok".
            Try
                ser.Serialize(sw, profile)
                cname(5) = sw.ToString
            Catch ex As Exception
                cname(5) = ""
            End Try
            sw.Close()
        Else
            cname(5) = ""
        End If

        'prepare callback
        cname(2) = cConvert.ToString(p.deviceid)
        cname(3) = p.uuid
        cname(4) = IIf(ok, "ok", "error")
        clientcommander.SendCommand(cname, p.clientcontext, False, 0, False)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Starts GetCompatibleVideoSourceConfigurations for the profile token in userparams(0).
    ''' </summary>
    Private Sub onvifmediagetvideosourceconfigurations(ByVal state As Object)
        Dim p As cAsyncONVIFParams
        Dim onvifmedia As MediaBinding

        p = CType(state, cAsyncONVIFParams)
        onvifmedia = p.onvifmedia
        AddHandler onvifmedia.GetCompatibleVideoSourceConfigurationsCompleted, AddressOf onvifmediagetvideosourceconfigurationscallback
        Try
            onvifmedia.GetCompatibleVideoSourceConfigurationsAsync(p.userparams(0), p)
        Catch ex As Exception
            Dim ssr As New GetCompatibleVideoSourceConfigurationsCompletedEventArgs(Nothing, Nothing, True, p)
            onvifmediagetvideosourceconfigurationscallback(onvifmedia, ssr)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(p.waithandle, AddressOf onviftimeoutcallback, p, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediagetvideosourceconfigurationscallback(ByVal sender As Object, ByVal e As GetCompatibleVideoSourceConfigurationsCompletedEventArgs)
        ' listresult reply fields: device id, uuid, the profile token from the request, the
        ' command name, the status, and the joined XML of each configuration.
        Dim cname As String() = New String() {"dynamicprofile", "listresult", "1", "", "", "", "", ""}
        Dim c As Short
        Dim onvifmedia As MediaBinding
        Dim p As cAsyncONVIFParams
        Dim ok, error1 As Boolean
        Dim sourceconf As VideoSourceConfiguration()
        Dim sourceser As XmlSerializer
        Dim sub1 As StringWriter
        Dim sourceconffull As String() = New String() {}
        Dim i, n As Integer
        Dim sub2 As String

        onvifmedia = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetCompatibleVideoSourceConfigurationsCompleted, AddressOf onvifmediagetvideosourceconfigurationscallback
        onvifmedia.Dispose()

        p = CType(e.UserState, cAsyncONVIFParams)
        If Not (p Is Nothing) Then
            p.waithandle.Set()
        End If

        ok = True
        If e.Cancelled Or (Not e.Error Is Nothing) Then ok = False
        sourceconf = Nothing
        If ok = True Then
            Try
                sourceconf = e.Result
            Catch ex As Exception
                ok = False
            End Try
        End If
        ' A missing result counts as failure even when neither Cancelled nor Error is set.
        If (sourceconf Is Nothing) Then ok = False

        If centrallock() = False Then Exit Sub
        c = p.deviceid
        If checkdevicecontext(c) = False Then
            centralunlock()
            Exit Sub
        End If

        If (ok = True) Then
            'export do XML string daneho profilu
            n = UBound(sourceconf) + 1
            sourceser = New XmlSerializer(GetType(VideoSourceConfiguration))
            ReDim sourceconffull(n - 1)
            For i = 0 To n - 1
                sub1 = New StringWriter
                If (sourceconf(i) Is Nothing) = False Then _
                    xmlupdateattributes(sourceconf(i).AnyAttr)
                Try
                    sourceser.Serialize(sub1, sourceconf(i))
                    sourceconffull(i) = sub1.ToString
                Catch ex As Exception
                    error1 = True
                End Try
                sub1.Close()
            Next
        End If
        ' If any single entry fails to serialize, the whole list is discarded and an empty list is
        ' sent; ok is unaffected.
        If error1 = True Then ReDim sourceconffull(-1)
        sub2 = AJoin(1, sourceconffull)

        cname(2) = cConvert.ToString(p.deviceid)
        cname(3) = p.uuid
        ' Echoes the profile token from the request so the client knows which profile the list
        ' belongs to.
        cname(4) = p.userparams(0)
        cname(5) = p.commandname
        cname(6) = IIf(ok, "ok", "error")
        cname(7) = sub2

        'prepare callback
        clientcommander.SendCommand(cname, p.clientcontext, False, 0, False)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Lists every video source configuration on the device, with no profile filter. The callback
    ''' still reads userparams(0), so the request must carry at least one user parameter.
    ''' </summary>
    Private Sub onvifmediagetvideosourceconfigurationsall(ByVal state As Object)
        Dim p As cAsyncONVIFParams
        Dim onvifmedia As MediaBinding

        p = CType(state, cAsyncONVIFParams)
        onvifmedia = p.onvifmedia
        AddHandler onvifmedia.GetVideoSourceConfigurationsCompleted, AddressOf onvifmediagetvideosourceconfigurationsallcallback
        Try
            onvifmedia.GetVideoSourceConfigurationsAsync(p)
        Catch ex As Exception
            Dim ssr As New GetVideoSourceConfigurationsCompletedEventArgs(Nothing, Nothing, True, p)
            onvifmediagetvideosourceconfigurationsallcallback(onvifmedia, ssr)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(p.waithandle, AddressOf onviftimeoutcallback, p, ONVIFTIMEOUT, True)
    End Sub


    ''' <summary>
    ''' Does the same work as the compatible-configurations callback, but on the unfiltered list,
    ''' and reports the command name without its last three characters.
    ''' </summary>
    Private Sub onvifmediagetvideosourceconfigurationsallcallback(ByVal sender As Object, ByVal e As GetVideoSourceConfigurationsCompletedEventArgs)
        Dim cname As String() = New String() {"dynamicprofile", "listresult", "1", "", "", "", "", ""}
        Dim c As Short
        Dim onvifmedia As MediaBinding
        Dim p As cAsyncONVIFParams
        Dim ok, error1 As Boolean
        Dim sourceconf As VideoSourceConfiguration()
        Dim sourceser As XmlSerializer
        Dim sub1 As StringWriter
        Dim sourceconffull As String() = New String() {}
        Dim i, n As Integer
        Dim sub2 As String

        onvifmedia = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetVideoSourceConfigurationsCompleted, AddressOf onvifmediagetvideosourceconfigurationsallcallback
        onvifmedia.Dispose()

        p = CType(e.UserState, cAsyncONVIFParams)
        If Not (p Is Nothing) Then
            p.waithandle.Set()
        End If

        ok = True
        If e.Cancelled Or (Not e.Error Is Nothing) Then ok = False
        sourceconf = Nothing
        If ok = True Then
            Try
                sourceconf = e.Result
            Catch ex As Exception
                ok = False
            End Try
        End If
        If (sourceconf Is Nothing) Then ok = False

        If centrallock() = False Then Exit Sub
        c = p.deviceid
        If checkdevicecontext(c) = False Then
            centralunlock()
            Exit Sub
        End If

        If (ok = True) Then
            'export do XML string daneho profilu
            n = UBound(sourceconf) + 1
            sourceser = New XmlSerializer(GetType(VideoSourceConfiguration))
            ReDim sourceconffull(n - 1)
            For i = 0 To n - 1
                sub1 = New StringWriter
                If (sourceconf(i) Is Nothing) = False Then _
                    xmlupdateattributes(sourceconf(i).AnyAttr)
                Try
                    sourceser.Serialize(sub1, sourceconf(i))
                    sourceconffull(i) = sub1.ToString
                Catch ex As Exception
                    error1 = True
                End Try
                sub1.Close()
            Next
        End If
        If error1 = True Then ReDim sourceconffull(-1)
        sub2 = AJoin(1, sourceconffull)

        cname(2) = cConvert.ToString(p.deviceid)
        cname(3) = p.uuid
        cname(4) = p.userparams(0)
        'promazani najvysledni 3 znaky za "All" slovem
        cname(5) = p.commandname.Remove(p.commandname.Length - 3)
        cname(6) = IIf(ok, "ok", "error")
        cname(7) = sub2

        'prepare callback
        clientcommander.SendCommand(cname, p.clientcontext, False, 0, False)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Starts GetCompatibleVideoEncoderConfigurations for the profile token in userparams(0).
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurations(ByVal state As Object)
        Dim p As cAsyncONVIFParams
        Dim onvifmedia As MediaBinding

        p = CType(state, cAsyncONVIFParams)
        onvifmedia = p.onvifmedia
        AddHandler onvifmedia.GetCompatibleVideoEncoderConfigurationsCompleted, AddressOf onvifmediagetvideoencoderconfigurationscallback
        Try
            onvifmedia.GetCompatibleVideoEncoderConfigurationsAsync(p.userparams(0), p)
        Catch ex As Exception
            Dim ssr As New GetCompatibleVideoEncoderConfigurationsCompletedEventArgs(Nothing, Nothing, True, p)
            onvifmediagetvideoencoderconfigurationscallback(onvifmedia, ssr)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(p.waithandle, AddressOf onviftimeoutcallback, p, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Builds the same eight-field listresult reply as the video source callback, but with
    ''' VideoEncoderConfiguration entries; field 5, the command name, tells the client which list it
    ''' received.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationscallback(ByVal sender As Object, ByVal e As GetCompatibleVideoEncoderConfigurationsCompletedEventArgs)
        Dim cname As String() = New String() {"dynamicprofile", "listresult", "1", "", "", "", "", ""}
        Dim c As Short
        Dim onvifmedia As MediaBinding
        Dim p As cAsyncONVIFParams
        Dim ok, error1 As Boolean
        Dim sourceconf As VideoEncoderConfiguration()
        Dim sourceser As XmlSerializer
        Dim sub1 As StringWriter
        Dim sourceconffull As String() = New String() {}
        Dim i, n As Integer
        Dim sub2 As String

        onvifmedia = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetCompatibleVideoEncoderConfigurationsCompleted, AddressOf onvifmediagetvideoencoderconfigurationscallback
        onvifmedia.Dispose()

        p = CType(e.UserState, cAsyncONVIFParams)
        If Not (p Is Nothing) Then
            p.waithandle.Set()
        End If

        ok = True
        If e.Cancelled Or (Not e.Error Is Nothing) Then ok = False
        sourceconf = Nothing
        If ok = True Then
            Try
                sourceconf = e.Result
            Catch ex As Exception
                ok = False
            End Try
        End If
        If (sourceconf Is Nothing) Then ok = False

        If centrallock() = False Then Exit Sub
        c = p.deviceid
        If checkdevicecontext(c) = False Then
            centralunlock()
            Exit Sub
        End If

        If (ok = True) Then
            'export do XML string daneho profilu
            n = UBound(sourceconf) + 1
            ' One serializer for the encoder configuration type is reused for every entry in the
            ' loop.
            sourceser = New XmlSerializer(GetType(VideoEncoderConfiguration))
            ReDim sourceconffull(n - 1)
            For i = 0 To n - 1
                sub1 = New StringWriter
                If (sourceconf(i) Is Nothing) = False Then _
                    xmlupdateattributes(sourceconf(i).AnyAttr)
                Try
                    sourceser.Serialize(sub1, sourceconf(i))
                    sourceconffull(i) = sub1.ToString
                Catch ex As Exception
                    error1 = True
                End Try
                sub1.Close()
            Next
        End If
        ' As with source configurations, one failed entry empties the whole list while the status
        ' stays as ok decided.
        If error1 = True Then ReDim sourceconffull(-1)
        sub2 = AJoin(1, sourceconffull)

        cname(2) = cConvert.ToString(p.deviceid)
        cname(3) = p.uuid
        cname(4) = p.userparams(0)
        cname(5) = p.commandname
        cname(6) = IIf(ok, "ok", "error")
        cname(7) = sub2

        'prepare callback
        clientcommander.SendCommand(cname, p.clientcontext, False, 0, False)
        centralunlock()
    End Sub

End Class
