Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Imports atscommon
Imports priraren
Imports drasario
Imports atsnet
Imports atscomm
Imports selrorex
Imports atsva
Imports atstiming
Imports privaza
Imports atsdecode

Public Class cMatrixChannel

  Public open As Boolean
  Public encrypt As Boolean

  Public parsertype As Integer
  ''' <summary>
  ''' 16 entries, indexes 0-15, all -1 after New.
  ''' </summary>
  Public specials(15) As Integer

  ' framerates to record each media
  Public videorecordframerates() As Double = New Double() {-1, -1, -1, -1, -1}
  Public audiorecordframerates() As Double = New Double() {-1, -1, -1, -1, -1}

  ' video properties
  Public videostreamcount As Integer
  Public videoattached As Boolean

  ' audio properties
  Public audiostreamcount As Integer
  Public audioattached As Boolean

  ' mjpeg stream processing
  Public mjpegparser As cMJPEGParser

  ' mpeg4 stream processing
  Public rtspparser As cRTSPParser
  Public onvifrtspparser As cONVIFRTSPParser

  ' audio stream processing
  Public audioparser As cAudioParser

  ' parser persistence
  Public parserpersistence As Integer

  ' XML video stream array
  Public streams() As cMatrixStream = New cMatrixStream(-1) {}
  Public streamindex As Integer = -1

  ' storage variables
  Public redistributionenabled As Boolean = True
  Public encryptor As cCrypt

  ' lock handle
  Private lockhandle As New AutoResetEvent(True)

  Public Sub New()

    ' clear specials
    For index As Integer = 0 To UBound(specials)
      specials(index) = -1
    Next

  End Sub

  ''' <summary>
  ''' Clears counts and record rates only; specials, streams and parsers keep their values.
  ''' </summary>
  Public Sub Reset()

    videostreamcount = 0
    audiostreamcount = 0
    For index As Integer = 0 To 4
      videorecordframerates(index) = -1
      audiorecordframerates(index) = -1
    Next

  End Sub


  ''' <summary>
  ''' Not reentrant: a second Lock on the same thread blocks. An Unlock without a matching Lock lets
  ''' the next Lock through without waiting.
  ''' </summary>
  Public Sub Lock()
    lockhandle.WaitOne()
  End Sub

  Public Sub Unlock()
    lockhandle.Set()
  End Sub

  ''' <summary>
  ''' A rate of 0 counts as recorded; only negative entries mean off.
  ''' </summary>
  Public Function IsVideoRecorded() As Boolean
    For index As Integer = 0 To 4
      If videorecordframerates(index) >= 0 Then IsVideoRecorded = True : Exit For
    Next
  End Function

  Public Function IsAudioRecorded() As Boolean
    For index As Integer = 0 To 4
      If audiorecordframerates(index) >= 0 Then IsAudioRecorded = True : Exit For
    Next
  End Function

End Class
Public MustInherit Class cMatrixStream

  Public type As Integer
  Public context As Integer
  Public connectionid As Long
  Public framerate As Double
  Public connected As Boolean
  Public deviceid As Short
  Public mediatype As Integer

  Public matrixchannel As cMatrixChannel

  ''' <summary>
  ''' Must be assigned before Update sets a positive rate, since the schedule is read from it.
  ''' </summary>
  Public timer As cTimer

  Public netmanager As cNetManager

  Protected mediasender As cMediaSender

  Protected streamhandle As New AutoResetEvent(True)

  Protected sampledifference As Long
  Protected sampletimestamp As Long
  Protected mpegisamplesubtype As Short
  Protected mpegstatus As Integer
  Protected resyncflag As Boolean

  ''' <summary>
  ''' mediatype and framerate start at -1, so PassSample drops every sample until Update sets both.
  ''' </summary>
  Public Sub New(ByVal context As Integer)
    Me.context = context
    mediatype = -1
    framerate = -1
  End Sub

  Public Sub Update(ByVal channel As cMatrixChannel, ByVal deviceid As Short, ByVal mediatype As Integer, ByVal framerate As Double)

    streamhandle.WaitOne()

    ' update properties
    matrixchannel = channel
    Me.deviceid = deviceid
    Me.mediatype = mediatype

    ' check for framerate change
    If Me.framerate <> framerate Then

      ' update framerate
      Me.framerate = framerate

      ' check framerate
      If framerate > 0 Then

        ' calculate difference and timestamp
        sampledifference = 10000000 / framerate
        ' Example: framerate 4 gives sampledifference 2,500,000 timestamp units. The schedule
        ' restarts at the current time, so the next keyframe at or after now is passed.
        sampletimestamp = timer.GetRelativeTimeStamp()

      End If

      ' check framerate
      If framerate = 0 Then
        resyncflag = False
      End If
    End If

    ' check media sender
    If Not mediasender Is Nothing Then
      mediasender.SetBufferLevel(8, 0)
    End If

    streamhandle.Set()

  End Sub

  ''' <summary>
  ''' Thinning rules, by stream framerate: -1 (or mediatype -1) drops everything. Sample mediatype 1
  ''' and samples flagged specialignoreframerate skip the rate. 0 passes every sample once a
  ''' keyframe has been seen. A positive rate passes only keyframes, at most one per
  ''' sampledifference. When the schedule falls behind the samples it jumps to the sample time, so
  ''' no burst follows. When a sample is more than one interval before the schedule, the schedule
  ''' moves back to it. Nothing is handled unless connected. The whole decision runs under
  ''' streamhandle, so HandleSample never overlaps Update on the same stream.
  ''' </summary>
  Public Overridable Sub PassSample(ByVal sample As cSample)

    ' lock stream
    streamhandle.WaitOne()

    ' check media type
    If mediatype = -1 OrElse framerate = -1 Then streamhandle.Set() : Return

    ' check sample type
    If sample.mediatype = 1 Then

      ' check connected status
      If connected = True Then HandleSample(sample)


    ElseIf sample.specialignoreframerate = True AndAlso connected = True Then

      HandleSample(sample)


    ElseIf framerate = 0 Then

      ' check connected status
      If connected = True Then

        ' check resync flag
        If sample.specialvideokeyframe = True Then
          ' At framerate 0 nothing passes until a keyframe arrives, so a consumer never starts on
          ' a dependent frame. The flag is cleared only when the framerate changes to 0.
          resyncflag = True
        End If

        ' check resync flag
        If resyncflag = True Then HandleSample(sample)

      End If


    Else

      ' check special flag
      If sample.specialvideokeyframe = False Then streamhandle.Set() : Return

      ' check sample is still in range
      If sample.relativetimestamp >= sampletimestamp Then

        ' update timestamp
        sampletimestamp += sampledifference

        ' check for sample losing control of timestamp
        If sampletimestamp < sample.relativetimestamp Then sampletimestamp = sample.relativetimestamp

        ' check connected status
        If connected = True Then HandleSample(sample)

        ' check if the recorder is too far behind
      ElseIf (sampletimestamp - sample.relativetimestamp) > sampledifference Then

        ' update timestamp
        sampletimestamp = sample.relativetimestamp

      End If

    End If

    ' unlock stream
    streamhandle.Set()

  End Sub

  Public MustOverride Sub HandleSample(ByVal sample As cSample)
  Public MustOverride Sub Close()


  ''' <exclude/>
  Protected Function auditvideosample(ByVal videosubtype As Short) As Boolean

    ' assume success
    auditvideosample = True

    ' check for i frame
    If videosubtype = 1 Then

      ' set subtype and status
      mpegisamplesubtype = 1
      ' Subtype 1 always passes and ends any open sequence, so later subtypes other than 1, 11 and
      ' 21 fail until an 11 or 21 arrives.
      mpegstatus = 0

      Exit Function

    End If

    ' check for p frame
    If videosubtype = 11 Or videosubtype = 21 Then

      ' set subtype and status
      mpegisamplesubtype = videosubtype
      ' Subtypes 11 and 21 open a sequence. After that, 12-13 pass only after 11 and 23-25 only
      ' after 21, and a mismatch closes the sequence and fails. Setting mpegstatus to 0 anywhere
      ' else makes the rest of the sequence fail the same way.
      mpegstatus = 1

      Exit Function

    End If

    ' validate status
    If mpegstatus = 0 Then Return False

    ' validate p frames
    If videosubtype > 11 And videosubtype <= 13 AndAlso Not mpegisamplesubtype = 11 Then

      ' set status
      mpegstatus = 0

      ' set failure
      Return False

    End If

    ' validate b frames
    If videosubtype > 22 And videosubtype <= 25 AndAlso Not mpegisamplesubtype = 21 Then

      ' set status
      mpegstatus = 0

      ' set failure
      Return False

    End If

  End Function

End Class
Public Class cUnicastStream
  Inherits cMatrixStream

  Sub New(ByVal context As Integer)
    MyBase.New(context)
    type = 1
  End Sub

  ''' <summary>
  ''' netmanager must be assigned before Open is called.
  ''' </summary>
  Public Sub Open(ByVal socket As Socket, ByVal id As Long)

    ' set properties
    Me.connectionid = id
    Me.connected = True

    ' create media sender
    mediasender = netmanager.CreateTCPSender(socket, False, connectionid, New cMediaSender.DisconnectedMethodInvoker(AddressOf disconnectedinvoker))

  End Sub

  Public Overrides Sub HandleSample(ByVal sample As cSample)

    ' check media type
    If mediatype = 0 AndAlso sample.mediatype = 0 Then

      ' audit video sample and fail on undecodable
      If auditvideosample(sample.mediasubtype) = False Then Return

    End If

    ' send sample
    Dim result As Integer = mediasender.SendSample(sample)

    ' check result
    If result Then

      ' check media type
      If mediatype = 0 AndAlso sample.mediatype = 0 Then
        ' A nonzero send result clears mpegstatus, so the dependent frames that follow are refused
        ' until the next 11 or 21 subtype.
        mpegstatus = 0
      End If

    End If

  End Sub


  Public Overrides Sub Close()
    mediasender.Close()
    connected = False
  End Sub

  Private Sub disconnectedinvoker(ByVal sender As cMediaSender, ByVal connectionid As Long)
    ' Queued to the thread pool so Disconnected handlers run outside the media sender's disconnect
    ' callback.
    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf firedisconnected), connectionid)
  End Sub

  Private Sub firedisconnected(ByVal state As Object)
    RaiseEvent Disconnected(Me, CLng(state))
  End Sub

  Public Event Disconnected(ByVal sender As cUnicastStream, ByVal connectionid As Long)

