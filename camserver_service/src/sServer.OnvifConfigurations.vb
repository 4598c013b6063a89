' Queries ONVIF devices for video encoder, audio source, audio encoder and PTZ configuration lists
' and sends each result back to the requesting client. Each query is a pair of methods. The start
' method takes a cAsyncONVIFParams state object, hooks the proxy's completion event, starts the
' async SOAP call and registers onviftimeoutcallback on the state's wait handle with ONVIFTIMEOUT.
' The matching callback unhooks and disposes the proxy, sets that handle, serializes each returned
' configuration to XML and sends a "dynamicprofile"/"listresult" command. The device check and the
' send both run while centrallock is held, and every callback path that takes the lock also
' releases it.
Imports System
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml.Serialization

Imports atsupdate
Imports atscomm

Imports dalvenia
Imports atstiming
Imports atsnet
Imports selrorex

Imports atsva

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Starts the request for every video encoder configuration on the device. asyncparams is
    ''' passed as the user state, so onvifmediagetvideoencoderconfigurationsallcallback can recover
    ''' the device, client and command from it.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationsall(ByVal state As Object)

        Dim asyncparams As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        Dim onvifmedia As MediaBinding = asyncparams.onvifmedia

        ' The handler must be attached before the async call starts, or a fast completion could be
        ' raised with no listener. The callback detaches it again.
        AddHandler onvifmedia.GetVideoEncoderConfigurationsCompleted, AddressOf Me.onvifmediagetvideoencoderconfigurationsallcallback

        Try
            ' A synchronous failure here never raises the completion event. The catch therefore
            ' builds a cancelled completion so the callback reports "error" to the client. It also
            ' skips the timeout registration, because no request is in flight.
            onvifmedia.GetVideoEncoderConfigurationsAsync(asyncparams)
        Catch ex As Exception
            onvifmediagetvideoencoderconfigurationsallcallback(onvifmedia, New GetVideoEncoderConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try

        ' The wait is registered for a single run. It fires either when the callback sets the wait
        ' handle or when ONVIFTIMEOUT elapses, whichever comes first.
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Turns a completed call into a client reply. It is also reached directly from the start
    ''' method, with a cancelled result, when the call could not be started.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationsallcallback(ByVal sender As Object, ByVal e As GetVideoEncoderConfigurationsCompletedEventArgs)

        Dim onvifmedia As MediaBinding = CType(sender, MediaBinding)
        ' Each start attaches one handler per call, and removing it here keeps attachments and
        ' detachments balanced before the proxy is disposed.
        RemoveHandler onvifmedia.GetVideoEncoderConfigurationsCompleted, AddressOf Me.onvifmediagetvideoencoderconfigurationsallcallback
        onvifmedia.Dispose()

        Dim asyncparams As cAsyncONVIFParams = CType(e.UserState, cAsyncONVIFParams)
        If asyncparams IsNot Nothing Then
            ' The handle is set before any result processing, so slow serialization or waiting for
            ' the lock does not count against ONVIFTIMEOUT.
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True

        ' Or, unlike OrElse, evaluates both sides; that has no effect here because both sides are
        ' plain property reads.
        If (e.Cancelled Or Not e.Error Is Nothing) Then
            success = False
        End If

        Dim onvifconfs() As VideoEncoderConfiguration = Nothing
        If success Then
            Try
                ' Result throws when the call failed or was cancelled, which the check above
                ' already rules out. The Try covers any remaining exception by marking the reply
                ' as an error.
                onvifconfs = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        ' A device that answers with no array at all is treated the same as a failed call.
        If onvifconfs Is Nothing Then
            success = False
        End If

        ' The list starts as a zero-length array, so a failed call produces an empty list field in
        ' the reply.
        Dim list(-1) As String

        ' The lock is taken only after the proxy is released and the handle set, so those steps
        ' never wait on it. If the lock cannot be taken, the callback returns without replying.
        If Not centrallock() Then Exit Sub

        Dim sdeviceid As Short = asyncparams.deviceid

        ' When the device context check fails, no reply is sent. The lock taken just above is
        ' released before leaving.
        If Not checkdevicecontext(sdeviceid) Then
            centralunlock()
            Exit Sub
        End If

        Dim numproblems As Integer = 0

        If success Then

            ' The element count comes from the upper bound. For three configurations, UBound is 2,
            ' j is 3 and list gets indexes 0 to 2. For an empty array, UBound is -1 and j is 0, so
            ' the loop never runs and "ok" is sent with no entries.
            Dim j As Integer = UBound(onvifconfs) + 1

            ' One serializer is built per reply and reused for every element, since all elements
            ' share one type.
            Dim xsonvifconfs As New XmlSerializer(GetType(VideoEncoderConfiguration))

            ReDim list((j - 1))

            For i As Integer = 0 To (j - 1)
                Dim strw As New StringWriter()
                If Not onvifconfs(i) Is Nothing Then
                    ' Null elements skip the attribute update but still go through Serialize; any
                    ' exception there only increments the problem count.
                    xmlupdateattributes(onvifconfs(i).AnyAttr)
                End If
                Try
                    xsonvifconfs.Serialize(strw, onvifconfs(i))
                    list(i) = strw.ToString()
                Catch ex As Exception
                    numproblems += 1
                End Try
                ' The writer is closed on every iteration, including after a serialization
                ' failure, because the Try wraps only the serialize step.
                strw.Close()
            Next i

        End If

        ' If one element fails to serialize, the whole list is emptied. success is set to False, so
        ' the client gets "error" with no entries rather than a partial list.
        If numproblems > 0 Then
            ReDim list((-1))
            success = False
        End If

        ' All XML documents are packed into the single last field of the reply.
        Dim strslist As String = atscomm.mStrings.AJoin(1, list)

        ' Dim str(7) gives eight fields, indexes 0 through 7.
        Dim str(7) As String

        str(0) = "dynamicprofile"
        str(1) = "listresult"

        ' Fields 2 to 4 echo the request's device id, its uuid and its first user parameter.
        str(2) = atscomm.cConvert.ToString(asyncparams.deviceid)

        str(3) = asyncparams.uuid
        str(4) = asyncparams.userparams(0)

        ' Drops the last three characters of the command name; for example, a 12-character name is
        ' sent as its first 9 characters. The name must have at least three characters, or Remove
        ' throws.
        str(5) = asyncparams.commandname.Remove(asyncparams.commandname.Length - 3)
        ' IIf evaluates both branches and returns Object, hence the CType to String.
        str(6) = CType(IIf(success, "ok", "error"), String)
        str(7) = strslist

        clientcommander.SendCommand(str, asyncparams.clientcontext, False, 0, False)

        ' Released only after SendCommand, so the device check and the reply happen under one hold
        ' of the lock.
        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts the compatible audio source query for the profile token in userparams(0). The same
    ''' token comes back in field 4 of the reply.
    ''' </summary>
    Private Sub onvifmediagetaudiosourceconfigurations(ByVal state As Object)

        Dim asyncparams As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        Dim onvifmedia As MediaBinding = asyncparams.onvifmedia

        AddHandler onvifmedia.GetCompatibleAudioSourceConfigurationsCompleted, AddressOf Me.onvifmediagetaudiosourceconfigurationscallback

        Try
            onvifmedia.GetCompatibleAudioSourceConfigurationsAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            ' As with the video request, a call that fails to start is reported through the
            ' callback as cancelled, and no timeout is registered.
            onvifmediagetaudiosourceconfigurationscallback(onvifmedia, New GetCompatibleAudioSourceConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Same processing as the video encoder callback, but for AudioSourceConfiguration, and the
    ''' command name is sent unchanged.
    ''' </summary>
    Private Sub onvifmediagetaudiosourceconfigurationscallback(ByVal sender As Object, ByVal e As GetCompatibleAudioSourceConfigurationsCompletedEventArgs)

        Dim onvifmedia As MediaBinding = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetCompatibleAudioSourceConfigurationsCompleted, AddressOf Me.onvifmediagetaudiosourceconfigurationscallback
        onvifmedia.Dispose()

        Dim asyncparams As cAsyncONVIFParams = CType(e.UserState, cAsyncONVIFParams)
        If asyncparams IsNot Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True

        If (e.Cancelled Or Not e.Error Is Nothing) Then
            success = False
        End If

        Dim onvifconfs() As AudioSourceConfiguration = Nothing
        If success Then
            Try
                onvifconfs = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If onvifconfs Is Nothing Then
            success = False
        End If

        Dim list(-1) As String

        If Not centrallock() Then Exit Sub

        Dim sdeviceid As Short = asyncparams.deviceid

        If Not checkdevicecontext(sdeviceid) Then
            centralunlock()
            Exit Sub
        End If

        Dim numproblems As Integer = 0

        If success Then

            Dim j As Integer = UBound(onvifconfs) + 1

            Dim xsonvifconfs As New XmlSerializer(GetType(AudioSourceConfiguration))

            ReDim list((j - 1))

            For i As Integer = 0 To (j - 1)
                Dim strw As New StringWriter()
                If Not onvifconfs(i) Is Nothing Then
                    xmlupdateattributes(onvifconfs(i).AnyAttr)
                End If
                Try
                    xsonvifconfs.Serialize(strw, onvifconfs(i))
                    list(i) = strw.ToString()
                Catch ex As Exception
                    numproblems += 1
                End Try
                strw.Close()
            Next i

        End If

        If numproblems > 0 Then
            ReDim list((-1))
            success = False
        End If

        Dim strslist As String = atscomm.mStrings.AJoin(1, list)

        Dim str(7) As String

        str(0) = "dynamicprofile"
        str(1) = "listresult"

        str(2) = atscomm.cConvert.ToString(asyncparams.deviceid)

        str(3) = asyncparams.uuid
        str(4) = asyncparams.userparams(0)

        ' Unlike the replies for the "all" queries, the command name is passed through without
        ' trimming.
        str(5) = asyncparams.commandname
        str(6) = CType(IIf(success, "ok", "error"), String)
        str(7) = strslist

        clientcommander.SendCommand(str, asyncparams.clientcontext, False, 0, False)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Requests every audio source configuration on the device, independent of any profile token.
    ''' </summary>
    Private Sub onvifmediagetaudiosourceconfigurationsall(ByVal state As Object)

        Dim asyncparams As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        Dim onvifmedia As MediaBinding = asyncparams.onvifmedia

        AddHandler onvifmedia.GetAudioSourceConfigurationsCompleted, AddressOf Me.onvifmediagetaudiosourceconfigurationsallcallback

        Try
            onvifmedia.GetAudioSourceConfigurationsAsync(asyncparams)
        Catch ex As Exception
            onvifmediagetaudiosourceconfigurationsallcallback(onvifmedia, New GetAudioSourceConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Same flow as the compatible audio source callback, except that it handles the
    ''' GetAudioSourceConfigurations event and trims three characters from the command name.
    ''' </summary>
    Private Sub onvifmediagetaudiosourceconfigurationsallcallback(ByVal sender As Object, ByVal e As GetAudioSourceConfigurationsCompletedEventArgs)

        Dim onvifmedia As MediaBinding = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetAudioSourceConfigurationsCompleted, AddressOf Me.onvifmediagetaudiosourceconfigurationsallcallback
        onvifmedia.Dispose()

        Dim asyncparams As cAsyncONVIFParams = CType(e.UserState, cAsyncONVIFParams)
        If asyncparams IsNot Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True

        If (e.Cancelled Or Not e.Error Is Nothing) Then
            success = False
        End If

        Dim onvifconfs() As AudioSourceConfiguration = Nothing
        If success Then
            Try
                onvifconfs = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If onvifconfs Is Nothing Then
            success = False
        End If

        Dim list(-1) As String

        If Not centrallock() Then Exit Sub

        Dim sdeviceid As Short = asyncparams.deviceid

        If Not checkdevicecontext(sdeviceid) Then
            centralunlock()
            Exit Sub
        End If

        Dim numproblems As Integer = 0

        If success Then

            Dim j As Integer = UBound(onvifconfs) + 1

            Dim xsonvifconfs As New XmlSerializer(GetType(AudioSourceConfiguration))

            ReDim list((j - 1))

            For i As Integer = 0 To (j - 1)
                Dim strw As New StringWriter()
                If Not onvifconfs(i) Is Nothing Then
                    xmlupdateattributes(onvifconfs(i).AnyAttr)
                End If
                Try
                    xsonvifconfs.Serialize(strw, onvifconfs(i))
                    list(i) = strw.ToString()
                Catch ex As Exception
                    numproblems += 1
                End Try
                strw.Close()
            Next i

        End If

        If numproblems > 0 Then
            ReDim list((-1))
            success = False
        End If

        Dim strslist As String = atscomm.mStrings.AJoin(1, list)

        Dim str(7) As String

        str(0) = "dynamicprofile"
        str(1) = "listresult"

        str(2) = atscomm.cConvert.ToString(asyncparams.deviceid)

        str(3) = asyncparams.uuid
        str(4) = asyncparams.userparams(0)

        ' Trimmed by three characters, the same as the video encoder "all" reply.
        str(5) = asyncparams.commandname.Remove(asyncparams.commandname.Length - 3)
        str(6) = CType(IIf(success, "ok", "error"), String)
        str(7) = strslist

        clientcommander.SendCommand(str, asyncparams.clientcontext, False, 0, False)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Asks for the audio encoder configurations compatible with the profile token in
    ''' userparams(0).
    ''' </summary>
    Private Sub onvifmediagetaudioencoderconfigurations(ByVal state As Object)

        Dim asyncparams As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        Dim onvifmedia As MediaBinding = asyncparams.onvifmedia

        AddHandler onvifmedia.GetCompatibleAudioEncoderConfigurationsCompleted, AddressOf Me.onvifmediagetaudioencoderconfigurationscallback

        Try
            onvifmedia.GetCompatibleAudioEncoderConfigurationsAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            onvifmediagetaudioencoderconfigurationscallback(onvifmedia, New GetCompatibleAudioEncoderConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Serializes AudioEncoderConfiguration results and returns the untrimmed command name in field
    ''' 5.
    ''' </summary>
    Private Sub onvifmediagetaudioencoderconfigurationscallback(ByVal sender As Object, ByVal e As GetCompatibleAudioEncoderConfigurationsCompletedEventArgs)

        Dim onvifmedia As MediaBinding = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetCompatibleAudioEncoderConfigurationsCompleted, AddressOf Me.onvifmediagetaudioencoderconfigurationscallback
        onvifmedia.Dispose()

        Dim asyncparams As cAsyncONVIFParams = CType(e.UserState, cAsyncONVIFParams)
        If asyncparams IsNot Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True

        If (e.Cancelled Or Not e.Error Is Nothing) Then
            success = False
        End If

        Dim onvifconfs() As AudioEncoderConfiguration = Nothing
        If success Then
            Try
                onvifconfs = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If onvifconfs Is Nothing Then
            success = False
        End If

        Dim list(-1) As String

        If Not centrallock() Then Exit Sub

        Dim sdeviceid As Short = asyncparams.deviceid

        If Not checkdevicecontext(sdeviceid) Then
            centralunlock()
            Exit Sub
        End If

        Dim numproblems As Integer = 0

        If success Then

            Dim j As Integer = UBound(onvifconfs) + 1

            Dim xsonvifconfs As New XmlSerializer(GetType(AudioEncoderConfiguration))

            ReDim list((j - 1))

            For i As Integer = 0 To (j - 1)
                Dim strw As New StringWriter()
                If Not onvifconfs(i) Is Nothing Then
                    xmlupdateattributes(onvifconfs(i).AnyAttr)
                End If
                Try
                    xsonvifconfs.Serialize(strw, onvifconfs(i))
                    list(i) = strw.ToString()
                Catch ex As Exception
                    numproblems += 1
                End Try
                strw.Close()
            Next i

        End If

        If numproblems > 0 Then
            ReDim list((-1))
            success = False
        End If

        Dim strslist As String = atscomm.mStrings.AJoin(1, list)

        Dim str(7) As String

        str(0) = "dynamicprofile"
        str(1) = "listresult"

        str(2) = atscomm.cConvert.ToString(asyncparams.deviceid)

        str(3) = asyncparams.uuid
        str(4) = asyncparams.userparams(0)

        str(5) = asyncparams.commandname
        str(6) = CType(IIf(success, "ok", "error"), String)
        str(7) = strslist

        clientcommander.SendCommand(str, asyncparams.clientcontext, False, 0, False)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Requests all audio encoder configurations of the device; the reply is built in
    ''' onvifmediagetaudioencoderconfigurationsallcallback.
    ''' </summary>
    Private Sub onvifmediagetaudioencoderconfigurationsall(ByVal state As Object)

        Dim asyncparams As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        Dim onvifmedia As MediaBinding = asyncparams.onvifmedia

        AddHandler onvifmedia.GetAudioEncoderConfigurationsCompleted, AddressOf Me.onvifmediagetaudioencoderconfigurationsallcallback

        Try
            onvifmedia.GetAudioEncoderConfigurationsAsync(asyncparams)
        Catch ex As Exception
            onvifmediagetaudioencoderconfigurationsallcallback(onvifmedia, New GetAudioEncoderConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Same as the compatible audio encoder callback, except that the command name is trimmed by
    ''' three characters.
    ''' </summary>
    Private Sub onvifmediagetaudioencoderconfigurationsallcallback(ByVal sender As Object, ByVal e As GetAudioEncoderConfigurationsCompletedEventArgs)

        Dim onvifmedia As MediaBinding = CType(sender, MediaBinding)
        RemoveHandler onvifmedia.GetAudioEncoderConfigurationsCompleted, AddressOf Me.onvifmediagetaudioencoderconfigurationsallcallback
        onvifmedia.Dispose()

        Dim asyncparams As cAsyncONVIFParams = CType(e.UserState, cAsyncONVIFParams)
        If asyncparams IsNot Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True

        If (e.Cancelled Or Not e.Error Is Nothing) Then
            success = False
        End If

        Dim onvifconfs() As AudioEncoderConfiguration = Nothing
        If success Then
            Try
                onvifconfs = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If onvifconfs Is Nothing Then
            success = False
        End If

        Dim list(-1) As String

        If Not centrallock() Then Exit Sub

        Dim sdeviceid As Short = asyncparams.deviceid

        If Not checkdevicecontext(sdeviceid) Then
            centralunlock()
            Exit Sub
        End If

        Dim numproblems As Integer = 0

        If success Then

            Dim j As Integer = UBound(onvifconfs) + 1

            Dim xsonvifconfs As New XmlSerializer(GetType(AudioEncoderConfiguration))

            ReDim list((j - 1))

            For i As Integer = 0 To (j - 1)
                Dim strw As New StringWriter()
                If Not onvifconfs(i) Is Nothing Then
                    xmlupdateattributes(onvifconfs(i).AnyAttr)
                End If
                Try
                    xsonvifconfs.Serialize(strw, onvifconfs(i))
                    list(i) = strw.ToString()
                Catch ex As Exception
                    numproblems += 1
                End Try
                strw.Close()
            Next i

        End If

        If numproblems > 0 Then
            ReDim list((-1))
            success = False
        End If

        Dim strslist As String = atscomm.mStrings.AJoin(1, list)

        Dim str(7) As String

        str(0) = "dynamicprofile"
        str(1) = "listresult"

        str(2) = atscomm.cConvert.ToString(asyncparams.deviceid)

        str(3) = asyncparams.uuid
        str(4) = asyncparams.userparams(0)

        str(5) = asyncparams.commandname.Remove(asyncparams.commandname.Length - 3)
        str(6) = CType(IIf(success, "ok", "error"), String)
        str(7) = strslist

        clientcommander.SendCommand(str, asyncparams.clientcontext, False, 0, False)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Start method for the PTZ proxy type. It shares onvifptzgetptzconfigurationscallback with the
    ''' PTZBinding variant below, since both raise GetConfigurationsCompleted with the same event
    ''' args type.
    ''' </summary>
    Private Sub onvifptzoldgetptzconfigurations(ByVal state As Object)

        Dim asyncparams As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        Dim onvifptzold As PTZ = asyncparams.onvifptzold

        AddHandler onvifptzold.GetConfigurationsCompleted, AddressOf Me.onvifptzgetptzconfigurationscallback

        Try
            onvifptzold.GetConfigurationsAsync(asyncparams)
        Catch ex As Exception
            ' The fallback passes the PTZ proxy itself as sender, so the shared callback detaches
            ' and disposes the right object.
            onvifptzgetptzconfigurationscallback(onvifptzold, New GetConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' PTZBinding counterpart of the start method above; only the proxy taken from asyncparams
    ''' differs.
    ''' </summary>
    Private Sub onvifptzgetptzconfigurations(ByVal state As Object)

        Dim asyncparams As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)

        Dim onvifptz As PTZBinding = asyncparams.onvifptz

        AddHandler onvifptz.GetConfigurationsCompleted, AddressOf Me.onvifptzgetptzconfigurationscallback

        Try
            onvifptz.GetConfigurationsAsync(asyncparams)
        Catch ex As Exception
            onvifptzgetptzconfigurationscallback(onvifptz, New GetConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Serves both PTZ start methods, so it must work out which proxy raised the event before it
    ''' can detach and dispose it.
    ''' </summary>
    Private Sub onvifptzgetptzconfigurationscallback(ByVal sender As Object, ByVal e As GetConfigurationsCompletedEventArgs)

        ' Any sender that is not a PTZ is cast to PTZBinding. A sender of a third type makes that
        ' cast throw before the wait handle is set.
        If TypeOf (sender) Is PTZ Then
            Dim onvifptzold As PTZ = CType(sender, PTZ)
            RemoveHandler onvifptzold.GetConfigurationsCompleted, AddressOf Me.onvifptzgetptzconfigurationscallback
            onvifptzold.Dispose()
        Else
            Dim onvifptz As PTZBinding = CType(sender, PTZBinding)
            RemoveHandler onvifptz.GetConfigurationsCompleted, AddressOf Me.onvifptzgetptzconfigurationscallback
            onvifptz.Dispose()
        End If

        Dim asyncparams As cAsyncONVIFParams = CType(e.UserState, cAsyncONVIFParams)
        If asyncparams IsNot Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True

        If (e.Cancelled Or Not e.Error Is Nothing) Then
            success = False
        End If

        Dim onvifconfs() As PTZConfiguration = Nothing
        If success Then
            Try
                onvifconfs = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If onvifconfs Is Nothing Then
            success = False
        End If

        Dim list(-1) As String

        If Not centrallock() Then Exit Sub

        Dim sdeviceid As Short = asyncparams.deviceid

        If Not checkdevicecontext(sdeviceid) Then
            centralunlock()
            Exit Sub
        End If

        Dim numproblems As Integer = 0

        If success Then

            Dim j As Integer = UBound(onvifconfs) + 1

            ' Each PTZConfiguration becomes one entry in the list, and field 5 carries the command
            ' name unchanged.
            Dim xsonvifconfs As New XmlSerializer(GetType(PTZConfiguration))

            ReDim list((j - 1))

            For i As Integer = 0 To (j - 1)
                Dim strw As New StringWriter()
                If Not onvifconfs(i) Is Nothing Then
                    xmlupdateattributes(onvifconfs(i).AnyAttr)
                End If
                Try
                    xsonvifconfs.Serialize(strw, onvifconfs(i))
                    list(i) = strw.ToString()
                Catch ex As Exception
                    numproblems += 1
                End Try
                strw.Close()
            Next i

        End If

        If numproblems > 0 Then
            ReDim list((-1))
            success = False
        End If

        Dim strslist As String = atscomm.mStrings.AJoin(1, list)

        Dim str(7) As String

        str(0) = "dynamicprofile"
        str(1) = "listresult"

        str(2) = atscomm.cConvert.ToString(asyncparams.deviceid)

        str(3) = asyncparams.uuid
        str(4) = asyncparams.userparams(0)

        str(5) = asyncparams.commandname
        str(6) = CType(IIf(success, "ok", "error"), String)
        str(7) = strslist

        clientcommander.SendCommand(str, asyncparams.clientcontext, False, 0, False)

        centralunlock()

    End Sub

End Class
