' Replays a device's edge recordings over RTSP in one of three contexts: live replay to a media
' sender, loading a list of intervals to the sender, or writing those intervals to a backup file.
' Update supplies the recording list, sorted by start stamp, which LoadSample, Load and Backup
' read under replayhandle. Load and Backup build loadlist, and loadnextrecording then plays its
' entries one at a time. finaltimer advances to the next entry once samples stop, and after the
' last entry it sends a zero sample or closes the backup file. Public entry points and the sample
' handler skip their work entirely when sharedmutex.TryEnter fails.
Imports System.Threading

Imports atscommon
Imports atstiming
Imports atsasqlnet
Imports priraren
Imports atsnet
Imports selrorex

''' <summary>
''' takes care of video-ingest for a single serverstream, and corresponding mediastreams.
''' </summary>
Public Class cAxisEdgeReplayEngine

  ''' <summary>
  ''' Never assigned in this class; it is handed to every cRTSPParser that startplay creates.
  ''' </summary>
  Public timer As cTimer

  Private Const RTSPPORT As Int32 = 554

  ''' <summary>
  ''' Timestamps are FILETIME ticks of 100ns, as FromFileTimeUtc shows, so 1,000,000 ticks is 100ms;
  ''' Load and Backup skip overlaps shorter than this.
  ''' </summary>
  Private Const LOADINTERVAL As Int32 = 1000000 '1000000 = 100ms
  ''' <summary>
  ''' In milliseconds; mediasamplehandler2 re-arms finaltimer with this after each accepted sample.
  ''' </summary>
  Private Const FINALWAITINTERVAL As Int32 = 10000 '10000ms = 10s

  ''' <summary>
  ''' Free space required at the target path before a backup file is created; atswritesample stops
  ''' writing once space falls below 400MB.
  ''' </summary>
  Private Const BACKUPDISKRESERVE As Int64 = 500 * 1024 * 1024 '500Mb

  'base-variables
  Private baseserverid As Int16
  Private baseaddress As String
  Private baseusername As String
  Private basepassword As String
  Private baseusessl As Int32
  Private basedeviceid As Int16
  Private basemediasender As cMediaSender
  ''' <summary>
  ''' Exactly one of basemediasender and basebackuptask is set, depending on which constructor was
  ''' used.
  ''' </summary>
  Private basebackuptask As cBackupTask

  'context-selection
  '0 = edge-loadsample, forward samples of the recording at the requested timestamp
  '1 = edge-loadinterval, loadlist should be known on entry; forward loaded samples
  '2 = backup, loadlist should be known on entry; perform output
  Private enginecontext As Int32

  'context-variables
  Private replaystartstamps As Int64()
  ''' <summary>
  ''' Kept parallel to replaystartstamps and sorted by start stamp, so entry i of each array
  ''' describes the same recording.
  ''' </summary>
  Private replayrecordings As cEdgeRecording()
  ''' <summary>
  ''' The recording currently being played, or Nothing when idle.
  ''' </summary>
  Private replayrecording As cEdgeRecording

  'loading-variables
  Private loadlist As List(Of cEdgeRecording)
  ''' <summary>
  ''' Starts at -1 and is advanced only by loadnextrecording.
  ''' </summary>
  Private loadindex As Int32
  ''' <summary>
  ''' Until the first sample with mediatype 0 arrives, mediasamplehandler2 drops all other samples,
  ''' so output begins with video.
  ''' </summary>
  Private loadvideo As Boolean

  'streaming
  Private rtspparser As cRTSPParser

  'synchronization-variables
  Private replayhandle As New AutoResetEvent(True)
  Private samplehandle As New AutoResetEvent(True)
  Private loadhandle As New AutoResetEvent(True)
  Private sharedmutex As New cSharedMutex
  Private finaltimer As Timer '10s after last sample, close backup

  'atswriter
  Private atsfolder As String
  Private atsfile As String
  Private atswriter As cGALVEFENWriter
  Private atsmustreinitialize As Boolean
  ''' <summary>
  ''' A negative create or write result makes mediasamplehandler2 discard all later samples in
  ''' backup context.
  ''' </summary>
  Private atscreateresult As Int32
  Private atswriteresult As Int32
  Private atsframefilter As cFrameFilter
  ''' <summary>
  ''' Set once the backup file is closed and the callback is invoked; it makes later writes no-ops
  ''' and makes Removable return True.
  ''' </summary>
  Private atsfinalclosed As Boolean

  Public Sub New(ByVal serverid As Int16, ByVal address As String, ByVal username As String, ByVal password As String, ByVal usessl As Int32, ByVal deviceid As Int16, ByVal mediasender As cMediaSender)

    baseserverid = serverid
    baseaddress = address
    baseusername = username
    basepassword = password
    baseusessl = usessl
    basedeviceid = deviceid
    basemediasender = mediasender
    basebackuptask = Nothing

  End Sub

  Public Sub New(ByVal serverid As Int16, ByVal address As String, ByVal username As String, ByVal password As String, ByVal usessl As Int32, ByVal deviceid As Int16, ByVal backuptask As cBackupTask)

    baseserverid = serverid
    baseaddress = address
    baseusername = username
    basepassword = password
    baseusessl = usessl
    basedeviceid = deviceid
    basemediasender = Nothing
    basebackuptask = backuptask

  End Sub

  ''' <summary>
  ''' True when the sender has disconnected, when the backup is finalized, or when neither was
  ''' given.
  ''' </summary>
  Public ReadOnly Property Removable() As Boolean
    Get
      If Not basemediasender Is Nothing Then
        Return Not basemediasender.Connected

      ElseIf Not basebackuptask Is Nothing Then
        Return atsfinalclosed

      Else
        Return True
      End If
    End Get
  End Property

  Public Sub Close()

    sharedmutex.ReleaseWait()
    If Not rtspparser Is Nothing Then
      rtspparser.Detach(False)
    End If
    If Not basemediasender Is Nothing Then
      basemediasender.Close()
    End If
    If Not finaltimer Is Nothing Then
      finaltimer.Change(-1, -1)
      finaltimer.Dispose()
    End If

  End Sub

  Public Sub LoadSample(ByVal timestamp As Int64, ByVal replaydirection As Int32, _
                        ByVal speednumerator As Int32, ByVal speeddenominator As Int32, ByVal paused As Boolean)

    ' A busy engine drops the request instead of waiting.
    If Not sharedmutex.TryEnter Then
      Return
    End If

    Dim index As Int32 = -1

    replayhandle.WaitOne()

    'default to context
    enginecontext = 0

    ' A recording is looked up only for forward, unpaused 1/1 replay; otherwise index stays -1 and
    ' any current play is stopped.
    If basemediasender.Connected Then
      If (replaydirection = 1) And (speednumerator = 1) And (speeddenominator = 1) And (Not paused) Then

        'find specified recording, only look for recording if we are in loadsample context.
        index = Array.BinarySearch(Of Int64)(replaystartstamps, timestamp)

        If index < 0 Then
          ' On a miss, BinarySearch returns the complement of the insertion point. For starts
          ' {100,200,300} and timestamp 250 it returns -3, Not gives 2, minus 1 gives 1, the
          ' recording that starts at 200. A timestamp of 50 gives -1, meaning no recording.
          index = (Not index) - 1
        End If

      End If

    End If

    If index >= 0 Then

      'step back to the recording containing the timestamp if necessary.
      If (replayrecording Is Nothing) OrElse (replayrecording.id <> replayrecordings(index).id) Then
        ' At most three steps back are taken, moving to earlier entries while the timestamp is at
        ' or past the candidate's stop stamp.
        For i As Int32 = 0 To 2

          If timestamp < replayrecordings(index).stoptimestamp Then
            Exit For
          End If

          index -= 1

          If index = -1 Then
            Exit For
          End If
        Next
      End If

    End If

    Dim requestedrecording As cEdgeRecording

    If index >= 0 Then
      requestedrecording = replayrecordings(index)
    Else
      requestedrecording = Nothing
    End If

    replayhandle.Set()

    If requestedrecording Is Nothing Then
      If Not replayrecording Is Nothing Then
        stopplay(replayrecording)
      End If
    Else
      Dim replaynew As Boolean

      'start or stop recording to play or cutplay
      replaynew = False

      If replayrecording Is Nothing Then
        replaynew = True
      ElseIf replayrecording.id <> requestedrecording.id Then
        replaynew = True
      End If

      ' Playback restarts only when the recording changes, so repeated calls within the same
      ' recording keep the current stream.
      If replaynew Then
        If Not replayrecording Is Nothing Then
          stopplay(replayrecording)
        End If

        ' Plays from the timestamp with a stop stamp of 0 and pull False, unlike the load path,
        ' which passes the entry's bounds and True.
        startplay(requestedrecording, timestamp, 0, False)
      End If
    End If

    sharedmutex.Leave()

  End Sub

  Public Sub Load(ByVal firststamp As Int64, ByVal laststamp As Int64)

    If Not sharedmutex.TryEnter Then
      Return
    End If

    replayhandle.WaitOne()

    enginecontext = 1

    ' Created disarmed with -1; startplay and the sample handler arm it.
    finaltimer = New Timer(AddressOf finaltimercallback, Nothing, -1, -1)

    loadlist = New List(Of cEdgeRecording)

    ' With an empty or reversed range loadlist stays empty, and loadnextrecording finalizes at
    ' once.
    If firststamp < laststamp Then

      Dim requested As sInterval
      Dim available As sInterval
      Dim intersect As sInterval
      Dim recording As cEdgeRecording

      requested.startvalue = firststamp
      requested.stopvalue = laststamp

      For i As Int32 = 0 To UBound(replayrecordings)

        available = New sInterval(replayrecordings(i).starttimestamp, replayrecordings(i).stoptimestamp)
        intersect = requested.Intersect(available)

        ' An intersection with no overlap has a negative Value, so it is filtered out here too.
        If intersect.Value >= LOADINTERVAL Then
          recording = New cEdgeRecording()
          recording.id = replayrecordings(i).id
          recording.starttimestamp = intersect.startvalue
          recording.stoptimestamp = intersect.stopvalue
          recording.starttime = DateTime.FromFileTimeUtc(recording.starttimestamp)
          recording.stoptime = DateTime.FromFileTimeUtc(recording.stoptimestamp)

          loadlist.Add(recording)

          'calculate next available period
          requested.startvalue = recording.stoptimestamp
          ' Selection is greedy, and the requested start moves past each added piece. For a
          ' request of 0–10s and recordings 0–4s and 3–8s, the pieces are 0–4s, then 4–8s.
          If requested.Value < LOADINTERVAL Then
            Exit For
          End If
        End If
      Next

    End If

    replayhandle.Set()

    loadindex = -1
    loadnextrecording()

    sharedmutex.Leave()

  End Sub

  Public Sub Backup(ByVal startstamp As Int64, ByVal laststamp As Int64)

    If Not sharedmutex.TryEnter Then
      Return
    End If

    replayhandle.WaitOne()

    'set backup context
    enginecontext = 2

    finaltimer = New Timer(AddressOf finaltimercallback, Nothing, -1, -1)

    loadlist = New List(Of cEdgeRecording)

    Dim requested As sInterval
    Dim available As sInterval
    Dim intersect As sInterval
    Dim recording As cEdgeRecording

    requested.startvalue = startstamp
    requested.stopvalue = laststamp

    ' Same selection as Load, but without the start-before-stop guard.
    For i As Int32 = 0 To UBound(replayrecordings)

      available = New sInterval(replayrecordings(i).starttimestamp, replayrecordings(i).stoptimestamp)
      intersect = requested.Intersect(available)

      If intersect.Value >= LOADINTERVAL Then
        recording = New cEdgeRecording()
        recording.id = replayrecordings(i).id
        recording.starttimestamp = intersect.startvalue
        recording.stoptimestamp = intersect.stopvalue
        recording.starttime = DateTime.FromFileTimeUtc(recording.starttimestamp)
        recording.stoptime = DateTime.FromFileTimeUtc(recording.stoptimestamp)

        loadlist.Add(recording)

        'calculate next available period
        requested.startvalue = recording.stoptimestamp
        If requested.Value < LOADINTERVAL Then
          Exit For
        End If
      End If
    Next

    replayhandle.Set()

    ' Applied to every sample in atswritesample; frames it rejects count as written.
    atsframefilter = New cFrameFilter(basebackuptask.baseframerate)

    loadindex = -1
    loadnextrecording()

    sharedmutex.Leave()

  End Sub

  Public Sub Update(ByVal recordings As cEdgeRecording())

    If Not sharedmutex.TryEnter Then
      Return
    End If

    replayhandle.WaitOne()

    ' UBound of an empty array is -1, so rcount is 0.
    Dim rcount As Int32 = UBound(recordings) + 1

    replayrecordings = recordings
    ReDim replaystartstamps(rcount - 1)
    For i As Int32 = 0 To rcount - 1
      replaystartstamps(i) = replayrecordings(i).starttimestamp
    Next

    ' Sorts the recordings by their start stamps so both arrays stay aligned; the binary search in
    ' LoadSample depends on this order.
    Array.Sort(Of Int64, cEdgeRecording)(replaystartstamps, replayrecordings)

    replayhandle.Set()

    sharedmutex.Leave()

  End Sub

  Private Sub startplay(ByVal recording As cEdgeRecording, ByVal startstamp As Int64, ByVal stopstamp As Int64, ByVal pull As Boolean)

    'remember what is replayed
    replayrecording = recording

    'determine rtsp-target
    Dim targetaddress As String = ""
    Dim targetport As Int32

    targetport = cCommon.GetNetworkPort(baseaddress, targetaddress)
    targetaddress = "rtsp://" & targetaddress
    Dim transport As RTPTransport = RTPTransport.ATSONRTSPTCP

    ' GetNetworkPort returns the port parsed from baseaddress; 0 falls back to 80.
    If targetport = 0 Then
      targetport = 80
    End If

    targetaddress = cURLHelper.ComposeAxis(targetaddress, recording.id, pull)

    rtspparser = New cRTSPParser(1, baseserverid, basedeviceid, targetaddress, RTSPPORT, baseusername, basepassword, transport, 0, True, _
                                 timer, True, targetport, baseusessl, "", "", False, False)

    'redirect events
    If enginecontext = 0 Then
      AddHandler rtspparser.MediaSample, AddressOf mediasamplehandler1
    Else
      AddHandler rtspparser.MediaSample, AddressOf mediasamplehandler2
    End If

    If enginecontext > 0 Then
      ' In load and backup contexts, an entry that yields no samples still advances after 15s.
      finaltimer.Change(15000, -1)
    End If

    'set range and attach
    rtspparser.SetRangeTimes(startstamp, stopstamp)
    rtspparser.Attach()

  End Sub

  Private Sub stopplay(ByVal recording As cEdgeRecording)

    If enginecontext = 0 Then
      RemoveHandler rtspparser.MediaSample, AddressOf mediasamplehandler1
    Else
      RemoveHandler rtspparser.MediaSample, AddressOf mediasamplehandler2
    End If

    rtspparser.Detach(False)

    replayrecording = Nothing

  End Sub

  Private Sub loadnextrecording()

    ' Guard against advancing past the list; loadindex itself stops at the last entry.
    If loadindex >= loadlist.Count Then
      Exit Sub
    End If

    If loadindex > -1 Then
      stopplay(loadlist(loadindex))
    End If

    ' Past the last entry, context 1 sends cSample.Zero to the sender, while backup closes the
    ' file and triggers the task callback once, guarded by atsfinalclosed.
    If (loadindex + 1 = loadlist.Count) Then

      If enginecontext = 1 Then

        'perform final samplehandling here
        samplehandle.WaitOne()

        basemediasender.SendSample(cSample.Zero)

        samplehandle.Set()

      Else
        samplehandle.WaitOne()
        If Not atsfinalclosed Then
          If (Not atswriter Is Nothing) And (atscreateresult = 0) Then
            atswriter.CloseFile()
          End If
          atsfinalclosed = True

          'finalize backup here
          basebackuptask.InvokeCallbackAsync()
        End If
        samplehandle.Set()
      End If

      Return
    End If

    loadindex += 1
    Dim recording As cEdgeRecording = loadlist.Item(loadindex)

    startplay(recording, recording.starttimestamp, recording.stoptimestamp, True)

  End Sub

  Private Sub mediasamplehandler1(ByVal deviceid As Int16, ByVal sample As cSample)

    samplehandle.WaitOne()

    ' Context 0 forwards every sample without filtering.
    basemediasender.SendSample(sample)

    samplehandle.Set()

  End Sub

  Private Sub mediasamplehandler2(ByVal deviceid As Int16, ByVal sample As cSample)

    If Not sharedmutex.TryEnter Then
      Return
    End If

    samplehandle.WaitOne()

    ' Samples past the current entry's stop stamp are discarded.
    If sample.absolutetimestamp > loadlist.Item(loadindex).stoptimestamp Then
      samplehandle.Set()
      sharedmutex.Leave()
      Return
    End If

    If (enginecontext = 2) AndAlso ((atscreateresult < 0) Or (atswriteresult < 0)) Then
      samplehandle.Set()
      sharedmutex.Leave()
      Return
    End If

    ' Every sample that gets this far pushes the advance 10s further out, including non-video
    ' samples dropped just below.
    finaltimer.Change(FINALWAITINTERVAL, -1)

    If Not loadvideo Then
      If sample.mediatype = 0 Then
        loadvideo = True
      Else
        samplehandle.Set()
        sharedmutex.Leave()
        Return
      End If
    End If

    If enginecontext = 1 Then
      basemediasender.SendSample(sample)
    Else
      atswritesample(sample)
    End If
    samplehandle.Set()
    sharedmutex.Leave()

  End Sub

  Private Sub atswritesample(ByVal sample As cSample)

    If atsfinalclosed Then
      Return
    End If

    'initialize for first sample, reinitialize for new folder.
    If atswriter Is Nothing Then
      atsmustreinitialize = True
    Else
      atsmustreinitialize = False
    End If

    Dim availablediskspace As Int64

    If atsmustreinitialize Then

      atsfolder = basebackuptask.GetFolder()
      atsfile = basebackuptask.GetFile()
      ' The empty decrypt key leaves no decryptor, so WriteSample returns 1 for encrypted samples
      ' and they are skipped without error.
      atswriter = New cGALVEFENWriter(New Byte() {}, basebackuptask.encryptkey)

      'initialize down here
      atscreateresult = atswriter.CreateFolder(atsfolder)

      If atscreateresult = 0 Then
        availablediskspace = galvefenGetFreeDiskSpace(basebackuptask.basetargetpath)
        If availablediskspace >= BACKUPDISKRESERVE Then
          atscreateresult = atswriter.CreateFile(atsfolder & atsfile)
        Else
          atscreateresult = -1
        End If
      End If

      If atscreateresult < 0 Then
        Return
      End If

    End If

    If atsframefilter.Filter(sample) Then
      atswriteresult = atswriter.WriteSample(sample.samplebuffer, sample.specialdatasize)
    Else
      atswriteresult = 0
    End If

    If atswriteresult < 0 Then
      Return
    End If

    availablediskspace = galvefenGetFreeDiskSpace(basebackuptask.basetargetpath)
    ' A low-space result sets atswriteresult negative, which blocks further writes; the file is
    ' closed only at finalization.
    If availablediskspace < (400 * 1024 * 1024) Then '400 MB
      atswriteresult = -1
      Return
    End If

  End Sub

  ''' <summary>
  ''' Runs on a timer thread; loadhandle serializes advancing to the next entry.
  ''' </summary>
  Private Sub finaltimercallback(ByVal state As Object)

    If Not sharedmutex.TryEnter Then
      Return
    End If

    loadhandle.WaitOne()

    loadnextrecording()

    loadhandle.Set()

    sharedmutex.Leave()

  End Sub

  Private Declare Function galvefenGetFreeDiskSpace Lib "atssupport.dll" (ByVal disk As String) As Int64

#Region "Interval-structure"
  Private Structure sInterval

    Dim startvalue As Int64
    Dim stopvalue As Int64

    Sub New(ByVal start As Int64, ByVal [stop] As Int64)
      startvalue = start
      stopvalue = [stop]
    End Sub

    Function Value() As Int64
      Return stopvalue - startvalue
    End Function

    ''' <summary>
    ''' Takes the later start and the earlier stop; for disjoint intervals, Value becomes negative.
    ''' </summary>
    Function Intersect(ByVal other As sInterval) As sInterval
      Dim sectionsize As sInterval

      sectionsize.startvalue = Math.Max(startvalue, other.startvalue)
      sectionsize.stopvalue = Math.Min(stopvalue, other.stopvalue)

      Return sectionsize
    End Function

  End Structure
#End Region

End Class
