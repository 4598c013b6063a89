' Runs ONVIF media-service requests for web clients: listing video analytics configurations, and
' adding or removing configurations on a media profile. Each request has a starter and a
' completion handler. The starter takes its cAsyncONVIFParams as an untyped state object, hooks a
' completion handler on the MediaBinding, starts the asynchronous call with the params as user
' state, and arms a timeout wait on params.waithandle. The two list handlers dispose the binding,
' signal the wait handle and serialize the returned configurations to XML. Under the central lock,
' and only while the device context still holds, they send a "listresult" reply to the client
' context. The add and remove handlers unhook themselves and pass everything else on to
' onvifmediaupdateconfigurationentitycommoncallback.
#Const CDEBUG = True
#Const PROFILE = False
#Const PROFILEMSG = False
#Const PROFILEONVIF = False
#Const PROFILEDB = False
#Const PROFILEEVENTS = False

Imports System.ServiceProcess

Imports System.Threading
Imports System.Web
Imports System.IO
Imports System.ComponentModel
Imports System.Data.SqlClient

Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Addressing
Imports Microsoft.Web.Services3.Ws.Discovery
Imports Microsoft.Web.Services3.Messaging

Imports atscomm
Imports atsupdate
Imports priraren
Imports atsnet
Imports selrorex
Imports atsasqlnet
Imports zalvatra
Imports atspoller
Imports atstiming
Imports dalvenia

Imports atsnet.cSharedMem


Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


