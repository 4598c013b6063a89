' Runs ONVIF requests against cameras asynchronously for connected clients and reports the outcome
' back through clientcommander. It also lists WS-Discovery results and prepares SOAP clients. Each
' starter receives a cAsyncONVIFParams state, attaches a completion handler to the dalvenia
' binding, starts the async call and registers onviftimeoutcallback on the state's wait handle for
' ONVIFTIMEOUT. If starting throws, the starter builds cancelled event args and calls the callback
' itself. Callbacks dispose the binding and signal the wait handle; those that answer a client
' then take centrallock, drop the reply if checkdevicecontext rejects the device, send a
' "dynamicprofile" message and release the lock. The handle methods turn client commands into
' onvifmaincommand calls that name the binding, starter, operation and user parameters.
Imports atsupdate
Imports System.Runtime.InteropServices
Imports System.IO
Imports atscommon
Imports atscommon.cCommon
Imports System.Web.Services.Protocols
Imports atscomm.cLogger
Imports zalvatra

Imports VB = Microsoft.VisualBasic

Imports atscomm.cCommand

Imports dalvenia


Imports atscomm.cEvent

Imports Microsoft.Win32

Imports Microsoft.Web.Services3

Imports System.ComponentModel

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region "Constants"

    '-----------------------------
    '-----server configuration---
    '-----------------------------

    'device timeout
    'onvif timeout
#End Region
#Region "Dataset"
    'dataset
#End Region

#Region "Device specific"
#End Region