End Class
Public Class cMulticastStream
  Inherits cMatrixStream

  Sub New(ByVal context As Integer)
    MyBase.New(context)
    type = 1
  End Sub

  Public Sub Open(ByVal socket As Socket)

    ' set properties
    connectionid = 0
    connected = True

    ' create media sender
    mediasender = netmanager.CreateUDPSender(socket)

  End Sub

  Public Overrides Sub Close()
    mediasender.Close()
    connected = False
  End Sub

  Public Overrides Sub HandleSample(ByVal sample As cSample)

    ' check media type
    If mediatype = 0 AndAlso sample.mediatype = 0 Then

      ' audit video sample and fail on undecodable
      If auditvideosample(sample.mediasubtype) = False Then Return

    End If

    ' send sample
    Dim result As Integer = mediasender.SendSample(sample)

    ' check result
    If result Then

      ' check media type
      If mediatype = 0 AndAlso sample.mediatype = 0 Then
        ' Same rule as the unicast stream: a nonzero result drops the rest of the sequence.
        mpegstatus = 0
      End If

    End If

  End Sub

End Class
Public Class cRecordStream
  Inherits cMatrixStream

  Public recorder As cMediaRecorder

  ' prealarm downloading constants and properties
  Private Const PREALARMSIZELIMIT As Integer = 6291456 '6mb
  Private Const MAXEVENTSINLIST As Integer = 100

  Private prealarm As Boolean
  Private prealarmduration As Integer

  Private eventsourceidlist As New List(Of Integer)
  Private eventrecorderidlist As New List(Of Long)
  Private eventdatalist As New List(Of String)
  Private eventrunning As Boolean

  Private prealarmbuffer As cSampleBuffer
  Private recordaudio As Boolean

  ''' <summary>
  ''' connected is true from construction, so samples are handled once Update has set a media type
  ''' and framerate.
  ''' </summary>
  Sub New(ByVal context As Integer)
    MyBase.New(context)
    prealarmbuffer = New cSampleBuffer
    AddHandler prealarmbuffer.FlushSample, New cSampleBuffer.FlushSampleEventHandler(AddressOf flushsamplehandler)
    type = 2
    connected = True
  End Sub

  ''' <summary>
  ''' A Nothing sample is a flush request: buffered samples are written out once prealarm is off.
  ''' deviceid 0 records nothing. Video is audited first, so the buffer and the recorder only
  ''' receive runs that pass the audit.
  ''' </summary>
  Public Overrides Sub HandleSample(ByVal sample As cSample)

    ' check deviceid
    If deviceid = 0 Then Return

    ' check sample
    If sample Is Nothing Then

      ' check whether we are holding a prealarm buffer
      If prealarm = False AndAlso prealarmbuffer.samplecount > 0 Then

        ' flush sample samples
        If prealarmbuffer.Flush2(eventrecorderidlist.Count > 0) = False Then

          ' set sequence status
          mpegstatus = 0

        End If

      End If

      ' exit sub
      Exit Sub

    ElseIf mediatype = 0 And sample.mediatype = 0 AndAlso auditvideosample(sample.mediasubtype) = False Then

      Exit Sub

    End If


    ' Only a video stream (mediatype 0) uses the prealarm buffer; any other stream queues every
    ' sample directly.
    If mediatype = 0 Then

      ' While prealarm is on, video is held in the buffer. Once it is off, the buffer is emptied
      ' ahead of the current sample so order is kept. A failed flush resets the sequence and drops
      ' the current sample.
      If sample.mediatype = 0 Then


        ' check prealarm
        If prealarm = True Then


          ' add sample to the prealarm buffer
          prealarmbuffer.PassSample(sample)

        Else

          ' check for prealarm data
          If prealarmbuffer.samplecount > 0 Then

            ' flush sample samples
            If prealarmbuffer.Flush2(eventrecorderidlist.Count > 0) = False Then

              ' set sequence status
              mpegstatus = 0

              ' error
              Exit Sub

            End If

          End If

          ' check for event metadata
          If eventrecorderidlist.Count > 0 Then
            ' create event lists and clear local event index values
            createeventlists(sample)
          End If

          ' add current sample to the recorder
          sample.eventrunning = eventrunning

          ' check result
          Dim result As Integer = recorder.QueueSample(sample)
          ' Event lists are cleared only after the recorder accepts the sample, so a rejected
          ' sample leaves them for the next one.
          If result = 0 Then

            ' clear lists
            cleareventlists()

          Else

            ' set sequence status
            mpegstatus = 0

          End If

        End If

      Else

        ' Samples that are not video are queued on a video stream only when recordaudio is set.
        If recordaudio = False Then Exit Sub

        ' check for event metadata
        If eventrecorderidlist.Count > 0 Then
          ' create event lists and clear local event index values
          createeventlists(sample)
        End If

        ' add current sample to the recorder
        sample.eventrunning = eventrunning

        ' check result
        Dim result As Integer = recorder.QueueSample(sample)
        If result = 0 Then

          ' clear lists
          cleareventlists()

        End If

      End If

    Else

      ' check for event metadata
      If eventrecorderidlist.Count > 0 Then
        ' create event lists and clear local event index values
        createeventlists(sample)
      End If

      ' add current sample to the recorder
      sample.eventrunning = eventrunning
      Dim result As Integer = recorder.QueueSample(sample)

      If result = 0 Then

        ' clear lists
        cleareventlists()

      End If

    End If

  End Sub

  ''' <summary>
  ''' Runs under streamhandle, so the flush made through HandleSample(Nothing) cannot interleave
  ''' with PassSample. The flush runs before the buffer is set up with the new duration.
  ''' </summary>
  Public Overloads Sub Update(ByVal channel As cMatrixChannel, ByVal deviceid As Short, ByVal mediatype As Integer, _
                    ByVal framerate As Double, ByVal prealarm As Boolean, ByVal prealarmduration As Integer, _
                    ByVal eventsourceid As Integer, ByVal eventrecorderid As Long, ByVal eventdata As String, _
                    ByVal eventrunning As Boolean, ByVal recordaudio As Boolean)

    ' lock stream
    streamhandle.WaitOne()

    ' update properties
    matrixchannel = channel
    Me.deviceid = deviceid
    Me.mediatype = mediatype
    Me.prealarm = prealarm
    Me.prealarmduration = prealarmduration
    Me.recordaudio = recordaudio
    Me.eventrunning = eventrunning

    ' Only positive recorder ids are kept. The lists hold at most 100 events; the 101st drops the
    ' oldest from all three lists, so their indexes stay aligned.
    If eventrecorderid > 0 Then

      ' check for maxeventsinlist
      If eventsourceidlist.Count >= MAXEVENTSINLIST Then

        ' remove oldest single
        eventsourceidlist.RemoveAt(0)
        eventrecorderidlist.RemoveAt(0)
        eventdatalist.RemoveAt(0)

      End If

      ' set lists
      eventsourceidlist.Add(eventsourceid)
      eventrecorderidlist.Add(eventrecorderid)
      eventdatalist.Add(eventdata)
    End If

    ' check framerate
    If Me.framerate <> framerate Then

      ' update framerate
      Me.framerate = framerate

      ' check framerate
      If framerate > 0 Then

        ' calculate difference and timestamp
        sampledifference = 10000000 / framerate
        sampletimestamp = timer.GetRelativeTimeStamp()

      End If

      ' check framerate
      If framerate = 0 Then
        resyncflag = False
      End If
    End If

    ' flag connected
    HandleSample(Nothing)

    ' set prealarm duration
    prealarmbuffer.Setup(prealarmduration, PREALARMSIZELIMIT)

    ' unlock stream
    streamhandle.Set()

  End Sub

  ''' <summary>
  ''' RemoveHandler with a new delegate still detaches, because delegates to the same method on the
  ''' same instance compare equal.
  ''' </summary>
  Public Overrides Sub Close()
    ' remove samplebuffer handler
    RemoveHandler prealarmbuffer.FlushSample, New cSampleBuffer.FlushSampleEventHandler(AddressOf flushsamplehandler)
    connected = False
  End Sub


  ''' <summary>
  ''' Called for each buffered sample during a flush. Event lists go only on the last one (remaining
  ''' 0) and are cleared only if it is accepted. accepted reports to the buffer whether the recorder
  ''' took the sample.
  ''' </summary>
  Private Sub flushsamplehandler(ByVal sample As cSample, ByVal remaining As Integer, ByRef accepted As Boolean)

    ' check if we need to read event information
    If remaining = 0 AndAlso eventrecorderidlist.Count > 0 Then

      ' create event lists and clear local event index values
      createeventlists(sample)

    End If

    ' add sample
    sample.eventrunning = eventrunning
    Dim result As Integer = recorder.QueueSample(sample)
    accepted = (result = 0)


    If result = 0 And remaining = 0 Then

      ' clear lists
      cleareventlists()

    End If

  End Sub

  ''' <summary>
  ''' The sample gets its own copies, so clearing the stream's lists afterwards leaves the sample's
  ''' lists intact.
  ''' </summary>
  Private Sub createeventlists(ByVal sample As cSample)

    ' create event lists
    sample.eventsourceidlist = New List(Of Integer)
    sample.eventrecorderidlist = New List(Of Long)
    sample.eventdatalist = New List(Of String)

    ' copy lists
    Call copylistmembers(Of Integer)(eventsourceidlist, sample.eventsourceidlist)
    Call copylistmembers(Of Long)(eventrecorderidlist, sample.eventrecorderidlist)
    Call copylistmembers(Of String)(eventdatalist, sample.eventdatalist)

  End Sub

  Private Sub cleareventlists()

    ' clear lists
    If eventrecorderidlist.Count > 0 Then
      eventsourceidlist.Clear()
      eventrecorderidlist.Clear()
      eventdatalist.Clear()
    End If

  End Sub

  Private Sub copylistmembers(Of mytype)(ByVal source As List(Of mytype), ByVal destination As List(Of mytype))

    For index As Integer = 0 To source.Count - 1
      destination.Add(source.Item(index))
    Next

  End Sub