#Region "ONVIF - Compatible VideoAnalytics Configurations for webclients"


    ''' <summary>
    ''' Starts the query for analytics configurations compatible with the item whose token is in
    ''' params.userparams(0). The params object must already carry a live MediaBinding and a wait
    ''' handle.
    ''' </summary>
    Private Sub onvifmediagetvideoanalyticsconfigurations(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.GetCompatibleVideoAnalyticsConfigurationsCompleted, AddressOf onvifmediagetvideoanalyticsconfigurationscallback

        ' The handler is attached before the call is started, so a completion that arrives at once
        ' still finds it.
        Try
            ' params travels as the user state and comes back as e.UserState, which is how the
            ' callback finds the device, client and command again.
            onvifmedia.GetCompatibleVideoAnalyticsConfigurationsAsync(params.userparams(0), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New GetCompatibleVideoAnalyticsConfigurationsCompletedEventArgs(Nothing, Nothing, True, params)
            ' A call that fails to start is reported through the normal callback with Cancelled
            ' set, so the client still gets an "error" reply. Exit Sub skips the timeout
            ' registration because no completion will follow.
            onvifmediagetvideoanalyticsconfigurationscallback(onvifmedia, ev)
            Exit Sub
        End Try

        ' onviftimeoutcallback runs once, either when the callback sets the handle or after
        ' ONVIFTIMEOUT. If the call has already finished, the handle is already set and the wait
        ' ends at once instead of running to the timeout.
        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub



    ''' <summary>
    ''' Turns the device's answer into a client reply. The same code also runs synchronously from
    ''' the starter's Catch block with forced, cancelled event args.
    ''' </summary>
    Private Sub onvifmediagetvideoanalyticsconfigurationscallback(ByVal sender As Object, ByVal e As dalvenia.GetCompatibleVideoAnalyticsConfigurationsCompletedEventArgs)

        Dim onvifmedia As dalvenia.MediaBinding = sender
        ' The binding is used for this one request only, so it is unhooked and disposed before the
        ' result is even inspected.
        RemoveHandler onvifmedia.GetCompatibleVideoAnalyticsConfigurationsCompleted, AddressOf onvifmediagetvideoanalyticsconfigurationscallback
        onvifmedia.Dispose()

        Dim params As cAsyncONVIFParams = e.UserState
        ' Signalling here ends the timeout wait registered by the starter. It is done before
        ' taking the central lock, so a slow lock does not push the wait into a timeout.
        If Not IsNothing(params) Then params.waithandle.Set()

        Dim commandresult As Boolean = True
        ' Cancelled or failed calls count as failures without touching e.Result.
        If e.Cancelled Or Not e.Error Is Nothing Then commandresult = False
        Dim result As dalvenia.VideoAnalyticsConfiguration() = Nothing
        Dim serviceproblem As Boolean
        Dim resultstrings As String() = New String() {}
        Dim count As Integer
        If commandresult Then
            Try
                ' Result on generated completion args throws when the call failed or was
                ' cancelled, so reading it is guarded and any exception becomes a failure.
                result = e.Result
            Catch ex As Exception
                commandresult = False
            End Try
        End If
        ' A successful call with no array is also treated as a failure, which keeps the UBound
        ' call below from running on Nothing.
        If result Is Nothing Then commandresult = False

        ' If the lock can't be taken, the method returns without replying to the client. There is
        ' nothing to unlock on that path.
        If Not centrallock() Then Exit Sub

        ' check current device and context
        Dim deviceid As Short = params.deviceid
        ' Answers for a device that is no longer the current context are dropped silently, but the
        ' lock taken above must still be released.
        If Not checkdevicecontext(deviceid) Then
            centralunlock()
            Exit Sub
        End If

        ' parse/output results
        If commandresult Then
            ' An empty array has UBound -1, so count is 0 and the loop below does not run. Three
            ' configurations give UBound 2 and a count of 3.
            count = UBound(result) + 1
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(dalvenia.VideoAnalyticsConfiguration))
            ' Sizes the output to one string per configuration. With count 0 it becomes ReDim
            ' resultstrings(-1), an empty array.
            ReDim Preserve resultstrings(count - 1)
            For i = 0 To count - 1
                Dim sww As New StringWriter
                ' The extra attributes are adjusted in place before serialization. Nothing entries
                ' are skipped here but are still handed to the serializer.
                If Not IsNothing(result(i)) Then xmlupdateattributes(result(i).AnyAttr)
                Try
                    serializer.Serialize(sww, result(i))
                    resultstrings(i) = sww.ToString()
                Catch ex As Exception
                    ' Any one failed serialization marks the whole batch. The loop keeps going,
                    ' and each StringWriter is still closed in Finally.
                    serviceproblem = True
                Finally
                    sww.Close()
                End Try
            Next
        End If
        ' One bad item empties the whole list, while the status field stays "ok" if the call
        ' itself succeeded.
        If serviceproblem Then ReDim resultstrings(-1)

        ' The list is flattened into the single last field of the reply with AJoin, using 1 as its
        ' first argument.
        Dim retstr As String = mStrings.AJoin(1, resultstrings)

        ' Reply layout, eight fields: message kind, subtype, device id, request uuid, the token
        ' echoed back, command name, status, payload.
        Dim senddata(7) As String
        senddata(0) = "dynamicprofile"
        senddata(1) = "listresult"
        senddata(2) = cConvert.ToString(params.deviceid)
        senddata(3) = params.uuid
        senddata(4) = params.userparams(0)
        senddata(5) = params.commandname
        ' The status word depends only on the call outcome, not on serviceproblem.
        senddata(6) = IIf(commandresult, "ok", "error")
        senddata(7) = retstr

        ' The send happens while the central lock is still held. The lock is released only after
        ' the reply is queued.
        clientcommander.SendCommand(senddata, params.clientcontext, False, 0, False)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts the query for every analytics configuration on the device. It uses the same params
    ''' contract and timeout pattern as the compatible-configurations starter above.
    ''' </summary>
    Private Sub onvifmediagetvideoanalyticsconfigurationsall(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.GetVideoAnalyticsConfigurationsCompleted, AddressOf onvifmediagetvideoanalyticsconfigurationsallcallback

        Try
            ' This call takes no token, so only params is passed, as user state.
            onvifmedia.GetVideoAnalyticsConfigurationsAsync(params)
        Catch e As Exception

            ' force result callback
            Dim ev As New GetVideoAnalyticsConfigurationsCompletedEventArgs(Nothing, Nothing, True, params)
            ' As with the other starters, a failed start is turned into a cancelled completion and
            ' the timeout is not armed.
            onvifmediagetvideoanalyticsconfigurationsallcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ' The timeout wait is armed only after the call has started successfully.
        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub



    ''' <summary>
    ''' Behaves the same as onvifmediagetvideoanalyticsconfigurationscallback in locking,
    ''' serialization and the failure rules. It differs only in how the command name field of the
    ''' reply is built.
    ''' </summary>
    Private Sub onvifmediagetvideoanalyticsconfigurationsallcallback(ByVal sender As Object, ByVal e As dalvenia.GetVideoAnalyticsConfigurationsCompletedEventArgs)

        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.GetVideoAnalyticsConfigurationsCompleted, AddressOf onvifmediagetvideoanalyticsconfigurationsallcallback
        onvifmedia.Dispose()

        Dim params As cAsyncONVIFParams = e.UserState
        If Not IsNothing(params) Then params.waithandle.Set()

        Dim commandresult As Boolean = True
        If e.Cancelled Or Not e.Error Is Nothing Then commandresult = False
        Dim result As dalvenia.VideoAnalyticsConfiguration() = Nothing
        Dim serviceproblem As Boolean
        Dim resultstrings As String() = New String() {}
        Dim count As Integer
        If commandresult Then
            Try
                result = e.Result
            Catch ex As Exception
                commandresult = False
            End Try
        End If
        ' A missing array counts as a failure here too, which guards the UBound call further down.
        If result Is Nothing Then commandresult = False

        If Not centrallock() Then Exit Sub

        ' check current device and context
        Dim deviceid As Short = params.deviceid
        If Not checkdevicecontext(deviceid) Then
            centralunlock()
            Exit Sub
        End If

        ' parse/output results
        If commandresult Then
            count = UBound(result) + 1
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(dalvenia.VideoAnalyticsConfiguration))
            ReDim Preserve resultstrings(count - 1)
            For i = 0 To count - 1
                Dim sww As New StringWriter
                If Not IsNothing(result(i)) Then xmlupdateattributes(result(i).AnyAttr)
                Try
                    serializer.Serialize(sww, result(i))
                    resultstrings(i) = sww.ToString()
                Catch ex As Exception
                    serviceproblem = True
                Finally
                    sww.Close()
                End Try
            Next
        End If
        ' A single failed serialization discards the whole list, as in the compatible-list
        ' handler.
        If serviceproblem Then ReDim resultstrings(-1)

        Dim retstr As String = mStrings.AJoin(1, resultstrings)

        Dim senddata(7) As String
        senddata(0) = "dynamicprofile"
        senddata(1) = "listresult"
        senddata(2) = cConvert.ToString(params.deviceid)
        senddata(3) = params.uuid
        ' userparams(0) is echoed back even though the query did not use it, so the caller must
        ' still supply at least one user parameter.
        senddata(4) = params.userparams(0)
        ' The last three characters of the command name are dropped, so a name of ten characters
        ' is sent as its first seven. A name shorter than three characters makes Remove throw
        ' inside the lock.
        senddata(5) = params.commandname.Remove(params.commandname.Length - 3)
        senddata(6) = IIf(commandresult, "ok", "error")
        senddata(7) = retstr

        ' The reply goes to the client context that issued the request and is sent before the lock
        ' is released.
        clientcommander.SendCommand(senddata, params.clientcontext, False, 0, False)

        centralunlock()

    End Sub

