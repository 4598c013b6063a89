Imports System.Net
Imports System.Xml
Imports dalvenia
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security.Tokens
Imports Xunit

Public Class OnvifTests

    Private Const PROFILESREPLY As String = "<trt:GetProfilesResponse><trt:Profiles token=""p1""><tt:Name>main</tt:Name><tt:VideoEncoderConfiguration token=""v1""><tt:Name>enc</tt:Name><tt:UseCount>1</tt:UseCount><tt:Encoding>H264</tt:Encoding><tt:Resolution><tt:Width>640</tt:Width><tt:Height>480</tt:Height></tt:Resolution><tt:Quality>5</tt:Quality><tt:SessionTimeout>PT60S</tt:SessionTimeout></tt:VideoEncoderConfiguration></trt:Profiles><trt:Profiles token=""p2""><tt:Name>second</tt:Name></trt:Profiles></trt:GetProfilesResponse>"

    ''' <summary>
    ''' A SOAP 1.2 responder on 127.0.0.1: it keeps each request and answers with the given body,
    ''' after waiting for release when hold is set.
    ''' </summary>
    Private Class cResponder
        Public ReadOnly url As String
        Public ReadOnly requests As New List(Of XmlDocument)
        Public reply As String
        Public hold As Boolean
        Public ReadOnly release As New Threading.ManualResetEvent(False)
        Private ReadOnly listener As New HttpListener

        Public Sub New(reply As String)
            Me.reply = reply
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            url = "http://127.0.0.1:" & port & "/onvif/service"
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            listener.BeginGetContext(AddressOf serve, Nothing)
        End Sub

        ''' <summary>
        ''' Asynchronous, so that no thread stays blocked in the listener once it is closed.
        ''' </summary>
        Private Sub serve(result As IAsyncResult)
            Try
                Dim context As HttpListenerContext = listener.EndGetContext(result)
                listener.BeginGetContext(AddressOf serve, Nothing)
                Dim request As New XmlDocument
                request.Load(context.Request.InputStream)
                SyncLock requests
                    requests.Add(request)
                End SyncLock
                If hold Then release.WaitOne(5000)
                Dim body As Byte() = Text.Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope"" xmlns:tt=""http://www.onvif.org/ver10/schema"" xmlns:trt=""http://www.onvif.org/ver10/media/wsdl"" xmlns:tev=""http://www.onvif.org/ver10/events/wsdl"" xmlns:wsnt=""http://docs.oasis-open.org/wsn/b-2""><s:Body>" & reply & "</s:Body></s:Envelope>")
                context.Response.ContentType = "application/soap+xml; charset=utf-8"
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Catch ex As Exception
            End Try
        End Sub

        Public Sub [Stop]()
            release.Set()
            listener.Close()
        End Sub
    End Class

    Private Shared Function field(request As XmlDocument, name As String) As XmlElement
        Return CType(request.GetElementsByTagName(name, "*")(0), XmlElement)
    End Function

    <Fact>
    Public Sub GetProfilesSendsUsernameTokenDigestAndParsesProfiles()
        Dim responder As New cResponder(PROFILESREPLY)
        Dim media As New MediaBinding With {.Url = responder.url}
        Dim policy As New Policy
        policy.Assertions.Add(New cSecurityAssertion(New UsernameToken("admin", "secret", PasswordOption.SendHashed)))
        media.SetPolicy(policy)
        Dim profiles As Profile() = media.GetProfiles()
        Assert.Equal(2, profiles.Length)
        Assert.Equal("p1", profiles(0).token)
        Assert.Equal("second", profiles(1).Name)
        Assert.Equal(640, profiles(0).VideoEncoderConfiguration.Resolution.Width)

        Dim request As XmlDocument = responder.requests(0)
        Assert.Equal("http://www.onvif.org/ver10/media/wsdl", field(request, "GetProfiles").NamespaceURI)
        Dim password As XmlElement = field(request, "Password")
        Assert.EndsWith("#PasswordDigest", password.GetAttribute("Type"))
        Dim nonce As Byte() = Convert.FromBase64String(field(request, "Nonce").InnerText)
        Dim tail As Byte() = Text.Encoding.UTF8.GetBytes(field(request, "Created").InnerText & "secret")
        Dim expected As String = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create().ComputeHash(nonce.Concat(tail).ToArray()))
        Assert.Equal(expected, password.InnerText)
        Assert.Equal("admin", field(request, "Username").InnerText)

        ' The text form sends the password itself.
        policy.Assertions(0) = New cSecurityAssertion(New UsernameToken("admin", "secret", PasswordOption.SendPlainText))
        media.GetProfiles()
        password = field(responder.requests(1), "Password")
        Assert.EndsWith("#PasswordText", password.GetAttribute("Type"))
        Assert.Equal("secret", password.InnerText)
        media.Dispose()
        responder.Stop()
    End Sub

    <Fact>
    Public Sub AsyncCallCompletesOnceWithResultAndOnceWhenCancelled()
        Dim responder As New cResponder(PROFILESREPLY)
        Dim media As New MediaBinding With {.Url = responder.url}
        Dim events As New List(Of GetProfilesCompletedEventArgs)
        Dim signal As New Threading.AutoResetEvent(False)
        Dim senders As New List(Of Object)
        AddHandler media.GetProfilesCompleted, Sub(sender As Object, e As GetProfilesCompletedEventArgs)
                                                   SyncLock events
                                                       senders.Add(sender)
                                                       events.Add(e)
                                                   End SyncLock
                                                   signal.Set()
                                               End Sub
        media.GetProfilesAsync("first")
        Assert.True(signal.WaitOne(10000))
        Assert.False(events(0).Cancelled)
        Assert.Equal("first", events(0).UserState)
        Assert.Equal("main", events(0).Result(0).Name)

        responder.hold = True
        media.GetProfilesAsync("second")
        Threading.Thread.Sleep(300)
        media.CancelAsync("second")
        Assert.True(signal.WaitOne(10000))
        responder.release.Set()
        Threading.Thread.Sleep(1000)
        Assert.Equal(2, events.Count)
        Assert.All(senders, Sub(sender) Assert.Same(media, sender))
        Assert.True(events(1).Cancelled)
        Assert.Equal("second", events(1).UserState)
        Assert.ThrowsAny(Of Exception)(Function() events(1).Result)
        media.Dispose()
        responder.Stop()
    End Sub

    <Fact>
    Public Sub PullMessagesCarriesReferenceHeaderAndGivesTheInnerMessage()
        Dim responder As New cResponder("<tev:PullMessagesResponse><tev:CurrentTime>2020-01-01T00:00:00Z</tev:CurrentTime><tev:TerminationTime>2020-01-01T00:01:00Z</tev:TerminationTime><wsnt:NotificationMessage><wsnt:Topic Dialect=""http://www.onvif.org/ver10/tev/topicExpression/ConcreteSet"">tns1:RuleEngine/CellMotionDetector/Motion</wsnt:Topic><wsnt:Message><tt:Message UtcTime=""2020-01-01T00:00:00Z""><tt:Source><tt:SimpleItem Name=""Rule"" Value=""1""/></tt:Source><tt:Data><tt:SimpleItem Name=""IsMotion"" Value=""true""/></tt:Data></tt:Message></wsnt:Message></wsnt:NotificationMessage></tev:PullMessagesResponse>")
        Dim reference As New XmlDocument
        reference.LoadXml("<x:SubscriptionId xmlns:x=""urn:test"">42</x:SubscriptionId>")
        Dim pull As New PullPointSubscriptionBinding With {.Url = responder.url}
        pull.SetPolicy(New Policy(New PolicyAssertion() {New cHeaderAssertion(New XmlElement() {reference.DocumentElement})}))
        Dim result As PullMessagesCompletedEventArgs = Nothing
        Dim signal As New Threading.ManualResetEvent(False)
        AddHandler pull.PullMessagesCompleted, Sub(sender As Object, e As PullMessagesCompletedEventArgs)
                                                   result = e
                                                   signal.Set()
                                               End Sub
        pull.PullMessagesAsync("PT10S", 1, Nothing)
        Assert.True(signal.WaitOne(10000))
        Dim header As XmlElement = field(responder.requests(0), "Header")
        Assert.Equal("42", field(responder.requests(0), "SubscriptionId").InnerText)
        Assert.Same(header, field(responder.requests(0), "SubscriptionId").ParentNode)
        Dim message As NotificationMessageHolderType = result.NotificationMessage(0)
        Assert.Equal("tns1:RuleEngine/CellMotionDetector/Motion", message.Topic.Any(0).InnerText)
        Assert.Equal("Source", message.Message.ChildNodes(0).LocalName)
        Assert.Equal("IsMotion", CType(message.Message.ChildNodes(1).FirstChild, XmlElement).GetAttribute("Name"))
        pull.Dispose()
        responder.Stop()
    End Sub

End Class
