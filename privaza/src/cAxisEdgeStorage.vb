' Keeps the list of recordings stored on the camera's SD card for one device and hands it to
' replay engines that play back or back up that footage. LoadStats, Load and Backup all fetch the
' same stats page through simpleparser. Its reply arrives in simpleparserpagedatahandler, which
' parses the XML into actualrecordings and pushes the list to every live engine. It then either
' raises MediaStats with a per-day occupancy grid or, for the internal contexts -100 and -200,
' continues with loadcore or backupcore. Engines live in replayengines, keyed by connection id or
' by a decreasing backup key, and that dictionary and actualrecordings are only touched while
' replayengineshandle is held.
Imports atscommon
Imports atscomm
Imports atsasqlnet
Imports System.Xml
Imports atsnet
Imports priraren
Imports System.Text
Imports atstiming
Imports System.Threading

Partial Public Class cAxisEdgeStorage

  ''' <summary>
  ''' Raised after a stats reply for client contexts of 0 or more. Each resultset row is one local
  ''' day: the day key, the device id and 24 hourly occupancy strings. extended is always True here.
  ''' </summary>
  Public Event MediaStats(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal resultset As cASQLResultSet, ByVal userdata As Object, ByVal extended As Boolean)



  ''' <summary>
  ''' Carries Load's arguments as userdata through the asynchronous stats request, so loadcore can
  ''' use them once the recording list has been refreshed.
  ''' </summary>
  Private Class cLoadState
    Public clientcontext As Short
    Public deviceid As Short
    Public firststamp As Long
    Public laststamp As Long
    Public connectionid As Long
    Public mediasender As cMediaSender
    Public recordlimit As Integer
  End Class

  Private Const HTTPCACHESIZE As Integer = 40960 '40k cache to easy parse xml data
  Private Const PAGELOADSTATS As String = "/axis-cgi/record/list.cgi?recordingid=all"

  ''' <summary>
  ''' Width of one occupancy slot in seconds. getresultset rounds times down to a multiple of it and
  ''' packs two slots into each hex character, so one character covers one minute.
  ''' </summary>
  Private Const SUBATOMSECONDS As Integer = 30


  Dim baseserverid As Short
  Dim baseaddress As String
  Dim baseusername As String
  Dim basepassword As String
  Dim baseusessl As Integer
  Dim basedeviceid As Short
  Dim basedeviceport As Integer 'the video source port of the device

  Dim simpleparser As cSimpleParser

  ''' <summary>
  ''' Replaced as a whole on each parsed stats reply and copied into every new engine. Engines
  ''' created before the first reply therefore start with an empty list.
  ''' </summary>
  Dim actualrecordings As cEdgeRecording() = New cEdgeRecording() {}

  Dim replayengines As New Dictionary(Of Long, cAxisEdgeReplayEngine)
  ''' <summary>
  ''' Used as a lock. It is created signalled so the first WaitOne passes, and each WaitOne is
  ''' paired with a Set that lets the next caller in.
  ''' </summary>
  Dim replayengineshandle As New Threading.AutoResetEvent(True)
  ''' <summary>
  ''' Decremented before each backup, so every backup engine gets a fresh key (-1, -2, ...) in
  ''' replayengines.
  ''' </summary>
  Dim backuptaskid As Long

  Public timer As cTimer

  Sub New(ByVal serverid As Short, ByVal address As String, ByVal username As String, ByVal password As String, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)
    baseserverid = serverid
    baseaddress = address
    baseusername = username
    basepassword = password
    baseusessl = usessl
    basedeviceid = deviceid
    basedeviceport = deviceport
    simpleparser = New cSimpleParser(baseaddress, baseusername, basepassword, 0, HTTPCACHESIZE, baseusessl)
    ' All stats replies come back through this handler, so it must be attached before LoadStats,
    ' Load or Backup is called.
    AddHandler simpleparser.PageData, AddressOf simpleparserpagedatahandler

  End Sub

  Public Sub Close()
    ' The handler is detached first, so a late stats reply cannot update engines while they are
    ' being closed. The engines are closed but left in the dictionary.
    RemoveHandler simpleparser.PageData, AddressOf simpleparserpagedatahandler
    replayengineshandle.WaitOne()
    For Each kvp As KeyValuePair(Of Long, cAxisEdgeReplayEngine) In replayengines
      kvp.Value.Close()
    Next
    replayengineshandle.Set()
  End Sub

  ''' <summary>
  ''' Negative contexts are reserved: -100 resumes Load and -200 resumes Backup, and MediaStats
  ''' fires only for contexts of 0 or more.
  ''' </summary>
  Public Sub LoadStats(ByVal clientcontext As Short, ByVal userdata As Object)
    simpleparser.RunPage(clientcontext, PAGELOADSTATS, "LOADSTATS", True, userdata)
  End Sub

  ''' <summary>
  ''' Reuses the engine of a known connection. For a new connection it first prunes removable
  ''' engines, then builds an engine from the current recordings. The seek runs after the lock is
  ''' released, so the engine call does not hold the lock.
  ''' </summary>
  Public Sub LoadSample(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal replaydirection As Integer, ByVal speednumerator As Integer, ByVal speeddenominator As Integer, ByVal paused As Boolean, ByVal mediasender As cMediaSender)
    Dim replayengine As cAxisEdgeReplayEngine
    replayengineshandle.WaitOne()
    If replayengines.ContainsKey(connectionid) = False Then
      clearengines()
      replayengine = createengine(connectionid, mediasender)
    Else
      replayengine = replayengines(connectionid)
    End If
    replayengineshandle.Set()
    replayengine.LoadSample(timestamp, replaydirection, speednumerator, speeddenominator, paused)
  End Sub

  Public Sub Load(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal connectionid As Long, ByVal mediasender As cMediaSender, ByVal recordlimit As Integer)
    Dim state As New cLoadState()
    state.clientcontext = clientcontext
    state.deviceid = deviceid
    state.firststamp = firststamp
    state.laststamp = laststamp
    state.connectionid = connectionid
    state.mediasender = mediasender
    state.recordlimit = recordlimit
    ' The engine must be built from a fresh recording list, so loading continues in loadcore once
    ' the stats reply has been handled.
    LoadStats(-100, state)
  End Sub

  Public Sub Backup(ByVal task As cBackupTask)
    LoadStats(-200, task)
  End Sub

  Private Function createengine(ByVal connectionid As Long, ByVal mediasender As cMediaSender) As cAxisEdgeReplayEngine

    Dim replayengine As cAxisEdgeReplayEngine
    replayengine = New cAxisEdgeReplayEngine(baseserverid, baseaddress, baseusername, basepassword, baseusessl, basedeviceid, mediasender)
    replayengine.timer = timer

    ' Engines start with the recordings known now; later stats replies refresh them in
    ' pagedataloadstats.
    replayengine.Update(actualrecordings)
    ' Dictionary.Add throws on a duplicate key; every caller checks ContainsKey under the lock
    ' first.
    replayengines.Add(connectionid, replayengine)
    Return replayengine
  End Function

  Private Function createengine(ByVal backuptaskid As Long, ByVal backuptask As cBackupTask) As cAxisEdgeReplayEngine

    Dim replayengine As cAxisEdgeReplayEngine
    replayengine = New cAxisEdgeReplayEngine(baseserverid, baseaddress, baseusername, basepassword, baseusessl, basedeviceid, backuptask)
    replayengine.timer = timer

    replayengine.Update(actualrecordings)
    replayengines.Add(backuptaskid, replayengine)
    Return replayengine
  End Function

  ''' <summary>
  ''' Called with the lock held. Keys are collected first because removing entries while enumerating
  ''' a Dictionary would throw.
  ''' </summary>
  Private Sub clearengines()
    Dim removableids As List(Of Long) = Nothing

    For Each kvp As KeyValuePair(Of Long, cAxisEdgeReplayEngine) In replayengines
      If kvp.Value.Removable = True Then
        If removableids Is Nothing Then
          removableids = New List(Of Long)
        End If
        removableids.Add(kvp.Key)
      End If
    Next

    If Not (removableids Is Nothing) Then
      For ix As Integer = 0 To removableids.Count - 1
        replayengines(removableids(ix)).Close()
        replayengines.Remove(removableids(ix))
      Next
    End If

  End Sub

  Private Sub simpleparserpagedatahandler(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
    Select Case command
      Case "LOADSTATS"
        ' The recording list is refreshed before loadcore or backupcore runs, so a new engine sees
        ' the list just fetched. If the reply was blank or unparsable, they still run, using the
        ' previous list.
        pagedataloadstats(clientcontext, data, datasize, userdata)

        Select Case clientcontext
          Case -100
            loadcore(userdata)
          Case -200
            backupcore(userdata)
        End Select
    End Select
  End Sub

  Private Sub pagedataloadstats(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
    Dim document As New XmlDocument
    ' Only the first datasize bytes are decoded. A blank reply or invalid XML leaves the
    ' recordings and engines unchanged and raises no event.
    Dim datastring As String = UTF8Encoding.UTF8.GetString(data, 0, datasize)
    If datastring.Trim() = String.Empty Then
      Exit Sub
    End If
    Try
      document.LoadXml(datastring)
    Catch ex As Exception
      Exit Sub
    End Try

    Dim recordinglist As List(Of cEdgeRecording) = parserecordings(document)
    ' Nothing means the XML had the wrong structure. An empty list still gets through and clears
    ' actualrecordings.
    If recordinglist Is Nothing Then
      Exit Sub
    End If

    replayengineshandle.WaitOne()
    actualrecordings = recordinglist.ToArray()
    For Each kvp As KeyValuePair(Of Long, cAxisEdgeReplayEngine) In replayengines
      kvp.Value.Update(actualrecordings)
    Next
    replayengineshandle.Set()

    Dim resultset As cASQLResultSet = getresultset(recordinglist)
    If clientcontext > -1 Then
      RaiseEvent MediaStats(clientcontext, basedeviceid, resultset, userdata, True)
    End If
  End Sub


  ''' <summary>
  ''' Builds one row per local day. Each of the 24 hour columns is 60 hex characters, one per
  ''' minute. Bit 1 of a character marks the first 30 seconds of that minute, and bit 4 marks the
  ''' second half. Every recording sets the bits of every slot it touches.
  ''' </summary>
  Private Function getresultset(ByVal edgelist As List(Of cEdgeRecording)) As cASQLResultSet
    Dim resultdict As New SortedDictionary(Of Integer, String())
    Dim datekey As Integer
    Dim hour As Integer
    Dim minute As Integer
    Dim second As Integer

    Dim starttime As DateTime
    Dim stoptime As DateTime
    Dim index As Integer
    Dim half As Integer
    For ix As Integer = 0 To edgelist.Count - 1
      Dim edgeitem As cEdgeRecording = edgelist(ix)

      starttime = edgeitem.starttime.ToLocalTime()
      stoptime = edgeitem.stoptime.ToLocalTime()

      ' Both ends are rounded down to the start of their 30-second slot. For example, 10:00:47
      ' becomes 10:00:30.
      If starttime.Second >= SUBATOMSECONDS Then
        starttime = New DateTime(starttime.Year, starttime.Month, starttime.Day, starttime.Hour, starttime.Minute, SUBATOMSECONDS)
      Else
        starttime = New DateTime(starttime.Year, starttime.Month, starttime.Day, starttime.Hour, starttime.Minute, 0)
      End If
      If stoptime.Second >= SUBATOMSECONDS Then
        stoptime = New DateTime(stoptime.Year, stoptime.Month, stoptime.Day, stoptime.Hour, stoptime.Minute, SUBATOMSECONDS)
      Else
        stoptime = New DateTime(stoptime.Year, stoptime.Month, stoptime.Day, stoptime.Hour, stoptime.Minute, 0)
      End If


      ' Walks slot by slot and includes the stop slot. A recording from 10:00:10 to 10:00:50 marks
      ' 10:00:00 and 10:00:30. The day key is recomputed for each slot, so recordings that cross
      ' midnight fill the next day's row.
      While (True)
        cCommon.ConvertLocalDate(starttime, datekey, hour, minute, second)
        Dim content As String()

        If resultdict.ContainsKey(datekey) = False Then
          ReDim content(25)
          content(0) = cConvert.ToString(datekey)
          content(1) = cConvert.ToString(basedeviceid)
          For temp As Integer = 0 To 23
            content(2 + temp) = StrDup(60, "0"c)
          Next
          resultdict.Add(datekey, content)
        Else
          content = resultdict(datekey)
        End If

        ' Example: 10:20:30 gives index (20*60+30)/30 = 41 and half 20. Index 41 is odd, so
        ' character 20 of hour column 10 gets bit 4, turning "0" into "4", or "1" into "5".
        index = Int((minute * 60 + second) / SUBATOMSECONDS)
        half = Int(index / 2)
        Dim onechar As String = content(2 + hour)(half)
        Dim onebyte As Byte = Byte.Parse(onechar, Globalization.NumberStyles.AllowHexSpecifier)
        Dim value As Byte = &H1
        If ((index Mod 2) = 0) Then
          onebyte = CByte(onebyte Or value)
        Else
          onebyte = CByte(onebyte Or value << 2)
        End If
        onechar = Hex(onebyte)
        content(2 + hour) = content(2 + hour).Substring(0, half) & onechar & content(2 + hour).Substring(half + 1)

        starttime = starttime.AddSeconds(SUBATOMSECONDS)

        If starttime > stoptime Then
          Exit While
        End If
      End While

    Next

    ' A SortedDictionary keeps rows in ascending day-key order.
    Dim resultset As New cASQLResultSet(2 + 24)
    For Each kvp As KeyValuePair(Of Integer, String()) In resultdict
      resultset.AddRecord(kvp.Value)
    Next

    Return resultset

  End Function

  ''' <summary>
  ''' Accepts either an xml declaration followed by root, or root alone, and root's first child must
  ''' be recordings. Structural mismatches return Nothing, while unusable entries are just skipped,
  ''' so the result may be empty.
  ''' </summary>
  Private Function parserecordings(ByVal document As XmlDocument) As List(Of cEdgeRecording)
    Dim idattrib As XmlNode
    Dim recordingid As String

    Dim reclist As New List(Of cEdgeRecording)(50)

    If document.ChildNodes.Count = 0 Then
      Return Nothing
    End If

    Dim rootnode As XmlNode
    If document.ChildNodes(0).Name.ToLowerInvariant() = "xml" Then
      If document.ChildNodes.Count < 2 Then
        Return Nothing
      End If
      If document.ChildNodes(1).Name.ToLowerInvariant() = "root" Then
        rootnode = document.ChildNodes(1)
      Else
        Return Nothing
      End If
    Else
      If document.ChildNodes(0).Name.ToLowerInvariant() = "root" Then
        rootnode = document.ChildNodes(0)
      Else
        Return Nothing
      End If
    End If

    If rootnode.ChildNodes.Count = 0 Then
      Return Nothing
    End If
    If rootnode.ChildNodes(0).Name.ToLowerInvariant() <> "recordings" Then
      Return Nothing
    End If

    rootnode = rootnode.ChildNodes(0)

    Dim attribnode As XmlNode
    Dim sourcenode As XmlNode
    Dim recording_sourceid As Integer
    Dim recording_diskid As XmlNode
    Dim recording_starttime As XmlNode
    Dim recording_stoptime As XmlNode

    Dim recording As cEdgeRecording
    Dim starttime As DateTime
    Dim stoptime As DateTime

    For ix As Integer = 0 To rootnode.ChildNodes.Count - 1
      attribnode = rootnode.ChildNodes(ix)
      recording_diskid = attribnode.Attributes.GetNamedItem("diskid")
      idattrib = attribnode.Attributes.GetNamedItem("recordingid")
      recording_starttime = attribnode.Attributes.GetNamedItem("starttime")
      recording_stoptime = attribnode.Attributes.GetNamedItem("stoptime")
      sourcenode = attribnode.Attributes.GetNamedItem("source")

      ' An entry is kept only if it has diskid, recordingid, starttime and stoptime, its disk id
      ' is SD_DISK (compared case-insensitively after trimming), its id is not blank, both times
      ' parse and start is before stop.
      If (recording_diskid Is Nothing) Or (idattrib Is Nothing) Or (recording_starttime Is Nothing) Or (recording_stoptime Is Nothing) Then
        Continue For
      End If
      If recording_diskid.Value = String.Empty Then
        Continue For
      End If
      If recording_diskid.Value.Trim().ToUpperInvariant() <> "SD_DISK" Then
        Continue For
      End If
      If idattrib.Value = String.Empty Then
        Continue For
      End If
      If idattrib.Value.Trim() = String.Empty Then
        Continue For
      End If
      recordingid = idattrib.Value

      If parsedatetimevalue(recording_starttime.Value, starttime) = False Then
        Continue For
      End If
      If parsedatetimevalue(recording_stoptime.Value, stoptime) = False Then
        Continue For
      End If

      If starttime >= stoptime Then
        Continue For
      End If

      ' A missing or empty source counts as source 1. Only recordings from the video source
      ' matching this device's port are kept.
      recording_sourceid = 1
      If sourcenode IsNot Nothing AndAlso sourcenode.Value <> "" Then
        cCommon.ParseValue(sourcenode.Value, recording_sourceid)
      End If
      If basedeviceport <> recording_sourceid Then
        Continue For
      End If

      recording = New cEdgeRecording()
      recording.id = recordingid
      recording.starttime = starttime
      recording.stoptime = stoptime
      ' Timestamps are FILETIME ticks (100 ns units since 1601 UTC), the same unit Load and Backup
      ' use for their ranges.
      recording.starttimestamp = starttime.ToFileTimeUtc()
      recording.stoptimestamp = stoptime.ToFileTimeUtc()
      reclist.Add(recording)

      If reclist.Count = reclist.Capacity Then
        reclist.Capacity += 50
      End If
    Next

    Return reclist

  End Function


  Private Sub loadcore(ByVal state As cLoadState)

    ' A positive recordlimit moves the range start up to local midnight minus that many days. With
    ' recordlimit 7, nothing older than the start of the day seven days ago is loaded.
    If state.recordlimit > 0 Then
      Dim currentdate As DateTime = Now
      Dim firstdate As DateTime = New DateTime(currentdate.Year, currentdate.Month, currentdate.Day)
      Dim fielddate As Long = firstdate.AddDays(-state.recordlimit).ToUniversalTime().ToFileTimeUtc()
      If state.firststamp < fielddate Then
        state.firststamp = fielddate
      End If
    End If

    Dim replayengine As cAxisEdgeReplayEngine
    replayengineshandle.WaitOne()
    ' If the connection already has an engine, no load is issued for it.
    If replayengines.ContainsKey(state.connectionid) = False Then
      clearengines()
      replayengine = createengine(state.connectionid, state.mediasender)
    Else
      replayengine = Nothing
    End If
    replayengineshandle.Set()
    If replayengine IsNot Nothing Then
      replayengine.Load(state.firststamp, state.laststamp)
    End If
  End Sub

  Private Sub backupcore(ByVal backuptask As cBackupTask)
    Dim replayengine As cAxisEdgeReplayEngine
    replayengineshandle.WaitOne()
    ' A new key is taken on every call, so each backup task gets its own engine.
    backuptaskid -= 1
    If replayengines.ContainsKey(backuptaskid) = False Then
      clearengines()
      replayengine = createengine(backuptaskid, backuptask)
    Else
      replayengine = Nothing
    End If
    replayengineshandle.Set()
    If replayengine IsNot Nothing Then
      replayengine.Backup(backuptask.firststamp, backuptask.laststamp)
    End If
  End Sub

End Class
