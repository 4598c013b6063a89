Partial Public Class sServer

#Region "Startup checks"
    ''' <summary>
    ''' Makes data\server.db current. A database without tables gets those of createtables. Every
    ''' database then gets the columns, tables and SYSTEM/SYSTEM2 rows that the code uses beyond
    ''' createtables, with the defaults of the migration in checkmdbdata; values already there are
    ''' kept. False when the database cannot be opened or brought current.
    ''' </summary>
    Private Function checkdbdata() As Boolean
        Dim data As New cASQLData
        Dim ok As Boolean = True
        Try
            IO.Directory.CreateDirectory(datapath)
        Catch ex As Exception
            Return False
        End Try
        If Not data.Open(IO.Path.Combine(datapath, "server.db")) Then Return False
        If Not data.RunResult("SELECT name FROM sqlite_master WHERE type='table' AND name='SYSTEM'").Read() Then createtables(data)

        ok = ok And checkcolumn(data, "DEVICES", "encrypt")
        ok = ok And checkcolumn(data, "DEVICES", "timesync")
        ok = ok And checkcolumn(data, "STREAMS", "buffer")
        ok = ok And checkcolumn(data, "RECORDINGRULES", "prealarmrate")
        ok = ok And checkcolumn(data, "EVENTSOURCES", "extendedhandling")
        ok = ok And checkcolumn(data, "TOURS", "random")
        ok = ok And checkcolumn(data, "TIMESOURCE", "extendedhandling")
        ok = ok And checkcolumn(data, "RESTRICTIONS", "recordlimit")

        data.EnsureAtomicStart()
        ok = ok And data.RunOnce("CREATE TABLE IF NOT EXISTS DEVICERECORDINGRULE(deviceid INTEGER PRIMARY KEY, recordingruleid2 INTEGER DEFAULT -1, recordingruleid3 INTEGER DEFAULT -1, recordingruleid4 INTEGER DEFAULT -1, recordingruleid5 INTEGER DEFAULT -1)")
        ok = ok And data.RunOnce("CREATE TABLE IF NOT EXISTS DYNAMICEVENT(deviceid INTEGER, sourceid INTEGER, name TEXT, topic TEXT, data TEXT, source TEXT, resettime INTEGER DEFAULT 0, PRIMARY KEY(deviceid,sourceid))")
        ok = ok And data.RunOnce("CREATE TABLE IF NOT EXISTS BACKUPTASK(id INTEGER PRIMARY KEY, name TEXT, taskstart INTEGER DEFAULT 0, downloadstart INTEGER DEFAULT 0, deviceids TEXT, daylimit INTEGER DEFAULT 0, targetpath TEXT, storage INTEGER DEFAULT 0, taskpassword TEXT, downloadduration INTEGER DEFAULT 0, framerate INTEGER DEFAULT 0, period INTEGER DEFAULT 0)")
        ' Every device has its row of alternative recording rules (getrecordframerate reads it), with
        ' the four rules unset as handledeviceadd writes them.
        ok = ok And data.RunOnce("INSERT INTO DEVICERECORDINGRULE(deviceid,recordingruleid2,recordingruleid3,recordingruleid4,recordingruleid5) SELECT id,-1,-1,-1,-1 FROM DEVICES WHERE id NOT IN (SELECT deviceid FROM DEVICERECORDINGRULE)")
        data.PrepareQuery(1, "INSERT OR IGNORE INTO SYSTEM(variable,value) VALUES(?,?)")
        data.PrepareQuery(2, "INSERT OR IGNORE INTO SYSTEM2(variable,value) VALUES(?,?)")
        Dim defaults() As String = {"VERSION", "4.0.2", "ADMINISTRATORPORT", "8501", "SERVERPORT", "8502", "EVENTPORT", "8505",
            "VIRTUALPORT", "8506", "MULTICASTMEDIAPORT", "10000", "EVENTENCODING", "20127", "PRIMARYFRAMERATE", "600",
            "SECONDARYFRAMERATE", "180", "LPRTHRESHOLD", "950", "LPRUNKNOWNCHARS", "0", "LPRGRAMMARFILTER", "0", "FEATURELEVEL", "0"}
        For i As Integer = 0 To UBound(defaults) Step 2
            ok = ok And data.RunOnce(1, defaults(i), defaults(i + 1))
        Next
        ' The metadata limit is in hours (17520 is two years), as the migration sets it.
        ok = ok And data.RunOnce(2, "METADATALIMIT", "17520")
        ' One row for each system notification that runsystemnotificationscore mails, off until
        ' notification define sets it.
        data.PrepareQuery(3, "INSERT OR IGNORE INTO NOTIFICATION(id,event,email) VALUES(?,?,0)")
        Dim notifications() As String = {"1", "media store write error", "2", "installation disk write error",
            "3", "installation disk full", "4", "failover", "1001", "installation disk space low",
            "1002", "administration link lost", "2001", "administration link up", "2002", "new day", "9999", "test mail"}
        For i As Integer = 0 To UBound(notifications) Step 2
            ok = ok And data.RunOnce(3, notifications(i), notifications(i + 1))
        Next
        data.EnsureAtomicStop()
        data.Close()
        Return ok
    End Function

    ''' <summary>
    ''' Adds an integer column (default 0) that the table lacks.
    ''' </summary>
    Private Function checkcolumn(ByVal data As cASQLData, ByVal table As String, ByVal column As String) As Boolean
        Dim columns As cASQLResultSet = data.RunResult("PRAGMA table_info(" & table & ")")
        While columns.Read()
            If String.Equals(columns.Item(1), column, StringComparison.OrdinalIgnoreCase) Then Return True
        End While
        Return data.RunOnce("ALTER TABLE " & table & " ADD COLUMN " & column & " INTEGER DEFAULT 0")
    End Function

    ''' <summary>
    ''' Creates the service's folders; the record folders are the recorders' roots.
    ''' </summary>
    Private Function checkfiles() As Boolean
        Dim folders As New List(Of String)(recordrootpaths)
        folders.AddRange(New String() {datapath, mailpath, updatepath, updatebinpath, addonlprpath, fakepath, msepath, logpath})
        Try
            For Each folder As String In folders
                IO.Directory.CreateDirectory(folder)
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The import folder must exist; nothing the service reads arrives there.
    ''' </summary>
    Private Function checkimportdata() As Boolean
        Try
            IO.Directory.CreateDirectory(importpath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Databases"
    ''' <summary>
    ''' Opens server.db and the metadata, record control and five recorder databases of the data
    ''' folder, creating the metadata tables: source (one row per metadata item, with its local
    ''' date parts for the statistics) and plate (the licence plate lists).
    ''' </summary>
    Private Sub attachdbdata()
        serverdata = New cASQLData
        serverdata.Open(IO.Path.Combine(datapath, "server.db"))
        metadata = New cASQLData
        metadata.Open(IO.Path.Combine(datapath, "metadata.db"))
        metadata.RunOnce("CREATE TABLE IF NOT EXISTS source(devicesourceid INTEGER, deviceid INTEGER, data1 TEXT, data2 TEXT, timestamp INTEGER, year INTEGER, month INTEGER, day INTEGER, hour INTEGER)")
        metadata.RunOnce("CREATE INDEX IF NOT EXISTS sourcetime ON source(timestamp)")
        metadata.RunOnce("CREATE TABLE IF NOT EXISTS plate(id INTEGER PRIMARY KEY, plate TEXT, code INTEGER)")
        recordcontrol = New cASQLData
        recordcontrol.Open(IO.Path.Combine(datapath, "recordcontrol.db"))
        For i As Integer = 0 To MAXRECORDERS - 1
            recorddata(i) = New cASQLData
            recorddata(i).Open(IO.Path.Combine(datapath, "recorddata" & cConvert.ToString(i + 1) & ".db"))
        Next
    End Sub

    Private Sub detachdbdata()
        For Each data As cASQLData In New cASQLData() {serverdata, metadata, recordcontrol, recorddata(0), recorddata(1), recorddata(2), recorddata(3), recorddata(4)}
            If data IsNot Nothing Then data.Close()
        Next
    End Sub

    ''' <summary>
    ''' The service's numbered statements (metadata 100 cleaning, 101 writing) and the recorders'
    ''' tables and statements (100 and 200 among them, read by the service).
    ''' </summary>
    Private Sub preparedataqueries()
        metadata.PrepareQuery(100, "DELETE FROM source WHERE timestamp<?")
        metadata.PrepareQuery(101, "INSERT INTO source(devicesourceid,deviceid,data1,data2,timestamp,year,month,day,hour) VALUES(?,?,?,?,?,?,?,?,?)")
        For i As Integer = 0 To MAXRECORDERS - 1
            cMediaRecorder.PrepareDatabases(recordcontrol, recorddata(i))
        Next
    End Sub

    ''' <summary>
    ''' Removes the snapshot folders that the matrix left in mse\ for mails a previous run never sent.
    ''' </summary>
    Private Sub startupclear()
        Try
            For Each folder As String In IO.Directory.GetDirectories(msepath, "TEMP_*")
                Try
                    IO.Directory.Delete(folder, True)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Timers and threads"
    ''' <summary>
    ''' Creates the clock and the stopped periodic, dataset and replication timers. The clock's
    ''' events and the periodic timer start with the devices (attachtimers).
    ''' </summary>
    Private Sub attachspecialtimers()
        timer = New cTimer
        periodictimer = New System.Threading.Timer(AddressOf periodictimercallback, Nothing, -1, -1)
        datasettimer = New System.Threading.Timer(AddressOf datasetuploaderwork, Nothing, -1, -1)
        datareplicationtimer = New System.Threading.Timer(AddressOf datareplicationtimeout, Nothing, -1, -1)
    End Sub

    Private Sub detachspecialtimers()
        For Each t As System.Threading.Timer In New System.Threading.Timer() {periodictimer, datasettimer, datareplicationtimer}
            If t IsNot Nothing Then
                t.Change(-1, -1)
                t.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hooks the clock's alarms and quarters, installs the alarms of the time sources and backup
    ''' tasks, and starts the periodic timer.
    ''' </summary>
    Private Sub attachtimers()
        AddHandler timer.Alarm, AddressOf timeralarmhandler
        AddHandler timer.Quarter, AddressOf timerquarterhandler
        ' Each runs every period seconds from its start, stored as ticks.
        Dim sources As cASQLResultSet = serverdata.RunResult("SELECT id,basedate,period FROM TIMESOURCE")
        While sources.Read()
            timer.InstallAlarm(cConvert.ToInteger(sources.Item(0)), New Date(cConvert.ToLong(sources.Item(1))), cConvert.ToInteger(sources.Item(2)))
        End While
        Dim tasks As cASQLResultSet = serverdata.RunResult("SELECT id,taskstart,period FROM BACKUPTASK")
        While tasks.Read()
            timer.InstallAlarm(BACKUPALARMOFFSET + cConvert.ToInteger(tasks.Item(0)), New Date(cConvert.ToLong(tasks.Item(1))), cConvert.ToInteger(tasks.Item(2)))
        End While
        periodictimer.Change(PERIODICINTERVAL, PERIODICINTERVAL)
    End Sub

    Private Sub detachtimers()
        If timer Is Nothing Then Return
        RemoveHandler timer.Alarm, AddressOf timeralarmhandler
        RemoveHandler timer.Quarter, AddressOf timerquarterhandler
    End Sub

    Private Sub attachthreads()
        metadatathread.IsBackground = True
        metadatathread.Start()
    End Sub

    Private Sub detachthreads()
        metadataclosehandle.Set()
        If metadatathread.IsAlive Then metadatathread.Join()
    End Sub

    ''' <summary>
    ''' The licence check every 120 s, armed by checksignal: the control code that binds the licence
    ''' to this machine must still be the one read at startup, else the licence counts as hacked,
    ''' and the periodic licence check suspends the live video.
    ''' </summary>
    Private Sub checktimercallback(ByVal state As Object)
        If Not checksignal Then Return
        ' A check still running makes this one skip.
        If Not checkhandle.WaitOne(0) Then Return
        Try
            If getcontrolcode() <> atssystem.controlcode Then islicensehackednow = True
        Finally
            checkhandle.Set()
        End Try
    End Sub
#End Region

#Region "Connection provider"
    ''' <summary>
    ''' Creates the objects that accepted connections are handed to (client commander, matrix,
    ''' upload matrix, recorder media senders), the recorders opened on their media stores and the
    ''' virtual port forwarder, then listens on SERVERPORT.
    ''' </summary>
    Private Sub attachconnectionprovider1()
        netmanager = New cNetManager
        clientcommander = New cCommander(ConnectionType.Client, "", "", 0)
        clientcommander.SetConnectionParams(1, connectiondeskey, connectiondesiv, connectionaeskey, connectionaesiv)
        recordersenderprovider = New cMediaSenderProvider
        recordersenderprovider.Open(netmanager)

        For i As Integer = 0 To MAXRECORDERS - 1
            recorders(i) = New cMediaRecorder(i + 1, timer, globalloglevel, logpath)
            AddHandler recorders(i).DiskStatus, AddressOf recorderdiskstatushandler
            AddHandler recorders(i).VerifyTimestamp, AddressOf recorderverifytimestamphandler
            recorders(i).Open(recordcontrol, recorddata(i), recordrootpaths(i), connectionaeskey, atommapengine)
        Next
        ' Media store id n is recorder n - 1; a row of path EMPTY holds no store.
        Dim stores As cASQLResultSet = serverdata.RunResult("SELECT id,path,size,medialimit FROM MEDIASTORES WHERE path<>'EMPTY'")
        While stores.Read()
            Dim id As Integer = cConvert.ToInteger(stores.Item(0))
            If id >= 1 And id <= MAXRECORDERS Then recorders(id - 1).OpenMediaStore(stores.Item(1), cConvert.ToLong(stores.Item(2)), cConvert.ToInteger(stores.Item(3)), False)
        End While

        basematrix = New cMatrix(atssystem.multicastmediaport, msepath, connectionaeskey)
        basematrix.timer = timer
        basematrix.netmanager = netmanager
        basematrix.recorders = recorders
        basematrix.motiondetectors = basemotiondetectors
        AddHandler basematrix.FileData, AddressOf matrixfiledatahandler
        AddHandler basematrix.MetaData, AddressOf metadatahandlerasync
        uploadmatrix = New cUploadMatrix
        virtualserver = New cTCPPortForwarder(keylocalip)

        Try
            connectionprovider = New cMasterListener(keylocalip, atssystem.serverport, AddressOf connectionhandler)
        Catch ex As Exception
            writeloginfo("Cannot listen on port " & cConvert.ToString(atssystem.serverport) & ": " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Stops listening and closes the recorder media senders.
    ''' </summary>
    Private Sub detachconnectionprovider()
        If connectionprovider IsNot Nothing Then connectionprovider.Close()
        If recordersenderprovider IsNot Nothing Then recordersenderprovider.Close()
    End Sub

    ''' <summary>
    ''' Takes a client's media connection (Proxy group): a receiver of the samples the client
    ''' pushes, kept under a new connection id that the client gets back as 8 bytes in machine byte
    ''' order, as on the other media links. 0, or -1 when the connection is refused.
    ''' </summary>
    Private Function clientmediaaddconnectionex(ByVal socket As Socket) As Integer
        Dim connectionid As Long
        clientmediahandle.WaitOne()
        clientmediaconnectionid += 1
        connectionid = clientmediaconnectionid
        clientmediareceivers.Add(connectionid, New cTCPServerReceiver(CInt(connectionid And Integer.MaxValue), socket, connectionid, AddressOf clientmediadisconnectedhandler))
        clientmediahandle.Set()
        Try
            socket.Send(BitConverter.GetBytes(connectionid))
        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function

    Private Sub clientmediadisconnectedhandler(ByVal sender As cMediaSender, ByVal connectionid As Long)
        clientmediahandle.WaitOne()
        clientmediareceivers.Remove(connectionid)
        clientmediahandle.Set()
    End Sub

    Private Sub detachmatrix()
        If basematrix IsNot Nothing Then
            RemoveHandler basematrix.FileData, AddressOf matrixfiledatahandler
            RemoveHandler basematrix.MetaData, AddressOf metadatahandlerasync
            basematrix.Close()
        End If
        If uploadmatrix IsNot Nothing Then uploadmatrix.Close()
    End Sub

    Private Sub detachrecorders()
        For i As Integer = 0 To MAXRECORDERS - 1
            If recorders(i) IsNot Nothing Then
                RemoveHandler recorders(i).DiskStatus, AddressOf recorderdiskstatushandler
                RemoveHandler recorders(i).VerifyTimestamp, AddressOf recorderverifytimestamphandler
                recorders(i).Close()
            End If
        Next
    End Sub

    Private Sub detachvirtualserver()
        If virtualserver IsNot Nothing Then virtualserver.Close()
    End Sub

    Private Sub detachnetmanager()
        If netmanager IsNot Nothing Then netmanager.Close()
    End Sub

    ''' <summary>
    ''' No programming-interface receiver is ever created; only the field is cleared.
    ''' </summary>
    Private Sub detacheventnetreceiver()
        apinetreceiver = Nothing
    End Sub
#End Region

#Region "Second stage"
    ''' <summary>
    ''' The second startup stage, run on the first administrator dataset: the recorders start, the
    ''' LPR engine is loaded before the devices are attached and set to the current schedule (which
    ''' hands their frames to it), then WS-Discovery and the timers.
    ''' </summary>
    Private Sub start2()
        For i As Integer = 0 To MAXRECORDERS - 1
            recorders(i).Start()
        Next
        attachlprengine()
        attachbasedevices()
        attachwsdiscovery()
        attachtimers()
        startupcompleted = True
        updatelicensestatus()
    End Sub

    Private Const LPRENGINEFILE As String = "lprengine.dll"

    ''' <summary>
    ''' The engine is the add-on installed in lpr\: the class of lpr\lprengine.dll that derives
    ''' from cLPREngineBase, made with lpr\ as the folder of its configuration and system data.
    ''' Without it the add-on is not installed and lprengine stays Nothing. Its licence field is
    ''' its own.
    ''' </summary>
    Private Sub attachlprengine()
        Dim enginetype As Type
        If Not IO.File.Exists(addonlprpath & LPRENGINEFILE) Then Exit Sub
        Try
            enginetype = Reflection.Assembly.LoadFrom(addonlprpath & LPRENGINEFILE).GetTypes().First(Function(t) t.IsSubclassOf(GetType(drasario.cLPREngineBase)))
            lprengine = CType(Activator.CreateInstance(enginetype, addonlprpath), drasario.cLPREngineBase)
        Catch ex As Exception
            writeloginfo("LPR engine not loaded: " & ex.Message, EventLogEntryType.Warning)
            Exit Sub
        End Try
        lprengine.SetParams(atssystem.lprthreshold, atssystem.lprunknownchars, atssystem.lprgrammarfilter)
        lprengine.ProvideMetaData(AddressOf metadatahandlerasync)
        basematrix.lprengine = lprengine
    End Sub

    Private Sub detachlprengine()
        If basematrix IsNot Nothing Then basematrix.lprengine = Nothing
        lprengine = Nothing
    End Sub

    Private Sub attachwsdiscovery()
        wsdiscovery = New cWSDiscovery(keymulticastsourceip)
    End Sub

    Private Sub detachwsdiscovery()
        If wsdiscovery IsNot Nothing Then wsdiscovery.Close()
        wsdiscovery = Nothing
    End Sub
#End Region

End Class