End Class
Public Class cFileStream
  Inherits cMatrixStream

  Public Event Exported(ByVal sender As cFileStream, ByVal path As String, ByVal userdata As Object)

  Private shotnumber As Integer
  Private shotdelay As Integer
  Private rootpath As String
  Private userdata As Object

  Private savepath As String
  Private samplecount As Integer

  Private forcetimer As New Threading.Timer(AddressOf forcetimercallback, Nothing, -1, -1)

  Sub New(ByVal context As Integer, ByVal number As Integer, ByVal delay As Integer, ByVal path As String, ByVal data As Object)
    MyBase.New(context)
    type = 3
    shotnumber = number
    shotdelay = delay
    rootpath = path
    userdata = data
    savepath = ""
    connected = True
  End Sub

  ''' <summary>
  ''' Video samples whose subtype is not 1 skip the framerate and reach HandleSample whenever
  ''' connected. The flag goes on a copy, as the other streams of the channel get the same sample.
  ''' </summary>
  Public Overrides Sub PassSample(ByVal sample As cSample)

    ' check sample type
    If sample.mediatype = 0 And sample.mediasubtype <> 1 Then
      sample = cSample.FromSample(sample)
      sample.specialignoreframerate = True
    End If

    ' pass rest of sample to base
    Call MyBase.PassSample(sample)

  End Sub

  ''' <summary>
  ''' Runs under streamhandle from PassSample. Reaching shotnumber disposes the timer, clears
  ''' connected and raises Exported on the thread pool. Close and the timer check connected under
  ''' the same lock, so Exported is raised once.
  ''' </summary>
  Public Overrides Sub HandleSample(ByVal sample As cSample)

    ' check sample
    If sample.mediatype = 1 Then Return
    ' Every handled video sample counts toward shotnumber, but only subtype 1 is written, so file
    ' numbers can skip.
    If samplecount >= shotnumber Then Return

    ' check sample count
    If samplecount = 0 Then

      ' create folder
      savepath = rootpath & "TEMP_" & cConvert.ToString(deviceid) & "_" & cConvert.ToString(context) & "_" & cConvert.ToString(timer.GetRelativeTimeStamp()) & IO.Path.DirectorySeparatorChar
      ' rootpath must end with a path separator. An existing folder of that name is removed.
      ' Folder errors are ignored, and the file writes that follow then fail without notice.
      If Directory.Exists(savepath) Then
        Try
          Directory.Delete(savepath, True)
        Catch ex As Exception
        End Try
      End If
      Try
        Directory.CreateDirectory(savepath)
      Catch ex As Exception
      End Try

    End If

    ' increment samplecount
    samplecount += 1

    ' save sample
    If sample.mediasubtype = 1 Then

      ' sanitize path
      Dim filename As String = savepath & cConvert.ToString(samplecount).PadLeft(3, "0"c) & ".jpg"

      ' create file confirm success
      Dim extractstream As FileStream = Nothing
      Try
        extractstream = New FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
        ' Bytes before offset 28 are not written. Files are named 001.jpg onward; past 999 the
        ' name grows to four digits.
        extractstream.Write(sample.samplebuffer, 28, (sample.size - 28))
      Catch ex As Exception

      End Try
      If Not extractstream Is Nothing Then
        Try
          extractstream.Close()
        Catch ex As Exception
        End Try
      End If

    End If

    ' check sample count
    If samplecount = shotnumber Then

      ' stop timer
      forcetimer.Dispose()

      ' exported
      connected = False

      ' fire event
      ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf fireexportedevent), Nothing)

    End If

  End Sub

  ''' <summary>
  ''' Each call rearms the one-shot timer for twice shotnumber times shotdelay milliseconds; 5 shots
  ''' at 200 ms give 2000 ms. After the export ends the timer is disposed, and Change on a disposed
  ''' Timer throws.
  ''' </summary>
  Public Overloads Sub Update(ByVal channel As cMatrixChannel, ByVal deviceid As Short, ByVal mediatype As Integer, ByVal framerate As Double)

    streamhandle.WaitOne()

    ' update properties
    matrixchannel = channel
    Me.deviceid = deviceid
    Me.mediatype = mediatype

    ' check framerate change
    If Me.framerate <> framerate Then

      ' update framerate
      Me.framerate = framerate

      ' check framerate
      If framerate > 0 Then

        ' calculate difference and timestamp
        sampledifference = 10000000 / framerate
        sampletimestamp = timer.GetRelativeTimeStamp()

      End If

      ' check framerate
      If framerate = 0 Then
        resyncflag = False
      End If
    End If

    ' modify timer
    forcetimer.Change((shotnumber * shotdelay) * 2, -1)

    streamhandle.Set()

  End Sub

  Public Overrides Sub Close()

    streamhandle.WaitOne()

    ' check connected status
    If Not connected Then streamhandle.Set() : Exit Sub

    ' stop timer
    forcetimer.Dispose()

    ' exported
    connected = False

    ' fire event
    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf fireexportedevent), Nothing)

    ' unlock
    streamhandle.Set()

  End Sub

  Private Sub fireexportedevent(ByVal state As Object)

    RaiseEvent Exported(Me, savepath, userdata)

  End Sub

  ''' <summary>
  ''' Raises Exported directly while holding streamhandle. Handlers must not call Close or Update on
  ''' this stream, since the lock is not reentrant. If no sample arrived, savepath is still empty.
  ''' </summary>
  Private Sub forcetimercallback(ByVal state As Object)

    streamhandle.WaitOne()

    ' check connected status
    If Not connected Then streamhandle.Set() : Exit Sub

    ' check for sufficient frames
    If samplecount < shotnumber Then

      ' fire event
      RaiseEvent Exported(Me, savepath, userdata)

      ' stop timer
      forcetimer.Dispose()

      ' exported
      connected = False

    End If

    ' unlock
    streamhandle.Set()

  End Sub

