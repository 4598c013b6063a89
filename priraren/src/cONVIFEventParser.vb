' Asks an ONVIF device over SOAP which event topics it offers, opens a pull-point subscription,
' and passes on each pulled notification whose topic is in the current list of dynamic event
' sources. Attach arms a one-shot timer that requests the event properties. The reply rebuilds
' eventsources, starts the subscription timer once, and re-arms itself after ten minutes, or after
' STANDARDRECONNECTINTERVAL on failure. A successful subscription stores the pull-point endpoint
' and its reference headers; pullmessage and its completion handler then call each other until
' Detach sets detachedflag, and the subscription is then released. timerhandle and
' eventsourcehandle are AutoResetEvents used as locks, shared between timer threads, SOAP
' completion threads and callers of GetDynamicSources.
Imports System.Threading
Imports System.Xml
Imports atscomm.mStrings
Imports dalvenia

Imports atscommon
Imports atscommon.mCommon
Imports atscommon.cCommon

Public Class cONVIFEventParser
    Inherits cEventParser

    Private Const MAXPARAMETERS As Integer = 1

    ''' <summary>
    ''' Removed from every topic path, parameter name and parameter value; a name made only of these
    ''' characters is skipped.
    ''' </summary>
    Private avoidchars As Char() = {"="c, "|"c}

    ''' <summary>
    ''' Relative service path used for the event service whenever setupsoapclient is given no
    ''' explicit address.
    ''' </summary>
    Private basedynamicaddress As String
    ''' <summary>
    ''' Chooses the password option in authenticateprotocol: 1 sends plain text, 2 sends hashed, and
    ''' any other value sends no credentials.
    ''' </summary>
    Private baseauthtype As Integer

    ''' <summary>
    ''' Both timers are one-shot and re-armed through registergetevents and registersubscription;
    ''' Detach sets them to Nothing so later re-arming does nothing.
    ''' </summary>
    Private geteventstimer As Timer
    Private subscriptiontimer As Timer
    ''' <summary>
    ''' Created signalled and used as a mutex, where WaitOne takes it and Set releases it; it guards
    ''' both timer fields and detachedflag.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)

    ''' <summary>
    ''' Same lock pattern, guarding the eventsources reference.
    ''' </summary>
    Private eventsourcehandle As New AutoResetEvent(True)
    Private eventsources As New List(Of cDynamicEventSource)

    ''' <summary>
    ''' Pull-point address from the subscription reply, shortened by getrelativeaddress; used for
    ''' pulling and for unsubscribing.
    ''' </summary>
    Private eventendpoint As String
    ''' <summary>
    ''' Reference parameters returned with the subscription, sent back as SOAP headers through
    ''' cHeaderAssertion on every pull and unsubscribe call.
    ''' </summary>
    Private eventany As XmlElement()

    ''' <summary>
    ''' Set when the first non-empty topic list arrives, so property refreshes start only one
    ''' subscription chain; it is never cleared, and later retries re-arm subscriptiontimer
    ''' directly.
    ''' </summary>
    Private eventsubscriptionflag As Boolean
    Private detachedflag As Boolean

    ''' <summary>
    ''' Set once a pull point exists, so Detach knows it has a subscription to release.
    ''' </summary>
    Private unsubscribeflag As Boolean

    Public Sub New(address As String,
                   username As String,
                   password As String,
                   timeout As Integer,
                   usessl As Integer,
                   deviceid As Short,
                   deviceport As Integer,
                   dynamicaddress As String,
                   authtype As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)
        basedynamicaddress = dynamicaddress
        baseauthtype = authtype
        ' A due time of -1 keeps both timers idle until Attach or a register call arms them.
        geteventstimer = New Timer(AddressOf geteventstimercallback, Nothing, -1, -1)
        subscriptiontimer = New Timer(AddressOf subscriptiontimercallback, Nothing, -1, -1)
    End Sub

    Public Overrides Sub Attach()
        ' The first properties request runs after 1 ms on a timer thread, so Attach returns at
        ' once.
        registergetevents(1)
    End Sub

    Public Overrides Sub Detach()
        ' The timers are disposed and detachedflag set inside one locked section. A concurrent
        ' register call therefore either runs first and is undone, or runs later and finds
        ' Nothing.
        timerhandle.WaitOne()
        If geteventstimer IsNot Nothing Then
            geteventstimer.Change(-1, -1)
            geteventstimer.Dispose()
            geteventstimer = Nothing
        End If
        If subscriptiontimer IsNot Nothing Then
            subscriptiontimer.Change(-1, -1)
            subscriptiontimer.Dispose()
            subscriptiontimer = Nothing
        End If
        detachedflag = True
        timerhandle.Set()
        ' Releases the pull point through unsubscribe, which reuses eventendpoint and eventany.
        If unsubscribeflag Then
            unsubscribe()
        End If
    End Sub

    Public Overrides Function GetDynamicSources() As List(Of cDynamicEventSource)
        Dim evlist As New List(Of cDynamicEventSource)
        ' Copies the entries under the lock into a new list, so the caller can enumerate it while
        ' a refresh replaces eventsources.
        eventsourcehandle.WaitOne()
        For i As Integer = 0 To eventsources.Count - 1
            evlist.Add(eventsources(i))
        Next
        eventsourcehandle.Set()
        Return evlist
    End Function

    Protected Overrides Sub parsenotificationsdata()
    End Sub

    Private Sub geteventstimercallback(state As Object)
        ' Each request uses a new client, which its completion handler disposes.
        Dim soapclient As New EventBinding
        setupsoapclient(soapclient)
        AddHandler soapclient.GetEventPropertiesCompleted, AddressOf geteventpropertiescompletedhandler
        Try
            soapclient.GetEventPropertiesAsync()
        Catch ex As Exception
            ' If the asynchronous call cannot be started, the handler is called directly with
            ' cancelled arguments so the same dispose-and-retry path runs.
            geteventpropertiescompletedhandler(soapclient,
                                               New GetEventPropertiesCompletedEventArgs(Nothing,
                                                                                        Nothing,
                                                                                        True,
                                                                                        Nothing))
        End Try
    End Sub

    Private Sub geteventpropertiescompletedhandler(sender As Object, e As GetEventPropertiesCompletedEventArgs)
        Dim soapclient As EventBinding = CType(sender, EventBinding)
        RemoveHandler soapclient.GetEventPropertiesCompleted, AddressOf geteventpropertiescompletedhandler
        soapclient.Dispose()
        If e.Cancelled Or e.Error IsNot Nothing Then
            registergetevents(STANDARDRECONNECTINTERVAL)
            Return
        End If
        ' Reading result properties of the completion arguments can throw; the catch treats that
        ' as a failed request and retries.
        Try
            If e.TopicSet Is Nothing Then
                registergetevents(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        Catch ex As Exception
            registergetevents(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End Try
        Dim sourcecount As Integer
        eventsourcehandle.WaitOne()
        ' The list is replaced whole under the lock, so readers see either the old set or the new
        ' one, never a partial one.
        eventsources = createeventsources(e.TopicSet)
        sourcecount = eventsources.Count
        eventsourcehandle.Set()
        If sourcecount > 0 And Not eventsubscriptionflag Then
            eventsubscriptionflag = True
            registersubscription(1)
        End If
        ' The topic list is refreshed every 600000 ms (ten minutes) even while subscribed, so
        ' topics the device adds later become valid.
        registergetevents(600000)
    End Sub

    ''' <summary>
    ''' Builds one cDynamicEventSource per topic leaf across all root elements; returns an empty
    ''' list when the set has no elements.
    ''' </summary>
    Private Function createeventsources(topicset As TopicSetType) As List(Of cDynamicEventSource)
        Dim list As New List(Of cDynamicEventSource)
        If topicset.Any Is Nothing Then Return list
        Dim rootnode As XmlElement
        For i As Integer = 0 To UBound(topicset.Any)
            rootnode = topicset.Any(i)
            extracttopicnodes(rootnode, "", list)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Walks the topic tree depth first, joining cleaned local names with "\". For example,
    ''' RuleEngine &gt; CellMotionDetector &gt; Motion &gt; MessageDescription yields fullname
    ''' "RuleEngine\CellMotionDetector\Motion". path is passed by value, so each branch extends its
    ''' own copy and siblings do not affect each other.
    ''' </summary>
    Private Sub extracttopicnodes(worknode As XmlNode, path As String, ByRef result As List(Of cDynamicEventSource))
        If worknode Is Nothing Then Exit Sub
        Dim eventparameters As Boolean = False
        ' A node is a leaf when it has no children or its first child is MessageDescription; any
        ' other node is treated as a branch of the path.
        If Not worknode.HasChildNodes Then
            eventparameters = True
        Else
            eventparameters = False
            If worknode.ChildNodes(0).LocalName = "MessageDescription" Then
                eventparameters = True
            End If
        End If
        If eventparameters Then
            If worknode.LocalName = "" Then Exit Sub
            If worknode.LocalName.Trim(avoidchars) = "" Then Exit Sub
            path &= removecharacters(worknode.LocalName, avoidchars)
            ' A leaf without children has no MessageDescription, so it produces no source even
            ' though its name was valid.
            If Not worknode.HasChildNodes Then Exit Sub
            Dim eventidentification As New cDynamicEventSource
            eventidentification.fullname = path
            Dim eventparameternode As XmlNode = worknode.ChildNodes(0)
            Dim parameterkey As String
            If eventparameternode.HasChildNodes Then
                Dim parametertype As Integer
                Dim workspace As XmlNode
                For i As Integer = 0 To eventparameternode.ChildNodes.Count - 1
                    parametertype = 0
                    If eventparameternode.ChildNodes(i).LocalName = "Source" Then
                        parametertype = 1
                    End If
                    If eventparameternode.ChildNodes(i).LocalName = "Data" Then
                        parametertype = 2
                    End If
                    If parametertype > 0 Then
                        If eventparameternode.ChildNodes(i).HasChildNodes Then
                            For j As Integer = 0 To eventparameternode.ChildNodes(i).ChildNodes.Count - 1
                                workspace = eventparameternode.ChildNodes(i).ChildNodes(j)
                                If workspace.LocalName = "SimpleItemDescription" Then
                                    For k As Integer = 0 To workspace.Attributes.Count - 1
                                        If workspace.Attributes(k).LocalName = "Name" Then
                                            parameterkey = workspace.Attributes(k).Value
                                            ' Continue For moves to the next attribute of the same
                                            ' SimpleItemDescription.
                                            If parameterkey = "" Then Continue For
                                            If parameterkey.Trim(avoidchars) = "" Then Continue For
                                            parameterkey = removecharacters(parameterkey, avoidchars)
                                            If parametertype = 1 Then
                                                If eventidentification.sourceparameters.Count < 1 Then  'allow only 1 source parameter
                                                    If Not eventidentification.sourceparameters.ContainsKey(parameterkey) Then
                                                        eventidentification.sourceparameters.Add(parameterkey, "")
                                                    End If
                                                End If
                                            Else
                                                ' The data side has the same limit: only the first
                                                ' usable Data name is kept, with an empty value.
                                                If eventidentification.dataparameters.Count < 1 Then
                                                    If Not eventidentification.dataparameters.ContainsKey(parameterkey) Then
                                                        eventidentification.dataparameters.Add(parameterkey, "")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            ' Each leaf is added once per occurrence; identical paths seen twice give two entries.
            result.Add(eventidentification)
        Else
            ' A branch with an empty or all-avoided name adds nothing to the path, but its
            ' children are still visited.
            If worknode.LocalName <> "" Then
                If worknode.LocalName.Trim(avoidchars) <> "" Then
                    path &= removecharacters(worknode.LocalName, avoidchars) & "\"
                End If
            End If
            If worknode.HasChildNodes Then
                For i As Integer = 0 To worknode.ChildNodes.Count - 1
                    extracttopicnodes(worknode.ChildNodes(i), path, result)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Arms the properties timer once after interval milliseconds. A period of -1 keeps it
    ''' one-shot, and it does nothing after Detach.
    ''' </summary>
    Private Sub registergetevents(interval As Integer)
        timerhandle.WaitOne()
        If geteventstimer IsNot Nothing Then geteventstimer.Change(interval, -1)
        timerhandle.Set()
    End Sub

    Private Sub registersubscription(interval As Integer)
        timerhandle.WaitOne()
        If subscriptiontimer IsNot Nothing Then subscriptiontimer.Change(interval, -1)
        timerhandle.Set()
    End Sub

    ''' <summary>
    ''' Builds the URL from address, usessl and the relative path. A path starting with ":" carries
    ''' its own port, so it is joined to the port string filled in by GetNetworkPort instead of to
    ''' address. A nonzero usessl is written into HTTPS URLs as the port number.
    ''' </summary>
    Private Sub setupsoapclient(protocol As Microsoft.Web.Services3.WebServicesClientProtocol, Optional dynamicaddress As String = "", Optional any As XmlElement() = Nothing)
        Dim devaddress As String
        If dynamicaddress = "" Then
            devaddress = basedynamicaddress
        Else
            devaddress = dynamicaddress
        End If
        Dim port As String = ""
        GetNetworkPort(address, port)
        If usessl = 0 Then
            If Not devaddress.StartsWith(":") Then
                protocol.Url = "http://" & address & devaddress
            Else
                protocol.Url = "http://" & port & devaddress
            End If
        Else
            If Not devaddress.StartsWith(":") Then
                protocol.Url = "https://" & port & ":" & atscomm.cConvert.ToString(usessl) & devaddress
            Else
                protocol.Url = "https://" & port & devaddress
            End If
        End If
        protocol.PreAuthenticate = True
        protocol.Proxy = Nothing
        protocol.Timeout = timeout
        Dim policy As New Microsoft.Web.Services3.Design.Policy(New Microsoft.Web.Services3.Design.PolicyAssertion() {})
        ' The policy is applied only when reference headers or credentials are added; otherwise
        ' the client keeps its default policy.
        If any IsNot Nothing Then
            policy.Assertions.Add(New cHeaderAssertion(any))
            protocol.SetPolicy(policy)
        End If
        ' Credentials are sent only when username and password are both non-empty.
        If username <> "" And password <> "" Then
            authenticateprotocol(policy, protocol, username, password, baseauthtype)
        End If
    End Sub

    Private Sub authenticateprotocol(policy As Microsoft.Web.Services3.Design.Policy,
                                     protocol As Microsoft.Web.Services3.WebServicesClientProtocol,
                                     username As String,
                                     password As String,
                                     type As Integer)
        Dim usernametoken As Microsoft.Web.Services3.Security.Tokens.UsernameToken
        Select Case type
            Case 1
                usernametoken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(
                    username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendPlainText)
            Case 2
                usernametoken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(
                    username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select
        Dim securset As New cSecurityAssertion(usernametoken)
        ' The same credentials are also given as a NetworkCredential for HTTP-level
        ' authentication, alongside the WS-Security token.
        protocol.Credentials = New System.Net.NetworkCredential(username, password)
        policy.Assertions.Add(securset)
        protocol.SetPolicy(policy)
    End Sub

    Private Sub subscriptiontimercallback(state As Object)
        Dim soapclient As New EventBinding
        setupsoapclient(soapclient)
        AddHandler soapclient.CreatePullPointSubscriptionCompleted, AddressOf createpullpointsubscriptioncompletedhandler
        Try
            ' Requests a subscription with none of the optional parameters set.
            soapclient.CreatePullPointSubscriptionAsync(Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            createpullpointsubscriptioncompletedhandler(soapclient,
                                                        New CreatePullPointSubscriptionCompletedEventArgs(Nothing,
                                                                                                          Nothing,
                                                                                                          True,
                                                                                                          Nothing))
        End Try
    End Sub

    Private Sub createpullpointsubscriptioncompletedhandler(sender As Object, e As CreatePullPointSubscriptionCompletedEventArgs)
        Dim soapclient As EventBinding = CType(sender, EventBinding)
        RemoveHandler soapclient.CreatePullPointSubscriptionCompleted, AddressOf createpullpointsubscriptioncompletedhandler
        soapclient.Dispose()
        If e.Cancelled Or e.Error IsNot Nothing Then
            registersubscription(STANDARDRECONNECTINTERVAL)
            Return
        End If
        Try
            If e.Result Is Nothing Then
                registersubscription(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        Catch ex As Exception
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End Try
        Dim endpointaddress As String = ""
        Dim reference As String = ""
        If e.Result.Address IsNot Nothing Then
            endpointaddress = mIfS(e.Result.Address.Value Is Nothing, "", e.Result.Address.Value)
            endpointaddress = endpointaddress.Trim
        End If
        Dim refanyset As XmlElement() = Nothing
        If e.Result.ReferenceParameters IsNot Nothing Then
            If e.Result.ReferenceParameters.Any IsNot Nothing Then
                ' An empty array counts as no reference parameters, so no header assertion is
                ' added later.
                If UBound(e.Result.ReferenceParameters.Any) > -1 Then
                    refanyset = e.Result.ReferenceParameters.Any
                End If
            End If
        End If
        ' An empty or missing endpoint counts as a failure, and the subscription is retried after
        ' STANDARDRECONNECTINTERVAL.
        If endpointaddress = "" Then
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If
        eventendpoint = getrelativeaddress(endpointaddress)
        eventany = refanyset
        unsubscribeflag = True
        ' Pulling starts at once on this completion thread; the pull loop uses no timer.
        pullmessage()
    End Sub

    ''' <summary>
    ''' Reduces an absolute URI to an optional ":port" plus path and query. For example, port 8080
    ''' with path /events/sub?i=3 gives ":8080/events/sub?i=3", while port 80 with path "/" gives
    ''' "". An empty result makes setupsoapclient fall back to basedynamicaddress.
    ''' </summary>
    Private Function getrelativeaddress(address As String) As String
        Dim addressuri As System.Uri = Nothing
        ' An address that cannot be parsed returns "", which leads to the same fallback.
        If Not System.Uri.TryCreate(address, UriKind.RelativeOrAbsolute, addressuri) Then Return ""
        Dim port As Integer
        If addressuri.IsAbsoluteUri Then
            port = addressuri.Port
        Else
            port = 80
        End If
        Dim porttarget As String
        ' Only port 80 is omitted, so an HTTPS endpoint on the default port still yields ":443"
        ' followed by the path.
        If port <> 80 Then
            porttarget = ":" & atscomm.cConvert.ToString(port)
        Else
            porttarget = ""
        End If
        ' A relative address is returned unchanged apart from trimming.
        If Not addressuri.IsAbsoluteUri Then Return address.Trim
        If addressuri.PathAndQuery Is Nothing Then Return porttarget
        If addressuri.PathAndQuery = "" Or addressuri.PathAndQuery = "/" Then Return porttarget
        If Not addressuri.PathAndQuery.StartsWith("/") Then porttarget &= "/"
        porttarget &= addressuri.PathAndQuery
        'limit dynamic address string to 100 chars
        If porttarget.Length > 100 Then
            porttarget = porttarget.Substring(0, 100)
        End If
        Return porttarget
    End Function

    Private Sub pullmessage()
        Dim soapclient As New PullPointSubscriptionBinding
        setupsoapclient(soapclient, eventendpoint, eventany)
        AddHandler soapclient.PullMessagesCompleted, AddressOf pullmessagescompletedhandler
        Try
            ' Waits up to "PT10S" (an xs:duration of ten seconds) for at most one message.
            soapclient.PullMessagesAsync("PT10S", 1, Nothing)
        Catch ex As Exception
            pullmessagescompletedhandler(soapclient,
                                         New PullMessagesCompletedEventArgs(Nothing,
                                                                            Nothing,
                                                                            True,
                                                                            Nothing))
        End Try
    End Sub

    Private Sub pullmessagescompletedhandler(sender As Object, e As PullMessagesCompletedEventArgs)
        Dim soapclient As PullPointSubscriptionBinding = CType(sender, PullPointSubscriptionBinding)
        RemoveHandler soapclient.PullMessagesCompleted, AddressOf pullmessagescompletedhandler
        soapclient.Dispose()
        ' A failed pull releases the current pull point and schedules a new subscription instead
        ' of pulling again.
        If e.Cancelled Or e.Error IsNot Nothing Then
            unsubscribe()
            registersubscription(STANDARDRECONNECTINTERVAL)
            Return
        End If
        extractmessage(e.NotificationMessage)
        Dim testvalue As Boolean
        ' detachedflag is read under timerhandle because Detach writes it on another thread.
        timerhandle.WaitOne()
        testvalue = Not detachedflag
        timerhandle.Set()
        If testvalue Then
            pullmessage()
        Else
            unsubscribe()
        End If
    End Sub

    Private Sub unsubscribe()
        Dim requestmessage As New Unsubscribe
        Dim soapclient As New SubscriptionManagerBinding
        ' Uses the same endpoint and reference headers as the pull calls.
        setupsoapclient(soapclient, eventendpoint, eventany)
        AddHandler soapclient.UnsubscribeCompleted, AddressOf unsubscribecompletedhandler
        Try
            soapclient.UnsubscribeAsync(requestmessage)
        Catch ex As Exception
            unsubscribecompletedhandler(soapclient,
                                        New UnsubscribeCompletedEventArgs(Nothing,
                                                                          Nothing,
                                                                          True,
                                                                          Nothing))
        End Try
    End Sub

    Private Sub unsubscribecompletedhandler(sender As Object, e As UnsubscribeCompletedEventArgs)
        Dim soapclient As SubscriptionManagerBinding = CType(sender, SubscriptionManagerBinding)
        RemoveHandler soapclient.UnsubscribeCompleted, AddressOf unsubscribecompletedhandler
        soapclient.Dispose()
        ' The outcome is not acted on; a failed unsubscribe is not retried.
        If e.Cancelled Or e.Error IsNot Nothing Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Handles only the first notification. A topic such as
    ''' "tns1:RuleEngine/CellMotionDetector/Motion" becomes "RuleEngine\CellMotionDetector\Motion",
    ''' matching the fullname built by extracttopicnodes.
    ''' </summary>
    Private Sub extractmessage(message As NotificationMessageHolderType())
        If message Is Nothing Then Exit Sub
        If UBound(message) = -1 Then Exit Sub
        If message(0).Topic Is Nothing Then Exit Sub
        If message(0).Topic.Any Is Nothing Then Exit Sub
        If UBound(message(0).Topic.Any) = -1 Then Exit Sub
        Dim topic As String = message(0).Topic.Any(0).InnerText
        If topic = "" Then Exit Sub
        topic = removenamespaces(topic)
        topic = removecharacters(topic, avoidchars)
        Dim topicvalid As Boolean
        eventsourcehandle.WaitOne()
        ' Notifications whose topic is not in the latest properties list are dropped.
        For i As Integer = 0 To eventsources.Count - 1
            If eventsources(i).fullname = topic Then
                topicvalid = True
                Exit For
            End If
        Next
        eventsourcehandle.Set()
        If Not topicvalid Then Exit Sub
        Dim eventidentification As New cDynamicEventSource
        eventidentification.fullname = topic
        Dim parametername As String
        Dim parametervalue As String
        If message(0).Message IsNot Nothing Then
            If message(0).Message.HasChildNodes Then
                Dim messageitemnode As XmlNode
                For i As Integer = 0 To message(0).Message.ChildNodes.Count - 1
                    If message(0).Message.ChildNodes(i).HasChildNodes Then
                        If message(0).Message.ChildNodes(i).LocalName = "Source" Then
                            ' Only the first child of a Source or Data element is examined, so one
                            ' SimpleItem is read per element.
                            messageitemnode = message(0).Message.ChildNodes(i).ChildNodes(0)
                            If messageitemnode.LocalName = "SimpleItem" Then
                                parametername = ""
                                parametervalue = ""
                                For j As Integer = 0 To messageitemnode.Attributes.Count - 1
                                    If messageitemnode.Attributes(j).LocalName = "Name" Then
                                        parametername = messageitemnode.Attributes(j).Value
                                    End If
                                    If messageitemnode.Attributes(j).LocalName = "Value" Then
                                        parametervalue = messageitemnode.Attributes(j).Value
                                    End If
                                Next
                                ' A missing Value attribute is stored as an empty value, while a
                                ' missing Name drops the item.
                                If parametervalue Is Nothing Then parametervalue = ""
                                If parametername <> "" AndAlso parametername.Trim(avoidchars) <> "" Then
                                    parametername = removecharacters(parametername, avoidchars)
                                    parametervalue = removecharacters(parametervalue, avoidchars)
                                    If Not eventidentification.sourceparameters.ContainsKey(parametername) Then
                                        eventidentification.sourceparameters.Add(parametername, parametervalue)
                                    End If
                                End If
                            End If
                        ElseIf message(0).Message.ChildNodes(i).LocalName = "Data" Then
                            messageitemnode = message(0).Message.ChildNodes(i).ChildNodes(0)
                            If messageitemnode.LocalName = "SimpleItem" Then
                                parametername = ""
                                parametervalue = ""
                                For j As Integer = 0 To messageitemnode.Attributes.Count - 1
                                    If messageitemnode.Attributes(j).LocalName = "Name" Then
                                        parametername = messageitemnode.Attributes(j).Value
                                    End If
                                    If messageitemnode.Attributes(j).LocalName = "Value" Then
                                        parametervalue = messageitemnode.Attributes(j).Value
                                    End If
                                Next
                                If parametervalue Is Nothing Then parametervalue = ""
                                If parametername <> "" AndAlso parametername.Trim(avoidchars) <> "" Then
                                    parametername = removecharacters(parametername, avoidchars)
                                    parametervalue = removecharacters(parametervalue, avoidchars)
                                    If Not eventidentification.dataparameters.ContainsKey(parametername) Then
                                        eventidentification.dataparameters.Add(parametername, parametervalue)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' Fires even when no parameters were found, with only the topic name set.
        firenotifyonvif(deviceid, eventidentification)
    End Sub

    ''' <summary>
    ''' Splits on "/", drops empty parts, cuts each part up to its first ":", and joins the rest
    ''' with "\". For example, "tns1:A/B" gives "A\B"; a part that is empty after the cut is
    ''' skipped.
    ''' </summary>
    Private Function removenamespaces(topic As String) As String
        Dim parts() As String = topic.Split({"/"},
                                            StringSplitOptions.RemoveEmptyEntries)
        Dim separator As Integer
        Dim acc As String = ""
        For i As Integer = 0 To UBound(parts)
            separator = parts(i).IndexOf(":"c)
            If separator > -1 Then parts(i) = parts(i).Substring(separator + 1).Trim
            If parts(i) <> "" Then acc &= parts(i) & "\"
        Next
        Return acc.TrimEnd("\"c)
    End Function

    ''' <summary>
    ''' Passes each character in chars to AReplace with an empty replacement, in array order.
    ''' </summary>
    Private Function removecharacters(source As String, chars As Char()) As String
        Dim result As String = source
        For i As Integer = 0 To UBound(chars)
            result = AReplace(result, chars(i), "", False, False)
        Next
        Return result
    End Function

End Class
