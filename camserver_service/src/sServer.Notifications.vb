' Server handlers for admin e-mail accounts, notification settings, system variables, media-store
' mapping, recording-rule exceptions, manual recording and PTZ locks. Most client handlers follow
' the same order: write to the database, reload that table into serverdataset, broadcast the
' change to every client, and send an "...result"/"ok" reply to the requesting client. System
' notifications are turned into HTML e-mails from template files and queued to every admin e-mail
' row. centrallock and centralunlock serialize the thread-pool work (async notifications, dataset
' upload, PTZ unlock) with other server work. Device-indexed arrays such as basedevicedescriptors
' are addressed with deviceid - 1.
Imports System.ServiceProcess
Imports atscommon
Imports atsasqlnet
Imports atscomm
Imports System.Threading
Imports privaZa

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    '######################################################
    '###   DECLARATIONS
    '######################################################

#Region "Declarations"



#End Region

    '######################################################
    '###   ADMIN EMAIL
    '######################################################

#Region "Admin email"
    ''' <summary>
    ''' Updates one ADMINEMAIL row, broadcasts all of its fields to every client, then acknowledges
    ''' the requesting client.
    ''' </summary>
    Private Sub handleadminemailupdate(ByVal clientcontext As Short, ByVal id As Integer, ByVal server As String, ByVal addressfrom As String, ByVal addressto As String, ByVal username As String, ByVal password As String)
        Dim senddata(7) As String


        ' Single quotes in each text value are doubled so they stay inside their SQL string
        ' literals; id is numeric and goes in unquoted.
        serverdata.RunOnce("UPDATE ADMINEMAIL SET server='" + server.Replace("'", "''") + "',addressfrom='" + addressfrom.Replace("'", "''") + "',addressto='" + addressto.Replace("'", "''") + "',username='" + username.Replace("'", "''") + "',password='" + password.Replace("'", "''") + "' WHERE id=" + cConvert.ToString(id))
        ' Reloads the ADMINEMAIL table so runsystemnotificationscore sends through the new account
        ' settings.
        refreshserverdataset("ADMINEMAIL", "id", "")

        senddata(0) = "adminemail"
        senddata(1) = "update"
        senddata(2) = cConvert.ToString(id)
        senddata(3) = server
        senddata(4) = addressfrom
        senddata(5) = addressto
        senddata(6) = username
        senddata(7) = password
        clientcommander.SendCommandToAll(senddata)

        ' Shrinks the array to three elements for the short reply; ReDim without Preserve discards
        ' the broadcast values.
        ReDim senddata(2)

        senddata(0) = "adminemail"
        senddata(1) = "updateresult"
        senddata(2) = "ok"
        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Deletes one admin e-mail row, tells all clients which id was removed, then acknowledges the
    ''' requester.
    ''' </summary>
    Private Sub handleadminemailremove(ByVal clientcontext As Short, ByVal id As Integer)
        Dim senddata(2) As String


        serverdata.RunOnce("DELETE FROM ADMINEMAIL WHERE id=" + cConvert.ToString(id))
        refreshserverdataset("ADMINEMAIL", "id", "")

        senddata(0) = "adminemail"
        senddata(1) = "remove"
        senddata(2) = cConvert.ToString(id)
        clientcommander.SendCommandToAll(senddata)

        ' The same three-element array is reused for the reply, overwriting the broadcast values.
        senddata(0) = "adminemail"
        senddata(1) = "removeresult"
        senddata(2) = "ok"
        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Sends test notification 9999, which uses testmail.htm. It goes out only if a NOTIFICATION
    ''' row with id 9999 has email = 1. The reply is "ok" either way, because the mail is only
    ''' queued here.
    ''' </summary>
    Private Sub handleadminemailtest(ByVal clientcontext As Short)
        Dim senddata(2) As String


        runsystemnotifications(9999, "")

        senddata(0) = "adminemail"
        senddata(1) = "testresult"
        senddata(2) = "ok"
        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub
#End Region

    '######################################################
    '###   NOTIFICATION
    '######################################################

#Region "Notification"
    ''' <summary>
    ''' Sets the NOTIFICATION.email column from a list such as "1=1;2=0", which turns mail on for
    ''' notification 1 and off for notification 2.
    ''' </summary>
    Private Sub handlenotificationdefine(ByVal clientcontext As Short, ByVal emails As String)
        Dim senddata(2) As String

        Dim emailparts() As String
        Dim notification As Integer
        Dim adminemail As Integer
        Dim pairparts() As String


        ' Each ";"-separated entry must contain "="; an entry without it has no pairparts(1) and
        ' throws an index error.
        emailparts = emails.Split(";")
        For i As Integer = 0 To UBound(emailparts)
            pairparts = emailparts(i).Split("=")
            notification = cConvert.ToInteger(pairparts(0))
            adminemail = cConvert.ToInteger(pairparts(1))
            ' Both values pass through integer conversion, so only numbers reach the SQL.
            ' runsystemnotificationscore mails only when the stored value is exactly 1.
            serverdata.RunOnce("UPDATE NOTIFICATION SET email=" + cConvert.ToString(adminemail) + " WHERE id=" + cConvert.ToString(notification))
        Next
        ' The table is reloaded once after all updates rather than once per pair.
        refreshserverdataset("NOTIFICATION", "id", "")

        senddata(0) = "notification"
        senddata(1) = "define"
        senddata(2) = emails
        clientcommander.SendCommandToAll(senddata)

        senddata(0) = "notification"
        senddata(1) = "defineresult"
        senddata(2) = "ok"
        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub
#End Region

    '######################################################
    '###   SYSTEM
    '######################################################

#Region "System"
    ''' <summary>
    ''' Stores one SYSTEM2 variable/value pair, broadcasts it, and replies with the variable name so
    ''' the client can match the acknowledgement.
    ''' </summary>
    Private Sub handlesystem2set(ByVal clientcontext As Short, ByVal variable As String, ByVal value As String)
        Dim senddata(3) As String


        ' Only rows that already exist are updated; an unknown variable name changes nothing and
        ' still gets an "ok".
        serverdata.RunOnce("UPDATE SYSTEM2 SET value='" + value.Replace("'", "''") + "' WHERE variable='" + variable.Replace("'", "''") + "'")
        refreshserverdataset("SYSTEM2", "variable", "")

        senddata(0) = "system2"
        senddata(1) = "set"
        senddata(2) = variable
        senddata(3) = value
        clientcommander.SendCommandToAll(senddata)

        senddata(0) = "system2"
        senddata(1) = "setresult"
        senddata(2) = variable
        senddata(3) = "ok"
        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub
#End Region

    '######################################################
    '###   MEDIA STORE
    '######################################################

#Region "Media store"
    ''' <summary>
    ''' Maps devices to media stores from a string such as "1=2,3=2", which assigns devices 1 and 3
    ''' to store 2. Recording streams are then re-evaluated for every device.
    ''' </summary>
    Private Sub handlemediastoremap(ByVal clientcontext As Short, ByVal mapstring As String)
        Dim senddata(2) As String

        Dim mapparts() As String
        Dim mapstringparts() As String
        Dim deviceid As Short


        mapparts = mapstring.Split(",")
        ' The per-device updates are grouped between EnsureAtomicStart and EnsureAtomicStop, so
        ' the whole mapping is applied as one unit.
        serverdata.EnsureAtomicStart()
        For i As Integer = 0 To UBound(mapparts)
            mapstringparts = mapparts(i).Split("=")
            ' Converting each side to an integer and back keeps non-numeric text out of the SQL
            ' statement.
            serverdata.RunOnce("UPDATE DEVICES SET mediastoreid=" + cConvert.ToString(cConvert.ToInteger(mapstringparts(1))) + " WHERE id=" + cConvert.ToString(cConvert.ToInteger(mapstringparts(0))))
        Next
        serverdata.EnsureAtomicStop()
        refreshserverdataset("DEVICES", "id", "")

        senddata(0) = "mediastore"
        senddata(1) = "map"
        senddata(2) = mapstring
        clientcommander.SendCommandToAll(senddata)

        senddata(0) = "mediastore"
        senddata(1) = "mapresult"
        senddata(2) = "ok"
        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)

        ' The stream manager reads the updated mediastoreid, so the table must be refreshed before
        ' this loop runs. Every device is re-evaluated for the current day and quarter index.
        For i As Integer = 0 To serverdataset.DEVICES.Rows.Count - 1
            deviceid = serverdataset.DEVICES(i).id
            managerecordstreams(serverdataset.DEVICES(i), timer.GetDayIndex(), timer.GetQuarterIndex(), False, False)
        Next
        ' -1 as the client context broadcasts the recorder states of all devices to all clients.
        sendrecorderstates(-1, 0)
    End Sub
#End Region

    '######################################################
    '###   NOTIFICATION CORE
    '######################################################

#Region "Notification core"
    ''' <summary>
    ''' Returns this server's SMTP row from the administrator dataset, or Nothing if no row has this
    ''' server's id.
    ''' </summary>
    Private Function getsmtpdatarow() As cAdministratorDataSet.SMTPRow
        Dim datarows() As cAdministratorDataSet.SMTPRow

        datarows = administratordataset.SMTP.Select("id=" + cConvert.ToString(serverid))

        If UBound(datarows) = -1 Then Return Nothing

        Return datarows(0)
    End Function

    ''' <summary>
    ''' Runs the notification synchronously on the caller's thread, without taking the central lock.
    ''' </summary>
    Private Sub runsystemnotifications(ByVal notification As Integer, ByVal userdata As String)
        runsystemnotificationscore(notification, userdata)
    End Sub

    ''' <summary>
    ''' Asynchronous form: it packs the arguments into one state object and returns at once, because
    ''' QueueUserWorkItem passes only a single object.
    ''' </summary>
    Private Sub runsystemnotifications2(ByVal notification As Integer, ByVal userdata As String)
        Dim convertparams As cAsyncNotificationParams


        convertparams = New cAsyncNotificationParams
        convertparams.notification = notification
        convertparams.userdata = userdata

        ThreadPool.QueueUserWorkItem(AddressOf runsystemnotificationsasync, convertparams)
    End Sub

    ''' <summary>
    ''' If the central lock is busy, TryEnter fails and this notification is skipped, not retried.
    ''' </summary>
    Private Sub runsystemnotificationsasync(ByVal state As Object)
        Dim convertparams As cAsyncNotificationParams


        If Not centrallock() Then Exit Sub

        convertparams = state

        runsystemnotificationscore(convertparams.notification, convertparams.userdata)

        centralunlock()
    End Sub

    ''' <summary>
    ''' Builds and queues the notification e-mail. Nothing is sent unless the notification id has a
    ''' NOTIFICATION row whose email column equals 1.
    ''' </summary>
    Private Sub runsystemnotificationscore(ByVal notification As Integer, ByVal userdata As String)
        Dim datarows2() As cServerDataSet.NOTIFICATIONRow
        Dim maildata As String
        Dim mailtitle As String

        Dim adminemailrows() As cServerDataSet.ADMINEMAILRow


        datarows2 = serverdataset.NOTIFICATION.Select("id=" + cConvert.ToString(notification))

        If UBound(datarows2) = -1 Then Exit Sub

        'NOTIFICATION.EMAIL
        If datarows2(0).email = 1 Then

            ' The subject is a fixed prefix followed by this server's name.
            mailtitle = "NORTEVIO Security - " + servername
            maildata = ""

            ' Each known notification id picks its own HTML template. Any other id leaves maildata
            ' empty, and that empty body is still queued.
            Select Case notification
                Case 1
                    maildata = reademailbody("system100mail.htm")

                Case 2
                    maildata = reademailbody("system101mail.htm")

                Case 3
                    maildata = reademailbody("system102mail.htm")

                Case 4
                    maildata = reademailbody("system107mail.htm")

                Case 1001
                    maildata = reademailbody("system103mail.htm")

                Case 1002
                    maildata = reademailbody("system104mail.htm")

                Case 2001
                    maildata = reademailbody("system105mail.htm")

                Case 2002
                    maildata = reademailbody("system106mail.htm")

                Case 9999
                    maildata = reademailbody("testmail.htm")

            End Select

            ' Replaces the placeholder tokens in the template with the server id, server name,
            ' local time and caller data. For notification 4, atsdata is the id of the failed
            ' cluster server.
            MailReplace(maildata, "atsserverid", cConvert.ToString(serverid))
            MailReplace(maildata, "atsservername", servername)
            MailReplace(maildata, "atstime", Format(Now, "d.M.yyyy HH:mm:ss"))
            MailReplace(maildata, "atsdata", userdata)


            ' Select with no filter returns every admin e-mail row. Each row gets its own copy,
            ' sent with that row's own SMTP server and credentials.
            adminemailrows = serverdataset.ADMINEMAIL.Select
            For i As Integer = 0 To UBound(adminemailrows)
                mainmailer.QueueEmail(adminemailrows(i).addressto, mailtitle, maildata, adminemailrows(i).server, adminemailrows(i).addressfrom, adminemailrows(i).username, adminemailrows(i).password, "", False)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads a template from mailpath as UTF-16 with byte-order-mark detection off. It returns ""
    ''' if the file is missing or the read throws.
    ''' </summary>
    Private Function reademailbody(ByVal template As String) As String
        Dim textreader As System.IO.StreamReader = Nothing
        Dim emailbody As String


        emailbody = ""

        If Not System.IO.File.Exists(mailpath + template) Then Return ""

        Try
            textreader = New System.IO.StreamReader(mailpath + template, System.Text.Encoding.Unicode, False)
            emailbody = textreader.ReadToEnd()
        Catch ex As Exception
        End Try

        ' The reader is closed separately, so a failed read still releases the file; errors on
        ' close are swallowed.
        If Not textreader Is Nothing Then
            Try
                textreader.Close()
            Catch ex As Exception
            End Try
        End If


        Return emailbody
    End Function
#End Region

    '######################################################
    '###   RECORDER TIMESTAMPS
    '######################################################

#Region "Recorder timestamps"
    ''' <summary>
    ''' Finds which of the five recorder stores (indexes 0 to 4) holds a device's data for the time
    ''' bucket containing utctimestamp, and records the answer in atommapengine.
    ''' </summary>
    Private Function getrecordercontext(ByVal deviceid As Short, ByVal utctimestamp As Long, ByVal usecache As Boolean) As Integer
        Dim recorderid As Integer
        Dim oldestatom As Integer
        Dim demandedatom As Integer
        Dim queried As Boolean
        Dim atomset As cASQLResultSet
        Dim currentatom As Integer
        Dim droplock As Boolean


        oldestatom = Integer.MaxValue
        ' The bucket ("atom") number is the timestamp divided by 1200000000, rounded down;
        ' timestamps 0 to 1199999999 all fall in atom 0.
        demandedatom = Int(utctimestamp / 1200000000)

        ' In cache mode the engine lock is held from the lookup to the end, including the store
        ' queries. A cached hit skips the queries entirely.
        If usecache Then
            atommapengine.Lock()
            droplock = True
            recorderid = atommapengine.GetAtom(demandedatom, deviceid)
        Else
            recorderid = -1
        End If
        If recorderid = -1 Then
            queried = True
            ' Each store returns one atom number for the device. An exact match wins at once;
            ' otherwise the store that returned the smallest atom is kept. For a requested atom of
            ' 10, replies 7, 5 and 10 pick store 2, and replies 7 and 5 pick store 1.
            For i As Integer = 0 To 4
                atomset = recorddata(i).RunResult(200, 0, 0, Nothing, demandedatom, deviceid)
                If atomset.Read Then
                    currentatom = cConvert.ToInteger(atomset.Item(0))
                    If currentatom = demandedatom Then
                        recorderid = i
                        Exit For
                    End If
                    If currentatom < oldestatom Then
                        oldestatom = currentatom
                        recorderid = i
                    End If
                End If
            Next
        End If

        ' Only a fresh query result is written to the map; without cache mode the lock is taken
        ' just for this write.
        If queried Then
            If Not usecache Then
                atommapengine.Lock()
                droplock = True
            End If
            ' When no store returned a row, 255 is mapped for the atom. Only cache mode returns
            ' 255; otherwise the caller gets -1.
            If recorderid = -1 Then
                atommapengine.MapAtom(demandedatom, deviceid, 255)
                If usecache Then recorderid = 255
            Else
                atommapengine.MapAtom(demandedatom, deviceid, recorderid)
            End If
        End If
        If droplock Then
            atommapengine.Unlock()
        End If

        Return recorderid
    End Function

    ''' <summary>
    ''' Accepts a timestamp only if it is not older than the last one accepted for the same device,
    ''' recorder and media type. If 500 was stored, 400 is rejected, while 500 or 600 is accepted
    ''' and stored.
    ''' </summary>
    Private Sub recorderverifytimestamphandler(ByVal id As Integer, ByVal deviceid As Short, ByVal mediatype As MediaTypeEnum, ByVal timestamp As Long, ByRef valid As Boolean)
        Dim recorderid As Integer


        ' The incoming id is 1-based; recordertimestamps is indexed from 0.
        recorderid = id - 1

        ' Only media types 0 and 1 have a slot in the per-recorder timestamp pair.
        If mediatype < 0 Or mediatype > 1 Then
            valid = False
            Exit Sub
        End If

        ' recordertimehandle acts as a gate: WaitOne takes it and Set releases it, so each
        ' check-and-store on the timestamp arrays happens as one step.
        recordertimehandle.WaitOne()
        If Not basedevicedescriptors(deviceid - 1) Is Nothing Then
            If basedevicedescriptors(deviceid - 1).recordertimestamps(recorderid)(mediatype) > timestamp Then
                valid = False
            Else
                basedevicedescriptors(deviceid - 1).recordertimestamps(recorderid)(mediatype) = timestamp
                valid = True
            End If
        Else
            valid = False
        End If
        recordertimehandle.Set()
    End Sub