End Class
Public MustInherit Class cAsyncStream
  Inherits cMatrixStream


  Private Const SAMPLELIMIT As Integer = 2

  ' worker thread variables
  Private samplethread As Thread
  Private samplehandle As New ManualResetEvent(False)
  Private closehandle As New ManualResetEvent(False)

  Private queuehandle As New AutoResetEvent(True)
  Private samplequeue As New Queue(Of cSample)

  ''' <summary>
  ''' The worker starts before derived constructors finish, so AsyncInit must not rely on state they
  ''' set.
  ''' </summary>
  Sub New(ByVal context As Integer)

    MyBase.New(context)

    ' start thread
    samplethread = New Thread(AddressOf samplethreadwork)
    samplethread.Start()

    connected = True

  End Sub

  Public MustOverride Sub AsyncHandleSample(ByVal sample As cSample)
  Public MustOverride Sub AsyncInit()
  Public MustOverride Sub AsyncClose()

  ''' <exclude/>
  Public NotOverridable Overrides Sub HandleSample(ByVal sample As cSample)

    ' check sample type
    If sample.mediatype = 1 Then Return

    ' check media type
    If mediatype = 0 AndAlso sample.mediatype = 0 Then

      ' audit video sample
      If auditvideosample(sample.mediasubtype) = False Then Return

    End If

    ' With SAMPLELIMIT (2) samples queued, the new one is dropped and mpegstatus cleared.
    ' Dependent frames are then refused until a sequence restarts, so the decoder never receives a
    ' sequence with a hole.
    queuehandle.WaitOne()

    ' check queue count
    If samplequeue.Count = SAMPLELIMIT Then

      ' decoding is not keeping up so we
      ' have to drop the entire sequence
      mpegstatus = 0

      ' unlock
      queuehandle.Set()

      ' fail
      Exit Sub

    End If

    ' add sample to queue
    samplequeue.Enqueue(sample)

    ' set handle
    samplehandle.Set()

    queuehandle.Set()

  End Sub

  ''' <exclude/>
  Public NotOverridable Overrides Sub Close()

    connected = False

    ' set handle
    closehandle.Set()
    ' Join waits for the worker, so Close must not be called from AsyncHandleSample or anything it
    ' calls.
    samplethread.Join()

  End Sub

  Private Sub samplethreadwork()

    Dim [handles](1) As ManualResetEvent
    Dim sample As cSample

    ' initialize
    AsyncInit()

    ' setup dual-handle
    [handles](0) = closehandle
    [handles](1) = samplehandle

    ' begin work loop
    While True

      ' wait on multiple handles and break on close handle
      Select Case WaitHandle.WaitAny([handles])
        ' WaitAny returns the lowest signalled index, so a close wins over pending samples, which
        ' are never handled.
        Case 0 : Exit While
        Case 1 ' carry on 
      End Select

      queuehandle.WaitOne()

      ' dequeue sample
      sample = samplequeue.Dequeue
      ' samplehandle stays signalled exactly while the queue is non-empty; both change only under
      ' queuehandle.
      If samplequeue.Count = 0 Then samplehandle.Reset()

      queuehandle.Set()

      ' handle sample
      AsyncHandleSample(sample)

    End While

    ' close
    AsyncClose()

  End Sub

