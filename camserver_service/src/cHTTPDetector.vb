Imports System.Net.Sockets
Imports dalvenia
Imports System.Text

Public Class cHTTPDetector

    ''' <summary>
    ''' Raised from the thread-pool worker when a detection ends, carrying the caller's context
    ''' value and the filled-in params; basicresult tells the outcome (0 found, -1 host unreachable,
    ''' -2 reachable but not recognised).
    ''' </summary>
    Public Event DeviceDetected(ByVal clientcontext As Int16, ByVal params As cAsyncDetectParams)

    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"
    Private Const AXISCMDTYPE As String = "/axis-cgi/view/param.cgi?action=list&group=root.Brand.ProdNbr"
    Private Const IQEYECMDTYPE As String = "/get.oid?2.8"
    Private Const IOIMAGECMDTYPE As String = "/execute.cgi?opname=get_unit_info"
    Private Const AXIS2CMDTYPE As String = "/axis-cgi/admin/getparam.cgi?root.BRAND.PRODNBR"
    Private Const SANYOCMDTYPE As String = "/cgi-bin/cam_set.cgi?status=1"
    Private Const PANASONICCMDTYPE As String = "/cgi-bin/getinfo?FILE=1"
    Private Const ATEASCMDTYPE As String = "/ateasdetect?hash="

    ''' <summary>
    ''' Milliseconds allowed for each single 1024-byte read of a response body; this is separate
    ''' from the per-request timeout passed by the caller.
    ''' </summary>
    Private Const READTIMEOUT As Integer = 20000

    Private devicetypes As atscommon.cAdministratorDataSet.DEVICETYPESDataTable

    ''' <summary>
    ''' Set by tcpconnect and read afterwards by both detection paths to build every URL, so
    ''' tcpconnect must have succeeded before either path runs.
    ''' </summary>
    Private tcpsocket As Socket
    Private remoteendpoint As Net.IPEndPoint

    ''' <summary>
    ''' Held in instance fields, so every httprequest call on this object overwrites the request and
    ''' response of the previous one.
    ''' </summary>
    Private request As Net.HttpWebRequest
    Private response As Net.HttpWebResponse

    ''' <summary>
    ''' Seven probe paths, indexes 0 to 6; entry 6 is rebuilt on every StartDetectDevice call
    ''' because the password hash is appended to it.
    ''' </summary>
    Private commands(6) As String
    Private tcptimer As Threading.Timer

    Public Sub New()
        commands(0) = AXISCMDTYPE
        commands(1) = IQEYECMDTYPE
        commands(2) = IOIMAGECMDTYPE
        commands(3) = AXIS2CMDTYPE
        commands(4) = SANYOCMDTYPE
        commands(5) = PANASONICCMDTYPE
        commands(6) = ATEASCMDTYPE
        ' Created disarmed (due time and period -1); tcpconnect arms it only for the duration of
        ' one Connect call.
        tcptimer = New Threading.Timer(AddressOf tcptimerelapsed, Nothing, -1, -1)
    End Sub

    ''' <summary>
    ''' Accepts a profile only when it is not Nothing and has a non-empty token and name, each at
    ''' most 200 characters long; the video and audio checks do not affect the result.
    ''' </summary>
    Public Shared Function CheckProfile(ByVal profile As dalvenia.Profile) As Boolean
        If profile Is Nothing Then Return False
        Dim videook, audiook, retval As Boolean
        videook = (profile.VideoSourceConfiguration IsNot Nothing) And (profile.VideoEncoderConfiguration IsNot Nothing)
        audiook = (profile.AudioSourceConfiguration IsNot Nothing) And (profile.AudioEncoderConfiguration IsNot Nothing)
        If profile.token Is Nothing OrElse profile.token = "" Then Return False
        If profile.Name Is Nothing OrElse profile.Name = "" Then Return False
        ' Example: a 201-character token returns False even when the name is valid.
        If profile.token.Length > 200 Or profile.Name.Length > 200 Then Return False
        retval = True
        Return retval
    End Function

#Region "Public methods"

    ''' <summary>
    ''' Copies the arguments into a new cAsyncDetectParams and returns at once; the probing runs on
    ''' a thread-pool thread and its result arrives only through DeviceDetected.
    ''' </summary>
    Public Sub StartDetectDevice(ByVal id As Long, ByVal clientcontext As Int16, ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal types As atscommon.cAdministratorDataSet.DEVICETYPESDataTable, ByVal prioritizeonvif As Boolean, ByVal createuser As Boolean)

        Dim params As New cAsyncDetectParams(id)
        params.clientcontext = clientcontext
        params.address = address
        params.username = username
        params.password = password
        params.timeout = timeout
        params.prioritizeonvif = prioritizeonvif
        params.createuser = createuser
        devicetypes = types

        ' Reset to the bare path first so the hash of an earlier call's password is never carried
        ' over.
        commands(6) = ATEASCMDTYPE
        ' The password's UTF-8 bytes are Base64-encoded and then URL-escaped, so "ab" becomes
        ' "YWI=" and is sent as "YWI%3D"; an empty password leaves the path with an empty hash
        ' value.
        If password <> "" Then commands(6) = commands(6) & Uri.EscapeDataString(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(password)))

        ' From here on the work runs off the caller's thread, and params is the only object passed
        ' to it.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf detectdevicecore, params)

    End Sub

    Public Sub Close()
        ' Disposing the timer means a later tcpconnect on this object would fail when it tries to
        ' arm it.
        tcptimer.Dispose()
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Runs the whole detection for one request: first a bare TCP reachability check, then the
    ''' native HTTP probes and the ONVIF probe in the order the caller chose, and finally one
    ''' DeviceDetected event with the result code.
    ''' </summary>
    Private Sub detectdevicecore(ByVal state As Object)

        Dim success As Boolean
        Dim params As cAsyncDetectParams = CType(state, cAsyncDetectParams)
        ' Addresses starting with "[atsm]" (any case) skip all network work and are reported at
        ' once as a native, non-ONVIF device with type id 10001.
        If params.address.StartsWith("[atsm]", StringComparison.OrdinalIgnoreCase) Then
            params.basicisonvif = False
            params.basicresult = 0
            params.outnativetypeid = 10001
            RaiseEvent DeviceDetected(params.clientcontext, params)
            Exit Sub
        Else
            Dim Name As String = ""
            ' A returned port of 0 falls back to 80; Name is the host that is then resolved and
            ' connected to.
            Dim Port As Integer = atscommon.cCommon.GetNetworkPort(params.address, Name)
            If (Port = 0) Then Port = 80

            ' A failed connect is reported as -1 and neither detection path runs, because both
            ' rely on remoteendpoint from this call.
            If tcpconnect(Name, Port, params.timeout) = -1 Then
                params.basicresult = -1
                RaiseEvent DeviceDetected(params.clientcontext, params)
                Exit Sub
            End If
        End If

        ' The second method is tried only if the first one returns False, so at most one of them
        ' fills the output fields with a success.
        If params.prioritizeonvif Then

            success = detectdevicecoreonvif(params)

            If success = False Then

                success = detectdevicecorenative(params)

            End If

        Else

            success = detectdevicecorenative(params)

            If success = False Then

                success = detectdevicecoreonvif(params)

            End If

        End If

        ' Success from either path gives basicresult 0; failure of both gives -2, which lets a
        ' listener tell "unreachable" from "not recognised".
        If success Then

            params.basicresult = 0
            RaiseEvent DeviceDetected(params.clientcontext, params)

        Else

            params.basicresult = -2
            RaiseEvent DeviceDetected(params.clientcontext, params)


        End If

    End Sub

    ''' <summary>
    ''' Sends each probe path in order and stops at the first reply that can be parsed into a model
    ''' string, then maps that string to a device type id by the longest matching type-name prefix.
    ''' </summary>
    Private Function detectdevicecorenative(ByVal params As cAsyncDetectParams) As Boolean

        Dim commandresult As String
        Dim indexa, indexb As Integer
        Dim nativename As String = ""
        Dim devicetypename, matchingdevicetypename As String

        matchingdevicetypename = ""
        Dim idx As Integer = 0
        ' Order matters: an earlier path that yields a name wins, even if a later one would give a
        ' better match.
        For idx = 0 To UBound(commands)

            ' httprequest returns "" on any failure or an empty body, so such a probe is simply
            ' skipped.
            commandresult = httprequest(HTTP & remoteendpoint.ToString + commands(idx), params.username, params.password, params.timeout)
            If commandresult = "" Then Continue For

            Select Case idx

                Case 0 ' Axis
                    ' Ex: root.Brand.ProdNbr=211-001
                    If (commandresult.StartsWith("root.Brand.ProdNbr=") = True) Then

                        ' The name is everything after the last '=', prefixed and uppercased with
                        ' trailing spaces and line breaks removed; for the sample reply
                        ' "root.Brand.ProdNbr=211-001" plus a newline the result is the prefix
                        ' followed by "211-001".
                        indexa = commandresult.LastIndexOf("="c)
                        nativename = "AXIS" & commandresult.Substring(indexa + 1)
                        nativename = nativename.TrimEnd(New Char() {" "c, vbLf, vbCr}).ToUpperInvariant()
                        Exit For

                    End If

                Case 1 ' Iqeye 1
                    '<title>IQinvision | IQeye | Leader In Megapixel Surveillance</title> 
                    indexa = commandresult.IndexOf("IQEYE", StringComparison.InvariantCultureIgnoreCase)
                    If indexa > -1 Then

                        indexb = commandresult.IndexOf("<"c, indexa)
                        If indexb > -1 Then

                            nativename = commandresult.Substring(indexa, indexb - indexa).ToUpperInvariant
                            Exit For

                        End If

                    End If

                    '<title>IQeye | IQeye845W</title>
                    indexa = commandresult.IndexOf("IQ")
                    ' Second attempt, this time case-sensitive: the name runs from the first "IQ"
                    ' to the next '<'; if neither search finds a '<' after its match, the loop
                    ' goes on to the next probe.
                    If indexa > -1 Then ' IQ

                        indexb = commandresult.IndexOf("<"c, indexa)
                        If indexb > -1 Then

                            nativename = commandresult.Substring(indexa, indexb - indexa).ToUpperInvariant
                            Exit For

                        End If

                    End If

                Case 2 ' IOImage
                    ' ex: box_type: ACTi TCM-7500
                    indexa = commandresult.IndexOf("box_type: ", StringComparison.InvariantCulture)
                    ' The value runs from after the key to the first CR or LF; a reply whose value
                    ' is not followed by a line break is not accepted.
                    If indexa > -1 Then

                        indexb = commandresult.IndexOfAny(New Char() {vbLf, vbCr}, indexa)
                        If indexb > -1 Then

                            nativename = commandresult.Substring(indexa + "box_type: ".Length, indexb - indexa - "box_type: ".Length)
                            Exit For

                        End If

                    End If

                Case 3 ' AXIS2
                    'root.BRAND.PRODNBR=A214 NETWORK MOVIOLA

                    If (commandresult.StartsWith("root.BRAND.PRODNBR=") = True) Then

                        indexa = commandresult.LastIndexOf("="c)
                        nativename = "AXIS" & commandresult.Substring(indexa + 1)
                        nativename = nativename.TrimEnd(New Char() {" "c, vbLf, vbCr}).ToUpperInvariant()
                        Exit For

                    End If

                Case 4 ' Sanyo
                    'model_name:  VCC-HD3400n
                    indexa = commandresult.IndexOf("model_name:", StringComparison.InvariantCulture)
                    If indexa > -1 Then
                        indexb = commandresult.IndexOfAny(New Char() {vbLf, vbCr}, indexa)
                        If indexb > -1 Then
                            nativename = commandresult.Substring(indexa + "model_name:".Length, indexb - indexa - "model_name:".Length)
                            ' Parentheses and spaces are trimmed from both ends, so the two spaces
                            ' after "model_name:" in the sample reply do not end up in the name.
                            nativename = nativename.Trim(New Char() {"("c, ")"c, " "c})
                            Exit For
                        End If
                    End If

                Case 5 ' Panasonic
                    'CPU=FFFA
                    'NAME=Panasonic BB-HCM331
                    'MODEL=11
                    'DATE=2008.09.03
                    indexa = commandresult.IndexOf("NAME=", StringComparison.InvariantCulture)
                    If indexa > -1 Then
                        indexb = commandresult.IndexOfAny(New Char() {vbLf, vbCr}, indexa)
                        If indexb > -1 Then
                            nativename = commandresult.Substring(indexa + "NAME=".Length, indexb - indexa - "NAME=".Length)
                            Exit For
                        End If
                    End If

                Case 6 'NORTEVIO

                    'devicetype=IQ830

                    If (commandresult.StartsWith("devicetype=") = True) Then

                        ' Unlike the other branches, the value after the last '=' is not
                        ' uppercased and only line breaks are trimmed.
                        indexa = commandresult.LastIndexOf("="c)
                        nativename = commandresult.Substring(indexa + 1)
                        nativename = nativename.TrimEnd(New Char() {vbLf, vbCr})
                        Exit For

                    End If
                Case Else

            End Select

        Next idx

        ' No probe produced a name, so there is nothing to match against the device type table.
        If nativename = "" Then Return False

        ' devicetypes is the table passed to the most recent StartDetectDevice call on this
        ' object.
        For idx = 0 To devicetypes.Count - 1
            devicetypename = devicetypes(idx).typename
            ' A type is chosen only if its name starts the native name and is longer than the best
            ' match so far; with "ABC123" and types "ABC" and "ABC12", "ABC12" and its id win, and
            ' an empty type name can never be chosen.
            If ((nativename.IndexOf(devicetypename) = 0) AndAlso _
                (devicetypename.Length > matchingdevicetypename.Length)) Then
                matchingdevicetypename = devicetypename
                params.outnativetypeid = devicetypes(idx).id
            End If
        Next

        ' outnativetypeid has already been written inside the loop; a native name that matched no
        ' type returns False so the caller can try ONVIF.
        If matchingdevicetypename <> "" Then

            params.basicisonvif = False
            Return True

        End If
        Return False

    End Function

    ''' <summary>
    ''' Returns 0 if a TCP connection to the host and port can be opened within the timeout and -1
    ''' otherwise; the socket is closed right away, so only reachability is tested and
    ''' remoteendpoint is kept for the HTTP and ONVIF calls.
    ''' </summary>
    Private Function tcpconnect(ByVal address As String, ByVal port As Integer, ByVal timeout As Integer) As Integer

        Dim ok As Boolean
        Dim hostaddress As Net.IPAddress = Nothing

        ' A literal IP address is used as it is; anything else goes through DNS, and lookup errors
        ' or an empty address list give -1.
        If (Not Net.IPAddress.TryParse(address, hostaddress)) Then

            Dim dnsentry As Net.IPHostEntry

            Try
                dnsentry = Net.Dns.GetHostEntry(address)
            Catch ex As Exception
                Return -1
            End Try

            If ((dnsentry.AddressList Is Nothing) OrElse _
                (UBound(dnsentry.AddressList) = -1)) Then
                Return -1
            End If

            ' The first IPv4 address in the DNS reply is used; if it has none the method returns
            ' -1, since the socket below is IPv4 only.
            For Each hostaddress In dnsentry.AddressList
                If (hostaddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork) Then
                    ok = True
                    Exit For
                End If
            Next

            If (Not ok) Then
                Return -1
            End If

        End If

        If hostaddress Is Nothing Then Return -1

        tcpsocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork,
                                        Net.Sockets.SocketType.Stream,
                                        Net.Sockets.ProtocolType.Tcp)
        remoteendpoint = New Net.IPEndPoint(hostaddress, port)

        ' Arms the one-shot timer; if Connect is still blocked when it fires, tcptimerelapsed
        ' closes the socket, Connect throws and the result becomes -1.
        tcptimer.Change(timeout, -1)

        Dim result As Integer
        Try
            tcpsocket.Connect(remoteendpoint)
            result = 0
        Catch ex As Exception
            result = -1
        End Try

        ' Disarming after Close stops a late timer from closing a socket that is already finished.
        tcpsocket.Close()
        tcptimer.Change(-1, -1)

        Return result

    End Function

    ''' <summary>
    ''' Performs one GET and returns the whole body as ASCII text, or "" for an invalid URL, a
    ''' failed request, an error status or an unreadable stream.
    ''' </summary>
    Private Function httprequest(ByVal page As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer) As String

        Dim requesturi As Uri

        Try
            requesturi = New Uri(page)
        Catch ex As Exception
            Return ""
        End Try

        Dim strbuilt As String
        Dim b(1023) As Byte, sz As Integer
        ' httpreq
        request = CType(Net.HttpWebRequest.Create(requesturi), Net.HttpWebRequest)
        ' Credentials are attached only when a user name or password is given; an anonymous
        ' request is sent otherwise.
        request.PreAuthenticate = True
        request.Proxy = Nothing
        request.Timeout = timeout
        request.KeepAlive = False

        If (username <> "") Or (password <> "") Then
            Dim machinecredentials As New Net.NetworkCredential(username, password)
            request.Credentials = machinecredentials
        End If

        ' Raises the per-endpoint connection limit to 100 so that many requests to the same device
        ' are not queued behind each other.
        If request.ServicePoint.ConnectionLimit <> 100 Then
            request.ServicePoint.ConnectionLimit = 100
        End If

        Try
            ' Error statuses arrive as WebException; their response is closed so its connection is
            ' released before returning "".
            response = CType(request.GetResponse(), Net.HttpWebResponse)
        Catch ex As Net.WebException
            If ex.Response IsNot Nothing Then
                Try
                    ex.Response.Close()
                Catch ex1 As Exception

                End Try
            End If
            Return ""
        Catch ex As Exception
            ' 24/02/2009
            ' senza il catch viene istanziato criticamente l'equipment
            ' quando il client ha problemi a servire la pagina ad onde esegue
            ' il detect del device type.
            Return ""
        End Try

        '24/09/2008 introdotta unahttpreadstream normalizziato rispetto al server
        Dim responsestream As IO.Stream = Nothing
        Dim failed As Boolean

        Try
            responsestream = response.GetResponseStream()
        Catch ex As Exception
            failed = True
        End Try

        If failed = True Then
            Try
                response.Close()
            Catch ex1 As Exception

            End Try
            Return ""

        End If

        strbuilt = ""

        ' Reads until the stream ends, fails or stalls; any of these ends the loop with the text
        ' gathered so far.
        While (True)
            Dim handle As New Threading.ManualResetEvent(False)
            ' Each read gets a fresh event and a one-shot wait of READTIMEOUT ms; if the event is
            ' not set in time, readtimercallback closes the stream so a blocked Read throws and sz
            ' becomes 0.
            Threading.ThreadPool.RegisterWaitForSingleObject(handle, New Threading.WaitOrTimerCallback(AddressOf readtimercallback), responsestream, READTIMEOUT, True)
            Try
                sz = responsestream.Read(b, 0, 1024)
            Catch ex As Exception
                sz = 0
            End Try
            ' Setting the event after the read makes the pending wait complete as not timed out,
            ' so the callback leaves the stream open.
            handle.Set()
            If sz <= 0 Then Exit While
            ' ASCII decoding is per byte, so a multibyte character split across two 1024-byte
            ' chunks causes no extra error; bytes above 127 become '?'.
            strbuilt = strbuilt & Encoding.ASCII.GetString(b, 0, sz)
        End While


        Try
            responsestream.Close()
        Catch ex As Exception

        End Try

        Return strbuilt

    End Function

    ''' <summary>
    ''' Closes the response stream only when the per-read wait really timed out; a signalled wait
    ''' does nothing.
    ''' </summary>
    Private Sub readtimercallback(ByVal state As Object, ByVal timedout As Boolean)

        If (timedout = False) Then Return

        Dim s As IO.Stream = CType(state, IO.Stream)
        Try
            s.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Disarms the timer first so it cannot fire again, then closes the socket to break a Connect
    ''' that is still blocking.
    ''' </summary>
    Private Sub tcptimerelapsed(ByVal sender As Object)
        tcptimer.Change(-1, -1)
        tcpsocket.Close()
    End Sub

    ''' <summary>
    ''' Queries the ONVIF device service and then the media service on the connected endpoint,
    ''' trying digest and then plain-text UsernameToken authentication, and on success fills params
    ''' with a dynamic device type, valid profiles, relative service addresses and supported
    ''' versions.
    ''' </summary>
    Private Function detectdevicecoreonvif(ByVal params As cAsyncDetectParams) As Boolean

        Dim devicetype As New atscommon.cDeviceType
        Dim cameraname, serialnumber, hardwareid, firmwareid, manufacturer, mediaaddress, ptzaddress, eventaddress, analyticsaddress, imagingaddress As String
        Dim audiosourceconfigurations() As AudioSourceConfiguration
        Dim authtype, idx As Integer
        Dim devicecapabilities As Capabilities

        Dim device As New DeviceBinding()

        ' Always the standard device-service path over plain HTTP on the endpoint found by
        ' tcpconnect.
        device.Url = HTTP & remoteendpoint.ToString & "/onvif/device_service"
        device.PreAuthenticate = True
        device.Proxy = Nothing
        device.Timeout = params.timeout

        ' When requested, an administrator user with the given credentials is created first; any
        ' failure of that call ends detection with False.
        If params.createuser Then

            Dim tmp_users(0) As User
            tmp_users(0) = New User
            tmp_users(0).UserLevel = UserLevel.Administrator
            tmp_users(0).Username = params.username
            tmp_users(0).Password = params.password
            ' NOTE: for some devices this is not always a userpassword
            ' Panasonic WV-SC587 for instance generate an empty pwd
            ' after this operation. On next iteration GetDeviceInformation fails
            ' and this equipment is not detected any more. A different approach
            ' must be implemented.
            Try : device.CreateUsers(tmp_users) : Catch ex As Exception : device.Dispose() : Return False : End Try

        End If

        'use the digest authentication protocol on the device needed to execute the 
        'GetDeviceInformation query.
        'The username used here must be an admin-user otherwise the operation fails.
        authtype = 2

        Dim failed As Boolean

        ' authtype starts at 2 (digest) and drops by one after each failure; reaching 0 means both
        ' methods failed and detection returns False.
        While True

            'first trace we used UsernameToken authentication then if executed well we called the GetDeviceInformation operations
            'otherwise would be an error to call GetDeviceInformation successively on the same chanell.

            If (params.username <> "") And (params.password <> "") Then
                ' With an empty user name or password no security policy is set, yet a failure
                ' still lowers authtype, so the same anonymous call can be tried twice.
                authenticateprotocol(device, params.username, params.password, authtype)
            End If

            cameraname = ""
            firmwareid = ""
            serialnumber = ""
            hardwareid = ""
            failed = False
            ' Both calls share one Try, so a failure of either one counts as an authentication
            ' failure and triggers the next attempt.
            Try
                manufacturer = device.GetDeviceInformation(cameraname, firmwareid, serialnumber, hardwareid)
                devicecapabilities = device.GetCapabilities(New CapabilityCategory() {CapabilityCategory.All})
            Catch ex As Exception
                devicecapabilities = Nothing
                failed = True
            End Try
            If failed Then
                authtype -= 1

                If authtype = 0 Then
                    device.Dispose()
                    Return False
                End If
            Else
                Exit While
            End If

        End While

        device.Dispose()

        ' Only a non-empty device capability lets the service addresses and IO counts below be
        ' read.
        If devicecapabilities Is Nothing Then Return False
        ' Some devices, such as Vivotek "VCC-HIP3100", seem to have an initial success
        ' on calling GetDeviceInformation, but the following GetCapabilities fails
        ' leaving us undefined. This was causing null exceptions below
        If (devicecapabilities.Device Is Nothing) Then Return False

        'Nodes from the most generic ONVIF document.
        params.outdynamicdeviceaddress = "/onvif/device_service"
        ' Each service address is stored relative to the host, so a port other than 80 is kept as
        ' a ":port" prefix and an absent service becomes "".
        If (devicecapabilities.Media IsNot Nothing) AndAlso (devicecapabilities.Media.XAddr IsNot Nothing) Then
            mediaaddress = getrelativeserviceaddress(devicecapabilities.Media.XAddr)
        Else
            mediaaddress = ""
        End If
        params.outdynamicmediaaddress = mediaaddress

        If (devicecapabilities.PTZ IsNot Nothing) AndAlso (devicecapabilities.PTZ.XAddr IsNot Nothing) Then
            ptzaddress = getrelativeserviceaddress(devicecapabilities.PTZ.XAddr)
        Else
            ptzaddress = ""
        End If
        params.outdynamicptzaddress = ptzaddress

        If (devicecapabilities.Events IsNot Nothing) AndAlso (devicecapabilities.Events.XAddr IsNot Nothing) Then
            eventaddress = getrelativeserviceaddress(devicecapabilities.Events.XAddr)
        Else
            eventaddress = ""
        End If
        params.outdynamiceventaddress = eventaddress

        If (devicecapabilities.Analytics IsNot Nothing) AndAlso (devicecapabilities.Analytics.XAddr IsNot Nothing) Then
            analyticsaddress = getrelativeserviceaddress(devicecapabilities.Analytics.XAddr)
        Else
            analyticsaddress = ""
        End If
        params.outdynamicanalyticsaddress = analyticsaddress

        If (devicecapabilities.Imaging IsNot Nothing) AndAlso (devicecapabilities.Imaging.XAddr IsNot Nothing) Then
            imagingaddress = getrelativeserviceaddress(devicecapabilities.Imaging.XAddr)
        Else
            imagingaddress = ""
        End If
        params.outdynamicimagingservice = imagingaddress

        Dim mediaservice As New MediaBinding

        If Not params.outdynamicmediaaddress.StartsWith(":") Then
            mediaservice.Url = HTTP & remoteendpoint.ToString & params.outdynamicmediaaddress
        Else
            mediaservice.Url = HTTP & remoteendpoint.Address.ToString & params.outdynamicmediaaddress
        End If

        mediaservice.PreAuthenticate = True
        mediaservice.Proxy = Nothing
        mediaservice.Timeout = params.timeout

        Dim profiles As Profile() = Nothing

        ' Continues from the authtype that worked for the device service; on failure it falls back
        ' once to plain text, and failing at 1 returns False.
        While True

            If (params.username <> "") And (params.password <> "") Then
                authenticateprotocol(mediaservice, params.username, params.password, authtype)
            End If

            failed = False
            Try
                profiles = mediaservice.GetProfiles()
            Catch ex As Exception
                failed = True
            End Try

            If failed Then


                If authtype = 1 Then
                    mediaservice.Dispose()
                    Return False
                End If
                authtype -= 1

            Else

                Exit While

            End If

        End While

        ' Audio configurations are optional; a failed call only means the type is stored with
        ' audiomode 0.
        Try
            audiosourceconfigurations = mediaservice.GetAudioSourceConfigurations()
        Catch
            audiosourceconfigurations = Nothing
        End Try

        If profiles Is Nothing Then

            mediaservice.Dispose()
            Return False

        End If


        If UBound(profiles) = -1 Then

            mediaservice.Dispose()
            Return False

        End If

        mediaservice.Dispose()


        ' Fills the dynamic device type; most feature flags are fixed at 0, and only the PTZ, IO,
        ' audio and authentication values come from the device.
        With devicetype

            .typename = cameraname
            ' The type name is capped at 100 characters here and the friendly name at 50 below.
            If .typename.Length > 100 Then .typename = .typename.Substring(0, 100)
            If devicecapabilities.PTZ Is Nothing Then .autptz = 0 Else .autptz = 1
            .ports = 1
            .brandid = 0
            .motiondetection = 0
            .inputs = 0
            .outputs = 0
            ' Input and output counts are clamped to 0..8, so a device reporting 12 relay outputs
            ' is stored with 8.
            If (devicecapabilities.Device.IO IsNot Nothing) Then

                .inputs = devicecapabilities.Device.IO.InputConnectors
                .outputs = devicecapabilities.Device.IO.RelayOutputs

                If (.inputs < 0) Then .inputs = 0
                If (.outputs < 0) Then .outputs = 0

                If (.inputs > 8) Then .inputs = 8
                If (.outputs > 8) Then .outputs = 8

            End If
            .audiomode = 0
            If Not audiosourceconfigurations Is Nothing AndAlso UBound(audiosourceconfigurations) > -1 Then .audiomode = 1
            .friendname = .typename
            If .friendname.Length > 50 Then .friendname = .friendname.Substring(0, 50)
            ' Records the authentication method that finally succeeded (1 plain text, 2 digest).
            .authtype = authtype
            .customstreams = 0
            .autotracking = 0
            .patrolling = 0
            .relativezoom = 0
            .fakevideo = 0
            .virtualports = 0
            .sharedtypeid = 0
            .analytics = atscommon.AnalyticFlags.None

        End With
        params.outdynamictype = devicetype

        ' The array is sized for every profile, filled only with those CheckProfile accepts, then
        ' shrunk.
        Dim profilecount As Integer = UBound(profiles) + 1
        Dim validprofilecount As Integer = 0

        Dim outdynamicprofiles(profilecount - 1) As cDynamicProfile


        For idx = 0 To profilecount - 1
            If CheckProfile(profiles(idx)) Then
                outdynamicprofiles(validprofilecount) = New cDynamicProfile
                With outdynamicprofiles(validprofilecount)
                    ' ids are the 1-based positions in the device's list, so with three profiles
                    ' where the second is rejected the stored ids are 1 and 3.
                    .id = idx + 1
                    .token = profiles(idx).token
                    .name = profiles(idx).Name
                End With
                validprofilecount += 1
            End If
        Next idx

        If (validprofilecount = 0) Then
            Return False
        End If

        ' Shrinks the array to the accepted profiles; the zero case has already returned, so the
        ' bound is never -1.
        ReDim Preserve outdynamicprofiles(validprofilecount - 1)

        Dim versions As String = ""

        ' Versions are joined as "major.minor" with commas, e.g. 2.0 and 2.10 give "2.0,2.10" once
        ' the trailing comma is trimmed.
        If (devicecapabilities.Device.System IsNot Nothing) AndAlso (devicecapabilities.Device.System.SupportedVersions IsNot Nothing) Then
            For idx = 0 To UBound(devicecapabilities.Device.System.SupportedVersions)
                versions = versions & atscomm.cConvert.ToString(devicecapabilities.Device.System.SupportedVersions(idx).Major) & "." & atscomm.cConvert.ToString(devicecapabilities.Device.System.SupportedVersions(idx).Minor) & ","
            Next idx
        End If

        versions = versions.TrimEnd(","c)

        ' A version list longer than 250 characters fails the whole ONVIF detection.
        If versions.Length > 250 Then
            Return False
        End If

        params.basicisonvif = True
        params.outdynamicid = params.dynamicid
        params.outdynamicprofiles = outdynamicprofiles
        params.outdynamicversions = versions
        Return True

    End Function

    Private Function getrelativeserviceaddress(ByVal address As String) As String

        If address = "" Then Return ""
        If address.Trim() = "" Then Return ""

        Dim serviceuri As Uri = Nothing
        If (Not Uri.TryCreate(address, UriKind.RelativeOrAbsolute, serviceuri)) Then
            Return ""
        End If

        Dim port As Integer
        ' Only absolute URLs carry a port; relative ones count as port 80, so no prefix is added.
        If serviceuri.IsAbsoluteUri Then
            port = serviceuri.Port
        Else
            port = 80
        End If

        Dim rtn As String
        ' The default port of the URL's scheme counts too, so an https address gets a ":443"
        ' prefix.
        If port <> 80 Then
            rtn = ":" & atscomm.cConvert.ToString(port)
        Else
            rtn = ""
        End If

        If (Not serviceuri.IsAbsoluteUri) Then
            ' A relative address such as "/onvif/PTZ" is returned as it is
            Return address.Trim()
        End If

        ' Did we encounter a weird address
        If (serviceuri.PathAndQuery Is Nothing) Then
            ' cam I2612 serve una risposta non conforme senza un indirizzo di servizio
            Return rtn
        End If

        ' I2612 serve una risposta non conforme con indirizzo di servizio nullo
        If serviceuri.PathAndQuery = "" Or serviceuri.PathAndQuery = "/" Then
            Return rtn
        End If

        If (Not serviceuri.PathAndQuery.StartsWith("/")) Then
            rtn = rtn & "/"
        End If
        ' PathAndQuery keeps the query string, so the result can include parameters.
        rtn = rtn & serviceuri.PathAndQuery

        ' Results longer than 100 characters are cut off, which can cut a path in the middle.
        If rtn.Length > 100 Then rtn = rtn.Substring(0, 100)

        Return rtn

    End Function

    ''' <summary>
    ''' Sets a WSE policy holding one UsernameToken assertion on the given client, plus matching
    ''' network credentials; type 1 sends the password as plain text, type 2 as a digest, and any
    ''' other value leaves the client as it was.
    ''' </summary>
    Private Sub authenticateprotocol(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal [type] As Integer)

        Dim assertion As dalvenia.cSecurityAssertion

        Dim token As Microsoft.Web.Services3.Security.Tokens.UsernameToken

        Select Case [type]
            Case 1 'UsernameToken with plain text password
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendPlainText)
            Case 2 'UsernameToken with password digest
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed)
            Case Else
                Return
        End Select

        assertion = New cSecurityAssertion(token)

        ' A new policy with an empty assertion list is built on each call; SetPolicy below puts it
        ' in place of the one used by the previous attempt.
        Dim lpolicy As New Microsoft.Web.Services3.Design.Policy(New Microsoft.Web.Services3.Design.PolicyAssertion() {})

        protocol.Credentials = New Net.NetworkCredential(username, password)

        lpolicy.Assertions.Add(CType(assertion,
                                     Microsoft.Web.Services3.Design.PolicyAssertion))

        protocol.SetPolicy(lpolicy)

    End Sub

#End Region

End Class
