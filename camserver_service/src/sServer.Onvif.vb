Partial Public Class sServer

    ''' <summary>
    ''' dynamicprofile update: v5 uuid, v6 profile token, v7 the operation ("addvideosourceconfiguration",
    ''' "removeptzconfiguration", ...: the Add/Remove ONVIF media operation in lower case), v8 the
    ''' configuration token (add only). An unknown operation starts nothing and gets no reply.
    ''' </summary>
    Private Sub handledynamicprofileupdate(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal uuid As String, ByVal token As String, ByVal operation As String, ByVal configurationtoken As String)
        Dim method As WaitCallback = Nothing
        Select Case operation
            Case "addvideosourceconfiguration" : method = AddressOf onvifmediaaddvideosourceconfiguration
            Case "removevideosourceconfiguration" : method = AddressOf onvifmediaremovevideosourceconfiguration
            Case "addvideoencoderconfiguration" : method = AddressOf onvifmediaaddvideoencoderconfiguration
            Case "removevideoencoderconfiguration" : method = AddressOf onvifmediaremovevideoencoderconfiguration
            Case "addaudiosourceconfiguration" : method = AddressOf onvifmediaaddaudiosourceconfiguration
            Case "removeaudiosourceconfiguration" : method = AddressOf onvifmediaremoveaudiosourceconfiguration
            Case "addaudioencoderconfiguration" : method = AddressOf onvifmediaaddaudioencoderconfiguration
            Case "removeaudioencoderconfiguration" : method = AddressOf onvifmediaremoveaudioencoderconfiguration
            Case "addptzconfiguration" : method = AddressOf onvifmediaaddptzconfiguration
            Case "removeptzconfiguration" : method = AddressOf onvifmediaremoveptzconfiguration
            Case "addvideoanalyticsconfiguration" : method = AddressOf onvifmediaaddvideoanalyticsconfiguration
            Case "removevideoanalyticsconfiguration" : method = AddressOf onvifmediaremovevideoanalyticsconfiguration
            Case Else : Exit Sub
        End Select
        onvifmaincommand(ONVIFBinding.MEDIA, method, operation, clientcontext, deviceid, uuid, token, configurationtoken)
    End Sub

    ''' <summary>
    ''' dynamicprofile options: v5 uuid; v6 and v7 are echoed in the "optionsresult" reply.
    ''' </summary>
    Private Sub handledynamicprofileoptions(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal uuid As String, ByVal param0 As String, ByVal param1 As String)
        onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediagetvideoencoderconfigurationoptions, "getvideoencoderconfigurationoptions", clientcontext, deviceid, uuid, param0, param1)
    End Sub

    ''' <summary>
    ''' dynamicprofile modify: v5 uuid; v6 and v7 are echoed in the "modifyresult" reply; v8 is the
    ''' VideoEncoderConfiguration XML to set.
    ''' </summary>
    Private Sub handledynamicprofilemodify(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal uuid As String, ByVal param0 As String, ByVal param1 As String, ByVal configurationxml As String)
        onvifmaincommand(ONVIFBinding.MEDIA, AddressOf onvifmediasetvideoencoderconfiguration, "setvideoencoderconfiguration", clientcontext, deviceid, uuid, param0, param1, configurationxml)
    End Sub

    ''' <summary>
    ''' The watchdog of every ONVIF call: when ONVIFTIMEOUT passes before the completion sets the
    ''' wait handle, the call is cancelled, so its Completed handler runs with Cancelled set and
    ''' answers "error".
    ''' </summary>
    Private Sub onviftimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
        If Not timedout Then Exit Sub
        Dim p As cAsyncONVIFParams = CType(state, cAsyncONVIFParams)
        Try
            If p.onvifdevice IsNot Nothing Then p.onvifdevice.CancelAsync(p)
            If p.onvifmedia IsNot Nothing Then p.onvifmedia.CancelAsync(p)
            If p.onvifptzold IsNot Nothing Then p.onvifptzold.CancelAsync(p)
            If p.onvifptz IsNot Nothing Then p.onvifptz.CancelAsync(p)
        Catch ex As Exception
            ' The proxy may already be disposed by a late completion.
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a profile's open attributes, and those of its configurations, for serialisation.
    ''' </summary>
    Private Sub xmlupdateattributes(ByVal profile As dalvenia.Profile)
        If profile Is Nothing Then Exit Sub
        xmlupdateattributes(profile.AnyAttr)
        If profile.VideoSourceConfiguration IsNot Nothing Then xmlupdateattributes(profile.VideoSourceConfiguration.AnyAttr)
        If profile.AudioSourceConfiguration IsNot Nothing Then xmlupdateattributes(profile.AudioSourceConfiguration.AnyAttr)
        If profile.VideoEncoderConfiguration IsNot Nothing Then xmlupdateattributes(profile.VideoEncoderConfiguration.AnyAttr)
        If profile.AudioEncoderConfiguration IsNot Nothing Then xmlupdateattributes(profile.AudioEncoderConfiguration.AnyAttr)
        If profile.VideoAnalyticsConfiguration IsNot Nothing Then xmlupdateattributes(profile.VideoAnalyticsConfiguration.AnyAttr)
        If profile.PTZConfiguration IsNot Nothing Then xmlupdateattributes(profile.PTZConfiguration.AnyAttr)
        If profile.MetadataConfiguration IsNot Nothing Then xmlupdateattributes(profile.MetadataConfiguration.AnyAttr)
    End Sub

    ''' <summary>
    ''' The camera's open attributes carry the prefixes of the camera's document, which mean
    ''' nothing (or another namespace, such as xsd) in the XML sent on. Without them the writer
    ''' declares a prefix of its own for each attribute's namespace.
    ''' </summary>
    Private Sub xmlupdateattributes(ByVal attributes As System.Xml.XmlAttribute())
        If attributes Is Nothing Then Exit Sub
        For Each attribute As System.Xml.XmlAttribute In attributes
            If attribute IsNot Nothing AndAlso attribute.NamespaceURI <> "" AndAlso attribute.Prefix <> "" Then attribute.Prefix = ""
        Next
    End Sub

    ''' <summary>
    ''' Type 1 sends a WS-Security UsernameToken with the password as plain text, 2 with the
    ''' password digest, both with the HTTP credentials. Any other type leaves the proxy as it is.
    ''' </summary>
    Private Sub authenticateprotocol(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal authtype As Integer)
        Dim token As Microsoft.Web.Services3.Security.Tokens.UsernameToken
        Select Case authtype
            Case 1
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendPlainText)
            Case 2
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select
        Dim securitypolicy As New Microsoft.Web.Services3.Design.Policy()
        protocol.Credentials = New NetworkCredential(username, password)
        securitypolicy.Assertions.Add(New dalvenia.cSecurityAssertion(token))
        protocol.SetPolicy(securitypolicy)
    End Sub

    ''' <summary>
    ''' Whether the dynamic device supports ONVIF version major.minor (or a later one, with
    ''' orhigher), by the "major.minor,..." list that detection stored in DYNAMICVERSION. Cluster
    ''' devices carry their id + 200 and are read from the cluster dataset.
    ''' </summary>
    Private Function isdynamicversionsupported(ByVal deviceid As Short, ByVal major As Integer, ByVal minor As Integer, ByVal cluster As Boolean, ByVal orhigher As Boolean) As Boolean
        Dim dataset As cServerDataSet = serverdataset
        If cluster Then
            dataset = clusterdataset
            deviceid -= 200S
        End If
        Dim rows() As cServerDataSet.DYNAMICVERSIONRow = CType(dataset.DYNAMICVERSION.Select("id=" & cConvert.ToString(deviceid)), cServerDataSet.DYNAMICVERSIONRow())
        If UBound(rows) = -1 Then Return False
        For Each version As String In rows(0)("versions").ToString().Split(","c)
            Dim parts() As String = version.Trim().Split("."c)
            If UBound(parts) <> 1 Then Continue For
            Dim vmajor As Integer = cConvert.ToInteger(parts(0))
            Dim vminor As Integer = cConvert.ToInteger(parts(1))
            If vmajor = major AndAlso vminor = minor Then Return True
            If orhigher AndAlso (vmajor > major OrElse (vmajor = major AndAlso vminor > minor)) Then Return True
        Next
        Return False
    End Function

End Class
