' Hosts the camera server as a Windows service and prepares it for work. Main runs the service
' only if the named update mutex is absent or can be taken at once. OnStart reads an optional log
' level and hands the real startup to a thread-pool thread. That startup holds the central lock
' while it runs four checks in order, stops the service if any check fails, and otherwise reads
' server.ini and language.ini and attaches timers, listeners and threads. OnStop and OnShutdown
' share shutdownflag, so teardown runs at most once and only after startflag has been set.
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports atscommon
Imports atscommon.cCommon
Imports atscommon.mCommon
Imports atscommon.mDB
Imports atscommon.cServerDataSet
Imports atscommon.cAdministratorDataSet
Imports atscommon.cClientEvent
Imports atscomm
Imports atscomm.cCommander
Imports atsnet
Imports atsnet.mNet
Imports privaza
Imports privaza.cMediaRecorder
Imports atsasqlnet
Imports atstiming
Imports zalvatra
Imports priraren
Imports selrorex
Imports atsva
Imports atsupdate
Imports drasario

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region " Constants and Variables "
    ''' <summary>
    ''' delayedstart passes only SEM_FAILCRITICALERRORS to this call, which changes the error mode
    ''' for the whole process.
    ''' </summary>
    Private Declare Function SetErrorMode Lib "kernel32.dll" (ByVal wMode As UInteger) As UInteger
    Const SEM_FAILCRITICALERRORS As UInteger = &H1
    Const SEM_NOOPENFILEERRORBOX As UInteger = &H8000

    Private Declare Function atsSetLocalTime Lib "atssupport.dll" (ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer, ByVal millisecond As Integer) As Integer

    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    Private components As System.ComponentModel.IContainer

    Private Const MAXMOTIONWINDOWS As Integer = 5
    Private Const MAXINPUTS As Integer = 8
    Private Const DEVICETIMEOUT As Integer = 10000
    Private Const ONVIFTIMEOUT As Integer = 40000
    Private Const HTTPPORT As Integer = 80
    Private Const RTSPPORT As Integer = 554
    Private Const MAXRECORDERS As Integer = 5
    Private Const STARTRTPPORT As Integer = 22200

    Private Const RECONNECTINTERVAL As Integer = 30000
    Private Const INPUTCHECKINTERVAL As Integer = 1000
    Private Const DATASETINTERVAL As Integer = 240000

    Private Const MINTOURRESUMETIMEINTERVAL As Integer = 10
    ''' <summary>
    ''' With PERIODICINTERVAL at 300000 ms (5 minutes), the tick counts below work out to 36 ticks =
    ''' 3 hours, 6 ticks = 30 minutes and 1 tick = 5 minutes.
    ''' </summary>
    Private Const PERIODICINTERVAL As Integer = 300000
    Private Const PERIODICDATACLEANINGTICKS As Integer = 36
    Private Const PERIODICTIMEZONETICKS As Integer = 36
    Private Const PERIODICLICENSECHECKTICKS As Integer = 6
    Private Const PERIODICTIMESYNCTICKS As Integer = 1
    ''' <summary>
    ''' Taken as 100 ns ticks, 1,200,000,000 × 100 ns = 120 s, which matches the 2 minutes in
    ''' ATOMMINUTES.
    ''' </summary>
    Private Const ATOMDIVISOR As Long = 1200000000
    Private Const ATOMMINUTES As Integer = 2

    Private Const PTZDEFAULTSPEED As Integer = 80
    Private Const PTZMAXTOURS As Integer = 100
    Private Const PTZTOURRESUMETIMEDEFAULT As Integer = 90
    Private Const PTZTIMEWINDOWMS As Integer = 30000
    ''' <summary>
    ''' The same span as PTZTIMEWINDOWMS in 100 ns units: 300,000,000 × 100 ns = 30 s = 30000 ms.
    ''' PTZCORELOGREFRESH is 2 minutes in the same units.
    ''' </summary>
    Private Const PTZTIMEWINDOW100NS As Long = 300000000
    Private Const PTZCORELOGREFRESH As Long = 1200000000

    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"

    Private Const DATAREPLICATEINTERVAL As Integer = 90000
    Private Const DATAREPLICATEMAXROWS As Integer = 100
    Private Const BACKUPALARMOFFSET As Integer = 10000000

    Private Const EVENTMAXOPEN As Integer = 2000

    ''' <summary>
    ''' This is the full path of the running assembly, and rootpath below is cut from it.
    ''' </summary>
    Private exepath As String = System.Reflection.Assembly.GetExecutingAssembly.Location()
    ''' <summary>
    ''' rootpath keeps the trailing separator. For example, "C:\srv\x.exe" gives "C:\srv\", and
    ''' every path below is appended to it.
    ''' </summary>
    Private rootpath As String = exepath.Substring(0, exepath.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
    ''' <summary>
    ''' Each folder path ends with the separator, so a file name can be appended directly, for
    ''' example datapath + "x.db".
    ''' </summary>
    Private datapath As String = rootpath + "data" + IO.Path.DirectorySeparatorChar
    Private mailpath As String = rootpath + "mail" + IO.Path.DirectorySeparatorChar
    Private updatepath As String = rootpath + "updates" + IO.Path.DirectorySeparatorChar
    Private updatebinpath As String = rootpath + "updatebin" + IO.Path.DirectorySeparatorChar
    Private addonlprpath As String = rootpath + "lpr" + IO.Path.DirectorySeparatorChar
    Private recordrootpathold As String = rootpath + "record" + IO.Path.DirectorySeparatorChar
    Private fakepath As String = rootpath + "fake" + IO.Path.DirectorySeparatorChar
    Private msepath As String = rootpath + "mse" + IO.Path.DirectorySeparatorChar
    Private importpath As String = rootpath + "import" + IO.Path.DirectorySeparatorChar
    Private logpath As String = rootpath + "log" + IO.Path.DirectorySeparatorChar

    ''' <summary>
    ''' There are five record roots, one for each slot that MAXRECORDERS allows.
    ''' </summary>
    Private recordrootpaths As String() = New String() {rootpath + "record1" + IO.Path.DirectorySeparatorChar, rootpath + "record2" + IO.Path.DirectorySeparatorChar, rootpath + "record3" + IO.Path.DirectorySeparatorChar, rootpath + "record4" + IO.Path.DirectorySeparatorChar, rootpath + "record5" + IO.Path.DirectorySeparatorChar}
    Private serverdata As cASQLData
    Private serverset As cASQLResultSet
    Private metadata As cASQLData
    Private recordcontrol As cASQLData
    ''' <summary>
    ''' An upper bound of 4 gives indices 0 to 4, which is five entries, the same count as
    ''' recordrootpaths and recorders.
    ''' </summary>
    Private recorddata(4) As cASQLData
    Private serverdataset As New cServerDataSet
    Private administratordataset As New cAdministratorDataSet
    Private datacontext As Integer

    Private serverid As Int16
    Private servername As String
    Private serverdevices As Integer
    Private serveravailableoffline As Integer
    Private serverreplicatedata1 As Integer
    Private serversessionid As Int64
    Private serveraesstring As String
    Private serveraeskey As Byte()

    Private keyadmin As String
    Private keylocalip As String
    Private keymulticastsourceip As String
    Private keyforcedserverid As Int16
    Private keylanguagecode As String
    Private startupcompleted As Boolean
    ''' <summary>
    ''' delayedstart accepts only these codes from language.ini. Any other value falls back to "en".
    ''' </summary>
    Private languagecodes As String() = New String() {"en", "cz"}
    Private startflag As Boolean

    ''' <summary>
    ''' This is an Integer so that Interlocked.CompareExchange can switch it from 0 to 1 exactly
    ''' once across OnStop and OnShutdown.
    ''' </summary>
    Private shutdownflag As Integer
    Private sharedmutex As New cSharedMutex
    ''' <summary>
    ''' These events are created signalled, so the first WaitOne on each returns at once and resets
    ''' the event.
    ''' </summary>
    Private centralhandle As New AutoResetEvent(True)
    Private eventloghandle As New AutoResetEvent(True)

    Private connectionprovider As cMasterListener
    Private administratorcommander As cCommander
    Private WithEvents clientcommander As cCommander
    Private timer As cTimer
    Private periodictimer As Timer
    Private datasettimer As Timer
    Private administratorwatchdog As Timer

    Private recordersenderprovider As cMediaSenderProvider
    ''' <summary>
    ''' An upper bound of MAXRECORDERS - 1 gives exactly MAXRECORDERS slots, indexed 0 to 4.
    ''' </summary>
    Private recorders As cMediaRecorder() = New cMediaRecorder(MAXRECORDERS - 1) {}
    Private recordertimehandle As New AutoResetEvent(True)
    Private recorderstates As New Dictionary(Of Int16, cRecordingStatus)()

    Private basematrix As cMatrix
    Private uploadmatrix As cUploadMatrix
    Private apinetreceiver As cAPINetReceiver
    ''' <summary>
    ''' Each per-device array below has upper bound 399, so it holds 400 slots indexed 0 to 399. All
    ''' of them are the same size, so one index reaches matching entries across the arrays.
    ''' </summary>
    Private basedevicedescriptors As cDeviceDescriptor() = New cDeviceDescriptor(399) {}
    Private basemjpegparsers As cMJPEGParser() = New cMJPEGParser(399) {}
    Private baseaudioparsers As cAudioParser() = New cAudioParser(399) {}
    Private basertspparsers As cRTSPParser() = New cRTSPParser(399) {}
    Private baseonvifrtspparsers As cONVIFRTSPParser() = New cONVIFRTSPParser(399) {}
    Private basemotionparsers As cMotionParser() = New cMotionParser(399) {}
    Private baseioparsers As cIOParser() = New cIOParser(399) {}
    Private baseeventparsers As cEventParser() = New cEventParser(399) {}
    Private baseptzdrivers As cBasePTZDriver() = New cBasePTZDriver(399) {}
    Private baseregulartours As cTour() = New cTour(399) {}
    Private baseeventtours As cTour() = New cTour(399) {}
    Private baseippings As cIPPing() = New cIPPing(399) {}
    Private basemotiondetectors As cMotionDetector() = New cMotionDetector(399) {}
    Private baseedgestorage As cAxisEdgeStorage() = New cAxisEdgeStorage(399) {}

    Private eventsourcetimers As New Dictionary(Of Integer, cEventTimer)
    Private eventhandletimers As New Dictionary(Of Integer, cEventTimer)
    Private eventdictionary As New Dictionary(Of String, cEvent)
    Private eventrecorderid As Int64
    Private eventserverid As Int64

    Private netmanager As cNetManager
    Private atssystem As sSystem

    Private metadataclientcontext As Int16 = -1
    Private metadatacode As String
    Private metadatadeviceid As Int16
    Private metadataqueue As New Queue(Of cMetadataState)
    ''' <summary>
    ''' The thread is built along with the instance. Constructing a Thread does not start it.
    ''' </summary>
    Private metadatathread As New Thread(AddressOf metadatathreadwork)
    Private metadataqueuehandle As New AutoResetEvent(True)
    Private metadatastatehandle As New ManualResetEvent(False)
    Private metadataclosehandle As New ManualResetEvent(False)

    Private mainmailer As New cMailSender

    Private connectiondeskey As Byte() = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private connectiondesiv As Byte() = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private connectionaeskey As Byte() = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0,
        &H0, &H0, &H0, &H0}
    Private connectionaesiv As Byte() = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0,
        &H0, &H0, &H0, &H0}

    Private updater As cUpdate
    Private lprengine As cLPREngineBase
    Private virtualserver As cTCPPortForwarder
    Private dynamicschedulelist As New List(Of Integer)
    Private dynamicsourcelist As New Dictionary(Of Integer, Boolean)
    Private clusterserverid As Int16
    Private clusterdataset As cServerDataSet
    Private clusterrecorderid As Integer
    Private livestates As New Dictionary(Of Int16, Integer)
    Private detector As cHTTPDetector
    Private detectordynamicid As Long
    Private detectorparams As cAsyncDetectParams
    Private wsdiscovery As cWSDiscovery

    Private datareplicationtimer As Timer
    Private datareplicationrunning As Boolean
    Private datareplicationstep As Integer

    Private checktimer As Timer
    Private checksignal As Boolean
    Private checkhandle As New AutoResetEvent(True)

    Private islicensehackedlast As Boolean
    Private islicensehackednow As Boolean

    Private mediastorestatdictionary As Dictionary(Of Int16, Int64)

    Private globalloglevel As Integer
    Private atommapengine As New cAtomMapEngine

    Private clientmediareceivers As New Dictionary(Of Long, cTCPServerReceiver)
    Private clientmediahandle As New AutoResetEvent(True)
    Private clientmediaconnectionid As Int64

    Private periodicdatacleaningcounter As Integer = -1
    Private periodictimezonecounter As Integer = -1
    Private periodiclicencecheckcounter As Integer
    Private periodictimesynccounter As Integer
    Private periodicdeviceid As Int16 = 1

    Private bookmarkid As Int64
#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only the designer container is disposed here, and only on an explicit dispose.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <MTAThread()> _
    Public Shared Sub Main()
        Dim acquired As Boolean
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        Dim updatemutex As Mutex
        Try
            ' OpenExisting throws when no mutex with this name exists. In that case the service
            ' starts without probing.
            updatemutex = Mutex.OpenExisting("Global\NORTEVIO_UPDATE_MUTEX")
        Catch ex As Exception
            GoTo startservice
        End Try
        acquired = False
        Try
            ' A timeout of 0 tests the mutex without blocking. Any exception, including one for an
            ' abandoned mutex, counts as not acquired.
            acquired = updatemutex.WaitOne(0, False)
        Catch ex As Exception
            acquired = False
        End Try
        ' If another holder owns the update mutex, Main returns and the service never runs.
        If Not acquired Then Return
        ' The mutex served only as a probe, so it is released at once and not held while the
        ' service runs.
        updatemutex.ReleaseMutex()
startservice:
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New sServer}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.EventLog1.Log = "NORTEVIO"
        Me.EventLog1.Source = "NORTEVIO Server service"
        Me.AutoLog = False
        Me.CanShutdown = True
        Me.ServiceName = "NORTEVIO Server"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Private Sub unhandledhandler(ByVal sender As System.Object, ByVal args As UnhandledExceptionEventArgs)
        ' delayedstart registers this handler. It sends the formatted exception to the log as an
        ' Error entry.
        writeloginfo(getexceptiontext(DirectCast(args.ExceptionObject, Exception)), EventLogEntryType.Error)
    End Sub

    Private Function getexceptiontext(ByVal e As Exception) As String
        ' Null Message and StackTrace become empty strings. Only one level of InnerException is
        ' appended.
        Dim result As String = "MESSAGE " + atssystem.version + ": " + mIfS(e.Message Is Nothing, "", e.Message) + " STACKTRACE: " + mIfS(e.StackTrace Is Nothing, "", e.StackTrace)
        If e.InnerException IsNot Nothing Then
            If e.InnerException.Message IsNot Nothing Then result += " INNER MESSAGE: " + e.InnerException.Message
            If e.InnerException.StackTrace IsNot Nothing Then result += " INNER STACKTRACE: " + e.InnerException.StackTrace
        End If
        ' The text is cut to at most 32766 characters before it is returned.
        If result.Length > 32766 Then
            result = result.Substring(0, 32766)
        End If
        Return result
    End Function

    <MTAThread()> _
    Protected Overrides Sub OnStart(ByVal args As String())
        globalloglevel = 0
        ' UBound = 1 means exactly two arguments. For example {"loglevel", "3"} passes "3" to
        ' ParseValue. Any other argument count leaves globalloglevel at 0.
        If UBound(args) = 1 Then
            Select Case args(0)
                Case "loglevel"
                    ParseValue(args(1), globalloglevel)
            End Select
        End If

        ' OnStart returns without waiting. The checks and attachment run later on a pool thread.
        ThreadPool.QueueUserWorkItem(AddressOf delayedstart)
    End Sub

    Protected Overrides Sub OnStop()
        ' CompareExchange returns the earlier value. A second stop or shutdown sees 1 and returns
        ' without logging or tearing anything down.
        If Interlocked.CompareExchange(shutdownflag, 1, 0) = 1 Then Return
        writeloginfo("Service stopping.", EventLogEntryType.Information)
        sharedmutex.ReleaseWait()
        ' startflag is set only after all four checks pass. A stop caused by a failed check
        ' therefore skips shutdowncore.
        If startflag Then shutdowncore()
        writeloginfo("Service stopped.", EventLogEntryType.Information)
    End Sub

    Protected Overrides Sub OnShutdown()
        If Interlocked.CompareExchange(shutdownflag, 1, 0) = 1 Then Return
        writeloginfo("Service stopping.", EventLogEntryType.Information)
        sharedmutex.ReleaseWait()
        If startflag Then shutdowncore()
        writeloginfo("Service stopped.", EventLogEntryType.Information)
    End Sub

    Private Sub delayedstart(ByVal state As Object)
        ' If the lock cannot be taken, startup ends without calling Stop.
        If Not centrallock() Then Return

        ' The checks run in this order, and the first failure stops the rest. The lock is released
        ' before Stop, so OnStop does not run while this thread still holds it.
        If Not checkmdbdata() Then
            centralunlock()
            Me.Stop()
            Return
        End If

        If Not checkdbdata() Then
            centralunlock()
            Me.Stop()
            Return
        End If

        If Not checkfiles() Then
            centralunlock()
            Me.Stop()
            Return
        End If

        If Not checkimportdata() Then
            centralunlock()
            Me.Stop()
            Return
        End If

        ' This is set before any attachment. A stop from here on runs shutdowncore even if
        ' attachment is still partway through.
        startflag = True

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf unhandledhandler
        SetErrorMode(SEM_FAILCRITICALERRORS)
        ' This callback serves every HTTPS request made through ServicePointManager in the
        ' process, not just the requests of one component.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf certificatecallback

        attachdbdata()
        preparedataqueries()
        startupclear()
        readsystem()
        readserverdataset()

        ' These defaults stay in place when server.ini is missing or cannot be opened.
        keyadmin = "127.0.0.1"
        keylocalip = ""
        keymulticastsourceip = ""
        keyforcedserverid = 0
        If IO.File.Exists(rootpath + "server.ini") Then
            Dim reader As StreamReader = Nothing
            Dim data As String = Nothing
            ' Every file step swallows its own exception. A failed open skips the whole block and
            ' leaves the defaults above.
            Try : reader = New StreamReader(rootpath + "server.ini") : Catch ex As Exception : End Try
            If reader IsNot Nothing Then
                Try : data = reader.ReadToEnd() : Catch ex As Exception : End Try
                Try : reader.Close() : Catch ex As Exception : End Try
                keyadmin = ConfigExtract(data, "ADMIN")
                keylocalip = ConfigExtract(data, "LOCALIP")
                keymulticastsourceip = ConfigExtract(data, "MULTICASTSOURCEIP")

                Dim address As System.Net.IPAddress = Nothing
                ' Text that does not parse as an IP address is reset to "", so later code sees
                ' either a valid address or nothing.
                If keylocalip <> "" AndAlso Not System.Net.IPAddress.TryParse(keylocalip, address) Then keylocalip = ""
                If keymulticastsourceip <> "" AndAlso Not System.Net.IPAddress.TryParse(keymulticastsourceip, address) Then keymulticastsourceip = ""

                ' An empty ADMIN entry falls back to the loopback address rather than staying
                ' empty.
                If keyadmin = "" Then keyadmin = "127.0.0.1"
                Dim tempstring As String = ConfigExtract(data, "FORCEDSERVERID")
                ' keyforcedserverid was preset to 0 above, before the FORCEDSERVERID value is
                ' parsed into it.
                ParseValue(tempstring, keyforcedserverid)
            End If
        End If
        Dim reader2 As StreamReader = Nothing
        keylanguagecode = ""
        If IO.File.Exists(rootpath + "language.ini") Then
            Try : reader2 = New StreamReader(rootpath + "language.ini") : Catch ex As Exception : End Try
            If reader2 IsNot Nothing Then
                Try : keylanguagecode = reader2.ReadToEnd() : Catch ex As Exception : End Try
                ' Trimming and lowering make a file holding " CZ" followed by a line break match
                ' "cz".
                keylanguagecode = keylanguagecode.Trim.ToLowerInvariant()

                Try : reader2.Close() : Catch ex As Exception : End Try
            End If
        End If
        Dim native As Boolean
        ' The code is compared exactly against each entry. For example "de" matches nothing, so it
        ' becomes "en". An empty file also gives "en".
        For i As Integer = 0 To UBound(languagecodes)
            If keylanguagecode = languagecodes(i) Then
                native = True
                Exit For
            End If
        Next
        If Not native Then keylanguagecode = "en"
        ' mailpath already ends with the separator. For "cz" this gives rootpath + "mail\cz\".
        mailpath = mailpath + keylanguagecode + IO.Path.DirectorySeparatorChar

        attachspecialtimers()
        attachconnectionprovider1()
        attachthreads()
        checksignal = True
        ' The first check callback fires after 120000 ms (2 minutes) and then every 2 minutes.
        checktimer = New Timer(AddressOf checktimercallback, Nothing, 120000, 120000)
        writeloginfo("Service started.", EventLogEntryType.Information)

        ' The central lock is held from the first check until every attachment is done.
        centralunlock()

        ' The watchdog handler runs once here, on the startup thread, after the lock is released.
        administratorwatchdogelapsed(Nothing)
    End Sub


    ''' <summary>
    ''' This is the ANSI form of the Win32 call. The caller supplies StringBuilder buffers together
    ''' with their sizes, and the serial number, maximum component length and flags come back
    ''' through the ByRef arguments.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetVolumeInformationA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function GetVolumeInformation _
   (<MarshalAs(UnmanagedType.LPStr)> ByVal root As String, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal volumename As Text.StringBuilder, _
    ByVal volumenamesize As UInteger, _
    ByRef serialnumber As UInteger, _
    ByRef maxlength As UInteger, _
    ByRef flags As UInteger, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal filesystemname As Text.StringBuilder, _
    ByVal filesystemnamesize As UInteger _
    ) As Boolean
    End Function

End Class
