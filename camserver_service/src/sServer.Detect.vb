Partial Public Class sServer

    ''' <summary>
    ''' Numbers the detections; changed only under the central lock.
    ''' </summary>
    Private detectorcount As Long

    ''' <summary>
    ''' device detect: v4 address ("host[:port]"), v5 username, v6 password, v7 timeout in ms, v8
    ''' try ONVIF before the native probes, v9 create the user on the ONVIF device first. The
    ''' detection runs on the thread pool and answers in detectordevicedetected.
    ''' </summary>
    Private Sub handledevicedetect(ByVal clientcontext As Short, ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal prioritizeonvif As Boolean, ByVal createuser As Boolean)
        If detector Is Nothing Then
            detector = New cHTTPDetector
            AddHandler detector.DeviceDetected, AddressOf detectordevicedetected
        End If
        detectorcount += 1
        detector.StartDetectDevice(detectorcount, clientcontext, address, username, password, timeout, administratordataset.DEVICETYPES, prioritizeonvif, createuser)
    End Sub

    ''' <summary>
    ''' A recognised ONVIF device becomes the one that the next "device add" (devicetypeid 0,
    ''' dynamicid = its id) stores. Reply: "device", "detectresult", address, result (0 recognised,
    ''' -1 unreachable, -2 not recognised), ONVIF flag, native device type id, dynamic id, and for
    ''' ONVIF the type name, the profiles (level 1 list of id, token, name at level 0) and the
    ''' service addresses (device, media, PTZ, event, analytics, imaging at level 0).
    ''' </summary>
    Private Sub detectordevicedetected(ByVal clientcontext As Short, ByVal params As cAsyncDetectParams)
        Dim typename As String = ""
        Dim profiles As New List(Of String)
        Dim addresses As String = ""
        If Not centrallock() Then Exit Sub
        If params.basicresult = 0 AndAlso params.basicisonvif Then
            detectorparams = params
            detectordynamicid = params.outdynamicid
            typename = params.outdynamictype.typename
            For Each profile As cDynamicProfile In params.outdynamicprofiles
                profiles.Add(AJoin(0, New String() {cConvert.ToString(profile.id), profile.token, profile.name}))
            Next
            addresses = AJoin(0, New String() {params.outdynamicdeviceaddress, params.outdynamicmediaaddress, params.outdynamicptzaddress, params.outdynamiceventaddress, params.outdynamicanalyticsaddress, params.outdynamicimagingservice})
        End If
        clientcommander.SendCommand(New String() {"device", "detectresult", params.address, cConvert.ToString(params.basicresult), cConvert.ToString(params.basicisonvif), cConvert.ToString(params.outnativetypeid), cConvert.ToString(params.outdynamicid), typename, AJoin(1, profiles.ToArray()), addresses}, clientcontext, False, 0, False)
        centralunlock()
    End Sub

End Class
