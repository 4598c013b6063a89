''' <summary>
''' Stand-in for the administration server (no part of the program), the server that commands the
''' servers and is their licence server. A console program: it accepts the service's administrator
''' link on 127.0.0.1, answers "system identification" and "dataset get administrator" (the
''' administrator dataset from the data file administrator.xml beside it, read anew each time),
''' prints every command the service sends, and sends the commands typed on its input to every
''' connected service (line syntax in mLines; lines of its own begin with "# ").
''' mono adminserver.exe [--port 8501] [--id 1] [--name Server] [--level 1] [--data file]
''' --id: the server id given to a service that asks for none (its FORCEDSERVERID wins);
''' --level: the feature level sent, which must not be below the service's FEATURELEVEL.
''' As licence server it always refuses: the licensed device count and the data replication
''' licence it sends are 0, typed lines included.
''' </summary>
Module mAdminServer

    Private commander As cCommander
    Private listener As cMasterListener
    Private datapath As String
    Private serverid As Integer
    Private servername As String
    Private level As Integer
    Private sessions As Long

    Function Main(ByVal args() As String) As Integer
        Dim port As Integer = CInt(GetOption(args, "--port", "8501"))
        serverid = CInt(GetOption(args, "--id", "1"))
        servername = GetOption(args, "--name", "Server")
        level = CInt(GetOption(args, "--level", "1"))
        datapath = GetOption(args, "--data", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "administrator.xml"))
        Try
            Dim dataset As cAdministratorDataSet = loaddataset()
            Note("data", datapath, dataset.DEVICETYPES.Count & " device types")
        Catch ex As Exception
            Note("data", datapath, "unreadable", ex.Message)
            Return 1
        End Try

        ' The service's side of the link: AES with zero keys, as it sets its connection params.
        commander = New cCommander(ConnectionType.Administrator, "", "", 0)
        commander.SetConnectionParams(1, New Byte(7) {}, New Byte(7) {}, New Byte(15) {}, New Byte(15) {})
        AddHandler commander.Command, AddressOf commandhandler
        AddHandler commander.Status2, Sub(sender, clientcontext, servercontext) Note("disconnected", clientcontext)
        listener = New cMasterListener("127.0.0.1", port, AddressOf connectionhandler)
        Note("listening", port)

        Dim input As IO.TextReader = OpenInput()
        Do
            Dim line As String = input.ReadLine()
            If line Is Nothing Then Exit Do
            If line.Trim() = "" Then Continue Do
            If Not anyconnected() Then
                Note("no service connected")
                Continue Do
            End If
            commander.SendCommandToAll(refuselicence(SplitLine(line)))
        Loop
        ' Without input it goes on serving until it is stopped.
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>
    ''' Typed lines license nothing either: the licensed device count of "system
    ''' identification" and of "server update", and the data replication licence of "server
    ''' update" (replicatedata1), are sent as 0.
    ''' </summary>
    Private Function refuselicence(ByVal fields() As String) As String()
        If fields.Length > 4 AndAlso fields(0) = "system" AndAlso fields(1) = "identification" Then fields(4) = "0"
        If fields.Length > 6 AndAlso fields(0) = "server" AndAlso fields(1) = "update" Then fields(6) = "0"
        If fields.Length > 8 AndAlso fields(0) = "server" AndAlso fields(1) = "update" Then fields(8) = "0"
        Return fields
    End Function

    Private Sub connectionhandler(ByVal socket As Socket, ByVal group As Integer)
        Dim remote As String = socket.RemoteEndPoint.ToString()
        If group <> eConnectionGroup.Client OrElse commander.AddConnectionEx(socket) < 0 Then
            socket.Close()
            Return
        End If
        Note("connected", remote)
    End Sub

    Private Function anyconnected() As Boolean
        For i As Short = 0 To commander.GetMaxContext()
            If commander.ClientConnected(i) Then Return True
        Next
        Return False
    End Function

    Private Function loaddataset() As cAdministratorDataSet
        Dim dataset As New cAdministratorDataSet
        dataset.ReadXml(datapath)
        Return dataset
    End Function

    Private Sub commandhandler(ByVal sender As cCommander, ByVal values() As String, ByVal clientcontext As Short, ByVal servercontext As Short)
        ' values(0) and values(1) are the link's own: the user at the other end and the message number.
        Print(JoinLine(values, 2))
        If values.Length < 4 Then Return
        Select Case values(2) & " " & values(3)
            Case "system identification"
                ' Asked: version, local address, forced server id. The answer, as the service reads
                ' it: result, id, licensed devices, name, update code, http port, available
                ' offline, session id, session key (Base64), feature level.
                Dim forced As Integer = If(values.Length > 6, cConvert.ToInteger(values(6)), 0)
                Dim id As Integer = If(forced > 0, forced, serverid)
                Dim key(15) As Byte
                Using random As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create()
                    random.GetBytes(key)
                End Using
                send(clientcontext, "system", "identification", "ok", cConvert.ToString(id), "0", servername, "0", "0", "0",
                     cConvert.ToString(Interlocked.Increment(sessions)), Convert.ToBase64String(key), cConvert.ToString(level))
                Note("identified", "id " & id, "licensed devices 0", "level " & level)
            Case "dataset get"
                If values.Length > 4 AndAlso values(4) = "administrator" Then
                    Dim xml As String
                    Try
                        xml = loaddataset().GetXml()
                    Catch ex As Exception
                        Note("data", datapath, "unreadable", ex.Message)
                        Return
                    End Try
                    Dim checksum As String
                    Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                        checksum = BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(xml))).Replace("-", "")
                    End Using
                    send(clientcontext, "dataset", "get", "administrator", xml, checksum)
                    Note("sent", "dataset", "get", "administrator", xml.Length & " characters")
                End If
        End Select
    End Sub

    Private Sub send(ByVal clientcontext As Short, ByVal ParamArray values() As String)
        commander.SendCommand(values, clientcontext, False, 0, False)
    End Sub

End Module