#End Region

    '######################################################
    '###   DATASET UPLOADER
    '######################################################

#Region "Dataset uploader"
    ''' <summary>
    ''' Thread-pool work that sends the whole server dataset as XML to the administrator connection.
    ''' The run is skipped if the central lock is busy.
    ''' </summary>
    Private Sub datasetuploaderwork(ByVal state As Object)
        Dim senddata(4) As String


        If Not centrallock() Then Exit Sub

        senddata(0) = "dataset"
        senddata(1) = "set"
        senddata(2) = "server"
        senddata(3) = cConvert.ToString(serverid)
        ' Serializing under the central lock keeps the dataset from changing while GetXml walks
        ' it.
        senddata(4) = serverdataset.GetXml
        administratorcommander.SendCommand(senddata, 0, True, 0, False)

        centralunlock()
    End Sub
#End Region

    '######################################################
    '###   CLUSTER HEART
    '######################################################

#Region "Cluster heart"
    ''' <summary>
    ''' Takes over a failed cluster server's devices, using the dataset XML it supplied. Only one
    ''' failed server is held at a time.
    ''' </summary>
    Private Sub handleclusterfailover(ByVal serverid As Short, ByVal serverxml As String, ByVal recorderid As Integer)
        Dim xmlreader As System.IO.StringReader

        ' A nonzero clusterserverid means another server's devices are already taken over, so this
        ' request is ignored.
        If clusterserverid > 0 Then Exit Sub

        clusterserverid = serverid
        clusterrecorderid = recorderid
        clusterdataset = New cServerDataSet
        xmlreader = New System.IO.StringReader(serverxml)
        ' The failed server's dataset is kept apart from serverdataset. attachclusterdevices works
        ' from clusterdataset and the cluster fields set just above.
        clusterdataset.ReadXml(xmlreader)
        xmlreader.Close()

        attachclusterdevices()

        ' Raises notification 4 with the failed server's id as the atsdata text.
        runsystemnotifications(4, cConvert.ToString(serverid))
    End Sub

    Private Sub handleclusterresume(ByVal serverid As Short)
        clusterresumecore(serverid)
    End Sub

    ''' <summary>
    ''' Releases the taken-over devices only when the resuming server is the one being covered, then
    ''' clears all cluster state so a later failover can be accepted.
    ''' </summary>
    Private Sub clusterresumecore(ByVal serverid As Short)
        If clusterserverid <> serverid Then Exit Sub

        detachclusterdevices(False)

        clusterserverid = 0
        clusterrecorderid = 0
        clusterdataset = Nothing
    End Sub
