Imports System.IO
Imports System.Threading
Imports atscommon
Imports atscomm
Imports atsasqlnet
Imports atsnet

''' <summary>
''' One instance serves one store id, held in globalid. The map engine always receives globalid - 1
''' as this store's slot, the stat and statex rows are filtered by storeid = globalid, and globalid
''' also offsets the first run of the cleaner timer so that several recorders do not clean at the
''' same moment.
''' </summary>
Public Class cMediaRecorder

    ''' <summary>
    ''' A position in the circular store. mediacycle counts how many times the write cursor has
    ''' wrapped and starts at 1, so a cycle of 0 means "no position" throughout the class.
    ''' mediapointer is the byte offset inside the store for that cycle.
    ''' </summary>
    Private Structure sMediaPosition
        Implements IComparable(Of sMediaPosition)
        Public mediacycle As Long
        Public mediapointer As Long

        ''' <summary>
        ''' Orders positions by cycle first and by pointer second, so (3, 100) is later than (2,
        ''' 900000000) even though its pointer is smaller. The loaders also use a result of 0
        ''' against the key-frame position to detect that a target is itself a key frame.
        ''' </summary>
        Public Function CompareTo(ByVal other As sMediaPosition) As Integer Implements System.IComparable(Of sMediaPosition).CompareTo
            'Work on mediacycles.
            If Me.mediacycle > other.mediacycle Then
                Return 1
            End If
            If Me.mediacycle < other.mediacycle Then
                Return -1
            End If

            'Work on mediapointers.
            If Me.mediapointer > other.mediapointer Then
                Return 1
            End If
            If Me.mediapointer < other.mediapointer Then
                Return -1
            End If

            'Equal.
            Return 0
        End Function

    End Structure

    ''' <summary>
    ''' Per-device recorder state, created lazily by getdevicecontext. The recorder thread changes
    ''' it while holding mediahandle. Readers only look at atomid and atomstream, to decide whether
    ''' to read through the recorder's live index stream instead of opening the file.
    ''' </summary>
    Private Class cDevice

        ''' <summary>
        ''' Id of the atom whose index file atomstream has open. A sample with a greater atom id
        ''' starts a new atom.
        ''' </summary>
        Public atomid As Integer
        ''' <summary>
        ''' Last 30-second block reported to writesubatom. Together with subatomevent it decides
        ''' when a new block entry must be written.
        ''' </summary>
        Public subatomid As Long
        Public subatomevent As Boolean
        ''' <summary>
        ''' Index file of the current atom, opened with FileShare.None and kept open across samples.
        ''' Readers reuse this same object instead of reopening the file, so its file position can
        ''' change between two recorder writes.
        ''' </summary>
        Public atomstream As FileStream
        ''' <summary>
        ''' Byte offset where the next 42-byte index entry goes. safewrite seeks back to this offset
        ''' whenever a reader has moved the shared stream's position.
        ''' </summary>
        Public atomstreamposition As Long
        ''' <summary>
        ''' Position of the 24-byte suffix slot at the end of this device's last written sample. A
        ''' cycle of 0 means nothing has been written since the context was created, and that case
        ''' triggers connectdevicesessions.
        ''' </summary>
        Public lastmediaposition As sMediaPosition
        ''' <summary>
        ''' Position and timestamp of the device's most recent key frame. They are copied into every
        ''' index entry so that a reader can back up to a point where decoding can start.
        ''' </summary>
        Public keymediaposition As sMediaPosition
        Public keytimestamp As Long
        ''' <summary>
        ''' Cleared by SpecialAction1 to make QueueSample reject this device. RemoveMediaStore
        ''' carries the flag over when it rebuilds the contexts.
        ''' </summary>
        Public recordflag As Boolean = True

        ''' <summary>
        ''' Highest event recorder id already written. Events that repeat on later samples are
        ''' therefore stored only once.
        ''' </summary>
        Public lasteventrecorderid As Long

        'Size of the tracked atom, kept in memory to avoid costly file system calls.
        Public trackatomid As Integer
        ''' <summary>
        ''' Bytes, samples plus suffixes, written into trackatomid so far. Query 1020 writes the
        ''' value to the database when the device moves to a new atom or when closeatomfiles runs.
        ''' </summary>
        Public trackatomsize As Long

    End Class

    ''' <summary>
    ''' Settings and live state of the open store. position is the write cursor: the recorder thread
    ''' advances it, and every reader validates against it.
    ''' </summary>
    Private Class cMediaStore

        Public path As String
        ''' <summary>
        ''' Byte budget for one cycle. The recorder wraps to pointer 0 of the next cycle once fewer
        ''' than sample size + SUFFIXSIZE + SECTORRESERVESIZE bytes remain below it.
        ''' </summary>
        Public size As Long
        ''' <summary>
        ''' Retention that mediacleanerwork multiplies by 30 two-minute atoms. A value of 0 disables
        ''' expiry by age and leaves only expiry by ring overwrite.
        ''' </summary>
        Public limit As Integer
        Public encrypt As Boolean
        Public position As sMediaPosition
        ''' <summary>
        ''' Set at the end of openmediastorecore, after the write cursor has been recovered.
        ''' </summary>
        Public active As Boolean
        Public stream As cBigStream

    End Class

    ''' <summary>
    ''' Request bundle that LoadSample passes to loadsamplethreadwork on the thread pool.
    ''' optimizelow and optimizehigh are the low and high 16-bit halves of the caller's optimize
    ''' argument.
    ''' </summary>
    Private Class cSampleParams
        Public clientcontext As Short
        Public deviceid As Short
        Public timestamp As Long
        Public mediasender As cMediaSender
        Public mediasendercontext As Integer
        Public optimizelow As Integer
        Public optimizehigh As Integer
        Public audioflag As Boolean
        Public direction As Boolean

        'Options
        Public optionoptimizeroff As Boolean
        ''' <summary>
        ''' optionoptimizeroff comes from bit 0 of LoadSample's options argument and this flag from
        ''' bit 1. Forcing a sample lets the search step once into the neighbouring atom, retry once
        ''' at the key frame, and ignore the distance limit.
        ''' </summary>
        Public optionforcesample As Boolean
    End Class

    ''' <summary>
    ''' Carries a DiskStatus event's arguments to the thread-pool callback firediskstatusasync.
    ''' </summary>
    Private Class cErrorParams
        Public id As Integer
        Public path As String
        Public code As Integer
    End Class

    ''' <summary>
    ''' An expired atom collected by mediacleanerwork. Action 1 means its file was deleted and its
    ''' row goes through query 1040. Action 2 means it is the device's live atom: the file is kept
    ''' and the row goes through query 1050.
    ''' </summary>
    Private Class cAtomState
        Public atomid As Integer
        Public deviceid As Short
        Public action As Integer
    End Class

    ''' <summary>
    ''' Raised on a thread-pool thread, at most once per code until eventlogtimerwork clears the
    ''' once-only flags. The codes used in this class are 0 to 3.
    ''' </summary>
    Public Event DiskStatus(ByVal id As Integer, ByVal path As String, ByVal code As Integer)
    ''' <summary>
    ''' A handler must set valid to True for QueueSample to accept the sample. With no handler
    ''' attached the ByRef argument stays False, so every sample is rejected.
    ''' </summary>
    Public Event VerifyTimestamp(ByVal id As Integer, ByVal deviceid As Short, ByVal mediatype As MediaTypeEnum, ByVal timestamp As Long, ByRef valid As Boolean)

    ''' <summary>
    ''' Native volume queries. The callers treat a return value of -1 as a failure to read the
    ''' volume.
    ''' </summary>
    Private Declare Function galvefenGetTotalDiskSpace Lib "atssupport.dll" (ByVal disk As String) As Long
    Private Declare Function galvefenGetFreeDiskSpace Lib "atssupport.dll" (ByVal disk As String) As Long
    ''' <summary>
    ''' Returns nonzero when the folder holds no entries. The cleaner and the atom sweep use it
    ''' before deleting an atom folder.
    ''' </summary>
    Private Declare Function PathIsDirectoryEmpty Lib "Shlwapi.dll" Alias "PathIsDirectoryEmptyA" (ByVal pszPath As String) As Integer


    ''' <summary>
    ''' FIFO budget of 83,886,080 bytes of queued sample sizes. QueueSample rejects a sample that
    ''' would push the total past it.
    ''' </summary>
    Private Const FIFODATASIZE As Integer = 10 * 1024 * 1024 * 8

    ''' <summary>
    ''' Hysteresis marks for the read limiter. Above 62,914,560 queued bytes readers are throttled,
    ''' and they are released only when the total falls below the 31,457,280 bytes of the next
    ''' constant, so the limiter does not switch back and forth around a single value.
    ''' </summary>
    Private Const FIFOMARKSIZEHIGH As Integer = 6 * 1024 * 1024 * 10
    Private Const FIFOMARKSIZELOW As Integer = 3 * 1024 * 1024 * 10

    ''' <summary>
    ''' Upper cap of 100 TiB on a store's size after rounding.
    ''' </summary>
    Private Const MAXSTORESIZE As Long = 100L * 1024 * 1024 * 1024 * 1024
    ''' <summary>
    ''' The 1 GiB value has three roles: the smallest accepted store size, the rounding step for
    ''' sizes, and the free disk space that is always left untouched when the store file grows.
    ''' </summary>
    Private Const MEDIADISKRESERVESIZE As Long = 1 * 1024 * 1024 * 1024
    ''' <summary>
    ''' Free space required on the backup target before a new export file is created.
    ''' </summary>
    Private Const BACKUPDISKRESERVESIZE As Long = 500 * 1024 * 1024
    ''' <summary>
    ''' Percentage ceiling. A store may use at most 96 % of the free space in CreateMediaStore, or
    ''' of the total volume size in UpdateMediaStore.
    ''' </summary>
    Private Const MAXRELATIVESIZE As Integer = 96

    ''' <summary>
    ''' Each stored sample is followed by this suffix, which is the forward link to the device's
    ''' next sample. Readers treat a zero cycle or a zero timestamp in the suffix as the end of the
    ''' chain.
    ''' </summary>
    Private Const SUFFIXSIZE As Integer = 24          'cycle(8) + pointer(8) + timestamp(8)
    ''' <summary>
    ''' One entry of an atom index file. Entries are appended in write order, so a file length that
    ''' is not divisible by 42 means the last entry is torn. The keyoffset field holds a difference
    ''' in cycles, not in bytes; see getsampleindex.
    ''' </summary>
    Private Const SAMPLEINDEXSIZE As Integer = 42    'timestamp(8) + mediaposition(16) + keyoffset(2) + keypointer(8) + keytimestamp(8)
    ''' <summary>
    ''' Guard band in front of the write cursor. Data from the previous cycle that lies within 32
    ''' KiB ahead of the cursor counts as overwritten, and every write keeps this much room free
    ''' before the cursor wraps.
    ''' </summary>
    Private Const SECTORRESERVESIZE As Integer = 32 * 1024

    ''' <summary>
    ''' Delay before each retry of a store that failed to open.
    ''' </summary>
    Private Const OPENSTOREINTERVAL As Integer = 60000
    ''' <summary>
    ''' Every two hours the once-only DiskStatus flags are cleared.
    ''' </summary>
    Private Const EVENTLOGRESETINTERVAL As Integer = 2 * 60 * 60 * 1000
    ''' <summary>
    ''' Period of the state log, which exists only when loglevel is above 0.
    ''' </summary>
    Private Const STATELOGINTERVAL As Integer = 5000

    ''' <summary>
    ''' Cleaner period of 90 s.
    ''' </summary>
    Private Const MEDIAINTERVAL As Integer = 1000 * 90
    ''' <summary>
    ''' Timestamps are in 100-ns ticks, the scale ToFileTimeUtc produces. A candidate sample farther
    ''' than this from the requested time is not sent: 60 s for video, 4 s for audio-only requests.
    ''' The 1 s value also limits the optimizer shortcut and converts preview steps from seconds to
    ''' ticks.
    ''' </summary>
    Private Const INVALIDATEINTERVAL1 As Long = 600000000L   '60 s
    Private Const INVALIDATEINTERVAL2 As Long = 40000000L    '4 s
    Private Const INVALIDATEINTERVAL3 As Long = 10000000L    '1 s
    ''' <summary>
    ''' Atom id = Int(timestamp / ATOMDIVISOR), so timestamp 3,000,000,000 gives 2.5 and lands in
    ''' atom 2. Sub-atom ids use the 30-second divisor the same way.
    ''' </summary>
    Private Const ATOMDIVISOR As Long = 1200000000L          '2 minutes
    Private Const SUBATOMDIVISOR As Long = 300000000L        '30 seconds
    ''' <summary>
    ''' The cleaner turns hours of retention into atom counts with this value, 60 / 2 = 30 atoms per
    ''' hour.
    ''' </summary>
    Private Const ATOMMINUTES As Integer = 2
    Private Const SUBATOMSECONDS As Integer = 30

    ''' <summary>
    ''' At most 8 audio samples are pushed after one seek, and none stamped more than 15,000,000
    ''' ticks (1.5 s) after the requested time.
    ''' </summary>
    Private Const LOADAUDIOSAMPLES As Integer = 8
    Private Const LOADAUDIOLIMIT As Long = 15000000L

    ''' <summary>
    ''' While the read limiter is active, streaming loops wait up to 400 ms per sample and
    ''' single-sample requests are served only once in six.
    ''' </summary>
    Private Const READLIMITINTERVAL As Integer = 400
    Private Const READLIMITSAMPLECOUNT As Integer = 6

    Private globalid As Integer
    Private globalloglevel As Integer
    Private globallogpath As String
    ''' <summary>
    ''' Source of the current absolute timestamp used by the retention check.
    ''' </summary>
    Private globaltimer As atstiming.cTimer

    Private automediacleaner As System.Threading.Timer
    Private openstoretimer As System.Threading.Timer
    Private eventlogtimer As System.Threading.Timer
    Private statelogtimer As System.Threading.Timer

    ''' <summary>
    ''' recordcontrol holds the per-store stat and statex tables, filtered by storeid. recorddata
    ''' holds the atom, event and bookmark tables that RemoveMediaStore empties.
    ''' </summary>
    Private recordcontrol As atsasqlnet.cASQLData
    Private recorddata As atsasqlnet.cASQLData
    Private recordpath As String
    ''' <summary>
    ''' Key used to encrypt queued samples and handed to the backup writer.
    ''' </summary>
    Private recordkey() As Byte
    Private recordmapengine As cAtomMapEngine
    Private recordinfopath As String

    ''' <summary>
    ''' Samples waiting for the recorder thread. The head stays in the queue while it is being
    ''' written and is removed only by samplesaved.
    ''' </summary>
    Private fifobuffer As New Queue(Of atscommon.cSample)
    ''' <summary>
    ''' Sum of the sizes of the queued samples, changed under queuehandle on enqueue and in
    ''' samplesaved.
    ''' </summary>
    Private fifoactualdatasize As Integer
    Private fiforeadpriority As Boolean

    Private queuehandle As New AutoResetEvent(True)    'Safeguard handle for enqueueing and dequeueing samples
    ''' <summary>
    ''' Set while the FIFO holds samples. The recorder thread waits on it, and samplesaved resets it
    ''' when the queue becomes empty.
    ''' </summary>
    Private recordhandle As New ManualResetEvent(False)
    Private mediahandle As New AutoResetEvent(True)    'Protects mediastore and recordpath
    ''' <summary>
    ''' Signalled when the FIFO is empty. Close waits on it so that samples already queued are
    ''' written before the recorder thread is told to stop.
    ''' </summary>
    Private nosamplehandle As New ManualResetEvent(True)
    ''' <summary>
    ''' Second wait handle of the recorder thread; setting it ends the recorder loop.
    ''' </summary>
    Private shutdownhandle As New ManualResetEvent(False)
    ''' <summary>
    ''' Reset while the FIFO is above the high mark. Readers wait on it only with a timeout, so it
    ''' slows them without ever blocking them for good.
    ''' </summary>
    Private readlimiterhandle As New ManualResetEvent(True)
    ''' <summary>
    ''' Protects samplecount.
    ''' </summary>
    Private readsamplehandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Protects the lazy creation of contexts in getdevicecontext.
    ''' </summary>
    Private contexthandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Every thread entry and timer callback first calls TryEnter and returns when it fails, and
    ''' pairs each successful entry with Leave. Close calls ReleaseWait before anything else.
    ''' </summary>
    Private sharedmutex As New cSharedMutex

    ''' <summary>
    ''' Indexed by device id, 0 to 400, which gives 401 slots. A larger id raises an index exception
    ''' in getdevicecontext.
    ''' </summary>
    Private devicecontext(400) As cDevice
    Private activemediastore As cMediaStore
    ''' <summary>
    ''' Copy of the store's encrypt flag that QueueSample reads without taking mediahandle.
    ''' </summary>
    Private activeencrypt As Boolean
    ''' <summary>
    ''' Parameters of a store that failed to open; openstoretimercallback retries with these values.
    ''' </summary>
    Private tempstore As cMediaStore
    ''' <summary>
    ''' Counts failed open retries; DiskStatus code 0 fires on the fourth one.
    ''' </summary>
    Private tempcounter As Integer
    ''' <summary>
    ''' Mirrors the limiter state so that readlimiterhandle is reset and set only once per crossing
    ''' of a mark.
    ''' </summary>
    Private readlimiter As Boolean

    ''' <summary>
    ''' Counts single-sample requests that arrive while the limiter is on; every sixth one is let
    ''' through.
    ''' </summary>
    Private samplecount As Integer
    ''' <summary>
    ''' Sender contexts that have a loadsamplethreadwork item in flight. A second request for the
    ''' same context is dropped until the first one finishes.
    ''' </summary>
    Private loadsamplekeydictionary As New Dictionary(Of Integer, Integer)(4)
    Private loadsampledictionaryhandle As New AutoResetEvent(True)
    Private loadsamplethreadingcounter As Integer
    ''' <summary>
    ''' Cap on concurrent loadsamplethreadwork items, set in New.
    ''' </summary>
    Private loadsamplelimiter As Integer

    ''' <summary>
    ''' Set by RemoveMediaStore. It stops any pending open retry for good.
    ''' </summary>
    Private removeflag As Boolean
    ''' <summary>
    ''' One once-only flag per DiskStatus code 0 to 15, set with Interlocked.CompareExchange.
    ''' </summary>
    Private eventlogstatus(15) As Integer
    ''' <summary>
    ''' In-memory copies of closed atom index files, used by loadsamplethreadwork.
    ''' </summary>
    Private atomcacheengine As New cAtomCacheEngine

    ''' <summary>
    ''' Only stores settings. No store or recorder thread exists until Open, then OpenMediaStore or
    ''' CreateMediaStore, and then Start have been called.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal timer As atstiming.cTimer, ByVal loglevel As Integer, ByVal logpath As String)
        globalid = id
        globaltimer = timer
        globalloglevel = loglevel
        globallogpath = logpath
        recordinfopath = ""

        Dim completionport As Integer
        Dim workerthreads As Integer
        Call Threading.ThreadPool.GetMaxThreads(workerthreads, completionport)
        ' Takes 20 % of the pool's maximum worker threads and caps it at 40. With 100 workers the
        ' limit is 20; with 1,000 workers it would be 200 and becomes 40.
        loadsamplelimiter = CInt(workerthreads * 20 / 100)
        If loadsamplelimiter > 40 Then
            loadsamplelimiter = 40
        End If

        ' The state log timer is the only timer created here; the other timers come from Start and
        ' OpenMediaStore.
        If globalloglevel > 0 Then
            statelogtimer = New System.Threading.Timer(AddressOf Me.logtimercallback, Nothing, STATELOGINTERVAL, STATELOGINTERVAL)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the database handles, key and map engine for later calls and creates the record
    ''' folder. It returns -1 only when that folder cannot be created. The store itself is opened
    ''' separately.
    ''' </summary>
    Public Function Open(ByVal control As cASQLData, ByVal data As cASQLData, ByVal path As String, ByVal key() As Byte, ByVal mapengine As cAtomMapEngine) As Integer
        recordcontrol = control
        recorddata = data
        recordpath = path
        recordkey = key
        recordmapengine = mapengine

        If Not Directory.Exists(recordpath) Then
            Try
                Directory.CreateDirectory(recordpath)
            Catch ex As Exception
                'Log: error, could not create folder.
                Return -1
            End Try
        End If

        'MediaStores and atoms are NOT restored.

        Return 0
    End Function

    ''' <summary>
    ''' Shutdown order: stop all timers, wait until the FIFO has drained, then signal the recorder
    ''' thread, commit and close the atom files, and close the store stream.
    ''' </summary>
    Public Sub Close()
        sharedmutex.ReleaseWait()
        atomcacheengine.Close()

        If Not openstoretimer Is Nothing Then
            openstoretimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            openstoretimer.Dispose()
        End If
        If Not automediacleaner Is Nothing Then
            automediacleaner.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            automediacleaner.Dispose()
        End If
        If Not eventlogtimer Is Nothing Then
            eventlogtimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            eventlogtimer.Dispose()
        End If
        If Not statelogtimer Is Nothing Then
            statelogtimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            statelogtimer.Dispose()
        End If

        ' Without this wait, samples that were still queued would be lost when the recorder thread
        ' leaves its loop on shutdownhandle.
        nosamplehandle.WaitOne()
        shutdownhandle.Set()

        ' closeatomfiles runs after the shutdown signal and writes each device's pending atom size
        ' through query 1020.
        closeatomfiles()
        closemediastore()
    End Sub

    ''' <summary>
    ''' Starts the single recorder thread, the periodic cleaner and the flag-reset timer. The
    ''' cleaner first runs 50 s + globalid × 10 s after start, which is 70 s for id 2, and then
    ''' every 90 s.
    ''' </summary>
    Public Sub Start()
        Dim mediarecorderthread As New Thread(AddressOf recordthreadwork)
        mediarecorderthread.Start()

        automediacleaner = New System.Threading.Timer(AddressOf Me.mediacleanerwork, Nothing, 50000 + globalid * 10000, MEDIAINTERVAL)
        eventlogtimer = New System.Threading.Timer(AddressOf Me.eventlogtimerwork, Nothing, EVENTLOGRESETINTERVAL, EVENTLOGRESETINTERVAL)
    End Sub

    ''' <summary>
    ''' Creates a new store folder and opens it, after fitting the requested size to the volume. The
    ''' ByRef size returns the final value actually used. The return codes are listed below.
    ''' </summary>
    Public Function CreateMediaStore(ByVal path As String, ByRef size As Long, ByVal limit As Integer, ByVal encrypt As Boolean) As Integer
        'Returncodes:
        '0: OK.
        '-1: Volume error.
        '-2: Requested size too small.
        '-3: Requested size too large.
        '-4: Path already exists.
        '-5: Unable to write files.
        '-6: Unable to open storage.

        Dim mediadevice As String
        Dim mediafreesize As Long
        Dim mediatotalsize As Long
        Dim mediamaxsize As Long

        ' The path must end with a separator. For "D:\media\store\" the search starts before the
        ' final separator and finds the one before "store", which gives "D:\media\" as the volume
        ' folder whose space is queried.
        Dim lastfolderindex As Integer = path.LastIndexOf(IO.Path.DirectorySeparatorChar, path.Length - 2)
        mediadevice = path.Substring(0, lastfolderindex + 1)
        ' mediahandle is held for the whole creation, so the recorder and the readers see either
        ' no store or a fully opened one. Every early return releases the handle.
        mediahandle.WaitOne()
        mediatotalsize = galvefenGetTotalDiskSpace(mediadevice)
        If mediatotalsize = -1 Then
            mediahandle.Set()
            Return -1
        End If
        mediafreesize = galvefenGetFreeDiskSpace(mediadevice)
        If mediafreesize = -1 Then
            mediahandle.Set()
            Return -1
        End If

        ' A negative size is a percentage of the volume: -25 on a 2,000 GiB volume requests 500
        ' GiB.
        If size < 0 Then
            size = mediatotalsize * (-size / 100)
        End If
        If size < MEDIADISKRESERVESIZE Then
            mediahandle.Set()
            Return -2
        End If
        ' The request must fit in the free space and is then clamped to 96 % of it, so 400 GiB
        ' free allows at most 384 GiB.
        If mediafreesize < size Then
            mediahandle.Set()
            Return -3
        End If
        mediamaxsize = mediafreesize * (MAXRELATIVESIZE / 100)
        If size > mediamaxsize Then
            size = mediamaxsize
        End If
        If size < MEDIADISKRESERVESIZE Then
            mediahandle.Set()
            Return -3
        End If

        ' Rounds down to whole GiB, so 2.7 GiB becomes 2 GiB. The previous check guarantees that
        ' at least 1 GiB remains after rounding.
        size = Int(size / MEDIADISKRESERVESIZE) * MEDIADISKRESERVESIZE
        If size > MAXSTORESIZE Then
            size = MAXSTORESIZE
        End If

        ' A folder that already exists is refused, so the cleanup below only deletes a folder that
        ' this call created.
        If Directory.Exists(path) Then
            mediahandle.Set()
            Return -4
        End If
        Try
            Directory.CreateDirectory(path)
        Catch ex As Exception
            mediahandle.Set()
            Return -5
        End Try

        'At this point media store is ready to create.
        Dim retval As Integer = openmediastorecore(path, size, limit, encrypt)
        ' On failure the folder and anything written into it are removed, and errors during that
        ' delete are ignored.
        If retval < 0 Then
            'Perform a cleanup.
            Try
                Directory.Delete(path, True)
            Catch ex As Exception

            End Try
        End If
        mediahandle.Set()
        Return retval
    End Function

    ''' <summary>
    ''' Opens an existing store. On failure it returns -6 and arms a one-shot timer that retries
    ''' every 60 s with the same parameters until the open succeeds or RemoveMediaStore runs. If a
    ''' store is already open, openmediastorecore returns 0 and nothing changes.
    ''' </summary>
    Public Function OpenMediaStore(ByVal path As String, ByVal size As Long, ByVal limit As Integer, ByVal encrypt As Boolean) As Integer
        'Returncodes:
        '0: Output OK.
        '-6: Could not open output. Automatic 60 second retry.

        mediahandle.WaitOne()
        Dim retval As Integer = openmediastorecore(path, size, limit, encrypt)
        If retval < 0 Then
            ' tempstore is what openstoretimercallback passes to openmediastorecore; that callback
            ' does not read the timer's state argument.
            tempstore = New cMediaStore
            tempstore.path = path
            tempstore.size = size
            tempstore.limit = limit
            tempstore.encrypt = encrypt
            openstoretimer = New System.Threading.Timer(AddressOf Me.openstoretimercallback, tempstore, OPENSTOREINTERVAL, System.Threading.Timeout.Infinite)
        End If
        mediahandle.Set()
        Return retval
    End Function

    ''' <summary>
    ''' Changes the size, retention and encryption of the open store in place. The size is derived
    ''' as in CreateMediaStore, except that the 96 % ceiling applies to the total volume size and
    ''' free space is not checked.
    ''' </summary>
    Public Function UpdateMediaStore(ByRef newsize As Long, ByVal newlimit As Integer, ByVal newencrypt As Boolean) As Integer
        'Return codes:
        '0: Is accepted.
        '-1: Volume error.
        '-2: Requested size too small.
        '-3: Media Store not currently active.

        Dim totalsize As Long
        Dim freesize As Long

        mediahandle.WaitOne()

        If activemediastore Is Nothing Then
            mediahandle.Set()
            Return -3
        End If

        totalsize = galvefenGetTotalDiskSpace(activemediastore.path)
        If totalsize = -1 Then
            mediahandle.Set()
            Return -1
        End If
        freesize = galvefenGetFreeDiskSpace(activemediastore.path)
        If freesize = -1 Then
            mediahandle.Set()
            Return -1
        End If

        If newsize < 0 Then
            ' -10 on a 1,000 GiB volume gives 100 GiB; the ByRef argument returns the adjusted
            ' value to the caller.
            newsize = totalsize * (-newsize / 100)
        End If
        If newsize < MEDIADISKRESERVESIZE Then
            mediahandle.Set()
            Return -2
        End If
        Dim mediamaxsize As Long = totalsize * (MAXRELATIVESIZE / 100)
        If newsize > mediamaxsize Then
            newsize = mediamaxsize
        End If
        If newsize < MEDIADISKRESERVESIZE Then
            mediahandle.Set()
            Return -2
        End If

        newsize = Int(newsize / MEDIADISKRESERVESIZE) * MEDIADISKRESERVESIZE
        If newsize > MAXSTORESIZE Then
            newsize = MAXSTORESIZE
        End If

        'MediaStore is not set to Active here. Check may cause CyclerWork failure.
        activeencrypt = newencrypt
        ' activeencrypt, set just above, governs samples queued from now on. The new size takes
        ' effect at the recorder's next capacity check and in freespacehandler.
        activemediastore.size = newsize
        activemediastore.limit = newlimit
        activemediastore.encrypt = newencrypt

        mediahandle.Set()
        Return 0
    End Function

    ''' <summary>
    ''' Wipes the store. It closes the atom files, resets the device contexts, deletes every folder
    ''' under recordpath, calls Remove on the store stream, empties the atom, event and bookmark
    ''' tables and this store's stat rows, and unmaps all atoms of this store. All of this runs
    ''' under mediahandle, so no reader or write can interleave.
    ''' </summary>
    Public Sub RemoveMediaStore()
        Dim mediafolderlist(-1) As String
        Dim atomidlist As New List(Of Integer)
        Dim sqlquery As String

        mediahandle.WaitOne()

        ' Set before anything else, so a pending openstoretimercallback cannot reopen the store
        ' afterwards.
        removeflag = True

        'Invalidate all device contexts (atomfiles)
        closeatomfiles()
        For deviceid As Integer = 0 To 400
            ' The fresh contexts drop atom, position and key state, so the next sample of each
            ' device starts a new atom and a new suffix chain. The on/off flag is kept.
            If Not devicecontext(deviceid) Is Nothing Then devicecontext(deviceid) = New cDevice With {.recordflag = devicecontext(deviceid).recordflag}
        Next

        'Delete physical atoms.
        Try
            ' A failure to list the folders skips only the file deletion; the store and database
            ' cleanup below still run.
            mediafolderlist = Directory.GetDirectories(recordpath)
        Catch ex As Exception
            GoTo skip_removeatoms
        End Try
        For mediafolderindex As Integer = 0 To UBound(mediafolderlist)
            Try
                Directory.Delete(mediafolderlist(mediafolderindex), True)
            Catch ex As Exception

            End Try
        Next

skip_removeatoms:
        'Close and remove physical storage.
        If Not activemediastore Is Nothing Then
            closemediastore()
            ' closemediastore has already closed the stream and detached freespacehandler at this
            ' point.
            activemediastore.stream.Remove()
        End If

        sqlquery = "DELETE FROM atom"
        recorddata.RunOnce(sqlquery)
        sqlquery = "DELETE FROM event"
        recorddata.RunOnce(sqlquery)
        sqlquery = "DELETE FROM bookmark"
        recorddata.RunOnce(sqlquery)
        sqlquery = "DELETE FROM stat WHERE storeid=" & cConvert.ToString(globalid)
        recordcontrol.RunOnce(sqlquery)
        sqlquery = "DELETE FROM statex WHERE storeid=" & cConvert.ToString(globalid)
        recordcontrol.RunOnce(sqlquery)

        ' From here on QueueSample and every reader see no store and stop.
        activemediastore = Nothing

        'Unmap atoms.
        recordmapengine.Lock()
        recordmapengine.UnmapAtoms(globalid - 1)
        recordmapengine.Unlock()

        mediahandle.Set()
    End Sub

    ''' <summary>
    ''' Returns 0 when the sample is queued and -1 for every refusal: sharedmutex unavailable, no
    ''' store, FIFO full, device switched off, or timestamp not confirmed. The writing to disk
    ''' happens later on the recorder thread.
    ''' </summary>
    Public Function QueueSample(ByVal sample As atscommon.cSample) As Integer
        If sharedmutex.TryEnter = False Then
            Return -1
        End If

        If Me.activemediastore Is Nothing Then
            sharedmutex.Leave()
            Return -1
        End If

        Dim actualsample As atscommon.cSample
        ' With encryption on, a sample obtained from cSample.FromSample carries the encrypted
        ' buffer, and its size becomes the encrypted length. That length is what counts toward the
        ' FIFO budget.
        If activeencrypt = False Then
            actualsample = sample
        Else
            Dim basesamplecrypt As atscommon.cCrypt
            Dim encryptsize As Integer

            basesamplecrypt = New atscommon.cCrypt(recordkey)
            actualsample = atscommon.cSample.FromSample(sample, True)

            'Encrypt the samplebuffer and store it within a new sample instance
            actualsample.samplebuffer = basesamplecrypt.EncryptSampleData(sample.samplebuffer, sample.size, encryptsize)
            actualsample.size = encryptsize
        End If

        queuehandle.WaitOne()
        ' The check uses the size after encryption. For example, with 83,800,000 bytes already
        ' queued, a 100,000-byte sample is refused.
        If Me.fifoactualdatasize + actualsample.size > FIFODATASIZE Then
            queuehandle.Set()
            sharedmutex.Leave()
            Return -1
        End If

        'We can be sure that the device is configured.
        Dim context As cDevice = Me.getdevicecontext(actualsample.deviceid)

        'Check if the device is turned on.
        If context.recordflag = False Then
            queuehandle.Set()
            sharedmutex.Leave()
            Return -1
        End If

        'Process event via Probe Engine in order to verify timestamp.
        Dim calculatedtimestamp As Boolean
        ' A handler may set the ByRef flag. The event is raised while queuehandle is held, so
        ' other producers and samplesaved wait until the handlers return.
        RaiseEvent VerifyTimestamp(globalid, actualsample.deviceid, actualsample.mediatype, actualsample.absolutetimestamp, calculatedtimestamp)
        If calculatedtimestamp = False Then
            queuehandle.Set()
            sharedmutex.Leave()
            Return -1
        End If

        ' Reset before the enqueue, so Close cannot observe an empty-queue signal while a sample
        ' is being added.
        nosamplehandle.Reset()
        Me.fifobuffer.Enqueue(actualsample)
        Me.fifoactualdatasize += actualsample.size
        ' Crossing the high mark turns the read limiter on once; samplesaved turns it off when the
        ' total falls below the low mark.
        If Me.fifoactualdatasize > FIFOMARKSIZEHIGH AndAlso Me.readlimiter = False Then
            Me.readlimiter = True
            Me.readlimiterhandle.Reset()
        End If

        ' Wakes the recorder thread. The handle stays set until samplesaved empties the queue.
        Me.recordhandle.Set()
        queuehandle.Set()
        sharedmutex.Leave()
        Return 0
    End Function

    ''' <summary>
    ''' Asynchronous single-sample seek for a client; the work runs in loadsamplethreadwork on the
    ''' thread pool. Requests are dropped silently when the concurrency cap is reached or when the
    ''' same sender context already has a request in flight.
    ''' </summary>
    Public Sub LoadSample(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal timestamp As Long, ByVal optimize As Integer, ByVal forward As Integer, ByVal mediasender As cMediaSender, ByVal sendercontext As Integer, ByVal options As Integer)
        Dim samplecontext As New cSampleParams
        samplecontext.clientcontext = clientcontext
        samplecontext.deviceid = deviceid
        samplecontext.timestamp = timestamp
        samplecontext.mediasender = mediasender
        samplecontext.mediasendercontext = sendercontext
        ' optimize packs two 16-bit fields, so &H00020001 gives optimizelow 1 and optimizehigh 2.
        ' audioflag is set only for the SAMPLE and ONLYAUDIO pair.
        samplecontext.optimizelow = optimize And &HFFFF
        samplecontext.optimizehigh = optimize >> 16
        samplecontext.audioflag = (samplecontext.optimizelow = mediaoptimizelow.SAMPLE) And (samplecontext.optimizehigh = mediaoptimizehigh.ONLYAUDIO)
        ' Any forward value other than 1 means a backward search, which looks for the latest
        ' sample at or before the timestamp.
        samplecontext.direction = forward = 1

        'Options
        samplecontext.optionoptimizeroff = isbitset(options, 0)
        samplecontext.optionforcesample = isbitset(options, 1)

        'Reset keyframepos and duration if NOT requesting audio.
        If Not samplecontext.audioflag Then
            ' A zero in userlong4 makes the next audio request restart its audio cursor at the
            ' sample it sends; see the send step in loadsamplethreadwork.
            mediasender.userlong4 = 0
            mediasender.userlong5 = 0
        End If

        'The sender context is used as the key in the dictionary object.
        Dim surrogatekey As Integer = sendercontext
        ' The dictionary and the counter change together under this handle, and
        ' loadsamplethreadwork undoes both on every exit path.
        Call loadsampledictionaryhandle.WaitOne()
        If Me.loadsamplethreadingcounter >= Me.loadsamplelimiter Then
            Call loadsampledictionaryhandle.Set()
            Return
        ElseIf Me.loadsamplekeydictionary.ContainsKey(surrogatekey) Then
            Call loadsampledictionaryhandle.Set()
            Return
        Else
            Me.loadsamplekeydictionary.Add(surrogatekey, 1)
            Me.loadsamplethreadingcounter = Me.loadsamplethreadingcounter + 1
        End If
        Call loadsampledictionaryhandle.Set()

        ' If the pool refuses the item, the reservation is rolled back here, because the worker
        ' will never run to release it.
        If ThreadPool.UnsafeQueueUserWorkItem(AddressOf Me.loadsamplethreadwork, samplecontext) = False Then
            Call loadsampledictionaryhandle.WaitOne()
            Call Me.loadsamplekeydictionary.Remove(surrogatekey)
            Me.loadsamplethreadingcounter = Me.loadsamplethreadingcounter - 1
            Call loadsampledictionaryhandle.Set()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Starts a timelapse preview with no recent-days restriction, since the seventh parameter is
    ''' 0. timeresolution is the step in seconds.
    ''' </summary>
    Public Sub LoadPreview(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal timeresolution As Integer, ByVal mediasender As cMediaSender)
        Dim loadpreviewthread As Thread
        Dim params(6) As Object
        params(0) = clientcontext
        params(1) = deviceid
        params(2) = firststamp
        params(3) = laststamp
        params(4) = timeresolution
        params(5) = mediasender
        params(6) = 0

        loadpreviewthread = New Thread(AddressOf loadpreviewthreadwork)
        loadpreviewthread.SetApartmentState(ApartmentState.MTA)
        loadpreviewthread.Start(params)
    End Sub

    ''' <summary>
    ''' INPUT_NONE streams every sample in the range on a dedicated thread. Any other listed
    ''' timelapse value becomes a preview whose step in seconds is chosen below, for example
    ''' INPUT_15MIN = 900 s. recordlimit is passed on as the number of recent days the client may
    ''' read.
    ''' </summary>
    Public Sub Load(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal timelapseinput As Integer, ByVal mediasender As cMediaSender, ByVal recordlimit As Integer)
        Dim loadthread As Thread
        Dim loadpreviewthread As Thread
        Dim params() As Object
        Dim timeresolution As Integer

        If timelapseinput = mediatimelapse.INPUT_NONE Then
            params = New Object(5) {}
            params(0) = clientcontext
            params(1) = deviceid
            params(2) = firststamp
            params(3) = laststamp
            params(4) = mediasender
            params(5) = recordlimit

            loadthread = New Thread(AddressOf loadthreadwork)
            loadthread.SetApartmentState(ApartmentState.MTA)
            loadthread.Start(params)
        Else
            params = New Object(6) {}
            Select Case timelapseinput
                Case mediatimelapse.INPUT_1MIN : timeresolution = 60
                Case mediatimelapse.INPUT_15MIN : timeresolution = 15 * 60
                Case mediatimelapse.INPUT_60MIN : timeresolution = 60 * 60
                Case mediatimelapse.INPUT_6H : timeresolution = 6 * 60 * 60
                Case mediatimelapse.INPUT_24H : timeresolution = 24 * 60 * 60
            End Select
            params(0) = clientcontext
            params(1) = deviceid
            params(2) = firststamp
            params(3) = laststamp
            params(4) = timeresolution
            params(5) = mediasender
            params(6) = recordlimit

            loadpreviewthread = New Thread(AddressOf loadpreviewthreadwork)
            loadpreviewthread.SetApartmentState(ApartmentState.MTA)
            loadpreviewthread.Start(params)
        End If


    End Sub

    ''' <summary>
    ''' Runs backupthreadwork on its own thread. The task's callback is invoked when that thread
    ''' ends, whatever the outcome.
    ''' </summary>
    Public Sub Backup(ByVal task As cBackupTask)
        Dim backupthread As New Thread(AddressOf backupthreadwork)
        backupthread.SetApartmentState(ApartmentState.MTA)
        backupthread.Start(task)
    End Sub

    ''' <summary>
    ''' Switches recording of one device on or off; QueueSample reads the flag without taking a
    ''' lock.
    ''' </summary>
    Public Sub SpecialAction1(ByVal deviceid As Short, ByVal value As Boolean)
        Dim dcontext As cDevice = Me.getdevicecontext(deviceid)
        dcontext.recordflag = value
    End Sub

    ''' <summary>
    ''' Returns the store file's current length, which the recorder's capacity checks allow to be
    ''' smaller than the configured size. Returns 0 when no store is open.
    ''' </summary>
    Public Function GetAllocatedSize() As Long
        Dim allocatedsize As Long

        mediahandle.WaitOne()
        If activemediastore Is Nothing Then
            allocatedsize = 0
        Else
            allocatedsize = activemediastore.stream.Length()
        End If
        mediahandle.Set()

        Return allocatedsize
    End Function


    ''' <summary>
    ''' Accepts a bookmark only if the stat bitmap shows recorded media in the two-minute block of
    ''' the timestamp, and returns -1 otherwise. If ConvertTimestamp yields hour 14 and minute 37,
    ''' the block is bit 18 of column h14.
    ''' </summary>
    Public Function WriteBookmark(ByVal bookmarkid As Long, ByVal deviceid As Short, ByVal timestamp As Long, ByVal userinternalid As Integer, ByVal name As String, ByVal description As String) As Integer
        Dim day As Integer
        Dim hour As Integer
        Dim minutes As Integer
        Dim bit As UInteger
        Dim hourkey As String

        cCommon.ConvertTimestamp(timestamp, day, hour, minutes)
        bit = CUInt(Int(minutes / 2))
        hourkey = "h" & cConvert.ToString(hour)

        mediahandle.WaitOne()

        'Check if there is a sample in the media store for the specified minute.
        Dim dayresult As cASQLResultSet
        ' Query 1010 returns the device's day row for this store. From index 3 on it holds one
        ' 32-bit mask per hour, filled by writeatom.
        dayresult = recordcontrol.RunResult(1010, , , , _
            day, deviceid, globalid)

        If dayresult.Read = False Then
            'No content for day.
            mediahandle.Set()
            Return -1
        End If

        ' Bit n of an hour mask stands for minutes 2n and 2n + 1.
        If isbitset(cConvert.ToUInteger(dayresult.Item(3 + hour)), bit) = False Then
            'No content for minute.
            mediahandle.Set()
            Return -1
        End If

        'Write bookmark.
        recorddata.RunOnce("INSERT INTO bookmark(id,deviceid,timestamp,created,userinternalid,name,description) VALUES(" & _
            cConvert.ToString(bookmarkid) & "," & _
            cConvert.ToString(deviceid) & "," & _
            cConvert.ToString(timestamp) & "," & _
            cConvert.ToString(DateTime.UtcNow.ToFileTimeUtc) & "," & _
            cConvert.ToString(userinternalid) & ",'" & _
            name.Replace("'", "''") & "','" & _
            description.Replace("'", "''") & "')")

        'Signal that there is one or more bookmarks in the hour.
        recordcontrol.RunOnce("UPDATE stat SET " & hourkey & "=(" & hourkey & "|2147483648) WHERE day=" & cConvert.ToString(day) & " AND deviceid=" & cConvert.ToString(deviceid) & " AND storeid=" & cConvert.ToString(globalid))

        mediahandle.Set()
        Return 0
    End Function

    Public Function DeleteBookmark(ByVal id As Long, ByVal deviceid As Short, ByVal timestamp As Long) As Integer
        Dim hourstart As Long
        Dim hourend As Long
        Dim hour As Integer
        Dim day As Integer
        Dim minute As Integer
        Dim hourkey As String
        Dim dayresult As cASQLResultSet

        mediahandle.WaitOne()
        recorddata.RunOnce("DELETE FROM bookmark WHERE id=" & cConvert.ToString(id) & " AND deviceid=" & cConvert.ToString(deviceid))

        'Check if there are more bookmarks this hour.
        hourstart = Int(timestamp / 36000000000L) * 36000000000L
        ' 36,000,000,000 ticks is one hour in the 100-ns units used here. Timestamp
        ' 123,456,789,012,345 gives hourstart 123,444,000,000,000, and hourend is one tick before
        ' the next hour.
        hourend = hourstart + 36000000000L - 1

        'Query for extra bookmark in same hour.
        dayresult = recorddata.RunResult("SELECT id FROM bookmark WHERE timestamp>=" & cConvert.ToString(hourstart) & " AND timestamp<=" & cConvert.ToString(hourend) & " AND deviceid=" & cConvert.ToString(deviceid) & " LIMIT 1")
        If dayresult.Read = False Then
            'No extra bookmark, remove bit.
            cCommon.ConvertTimestamp(timestamp, day, hour, minute)
            hourkey = "h" & cConvert.ToString(hour)
            ' ANDing with 2147483647 keeps bits 0 to 30, the minute blocks, and clears bit 31, the
            ' bookmark bit that WriteBookmark sets.
            recordcontrol.RunOnce("UPDATE stat SET " & hourkey & "=(" & hourkey & "&2147483647) WHERE day=" & cConvert.ToString(day) & " AND deviceid=" & cConvert.ToString(deviceid) & " AND storeid=" & cConvert.ToString(globalid))
        End If
        mediahandle.Set()

        Return 0
    End Function

    ''' <summary>
    ''' The next id is the current maximum plus one, or 1 when the query returns no row; the read
    ''' happens under mediahandle.
    ''' </summary>
    Public Function GetNewBookmarkId() As Long
        mediahandle.WaitOne()
        GetNewBookmarkId = getnewvalue("bookmark", "id")
        mediahandle.Set()
    End Function

    ''' <summary>
    ''' Returns the device's context and creates it on first use under contexthandle, so two threads
    ''' asking for the same device get the same instance.
    ''' </summary>
    Private Function getdevicecontext(ByVal deviceid As Short) As cDevice
        Dim context As cDevice

        contexthandle.WaitOne()
        If Me.devicecontext(deviceid) Is Nothing Then
            Me.devicecontext(deviceid) = New cDevice
        End If
        context = Me.devicecontext(deviceid)

        contexthandle.Set()
        Return context
    End Function

    ''' <summary>
    ''' Recovers the write cursor after a store is opened. Over the newest 1000 atom rows it finds
    ''' the atom whose last index entry points furthest into the ring, checks the sample header at
    ''' that position, and moves the cursor past it. A store without a usable index starts at cycle
    ''' 1, pointer 0.
    ''' </summary>
    Private Sub setstartupposition()
        Dim mediadeviceid As Short
        Dim pathatom As String
        Dim mediaatomid As Integer
        Dim indexposition As Long
        Dim indexfilesize As Long
        Dim indexstream As FileStream

        Dim primaryatomid As Integer
        Dim primarydeviceid As Short
        Dim primarymediaposition As sMediaPosition
        Dim primaryindexkey As Long

        Dim samplequery As String
        Dim sampleresult As cASQLResultSet
        Dim recoversample As atscommon.cSample
        Dim sampledata(27) As Byte
        Dim indexbuffer(SAMPLEINDEXSIZE - 1) As Byte

        Dim keymediaposition As sMediaPosition
        Dim keytimestamp As Long
        Dim actualmediaposition As sMediaPosition
        Dim mediastreamread As Integer
        Dim actualindexkey As Long

        'Prepare samplequery result.
        samplequery = "SELECT * FROM atom ORDER BY atomid DESC LIMIT 1000"
        sampleresult = recorddata.RunResult(samplequery)

        ' Only the last entry of each atom matters, because entries are appended in write order.
        Do While sampleresult.Read
            'Fetch last track position.
            mediaatomid = cConvert.ToInteger(sampleresult.Item(0))
            mediadeviceid = cConvert.ToShort(sampleresult.Item(1))
            pathatom = getpathforatom(mediaatomid, mediadeviceid)

            If File.Exists(pathatom) = False Then
                Continue Do
            End If

            Try
                indexstream = New FileStream(pathatom, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Catch ex As Exception
                Continue Do
            End Try
            Try
                indexfilesize = indexstream.Length
            Catch ex As Exception
                safefileclose(indexstream)
                Continue Do
            End Try

            ' A torn trailing entry is cut off: 4,210 bytes become 4,200 bytes, which is 100
            ' entries. A failed SetLength is ignored because only the rounded length is used
            ' afterwards.
            indexfilesize = indexfilesize - (indexfilesize Mod SAMPLEINDEXSIZE)
            Try
                indexstream.SetLength(indexfilesize)
            Catch ex As Exception
            End Try

            If indexfilesize = 0 Then
                safefileclose(indexstream)
                Continue Do
            End If
            Try
                indexstream.Seek(-SAMPLEINDEXSIZE, SeekOrigin.End)
                indexposition = indexstream.Position
            Catch ex As Exception
                safefileclose(indexstream)
                Continue Do
            End Try
            If saferead(indexstream, indexposition, SAMPLEINDEXSIZE, indexbuffer, 0) < SAMPLEINDEXSIZE Then
                safefileclose(indexstream)
                Continue Do
            End If
            safefileclose(indexstream)

            ' primarymediaposition starts at (0, 0), so any entry with cycle 1 or more wins the
            ' first comparison. Comparing cycles first lets an atom written after a wrap beat an
            ' older atom that has a larger pointer.
            parsesampleindex(indexbuffer, 0, actualindexkey, actualmediaposition, keymediaposition, keytimestamp)
            'Check file.
            If actualmediaposition.CompareTo(primarymediaposition) > 0 Then
                'This atom is higher.
                primaryatomid = mediaatomid
                primarydeviceid = mediadeviceid
                primarymediaposition = actualmediaposition
                primaryindexkey = actualindexkey
            End If
        Loop

        'Identify last sample and read it.

        If primarymediaposition.mediacycle = 0 Then
            'Must be a new recordstore since no samples were found or no sampletables exists.
            activemediastore.position.mediacycle = 1
            activemediastore.position.mediapointer = 0
            Return
        End If

        ' The recovered position is clamped to the store file's current length before it is used.
        If primarymediaposition.mediapointer > activemediastore.stream.Length Then
            primarymediaposition.mediapointer = activemediastore.stream.Length
        End If

        ' Set now, so that if any check below fails the cursor stays at the start of the last
        ' indexed sample, and the next write overwrites that sample.
        activemediastore.position = primarymediaposition

        'Block restart from this position if the signature is invalid.
        mediastreamread = activemediastore.stream.Read(sampledata, 28, primarymediaposition.mediapointer, 0)
        If mediastreamread < 28 Then
            'Log: Could not read header for last indexed sample.
            Return
        End If

        'Create recover sample from header data. No payload.
        recoversample = atscommon.cSample.FromHeader(sampledata, False, 0)
        If recoversample Is Nothing Then
            'Log: Unsupported sampletype.
            Return
        End If
        ' The header must carry the device id and timestamp from the index entry. A mismatch means
        ' the bytes at that position belong to other data.
        If recoversample.deviceid <> primarydeviceid Or recoversample.absolutetimestamp <> primaryindexkey Then
            'Log: Signature of last indexed sample not valid.
            Return
        End If

        'Forward mediaposition to start of next sample.
        primarymediaposition.mediapointer += recoversample.specialdatasize

        If primarymediaposition.mediapointer > activemediastore.stream.Length Then
            primarymediaposition.mediapointer = activemediastore.stream.Length
        End If
        activemediastore.position = primarymediaposition
        'Log: Successfully recovered from last indexed sample.

    End Sub

    ''' <summary>
    ''' Commits every device's tracked atom size through query 1020 and closes its live index
    ''' stream; the other context fields are left unchanged.
    ''' </summary>
    Private Sub closeatomfiles()
        Dim deviceid As Integer

        For deviceid = 1 To 400
            If Not Me.devicecontext(deviceid) Is Nothing Then
                If Me.devicecontext(deviceid).trackatomid > 0 Then
                    Me.recorddata.RunOnce(1020, Me.devicecontext(deviceid).trackatomsize, Me.devicecontext(deviceid).trackatomid, deviceid)
                End If
                If Not Me.devicecontext(deviceid).atomstream Is Nothing Then
                    Me.safefileclose(Me.devicecontext(deviceid).atomstream)
                    Me.devicecontext(deviceid).atomstream = Nothing
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Detaches freespacehandler before closing the stream. activemediastore itself stays set, so
    ''' each caller decides whether the store is gone.
    ''' </summary>
    Private Sub closemediastore()
        If Not activemediastore Is Nothing Then
            RemoveHandler activemediastore.stream.FreeSpace, AddressOf Me.freespacehandler
            activemediastore.stream.Close()
        End If
    End Sub

    Private Sub openstoretimercallback(ByVal state As Object)
        If sharedmutex.TryEnter = False Then
            Return
        End If

        mediahandle.WaitOne()
        If Me.removeflag = True Then
            Call mediahandle.Set()
            sharedmutex.Leave()
            Return
        End If

        Dim retval As Integer = openmediastorecore(tempstore.path, tempstore.size, tempstore.limit, tempstore.encrypt)
        If retval < 0 Then
            ' The one-shot timer is re-armed only on failure; after a success it stays idle.
            openstoretimer.Change(OPENSTOREINTERVAL, System.Threading.Timeout.Infinite)
            ' Counter trace: failed retries one to three raise the counter to 3. The fourth failed
            ' retry, about 240 s after OpenMediaStore, fires code 0, and the counter then stops at
            ' 4, so this path never fires again.
            If Me.tempcounter = 3 Then
                firediskstatus(globalid, Me.recordinfopath, 0)
            End If
            If Me.tempcounter <= 3 Then
                Me.tempcounter = Me.tempcounter + 1
            End If
        End If
        mediahandle.Set()

        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Tells whether requiredbytes starting at mediaposition still hold ring data. In the current
    ''' cycle they must end at or before the write cursor; one cycle back they must start more than
    ''' SECTORRESERVESIZE beyond it; anything older fails. With the cursor at (5, 1,000,000), (5,
    ''' 999,990) for 28 bytes fails, (4, 1,020,000) fails and (4, 1,040,000) passes. Callers hold
    ''' mediahandle.
    ''' </summary>
    Private Function ismediapositionvalidcore(ByVal mediaposition As sMediaPosition, ByVal requiredbytes As Integer) As Boolean
        If activemediastore Is Nothing Then
            Return False
        End If

        If activemediastore.position.mediacycle = mediaposition.mediacycle Then
            'The same cycle.
            If mediaposition.mediapointer > activemediastore.position.mediapointer - requiredbytes Then
                Return False
            End If
            Return True

        ElseIf activemediastore.position.mediacycle = mediaposition.mediacycle + 1 Then
            'A cycle behind.
            If mediaposition.mediapointer <= activemediastore.position.mediapointer + SECTORRESERVESIZE Then
                Return False
            End If
            Return True

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Timelapse preview. For each point firststamp, firststamp + step and so on below laststamp,
    ''' it finds the first indexed sample at or after the point and sends that sample's key frame
    ''' with the header timestamp replaced by the found sample's time. Points with no sample inside
    ''' their step are skipped, and the run ends with an empty sample.
    ''' </summary>
    Private Sub loadpreviewthreadwork(ByVal state As Object)
        Dim clientcontext As Short
        Dim deviceid As Short
        Dim firststamp As Long
        Dim laststamp As Long
        Dim timeresolution As Long
        Dim mediasender As cMediaSender
        Dim recentstoragedatestamp As Integer

        'Buffer to prefetch samples in order to safely release the mediastore handle when dispatching samples.
        Dim mediasendersample(27) As Byte
        Dim mediastreamread As Integer

        Dim pathatomid As Integer
        Dim pathatom As String
        Dim context As cDevice
        Dim filesystemobject As FileStream
        Dim isdisposable As Boolean    'Assume shared atomstream instead of standalone.
        Dim atomfilesize As Long
        Dim pathatommem() As Byte
        Dim memorystreamposition As Long

        Dim targetkeymediaposition As sMediaPosition
        Dim targetmediaposition As sMediaPosition
        Dim targetstamp As Long
        Dim targetkeystamp As Long
        Dim targetindex As Long
        Dim targetsample As cSample
        Dim samplestamp As Long
        Dim tempsampledeltatime As Long

        clientcontext = state(0)
        deviceid = state(1)
        firststamp = state(2)
        laststamp = state(3)
        ' Converts seconds to ticks: 900 s gives 9,000,000,000 ticks, which is also the distance
        ' between preview points.
        timeresolution = CLng(state(4)) * INVALIDATEINTERVAL3
        mediasender = state(5)
        recentstoragedatestamp = CType(state(6), Integer)

        If Me.sharedmutex.TryEnter = False Then
            Return
        End If

        ' A recentstoragedatestamp of N restricts reads to the period from local midnight N days
        ' ago onward. N = 7 moves an earlier firststamp up to midnight seven days before today. An
        ' empty range goes straight to the end sample.
        If recentstoragedatestamp > 0 Then
            Dim currentdate As Date = Now
            Dim nowonlydate As New Date(currentdate.Year, currentdate.Month, currentdate.Day)
            Dim alloweddatestampformat As Date = nowonlydate.AddDays(-recentstoragedatestamp)
            Dim alloweddatestamp As Long = alloweddatestampformat.ToUniversalTime.ToFileTimeUtc

            If firststamp < alloweddatestamp Then
                firststamp = alloweddatestamp

                'Check if firststamp is bigger than laststamp.
                'Illegal daterange.
                If firststamp >= laststamp Then
                    GoTo SENDENDSAMPLE
                End If

            End If
        End If

        tempsampledeltatime = firststamp

        Do
            ' One sharedmutex entry per preview point, released at Label_nextsample. The entry
            ' taken above is released after the end sample.
            If Me.sharedmutex.TryEnter = False Then
                Exit Do
            End If
            ' Waits at most 400 ms while the limiter is on, which slows the preview without
            ' stalling it for good.
            Me.readlimiterhandle.WaitOne(READLIMITINTERVAL, False)

            ' Each preview point starts its search in the atom that contains it.
            pathatomid = CInt(Int(tempsampledeltatime / ATOMDIVISOR))
            context = getdevicecontext(deviceid)

            Do
                mediahandle.WaitOne()

                'Check if recordstore still active.
                If activemediastore Is Nothing Then
                    mediahandle.Set()
                    sharedmutex.Leave()
                    GoTo SENDENDSAMPLE
                End If

                'Initialize filehandle.
                isdisposable = False
                filesystemobject = Nothing
                ' The live atom is read through the recorder's own stream, and isdisposable stays
                ' False so that stream is never closed here.
                If pathatomid = context.atomid Then    'The atom is the last one in the record store, use the shared atomstream.
                    filesystemobject = context.atomstream
                End If

                If filesystemobject Is Nothing Then
                    pathatom = getpathforatom(pathatomid, deviceid)
                    ' A missing atom is skipped only while the atom containing point + step lies
                    ' further on; otherwise this preview point itself is skipped.
                    If File.Exists(pathatom) = False AndAlso Int((tempsampledeltatime + timeresolution) / ATOMDIVISOR) > pathatomid Then
                        mediahandle.Set()
                        pathatomid = pathatomid + 1
                        Continue Do
                    End If
                    If File.Exists(pathatom) Then
                        Try
                            filesystemobject = New FileStream(pathatom, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                        Catch ex As Exception
                            mediahandle.Set()
                            GoTo Label_nextsample
                        End Try
                    Else
                        mediahandle.Set()
                        GoTo Label_nextsample
                    End If
                    isdisposable = True
                End If
                Try
                    atomfilesize = filesystemobject.Length
                Catch ex As Exception
                    atomfilesize = 0
                End Try

                ' An empty or torn index skips only this preview point, not the whole preview.
                If atomfilesize = 0 Then
                    If isdisposable = True Then
                        safefileclose(filesystemobject)
                    End If
                    mediahandle.Set()
                    GoTo Label_nextsample
                End If
                If atomfilesize Mod SAMPLEINDEXSIZE <> 0 Then
                    If isdisposable Then
                        safefileclose(filesystemobject)
                    End If
                    mediahandle.Set()
                    GoTo Label_nextsample
                End If

                targetmediaposition.mediacycle = 0
                memorystreamposition = 0
                ' The whole index is loaded into memory; CInt limits an atom file to the Integer
                ' range.
                ReDim pathatommem(CInt(atomfilesize - 1))

                If saferead(filesystemobject, memorystreamposition, atomfilesize, pathatommem, 0) < atomfilesize Then
                    If isdisposable = True Then
                        safefileclose(filesystemobject)
                    End If
                    mediahandle.Set()
                    GoTo Label_nextsample
                End If

                If isdisposable = True Then
                    safefileclose(filesystemobject)
                End If

                'Perform index binary search.
                binarytimesearchstep(pathatommem, 0, atomfilesize / SAMPLEINDEXSIZE - 1, tempsampledeltatime, True, targetmediaposition, targetstamp, targetkeymediaposition, targetkeystamp, targetindex)

                ' The forward search finds the first entry at or after the point. A cycle of 0
                ' means this atom has none, and the next atom is tried only while it still starts
                ' inside the step.
                If targetmediaposition.mediacycle <> 0 Then
                    'Computed start index found.
                    Exit Do
                End If

                If (pathatomid + 1) * ATOMDIVISOR >= tempsampledeltatime + timeresolution Then
                    mediahandle.Set()
                    GoTo Label_nextsample
                End If

                mediahandle.Set()
                pathatomid = pathatomid + 1
            Loop

            ' A hit at or after laststamp ends the preview.
            If targetstamp >= laststamp Then
                mediahandle.Set()
                sharedmutex.Leave()
                Exit Do
            End If

            ' A hit beyond the current step belongs to a later point, so nothing is sent for this
            ' one.
            If targetstamp >= tempsampledeltatime + timeresolution Then
                'A sample was not found within the interval but further ahead in time.
                mediahandle.Set()
                GoTo Label_nextsample
            End If

            If targetkeymediaposition.mediacycle = 0 Then    'No key frame found.
                mediahandle.Set()
                GoTo Label_nextsample
            End If

            'Use key, start at key.
            samplestamp = targetstamp
            ' The key frame is sent so the client can decode it, while samplestamp keeps the found
            ' sample's time for the header rewrite below.
            targetmediaposition = targetkeymediaposition
            targetstamp = targetkeystamp
            ' 28 bytes is the header length read below.
            If ismediapositionvalidcore(targetmediaposition, 28) = False Then
                'Log: MediaposReadError 6.
                mediahandle.Set()
                GoTo Label_nextsample
            End If
            mediastreamread = activemediastore.stream.Read(mediasendersample, 28, targetmediaposition.mediapointer, 0)
            If mediastreamread < 28 Then
                'Log: MediaposReadError 7.
                mediahandle.Set()
                GoTo Label_nextsample
            End If

            targetsample = cSample.FromHeader(mediasendersample, True, 0)
            If targetsample Is Nothing Then
                'Log: Can not parse sample
                mediahandle.Set()
                GoTo Label_nextsample
            End If

            ' Signature check: the header must name this device and carry the key timestamp from
            ' the index; otherwise the ring has reused that position.
            If (targetsample.deviceid <> deviceid) Or (targetsample.absolutetimestamp <> targetstamp) Then
                'Log: SignatureError 8.
                mediahandle.Set()
                GoTo Label_nextsample
            End If

            'Append extra bytes for frame payload.
            If ismediapositionvalidcore(targetmediaposition, targetsample.specialdatasize - 28) = False Then
                'Log: MediaposReadError 10
                mediahandle.Set()
                GoTo Label_nextsample
            End If

            'Read from disk.
            mediastreamread = activemediastore.stream.Read(targetsample.samplebuffer, targetsample.specialdatasize - 28, targetmediaposition.mediapointer, 28)
            ' The lock is released before SendSample, so a slow client does not hold up the
            ' recorder.
            mediahandle.Set()

            If mediastreamread < targetsample.specialdatasize - 28 Then
                'Log: SignatureError 11
                GoTo Label_nextsample
            End If
            If mediasender.Connected = False Then
                Me.sharedmutex.Leave()
                Exit Do
            End If

            'Send sample with the timestamp of the located sample.
            System.Buffer.BlockCopy(BitConverter.GetBytes(samplestamp), 0, mediasendersample, 6, 8)
            System.Buffer.BlockCopy(mediasendersample, 0, targetsample.samplebuffer, 0, 28)
            mediasender.SendSample(targetsample)

Label_nextsample:
            ' Each point advances by exactly one step, whether or not a sample was sent.
            tempsampledeltatime += timeresolution

            If tempsampledeltatime >= laststamp Then
                Me.sharedmutex.Leave()
                Exit Do
            End If
            Me.sharedmutex.Leave()

        Loop

SENDENDSAMPLE:
        'Inform the receiver that the last sample has been sent.
        'Some APIs expects an empty sample to proceed to the next stage.
        mediasender.SendSample(cSample.Zero())

        ' Releases the entry taken at the top; a failed TryEnter there returned before reaching
        ' this line.
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Serves one seek. It loads the atom index for the requested time from the live stream, the
    ''' cache or the file, binary-searches it in the requested direction, picks the sample by
    ''' optimize mode and by the per-sender history in mediasender's user fields, verifies and sends
    ''' it, and may then push following audio. userint1 and userlong1 hold the last sent atom and
    ''' index, userlong2 and userlong3 its store position, userbool1 whether it was forced, and
    ''' userlong4 and userlong5 the audio cursor.
    ''' </summary>
    Private Sub loadsamplethreadwork(ByVal state As Object)
        Dim samplecontext As cSampleParams = DirectCast(state, cSampleParams)
        Dim sendloadaudioflag As Boolean
        Dim videoskip As Integer
        Dim difference As Long
        Dim previouskeyposition As sMediaPosition
        Dim previouskeytimestamp As Long
        Dim previousposition As sMediaPosition
        Dim previoustimestamp As Long
        Dim optimizeflag As Boolean
        Dim isdisposable As Boolean
        Dim currentindex As Long
        Dim targetkeycandidate As sMediaPosition
        Dim targetkeycandidatetimestamp As Long
        Dim targetcandidate As sMediaPosition
        Dim keyretry As Boolean
        Dim atomstepped As Boolean
        Dim targetcandidatetimestamp As Long
        Dim storeatomid As Integer
        Dim storeindex As Long
        Dim storecycle As Long
        Dim storepointer As Long

        Dim cacheentry As cAtomCache
        Dim cacheable As Boolean
        Dim atombuffer() As Byte
        Dim memorystreamposition As Long
        Dim comparison As Integer
        Dim context As cDevice
        Dim sequential As Boolean
        Dim invalidateinterval As Long
        Dim previousindex As Long
        Dim previousoffset As Long
        Dim literalsample As cSample
        Dim sampleheader(27) As Byte
        Dim readresult As Integer
        Dim sendreturnvalue As Integer
        Dim pathatom As String
        Dim pathatomid As Integer
        Dim atomfilesystemobject As FileStream
        Dim atomfilesize As Long
        Dim lastsentposition As sMediaPosition
        Dim forward As Boolean

        Dim clientcontext As Short = samplecontext.clientcontext
        Dim deviceid As Short = samplecontext.deviceid
        Dim timestamp As Long = samplecontext.timestamp
        Dim mediasender As cMediaSender = samplecontext.mediasender
        Dim mediasendercontext As Integer = samplecontext.mediasendercontext
        Dim surrogatekey As Integer = mediasendercontext

        'Use the shared mutex or leave the dictionary object unmodified
        If Me.sharedmutex.TryEnter = False Then
            ' Even without the mutex, the reservation made by LoadSample is undone here; otherwise
            ' the sender context would stay blocked.
            Me.loadsampledictionaryhandle.WaitOne()
            Me.loadsamplekeydictionary.Remove(surrogatekey)
            Me.loadsamplethreadingcounter = Me.loadsamplethreadingcounter - 1
            Me.loadsampledictionaryhandle.Set()
            Return
        End If

        'Check if read limit has been exceeded.
        If Me.readlimiterhandle.WaitOne(0, False) = False Then
            ' While throttled, a shared counter lets only every sixth request through: requests
            ' one to five exit, and the sixth resets the counter and proceeds.
            Me.readsamplehandle.WaitOne()
            Me.samplecount = Me.samplecount + 1
            If Me.samplecount = READLIMITSAMPLECOUNT Then
                Me.samplecount = 0
            Else
                Me.readsamplehandle.Set()
                GoTo exitloadsample
            End If
            Me.readsamplehandle.Set()
        End If

        ' mediahandle is held from here through the search and the reads, and released on each
        ' exit path before the send.
        mediahandle.WaitOne()
        If Me.activemediastore Is Nothing Then
            'recordstorenotfound
            mediahandle.Set()
            GoTo exitloadsample
        End If

        Do
            ' The search starts in the atom that contains the requested time; forcing may step
            ' once to the neighbour in the search direction.
            pathatomid = CInt(Int(timestamp / ATOMDIVISOR))
            context = getdevicecontext(deviceid)

            Do
                'Feed with atom stream data.
                isdisposable = False
                cacheable = True
                ' The live atom is read through the recorder's stream and is never cached, because
                ' it is still growing.
                If pathatomid = context.atomid Then    'The atom is the last one in the record store, use the shared atomstream.
                    atomfilesystemobject = context.atomstream
                    cacheable = False
                Else
                    atomfilesystemobject = Nothing
                End If
                cacheentry = Nothing

                If atomfilesystemobject Is Nothing Then
                    'Path to atom.
                    pathatom = getpathforatom(pathatomid, deviceid)

                    If File.Exists(pathatom) = False Then
                        mediahandle.Set()
                        GoTo exitloadsample
                    End If

                    ' Closed atoms come from the cache when a valid entry exists; otherwise the
                    ' file is read and cached below.
                    cacheentry = Me.atomcacheengine.GetAtom(deviceid, pathatomid)
                    If cacheentry Is Nothing OrElse cacheentry.invalid = True Then
                        cacheentry = Nothing
                        Try
                            'Load atom to ram.
                            atomfilesystemobject = New System.IO.FileStream(pathatom, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                        Catch ex As Exception
                            mediahandle.Set()
                            GoTo exitloadsample
                        End Try
                        isdisposable = True
                    End If
                End If

                If Not cacheentry Is Nothing Then
                    atomfilesize = cacheentry.size
                    atombuffer = cacheentry.index
                Else
                    Try
                        atomfilesize = atomfilesystemobject.Length
                    Catch ex As Exception
                        atomfilesize = 0
                    End Try

                    If atomfilesize = 0 Then
                        If isdisposable Then
                            safefileclose(atomfilesystemobject)
                        End If
                        mediahandle.Set()
                        GoTo exitloadsample
                    End If
                    If atomfilesize Mod SAMPLEINDEXSIZE <> 0 Then
                        If isdisposable Then
                            safefileclose(atomfilesystemobject)
                        End If
                        mediahandle.Set()
                        GoTo exitloadsample
                    End If

                    memorystreamposition = 0
                    ReDim atombuffer(CInt(atomfilesize - 1))

                    If saferead(atomfilesystemobject, memorystreamposition, atomfilesize, atombuffer, 0) < atomfilesize Then
                        'readerror
                        If isdisposable Then
                            safefileclose(atomfilesystemobject)
                        End If
                        mediahandle.Set()
                        GoTo exitloadsample
                    End If

                    'Update the cache entry
                    If isdisposable And cacheable Then
                        ' Only atoms read from their own file are cached, never the live stream.
                        Call atomcacheengine.CacheAtom(deviceid, pathatomid, CInt(atomfilesize), atombuffer)
                    End If
                End If

                If isdisposable Then
                    safefileclose(atomfilesystemobject)
                End If

                'Check optimizer.
                If samplecontext.optionforcesample = False Then
                    ' A SAMPLE request in the same atom as the previous send (userint1), with the
                    ' optimizer not switched off, enables the next-index shortcut below.
                    If (samplecontext.optimizelow = mediaoptimizelow.SAMPLE) And (mediasender.userint1 = pathatomid) And (samplecontext.optionoptimizeroff = False) Then
                        optimizeflag = True
                    End If
                ElseIf Not mediasender.userbool1 Then
                    'Optimizations can not be performed with this option activated.
                    samplecontext.optimizelow = mediaoptimizelow.ATOMOPTIMIZED
                End If

                ' Records whether this request forced a sample; it is saved to userbool1 after a
                ' successful send. A forced request after an unforced one switches to
                ' ATOMOPTIMIZED, while one after another forced request keeps its mode.
                forward = samplecontext.optionforcesample

                'Current targetpointer.
                binarytimesearchstep(atombuffer, 0, atomfilesize / SAMPLEINDEXSIZE - 1, timestamp, samplecontext.direction, targetcandidate, targetcandidatetimestamp, targetkeycandidate, targetkeycandidatetimestamp, currentindex)

                'Fetch the sample that follows the previously sent one.
                previousindex = mediasender.userlong1
                ' userlong1 is the index of the last sent entry. The entry right after it is
                ' parsed when it lies inside the file; for example, last index 9 gives offset 10 ×
                ' 42 = 420.
                If optimizeflag And previousindex > -1 Then
                    previousindex = previousindex + 1
                    previousoffset = previousindex * SAMPLEINDEXSIZE
                    If previousoffset < atomfilesize Then
                        parsesampleindex(atombuffer, CInt(previousoffset), previoustimestamp, previousposition, previouskeyposition, previouskeytimestamp)
                    End If
                End If

                ' Allows one non-audio sample between audio samples in loadaudio.
                videoskip = 1
                If targetcandidate.mediacycle <> 0 Then
                    Exit Do
                End If

                ' Without forcing, an empty search ends the request, although audio may still
                ' follow. With forcing, the neighbouring atom is tried once, and not after a key
                ' retry.
                If Not (samplecontext.optionforcesample And Not atomstepped And Not keyretry) Then
                    sendloadaudioflag = True
                    mediahandle.Set()
                    GoTo exitloadsample
                End If

                'Step once to the neighbouring atom.
                atomstepped = True
                pathatomid = pathatomid + mCommon.mIfI(samplecontext.direction, 1, -1)
            Loop

            ' An entry without a usable key frame cannot be decoded from, so nothing is sent.
            If targetkeycandidate.mediacycle = 0 Then
                sendloadaudioflag = True
                mediahandle.Set()
                GoTo exitloadsample
            End If

            ' A forced request in a mode above SAMPLE whose target is not a key frame repeats the
            ' search once at the key frame's timestamp.
            If samplecontext.optionforcesample = False OrElse samplecontext.optimizelow <= mediaoptimizelow.SAMPLE OrElse targetcandidate.CompareTo(targetkeycandidate) = 0 OrElse keyretry Then
                Exit Do
            End If

            'Retry at the key frame.
            keyretry = True
            timestamp = targetkeycandidatetimestamp
        Loop

        ' The distance limit is 60 s for video requests and 4 s for audio-only ones. It is
        ' measured against the requested time, which a key retry may have changed, and it is not
        ' applied when forcing.
        If Not samplecontext.audioflag Then
            invalidateinterval = INVALIDATEINTERVAL1
        Else
            invalidateinterval = INVALIDATEINTERVAL2
        End If

        'Check if the candidate is too far away in time.
        If samplecontext.optionforcesample = False Then
            If samplecontext.direction = False Then
                If timestamp - targetcandidatetimestamp >= invalidateinterval Then
                    sendloadaudioflag = True
                    mediahandle.Set()
                    GoTo exitloadsample
                End If
            Else
                If targetcandidatetimestamp - timestamp >= invalidateinterval Then
                    sendloadaudioflag = True
                    mediahandle.Set()
                    GoTo exitloadsample
                End If
            End If
        End If

        ' Optimizer shortcut: the entry right after the last sent one replaces the search result
        ' when it is still in the ring, earlier than the result, and stamped later than one second
        ' before the requested time. Playback then advances one sample at a time instead of
        ' jumping.
        If optimizeflag AndAlso previousposition.mediacycle > 0 AndAlso Me.ismediapositionvalidcore(previousposition, 28) AndAlso previousposition.CompareTo(targetcandidate) < 0 AndAlso timestamp - previoustimestamp < INVALIDATEINTERVAL3 Then
            targetcandidate = previousposition
            targetcandidatetimestamp = previoustimestamp
            targetkeycandidate = previouskeyposition
            targetkeycandidatetimestamp = previouskeytimestamp
            currentindex = previousindex
        End If

        Select Case samplecontext.optimizelow
            Case mediaoptimizelow.SAMPLE
                ' SAMPLE mode: a key-frame target is sent unless it is the sample last sent, whose
                ' position is kept in userlong2 and userlong3.
                If targetcandidate.CompareTo(targetkeycandidate) = 0 Then
                    storeatomid = pathatomid
                    storeindex = currentindex
                    storecycle = targetcandidate.mediacycle
                    storepointer = targetcandidate.mediapointer

                    If storecycle = mediasender.userlong2 AndAlso storepointer = mediasender.userlong3 Then
                        sendloadaudioflag = True
                        mediahandle.Set()
                        GoTo exitloadsample
                    End If
                Else
                    'Check difference in index between stored one and current one.
                    'If there is only one sample between then the difference is 1.
                    sequential = Me.getindexdifference(deviceid, _
                     mediasender.userint1, _
                     mediasender.userlong1, _
                     pathatomid, _
                     currentindex, _
                     difference)

                    ' A delta frame is sent only when it is exactly the next entry after the last
                    ' sent one. Otherwise the key frame is used instead, and it is dropped if it
                    ' is not newer than the last sent position.
                    If sequential AndAlso difference = 1 Then
                        storeatomid = pathatomid
                        storeindex = currentindex
                    Else
                        targetcandidate = targetkeycandidate
                        targetcandidatetimestamp = targetkeycandidatetimestamp
                        ' Storing atom 0 makes getindexdifference return False on the next
                        ' request, so later deltas fall back to this key again until a key frame
                        ' is itself the target.
                        storeatomid = 0
                        storeindex = 0
                        If Me.ismediapositionvalidcore(targetcandidate, 28) = False Then
                            mediahandle.Set()
                            GoTo exitloadsample
                        End If

                        lastsentposition.mediacycle = mediasender.userlong2
                        lastsentposition.mediapointer = mediasender.userlong3
                        comparison = targetcandidate.CompareTo(lastsentposition)
                        If comparison <= 0 Then    'Former or equal.
                            sendloadaudioflag = True
                            mediahandle.Set()
                            GoTo exitloadsample
                        End If
                    End If
                    storecycle = targetcandidate.mediacycle
                    storepointer = targetcandidate.mediapointer
                End If
            Case mediaoptimizelow.ONLYKEYFRAME
                ' ONLYKEYFRAME always sends the key frame and skips it when it equals the last
                ' sent one.
                If targetcandidate.CompareTo(targetkeycandidate) <> 0 Then
                    targetcandidate = targetkeycandidate
                    targetcandidatetimestamp = targetkeycandidatetimestamp
                    storeatomid = 0
                    storeindex = 0
                    If Me.ismediapositionvalidcore(targetcandidate, 28) = False Then
                        mediahandle.Set()
                        GoTo exitloadsample
                    End If
                Else
                    storeatomid = pathatomid
                    storeindex = currentindex
                End If
                storecycle = targetcandidate.mediacycle
                storepointer = targetcandidate.mediapointer
                If storecycle = mediasender.userlong2 AndAlso storepointer = mediasender.userlong3 Then
                    mediahandle.Set()
                    GoTo exitloadsample
                End If
            Case mediaoptimizelow.ATOMOPTIMIZED
                ' ATOMOPTIMIZED always sends the key frame, with no duplicate check.
                If targetcandidate.CompareTo(targetkeycandidate) <> 0 Then
                    targetcandidate = targetkeycandidate
                    targetcandidatetimestamp = targetkeycandidatetimestamp
                    storeatomid = 0
                    storeindex = 0
                    If Me.ismediapositionvalidcore(targetcandidate, 28) = False Then
                        mediahandle.Set()
                        GoTo exitloadsample
                    End If
                Else
                    storeatomid = pathatomid
                    storeindex = currentindex
                End If
                storecycle = targetcandidate.mediacycle
                storepointer = targetcandidate.mediapointer
        End Select

        'Perform peek at sample.
        readresult = activemediastore.stream.Read(sampleheader, 28, targetcandidate.mediapointer, 0)
        ' The header is read first to learn specialdatasize, the sample length including the
        ' header. The payload read below uses the same cursor variable and fills the buffer from
        ' offset 28.
        If readresult < 28 Then
            mediahandle.Set()
            GoTo exitloadsample
        End If

        literalsample = cSample.FromHeader(sampleheader, True, 0)
        If literalsample Is Nothing Then
            mediahandle.Set()
            GoTo exitloadsample
        End If
        ' Signature check against the device and the index timestamp, as in the other readers.
        If (literalsample.deviceid <> deviceid) Or (literalsample.absolutetimestamp <> targetcandidatetimestamp) Then
            mediahandle.Set()
            GoTo exitloadsample
        End If

        If Me.ismediapositionvalidcore(targetcandidate, literalsample.specialdatasize - 28) = False Then
            mediahandle.Set()
            GoTo exitloadsample
        End If

        readresult = activemediastore.stream.Read(literalsample.samplebuffer, literalsample.specialdatasize - 28, targetcandidate.mediapointer, 28)
        ' Released before sending; the remaining work uses local buffers only.
        mediahandle.Set()
        If readresult < literalsample.specialdatasize - 28 Then
            GoTo exitloadsample
        End If

        'Send sample.
        System.Buffer.BlockCopy(sampleheader, 0, literalsample.samplebuffer, 0, 28)
        sendreturnvalue = mediasender.SendSample(literalsample)
        ' Sender state changes only after a successful send, so the next request starts from the
        ' last sample the client actually received. userlong4 and userlong5 take this sample's
        ' cursor only when no audio position is held yet.
        If sendreturnvalue = 0 Then
            mediasender.userint1 = storeatomid
            mediasender.userbool1 = forward
            mediasender.userlong1 = storeindex
            mediasender.userlong2 = storecycle
            mediasender.userlong3 = storepointer
            If samplecontext.audioflag AndAlso mediasender.userlong4 = 0 Then
                mediasender.userlong4 = targetcandidate.mediacycle
                mediasender.userlong5 = targetcandidate.mediapointer
            End If
        End If

        ' Audio follows the sent sample. The exitloadsample block also runs loadaudio when the
        ' video step ended early with sendloadaudioflag set, so audio keeps flowing when no new
        ' video is due.
        If samplecontext.audioflag Then
            Me.loadaudio(mediasender, deviceid, timestamp, videoskip)
        End If

exitloadsample:
        If samplecontext.audioflag And sendloadaudioflag Then
            Me.loadaudio(mediasender, deviceid, timestamp, videoskip)
        End If

        ' Every path, including the early exits, releases the reservation and the mutex here.
        Me.loadsampledictionaryhandle.WaitOne()
        Me.loadsamplekeydictionary.Remove(surrogatekey)
        Me.loadsamplethreadingcounter = Me.loadsamplethreadingcounter - 1
        Me.loadsampledictionaryhandle.Set()
        Me.sharedmutex.Leave()
    End Sub

    'Acquires mediahandle itself for each read.
    Private Sub loadaudio(ByVal mediasender As cMediaSender, ByVal deviceid As Short, ByVal timestamp As Long, ByVal videoskip As Integer)
        Dim audioattempts As Integer
        Dim totalread As Integer
        Dim audiosendback As Integer
        Dim counter As Integer

        Dim sampleprefetch(27) As Byte
        Dim sampleheader(SUFFIXSIZE - 1) As Byte
        Dim sampleheaderread As Integer
        Dim readposition As sMediaPosition
        Dim suffixmediapos As sMediaPosition
        Dim suffixtimestamp As Long
        Dim audiostream As cSample

        audioattempts = 0

        For counter = 0 To LOADAUDIOSAMPLES - 1
            readposition.mediacycle = mediasender.userlong4
            readposition.mediapointer = mediasender.userlong5

            mediahandle.WaitOne()
            ' The cursor points at a suffix slot, so 24 readable bytes are required.
            If ismediapositionvalidcore(readposition, SUFFIXSIZE) = False Then
                'Log: Audioheaderread ahead of current write pointer
                mediahandle.Set()
                Exit For
            End If
            sampleheaderread = activemediastore.stream.Read(sampleheader, SUFFIXSIZE, readposition.mediapointer, 0)
            If sampleheaderread < SUFFIXSIZE Then
                mediahandle.Set()
                Exit For
            End If

            'Suffix points to the next sample.
            suffixmediapos.mediacycle = BitConverter.ToInt64(sampleheader, 0)
            suffixmediapos.mediapointer = BitConverter.ToInt64(sampleheader, 8)
            suffixtimestamp = BitConverter.ToInt64(sampleheader, 16)

            ' Zeros mean no successor has been linked yet, as for the newest sample of a device.
            If (suffixmediapos.mediacycle = 0) Or (suffixtimestamp = 0) Then
                mediahandle.Set()
                Exit For
            End If

            If ismediapositionvalidcore(suffixmediapos, 28) = False Then
                mediahandle.Set()
                Exit For
            End If

            sampleheaderread = activemediastore.stream.Read(sampleprefetch, 28, suffixmediapos.mediapointer, 0)
            If sampleheaderread < 28 Then
                mediahandle.Set()
                Exit For
            End If

            audiostream = cSample.FromHeader(sampleprefetch, True, 0)
            If audiostream Is Nothing Then
                mediahandle.Set()
                Exit For
            End If

            If audiostream.deviceid <> deviceid Or audiostream.absolutetimestamp <> suffixtimestamp Then
                mediahandle.Set()
                Exit For
            End If

            ' Non-audio samples are stepped over up to videoskip times. The cursor then moves to
            ' suffixmediapos.mediapointer + specialdatasize - 28, the value the audio branch
            ' reaches after reading a sample's header and payload.
            If audiostream.mediatype <> MediaTypeEnum.AUDIO Then
                'Skip videosample.
                audioattempts += 1
                If audioattempts <= videoskip Then
                    mediasender.userlong4 = suffixmediapos.mediacycle
                    mediasender.userlong5 = suffixmediapos.mediapointer + audiostream.specialdatasize - 28
                    mediahandle.Set()
                    Continue For
                End If
                mediahandle.Set()
                Exit For
            End If

            ' Keeps audio from running ahead of the request: with a request at time T, a sample
            ' stamped T + 1.6 s stops the loop.
            If suffixtimestamp > timestamp + LOADAUDIOLIMIT Then
                'Log: Audio too far ahead.
                mediahandle.Set()
                Exit For
            End If

            If ismediapositionvalidcore(suffixmediapos, audiostream.specialdatasize - 28) = False Then
                mediahandle.Set()
                Exit For
            End If

            totalread = activemediastore.stream.Read(audiostream.samplebuffer, audiostream.specialdatasize - 28, suffixmediapos.mediapointer, 28)
            mediahandle.Set()
            If totalread < (audiostream.specialdatasize - 28) Then
                'Log: Audio incomplete.
                Exit For
            End If
            System.Buffer.BlockCopy(sampleprefetch, 0, audiostream.samplebuffer, 0, 28)

            audiosendback = mediasender.SendSample(audiostream)
            ' The cursor advances only on a successful send, so an unsent sample is offered again
            ' next time.
            If audiosendback = 0 Then
                mediasender.userlong4 = suffixmediapos.mediacycle
                mediasender.userlong5 = suffixmediapos.mediapointer
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reports whether index atomindex2 in atomid2 follows index atomindex1 in atomid1. Within one
    ''' atom the difference is the index gap. Across consecutive atoms it is 1 only when the first
    ''' is the last entry of atomid1 and the second is entry 0 of atomid2. Every other case returns
    ''' False, including atomid1 = 0.
    ''' </summary>
    Private Function getindexdifference(ByVal deviceid As Short, _
        ByVal atomid1 As Integer, _
        ByVal atomindex1 As Long, _
        ByVal atomid2 As Integer, _
        ByVal atomindex2 As Long, _
        ByRef difference As Long) As Boolean

        Dim targetatomindex As Long    'Index of last sample in first atom.
        Dim targetstream As FileStream
        Dim targetstreamname As String
        Dim targetstreamsize As Long

        'Assert first atom.
        If atomid1 = 0 Then
            Return False
        End If
        'Assert atominsequence.
        If (atomid2 < atomid1) Or (atomid2 - atomid1 > 1) Then
            Return False
        End If
        'Handle simple case.
        If atomid1 = atomid2 Then
            difference = atomindex2 - atomindex1
            Return True
        End If

        'At this point atomid1 is guaranteed to be less than atomid2.

        If atomindex2 > 0 Then
            'AtomIndex of the first sample in atomid2 can not be above 0.
            Return False
        End If

        'Acquire last position for atomid1.
        Dim context As cDevice = getdevicecontext(deviceid)
        ' The length of atomid1 comes from the live stream while that atom is current, and from
        ' the file otherwise.
        If atomid1 = context.atomid Then
            targetstream = context.atomstream
        Else
            targetstream = Nothing
        End If
        If targetstream Is Nothing Then
            targetstreamname = getpathforatom(atomid1, deviceid)
            Dim targetstreaminfo As FileInfo
            Try
                targetstreaminfo = New FileInfo(targetstreamname)
                targetstreamsize = targetstreaminfo.Length
            Catch ex As Exception
                Return False
            End Try
        Else
            Try
                targetstreamsize = targetstream.Length
            Catch ex As Exception
                Return False
            End Try
        End If

        ' Example: a 4,200-byte index has entries 0 to 99, so only atomindex1 = 99 followed by
        ' atomindex2 = 0 in the next atom counts as difference 1.
        If targetstreamsize = 0 Then
            Return False
        End If
        If (targetstreamsize Mod SAMPLEINDEXSIZE) <> 0 Then
            Return False
        End If

        'Calculate last position.
        targetatomindex = (targetstreamsize / SAMPLEINDEXSIZE) - 1
        'Test if atomindex1 is at last position.
        If atomindex1 <> targetatomindex Then
            Return False
        End If
        difference = 1
        Return True

    End Function

    ''' <summary>
    ''' Recursive binary search over an in-memory index. Forward, it finds the first entry stamped
    ''' at or after timestamp whose sample is still in the ring. Backward, it finds the last entry
    ''' stamped at or before timestamp. The match goes to the ByRef outputs, and targetindex is its
    ''' entry number.
    ''' </summary>
    Private Sub binarytimesearchstep(ByVal indexmemorystream() As Byte, ByVal firstindex As Long, ByVal lastindex As Long, ByVal timestamp As Long, ByVal direction As Boolean, ByRef targetmediaposition As sMediaPosition, ByRef targettimestamp As Long, ByRef targetkeymediaposition As sMediaPosition, ByRef targetkeytimestamp As Long, ByRef targetindex As Long)
        Dim recurse_newfirstindex As Long
        Dim recurse_newlastindex As Long

        Dim memoryoffset As Long
        Dim computedindex As Long
        Dim selecteddrillindex As Long
        Dim validsignature As Boolean

        Dim possiblemediaposition As sMediaPosition
        Dim possiblestamp As Long

        ' Base case with at most two entries: forward tries the first and then the last, backward
        ' the reverse. If neither qualifies, the target outputs are left as they were, and callers
        ' test mediacycle = 0.
        If (lastindex - firstindex) <= 1 Then
            'Base case at lowest level.
            If direction = True Then
                selecteddrillindex = firstindex
            Else
                selecteddrillindex = lastindex
            End If

            Do
                memoryoffset = selecteddrillindex * SAMPLEINDEXSIZE
                ' parsesampleindex writes the key outputs directly, so they reflect the last entry
                ' examined even when no entry qualifies.
                parsesampleindex(indexmemorystream, memoryoffset, possiblestamp, possiblemediaposition, targetkeymediaposition, targetkeytimestamp)

                ' SAMPLEINDEXSIZE - 14 is 28, the header length. An entry whose sample the ring
                ' has overwritten never qualifies.
                validsignature = Me.ismediapositionvalidcore(possiblemediaposition, SAMPLEINDEXSIZE - 14)

                If validsignature = True Then
                    If direction = True Then
                        If possiblestamp < timestamp Then
                            validsignature = False
                        End If
                    Else
                        If possiblestamp > timestamp Then
                            validsignature = False
                        End If
                    End If
                End If

                'Solution.
                If validsignature = True Then
                    'Solved.
                    targetmediaposition = possiblemediaposition
                    targettimestamp = possiblestamp
                    targetindex = selecteddrillindex
                    Return
                End If

                'Next attempt.
                If direction = True Then
                    If selecteddrillindex = lastindex Then
                        'Not Solvable.
                        Return
                    End If
                    selecteddrillindex = lastindex
                Else
                    If selecteddrillindex = firstindex Then
                        'Not Solvable.
                        Return
                    End If
                    selecteddrillindex = firstindex
                End If

            Loop

        Else
            'Recursive case at higher levels.
            computedindex = firstindex + Int((lastindex - firstindex) / 2)
            ' Example: ten entries 0 to 9, forward, target between entries 3 and 4. Mid 4
            ' qualifies, keep [0,4]; mid 2 fails, keep [2,4]; mid 3 fails, keep [3,4]; the base
            ' case rejects 3 and returns 4.
            memoryoffset = (computedindex * SAMPLEINDEXSIZE)
            possiblemediaposition.mediacycle = BitConverter.ToInt64(indexmemorystream, memoryoffset + 8)
            possiblemediaposition.mediapointer = BitConverter.ToInt64(indexmemorystream, memoryoffset + 16)

            validsignature = Me.ismediapositionvalidcore(possiblemediaposition, SAMPLEINDEXSIZE - 14)
            If validsignature Then
                possiblestamp = BitConverter.ToInt64(indexmemorystream, memoryoffset)
                If direction = True Then
                    If possiblestamp < timestamp Then
                        validsignature = False
                    End If
                Else
                    If possiblestamp > timestamp Then
                        validsignature = False
                    End If
                End If
            End If

            ' The midpoint stays inside the kept range, so the range narrows to two entries
            ' without skipping the answer. Overwritten entries push a forward search later and a
            ' backward search earlier.
            If validsignature = True Then
                If direction = True Then
                    recurse_newfirstindex = firstindex
                    recurse_newlastindex = computedindex
                Else
                    recurse_newfirstindex = computedindex
                    recurse_newlastindex = lastindex
                End If
            Else
                If direction = True Then
                    recurse_newfirstindex = computedindex
                    recurse_newlastindex = lastindex
                Else
                    recurse_newfirstindex = firstindex
                    recurse_newlastindex = computedindex
                End If
            End If

            Call Me.binarytimesearchstep(indexmemorystream, recurse_newfirstindex, recurse_newlastindex, timestamp, direction, targetmediaposition, targettimestamp, targetkeymediaposition, targetkeytimestamp, targetindex)
        End If
    End Sub

    ''' <summary>
    ''' Range playback. It finds the first indexed sample at or after firststamp, backs up to its
    ''' key frame, then follows suffix links and sends every sample of the device in write order
    ''' until laststamp or the end of the chain, and finishes with an empty sample. Audio is
    ''' included because the walk follows the chain, not the video-only index.
    ''' </summary>
    Private Sub loadthreadwork(ByVal state As Object)
        Dim clientcontext As Short
        Dim deviceid As Short
        Dim firststamp As Long
        Dim laststamp As Long
        Dim mediasender As cMediaSender
        Dim recentstoragedatestamp As Integer
        Dim nextmediaposition As sMediaPosition
        Dim sendtimestamp As Long

        'Buffer to prefetch samples in order to safely release the mediastore handle when dispatching samples.
        Dim samplebuffer(27) As Byte
        Dim suffixbuffer(SUFFIXSIZE - 1) As Byte
        Dim mediastreamread As Integer
        Dim callreturnvalue As Boolean

        Dim pathatomid As Long
        Dim context As cDevice
        Dim targetcandidate As sMediaPosition
        Dim targetcandidatetimestamp As Long
        Dim targetkeycandidate As sMediaPosition
        Dim targetkeycandidatetimestamp As Long
        Dim targetindex As Long

        Dim pathatom As String
        Dim filesystemobject As FileStream
        Dim isdisposable As Boolean    'Assume shared atomstream instead of standalone.
        Dim atomfilesize As Long
        Dim pathatommem() As Byte
        Dim memorystreamposition As Long

        Dim targetsample As cSample

        clientcontext = state(0)
        deviceid = state(1)
        firststamp = state(2)
        laststamp = state(3)
        mediasender = state(4)
        recentstoragedatestamp = CType(state(5), Integer)

        ' On a failed entry the sender is closed instead of receiving an end sample.
        If Me.sharedmutex.TryEnter = False Then
            mediasender.Close()
            Return
        End If

        callreturnvalue = True

        If recentstoragedatestamp > 0 Then
            Dim currentdate As Date = Now
            Dim nowonlydate As New Date(currentdate.Year, currentdate.Month, currentdate.Day)
            Dim alloweddatestampformat As Date = nowonlydate.AddDays(-recentstoragedatestamp)
            Dim alloweddatestamp As Long = alloweddatestampformat.ToUniversalTime.ToFileTimeUtc

            If firststamp < alloweddatestamp Then
                firststamp = alloweddatestamp

                'Check if firststamp is bigger than laststamp.
                'Illegal daterange.
                If firststamp >= laststamp Then
                    GoTo SENDENDSAMPLE
                End If

            End If
        End If

        'Set initial pathatom.
        pathatomid = Int(firststamp / ATOMDIVISOR)
        context = getdevicecontext(deviceid)

        Do

            mediahandle.WaitOne()
            'Check if recordstore still active.
            If activemediastore Is Nothing Then
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If

            'Initialize filehandle.
            isdisposable = False
            filesystemobject = Nothing
            If pathatomid = context.atomid Then    'The atom is the last one in the record store, use the shared atomstream.
                filesystemobject = context.atomstream
            End If

            If filesystemobject Is Nothing Then
                pathatom = getpathforatom(pathatomid, deviceid)
                If File.Exists(pathatom) = False Then
                    ' Missing atoms are skipped one id at a time, until the next atom would start
                    ' at or after laststamp.
                    If (pathatomid + 1) * ATOMDIVISOR >= laststamp Then
                        mediahandle.Set()
                        GoTo SENDENDSAMPLE
                    End If
                    mediahandle.Set()
                    pathatomid = pathatomid + 1
                    Continue Do
                End If

                If File.Exists(pathatom) Then
                    Try
                        filesystemobject = New FileStream(pathatom, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Catch ex As Exception
                        mediahandle.Set()
                        GoTo SENDENDSAMPLE
                    End Try
                Else
                    mediahandle.Set()
                    GoTo SENDENDSAMPLE
                End If

                isdisposable = True
            End If
            Try
                atomfilesize = filesystemobject.Length
            Catch ex As Exception
                atomfilesize = 0
            End Try

            ' An empty or torn index ends the load instead of skipping the atom.
            If atomfilesize = 0 Then
                If isdisposable = True Then
                    safefileclose(filesystemobject)
                End If
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If
            If atomfilesize Mod SAMPLEINDEXSIZE <> 0 Then
                If isdisposable Then
                    safefileclose(filesystemobject)
                End If
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If

            memorystreamposition = 0
            ReDim pathatommem(CInt(atomfilesize - 1))

            If saferead(filesystemobject, memorystreamposition, atomfilesize, pathatommem, 0) < atomfilesize Then
                If isdisposable = True Then
                    safefileclose(filesystemobject)
                End If
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If

            If isdisposable = True Then
                safefileclose(filesystemobject)
            End If

            'Perform index binary search.
            binarytimesearchstep(pathatommem, 0, atomfilesize / SAMPLEINDEXSIZE - 1, firststamp, True, targetcandidate, targetcandidatetimestamp, targetkeycandidate, targetkeycandidatetimestamp, targetindex)

            If targetcandidate.mediacycle <> 0 Then
                'Computed start index found.
                Exit Do
            End If

            'Undefined cycle can not be returned as the first sample.
            If (pathatomid + 1) * ATOMDIVISOR >= laststamp Then
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If
            mediahandle.Set()
            pathatomid = pathatomid + 1
        Loop


        ' Nothing is streamed when the first hit lies at or after laststamp or has no key frame;
        ' the end sample is still sent.
        If targetcandidatetimestamp >= laststamp Then
            'This endstamp regards a future atomid.
            mediahandle.Set()
        ElseIf targetkeycandidate.mediacycle = 0 Then
            'No samples returned, startpoint is undefined.
            mediahandle.Set()
        Else
            mediahandle.Set()

            'Use key, start at key.
            If targetcandidate.CompareTo(targetkeycandidate) <> 0 Then
                ' Streaming starts at the key frame before firststamp so the first frames decode.
                ' sendtimestamp is the timestamp the next header must carry.
                targetcandidate = targetkeycandidate
                sendtimestamp = targetkeycandidatetimestamp
            Else
                sendtimestamp = targetcandidatetimestamp
            End If

            ' One mutex entry per sample. The loop ends on store removal, an overwritten position,
            ' a read failure, a signature mismatch, reaching laststamp, disconnection or the end
            ' of the chain.
            Do
                If Me.sharedmutex.TryEnter = False Then
                    ' A False callreturnvalue suppresses the end sample when the mutex can no
                    ' longer be entered.
                    callreturnvalue = False
                    Exit Do
                End If
                Me.readlimiterhandle.WaitOne(READLIMITINTERVAL, False)

                mediahandle.WaitOne()

                If activemediastore Is Nothing Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If
                If ismediapositionvalidcore(targetcandidate, 28) = False Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                mediastreamread = activemediastore.stream.Read(samplebuffer, 28, targetcandidate.mediapointer, 0)
                If mediastreamread < 28 Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                targetsample = cSample.FromHeader(samplebuffer, True, 0)
                If targetsample Is Nothing Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                If (targetsample.deviceid <> deviceid) Or (targetsample.absolutetimestamp <> sendtimestamp) Then
                    'Log: SignatureError.
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                If sendtimestamp >= laststamp Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                ' Header, payload and the 24-byte suffix must all still be in the ring before any
                ' of them is read.
                If ismediapositionvalidcore(targetcandidate, targetsample.specialdatasize - 28 + SUFFIXSIZE) = False Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                'Protected stream read.
                mediastreamread = activemediastore.stream.Read(targetsample.samplebuffer, targetsample.specialdatasize - 28, targetcandidate.mediapointer, 28)
                If mediastreamread < targetsample.specialdatasize - 28 Then
                    'Log: Corrupt stream or readerror.
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                ' Uses the same cursor variable as the payload read, so it picks up the suffix
                ' after the payload, which links to this device's next sample.
                mediastreamread = activemediastore.stream.Read(suffixbuffer, SUFFIXSIZE, targetcandidate.mediapointer, 0)
                If mediastreamread < SUFFIXSIZE Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                ' The lock is dropped before sending, so a slow client only delays itself.
                mediahandle.Set()
                If mediasender.Connected = False Then
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                'Send content sample.
                System.Buffer.BlockCopy(samplebuffer, 0, targetsample.samplebuffer, 0, 28)
                mediasender.SendSample(targetsample)

                'Iteration.
                nextmediaposition.mediacycle = BitConverter.ToInt64(suffixbuffer, 0)
                nextmediaposition.mediapointer = BitConverter.ToInt64(suffixbuffer, 8)
                sendtimestamp = BitConverter.ToInt64(suffixbuffer, 16)

                ' A zero in the suffix means no later sample of the device has been written yet.
                If (nextmediaposition.mediacycle = 0) Or (sendtimestamp = 0) Then
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                targetcandidate = nextmediaposition
                Me.sharedmutex.Leave()
            Loop
        End If

SENDENDSAMPLE:
        'Inform the receiver that the last sample has been sent.
        If callreturnvalue = True Then
            mediasender.SendSample(cSample.Zero())
        End If

        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Uses the same start search and suffix-chain walk as loadthreadwork, but samples pass a frame
    ''' filter and go to a cGALVEFENWriter file whose folder and name come from the task. It stops
    ''' on the same conditions, plus a write failure or low free space on the target, then closes
    ''' the file and always invokes the task callback.
    ''' </summary>
    Private Sub backupthreadwork(ByVal state As Object)
        Dim backuptask As cBackupTask
        Dim outcoder As cGALVEFENWriter
        Dim exportfolder As String = ""
        Dim exportfile As String = ""
        Dim framefilter As cFrameFilter
        Dim getnewfile As Boolean
        Dim actionresult As Integer
        Dim writeresult As Integer
        Dim actionspace As Long
        Dim context As cDevice

        Dim pathatomid As Long
        Dim targetcandidate As sMediaPosition
        Dim targetcandidatetimestamp As Long
        Dim targetkeycandidate As sMediaPosition
        Dim targetkeycandidatetimestamp As Long
        Dim targetindex As Long
        Dim nextmediaposition As sMediaPosition
        Dim sendtimestamp As Long

        Dim pathatom As String
        Dim filesystemobject As FileStream
        Dim isdisposable As Boolean    'Assume shared atomstream instead of standalone.
        Dim atomfilesize As Long
        Dim pathatommem() As Byte
        Dim memorystreamposition As Long

        Dim targetsample As cSample
        Dim sampleprefetch(27) As Byte
        Dim suffixbuffer(SUFFIXSIZE - 1) As Byte
        Dim mediastreamread As Integer

        backuptask = DirectCast(state, cBackupTask)
        outcoder = Nothing

        ' The callback is invoked even when the thread cannot start work.
        If Me.sharedmutex.TryEnter = False Then
            backuptask.InvokeCallback()
            Return
        End If

        'Set initial pathatom.
        pathatomid = Int(backuptask.firststamp / ATOMDIVISOR)
        context = getdevicecontext(backuptask.basedeviceid)

        Do

            mediahandle.WaitOne()
            'Check if recordstore still active.
            If activemediastore Is Nothing Then
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If

            'Initialize filehandle.
            isdisposable = False
            filesystemobject = Nothing
            If pathatomid = context.atomid Then    'The atom is the last one in the record store, use the shared atomstream.
                filesystemobject = context.atomstream
            End If

            If filesystemobject Is Nothing Then
                pathatom = getpathforatom(pathatomid, backuptask.basedeviceid)
                If File.Exists(pathatom) = False Then
                    If (pathatomid + 1) * ATOMDIVISOR >= backuptask.laststamp Then
                        mediahandle.Set()
                        GoTo SENDENDSAMPLE
                    End If
                    mediahandle.Set()
                    pathatomid = pathatomid + 1
                    Continue Do
                End If

                If File.Exists(pathatom) Then
                    Try
                        filesystemobject = New FileStream(pathatom, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Catch ex As Exception
                        mediahandle.Set()
                        GoTo SENDENDSAMPLE
                    End Try
                Else
                    mediahandle.Set()
                    GoTo SENDENDSAMPLE
                End If

                isdisposable = True
            End If
            Try
                atomfilesize = filesystemobject.Length
            Catch ex As Exception
                atomfilesize = 0
            End Try

            If atomfilesize = 0 Then
                If isdisposable = True Then
                    safefileclose(filesystemobject)
                End If
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If
            If atomfilesize Mod SAMPLEINDEXSIZE <> 0 Then
                If isdisposable Then
                    safefileclose(filesystemobject)
                End If
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If

            memorystreamposition = 0
            ReDim pathatommem(CInt(atomfilesize - 1))

            If saferead(filesystemobject, memorystreamposition, atomfilesize, pathatommem, 0) < atomfilesize Then
                If isdisposable = True Then
                    safefileclose(filesystemobject)
                End If
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If

            If isdisposable = True Then
                safefileclose(filesystemobject)
            End If

            'Perform index binary search.
            binarytimesearchstep(pathatommem, 0, atomfilesize / SAMPLEINDEXSIZE - 1, backuptask.firststamp, True, targetcandidate, targetcandidatetimestamp, targetkeycandidate, targetkeycandidatetimestamp, targetindex)

            If targetcandidate.mediacycle <> 0 Then
                'Computed start index found.
                Exit Do
            End If

            'Undefined cycle can not be returned as the first sample.
            If (pathatomid + 1) * ATOMDIVISOR >= backuptask.laststamp Then
                mediahandle.Set()
                GoTo SENDENDSAMPLE
            End If
            mediahandle.Set()
            pathatomid = pathatomid + 1
        Loop


        If targetcandidatetimestamp >= backuptask.laststamp Then
            'This endstamp regards a future atomid.
            mediahandle.Set()
        ElseIf targetkeycandidate.mediacycle = 0 Then
            'No samples returned, startpoint is undefined.
            mediahandle.Set()
        Else
            mediahandle.Set()

            'Use key, start at key.
            If targetcandidate.CompareTo(targetkeycandidate) <> 0 Then
                targetcandidate = targetkeycandidate
                sendtimestamp = targetkeycandidatetimestamp
            Else
                sendtimestamp = targetcandidatetimestamp
            End If

            ' Frames pass through a filter built from the task's base frame rate; rejected frames
            ' are treated as written.
            framefilter = New cFrameFilter(backuptask.baseframerate)

            Do
                If Me.sharedmutex.TryEnter = False Then
                    Exit Do
                End If
                Me.readlimiterhandle.WaitOne(READLIMITINTERVAL, False)

                mediahandle.WaitOne()

                If activemediastore Is Nothing Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If
                If ismediapositionvalidcore(targetcandidate, 28) = False Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                mediastreamread = activemediastore.stream.Read(sampleprefetch, 28, targetcandidate.mediapointer, 0)
                If mediastreamread < 28 Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                targetsample = cSample.FromHeader(sampleprefetch, True, 0)
                If targetsample Is Nothing Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                If (targetsample.deviceid <> backuptask.basedeviceid) Or (targetsample.absolutetimestamp <> sendtimestamp) Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                If sendtimestamp >= backuptask.laststamp Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                If ismediapositionvalidcore(targetcandidate, targetsample.specialdatasize - 28 + SUFFIXSIZE) = False Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                'Protected stream read.
                mediastreamread = activemediastore.stream.Read(targetsample.samplebuffer, targetsample.specialdatasize - 28, targetcandidate.mediapointer, 28)
                If mediastreamread < targetsample.specialdatasize - 28 Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                mediastreamread = activemediastore.stream.Read(suffixbuffer, SUFFIXSIZE, targetcandidate.mediapointer, 0)
                If mediastreamread < SUFFIXSIZE Then
                    mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Exit Do
                End If
                mediahandle.Set()

                System.Buffer.BlockCopy(sampleprefetch, 0, targetsample.samplebuffer, 0, 28)

                'Write to the output stream.
                If outcoder Is Nothing Then
                    getnewfile = True
                Else
                    getnewfile = False
                End If

                ' The export file is created lazily on the first sample, only after its folder
                ' exists and the target has at least 500 MiB free; failing either ends the backup.
                If getnewfile Then
                    exportfolder = backuptask.GetFolder()
                    exportfile = backuptask.GetFile()
                    outcoder = New cGALVEFENWriter(recordkey, backuptask.encryptkey)
                    actionresult = outcoder.CreateFolder(exportfolder)

                    'Disk space on network or USB devices is uncertain, check it.
                    If actionresult = 0 Then
                        actionspace = galvefenGetFreeDiskSpace(backuptask.basetargetpath)
                        If actionspace >= BACKUPDISKRESERVESIZE Then
                            actionresult = outcoder.CreateFile(exportfolder & exportfile)
                        Else
                            actionresult = -1
                        End If
                    End If

                    If actionresult < 0 Then
                        Me.sharedmutex.Leave()
                        Exit Do
                    End If
                End If

                If framefilter.Filter(targetsample) Then
                    writeresult = outcoder.WriteSample(targetsample.samplebuffer, targetsample.specialdatasize)
                Else
                    writeresult = 0
                End If

                If writeresult < 0 Then
                    'Backup aborted.
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                ' Free space on the target is checked after every sample, and the backup stops
                ' below the fixed threshold in the code.
                actionspace = galvefenGetFreeDiskSpace(backuptask.basetargetpath)
                If actionspace < 419430400 Then
                    'Backup aborted due to low disk space.
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                'Iteration.
                nextmediaposition.mediacycle = BitConverter.ToInt64(suffixbuffer, 0)
                nextmediaposition.mediapointer = BitConverter.ToInt64(suffixbuffer, 8)
                sendtimestamp = BitConverter.ToInt64(suffixbuffer, 16)

                If (nextmediaposition.mediacycle = 0) Or (sendtimestamp = 0) Then
                    Me.sharedmutex.Leave()
                    Exit Do
                End If

                targetcandidate = nextmediaposition
                Me.sharedmutex.Leave()
            Loop
        End If

SENDENDSAMPLE:
        ' The file is closed only when it was created successfully.
        If Not outcoder Is Nothing And actionresult = 0 Then
            outcoder.CloseFile()
        End If
        backuptask.InvokeCallback()
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Called by the recorder after each sample, written or discarded. It removes the head from the
    ''' FIFO, releases the read limiter below the low mark, and when the queue empties stops waking
    ''' the recorder and signals Close.
    ''' </summary>
    Private Sub samplesaved()
        queuehandle.WaitOne()
        Me.fifoactualdatasize -= fifobuffer.Dequeue.size
        If Me.fifoactualdatasize < FIFOMARKSIZELOW AndAlso Me.readlimiter = True Then
            Me.readlimiter = False
            Me.readlimiterhandle.Set()
        End If
        If Me.fifobuffer.Count = 0 Then
            Me.recordhandle.Reset()
            Me.nosamplehandle.Set()
        End If
        queuehandle.Set()
    End Sub

    ''' <summary>
    ''' Single writer. For each FIFO head it opens a new atom or sub-atom when the timestamp
    ''' requires one, wraps or grows the store to fit, writes the sample with room for a suffix, and
    ''' links the device's previous sample to it. It then updates statistics and events, appends a
    ''' video index entry, and notes where this sample's suffix lies. All store work runs under
    ''' mediahandle, and the loop ends only on shutdownhandle.
    ''' </summary>
    Private Sub recordthreadwork()

        Dim samplepointer As Long      'Pointer where the sample is stored on disk.
        Dim actualdeviceid As Short
        Dim deviceexists As Boolean   'A new atom must be started.
        Dim pathatomid As Integer

        Dim storedevicecontext As cDevice
        Dim continueloop As Boolean
        Dim freecapacity As Long
        Dim freestorecapacity As Long
        Dim writeaborted As Boolean     'Indicates that the store was already changed once.
        Dim freediskcapacity As Long
        Dim switchmediastore As Boolean

        Dim writeresult As Integer
        Dim subatomid As Long
        Dim absoluteptimestamp As Long
        Dim selectedblock As Integer
        Dim samplesize As Integer
        Dim mediatype As Short
        Dim mediasubtype As Short
        Dim syncframe As Boolean
        Dim deviceeventnotification As Boolean
        Dim currentsample As atscommon.cSample
        Dim atomindexskew As Integer

        Dim eventhandlesemaphore(1) As WaitHandle
        Dim returnvalue As Integer

        Dim primeframeheader(SUFFIXSIZE - 1) As Byte

        Dim suffixbuffer(SUFFIXSIZE - 1) As Byte
        Dim eventcounter As Integer
        Dim indexeventcache As String
        Dim eventcache As String

        eventhandlesemaphore(0) = Me.recordhandle
        eventhandlesemaphore(1) = Me.shutdownhandle

        While True
            ' Index 1 is shutdownhandle, which Close sets only after the FIFO is empty.
            returnvalue = WaitHandle.WaitAny(eventhandlesemaphore, System.Threading.Timeout.Infinite, False)
            If returnvalue = 1 Then
                Exit While
            End If

            'Must have one sample before retrieving sample from queue.
            queuehandle.WaitOne()
            ' Peek, not Dequeue: the sample keeps counting toward the FIFO budget until
            ' samplesaved runs.
            currentsample = Me.fifobuffer.Peek
            queuehandle.Set()

            mediatype = currentsample.mediatype
            mediasubtype = currentsample.mediasubtype
            actualdeviceid = currentsample.deviceid
            absoluteptimestamp = currentsample.absolutetimestamp
            samplesize = currentsample.size

            deviceexists = False
            selectedblock = 0
            ' Example: timestamp 3,000,000,000 is atom 2 and sub-atom 10.
            pathatomid = CInt(Int(absoluteptimestamp / ATOMDIVISOR))
            subatomid = Int(absoluteptimestamp / SUBATOMDIVISOR)

            storedevicecontext = Me.getdevicecontext(actualdeviceid)

            ' A later atom id opens a new atom. A sample older than the current atom keeps the
            ' current atom and goes into its index.
            If pathatomid > storedevicecontext.atomid Then
                deviceexists = True
            End If
            ' selectedblock -1 means a sub-atom entry is due, either for a new 30-second block or
            ' for an event that started inside the current block.
            If subatomid > storedevicecontext.subatomid Then
                selectedblock = -1
            ElseIf subatomid = storedevicecontext.subatomid Then
                If currentsample.eventrunning And storedevicecontext.subatomevent = False Then
                    selectedblock = -1
                End If
            End If

            ' The sample carries events when its event recorder id list is present.
            deviceeventnotification = currentsample.eventrecorderidlist Is Nothing = False

            syncframe = False
            If mediatype = MediaTypeEnum.VIDEO Then
                ' Only video samples can be key frames.
                syncframe = cCommon.IsKeyFrame(CType(mediasubtype, VideoSubTypeEnum))
            End If


            'Media recording logic.
            mediahandle.WaitOne()

            'Check if recordstore is still active and not closed since the QueueSample method had been called.
            If Me.activemediastore Is Nothing Then
                ' The store was removed after QueueSample accepted the sample, so the sample is
                ' dropped.
                GoTo discardsample
            End If

            If deviceexists Then
                ' The old atom's index stream is closed here; the new one is opened after the
                ' sample is written.
                storedevicecontext.atomid = pathatomid
                If storedevicecontext.atomstream Is Nothing = False Then
                    Me.safefileclose(storedevicecontext.atomstream)
                    storedevicecontext.atomstream = Nothing
                    storedevicecontext.atomstreamposition = 0
                End If
            End If

            If selectedblock <> 0 Then
                storedevicecontext.subatomid = subatomid
                storedevicecontext.subatomevent = currentsample.eventrunning
            End If

            continueloop = False
            Do
                ' First check, against the configured size. When fewer than sample + 24 + 32,768
                ' bytes remain, the cursor wraps to the next cycle. The file is first cut at the
                ' current pointer when its length differs from the size by more than the fixed
                ' margin, as after UpdateMediaStore lowers the size. A second failure after
                ' wrapping discards the sample.
                freestorecapacity = activemediastore.size - activemediastore.position.mediapointer
                If freestorecapacity >= samplesize + SUFFIXSIZE + SECTORRESERVESIZE Then
                    Exit Do
                End If
                If continueloop = True Then
                    GoTo discardsample
                End If

                switchmediastore = Math.Abs(activemediastore.size - activemediastore.stream.Length) > 943718400
                Me.changemediastore(switchmediastore)
                continueloop = True
            Loop

            writeaborted = False
            Do
                ' Second check, against the file's current length. The file may grow only while
                ' the growth stays within free disk space minus 1 GiB. A 100,000-byte sample needs
                ' 132,792 bytes; with 32,792 left in the file the growth is 100,000 bytes.
                ' Otherwise the cursor wraps once without truncation, and a second miss discards
                ' the sample.
                freediskcapacity = activemediastore.stream.Length - activemediastore.position.mediapointer
                If freediskcapacity >= samplesize + SUFFIXSIZE + SECTORRESERVESIZE Then
                    Exit Do
                End If

                freecapacity = galvefenGetFreeDiskSpace(activemediastore.path)
                If freecapacity = -1 Then
                    firediskstatus(globalid, Me.recordinfopath, 0)
                    GoTo discardsample
                End If

                If (samplesize + SUFFIXSIZE + SECTORRESERVESIZE) - freediskcapacity <= freecapacity - MEDIADISKRESERVESIZE Then
                    Exit Do
                End If

                If writeaborted = True Then
                    GoTo discardsample
                End If

                Me.changemediastore(False)
                writeaborted = True
            Loop

            'Write sample.
            samplepointer = activemediastore.position.mediapointer
            ' The sample is written at the cursor with room reserved for its 24-byte suffix; code
            ' further down treats the cursor minus 24 as that suffix slot.
            writeresult = activemediastore.stream.Write(currentsample.samplebuffer, samplesize, activemediastore.position.mediapointer, SUFFIXSIZE, True)
            If writeresult < 0 Then
                'Mark media as invalid.
                firediskstatus(Me.globalid, Me.recordinfopath, 0)
                GoTo discardsample
            End If

            'Write the suffix of the previous sample, pointing to this one.
            If storedevicecontext.lastmediaposition.mediacycle > 0 Then
                ' Links the device's previous sample to this one by filling its suffix with this
                ' cycle, pointer and timestamp, which is the chain readers follow. If the ring has
                ' already overwritten the previous sample, the link is skipped.
                If Me.ismediapositionvalidcore(storedevicecontext.lastmediaposition, SUFFIXSIZE) = True Then
                    Buffer.BlockCopy(BitConverter.GetBytes(Me.activemediastore.position.mediacycle), 0, primeframeheader, 0, 8)
                    Buffer.BlockCopy(BitConverter.GetBytes(samplepointer), 0, primeframeheader, 8, 8)
                    Buffer.BlockCopy(BitConverter.GetBytes(absoluteptimestamp), 0, primeframeheader, 16, 8)
                    writeresult = Me.activemediastore.stream.Write(primeframeheader, SUFFIXSIZE, storedevicecontext.lastmediaposition.mediapointer, 0, False)
                    If writeresult < 0 Then
                        firediskstatus(Me.globalid, Me.recordinfopath, 0)
                        GoTo discardsample
                    End If
                End If
            Else
                ' First sample for this device context: connectdevicesessions looks up the
                ' device's last indexed sample on disk and links it to this one.
                Me.connectdevicesessions(actualdeviceid, samplepointer, absoluteptimestamp, pathatomid)
            End If

            'Write atom if required.
            If deviceexists = True Then
                ' writeatom records where the atom's first sample lies (query 1000) and marks its
                ' two-minute block in the stat table.
                Me.writeatom(pathatomid, actualdeviceid, Me.activemediastore.position.mediacycle, samplepointer, absoluteptimestamp)

                indexeventcache = ""
                eventcache = Me.getpathforatom(pathatomid, actualdeviceid, indexeventcache)

                Try
                    If Directory.Exists(indexeventcache) = False Then
                        Directory.CreateDirectory(indexeventcache)
                    End If
                    ' OpenOrCreate followed by a seek to the end resumes an atom file that already
                    ' holds entries.
                    storedevicecontext.atomstream = New FileStream(eventcache, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                    storedevicecontext.atomstream.Seek(0, SeekOrigin.End)
                    storedevicecontext.atomstreamposition = storedevicecontext.atomstream.Position
                Catch ex As Exception
                    firediskstatus(Me.globalid, Me.recordinfopath, 2)
                End Try

                ' A torn tail is trimmed so entries stay 42-byte aligned: a 430-byte file is cut
                ' to 420 bytes.
                atomindexskew = CInt(storedevicecontext.atomstreamposition Mod SAMPLEINDEXSIZE)
                If atomindexskew > 0 Then
                    storedevicecontext.atomstreamposition -= atomindexskew
                    Try
                        storedevicecontext.atomstream.Position = storedevicecontext.atomstreamposition
                        storedevicecontext.atomstream.SetLength(storedevicecontext.atomstreamposition)
                    Catch ex As Exception
                        firediskstatus(Me.globalid, Me.recordinfopath, 2)
                    End Try
                End If

                ' The atom is mapped into this store's slot, globalid - 1, of the map engine.
                Me.recordmapengine.Lock()
                Me.recordmapengine.RemapAtom(pathatomid, actualdeviceid, Me.globalid - 1)
                Me.recordmapengine.Unlock()

                'Invalidate cacheentry
                Call atomcacheengine.InvalidateAtom(actualdeviceid, pathatomid)

                'Commit the size of the previously tracked atom.
                If storedevicecontext.trackatomid > 0 Then
                    Me.recorddata.RunOnce(1020, storedevicecontext.trackatomsize, storedevicecontext.trackatomid, actualdeviceid)
                End If
                ' Tracking restarts at 0 for the new atom; this sample's bytes are added at the
                ' end of the iteration.
                storedevicecontext.trackatomid = storedevicecontext.atomid
                storedevicecontext.trackatomsize = 0

            End If

            If selectedblock <> 0 Then
                Me.writesubatom(subatomid, actualdeviceid, absoluteptimestamp, currentsample.eventrunning)
            End If

            ' An event is written only when its recorder id is greater than the last one written,
            ' so ids must rise for events to be stored.
            If deviceeventnotification = True Then
                For eventcounter = 0 To currentsample.eventrecorderidlist.Count - 1
                    If storedevicecontext.lasteventrecorderid < currentsample.eventrecorderidlist(eventcounter) Then
                        Me.writeevent(actualdeviceid, _
                            currentsample.eventsourceidlist(eventcounter), _
                            absoluteptimestamp, _
                            currentsample.eventdatalist(eventcounter))

                        storedevicecontext.lasteventrecorderid = currentsample.eventrecorderidlist(eventcounter)
                    End If
                Next
            End If

            ' The key position is updated before the index write below, so a key frame's entry
            ' points at itself, and loaders recognise key frames by comparing the position with
            ' the key position.
            If syncframe = True Then
                storedevicecontext.keymediaposition.mediacycle = Me.activemediastore.position.mediacycle
                storedevicecontext.keymediaposition.mediapointer = samplepointer
                storedevicecontext.keytimestamp = absoluteptimestamp
            End If

            ' Only video samples get index entries; audio is reached only through suffix links, as
            ' in loadaudio.
            If mediatype = MediaTypeEnum.VIDEO Then

                freecapacity = galvefenGetFreeDiskSpace(Me.recordpath)

                If freecapacity > -1 Then
                    ' The entry is written only when more than 5 MiB stays free on the record
                    ' volume after its 42 bytes; otherwise code 1 fires. Code 3 fires when free
                    ' space is under the fixed threshold in the code.
                    If freecapacity - SAMPLEINDEXSIZE >= 5 * 1024 * 1024 Then
                        If storedevicecontext.atomstream Is Nothing = False AndAlso Me.safewrite(storedevicecontext.atomstream, storedevicecontext.atomstreamposition, SAMPLEINDEXSIZE, Me.getsampleindex(absoluteptimestamp, Me.activemediastore.position.mediacycle, samplepointer, storedevicecontext.keymediaposition.mediacycle, storedevicecontext.keymediaposition.mediapointer, storedevicecontext.keytimestamp), 0) = -1 Then
                            firediskstatus(Me.globalid, Me.recordinfopath, 2)
                        End If

                        If freecapacity < 943718400 Then
                            firediskstatus(Me.globalid, Me.recordinfopath, 3)
                        End If
                    Else
                        'Disk storage low.
                        firediskstatus(Me.globalid, Me.recordinfopath, 1)
                    End If
                End If
            End If

            'Update tracked atom size and the position of the suffix of this sample.
            storedevicecontext.trackatomsize += samplesize + SUFFIXSIZE
            storedevicecontext.lastmediaposition = Me.activemediastore.position
            ' 24 is SUFFIXSIZE: the cursor now sits after the sample and its suffix slot, so the
            ' slot begins 24 bytes back, and the device's next sample writes its link there.
            storedevicecontext.lastmediaposition.mediapointer -= 24

discardsample:
            ' Every path, including the discards, releases the lock and removes the sample from
            ' the FIFO.
            mediahandle.Set()
            Me.samplesaved()

        End While 'shutdown.
    End Sub

    ''' <summary>
    ''' Joins a new suffix chain to the device's earlier recording. Among the device's newest three
    ''' atom rows at most 720 ids older than the current atom, it takes the first whose last index
    ''' entry still points at a sample with the matching device and timestamp, and writes that
    ''' sample's suffix to point at the new sample. On any failure the old chain simply stays
    ''' unlinked.
    ''' </summary>
    Private Sub connectdevicesessions(ByVal deviceid As Short, ByVal mediapointer As Long, ByVal timestamp As Long, ByVal actualatomid As Integer)

        Dim lastatompath As String
        Dim lastatomid As Integer
        Dim lastdeviceindex As Long
        Dim streamlength As Long
        Dim stream As FileStream
        Dim counter As Integer
        Dim sqlquery As String
        Dim result As cASQLResultSet
        Dim recoversample As atscommon.cSample
        Dim sampleheader(27) As Byte
        Dim sampleprefetch(SAMPLEINDEXSIZE - 1) As Byte
        Dim indexkeymediaposition As sMediaPosition
        Dim indexkeytimestamp As Long
        Dim indexmediaposition As sMediaPosition
        Dim readresult As Integer
        Dim writerframe(SUFFIXSIZE - 1) As Byte
        Dim indextimestamp As Long
        Dim findsampleerror As Boolean

        'Find the last sample of the device in its latest atoms and link it to the new sample.
        sqlquery = "SELECT * FROM atom WHERE atomid>=" & Convert.ToString(actualatomid - 720) & " AND deviceid=" & cConvert.ToString(deviceid) & " ORDER BY atomid DESC LIMIT 3"
        result = recorddata.RunResult(sqlquery)

        While counter < 3
            counter += 1
            lastatomid = 0
            If result.Read = False Then
                Exit While
            End If

            lastatomid = cConvert.ToInteger(result.Item(0))

            If lastatomid <> 0 Then

                lastatompath = getpathforatom(lastatomid, deviceid)

                If File.Exists(lastatompath) Then

                    Try
                        stream = New FileStream(lastatompath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Catch ex As Exception
                        'Log: Readerror on last deviceatom read.
                        Continue While
                    End Try

                    Try
                        streamlength = stream.Length
                    Catch ex As Exception
                        streamlength = 0
                    End Try
                    ' The torn tail is trimmed as in setstartupposition.
                    streamlength = streamlength - (streamlength Mod SAMPLEINDEXSIZE)

                    Try
                        stream.SetLength(streamlength)
                    Catch ex As Exception
                    End Try

                    If streamlength = 0 Then
                        Call safefileclose(stream)
                    Else
                        findsampleerror = False
                        Try
                            stream.Seek(-SAMPLEINDEXSIZE, SeekOrigin.End)
                            lastdeviceindex = stream.Position
                        Catch ex As Exception
                            findsampleerror = True
                        End Try

                        If findsampleerror = True Then
                            Call safefileclose(stream)
                        Else
                            If saferead(stream, lastdeviceindex, SAMPLEINDEXSIZE, sampleprefetch, 0) < SAMPLEINDEXSIZE Then
                                findsampleerror = True
                            End If
                            Call safefileclose(stream)
                            If findsampleerror = True Then
                                Continue While
                            End If

                            Call parsesampleindex(sampleprefetch, 0, indextimestamp, indexmediaposition, indexkeymediaposition, indexkeytimestamp)

                            If ismediapositionvalidcore(indexmediaposition, 28) = False Then
                                Continue While
                            End If
                            readresult = activemediastore.stream.Read(sampleheader, 28, indexmediaposition.mediapointer, 0)
                            If readresult >= 28 Then
                                recoversample = atscommon.cSample.FromHeader(sampleheader, False, 0)

                                If recoversample Is Nothing Then
                                    Continue While
                                End If

                                If (recoversample.deviceid <> deviceid) Or (recoversample.absolutetimestamp <> indextimestamp) Then
                                    Continue While
                                End If

                                Buffer.BlockCopy(BitConverter.GetBytes(activemediastore.position.mediacycle), 0, writerframe, 0, 8)
                                Buffer.BlockCopy(BitConverter.GetBytes(mediapointer), 0, writerframe, 8, 8)
                                Buffer.BlockCopy(BitConverter.GetBytes(timestamp), 0, writerframe, 16, 8)

                                ' The old sample and its suffix must still be in the ring before
                                ' the suffix is written.
                                If ismediapositionvalidcore(indexmediaposition, recoversample.specialdatasize - 28 + SUFFIXSIZE) = False Then
                                    Continue While
                                End If

                                'Write the suffix of the last sample.
                                indexmediaposition.mediapointer += recoversample.specialdatasize - 28
                                activemediastore.stream.Write(writerframe, SUFFIXSIZE, indexmediaposition.mediapointer, 0, False)
                                Exit While
                            End If
                        End If
                    End If
                End If
            End If
        End While

    End Sub
    ''' <summary>
    ''' Wraps the write cursor to the start of the next cycle. From then on readers accept
    ''' previous-cycle data only beyond the new cursor plus SECTORRESERVESIZE. With truncateflag
    ''' set, the file is first cut at the old cursor.
    ''' </summary>
    Private Sub changemediastore(ByVal truncateflag As Boolean)

        If truncateflag = True Then
            Me.activemediastore.stream.SetLength(Me.activemediastore.position.mediapointer)
        End If
        Me.activemediastore.position.mediapointer = 0
        Me.activemediastore.position.mediacycle += 1

    End Sub

    ''' <summary>
    ''' Reads count bytes at position and advances position by the number of bytes read. It returns
    ''' that number, which may be short, or -1 when the stream is Nothing, position lies past the
    ''' end, or the I/O fails. It seeks only when the stream's own position differs, which lets
    ''' readers share the recorder's atomstream.
    ''' </summary>
    Private Function saferead(ByVal filestream As FileStream, ByRef position As Long, ByVal count As Integer, ByVal readbuffer() As Byte, Optional ByVal readoffset As Integer = 0) As Integer

        Dim readbytes As Integer

        If filestream Is Nothing Then
            Return -1
        End If
        Try
            'Seek if external access has been committed between saferead invocations.
            If filestream.Position <> position Then
                If position > filestream.Length Then
                    Return -1
                Else
                    filestream.Seek(position, SeekOrigin.Begin)
                End If
            End If

            readbytes = filestream.Read(readbuffer, readoffset, count)
            position = position + readbytes
        Catch ex As Exception
            Return -1
        End Try

        Return readbytes
    End Function
    ''' <summary>
    ''' Returns 0 on success and -1 in the same cases as saferead; position advances only after a
    ''' successful write.
    ''' </summary>
    Private Function safewrite(ByVal filestream As FileStream, ByRef position As Long, ByVal count As Integer, ByVal writebuffer() As Byte, Optional ByVal writeoffset As Integer = 0) As Integer
        'Upon invocation position should indicate the current position in the stream in absolute terms.
        'When returning position will be incremented with count.

        If filestream Is Nothing Then
            Return -1
        End If
        Try
            'Seek if external access has been committed between safewrite invocations.
            If filestream.Position <> position Then
                If position > filestream.Length Then
                    Return -1
                Else
                    filestream.Seek(position, SeekOrigin.Begin)
                End If
            End If

            filestream.Write(writebuffer, writeoffset, count)
            position = position + count
        Catch ex As Exception
            Return -1
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Records a new atom's first sample position through query 1000 and sets the two-minute bit of
    ''' its hour in the day row, creating the row through query 1011 first when it is missing.
    ''' Minute 37 sets bit 18, value 262144, which is merged with the bits already set and written
    ''' by query 1100 + hour.
    ''' </summary>
    Private Sub writeatom(ByVal atomid As Integer, ByVal deviceid As Short, ByVal mediacycle As Long, ByVal mediapointer As Long, ByVal timestamp As Long)
        Dim day As Integer
        Dim hour As Integer
        Dim minutes As Integer
        Dim blockid As UInteger
        Dim key As String
        Dim dayfound As Boolean
        Dim dayresult As cASQLResultSet

        'Update atominfo.
        recorddata.RunOnce(1000, atomid, deviceid, mediacycle, mediapointer)

        cCommon.ConvertTimestamp(timestamp, day, hour, minutes)
        blockid = CUInt(Int(minutes / 2))
        blockid = CUInt(1 << CInt(blockid))
        key = "h" & cConvert.ToString(hour)

        'Update mediainfo.
        dayresult = recordcontrol.RunResult(1010, , , , day, deviceid, globalid)
        ' The hour's existing bits are ORed in, so earlier blocks stay set.
        If dayresult.Read = True Then
            blockid = blockid Or cConvert.ToUInteger(dayresult.Item(3 + hour))
            dayfound = True
        End If
        If dayfound = False Then
            recordcontrol.RunOnce(1011, day, deviceid, globalid)
        End If
        recordcontrol.RunOnce(1100 + hour, blockid, day, deviceid, globalid)
    End Sub

    ''' <summary>
    ''' Marks a 30-second block in the hour's 60-character hex string: one character per minute, the
    ''' low two bits for the first half-minute and the next two bits for the second. The value is 1
    ''' for recording and 3 for an event. For 37:45, fragment 75 is character 37, second half, so 4
    ''' (or 12 for an event) is ORed in.
    ''' </summary>
    Private Sub writesubatom(ByVal subatomid As Long, ByVal deviceid As Short, ByVal timestamp As Long, ByVal isevent As Boolean)
        Dim day As Integer
        Dim hour As Integer
        Dim minutes As Integer
        Dim seconds As Integer
        Dim hourkey As String
        Dim dayexists As Boolean
        Dim dayresult As cASQLResultSet

        Dim subatomfragment As Integer
        Dim blockid As Integer
        Dim currentbits As Byte
        Dim currentbitsmask As String
        Dim newbitsmask As Byte
        Dim mergestring As String

        cCommon.ConvertTimestamp(timestamp, day, hour, minutes, seconds)
        subatomfragment = CInt(Int((minutes * 60 + seconds) / 30))
        hourkey = "h" & cConvert.ToString(hour)

        dayresult = recordcontrol.RunResult(2010, , , , day, deviceid, globalid)
        ' Query 2010 reads the device's day row of hex strings. A missing row starts as sixty
        ' zeros and is created through query 2011.
        If dayresult.Read = True Then
            mergestring = dayresult.Item(3 + hour)
            dayexists = True
        Else
            'Allocate to zero.
            mergestring = StrDup(60, "0"c)
        End If
        If dayexists = False Then
            recordcontrol.RunOnce(2011, day, deviceid, globalid)
        End If

        blockid = CInt(Int(subatomfragment / 2))
        currentbitsmask = mergestring(blockid)
        currentbits = Byte.Parse(currentbitsmask, Globalization.NumberStyles.AllowHexSpecifier)
        If isevent Then
            newbitsmask = 3
        Else
            newbitsmask = 1
        End If
        If subatomfragment Mod 2 = 0 Then
            currentbits = currentbits Or newbitsmask
        Else
            currentbits = currentbits Or (newbitsmask << 2)
        End If
        ' The largest value, 3 | 12 = 15, still fits in one hex character, so the string keeps its
        ' 60 characters.
        currentbitsmask = Hex(currentbits)

        '1 char in mergestring.
        mergestring = mergestring.Substring(0, blockid) & currentbitsmask & mergestring.Substring(blockid + 1)

        recordcontrol.RunOnce(2100 + hour, mergestring, day, deviceid, globalid)

    End Sub

    ''' <summary>
    ''' Periodic expiry under both locks. It collects atoms whose first sample the ring has
    ''' overwritten or that exceed the retention limit, deletes their files unless they are a
    ''' device's live atom, updates their rows and map entries, clears the statistics up to the last
    ''' of them, and trims the FIFO's spare capacity.
    ''' </summary>
    Private Sub mediacleanerwork(ByVal sender As System.Object)
        Dim pathatom As String
        Dim pathatomfolder As String
        Dim atomid As Integer
        Dim atomlist As New List(Of cAtomState)
        Dim mediacycle As Long
        Dim mediapointer As Long
        Dim confirmed As Boolean
        Dim device As cDevice
        Dim bitpos As Integer
        Dim day As Integer
        Dim hour As Integer
        Dim blockmask As UInteger
        Dim bits As String
        Dim lastatomid As Integer
        Dim timestamp As Long
        Dim currentatomid As Integer
        Dim invalidateatomid As Integer
        Dim mediainvalidatedtime As Integer
        Dim minutes As Integer
        Dim result As cASQLResultSet
        Dim currentstate As cAtomState
        Dim counter As Integer

        If sharedmutex.TryEnter = False Then
            Return
        End If

        mediahandle.WaitOne()
        If Me.activemediastore Is Nothing Then
            mediahandle.Set()
            sharedmutex.Leave()
            Return
        End If


        'Determine which atoms to remove.
        If Me.activemediastore.limit = 0 Then
            mediainvalidatedtime = 0
        Else
            ' A limit of 24 with 30 atoms per hour expires atoms more than 720 ids older than the
            ' current one.
            currentatomid = CInt(Int(Me.globaltimer.GetAbsoluteTimeStamp() / ATOMDIVISOR))
            invalidateatomid = Me.activemediastore.limit * (60 / ATOMMINUTES)
            mediainvalidatedtime = currentatomid - invalidateatomid
        End If

        result = recorddata.RunResult(1030)
        While result.Read = True

            atomid = cConvert.ToInteger(result.Item(0))
            mediacycle = cConvert.ToLong(result.Item(2))
            ' An atom expires when its first sample is two or more cycles back, one cycle back but
            ' behind the cursor, in a cycle ahead of the cursor, or older than the retention
            ' limit. With the cursor at (7, 500), (6, 400) expires and (6, 600) stays.
            mediapointer = cConvert.ToLong(result.Item(3))

            'Confirm temporal boundary.
            If mediacycle < Me.activemediastore.position.mediacycle - 1 Then
                confirmed = False
            ElseIf (mediacycle = Me.activemediastore.position.mediacycle - 1) And (mediapointer < Me.activemediastore.position.mediapointer) Then
                confirmed = False
            ElseIf mediacycle > Me.activemediastore.position.mediacycle Then
                confirmed = False
            ElseIf atomid < mediainvalidatedtime Then
                confirmed = False
            Else
                confirmed = True
            End If

            If confirmed = False Then
                currentstate = New cAtomState
                currentstate.atomid = atomid
                currentstate.deviceid = cConvert.ToShort(result.Item(1))

                lastatomid = currentstate.atomid
                device = Me.getdevicecontext(currentstate.deviceid)

                If device.atomid = currentstate.atomid Then
                    'The atom is the active atom of the device; keep the file.
                    currentstate.action = 2
                    atomlist.Add(currentstate)
                Else
                    'Delete file.
                    currentstate.action = 1
                    atomlist.Add(currentstate)

                    pathatomfolder = ""
                    pathatom = getpathforatom(currentstate.atomid, currentstate.deviceid, pathatomfolder)
                    safefiledelete(pathatom)

                    ' The atom's folder is deleted too once it is empty.
                    If PathIsDirectoryEmpty(pathatomfolder) <> 0 Then
                        safefolderdelete(pathatomfolder)
                    End If
                End If
            End If
        End While

        ' Database rows and map entries are updated in one pass under the map engine lock, after
        ' the file deletions.
        recordmapengine.Lock()
        For counter = 0 To atomlist.Count - 1
            currentstate = atomlist(counter)
            If currentstate.action = 1 Then
                recorddata.RunOnce(1040, currentstate.atomid, currentstate.deviceid)
            Else
                recorddata.RunOnce(1050, currentstate.atomid, currentstate.deviceid)
            End If
            recordmapengine.UnmapAtom(currentstate.atomid, currentstate.deviceid, globalid - 1)
        Next
        recordmapengine.Unlock()

        ' Clears statistics up to the last expired atom returned by query 1030. Within that atom's
        ' hour, all 2-minute bits up to and including its block are cleared. Example: minute 37 is
        ' block 18, the mask is 524287 (bits 0..18), and the XOR keeps bits 19..31, including the
        ' bookmark flag. statex gets 2 × 18 + 2 = 38 zero characters from position 1.
        If lastatomid > 0 Then
            timestamp = lastatomid * ATOMDIVISOR
            cCommon.ConvertTimestamp(timestamp, day, hour, minutes)
            blockmask = CUInt(Int(minutes / 2))
            blockmask = CUInt(1 << CInt(blockmask))
            blockmask = CUInt(blockmask * 2 - 1)
            blockmask = UInteger.MaxValue Xor blockmask

            recordcontrol.RunOnce(1060, day, Me.globalid)
            recordcontrol.RunOnce(2060, day, Me.globalid)
            If hour > 0 Then
                recordcontrol.RunOnce(1200 + hour, day, Me.globalid)
                recordcontrol.RunOnce(2200 + hour, day, Me.globalid)
            End If
            recordcontrol.RunOnce(1300 + hour, blockmask, day, Me.globalid)
            bitpos = 2 * Int(minutes / 2) + 2
            bits = StrDup(bitpos, "0"c)
            recordcontrol.RunOnce(2300 + hour, bits, bitpos + 1, day, Me.globalid)

            ' Queries 1070 and 1090 receive the last expired atom's start timestamp, lastatomid ×
            ' ATOMDIVISOR.
            recorddata.RunOnce(1070, timestamp)
            recorddata.RunOnce(1090, timestamp)
        End If

        mediahandle.Set()

        queuehandle.WaitOne()
        ' Runs on every cleaner pass under queuehandle, so the queue's spare capacity shrinks
        ' after a burst.
        fifobuffer.TrimExcess()                         'Remove extra memory for pointer table.
        queuehandle.Set()

        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Close errors are swallowed; a Nothing stream also fails inside the Try block and is
    ''' swallowed.
    ''' </summary>
    Private Sub safefileclose(ByVal filestream As FileStream)
        Try
            filestream.Close()
        Catch ex As Exception
            'Log: failure closing file.
        End Try
    End Sub
    Private Sub safefiledelete(ByVal filename As String)
        Try
            File.Delete(filename)
        Catch ex As Exception
            'Log: failure deleting file.
        End Try
    End Sub
    Private Sub safefolderdelete(ByVal foldername As String)
        Try
            Directory.Delete(foldername, True)
        Catch ex As Exception
            'Log: failure deleting folder.
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 without any change when a store is already open. Otherwise it probes the folder by
    ''' writing, closing and deleting a 1024-byte test file, creates the store stream, migrates the
    ''' old atom layout, starts removal of atom files older than the oldest database row, and
    ''' recovers the write cursor. path must end with a separator because file names are appended to
    ''' it directly.
    ''' </summary>
    Private Function openmediastorecore(ByVal path As String, ByVal size As Long, ByVal limit As Integer, ByVal encrypt As Boolean) As Integer
        'Return values:
        '0: Successful.
        '-6: Could not open output stream.
        Dim encr As Boolean                'Indicate a write test error.
        Dim writebuffer(1023) As Byte      'Test data.
        Dim testfilename As String

        ' Set even when the open fails, so DiskStatus events raised during retries carry this
        ' path.
        Me.recordinfopath = path

        If Not Me.activemediastore Is Nothing Then
            Return 0
        End If

        'Ensure folder existence.
        If Not Directory.Exists(path) Then
            Try
                Directory.CreateDirectory(path)
            Catch ex As Exception
                Return -6
            End Try
        End If

        'Verify output stream.
        testfilename = "testfile.dat"
        Dim testfs As FileStream
        Try
            testfs = New FileStream(path & testfilename, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
            Return -6
        End Try

        Try
            testfs.Write(writebuffer, 0, 1024)
        Catch ex As Exception
            encr = True
        End Try

        Try
            testfs.Close()
        Catch ex As Exception
            encr = True
        End Try

        Try
            File.Delete(path & testfilename)
        Catch ex As Exception
            encr = True
        End Try

        If encr = True Then
            Return -6
        End If

        'Set internal mediastore handle.
        Me.activeencrypt = encrypt

        Me.activemediastore = New cMediaStore
        Me.activemediastore.path = path
        Me.activemediastore.size = size
        Me.activemediastore.limit = limit
        Me.activemediastore.encrypt = encrypt
        ' The cBigStream is created over the store folder with 4096 as its second argument, and
        ' Init is called before any read or write.
        Me.activemediastore.stream = New cBigStream(path, 4096)
        Me.activemediastore.stream.Init()

        ' freespacehandler answers the stream's FreeSpace event with the number of bytes it may
        ' still commit.
        AddHandler Me.activemediastore.stream.FreeSpace, AddressOf Me.freespacehandler

        refactoratoms()
        clearatoms()

        'Track last position in order to continue after the last recorded sample.
        Me.setstartupposition()
        Me.activemediastore.active = True

        Return 0
    End Function

    ''' <summary>
    ''' Builds one 42-byte index entry. Offset 24 stores the key frame's cycle as a 16-bit
    ''' difference from the sample's cycle. A missing key, cycle 0, stores the full cycle, so
    ''' parsing yields cycle 0 again; differences outside 0 to 32767 become &amp;H7FFF, which
    ''' parsing also treats as no key. A sample in cycle 12 with its key in cycle 11 stores 1.
    ''' </summary>
    Private Function getsampleindex(ByVal timestamp As Long, ByVal mediacycle As Long, ByVal mediapointer As Long, ByVal keymediacycle As Long, ByVal keymediapointer As Long, ByVal keytimestamp As Long) As Byte()

        Dim sampleindex(SAMPLEINDEXSIZE - 1) As Byte
        Dim realwindowsize As Long

        realwindowsize = mediacycle - keymediacycle
        If realwindowsize < 0 OrElse realwindowsize > 32767 Then
            'No usable key frame.
            realwindowsize = &H7FFF
        End If

        Buffer.BlockCopy(BitConverter.GetBytes(timestamp), 0, sampleindex, 0, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(mediacycle), 0, sampleindex, 8, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(mediapointer), 0, sampleindex, 16, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(CType(realwindowsize, Int16)), 0, sampleindex, SUFFIXSIZE, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(keymediapointer), 0, sampleindex, 26, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(keytimestamp), 0, sampleindex, 34, 8)

        Return sampleindex
    End Function
    ''' <summary>
    ''' Inverse of getsampleindex: key cycle = cycle - stored difference, for example 12 - 1 = 11.
    ''' &amp;H7FFF or a negative difference yields an all-zero key, which callers test as mediacycle
    ''' = 0.
    ''' </summary>
    Private Sub parsesampleindex(ByVal sampleindex() As Byte, ByVal startindex As Integer, ByRef timestamp As Long, ByRef mediaposition As sMediaPosition, ByRef keymediaposition As sMediaPosition, ByRef keytimestamp As Long)

        timestamp = BitConverter.ToInt64(sampleindex, startindex)
        mediaposition.mediacycle = BitConverter.ToInt64(sampleindex, startindex + 8)
        mediaposition.mediapointer = BitConverter.ToInt64(sampleindex, startindex + 16)
        Dim sampleoffset As Short = BitConverter.ToInt16(sampleindex, startindex + SUFFIXSIZE)

        If (sampleoffset >= 0) And (sampleoffset < 32767) Then
            keymediaposition.mediacycle = mediaposition.mediacycle - sampleoffset
            keymediaposition.mediapointer = BitConverter.ToInt64(sampleindex, startindex + 26)
            keytimestamp = BitConverter.ToInt64(sampleindex, startindex + 34)
        Else
            'No usable key frame.
            keymediaposition.mediacycle = 0
            keymediaposition.mediapointer = 0
            keytimestamp = 0
        End If
    End Sub

    ''' <summary>
    ''' Stores the event row through query 1080 and flags its hour for the device through query 1400
    ''' + hour.
    ''' </summary>
    Private Sub writeevent(ByVal deviceid As Short, ByVal eventsourceid As Integer, ByVal timestamp As Long, ByVal eventdata As String)

        Dim mapday As Integer
        Dim maphour As Integer
        recorddata.RunOnce(1080, deviceid, eventsourceid, timestamp, eventdata)
        cCommon.ConvertTimestamp(timestamp, mapday, maphour)
        recordcontrol.RunOnce(1400 + maphour, mapday, deviceid, Me.globalid)
    End Sub

    ''' <summary>
    ''' Answers the stream's FreeSpace event. committed is the store bytes left in this cycle,
    ''' capped at free disk space minus 1 GiB and floored at 0, or -1 when free space cannot be
    ''' read. A size of 100 GiB, a cursor at 40 GiB and 20 GiB free give 19 GiB.
    ''' </summary>
    Private Sub freespacehandler(ByRef committed As Long)

        Dim limit As Long
        Dim freespace As Long

        limit = Me.activemediastore.size - Me.activemediastore.position.mediapointer
        committed = limit
        freespace = galvefenGetFreeDiskSpace(Me.activemediastore.path)
        If freespace = -1 Then
            'Cannot determine the writeable free space.
            committed = -1
        ElseIf (freespace - MEDIADISKRESERVESIZE) < limit Then
            'Keep the reserve space free.
            committed = freespace - MEDIADISKRESERVESIZE
            If committed < 0 Then
                committed = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Raises each code at most once until eventlogtimerwork clears its flag. CompareExchange
    ''' changes the flag from 0 to 1 and returns the old value, so only the first caller sees 0. The
    ''' event runs on the thread pool, so the recorder thread does not wait for handlers.
    ''' </summary>
    Private Sub firediskstatus(ByVal id As Integer, ByVal path As String, ByVal code As Integer)

        If Threading.Interlocked.CompareExchange(eventlogstatus(code), 1, 0) > 0 Then    'Fires only once under normal circumstances.
            Return
        End If

        Dim params As New cErrorParams
        params.id = id
        params.path = path
        params.code = code
        Threading.ThreadPool.QueueUserWorkItem(AddressOf firediskstatusasync, params)
    End Sub
    ''' <summary>
    ''' When sharedmutex cannot be entered, the event is skipped and the flag stays set.
    ''' </summary>
    Private Sub firediskstatusasync(ByVal state As Object)
        If sharedmutex.TryEnter = False Then
            Return
        End If

        Dim params As cErrorParams = CType(state, cErrorParams)
        RaiseEvent DiskStatus(params.id, params.path, params.code)
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Clears all 16 flags, so each code can fire once more within the next two hours.
    ''' </summary>
    Private Sub eventlogtimerwork(ByVal sender As System.Object)
        Dim counter As Integer

        If sharedmutex.TryEnter = False Then
            Return
        End If

        For counter = 0 To UBound(eventlogstatus)
            Threading.Interlocked.Exchange(eventlogstatus(counter), 0)
        Next

        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Starts a background sweep that deletes atom files whose id is below the smallest atom id in
    ''' the database; nothing happens when the atom table is empty.
    ''' </summary>
    Private Sub clearatoms()
        Dim sqlquery As String
        Dim result As cASQLResultSet
        Dim atomid As Integer
        Dim newthread As Thread

        sqlquery = "SELECT atomid FROM atom ORDER BY atomid LIMIT 1"
        result = recorddata.RunResult(sqlquery)
        If result.Read() = False Then
            Return
        End If
        atomid = cConvert.ToInteger(result.Item(0))

        newthread = New Thread(AddressOf cleartomsthreadwork)
        newthread.Start(atomid)

    End Sub
    ''' <summary>
    ''' Walks recordpath\device\folder. For each folder it takes sharedmutex and mediahandle,
    ''' deletes the folder if it is empty, and otherwise deletes files whose parsed atom id is below
    ''' the minimum and removes the folder if that leaves it empty. Names that do not parse return
    ''' -1, which is below any positive minimum, so those files are deleted as well.
    ''' </summary>
    Private Sub cleartomsthreadwork(ByVal state As Object)
        Dim deviceid As Integer
        Dim deviceatoms() As String
        Dim foldercount As Integer
        Dim atoms() As String
        Dim atomfiles() As String
        Dim candelete As Boolean
        Dim counter As Integer
        Dim atomid As Integer
        Dim mininumatomid As Integer

        mininumatomid = CInt(state)

        Try
            deviceatoms = Directory.GetDirectories(Me.recordpath)
        Catch ex As Exception
            Return
        End Try
        For deviceid = 0 To UBound(deviceatoms)

            Try
                atoms = Directory.GetDirectories(deviceatoms(deviceid))
            Catch ex As Exception
                Continue For
            End Try

            For foldercount = 0 To UBound(atoms)
                ' The locks are taken per folder, so the recorder and the readers can run between
                ' folders.
                If Me.sharedmutex.TryEnter = False Then
                    Return
                End If

                Me.mediahandle.WaitOne()

                Try
                    atomfiles = Directory.GetFiles(atoms(foldercount))
                Catch ex As Exception
                    Me.mediahandle.Set()
                    Me.sharedmutex.Leave()
                    Continue For
                End Try

                If UBound(atomfiles) = -1 Then

                    Me.safefolderdelete(atoms(foldercount))
                    Me.mediahandle.Set()
                    Me.sharedmutex.Leave()

                Else
                    For counter = 0 To UBound(atomfiles)
                        candelete = False

                        atomid = Me.getatomfromnewpath(atomfiles(counter))
                        If atomid < mininumatomid Then
                            candelete = True
                        End If

                        If candelete = True Then
                            Me.safefiledelete(atomfiles(counter))
                        End If
                    Next

                    If PathIsDirectoryEmpty(atoms(foldercount)) <> 0 Then
                        Me.safefolderdelete(atoms(foldercount))
                    End If
                    Me.mediahandle.Set()
                    Me.sharedmutex.Leave()
                End If
            Next

        Next

    End Sub
    ''' <summary>
    ''' Maps an atom and device to recordpath\device\prefix\last3.atm. Atom 123456 of device 7
    ''' becomes 7\123\456.atm, and ids below 1000 go to folder 0, so atom 42 becomes 7\0\42.atm.
    ''' folderpath returns the folder with a trailing separator, and recordpath must end with one.
    ''' </summary>
    Private Function getpathforatom(ByVal atomid As Integer, ByVal deviceid As Short, Optional ByRef folderpath As String = "") As String
        Dim atompath As String
        Dim atomidstring As String
        Dim atomidlength As Integer
        Dim foldername As String
        Dim filename As String
        atomidstring = cConvert.ToString(atomid)
        atomidlength = atomidstring.Length

        If atomidlength < 4 Then
            foldername = "0"
            filename = atomidstring & ".atm"
        Else
            foldername = atomidstring.Substring(0, atomidlength - 3)
            filename = atomidstring.Substring(atomidlength - 3) & ".atm"
        End If

        foldername = Me.recordpath & cConvert.ToString(deviceid) & IO.Path.DirectorySeparatorChar & foldername & IO.Path.DirectorySeparatorChar
        atompath = foldername & filename
        folderpath = foldername

        Return atompath
    End Function
    ''' <summary>
    ''' Inverse of getpathforatom: the last two path parts give 1000 × folder + file, so
    ''' ...\7\123\456.atm gives 123456 and ...\7\1\005.atm gives 1005. Returns -1 for another
    ''' extension, too few parts, a non-numeric part, or a result above Int32.MaxValue.
    ''' </summary>
    Private Function getatomfromnewpath(ByVal path As String) As Integer
        Dim folders() As String
        Dim offset As Integer
        Dim offset0 As Integer
        Dim offset1 As Integer
        Dim longid As Long

        If path.EndsWith(".atm") = False Then
            Return -1
        End If

        path = path.Substring(0, path.Length - 4)
        folders = path.Split(IO.Path.DirectorySeparatorChar)
        offset = UBound(folders)
        If offset < 3 Then
            Return -1
        End If

        If cCommon.ParseValue(folders(offset - 1), offset0) = False Then
            Return -1
        End If


        If cCommon.ParseValue(folders(offset), offset1) = False Then
            Return -1
        End If

        longid = 1000L * offset0 + offset1
        If longid > Int32.MaxValue Then
            Return -1
        End If

        Return CInt(longid)
    End Function
    ''' <summary>
    ''' Reads the old flat layout device\atomid.atm and returns the number in the file name, or -1
    ''' when it does not parse.
    ''' </summary>
    Private Function getatomfromoldpath(ByVal path As String) As Integer
        Dim folders() As String
        Dim offset As Integer
        Dim atomid As Integer

        If path.EndsWith(".atm") = False Then
            Return -1
        End If

        path = path.Substring(0, path.Length - 4)
        folders = path.Split(IO.Path.DirectorySeparatorChar)
        offset = UBound(folders)
        If offset < 2 Then
            Return -1
        End If

        If cCommon.ParseValue(folders(offset), atomid) = False Then
            Return -1
        End If

        getatomfromoldpath = atomid
    End Function
    ''' <summary>
    ''' Moves atom files that lie directly in a device folder, the old flat layout, into the
    ''' prefix-folder layout. Device folders whose name is not a number are deleted with their
    ''' contents, files whose names do not parse are deleted, and a failed move leaves the file in
    ''' place.
    ''' </summary>
    Private Sub refactoratoms()
        Dim foldernames() As String
        Dim filenames() As String
        Dim foldername As String
        Dim folderoffset As Integer
        Dim fileoffset As Integer
        Dim atomid As Integer
        Dim newpath As String
        Dim newfile As String
        Dim folderdeviceid As Short

        Try
            foldernames = Directory.GetDirectories(Me.recordpath)
        Catch ex As Exception
            Return
        End Try
        For folderoffset = 0 To UBound(foldernames)
            foldername = getlastfolder(foldernames(folderoffset))
            If cCommon.ParseValue(foldername, folderdeviceid) = False Then
                Call safefolderdelete(foldernames(folderoffset))
                Continue For
            End If

            Try
                filenames = Directory.GetFiles(foldernames(folderoffset))
            Catch ex As Exception
                Continue For
            End Try
            For fileoffset = 0 To UBound(filenames)
                atomid = Me.getatomfromoldpath(filenames(fileoffset))
                If atomid = -1 Then
                    Call safefiledelete(filenames(fileoffset))
                    Continue For
                End If
                newpath = ""
                newfile = getpathforatom(atomid, folderdeviceid, newpath)
                If Directory.Exists(newpath) = False Then
                    Try
                        Directory.CreateDirectory(newpath)
                    Catch ex As Exception
                        Continue For
                    End Try
                End If
                Try
                    File.Move(filenames(fileoffset), newfile)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns the text after the last separator, ignoring trailing separators while searching, so
    ''' "C:\rec\12" gives "12".
    ''' </summary>
    Private Function getlastfolder(ByVal path As String) As String
        Dim itemindex As String

        itemindex = path.TrimEnd(IO.Path.DirectorySeparatorChar).LastIndexOf(IO.Path.DirectorySeparatorChar)
        Return path.Substring(CDbl(itemindex) + 1)
    End Function

    ''' <summary>
    ''' Example: value 262144 (1 &lt;&lt; 18) with bit 18 returns True; bit 17 returns False.
    ''' </summary>
    Private Function isbitset(ByVal value As UInteger, ByVal bit As Integer) As Boolean
        Return ((value >> bit) And 1) = 1
    End Function

    ''' <summary>
    ''' When logging is on, writes the FIFO fill every 5 s as a percentage of 83,886,080 bytes.
    ''' 41,943,040 bytes logs 50.00 % OK, and 60 % or more logs HIGH.
    ''' </summary>
    Private Sub logtimercallback(ByVal state As Object)
        If sharedmutex.TryEnter = False Then
            Return
        End If
        If activemediastore Is Nothing Then
            sharedmutex.Leave()
            Return
        End If

        Dim logtext As String
        Dim bufferratio As Single

        queuehandle.WaitOne()
        Dim buffersize As Integer = Me.fifoactualdatasize
        queuehandle.Set()

        bufferratio = buffersize / CSng(10 * 1024 * 1024 * 8) * 100
        logtext = "Record buffer " & globalid & ": " & Format(bufferratio, "0.00") & " % "

        If bufferratio < 60 Then
            logtext = logtext & "OK"
        Else
            logtext = logtext & "HIGH"
        End If

        cCommon.LogToFile(Me.globallogpath, logtext)
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Returns MAX(column) + 1 from the table, optionally filtered by condition, or 1 when no row
    ''' comes back.
    ''' </summary>
    Private Function getnewvalue(ByVal tablename As String, ByVal columnname As String, Optional ByVal condition As String = "") As Long

        Dim result As cASQLResultSet

        result = recorddata.RunResult("SELECT MAX(" + columnname + ") FROM " + tablename + _
            IIf(condition <> "", " WHERE " + condition, ""))
        If result.Read Then
            Return cConvert.ToLong(result.Item(0)) + 1
        End If
        Return 1
    End Function
End Class