#Region "Discovery"
#End Region

    ''' <summary>
    ''' Completion handler shared by update operations; unlike the other callbacks it removes no
    ''' event handler itself. It replies "updateresult" with the device id, uuid and ok/error, and
    ''' echoes no user parameters.
    ''' </summary>
    Private Sub onvifmediaupdateconfigurationentitycommoncallback(onvifmedia As dalvenia.MediaBinding, e As System.ComponentModel.AsyncCompletedEventArgs)

        onvifmedia.Dispose()

        Dim userstate As cAsyncONVIFParams = e.UserState
        ' Signalling the handle first releases the wait the starter registered, so
        ' onviftimeoutcallback runs as signalled instead of waiting out ONVIFTIMEOUT.
        If Not userstate Is Nothing Then
            userstate.waithandle.Set()
        End If

        ' Cancelled covers both a real cancellation and the synthetic args a starter builds when
        ' the async call could not be started.
        Dim success As Boolean = True
        If (e.Cancelled = True) Or Not (e.Error Is Nothing) Then success = False

        ' If the central lock can't be taken the reply is dropped; centralunlock is only called
        ' after a successful centrallock.
        If Not centrallock() Then
            Exit Sub
        End If

        Dim deviceid As Int16 = userstate.deviceid
        ' The device may have been removed or changed while the request was in flight; its result
        ' is then discarded, not reported.
        If Not checkdevicecontext(deviceid) Then
            centralunlock()
            Exit Sub
        End If
        Dim sendstring(4) As String

        sendstring(0) = "dynamicprofile"
        sendstring(1) = "updateresult"


        sendstring(2) = atscomm.cConvert.ToString(userstate.deviceid)
        sendstring(3) = userstate.uuid
        sendstring(4) = IIf(success, "ok", "error")

        clientcommander.SendCommand(sendstring, userstate.clientcontext, False, 0, False)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starter for the encoder-options query; the reply goes out as "optionsresult" from the
    ''' callback below.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationoptions(state As Object)
        Dim userstate As cAsyncONVIFParams = state

        Dim onvifmedia As dalvenia.MediaBinding = userstate.onvifmedia

        AddHandler onvifmedia.GetVideoEncoderConfigurationOptionsCompleted, AddressOf onvifmediagetvideoencoderconfigurationoptionscallback
        Try
            ' Neither a configuration token nor a profile token is passed, so the request is not
            ' narrowed to one configuration or profile.
            onvifmedia.GetVideoEncoderConfigurationOptionsAsync(Nothing, Nothing, userstate)
        Catch ex As Exception
            ' A synchronous failure becomes cancelled args fed to the callback, which removes the
            ' handler attached above and reports "error"; no timeout wait is registered on this
            ' path.
            Dim args As New dalvenia.GetVideoEncoderConfigurationOptionsCompletedEventArgs(Nothing, Nothing, True, userstate)

            onvifmediagetvideoencoderconfigurationoptionscallback(onvifmedia, args)
            Exit Sub

        End Try
        ' Registered only once the call has started; with executeOnlyOnce True the wait fires a
        ' single time, either when the callback signals the handle or when ONVIFTIMEOUT elapses.
        System.Threading.ThreadPool.RegisterWaitForSingleObject(userstate.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf onviftimeoutcallback), userstate, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Turns the device's encoder options into XML and sends them to the requesting client with the
    ''' echoed user parameters.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationoptionscallback(sender As Object, e As dalvenia.GetVideoEncoderConfigurationOptionsCompletedEventArgs)

        Dim onvifmedia As dalvenia.MediaBinding = sender

        RemoveHandler onvifmedia.GetVideoEncoderConfigurationOptionsCompleted, AddressOf onvifmediagetvideoencoderconfigurationoptionscallback
        onvifmedia.Dispose()

        Dim userstate As cAsyncONVIFParams = e.UserState
        If Not userstate Is Nothing Then
            userstate.waithandle.Set()
        End If

        Dim success As Boolean = True
        If (e.Cancelled = True) Or Not (e.Error Is Nothing) Then success = False

        Dim response As dalvenia.VideoEncoderConfigurationOptions = Nothing
        Dim responsestring As String
        If success = True Then
            Try
                ' Generated async proxies throw when Result is read on a failed or cancelled call,
                ' hence the Try; the null check below also catches a success that carries no
                ' payload.
                response = e.Result
            Catch ex As Exception
                success = False
            End Try

        End If


        If response Is Nothing Then
            success = False
        End If


        If Not centrallock() Then
            Exit Sub
        End If

        Dim deviceid As Int16 = userstate.deviceid
        If Not checkdevicecontext(deviceid) Then
            centralunlock()
            Exit Sub
        End If
        If success Then

            ' The options travel to the client as XML text; a serialization exception leaves the
            ' payload empty.
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(dalvenia.VideoEncoderConfigurationOptions))
            Dim writer As New StringWriter()

            ' Runs before Serialize so that whatever it changes in the extra attributes is part of
            ' the XML.
            xmlupdateattributes(response.AnyAttr)

            Try
                serializer.Serialize(writer, response)
                responsestring = writer.ToString
            Catch ex As Exception
                responsestring = ""

            End Try

            writer.Close()
        Else
            responsestring = ""
        End If
        ' Reply layout: dynamicprofile, optionsresult, device id, uuid, userparams(0) and (1),
        ' ok/error, then the XML (empty on failure).
        Dim sendstring(7) As String

        sendstring(0) = "dynamicprofile"
        sendstring(1) = "optionsresult"
        sendstring(2) = atscomm.cConvert.ToString(userstate.deviceid)
        sendstring(3) = userstate.uuid
        sendstring(4) = userstate.userparams(0)
        sendstring(5) = userstate.userparams(1)
        sendstring(6) = IIf(success, "ok", "error")
        sendstring(7) = responsestring

        clientcommander.SendCommand(sendstring, userstate.clientcontext, False, 0, False)

        centralunlock()
    End Sub

    ''' <summary>
    ''' userparams(2) must hold an XML-serialized VideoEncoderConfiguration; userparams(0) and (1)
    ''' are echoed back by the callback.
    ''' </summary>
    Private Sub onvifmediasetvideoencoderconfiguration(state As Object)
        Dim userstate As cAsyncONVIFParams = state

        Dim onvifmedia As dalvenia.MediaBinding = userstate.onvifmedia

        Dim request As dalvenia.VideoEncoderConfiguration
        Dim requestserializer As New System.Xml.Serialization.XmlSerializer(GetType(dalvenia.VideoEncoderConfiguration))

        Dim reader As New StringReader(userstate.userparams(2))

        request = Nothing
        Dim requestfailed As Boolean
        Try
            request = requestserializer.Deserialize(reader)
        Catch ex As Exception
            requestfailed = True
            'wrongly serialized string

        End Try
        reader.Close()

        ' The handler is attached before either path, so the callback's RemoveHandler has a
        ' matching subscription even when the XML was invalid.
        AddHandler onvifmedia.SetVideoEncoderConfigurationCompleted, AddressOf onvifmediasetvideoencoderconfigurationcallback
        'check if request failed, if so call our own callback to handle the error
        If requestfailed Then
            ' Invalid XML never reaches the device: cancelled args report "error" at once, and no
            ' timeout wait is registered because the callback has already signalled the handle.
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, userstate)

            onvifmediasetvideoencoderconfigurationcallback(onvifmedia, args)
        Else

            Try
                ' The True argument is ONVIF's ForcePersistence flag, asking the device to keep
                ' the change.
                onvifmedia.SetVideoEncoderConfigurationAsync(request, True, userstate)
            Catch ex As Exception
                Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, userstate)

                onvifmediasetvideoencoderconfigurationcallback(onvifmedia, args)
                Exit Sub

            End Try
            System.Threading.ThreadPool.RegisterWaitForSingleObject(userstate.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf onviftimeoutcallback), userstate, ONVIFTIMEOUT, True)
        End If

    End Sub

    ''' <summary>
    ''' Replies "modifyresult" with the device id, uuid, echoed userparams(0) and (1) and ok/error;
    ''' there is no payload because the set operation returns nothing.
    ''' </summary>
    Private Sub onvifmediasetvideoencoderconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)

        Dim onvifmedia As dalvenia.MediaBinding = sender

        RemoveHandler onvifmedia.SetVideoEncoderConfigurationCompleted, AddressOf onvifmediasetvideoencoderconfigurationcallback
        onvifmedia.Dispose()

        Dim userstate As cAsyncONVIFParams = e.UserState
        If Not userstate Is Nothing Then
            userstate.waithandle.Set()
        End If

        Dim success As Boolean = True
        If (e.Cancelled = True) Or Not (e.Error Is Nothing) Then success = False


        If Not centrallock() Then
            Exit Sub
        End If

        Dim deviceid As Int16 = userstate.deviceid
        If Not checkdevicecontext(deviceid) Then
            centralunlock()
            Exit Sub
        End If
        Dim sendstring(6) As String

        sendstring(0) = "dynamicprofile"
        sendstring(1) = "modifyresult"


        sendstring(2) = atscomm.cConvert.ToString(userstate.deviceid)
        sendstring(3) = userstate.uuid
        sendstring(4) = userstate.userparams(0)
        sendstring(5) = userstate.userparams(1)
        sendstring(6) = IIf(success, "ok", "error")

        clientcommander.SendCommand(sendstring, userstate.clientcontext, False, 0, False)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts a clock check; its callback may chain into setting the device time.
    ''' </summary>
    Private Sub onvifdevicegetsystemdateandtime(state As Object)
        Dim userstate As cAsyncONVIFParams = state

        Dim onvifdevice As dalvenia.DeviceBinding = userstate.onvifdevice

        AddHandler onvifdevice.GetSystemDateAndTimeCompleted, AddressOf onvifdevicegetsystemdateandtimecallback

        Try
            onvifdevice.GetSystemDateAndTimeAsync(userstate)
        Catch ex As Exception
            Dim args As New dalvenia.GetSystemDateAndTimeCompletedEventArgs(Nothing, Nothing, True, userstate)

            onvifdevicegetsystemdateandtimecallback(onvifdevice, args)
            Exit Sub

        End Try
        System.Threading.ThreadPool.RegisterWaitForSingleObject(userstate.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf onviftimeoutcallback), userstate, ONVIFTIMEOUT, True)

    End Sub


    Private Sub onvifdevicegetsystemdateandtimecallback(sender As Object, e As dalvenia.GetSystemDateAndTimeCompletedEventArgs)

        Dim onvifdevice As dalvenia.DeviceBinding = sender

        RemoveHandler onvifdevice.GetSystemDateAndTimeCompleted, AddressOf onvifdevicegetsystemdateandtimecallback
        onvifdevice.Dispose()

        Dim userstate As cAsyncONVIFParams = e.UserState
        If Not userstate Is Nothing Then
            userstate.waithandle.Set()
        End If

        Dim success As Boolean = True
        If (e.Cancelled = True) Or Not (e.Error Is Nothing) Then success = False

        Dim response As dalvenia.SystemDateTime = Nothing
        If success = True Then
            Try
                response = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        ' A reply counts as success only when it carries both a TimeZone and its TZ string,
        ' because that string is reused when the clock is set.
        If Not response Is Nothing Then
            If response.TimeZone Is Nothing Then
                success = False
            Else
                If response.TimeZone.TZ Is Nothing Then
                    success = False
                End If
            End If
        Else
            success = False
        End If

        If Not centrallock() Then
            Exit Sub
        End If

        Dim deviceid As Int16 = userstate.deviceid
        If Not checkdevicecontext(deviceid) Then centralunlock() : Exit Sub

        'set the clock if the timezone query returned time set manually
        If success = True Then
            ' Only a device whose clock is set manually is corrected; other date-time types are
            ' left alone. The follow-up is queued while centrallock is held, with client context
            ' -1 and an empty uuid so no client is answered, and the device's own TZ string goes
            ' in as userparams(0).
            If response.DateTimeType = dalvenia.SetDateTimeType.Manual Then onvifmaincommand(ONVIFBinding.DEVICE, AddressOf onvifdevicesetsystemdateandtime, "setsystemdateandtime", -1, deviceid, "", New String() {response.TimeZone.TZ})

        End If
        centralunlock()

    End Sub

    ''' <summary>
    ''' Sets the device clock to the server's current UTC time, keeping the time zone string from
    ''' the earlier query.
    ''' </summary>
    Private Sub onvifdevicesetsystemdateandtime(state As Object)
        Dim userstate As cAsyncONVIFParams = state

        Dim onvifdevice As dalvenia.DeviceBinding = userstate.onvifdevice

        ' Fields come from UTC because ONVIF SetSystemDateAndTime takes a UTC date and time; the
        ' TZ string carries the local offset.
        Dim timenowutc As System.DateTime = System.DateTime.UtcNow
        roundsecond(timenowutc) 'round up to next second if necessary

        Dim timezone As New dalvenia.TimeZone
        timezone.TZ = userstate.userparams(0)

        Dim onvifdatetime As New dalvenia.DateTime
        onvifdatetime.Date = New dalvenia.Date
        onvifdatetime.Time = New dalvenia.Time

        With onvifdatetime.Date
            .Day = timenowutc.Day
            .Month = timenowutc.Month
            .Year = timenowutc.Year
        End With
        With onvifdatetime.Time
            .Hour = timenowutc.Hour
            .Minute = timenowutc.Minute
            .Second = timenowutc.Second
        End With

        AddHandler onvifdevice.SetSystemDateAndTimeCompleted, AddressOf onvifdevicesetsystemdateandtimecallback

        Try
            ' The Manual type is sent explicitly, and True is the daylight-savings flag of the
            ' ONVIF call.
            onvifdevice.SetSystemDateAndTimeAsync(dalvenia.SetDateTimeType.Manual, True, timezone, onvifdatetime, userstate)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, userstate)
            onvifdevicesetsystemdateandtimecallback(onvifdevice, args)
            Exit Sub
        End Try
        System.Threading.ThreadPool.RegisterWaitForSingleObject(userstate.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf onviftimeoutcallback), userstate, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Ends the clock-setting chain: it only removes the handler, disposes and signals the wait
    ''' handle; the outcome is neither checked nor sent to any client.
    ''' </summary>
    Private Sub onvifdevicesetsystemdateandtimecallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)


        Dim onvifdevice As dalvenia.DeviceBinding = sender

        RemoveHandler onvifdevice.SetSystemDateAndTimeCompleted, AddressOf onvifdevicesetsystemdateandtimecallback
        onvifdevice.Dispose()

        Dim userstate As cAsyncONVIFParams = e.UserState
        If Not userstate Is Nothing Then
            userstate.waithandle.Set()
        End If

    End Sub


    ''' <summary>
    ''' Points a SOAP client at a device and applies the timeout and credentials. usessl is both a
    ''' switch and a port: DISABLED gives plain HTTP, and any other value is written into the HTTPS
    ''' URL as the port. A dynamicaddress starting with ':' already carries a port, so it is
    ''' appended to the address GetNetworkPort returned.
    ''' </summary>
    Private Sub setupsoapclient(protocol As WebServicesClientProtocol, devicerow As cServerDataSet.DEVICESRow, dynamicaddress As String, authtype As Integer)

        Dim address As String = ""
        cCommon.GetNetworkPort(devicerow.address, address)
        If devicerow.usessl = secureprotocoltype.DISABLED Then
            If Not dynamicaddress.StartsWith(":") Then
                ' Without SSL and without a port in dynamicaddress, the stored device address is
                ' used unchanged.
                protocol.Url = HTTP & devicerow.address & dynamicaddress
            Else
                protocol.Url = HTTP & address & dynamicaddress
            End If
        Else
            If Not dynamicaddress.StartsWith(":") Then
                ' Example: usessl 443 and dynamicaddress "/onvif/device_service" give HTTPS, the
                ' address, then ":443/onvif/device_service".
                protocol.Url = HTTPS & address & ":" & atscomm.cConvert.ToString(devicerow.usessl) & dynamicaddress
            Else
                protocol.Url = HTTPS & address & dynamicaddress
            End If
        End If
        protocol.PreAuthenticate = True
        protocol.Proxy = Nothing
        protocol.Timeout = DEVICETIMEOUT
        ' Credentials are applied only when both username and password are non-empty; otherwise
        ' requests go out without them and authtype is unused.
        If devicerow.username <> "" And devicerow.password <> "" Then
            authenticateprotocol(protocol, devicerow.username, devicerow.password, authtype)
        End If

    End Sub

    ''' <summary>
    ''' Sends the client every WS-Discovery entry as one nested string. An entry becomes key, name,
    ''' then its addresses, joined at level 0, and the entries are joined at level 1. Example: key
    ''' k, name n, addresses a1 and a2 give one element built from [k, n, a1, a2]. An empty
    ''' dictionary sends the level-1 join of an empty array.
    ''' </summary>
    Private Sub handlediscoverygetall(clientcontext As Int16)

        Dim singlediscoveryentry As New List(Of String)
        Dim alldiscoveryentries As New List(Of String)


        Dim discoverysendstring(2) As String

        'get the dictionary
        Dim discoverydictionary As Dictionary(Of String, cWSDiscovery.cDiscoveryEntry) = wsdiscovery.GetWSDictionary

        'loop over the dictionary
        For Each keyvaluepair As KeyValuePair(Of String, cWSDiscovery.cDiscoveryEntry) In discoverydictionary
            ' The list is reused for each entry; ToArray has already copied it before the next
            ' Clear, so earlier entries stay intact.
            singlediscoveryentry.Clear()

            singlediscoveryentry.Add(keyvaluepair.Key)

            'now add the name and address list
            singlediscoveryentry.Add(keyvaluepair.Value.name)
            Dim addressindex As Integer
            For addressindex = 0 To keyvaluepair.Value.addresslist.Count - 1
                singlediscoveryentry.Add(keyvaluepair.Value.addresslist.Item(addressindex))
            Next

            'AJoin the list with level 0 and add to the overall store
            alldiscoveryentries.Add(atscomm.mStrings.AJoin(0, singlediscoveryentry.ToArray))
        Next

        discoverysendstring(0) = "discovery"
        discoverysendstring(1) = "getall"

        'AJoin the overall store with level 1
        discoverysendstring(2) = atscomm.mStrings.AJoin(1, alldiscoveryentries.ToArray)

        clientcommander.SendCommand(discoverysendstring, clientcontext, False, 0, False)

    End Sub
    ''' <summary>
    ''' Queues an ONVIF create-profile request on the media binding; name and token reach
    ''' onvifmediacreateprofile as userparams(0) and (1).
    ''' </summary>
    Private Sub handledynamicprofilecreate(clientcontext As Int16,
                                           deviceid As Int16,
                                           uuid As String,
                                           name As String,
                                           token As String)
        'onvif function
        onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediacreateprofile, _
                     "createprofile", _
                     clientcontext, deviceid, uuid, _
                     New String() {name, token})


    End Sub
    ''' <summary>
    ''' Queues a delete-profile request; the profile token is userparams(0) for
    ''' onvifmediadeleteprofile.
    ''' </summary>
    Private Sub handledynamicprofileremove(clientcontext As Int16,
                                           deviceid As Int16,
                                           uuid As String,
                                           token As String)
        'onvif function
        onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediadeleteprofile, _
                     "deleteprofile", _
                     clientcontext, deviceid, uuid, _
                     New String() {token})


    End Sub

    ''' <summary>
    ''' Queues a get-profile request; the profile token is userparams(0) for onvifmediagetprofile.
    ''' </summary>
    Private Sub handledynamicprofileload(clientcontext As Int16,
                                         deviceid As Int16,
                                         uuid As String,
                                         token As String)
        'onvif function
        onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetprofile, "getprofile", _
                         clientcontext, deviceid, uuid, _
                         New String() {token})
    End Sub


    ''' <summary>
    ''' Returns True only when the slot still holds a base descriptor and the DEVICES row has
    ''' devicetypeid zero or below. Ids are 1-based: deviceid 3 checks basedevicedescriptors(2). The
    ''' lookup expects a row with that id whenever the descriptor exists, and the callbacks call
    ''' this while holding centrallock.
    ''' </summary>
    Private Function checkdevicecontext(deviceid As Int16) As Boolean

        'check first if deviceid still refers to a valid device description
        If Not basedevicedescriptors(deviceid - 1) Is Nothing Then
            'check if still base or has already been modified
            Dim devicerow() As cServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & atscomm.cConvert.ToString(deviceid))
            ' A positive devicetypeid makes the check fail, so results for that device are
            ' discarded.
            If devicerow(0).devicetypeid > 0 Then

                Return False
            Else
                Return True
            End If
        End If

        Return False

    End Function


    ''' <summary>
    ''' Routes a list request to the matching media or PTZ starter. When compatible is False the
    ''' variant ending in all is used and the operation name gets "all" appended; PTZ has no such
    ''' variant. Example: "getaudiosourceconfigurations" with compatible False runs
    ''' onvifmediagetaudiosourceconfigurationsall under the name "getaudiosourceconfigurationsall".
    ''' </summary>
    Private Sub handledynamicprofilelist(clientcontext As Int16,
                                         deviceid As Int16,
                                         uuid As String,
                                         token As String,
                                         configuration As String,
                                         compatible As Boolean)


        'if the configuration is not compatible and not the ptz configuration, simply add the all to the end
        Dim workingconfiguration As String = configuration

        If workingconfiguration <> "getptzconfigurations" AndAlso Not compatible Then
            workingconfiguration = workingconfiguration & "all"
        End If

        ' Matches on the original configuration, not workingconfiguration, so the appended "all"
        ' doesn't affect which case runs; a string matching no case sends nothing, so the client
        ' gets no reply.
        Select Case configuration
            Case "getvideosourceconfigurations"
                If compatible Then
                    'onvif function
                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetvideosourceconfigurations, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})
                Else
                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetvideosourceconfigurationsall, _
                                    workingconfiguration, _
                                    clientcontext, deviceid, uuid, _
                                    New String() {token})

                End If
            Case "getvideoencoderconfigurations"
                If compatible Then
                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetvideoencoderconfigurations, _
                         workingconfiguration, _
                         clientcontext, deviceid, uuid, _
                         New String() {token})

                Else

                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetvideoencoderconfigurationsall, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})
                End If
            Case "getaudiosourceconfigurations"
                If compatible Then
                    'onvif function
                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetaudiosourceconfigurations, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})
                Else
                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetaudiosourceconfigurationsall, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})

                End If
            Case "getaudioencoderconfigurations"
                If compatible Then
                    'onvif function
                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetaudioencoderconfigurations, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})
                Else
                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetaudioencoderconfigurationsall, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})

                End If
            Case "getptzconfigurations"

                Dim onvifbinding As ONVIFBinding = ONVIFBinding.PTZOLD
                ' The newer PTZ binding is used only when isdynamicversionsupported accepts the
                ' device with these arguments; otherwise the older PTZ binding and its own starter
                ' run.
                If isdynamicversionsupported(deviceid, 1, 2, False, True) Then onvifbinding = ONVIFBinding.PTZ
                If onvifbinding = ONVIFBinding.PTZOLD Then
                    'onvif function
                    onvifmaincommand(onvifbinding, AddressOf onvifptzoldgetptzconfigurations, _
                                 workingconfiguration, _
                                 clientcontext, deviceid, uuid, _
                                 New String() {token})
                Else

                    onvifmaincommand(onvifbinding, AddressOf onvifptzgetptzconfigurations, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})


                End If
            Case "getvideoanalyticsconfigurations"

                If compatible Then

                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetvideoanalyticsconfigurations, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})

                Else

                    onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetvideoanalyticsconfigurationsall, _
                                     workingconfiguration, _
                                     clientcontext, deviceid, uuid, _
                                     New String() {token})


                End If

        End Select

    End Sub

End Class