#End Region

    '######################################################
    '###   EVENT PARSERS
    '######################################################

#Region "Event parsers"
    ''' <summary>
    ''' Creates the event parser that matches the device's brand, subscribes both of its
    ''' notification events, and starts it.
    ''' </summary>
    Private Sub attacheventparser(ByVal devicerow As cServerDataSet.DEVICESRow, ByVal devicetype As cDeviceType, ByVal dynamicaddressrow As cServerDataSet.DYNAMICADDRESSRow)
        Dim deviceoutaddress As String
        Dim deviceid As Short
        Dim deviceport As Integer
        Dim deviceusername As String
        Dim devicepassword As String
        Dim timeout As Integer
        Dim usessl As Integer


        deviceoutaddress = devicerow.address
        deviceusername = devicerow.username
        devicepassword = devicerow.password
        timeout = DEVICETIMEOUT
        usessl = devicerow.usessl
        deviceid = devicerow.id
        deviceport = devicerow.port

        ' Brand 3 uses the native image parser. Brand 0 uses the ONVIF parser, which also needs
        ' the event-service address from the dynamic address row and the type's auth type. Other
        ' brands get no parser.
        Select Case devicetype.brandid
            Case 3
                baseeventparsers(deviceid - 1) = New priraRen.cioImageEventParser(deviceoutaddress, deviceusername, devicepassword, timeout, usessl, deviceid, deviceport)

            Case 0
                baseeventparsers(deviceid - 1) = New priraRen.cONVIFEventParser(deviceoutaddress, deviceusername, devicepassword, timeout, usessl, deviceid, deviceport, dynamicaddressrow.eventservice, devicetype.authtype)

        End Select
        ' When no parser is in the slot, nothing is subscribed or attached.
        If baseeventparsers(deviceid - 1) Is Nothing Then Exit Sub

        ' Handlers are added before Attach so that no notification raised during attach is lost.
        AddHandler baseeventparsers(deviceid - 1).NotifyNative, AddressOf eventparsernotifynativehandler
        AddHandler baseeventparsers(deviceid - 1).NotifyOnvif, AddressOf eventparsernotifyonvifhandler

        baseeventparsers(deviceid - 1).Attach()
    End Sub

    ''' <summary>
    ''' Reverses attacheventparser: it unsubscribes the handlers, detaches the parser and clears the
    ''' slot so the device can be attached again.
    ''' </summary>
    Private Sub detacheventparser(ByVal deviceid As Short)
        If baseeventparsers(deviceid - 1) Is Nothing Then Exit Sub

        RemoveHandler baseeventparsers(deviceid - 1).NotifyNative, AddressOf eventparsernotifynativehandler
        RemoveHandler baseeventparsers(deviceid - 1).NotifyOnvif, AddressOf eventparsernotifyonvifhandler

        baseeventparsers(deviceid - 1).Detach()
        baseeventparsers(deviceid - 1) = Nothing
    End Sub