#End Region


#Region "ONVIF - Configuration management"

    ''' <summary>
    ''' Adds a video source configuration to a profile. The wait handle, timeout and forced-failure
    ''' handling follow the same pattern as the list starters.
    ''' </summary>
    Private Sub onvifmediaaddvideosourceconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.AddVideoSourceConfigurationCompleted, AddressOf onvifmediaaddvideosourceconfigurationcallback

        Try
            ' In the ONVIF media service, the first argument is the profile token and the second
            ' is the configuration token.
            onvifmedia.AddVideoSourceConfigurationAsync(params.userparams(0), params.userparams(1), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' Add and remove calls return no data, so plain AsyncCompletedEventArgs with Cancelled
            ' set stands in for the failed start.
            onvifmediaaddvideosourceconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ' Timeout handling is the same as for the list queries and is skipped when the call failed
        ' to start.
        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Unhooks this handler so the binding can't call it again. Disposal, signalling and the reply
    ''' are all left to the shared handler.
    ''' </summary>
    Private Sub onvifmediaaddvideosourceconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.AddVideoSourceConfigurationCompleted, AddressOf onvifmediaaddvideosourceconfigurationcallback

        ' All add and remove completions go through this one routine, so a change to reply
        ' handling belongs there rather than in each handler.
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Removes the video source configuration from a profile. In ONVIF the remove call needs only
    ''' the profile token, so only userparams(0) is read.
    ''' </summary>
    Private Sub onvifmediaremovevideosourceconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.RemoveVideoSourceConfigurationCompleted, AddressOf onvifmediaremovevideosourceconfigurationcallback

        Try
            onvifmedia.RemoveVideoSourceConfigurationAsync(params.userparams(0), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' The failed start is reported the same way as a completed failure and skips the
            ' timeout wait.
            onvifmediaremovevideosourceconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)

    End Sub

    Private Sub onvifmediaremovevideosourceconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.RemoveVideoSourceConfigurationCompleted, AddressOf onvifmediaremovevideosourceconfigurationcallback

        ' The result is passed on unchanged, with the binding as sender.
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub

    ''' <summary>
    ''' Adds a video encoder configuration. It follows the same two-token add pattern as the video
    ''' source starter.
    ''' </summary>
    Private Sub onvifmediaaddvideoencoderconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.AddVideoEncoderConfigurationCompleted, AddressOf onvifmediaaddvideoencoderconfigurationcallback

        Try
            ' The profile token and encoder configuration token come from the first two user
            ' parameters, so the caller must supply both.
            onvifmedia.AddVideoEncoderConfigurationAsync(params.userparams(0), params.userparams(1), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' The forced cancelled completion goes through this file's own handler, so the event
            ' is unhooked before the shared handler runs.
            onvifmediaaddvideoencoderconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Only unhooking is done here. The shared handler owns the rest of the completion.
    ''' </summary>
    Private Sub onvifmediaaddvideoencoderconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.AddVideoEncoderConfigurationCompleted, AddressOf onvifmediaaddvideoencoderconfigurationcallback

        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Detaches the video encoder configuration from the profile named in userparams(0).
    ''' </summary>
    Private Sub onvifmediaremovevideoencoderconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.RemoveVideoEncoderConfigurationCompleted, AddressOf onvifmediaremovevideoencoderconfigurationcallback

        Try
            onvifmedia.RemoveVideoEncoderConfigurationAsync(params.userparams(0), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' If starting fails, the caller still gets a completion through the shared handler.
            onvifmediaremovevideoencoderconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)

    End Sub

    Private Sub onvifmediaremovevideoencoderconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.RemoveVideoEncoderConfigurationCompleted, AddressOf onvifmediaremovevideoencoderconfigurationcallback

        ' The removal result is handled the same way as every other configuration change.
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Adds an audio source configuration using the same two-token pattern.
    ''' </summary>
    Private Sub onvifmediaaddaudiosourceconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.AddAudioSourceConfigurationCompleted, AddressOf onvifmediaaddaudiosourceconfigurationcallback

        Try
            onvifmedia.AddAudioSourceConfigurationAsync(params.userparams(0), params.userparams(1), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' The cancelled args route the start failure through the normal completion path.
            onvifmediaaddaudiosourceconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediaaddaudiosourceconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.AddAudioSourceConfigurationCompleted, AddressOf onvifmediaaddaudiosourceconfigurationcallback

        ' The shared handler receives the binding, which is still undisposed at this point.
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Detaches the audio source configuration from the profile in userparams(0).
    ''' </summary>
    Private Sub onvifmediaremoveaudiosourceconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.RemoveAudioSourceConfigurationCompleted, AddressOf onvifmediaremoveaudiosourceconfigurationcallback

        Try
            onvifmedia.RemoveAudioSourceConfigurationAsync(params.userparams(0), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' With no completion event coming, the handler is called directly, and the timeout is
            ' not armed.
            onvifmediaremoveaudiosourceconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)

    End Sub

    Private Sub onvifmediaremoveaudiosourceconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.RemoveAudioSourceConfigurationCompleted, AddressOf onvifmediaremoveaudiosourceconfigurationcallback

        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub

    ''' <summary>
    ''' Adds an audio encoder configuration, with userparams(0) as the profile token and
    ''' userparams(1) as the configuration token.
    ''' </summary>
    Private Sub onvifmediaaddaudioencoderconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.AddAudioEncoderConfigurationCompleted, AddressOf onvifmediaaddaudioencoderconfigurationcallback

        Try
            onvifmedia.AddAudioEncoderConfigurationAsync(params.userparams(0), params.userparams(1), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' Synchronous fallback when the request can't be started.
            onvifmediaaddaudioencoderconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediaaddaudioencoderconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.AddAudioEncoderConfigurationCompleted, AddressOf onvifmediaaddaudioencoderconfigurationcallback

        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Detaches the audio encoder configuration from the given profile.
    ''' </summary>
    Private Sub onvifmediaremoveaudioencoderconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.RemoveAudioEncoderConfigurationCompleted, AddressOf onvifmediaremoveaudioencoderconfigurationcallback

        Try
            onvifmedia.RemoveAudioEncoderConfigurationAsync(params.userparams(0), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' The start failure is reported as cancelled so the shared handler can send its
            ' failure path.
            onvifmediaremoveaudioencoderconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)

    End Sub

    Private Sub onvifmediaremoveaudioencoderconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.RemoveAudioEncoderConfigurationCompleted, AddressOf onvifmediaremoveaudioencoderconfigurationcallback

        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Adds a PTZ configuration to a profile, again reading two tokens from the user parameters.
    ''' </summary>
    Private Sub onvifmediaaddptzconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.AddPTZConfigurationCompleted, AddressOf onvifmediaaddptzconfigurationcallback

        Try
            onvifmedia.AddPTZConfigurationAsync(params.userparams(0), params.userparams(1), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' A failed start skips the timeout registration below.
            onvifmediaaddptzconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediaaddptzconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.AddPTZConfigurationCompleted, AddressOf onvifmediaaddptzconfigurationcallback

        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Detaches the PTZ configuration from the profile in userparams(0).
    ''' </summary>
    Private Sub onvifmediaremoveptzconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.RemovePTZConfigurationCompleted, AddressOf onvifmediaremoveptzconfigurationcallback

        Try
            onvifmedia.RemovePTZConfigurationAsync(params.userparams(0), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' Reports the start failure through the regular handler chain.
            onvifmediaremoveptzconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)

    End Sub

    Private Sub onvifmediaremoveptzconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.RemovePTZConfigurationCompleted, AddressOf onvifmediaremoveptzconfigurationcallback

        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Adds a video analytics configuration to a profile with the same two-token contract.
    ''' </summary>
    Private Sub onvifmediaaddvideoanalyticsconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.AddVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaaddvideoanalyticsconfigurationcallback

        Try
            onvifmedia.AddVideoAnalyticsConfigurationAsync(params.userparams(0), params.userparams(1), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' The failed start is turned into a cancelled completion.
            onvifmediaaddvideoanalyticsconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediaaddvideoanalyticsconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.AddVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaaddvideoanalyticsconfigurationcallback

        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub


    ''' <summary>
    ''' Detaches the video analytics configuration from the profile in userparams(0).
    ''' </summary>
    Private Sub onvifmediaremovevideoanalyticsconfiguration(ByVal state As Object)
        Dim params As cAsyncONVIFParams = state
        Dim onvifmedia As MediaBinding = params.onvifmedia

        ' set callback handler
        AddHandler onvifmedia.RemoveVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaremovevideoanalyticsconfigurationcallback

        Try
            onvifmedia.RemoveVideoAnalyticsConfigurationAsync(params.userparams(0), params)
        Catch e As Exception

            ' force result callback
            Dim ev As New AsyncCompletedEventArgs(Nothing, True, params)
            ' Same forced-failure route as the other remove requests.
            onvifmediaremovevideoanalyticsconfigurationcallback(onvifmedia, ev)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf onviftimeoutcallback, params, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Last of the change handlers. Like the others, it only unhooks its event before delegating.
    ''' </summary>
    Private Sub onvifmediaremovevideoanalyticsconfigurationcallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = sender
        RemoveHandler onvifmedia.RemoveVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaremovevideoanalyticsconfigurationcallback

        ' The shared handler receives this request's binding and event args.
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub

#End Region

End Class
