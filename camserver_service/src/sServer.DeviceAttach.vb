' Builds the per-device media parsers and pan/tilt/zoom drivers for the service from dataset rows,
' binds them to matrix channels, and tears them down again. All of them share parallel arrays
' (audio, MJPEG, RTSP, ONVIF RTSP parsers, PTZ drivers, device descriptors) indexed by device id
' minus one, where cluster devices are shifted by 200 so they never collide with local ids. A
' device is attached by first creating its parsers with attachmainmediaparser and then calling
' attachmatrixchannel, which reads those same slots. detachdevice undoes this and clears every
' slot, and shutdowncore stops the whole service in a fixed order.
Imports System.Data
Imports System.Threading

Imports atscommon
Imports atscomm
Imports atsnet
Imports selrorex
Imports zalvatra
Imports priraren
Imports atsupdate
Imports atstiming
Imports drasario

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ' Device timeout

    ' Temp path for fake devices

    ' Our matrix and parsers

    ' Updater class

    ' LPR engine

    ' Media only socket interfaces

    ' Client access commander

    Private Sub attachmainmediaparser(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal streamrow As atscommon.cServerDataSet.STREAMSRow, ByVal devicetype As atscommon.cDeviceType, ByVal audiodevicerow As atscommon.cServerDataSet.DEVICESRow, ByVal audiodevicetype As atscommon.cDeviceType, ByVal dynamicaddressrow As atscommon.cServerDataSet.DYNAMICADDRESSRow, ByVal cluster As Boolean)
        ' Attach ports, connect
        Dim deviceid As Short
        ' Local devices keep their row id; cluster devices add 200, so row id 5 from a cluster
        ' becomes 205 and uses array slot 204.
        If Not cluster Then
            deviceid = CShort(devicerow.id)
        Else
            deviceid = CShort(devicerow.id + 200)
        End If
        Dim address1 As String = devicerow.address
        Dim username1 As String = devicerow.username
        Dim password1 As String = devicerow.password
        Dim port As Integer = devicerow.port
        ' A nonzero audiomode means the camera itself carries audio in its stream.
        Dim streamaudio As Boolean = (devicerow.audiomode > 0)
        ' A separate audio device is used only when the camera does not stream its own audio, so
        ' the two audio sources are never both set up.
        Dim useaudio As Boolean = (Not audiodevicerow Is Nothing) And (streamaudio = False)
        Dim resolutionid As Integer = streamrow.resolutionid
        Dim videowidth As Integer
        Dim videoheight As Integer
        Dim framerate As Integer
        Dim compression As Integer
        Dim profile As String
        Dim bitrate As Integer
        Dim maxbitrate As Integer
        Dim bitratepriority As Integer
        Dim rotation As Integer
        Dim sensor As Integer
        Dim videochannel As Integer = streamrow.virtual
        ' With no resolution configured (id 0), width and height stay 0 and are passed on as such.
        If resolutionid > 0 Then
            Dim resolutionrow() As atscommon.cAdministratorDataSet.RESOLUTIONSRow
            ' The filter text becomes for example "id=7"; a matching RESOLUTIONS row must exist,
            ' because element 0 is read without a check.
            resolutionrow = administratordataset.RESOLUTIONS.Select("id=" & atscomm.cConvert.ToString(resolutionid))
            videowidth = resolutionrow(0).width
            videoheight = resolutionrow(0).height
        End If
        framerate = streamrow.framerate
        compression = streamrow.compression
        profile = streamrow.profile
        bitrate = streamrow.bitrate
        maxbitrate = streamrow.maxbitrate
        bitratepriority = streamrow.bitratepriority
        rotation = streamrow.rotation
        sensor = streamrow.custom
        Dim token As String = streamrow.token

        ' Media type 1 selects HTTP MJPEG, types 2, 3 and 99 select generic RTSP, and type 0
        ' selects ONVIF RTSP; any other value creates no video parser here.
        Select Case streamrow.mediatypeid
            Case 1
                ' MJPEG
                If streamaudio Then
                    ' Audio
                    Select Case devicetype.brandid
                        Case 1
                            ' Brand ids 1, 4, 5 and 100 each get their own camera audio parser,
                            ' and it is stored in the same slot that the video branch below may
                            ' later read.
                            baseaudioparsers(deviceid - 1) = New cAxisAudioParser(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, timer)
                        Case 4
                            baseaudioparsers(deviceid - 1) = New cSanyoAudioParser(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, timer)
                        Case 5
                            ' Devices whose type name starts with the tested model prefix need the
                            ' second audio parser variant.
                            If Not devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then
                                baseaudioparsers(deviceid - 1) = New cPanasonicAudioParser(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, timer)
                            Else
                                baseaudioparsers(deviceid - 1) = New cPanasonicAudioParser2(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, timer)
                            End If
                        Case 100
                            ' For brand 100, only device type 10001 has an audio parser; other
                            ' types of that brand stream video without audio.
                            If devicerow.devicetypeid = 10001 Then
                                baseaudioparsers(deviceid - 1) = New cNORTEVIOAudioParser(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, timer)
                            End If
                    End Select
                End If
                ' The external audio device's parser is only built for brand 1 audio devices;
                ' other brands leave the audio slot empty.
                If useaudio Then
                    ' Audio
                    Select Case audiodevicetype.brandid
                        Case 1
                            baseaudioparsers(deviceid - 1) = New cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, DEVICETIMEOUT, audiodevicerow.usessl, deviceid, timer)
                    End Select
                End If
                ' Init device video parser and send info
                If devicetype.fakevideo = 0 Then
                    Select Case devicetype.brandid
                        Case 1        ' Axis
                            ' Device type ids of 100 and above use the first parser class, and
                            ' lower ids use the second.
                            If devicerow.devicetypeid >= 100 Then
                                basemjpegparsers(deviceid - 1) = New cAxisMJPEGParser(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                            Else
                                basemjpegparsers(deviceid - 1) = New cAxisMJPEGParser2(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                            End If
                        Case 2        ' IQinVision
                            basemjpegparsers(deviceid - 1) = New cIQeyeMJPEGParser(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                        Case 4        ' Sanyo
                            basemjpegparsers(deviceid - 1) = New cSanyoMJPEGParser(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                        Case 5        ' Panasonic
                            If Not devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then
                                basemjpegparsers(deviceid - 1) = New cPanasonicMJPEGParser(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                            Else
                                basemjpegparsers(deviceid - 1) = New cPanasonicMJPEGParser2(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                                ' Attach audio parser if exists
                                If Not baseaudioparsers(deviceid - 1) Is Nothing Then
                                    ' The audio parser is handed to the video parser only when it
                                    ' is the second variant, which happens when this model streams
                                    ' its own audio; an audio parser from an external audio device
                                    ' is not linked.
                                    If TypeOf baseaudioparsers(deviceid - 1) Is cPanasonicAudioParser2 Then
                                        DirectCast(basemjpegparsers(deviceid - 1), cPanasonicMJPEGParser2).SetAudioParser(DirectCast(baseaudioparsers(deviceid - 1), cPanasonicAudioParser2))
                                    End If
                                End If
                            End If
                            ' Both brand 5 variants register the asynchronous metadata handler
                            ' under key "M", reached through the common cHTTPParser base.
                            DirectCast(basemjpegparsers(deviceid - 1), cHTTPParser).ProvideMetaData("M", New MetaDataCallback(AddressOf metadatahandlerasync))
                        Case 100
                            If devicerow.devicetypeid = 10001 Then
                                basemjpegparsers(deviceid - 1) = New cATEASMJPEGParser2(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                            Else
                                basemjpegparsers(deviceid - 1) = New cATEASMJPEGParser(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, videochannel, timer)
                            End If

                    End Select
                Else
                    ' We have a fake device here
                    basemjpegparsers(deviceid - 1) = New cFakeMJPEGParser(address1, username1, password1, DEVICETIMEOUT, devicerow.usessl, deviceid, port, timer, fakepath)
                End If
                ' Applied after the brand branches so each created parser, fake or real, gets the
                ' same stream settings, including rotation.
                basemjpegparsers(deviceid - 1).SetCustomVideoParamsEx(videowidth, videoheight, framerate, compression, rotation)

            Case 2, 3, 99
                ' RTSP
                If useaudio Then
                    ' Audio
                    Select Case audiodevicetype.brandid
                        Case 1
                            baseaudioparsers(deviceid - 1) = New cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, DEVICETIMEOUT, audiodevicerow.usessl, deviceid, timer)
                    End Select
                End If
                ' Attach ports, connect
                Dim networkaddress As String = ""
                ' A result of 0 means the address carried no port, and 80 is used instead.
                Dim networkport As Integer = cCommon.GetNetworkPort(address1, networkaddress)
                networkaddress = "rtsp://" & networkaddress
                ' The copy is taken before the brand code rewrites networkaddress, so brands 4 and
                ' 5 build their second URL from the plain base; brands 1 to 3 clear it so only one
                ' URL is tried.
                Dim alternateaddress As String = networkaddress
                If networkport = 0 Then
                    networkport = 80
                End If
                Dim overhttp As Boolean = False
                Dim keepalivemethod As String = ""
                Dim panasonicmode As Boolean = False
                Select Case devicetype.brandid
                    Case 1
                        ' IIf yields 1 when the camera streams its own audio and 0 otherwise, so
                        ' the composed URL asks for audio only in that case.
                        networkaddress = cURLHelper.ComposeAxis(networkaddress, port, videochannel, streamrow.mediatypeid, videowidth, videoheight, framerate, compression, bitrate, maxbitrate, bitratepriority, rotation, IIf(streamaudio, 1, 0))
                        alternateaddress = ""
                    Case 2
                        networkaddress = cURLHelper.ComposeIQeye(networkaddress, IIf(streamaudio, 1, 0), (profile = "axrtsphttp"))
                        alternateaddress = ""
                    Case 3
                        networkaddress = cURLHelper.ComposeioImage(networkaddress, port, sensor)
                        alternateaddress = ""
                    Case 4
                        networkaddress = cURLHelper.ComposeSanyo(networkaddress, port, streamrow.mediatypeid, sensor)
                        alternateaddress = cURLHelper.ComposeSanyo2(alternateaddress, port, streamrow.mediatypeid, sensor)
                    Case 5
                        networkaddress = cURLHelper.ComposePanasonic(networkaddress, videochannel, streamrow.mediatypeid, sensor, (profile = "axrtsphttp"))
                        alternateaddress = cURLHelper.ComposePanasonic2(alternateaddress, videochannel, streamrow.mediatypeid, sensor, (profile = "axrtsphttp"))
                        ' Brand 5 tunnels RTSP over HTTP and turns on its special parser mode;
                        ' only the model prefix below adds a GET_PARAMETER keepalive, and other
                        ' models keep an empty keepalive method.
                        overhttp = True
                        panasonicmode = True
                        If devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then
                            keepalivemethod = "GET_PARAMETER"
                        End If
                End Select
                ' The stream profile picks UDP, TCP or HTTP transport for RTP.
                Dim transport As RTPTransport = gettransportfromprofile(profile)

                ' Each device gets its own local RTP base port, spaced four apart: device 1 uses
                ' STARTRTPPORT, device 3 uses STARTRTPPORT + 8.
                basertspparsers(deviceid - 1) = New cRTSPParser(devicetype.brandid, serverid, deviceid, networkaddress, RTSPPORT, username1, password1, transport, STARTRTPPORT + (deviceid - 1) * 4, streamaudio, timer, False, networkport, devicerow.usessl, keepalivemethod, alternateaddress, overhttp, panasonicmode)
                ' Metadata is only hooked up for HTTP-tunnelled sessions, which here means brand
                ' 5.
                If overhttp Then
                    basertspparsers(deviceid - 1).ProvideMetaData("M", New MetaDataCallback(AddressOf metadatahandlerasync))
                End If

            ' ONVIF devices pass the raw address, profile token and media service address to the
            ' parser, so dynamicaddressrow must be present for this media type.
            Case 0
                ' ONVIF RTSP
                If useaudio Then
                    ' Audio
                    Select Case audiodevicetype.brandid
                        Case 1
                            baseaudioparsers(deviceid - 1) = New cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, DEVICETIMEOUT, audiodevicerow.usessl, deviceid, timer)
                    End Select
                End If
                Dim networkaddress As String = address1
                Dim networkaddress1 As String = ""
                ' Only the port is used from this call, defaulting to 80 when the address has
                ' none.
                Dim networkport As Integer = cCommon.GetNetworkPort(networkaddress, networkaddress1)
                If networkport = 0 Then
                    networkport = 80
                End If
                Dim transport As RTPTransport = gettransportfromprofile(profile)
                baseonvifrtspparsers(deviceid - 1) = New cONVIFRTSPParser(devicetype.brandid, serverid, deviceid, address1, RTSPPORT, token, username1, password1, transport, STARTRTPPORT + (deviceid - 1) * 4, streamaudio, timer, networkport, devicerow.usessl, dynamicaddressrow.mediaservice, devicetype.authtype)
        End Select
    End Sub

    ''' <summary>
    ''' Maps a stream profile name to an RTP transport. An unknown profile falls off the end and
    ''' returns the enum's default zero value.
    ''' </summary>
    Private Function gettransportfromprofile(profile As String) As RTPTransport
        Select Case profile
            Case "axrtpu"
                Return RTPTransport.udp
            Case "axrtsp"
                Return RTPTransport.tcp
            Case "axrtsphttp"
                Return RTPTransport.http
        End Select
    End Function

    ''' <summary>
    ''' Opens the device's matrix channel and points it at the parsers that attachmainmediaparser
    ''' stored, so it must run after that method for the same device and cluster flag.
    ''' </summary>
    Private Sub attachmatrixchannel(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal streamrow As atscommon.cServerDataSet.STREAMSRow, ByVal cluster As Boolean)
        Dim deviceid As Short
        If Not cluster Then
            deviceid = CShort(devicerow.id)
        Else
            deviceid = CShort(devicerow.id + 200)
        End If
        ' The channel is opened encrypted only when the row's encrypt value is exactly 1.
        basematrix.OpenChannel(deviceid, devicerow.encrypt = 1)
        ' The media type is matched the same way as during parser creation; every type other than
        ' 0 and 1 reads the RTSP slot.
        Select Case streamrow.mediatypeid
            Case 0
                ' ONVIF RTSP
                basematrix.SetVideoParserReference(deviceid, baseonvifrtspparsers(deviceid - 1))
            Case 1
                ' MJPEG
                basematrix.SetVideoParserReference(deviceid, basemjpegparsers(deviceid - 1))
            Case Else
                ' MPEG or GENERIC RTSP
                basematrix.SetVideoParserReference(deviceid, basertspparsers(deviceid - 1))
        End Select
        ' The audio reference is set only when a parser exists, whether camera or external audio.
        If Not baseaudioparsers(deviceid - 1) Is Nothing Then
            basematrix.SetAudioParserReference(deviceid, baseaudioparsers(deviceid - 1))
        End If
        ' The row's persistent flag is passed to the matrix for this channel's parsers.
        basematrix.SetParserPersistence(deviceid, devicerow.persistent)
    End Sub

    ''' <summary>
    ''' finalclose is passed through to the matrix, and detachdevice also uses it to decide on the
    ''' upload matrix and RTSP detach.
    ''' </summary>
    Private Sub detachmatrixchannel(ByVal deviceid As Short, finalclose As Boolean)
        basematrix.CloseChannel(deviceid, finalclose)
    End Sub

    ''' <summary>
    ''' Closes the device's channel on the separate upload matrix.
    ''' </summary>
    Private Sub detachuploadmatrixchannel(ByVal deviceid As Short)
        uploadmatrix.CloseChannel(deviceid)
    End Sub

    ''' <summary>
    ''' Tears down one attached device and empties all of its slots so the same id can be attached
    ''' again. The descriptor slot must be filled, since it is read first.
    ''' </summary>
    Private Sub detachdevice(ByVal deviceid As Short, finalclose As Boolean)
        Dim alarm(2) As String
        ' Clients are told, through the three-part command "ptz", "unlock", id, that the device's
        ' PTZ lock is released before it goes away.
        If basedevicedescriptors(deviceid - 1).ptzlocked Then
            alarm(0) = "ptz"
            alarm(1) = "unlock"
            alarm(2) = cConvert.ToString(deviceid)
            clientcommander.SendCommandToAll(alarm)
        End If
        ' The license plate engine is told to drop this device only when it exists and the device
        ' was attached to it.
        If Not lprengine Is Nothing Then
            If basedevicedescriptors(deviceid - 1).licenseplatesattached Then
                lprengine.SetDevice(deviceid, 0)
            End If
        End If
        ' Helper components are detached before the matrix channel is closed and before the
        ' parsers they may read from are released.
        detachedgestorage(deviceid)
        detacheventparser(deviceid)
        detachtour(deviceid)
        detachipping(deviceid)
        detachioparser(deviceid)
        detachmotionparser(deviceid)
        detachptzdriver(deviceid)
        detachmatrixchannel(deviceid, finalclose)
        ' The upload matrix channel is closed only on a non-final detach; on final close the
        ' matrix call alone is made.
        If Not finalclose Then
            detachuploadmatrixchannel(deviceid)
        End If
        ' Audio and MJPEG parsers are detached through their cHTTPParser base; each slot is
        ' cleared so later attach or matrix code sees Nothing.
        If Not baseaudioparsers(deviceid - 1) Is Nothing Then
            DirectCast(baseaudioparsers(deviceid - 1), cHTTPParser).Detach()
            baseaudioparsers(deviceid - 1) = Nothing
        End If
        If Not basemjpegparsers(deviceid - 1) Is Nothing Then
            DirectCast(basemjpegparsers(deviceid - 1), cHTTPParser).Detach()
            basemjpegparsers(deviceid - 1) = Nothing
        End If
        ' Only the RTSP parser's Detach takes finalclose.
        If Not basertspparsers(deviceid - 1) Is Nothing Then
            basertspparsers(deviceid - 1).Detach(finalclose)
            basertspparsers(deviceid - 1) = Nothing
        End If
        If Not baseonvifrtspparsers(deviceid - 1) Is Nothing Then
            baseonvifrtspparsers(deviceid - 1).Detach()
            baseonvifrtspparsers(deviceid - 1) = Nothing
        End If
        ' Multicast is detached after the parsers, and the descriptor is released after that.
        detachmulticast(deviceid)
        'must be last command
        basedevicedescriptors(deviceid - 1).Dispose()
        ' The descriptor is read at the start of this method for the PTZ and plate checks, so it
        ' is disposed and cleared only after every other step.
        basedevicedescriptors(deviceid - 1) = Nothing
    End Sub

    ''' <summary>
    ''' Creates the PTZ driver for the device's brand and gives it the shared timer. Brands other
    ''' than 0, 1, 4 and 5 get no driver and the slot is left unchanged.
    ''' </summary>
    Private Sub attachptzdriver(ByVal devicerow As atscommon.cServerDataSet.DEVICESRow, ByVal streamrow As atscommon.cServerDataSet.STREAMSRow, ByVal devicetype As atscommon.cDeviceType, ByVal dynamicaddressrow As atscommon.cServerDataSet.DYNAMICADDRESSRow, ByVal cluster As Boolean)
        ' Attach ports, connect
        Dim deviceid As Short
        If Not cluster Then
            deviceid = CShort(devicerow.id)
        Else
            deviceid = CShort(devicerow.id + 200)
        End If
        ' Relative zoom is turned on when the device type's relativezoom value is 0, not 1.
        Dim relativezoom As Boolean = (devicetype.relativezoom = 0)
        ' port starts at 0; the ONVIF branch passes it unchanged.
        Dim port As Integer
        Select Case devicetype.brandid
            Case 0
                ' ONVIF
                If isdynamicversionsupported(deviceid, 1, 2, cluster, True) Then
                    ' Whether the device reports a dynamic version matching 1 and 2 decides
                    ' between the two ONVIF driver classes, which take the same arguments.
                    baseptzdrivers(deviceid - 1) = New cONVIFPTZDriver102(devicerow.address, port, devicerow.username, devicerow.password, relativezoom, devicerow.usessl, streamrow.token, dynamicaddressrow.mediaservice, dynamicaddressrow.ptzservice, devicetype.authtype)
                    baseptzdrivers(deviceid - 1).timer = timer
                Else
                    baseptzdrivers(deviceid - 1) = New cONVIFPTZDriver101(devicerow.address, port, devicerow.username, devicerow.password, relativezoom, devicerow.usessl, streamrow.token, dynamicaddressrow.mediaservice, dynamicaddressrow.ptzservice, devicetype.authtype)
                    baseptzdrivers(deviceid - 1).timer = timer
                End If
            Case 1
                ' Axis
                If devicetype.ports > 1 Then
                    ' Multi-port device types use the row's port, and single-port types start from
                    ' 0.
                    port = devicerow.port
                Else
                    port = 0
                End If
                ' The virtual channel is used only when no port was chosen: a single-port type
                ' with virtual 2 gets port 2, while a four-port type with row port 3 keeps 3.
                If port = 0 And streamrow.virtual > 0 Then
                    port = streamrow.virtual
                End If
                baseptzdrivers(deviceid - 1) = New cAxisPTZDriver(devicerow.address, port, devicerow.username, devicerow.password, relativezoom, devicerow.usessl)
                baseptzdrivers(deviceid - 1).timer = timer
            Case 4
                ' Sanyo
                baseptzdrivers(deviceid - 1) = New cSanyoPTZDriver(devicerow.address, devicerow.username, devicerow.password, devicerow.usessl)
                baseptzdrivers(deviceid - 1).timer = timer
            Case 5
                ' Panasonic
                Dim newmodels() As String = {"WV-NS202", "WV-NS95", "WV-NW96", "WV-SC38", "WV-SW39", "WV-SW59", "WV-SC58"}
                ' The model list is matched by name prefix, ignoring case, and the first hit is
                ' enough to mark the device as new.
                Dim isnew As Boolean = False
                For i As Integer = 0 To UBound(newmodels)
                    If devicetype.typename.StartsWith(newmodels(i), StringComparison.OrdinalIgnoreCase) Then
                        isnew = True
                        Exit For
                    End If
                Next
                ' For brand 5 the port is the virtual channel when positive, and otherwise stays
                ' 0.
                If streamrow.virtual > 0 Then
                    port = streamrow.virtual
                End If
                ' isnew is passed to the driver so listed models are handled as new ones.
                baseptzdrivers(deviceid - 1) = New cPanasonicPTZDriver(devicerow.address, port, devicerow.username, devicerow.password, devicerow.usessl, isnew)
                baseptzdrivers(deviceid - 1).timer = timer
        End Select
    End Sub

    Private Sub detachptzdriver(ByVal deviceid As Short)
        ' An empty slot is allowed, so detaching a device without a driver does nothing.
        If baseptzdrivers(deviceid - 1) Is Nothing Then
            Exit Sub
        End If
        ' The driver is closed before the slot is cleared so it can release its resources.
        baseptzdrivers(deviceid - 1).Close()
        baseptzdrivers(deviceid - 1) = Nothing
    End Sub

    ''' <summary>
    ''' Stops the whole service in order: worker threads, replication, discovery and network
    ''' listeners first, then the matrix, client media receivers, cluster and local devices, and
    ''' finally timers, database data and the check timer.
    ''' </summary>
    Private Sub shutdowncore()
        ' Release devices & threads objects, shutdown parsers
        detachthreads()
        ' The updater may be absent, so it is checked before cancelling a download; the mailer is
        ' closed without a check.
        stopdatareplication()
        detachwsdiscovery()
        If Not updater Is Nothing Then
            updater.DownloadCancel()
        End If
        mainmailer.Close()
        detacheventnetreceiver()
        detacheventhandletimers()
        detacheventsourcetimers()
        detachmatrix()

        ' Close client only media data interface
        For Each kvp As KeyValuePair(Of Long, cTCPServerReceiver) In clientmediareceivers
            ' Each client-only media receiver is closed, and the dictionary itself is left as is.
            kvp.Value.Close()
        Next
        ' Cluster devices are detached only when a cluster server id is set, and always with final
        ' close.
        If clusterserverid > 0 Then
            detachclusterdevices(True)
        End If
        ' Local devices are detached after the matrix and cluster devices.
        detachbasedevices()
        detachlprengine()
        detachconnectionprovider()
        If Not clientcommander Is Nothing Then
            clientcommander.Close()
        End If
        detachrecorders()
        detachvirtualserver()
        detachnetmanager()
        detachspecialtimers()
        detachtimers()
        closeadministratorcommander()
        If Not administratorwatchdog Is Nothing Then
            administratorwatchdog.Dispose()
        End If
        detachdbdata()
        ' Change with -1, -1 stops the check timer from firing again before it is disposed.
        checktimer.Change(-1, -1)
        checktimer.Dispose()
        Dim currentDomain As AppDomain = AppDomain.CurrentDomain
        ' The unhandled exception handler is removed last, so it stays active while all the steps
        ' above run.
        RemoveHandler currentDomain.UnhandledException, AddressOf unhandledhandler
    End Sub

End Class