#End Region

    '######################################################
    '###   PTZ SPECIAL
    '######################################################

#Region "PTZ special"
    ''' <summary>
    ''' Switches auto-tracking (function 1) or patrolling (function 2) on when state is 1 and off
    ''' for any other state, then logs the action for the administrator.
    ''' </summary>
    Private Sub handleptzspecialfunction(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal functionid As Integer, ByVal state As Integer, ByVal userid As Integer, ByVal userinternalid As Integer, ByVal priority As Integer)
        Dim instructionname As String
        Dim logdata As String


        If basedevicedescriptors(deviceid - 1) Is Nothing Then Exit Sub
        If baseptzdrivers(deviceid - 1) Is Nothing Then Exit Sub

        ' A device with a nonzero ptzdeviceid sends its PTZ commands to that other device, so both
        ' checks are repeated for the target.
        If basedevicedescriptors(deviceid - 1).ptzdeviceid <> 0 Then
            deviceid = basedevicedescriptors(deviceid - 1).ptzdeviceid
            If basedevicedescriptors(deviceid - 1) Is Nothing Then Exit Sub
            If baseptzdrivers(deviceid - 1) Is Nothing Then Exit Sub
        End If

        ' commonptzhandlerex decides whether this user and priority may control the device now; if
        ' not, nothing is done or logged.
        If Not Me.commonptzhandlerex(deviceid, userinternalid, priority, False, False, False) Then Exit Sub

        Select Case functionid
            Case 1
                baseptzdrivers(deviceid - 1).AutoTracking(state = 1)
                instructionname = "PTZAUTOTRACK"

            Case 2
                baseptzdrivers(deviceid - 1).Patrolling(state = 1)
                instructionname = "PTZPATROL"

            Case Else
                instructionname = ""
        End Select

        ' The log entry is server id, device id and state; an unknown function id is logged with
        ' an empty instruction name.
        logdata = mStrings.AJoin(0, New String() {cConvert.ToString(serverid), cConvert.ToString(deviceid), cConvert.ToString(state)})
        sendlogitemtoadministrator(userid, userinternalid, instructionname, logdata)
    End Sub