End Class
Public Class cDecodeStream
  Inherits cAsyncStream

  Private Class cCallbackState
    Public id As Integer
    Public framerate As Double
    Public callback As cMatrix.BitmapMethodInvoker
    Public sampledifference As Long
    Public sampletimestamp As Long
  End Class

  Private bitmapinvoker As cMatrix.BitmapMethodInvoker

  ' decoder variables
  Private mjpegdecoder As cMJPEGDecoder
  Private mpeg4decoder, h264decoder As cMPEGDecoder

  ' delegate, framerate and timer storage
  Private bitmapcallbacks As New Dictionary(Of Integer, cCallbackState)

  ' lock handle
  Private registerhandle As New AutoResetEvent(True)

  Public Sub New(ByVal context As Integer)
    MyBase.New(context)
    type = 3
  End Sub

  ''' <summary>
  ''' An existing reason keeps its original callback; only its rate and schedule change. The stream
  ''' rate becomes the highest callback rate, e.g. callbacks at 2 and 5 run the stream at 5. A
  ''' positive stream rate passes only samples flagged as keyframes, so callbacks then see keyframe
  ''' images only. Update runs after registerhandle is released, so both locks are never held
  ''' together here.
  ''' </summary>
  Public Sub RegisterBitmapCallback(ByVal reason As Integer, ByVal framerate As Double, ByVal callback As cMatrix.BitmapMethodInvoker)

    ' lock 
    registerhandle.WaitOne()

    ' check if callback exists
    Dim derivedframerate As Double
    Dim handlerstate As cCallbackState
    If bitmapcallbacks.ContainsKey(reason) Then

      ' get reference to existing state
      handlerstate = bitmapcallbacks.Item(reason)

      ' update properties
      handlerstate.framerate = framerate
      If framerate = 0 Then
        handlerstate.sampledifference = 0
      Else
        handlerstate.sampledifference = 10000000 / framerate
      End If
      handlerstate.sampletimestamp = timer.GetRelativeTimeStamp()

    Else

      ' create state
      handlerstate = New cCallbackState
      handlerstate.id = reason
      handlerstate.framerate = framerate
      handlerstate.callback = callback
      If framerate = 0 Then
        handlerstate.sampledifference = 0
      Else
        handlerstate.sampledifference = 10000000 / framerate
      End If
      handlerstate.sampletimestamp = timer.GetRelativeTimeStamp()

      ' add to collection
      bitmapcallbacks.Add(reason, handlerstate)

    End If

    ' check for maximum framerate
    derivedframerate = getmaxframerate()

    ' unlock 
    registerhandle.Set()

    ' update stream
    Update(matrixchannel, deviceid, mediatype, derivedframerate)

  End Sub

  ''' <summary>
  ''' Returns True when no callbacks remain. An unknown reason is ignored. With none left the stream
  ''' rate becomes -1 and PassSample drops everything.
  ''' </summary>
  Public Function UnregisterBitmapCallback(ByVal reason As Integer) As Boolean

    ' lock 
    registerhandle.WaitOne()

    ' remove from collection
    If bitmapcallbacks.ContainsKey(reason) Then bitmapcallbacks.Remove(reason)

    ' check for maximum framerate
    Dim derivedframerate As Double = getmaxframerate()

    ' check remaining callback count
    Dim callbackcheck As Boolean = (bitmapcallbacks.Count = 0)

    ' unlock 
    registerhandle.Set()

    ' update stream
    Update(matrixchannel, deviceid, mediatype, derivedframerate)

    ' return result
    Return callbackcheck

  End Function

  Public Overrides Sub AsyncInit()

    ' create decoders
    mjpegdecoder = New cMJPEGDecoder
    mpeg4decoder = New cMPEGDecoder(2)
    h264decoder = New cMPEGDecoder(3)

  End Sub

  Public Overrides Sub AsyncClose()

    ' close decoders
    mjpegdecoder.Close()
    mpeg4decoder.Close()
    h264decoder.Close()

  End Sub

  Public Overrides Sub AsyncHandleSample(ByVal sample As cSample)

    Dim bitmapbuffer As Byte()
    Dim bitmapwidth, bitmapheight As Integer
    ' The source id is read from bytes 26-27, and every decoder reads the payload from offset 28.
    Dim sourceid As Short = BitConverter.ToInt16(sample.samplebuffer, 26)

    ' check mediatype
    If sample.mediasubtype = 1 Then

      bitmapbuffer = mjpegdecoder.DecodeMJPEGSample(28, sample.samplebuffer, sample.size, bitmapwidth, bitmapheight)

    ElseIf sample.mediasubtype >= 11 And sample.mediasubtype <= 13 Then

      bitmapbuffer = mpeg4decoder.DecodeMPEGSample(28, sample.mediasubtype, sourceid, sample.samplebuffer, sample.size, 0, bitmapwidth, bitmapheight)

    ElseIf sample.mediasubtype >= 21 And sample.mediasubtype <= 25 Then

      bitmapbuffer = h264decoder.DecodeMPEGSample(28, sample.mediasubtype, sourceid, sample.samplebuffer, sample.size, 0, bitmapwidth, bitmapheight)

    Else

      bitmapbuffer = Nothing

    End If

    ' check bitmap
    If bitmapbuffer Is Nothing Then Exit Sub

    ' create message buffer for callbacks
    registerhandle.WaitOne()
    ' Callbacks run on the worker thread with registerhandle held, so a callback that registers or
    ' unregisters blocks forever. All callbacks receive the same bitmapbuffer.
    For Each callback As KeyValuePair(Of Integer, cCallbackState) In bitmapcallbacks

      ' check for disabled publish
      If callback.Value.framerate = -1 Then Continue For

      ' cache invoker
      With callback.Value

        ' check for unrestricted publish
        If .framerate = 0 Then
          ' Per-callback rates: -1 is skipped, 0 gets every decoded image, and a positive rate is
          ' thinned again with the same schedule rules as PassSample.
          .callback(deviceid, bitmapbuffer)
          Continue For
        End If

        ' check sample is still in range
        If sample.relativetimestamp >= .sampletimestamp Then

          ' update timestamp
          .sampletimestamp += .sampledifference

          ' check for sample losing control of timestamp
          If .sampletimestamp < sample.relativetimestamp Then
            ' Pulls a lagging schedule up to the sample, so after a stall the callback is not
            ' fired once per missed interval.
            .sampletimestamp = sample.relativetimestamp
          End If

          ' invoke callback
          .callback(deviceid, bitmapbuffer)

          ' check if the recorder is too far behind
        ElseIf (.sampletimestamp - sample.relativetimestamp) > .sampledifference Then

          ' update timestamp
          .sampletimestamp = sample.relativetimestamp

        End If

      End With

    Next
    registerhandle.Set()

  End Sub

  ''' <summary>
  ''' Returns -1 when there are no callbacks or all are disabled. Any 0 returns 0 at once, since
  ''' unthinned outranks every rate.
  ''' </summary>
  Private Function getmaxframerate() As Double

    getmaxframerate = -1

    For Each filenameitem As KeyValuePair(Of Integer, cCallbackState) In bitmapcallbacks

      If filenameitem.Value.framerate = 0 Then Return 0

      If filenameitem.Value.framerate > getmaxframerate Then
        getmaxframerate = filenameitem.Value.framerate
      End If

    Next

  End Function

End Class