#End Region

    '######################################################
    '###   RULES
    '######################################################

#Region "Rules"
    ''' <summary>
    ''' Replaces all recording-rule special dates with the list sent by the client. The list is a
    ''' flat comma string made of groups of four values: year, month, day and treat-as-day. Eight
    ''' values produce two rows; an empty string clears all rows.
    ''' </summary>
    Private Sub handlerecordingruleexceptions(ByVal clientcontext As Short, ByVal exceptionsdata As String)
        Dim exceptionparts As String()
        Dim deviceid As Short
        Dim emptyrecord As Boolean
        Dim specialdateid As Integer
        Dim rowmax As Integer
        Dim year As Integer
        Dim month As Integer
        Dim day As Integer
        Dim sourcedate As Date
        Dim treatasday As Integer
        Dim senddata(2) As String


        If exceptionsdata = "" Then
            exceptionparts = Nothing
        Else
            exceptionparts = exceptionsdata.Split(",")
        End If

        'hydrate
        serverdata.EnsureAtomicStart()
        ' Every row is first marked removed. Rows are then reused in id order for the new entries,
        ' and any rows left over stay removed.
        serverdata.RunOnce("UPDATE SPECIALDATES SET removed=1")
        If Not exceptionparts Is Nothing Then

            'insert
            rowmax = (UBound(exceptionparts) + 1) / 4 - 1
            ' Each group of four values reads its fields at offsets i*4 to i*4+3.
            For i As Integer = 0 To rowmax
                year = cConvert.ToInteger(exceptionparts(i * 4 + 0))
                month = cConvert.ToInteger(exceptionparts(i * 4 + 1))
                day = cConvert.ToInteger(exceptionparts(i * 4 + 2))
                treatasday = cConvert.ToInteger(exceptionparts(i * 4 + 3))
                sourcedate = New Date(year, month, day)
                ' Takes the lowest-id row still marked removed, or allocates a new id through
                ' getnewvalue once none are left, so the table only grows when the list does.
                serverset = serverdata.RunResult("SELECT id FROM SPECIALDATES WHERE removed=1 ORDER BY id")
                emptyrecord = Not serverset.Read
                If emptyrecord Then
                    specialdateid = getnewvalue("SPECIALDATES", "id", "")
                Else
                    specialdateid = cConvert.ToInteger(serverset.Item(0))
                End If
                If emptyrecord Then
                    ' Year 1004 stores the entry as periodic, which gettargetday matches by month
                    ' and day in any year.
                    serverdata.RunOnce("INSERT INTO SPECIALDATES(id,specialdate,treatasday,periodic,removed) VALUES(" + cConvert.ToString(specialdateid) + "," + cConvert.ToString(atsasqlnet.mASQL.ASQLSaveDate(sourcedate)) + "," + cConvert.ToString(treatasday) + "," + IIf(year = 1004, "1", "0") + ",0)")
                Else
                    serverdata.RunOnce("UPDATE SPECIALDATES SET specialdate=" + cConvert.ToString(atsasqlnet.mASQL.ASQLSaveDate(sourcedate)) + ",treatasday=" + cConvert.ToString(treatasday) + ",periodic=" + IIf(year = 1004, "1", "0") + ",removed=0 WHERE id=" + cConvert.ToString(specialdateid))
                End If
            Next
        End If
        serverdata.EnsureAtomicStop()
        ' The filter "removed=0" keeps rows still marked removed out of serverdataset.
        refreshserverdataset("SPECIALDATES", "id", "removed=0")

        'propagate
        senddata(0) = "recordingrule"
        senddata(1) = "exceptions"
        senddata(2) = exceptionsdata
        ' The raw exceptions string is broadcast unchanged so clients can rebuild the same list.
        clientcommander.SendCommandToAll(senddata)

        senddata(0) = "recordingrule"
        senddata(1) = "exceptionsresult"
        senddata(2) = "ok"
        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)

        'act changes
        For i As Integer = 0 To serverdataset.DEVICES.Rows.Count - 1
            ' Recording streams are re-evaluated for every device because a special date can
            ' change which day's rules apply.
            deviceid = serverdataset.DEVICES(i).id
            managerecordstreams(serverdataset.DEVICES(i), timer.GetDayIndex(), timer.GetQuarterIndex(), False, False)
        Next
        sendrecorderstates(-1, 0)
    End Sub

    ''' <summary>
    ''' Returns the day index the recording rules should use today. A special-date row for today's
    ''' exact date comes first, then a periodic row (year 1004) with today's month and day, and
    ''' otherwise actualday.
    ''' </summary>
    Private Function gettargetday(ByVal actualday As Integer, ByVal dataset As cServerDataSet) As Integer
        Dim datestamp As Date
        Dim datarows() As cServerDataSet.SPECIALDATESRow


        datestamp = Now

        ' Without a dataset there are no special dates, so the real day is used.
        If dataset Is Nothing Then Return actualday


        datarows = dataset.SPECIALDATES.Select("specialdate=" + cCommon.JETDateSQL(datestamp))
        If UBound(datarows) > -1 Then Return datarows(0).treatasday


        datestamp = New Date(1004, datestamp.Month, datestamp.Day)
        datarows = dataset.SPECIALDATES.Select("specialdate=" + cCommon.JETDateSQL(datestamp))
        If UBound(datarows) > -1 Then Return datarows(0).treatasday

        Return actualday
    End Function
#End Region

    '######################################################
    '###   STATES
    '######################################################

#Region "States"
    ''' <summary>
    ''' Sends recording states for one device as "id,status", or for all devices (deviceid 0 or
    ''' less) as "3,1,5,0" for devices 3 and 5. Nothing is sent if the requested data is absent.
    ''' </summary>
    Private Sub sendrecorderstates(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim statedata As String
        Dim senddata(2) As String


        If deviceid > 0 Then
            If Not recorderstates.ContainsKey(deviceid) Then Exit Sub

            statedata = cConvert.ToString(deviceid) + "," + cConvert.ToString(recorderstates(deviceid).GetStatus)
        Else
            If recorderstates.Count = 0 Then Exit Sub

            statedata = ""
            For Each pair As KeyValuePair(Of Short, cRecordingStatus) In recorderstates
                statedata += cConvert.ToString(pair.Key) + "," + cConvert.ToString(pair.Value.GetStatus) + ","
            Next
            ' Removes the separator left after the last pair.
            statedata = statedata.TrimEnd(",")
        End If

        senddata(0) = "states"
        senddata(1) = "recording"
        senddata(2) = statedata

        ' Context -1 broadcasts; a specific client gets the message only if it is still connected.
        If clientcontext = -1 Then
            clientcommander.SendCommandToAll(senddata)
        Else
            If clientcommander.ClientConnected(clientcontext) Then clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' Same format and delivery rules as sendrecorderstates, using the integer live states.
    ''' </summary>
    Private Sub sendlivestates(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim statedata As String
        Dim senddata(2) As String


        If deviceid > 0 Then
            If Not livestates.ContainsKey(deviceid) Then Exit Sub

            statedata = cConvert.ToString(deviceid) + "," + cConvert.ToString(livestates(deviceid))
        Else
            If livestates.Count = 0 Then Exit Sub

            statedata = ""
            For Each pair As KeyValuePair(Of Short, Integer) In livestates
                statedata += cConvert.ToString(pair.Key) + "," + cConvert.ToString(pair.Value) + ","
            Next
            statedata = statedata.TrimEnd(",")
        End If

        senddata(0) = "states"
        senddata(1) = "live"
        senddata(2) = statedata

        If clientcontext = -1 Then
            clientcommander.SendCommandToAll(senddata)
        Else
            If clientcommander.ClientConnected(clientcontext) Then clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
        End If
    End Sub
#End Region

    '######################################################
    '###   MANUAL RECORDING
    '######################################################

#Region "Manual recording"
    ''' <summary>
    ''' Starts manual recording by raising the device's motion-detected event source. The reply
    ''' status is "error" (no descriptor), "isrunning" (already recording) or "ok".
    ''' </summary>
    Private Sub handledevicemanualrecordingstart(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal livecontext As Integer, ByVal duration As Integer, ByVal userid As Integer, ByVal userinternalid As Integer)
        Dim senddata(4) As String

        Dim eventid As Integer
        Dim logdata As String


        senddata(0) = "device"
        senddata(1) = "manualrecordingstart"
        senddata(2) = cConvert.ToString(deviceid)
        senddata(3) = cConvert.ToString(livecontext)

        If basedevicedescriptors(deviceid - 1) Is Nothing Then
            senddata(4) = "error"

        Else
            If basedevicedescriptors(deviceid - 1).manualrecording Then
                senddata(4) = "isrunning"

            Else
                eventid = cCommon.GetDeviceEventSource(serverid, deviceid, DeviceSource.Encoder_MotionDetected)

                ' The event is started with duration and duration + 15 as its two time arguments.
                ' Success is logged with state "1".
                eventstartcore(eventid, 1, "", duration, duration + 15, "", False, 0)

                senddata(4) = "ok"

                logdata = mStrings.AJoin(0, New String() {cConvert.ToString(serverid), cConvert.ToString(deviceid), "1"})
                sendlogitemtoadministrator(userid, userinternalid, "MANUALRECORDING", logdata)
            End If
        End If

        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub

    ''' <summary>
    ''' Stops manual recording through the same event source used by the start handler. The reply
    ''' status is "error", "notrunning" or "ok", and success is logged with state "0".
    ''' </summary>
    Private Sub handledevicemanualrecordingstop(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal livecontext As Integer, ByVal userid As Integer, ByVal userinternalid As Integer)
        Dim senddata(4) As String

        Dim eventid As Integer
        Dim logdata As String


        senddata(0) = "device"
        senddata(1) = "manualrecordingstop"
        senddata(2) = cConvert.ToString(deviceid)
        senddata(3) = cConvert.ToString(livecontext)

        If basedevicedescriptors(deviceid - 1) Is Nothing Then
            senddata(4) = "error"

        Else
            If Not basedevicedescriptors(deviceid - 1).manualrecording Then
                senddata(4) = "notrunning"

            Else
                eventid = cCommon.GetDeviceEventSource(serverid, deviceid, DeviceSource.Encoder_MotionDetected)

                eventstopcore(eventid, False)

                senddata(4) = "ok"

                logdata = mStrings.AJoin(0, New String() {cConvert.ToString(serverid), cConvert.ToString(deviceid), "0"})
                sendlogitemtoadministrator(userid, userinternalid, "MANUALRECORDING", logdata)
            End If
        End If

        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub
#End Region

    '######################################################
    '###   PTZ LOCK
    '######################################################

#Region "PTZ lock"
    ''' <summary>
    ''' Marks the device PTZ-locked and tells all clients which internal user holds it. The
    ''' descriptor must exist, because it is not checked here.
    ''' </summary>
    Private Sub ptzlockdevice(ByVal deviceid As Short, ByVal userinternalid As Integer)
        Dim senddata(3) As String


        basedevicedescriptors(deviceid - 1).ptzlocked = True

        senddata(0) = "ptz"
        senddata(1) = "lock"
        senddata(2) = cConvert.ToString(deviceid)
        senddata(3) = cConvert.ToString(userinternalid)
        clientcommander.SendCommandToAll(senddata)
    End Sub

    ''' <summary>
    ''' Timer callback whose state is the device id. It releases the PTZ lock only when more than
    ''' 150000000 relative-time units have passed since the last PTZ command; otherwise the lock
    ''' stays in place.
    ''' </summary>
    Private Sub ptzunlockdevicecallback(ByVal state As Object)
        Dim deviceid As Short
        Dim lastcommandtimestamp As Long
        Dim senddata(2) As String


        deviceid = state

        ' If the central lock is busy the callback skips this run, and the lock stays until a
        ' later callback succeeds.
        If Not centrallock() Then Exit Sub

        If basedevicedescriptors(deviceid - 1) Is Nothing Then GoTo Done
        If baseptzdrivers(deviceid - 1) Is Nothing Then GoTo Done

        lastcommandtimestamp = timer.GetRelativeTimeStamp()
        If lastcommandtimestamp - basedevicedescriptors(deviceid - 1).ptzlastcommandtime <= 150000000 Then GoTo Done

        basedevicedescriptors(deviceid - 1).ptzlocked = False

        senddata(0) = "ptz"
        senddata(1) = "unlock"
        senddata(2) = cConvert.ToString(deviceid)
        clientcommander.SendCommandToAll(senddata)

' Every path after centrallock succeeds comes through here, so the lock is always released.
Done:
        centralunlock()
    End Sub

    ''' <summary>
    ''' Enters sharedmutex without waiting and returns False at once if it is held. Otherwise it
    ''' waits on centralhandle, so callers never block on the mutex itself.
    ''' </summary>
    Private Function centrallock() As Boolean
        If Not sharedmutex.TryEnter() Then
            Return False
        End If
        centralhandle.WaitOne()

        Return True
    End Function

    ''' <summary>
    ''' Releases in the reverse order of centrallock: the handle first, then the mutex.
    ''' </summary>
    Private Sub centralunlock()
        centralhandle.Set()
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Sends one client every locked device as "deviceid,userinternalid" pairs, or "EMPTY" when
    ''' none is locked. Slot i in the array is device i + 1.
    ''' </summary>
    Private Sub sendptzlocksall(ByVal clientcontext As Short)
        Dim senddata(2) As String


        senddata(0) = "ptz"
        senddata(1) = "lockall"
        senddata(2) = ""

        For i As Integer = 0 To UBound(basedevicedescriptors)
            If Not basedevicedescriptors(i) Is Nothing Then
                If basedevicedescriptors(i).ptzlocked Then senddata(2) += cConvert.ToString(i + 1) + "," + cConvert.ToString(basedevicedescriptors(i).ptzuserinternalid) + ","
            End If
        Next
        If senddata(2) = "" Then
            senddata(2) = "EMPTY"
        Else
            senddata(2) = senddata(2).TrimEnd(",")
        End If

        clientcommander.SendCommand(senddata, clientcontext, False, 0, False)
    End Sub
#End Region

End Class
