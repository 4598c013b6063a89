' Drives an ONVIF pan/tilt/zoom camera through SOAP web-service clients and queues every device
' call on the thread pool. Two timers start at construction. One refreshes a name-to-token preset
' dictionary. The other runs a chain: the media profile fetch leads to the PTZ
' configuration-options fetch, which fills the velocity spaces and timeout, stops its own timer
' and sets ptzinitialized. Movement commands are dropped until that chain has finished. Each
' asynchronous call carries a cAsyncPTZParams, and a thread-pool wait on its event cancels the
' call if the completion handler does not signal within the per-request timeout.
Imports System.Threading
Imports zalvatra.cUtility
Imports dalvenia
Imports atscomm.cConvert
Imports atscomm.cTimers
Imports System.Net
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Public Class cONVIFPTZDriver101
    Inherits cBasePTZDriver

    ''' <summary>
    ''' Per-request wait in milliseconds for a non-zero continuous move; if the completion handler
    ''' has not signalled by then, timeoutcallback cancels the call.
    ''' </summary>
    Private Const NORMALTIMEOUT As Integer = 2000
    ''' <summary>
    ''' Longer wait in milliseconds used for stop commands (zero speed) and for every preset,
    ''' profile and configuration call.
    ''' </summary>
    Private Const ZEROTIMEOUT As Integer = 5000
    ''' <summary>
    ''' Minimum gap, in the units of timer.GetRelativeTimeStamp, between two non-zero move commands;
    ''' stop commands skip this filter.
    ''' </summary>
    Private Const TIMEFILTER As Long = 300000
    ''' <summary>
    ''' Prefix joined with the numeric preset id to form the preset name stored on the device, so
    ''' ids map to names without any lookup table.
    ''' </summary>
    Private Const PRESETPREFIX As String = "ATEASPRESET"
    ''' <summary>
    ''' The preset dictionary is re-read this often in milliseconds for as long as the driver is
    ''' open.
    ''' </summary>
    Private Const PRESETPOLLINTERVAL As Integer = 240000
    ''' <summary>
    ''' Profile polling interval in milliseconds; this timer is halted once the configuration
    ''' options have been read.
    ''' </summary>
    Private Const PTZPOLLINTERVAL As Integer = 120000
    ''' <summary>
    ''' Requested device-side move timeout in seconds, clamped into the device's advertised range
    ''' before use.
    ''' </summary>
    Private Const PTZTIMEOUT As Integer = 300


    Private profiletoken As String
    Private servicemediaaddress As String
    Private serviceptzaddress As String
    ''' <summary>
    ''' Timestamp of the last move actually queued; a filtered command does not update it, so the
    ''' gap is always measured from the last sent command.
    ''' </summary>
    Private lastcommandstamp As Long
    Private commandstamp As Long
    ''' <summary>
    ''' Keyed by preset name and holding the device token; it is replaced wholesale by getpresets
    ''' and guarded by presethandle.
    ''' </summary>
    Private presetdictionary As New Dictionary(Of String, cDevicePreset)
    ''' <summary>
    ''' Integer rather than Boolean so it can be set with Interlocked.Exchange from a thread-pool
    ''' callback; zero until the first successful getpresets.
    ''' </summary>
    Private presetsinitialized As Integer
    Private ptzconfigurationtoken As String
    Private ptzdefaultcontinuouspantiltvelocityspace As String
    Private ptzdefaultcontinuouszoomvelocityspace As String
    Private ptzdefaulttimeout As String
    Private ptzdefaulttimeoutseconds As Integer
    Private ptztimeoutmin As String
    Private ptztimeoutmax As String
    Private ptztimeoutminseconds As Integer
    Private ptztimeoutmaxseconds As Integer
    Private ptztimeoutsupported As Boolean
    Private ptzrealtimeout As String
    Private ptzdefaultgenericpantiltvelocityspace As String
    Private ptzdefaultgenericzoomvelocityspace As String
    ''' <summary>
    ''' Stays zero until the profile and configuration-options chain completes; sendnextptzcommand
    ''' refuses to send anything before then.
    ''' </summary>
    Private ptzinitialized As Integer
    ''' <summary>
    ''' An auto-reset event created signalled, used as a mutual-exclusion lock: WaitOne takes it and
    ''' Set releases it around every dictionary access.
    ''' </summary>
    Private presethandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Same lock pattern, guarding ptztimer so Close cannot dispose and clear it while the options
    ''' callback is halting it.
    ''' </summary>
    Private ptztimerhandle As New AutoResetEvent(True)
    Private presettimer As Timer
    Private ptztimer As Timer
    Private fullmediaaddress As String
    Private fullptzaddress As String
    Private onvifauthtype As Integer

    ''' <summary>
    ''' Stores the profile token and service paths, resolves the full media and PTZ URLs once
    ''' through the base class, then starts both polling timers.
    ''' </summary>
    Public Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal continuouszoom As Boolean, ByVal usessl As Integer, ByVal token As String, ByVal dynamicmediaaddress As String, ByVal dynamicptzaddress As String, ByVal authtype As Integer)
        MyBase.New(address, port, username, password, continuouszoom, usessl, True)
        Me.profiletoken = token
        Me.servicemediaaddress = dynamicmediaaddress
        Me.serviceptzaddress = dynamicptzaddress
        Me.onvifauthtype = authtype
        Me.fullmediaaddress = Me.getfulladdress(servicemediaaddress)
        Me.fullptzaddress = Me.getfulladdress(serviceptzaddress)

        'start the timers that will automatically refresh the preset dictionary and the ptz parameters
        presettimer = New Timer(AddressOf presettimercallback, Nothing, 0, PRESETPOLLINTERVAL)
        ' A due time of zero makes both timers fire at once on a pool thread, so preset and
        ' profile fetches begin before the constructor's caller uses the driver.
        ptztimer = New Timer(AddressOf ptztimercallback, Nothing, 0, PTZPOLLINTERVAL)

    End Sub

    ''' <summary>
    ''' The preset timer is stopped without the lock. The PTZ timer is stopped under ptztimerhandle
    ''' and set to Nothing so a late configuration callback skips it.
    ''' </summary>
    Public Overrides Sub Close()
        'kill the timers
        presettimer.Change(Timeout.Infinite, Timeout.Infinite)
        presettimer.Dispose()
        ' Waiting here serialises with the options callback, which may be calling Change on the
        ' same timer at that moment.
        ptztimerhandle.WaitOne()
        ptztimer.Change(Timeout.Infinite, Timeout.Infinite)
        ptztimer.Dispose()
        ptztimer = Nothing
        ptztimerhandle.Set()
    End Sub

    ''' <summary>
    ''' Combines any buffered pan/tilt and zoom requests into one ContinuousMove request, empties
    ''' both buffers, applies the rate filter and queues the call.
    ''' </summary>
    Protected Overrides Sub sendnextptzcommand()
        'Do not attempt to send ptz commands if the driver has not been initialized'
        If Me.ptzinitialized = 0 Then
            Exit Sub
        End If
        Dim pantiltmode As Integer
        Dim zoommode As Integer
        Dim ptzclient As dalvenia.PTZ
        Dim commandtimeout As Integer = NORMALTIMEOUT

        Dim ptzparams As New cAsyncPTZParams
        ptzparams.command = "ptz"

        If Me.pantiltcommand.type > 0 Then
            ptzparams.pantilt = True
            ptzparams.speedpan = Me.pantiltcommand.value1
            ptzparams.speedtilt = Me.pantiltcommand.value2
            'the command is being sent now: empty the buffer
            Me.pantiltcommand.type = 0
            pantiltmode = 1
            ' A zero pan and tilt speed is a stop, so it gets the longer wait and is exempt from
            ' the rate filter below.
            If ptzparams.speedpan = 0 And ptzparams.speedtilt = 0 Then commandtimeout = ZEROTIMEOUT
        End If

        If Me.zoomcommand.type > 0 Then
            ptzparams.zoom = True
            ptzparams.speedzoom = Me.zoomcommand.value1
            ' the command is being sent now: empty the buffer
            Me.zoomcommand.type = 0
            zoommode = 2
            ' Either axis stopping is enough to switch the whole combined request to the stop
            ' timeout.
            If ptzparams.speedzoom = 0 Then commandtimeout = ZEROTIMEOUT
        End If

        ' Recorded before the filter check, but copied into lastcommandstamp only once the command
        ' is actually queued.
        Me.commandstamp = timer.GetRelativeTimeStamp()
        'do not send non-zero commands less than 300 msecs apart'
        If commandtimeout = NORMALTIMEOUT AndAlso (Me.commandstamp - Me.lastcommandstamp) < TIMEFILTER Then Exit Sub
        ' A new SOAP client is made for every request; its completion handler disposes it.
        ptzclient = New dalvenia.PTZ
        Me.setupsoapclient(1, ptzclient, onvifauthtype)
        ptzparams.onvifptz = ptzclient
        ptzparams.timeout = commandtimeout
        Me.lastcommandstamp = Me.commandstamp
        ' Marks which axes are in flight: 1 for pan/tilt only, 2 for zoom only, 3 for both (1 +
        ' 2).
        Me.pendingptzcommand.type = pantiltmode + zoommode
        'this call will return immediately'
        ThreadPool.QueueUserWorkItem(AddressOf Me.onvifptzcontinuousmove, ptzparams)
    End Sub

    Protected Overrides Sub sendnextpantiltcommand()

    End Sub

    Protected Overrides Sub sendnextzoomcommand()

    End Sub

    ''' <summary>
    ''' Ignored until presets have loaded, since the token lookup depends on the dictionary. An
    ''' unknown name yields a Nothing token, which is passed to SetPreset as is.
    ''' </summary>
    Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
        If Me.presetsinitialized = 0 Then Exit Sub

        Dim ptzclient As New dalvenia.PTZ
        Dim ptzparams As New cAsyncPTZParams
        Me.setupsoapclient(1, ptzclient, Me.onvifauthtype)
        ptzparams.onvifptz = ptzclient
        ptzparams.timeout = ZEROTIMEOUT
        ptzparams.command = "setpreset"
        ptzparams.presetid = presetid
        ptzparams.presetname = Me.getpresetnameforid(presetid)
        ' For id 7 the name is ATEASPRESET7; the token is whatever the device reported for that
        ' name on the last refresh.
        ptzparams.presettoken = Me.getpresettokenforname(ptzparams.presetname)
        'this call will return immediately'
        ThreadPool.QueueUserWorkItem(AddressOf Me.onvifptzsetpreset, ptzparams)
    End Sub

    ''' <summary>
    ''' Moves to a stored preset at a speed whose value is scaled by 1/100 in onvifptzgotopreset.
    ''' </summary>
    Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)
        Dim ptzclient As New dalvenia.PTZ
        Dim ptzparams As New cAsyncPTZParams
        Me.setupsoapclient(1, ptzclient, Me.onvifauthtype)
        ptzparams.onvifptz = ptzclient
        ptzparams.timeout = ZEROTIMEOUT
        ptzparams.command = "gotopreset"
        ptzparams.presetid = presetid
        ptzparams.presetspeed = speed
        ptzparams.presetname = Me.getpresetnameforid(presetid)
        ptzparams.presettoken = Me.getpresettokenforname(ptzparams.presetname)
        ' In Visual Basic, Nothing compares equal to an empty string, so a preset missing from the
        ' dictionary stops the request here.
        If ptzparams.presettoken = "" Then Exit Sub

        'this call will return immediately'
        ThreadPool.QueueUserWorkItem(AddressOf Me.onvifptzgotopreset, ptzparams)
    End Sub

    ''' <summary>
    ''' Removes a preset by token; the dictionary entry is dropped only once the device confirms
    ''' success.
    ''' </summary>
    Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
        Dim ptzclient As New dalvenia.PTZ
        Dim ptzparams As New cAsyncPTZParams
        Me.setupsoapclient(1, ptzclient, Me.onvifauthtype)
        ptzparams.onvifptz = ptzclient
        ptzparams.timeout = ZEROTIMEOUT
        ptzparams.command = "deletepreset"
        ptzparams.presetid = presetid
        ptzparams.presetname = Me.getpresetnameforid(presetid)
        ptzparams.presettoken = Me.getpresettokenforname(ptzparams.presetname)
        If ptzparams.presettoken = "" Then Exit Sub

        'this call will return immediately'
        ThreadPool.QueueUserWorkItem(AddressOf Me.onvifptzremovepreset, ptzparams)
    End Sub

    Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)

    End Sub

    Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)

    End Sub

    'preset dictionary'
    Private Sub sendgetpresetscommand()

        ' Invoked by the preset timer and after every successful SetPreset, so a newly created
        ' preset gets its device token in the dictionary.
        Dim ptzclient As New dalvenia.PTZ
        Dim ptzparams As New cAsyncPTZParams
        Me.setupsoapclient(1, ptzclient, Me.onvifauthtype)
        ptzparams.onvifptz = ptzclient
        ptzparams.timeout = ZEROTIMEOUT
        ptzparams.command = "getpresets"
        'this call will return immediately'
        ThreadPool.QueueUserWorkItem(AddressOf Me.onvifptzgetpresets, ptzparams)
    End Sub

    'ptz timeout and ptz parameters'
    Private Sub sendgetprofilecommand()
        ' Uses address selector 0, so the client targets the media service URL rather than the PTZ
        ' one.
        Dim media As New dalvenia.MediaBinding
        Dim ptzparams As New cAsyncPTZParams
        Me.setupsoapclient(0, media, Me.onvifauthtype)
        ptzparams.onvifmedia = media
        ptzparams.timeout = ZEROTIMEOUT
        ptzparams.command = "getprofile"
        'this call will return immediately'
        ThreadPool.QueueUserWorkItem(AddressOf Me.onvifmediagetprofile, ptzparams)
    End Sub

    ''' <summary>
    ''' Only reached from the profile callback, after ptzconfigurationtoken has been filled.
    ''' </summary>
    Private Sub sendgetconfigurationoptionscommand()
        Dim ptzclient As New dalvenia.PTZ
        Dim ptzparams As New cAsyncPTZParams
        Me.setupsoapclient(1, ptzclient, Me.onvifauthtype)
        ptzparams.onvifptz = ptzclient
        ptzparams.timeout = ZEROTIMEOUT
        ptzparams.command = "getconfigurationoptions"
        'this call will return immediately'
        ThreadPool.QueueUserWorkItem(AddressOf Me.onvifptzgetconfigurationoptions, ptzparams)
    End Sub

    ''' <summary>
    ''' Builds the velocity vector from the buffered speeds. Integers are divided by 100, so 50
    ''' becomes 0.5 and -100 becomes -1.0. The call goes out with the profile's default continuous
    ''' spaces and the clamped timeout.
    ''' </summary>
    Private Sub onvifptzcontinuousmove(ByVal state As Object)
        Dim onvifptz As dalvenia.PTZ
        Dim ptzparams As cAsyncPTZParams
        Dim speed As New dalvenia.PTZSpeed

        ptzparams = CType(state, cAsyncPTZParams)
        onvifptz = ptzparams.onvifptz
        If ptzparams.pantilt Then
            speed.PanTilt = New dalvenia.Vector2D
            speed.PanTilt.space = Me.ptzdefaultcontinuouspantiltvelocityspace
            speed.PanTilt.x = ptzparams.speedpan / 100.0F
            speed.PanTilt.y = ptzparams.speedtilt / 100.0F
        End If
        If ptzparams.zoom Then
            speed.Zoom = New dalvenia.Vector1D
            speed.Zoom.space = Me.ptzdefaultcontinuouszoomvelocityspace
            speed.Zoom.x = ptzparams.speedzoom / 100.0F
        End If

        ' The handler is attached before the call starts, so a completion that fires quickly is
        ' still delivered.
        AddHandler onvifptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
        Try
            ' After the call starts, a one-shot wait on the request's event runs timeoutcallback
            ' either when the event is set or when the timeout elapses.
            onvifptz.ContinuousMoveAsync(Me.profiletoken, speed, Me.ptzrealtimeout, ptzparams)
        Catch ex As Exception
            'the assumption is that if the web service call throws an exception something is wrong with the Device'
            'therefore, exit immediately and discontinue processing of this and subsequent ptz commands'
            onvifptzcontinuousmovecallback(onvifptz, Nothing)
            Exit Sub
        End Try
        'this call will return immediately'
        ThreadPool.RegisterWaitForSingleObject(ptzparams.waithandle, AddressOf Me.timeoutcallback, ptzparams, ptzparams.timeout, True)

    End Sub

    ''' <summary>
    ''' Runs on completion or when the start of the call throws (e is Nothing then). It detaches and
    ''' disposes the client and signals the event so the timeout wait ends without cancelling.
    ''' </summary>
    Private Sub onvifptzcontinuousmovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifptz As dalvenia.PTZ = CType(sender, dalvenia.PTZ)
        RemoveHandler onvifptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
        onvifptz.Dispose()
        If Not e Is Nothing Then
            Dim ptzparams As cAsyncPTZParams = CType(e.UserState, cAsyncPTZParams)
            If Not ptzparams Is Nothing Then ptzparams.waithandle.Set()
        End If
        ' Called on every path, including the synchronous failure path, so the base class always
        ' regains control after a move attempt.
        Me.continuewithptzcommands()
    End Sub

    Private Sub onvifptzsetpreset(ByVal state As Object)
        Dim onvifptz As dalvenia.PTZ
        Dim ptzparams As cAsyncPTZParams
        ptzparams = CType(state, cAsyncPTZParams)
        onvifptz = ptzparams.onvifptz

        AddHandler onvifptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback

        Try
            onvifptz.SetPresetAsync(Me.profiletoken, ptzparams.presetname, ptzparams.presettoken, ptzparams)
        Catch ex As Exception
            'the assumption is that if the web service call throws an exception something is wrong with the Device'
            'therefore, exit immediately and discontinue processing of this and subsequent ptz commands'
            onvifptzsetpresetcallback(onvifptz, Nothing)
            Exit Sub
        End Try
        'this call will return immediately'
        ThreadPool.RegisterWaitForSingleObject(ptzparams.waithandle, AddressOf Me.timeoutcallback, ptzparams, ptzparams.timeout, True)
    End Sub

    ''' <summary>
    ''' A successful SetPreset triggers a fresh preset read; a failed, cancelled or thrown call
    ''' leaves the dictionary unchanged.
    ''' </summary>
    Private Sub onvifptzsetpresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifptz As dalvenia.PTZ = CType(sender, dalvenia.PTZ)
        Dim ptzparams As cAsyncPTZParams

        RemoveHandler onvifptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback
        onvifptz.Dispose()
        Dim success As Boolean = True
        If Not e Is Nothing Then
            ptzparams = CType(e.UserState, cAsyncPTZParams)
            If Not ptzparams Is Nothing Then
                ptzparams.waithandle.Set()
            End If
        Else
            ptzparams = Nothing
            success = False
        End If

        ' When e is Nothing, success is already False and AndAlso skips the property reads on e.
        If success AndAlso (e.Cancelled Or Not (e.Error Is Nothing)) Then success = False

        If success Then
            Me.sendgetpresetscommand()
        End If
    End Sub

    ''' <summary>
    ''' GotoPreset uses the generic speed spaces found in the configuration options; if none were
    ''' found, the spaces are Nothing and no space is sent.
    ''' </summary>
    Private Sub onvifptzgotopreset(ByVal state As Object)
        Dim onvifptz As dalvenia.PTZ
        Dim ptzparams As cAsyncPTZParams
        Dim speed As New dalvenia.PTZSpeed
        ptzparams = CType(state, cAsyncPTZParams)
        onvifptz = ptzparams.onvifptz

        ' Only the x component carries the speed; tilt speed is fixed at 0, and zoom x receives
        ' the same scaled value as pan.
        speed.PanTilt = New dalvenia.Vector2D
        speed.PanTilt.space = Me.ptzdefaultgenericpantiltvelocityspace
        speed.PanTilt.x = ptzparams.presetspeed / 100.0F
        speed.PanTilt.y = 0
        speed.Zoom = New dalvenia.Vector1D
        speed.Zoom.space = Me.ptzdefaultgenericzoomvelocityspace
        speed.Zoom.x = ptzparams.presetspeed / 100.0F

        AddHandler onvifptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback

        Try
            onvifptz.GotoPresetAsync(Me.profiletoken, ptzparams.presetname, ptzparams.presettoken, speed, ptzparams)
        Catch ex As Exception
            'the assumption is that if the web service call throws an exception something is wrong with the Device'
            'therefore, exit immediately and discontinue processing of this and subsequent ptz commands'
            onvifptzgotopresetcallback(onvifptz, Nothing)
            Exit Sub
        End Try
        'this call will return immediately'
        ThreadPool.RegisterWaitForSingleObject(ptzparams.waithandle, AddressOf Me.timeoutcallback, ptzparams, ptzparams.timeout, True)
    End Sub

    ''' <summary>
    ''' No follow-up action: this handler only detaches and disposes the client and releases the
    ''' timeout wait.
    ''' </summary>
    Private Sub onvifptzgotopresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifptz As dalvenia.PTZ = CType(sender, dalvenia.PTZ)
        RemoveHandler onvifptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback
        onvifptz.Dispose()
        If Not e Is Nothing Then
            Dim ptzparams As cAsyncPTZParams = CType(e.UserState, cAsyncPTZParams)
            If Not ptzparams Is Nothing Then ptzparams.waithandle.Set()
        End If
    End Sub

    Private Sub onvifptzremovepreset(ByVal state As Object)
        Dim onvifptz As dalvenia.PTZ
        Dim ptzparams As cAsyncPTZParams
        ptzparams = CType(state, cAsyncPTZParams)
        onvifptz = ptzparams.onvifptz

        AddHandler onvifptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
        Try
            onvifptz.RemovePresetAsync(Me.profiletoken, ptzparams.presetname, ptzparams.presettoken, ptzparams)
        Catch ex As Exception
            'the assumption is that if the web service call throws an exception something is wrong with the Device'
            'therefore, exit immediately and discontinue processing of this and subsequent ptz commands'
            onvifptzremovepresetcallback(onvifptz, Nothing)
            Exit Sub
        End Try
        'this call will return immediately'
        ThreadPool.RegisterWaitForSingleObject(ptzparams.waithandle, AddressOf Me.timeoutcallback, ptzparams, ptzparams.timeout, True)
    End Sub

    ''' <summary>
    ''' On confirmed success the entry is removed at once, so a goto or delete for the same id is
    ''' refused before the next timed refresh.
    ''' </summary>
    Private Sub onvifptzremovepresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifptz As dalvenia.PTZ = CType(sender, dalvenia.PTZ)
        Dim ptzparams As cAsyncPTZParams

        RemoveHandler onvifptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
        onvifptz.Dispose()
        Dim success As Boolean = True
        If Not e Is Nothing Then
            ptzparams = CType(e.UserState, cAsyncPTZParams)
            If Not ptzparams Is Nothing Then
                ptzparams.waithandle.Set()
            End If
        Else
            ptzparams = Nothing
            success = False
        End If

        If success AndAlso (e.Cancelled Or Not (e.Error Is Nothing)) Then success = False

        If success Then
            'we do not wait for the next call to the function getpresets since the preset may have disappeared on the device
            presethandle.WaitOne()
            ' The key is the name computed when the request was built, which matches the
            ' dictionary key used by getpresets.
            Me.presetdictionary.Remove(ptzparams.presetname)
            presethandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Sends GetPresets for the stored profile token; the result is handled entirely in
    ''' onvifptzgetpresetscallback.
    ''' </summary>
    Private Sub onvifptzgetpresets(ByVal state As Object)
        Dim onvifptz As dalvenia.PTZ
        Dim ptzparams As cAsyncPTZParams

        ptzparams = CType(state, cAsyncPTZParams)
        onvifptz = ptzparams.onvifptz

        AddHandler onvifptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
        Try
            onvifptz.GetPresetsAsync(Me.profiletoken, ptzparams)
        Catch ex As Exception
            'the assumption is that if the web service call throws an exception something is wrong with the Device'
            'therefore, exit immediately and discontinue processing of this and subsequent ptz commands'
            onvifptzgetpresetscallback(onvifptz, Nothing)
            Exit Sub
        End Try
        'this call will return immediately'
        ThreadPool.RegisterWaitForSingleObject(ptzparams.waithandle, AddressOf Me.timeoutcallback, ptzparams, ptzparams.timeout, True)
    End Sub

    ''' <summary>
    ''' Replaces the whole dictionary with the device's current list. Only a non-null result from a
    ''' call that was neither cancelled nor failed does so; otherwise the previous contents stay.
    ''' </summary>
    Private Sub onvifptzgetpresetscallback(ByVal sender As Object, ByVal e As dalvenia.GetPresetsCompletedEventArgs)
        Dim onvifptz As dalvenia.PTZ = CType(sender, dalvenia.PTZ)
        Dim ptzparams As cAsyncPTZParams
        Dim devicepreset As cDevicePreset
        Dim devicepresets As dalvenia.PTZPreset()

        RemoveHandler onvifptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
        onvifptz.Dispose()

        Dim success As Boolean = True
        If Not e Is Nothing Then
            ptzparams = CType(e.UserState, cAsyncPTZParams)
            If Not ptzparams Is Nothing Then
                ptzparams.waithandle.Set()
            End If
        Else
            ptzparams = Nothing
            success = False
        End If

        ' Reading e.Result throws when the call failed, so success must be settled first; the Try
        ' below also covers other result failures.
        If success AndAlso (e.Cancelled Or Not (e.Error Is Nothing)) Then success = False

        devicepresets = Nothing
        If success Then
            Try
                devicepresets = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If
        ' A null array and a failed call are treated the same way, which also keeps UBound from
        ' running on Nothing.
        If devicepresets Is Nothing Then success = False

        If success Then
            presethandle.WaitOne()
            Me.presetdictionary.Clear()

            ' Clear and refill happen under one lock hold, so getpresettokenforname never sees a
            ' half-built dictionary.
            For index As Integer = 0 To UBound(devicepresets)
                devicepreset = New cDevicePreset
                devicepreset.token = devicepresets(index).token
                devicepreset.name = devicepresets(index).Name
                If devicepreset.name Is Nothing Then devicepreset.name = ""

                ' When two device presets share a name, the first one in the device's order wins
                ' and the later ones are ignored.
                If Not Me.presetdictionary.ContainsKey(devicepreset.name) Then
                    Me.presetdictionary.Add(devicepreset.name, devicepreset)
                End If
            Next

            presethandle.Set()
            'make sure the presets have been initialized hereafter'
            [Interlocked].Exchange(presetsinitialized, 1)
        End If
    End Sub

    ''' <summary>
    ''' First link of the initialisation chain: it fetches the profile so its PTZ configuration
    ''' token and defaults can be read.
    ''' </summary>
    Private Sub onvifmediagetprofile(ByVal state As Object)
        Dim onvifmedia As dalvenia.MediaBinding
        Dim ptzparams As cAsyncPTZParams

        ptzparams = CType(state, cAsyncPTZParams)
        onvifmedia = ptzparams.onvifmedia

        AddHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
        Try
            onvifmedia.GetProfileAsync(Me.profiletoken, ptzparams)
        Catch ex As Exception
            'the assumption is that if the web service call throws an exception something is wrong with the Device'
            'therefore, exit immediately and discontinue processing of this and subsequent ptz commands'
            onvifmediagetprofilecallback(onvifmedia, Nothing)
            Exit Sub
        End Try
        'this call will return immediately'
        ThreadPool.RegisterWaitForSingleObject(ptzparams.waithandle, AddressOf Me.timeoutcallback, ptzparams, ptzparams.timeout, True)
    End Sub

    ''' <summary>
    ''' Stores the configuration token, the default continuous velocity spaces and the default
    ''' timeout, then starts the configuration-options request. Any failure ends the chain for this
    ''' round; the timer retries later.
    ''' </summary>
    Private Sub onvifmediagetprofilecallback(ByVal sender As Object, ByVal e As dalvenia.GetProfileCompletedEventArgs)
        Dim onvifmedia As dalvenia.MediaBinding = CType(sender, dalvenia.MediaBinding)
        Dim ptzparams As cAsyncPTZParams
        Dim profile As dalvenia.Profile

        RemoveHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
        onvifmedia.Dispose()

        Dim success As Boolean = True
        If Not e Is Nothing Then
            ptzparams = CType(e.UserState, cAsyncPTZParams)
            If Not ptzparams Is Nothing Then
                ptzparams.waithandle.Set()
            End If
        Else
            ptzparams = Nothing
            success = False
        End If

        If success AndAlso (e.Cancelled Or Not (e.Error Is Nothing)) Then success = False

        profile = Nothing
        If success Then
            Try
                profile = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If
        If profile Is Nothing Then success = False
        If Not success Then Exit Sub
        ' A profile without a PTZ configuration leaves ptzinitialized at zero, so moves stay
        ' disabled while polling continues.
        If profile.PTZConfiguration Is Nothing Then Exit Sub
        Me.ptzconfigurationtoken = profile.PTZConfiguration.token
        Me.ptzdefaultcontinuouspantiltvelocityspace = profile.PTZConfiguration.DefaultContinuousPanTiltVelocitySpace
        Me.ptzdefaultcontinuouszoomvelocityspace = profile.PTZConfiguration.DefaultContinuousZoomVelocitySpace
        Me.ptzdefaulttimeout = profile.PTZConfiguration.DefaultPTZTimeout
        ' The timeout is an ISO 8601 duration string; a parse result of -1 is treated as not
        ' supported.
        Me.ptzdefaulttimeoutseconds = parseiso8601duration(Me.ptzdefaulttimeout)
        Me.ptztimeoutsupported = (Me.ptzdefaulttimeoutseconds > -1)

        ' Chained from here so the options request always has the configuration token it needs.
        Me.sendgetconfigurationoptionscommand()


    End Sub

    ''' <summary>
    ''' Requests the options of the configuration found in the profile; ptzconfigurationtoken must
    ''' already be set.
    ''' </summary>
    Private Sub onvifptzgetconfigurationoptions(ByVal state As Object)
        Dim onvifptz As dalvenia.PTZ
        Dim ptzparams As cAsyncPTZParams

        ptzparams = CType(state, cAsyncPTZParams)
        onvifptz = ptzparams.onvifptz

        AddHandler onvifptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
        Try
            ' Targets the PTZ service, so a timeout here can be cancelled through onvifptz.
            onvifptz.GetConfigurationOptionsAsync(Me.ptzconfigurationtoken, ptzparams)
        Catch ex As Exception
            'the assumption is that if the web service call throws an exception something is wrong with the Device'
            'therefore, exit immediately and discontinue processing of this and subsequent ptz commands'
            onvifptzgetconfigurationoptionscallback(onvifptz, Nothing)
            Exit Sub
        End Try
        'this call will return immediately'
        ThreadPool.RegisterWaitForSingleObject(ptzparams.waithandle, AddressOf Me.timeoutcallback, ptzparams, ptzparams.timeout, True)
    End Sub

    ''' <summary>
    ''' Derives the timeout range, finds the generic speed spaces, stops profile polling and finally
    ''' sets ptzinitialized. Every exit before the last step leaves moves disabled and polling
    ''' running.
    ''' </summary>
    Private Sub onvifptzgetconfigurationoptionscallback(ByVal sender As Object, ByVal e As dalvenia.GetConfigurationOptionsCompletedEventArgs)
        Dim onvifptz As dalvenia.PTZ = CType(sender, dalvenia.PTZ)
        Dim ptzparams As cAsyncPTZParams
        Dim configurationoptions As dalvenia.PTZConfigurationOptions

        RemoveHandler onvifptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
        onvifptz.Dispose()

        Dim success As Boolean = True
        If Not e Is Nothing Then
            ptzparams = CType(e.UserState, cAsyncPTZParams)
            If Not ptzparams Is Nothing Then
                ptzparams.waithandle.Set()
            End If
        Else
            ptzparams = Nothing
            success = False
        End If

        If success AndAlso (e.Cancelled Or Not (e.Error Is Nothing)) Then success = False

        configurationoptions = Nothing
        If success Then
            Try
                configurationoptions = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If
        If configurationoptions Is Nothing Then success = False
        If Not success Then Exit Sub

        ' Missing min and max values are marked -1, the same marker an unparsable duration
        ' produces.
        If Not configurationoptions.PTZTimeout Is Nothing Then
            Me.ptztimeoutmin = configurationoptions.PTZTimeout.Min
            Me.ptztimeoutmax = configurationoptions.PTZTimeout.Max
            Me.ptztimeoutminseconds = parseiso8601duration(Me.ptztimeoutmin)
            Me.ptztimeoutmaxseconds = parseiso8601duration(Me.ptztimeoutmax)
        Else
            Me.ptztimeoutminseconds = -1
            Me.ptztimeoutmaxseconds = -1
        End If

        ' The timeout is used only if the default and both limits all parsed; one -1 disables it.
        If (Me.ptztimeoutsupported AndAlso (Me.ptztimeoutminseconds = -1 Or Me.ptztimeoutmaxseconds = -1)) Then
            Me.ptztimeoutsupported = False
        End If
        ' An unknown lower bound becomes 0 and an unknown upper bound becomes Integer.MaxValue, so
        ' the clamp below needs no special cases.
        If Me.ptztimeoutminseconds = -1 Then Me.ptztimeoutminseconds = 0
        If Me.ptztimeoutmaxseconds = -1 Then Me.ptztimeoutmaxseconds = Integer.MaxValue

        ' If no generic space is found, the space stays Nothing and no space is sent.
        Me.ptzdefaultgenericpantiltvelocityspace = Nothing
        Me.ptzdefaultgenericzoomvelocityspace = Nothing

        'there is a conspicuous lack of documentation in the interoperability guidelines document.'
        'Q: how do you know which is the generic speed space of all possible options?'
        'A: perhaps you assume that the first generic space you find is the one, but this is risky.'
        'instead, the space is generic when it ends with /genericspeedspace.'
        'so, here's the correct way to scan'

        If Not (configurationoptions.Spaces Is Nothing) Then
            Dim index As Integer

            If Not (configurationoptions.Spaces.PanTiltSpeedSpace Is Nothing) Then

                For index = 0 To UBound(configurationoptions.Spaces.PanTiltSpeedSpace)
                    ' Trailing slashes are removed before the case-insensitive suffix test, so a
                    ' URI ending in /GenericSpeedSpace/ still matches. The first match is kept.
                    If configurationoptions.Spaces.PanTiltSpeedSpace(index).URI.TrimEnd("/"c).EndsWith("/genericspeedspace", StringComparison.OrdinalIgnoreCase) Then
                        Me.ptzdefaultgenericpantiltvelocityspace = configurationoptions.Spaces.PanTiltSpeedSpace(index).URI
                        Exit For
                    End If
                Next

            End If

            If Not (configurationoptions.Spaces.ZoomSpeedSpace Is Nothing) Then

                For index = 0 To UBound(configurationoptions.Spaces.ZoomSpeedSpace)
                    ' Zoom is matched on its own suffix in the zoom space list, independently of
                    ' pan/tilt; either one may stay Nothing.
                    If configurationoptions.Spaces.ZoomSpeedSpace(index).URI.TrimEnd("/"c).EndsWith("/zoomgenericspeedspace", StringComparison.OrdinalIgnoreCase) Then
                        Me.ptzdefaultgenericzoomvelocityspace = configurationoptions.Spaces.ZoomSpeedSpace(index).URI
                        Exit For
                    End If
                Next

            End If
        End If

        'stop polling the profile now that the ptz parameters are known'
        Me.ptztimerhandle.WaitOne()
        ' The null check covers Close having already disposed and cleared the timer.
        If Not Me.ptztimer Is Nothing Then Me.ptztimer.Change(Timeout.Infinite, Timeout.Infinite)
        Me.ptztimerhandle.Set()


        ' Clamps 300 seconds into the device range and formats it as an ISO duration. With a range
        ' of 1 to 60 it becomes PT60S, and with a minimum of 400 it becomes PT400S.
        If Me.ptztimeoutsupported Then
            If PTZTIMEOUT < Me.ptztimeoutminseconds Then
                Me.ptzrealtimeout = "PT" & atscomm.cConvert.ToString(Me.ptztimeoutminseconds) & "S"
            ElseIf PTZTIMEOUT > Me.ptztimeoutmaxseconds Then
                Me.ptzrealtimeout = "PT" & atscomm.cConvert.ToString(Me.ptztimeoutmaxseconds) & "S"
            Else
                Me.ptzrealtimeout = "PT" & atscomm.cConvert.ToString(PTZTIMEOUT) & "S"
            End If
        Else
            Me.ptzrealtimeout = Nothing
        End If

        'make sure the ptz device has been initialized hereafter'
        [Interlocked].Exchange(ptzinitialized, 1)
    End Sub

    ''' <summary>
    ''' Points a client at the media service (0) or the PTZ service (1); any other selector leaves
    ''' Url untouched. It then disables the proxy and sets a 10-second HTTP timeout.
    ''' </summary>
    Private Sub setupsoapclient(ByVal address As Integer, ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal authtype As Integer)
        Select Case address
            Case 0
                protocol.Url = Me.fullmediaaddress
            Case 1
                protocol.Url = Me.fullptzaddress
        End Select

        protocol.PreAuthenticate = True
        protocol.Proxy = Nothing
        ' In milliseconds; this is the transport timeout, separate from the per-request wait that
        ' cancels calls.
        protocol.Timeout = 10000
        ' Credentials are applied only when both username and password are non-empty; otherwise
        ' the request goes out unauthenticated.
        If Not (Me.username = "") And Not (Me.password = "") Then
            Me.authenticateprotocol(protocol, Me.username, Me.password, authtype)
        End If
    End Sub

    ''' <summary>
    ''' Type 1 sends a WS-Security username token with a plain-text password and type 2 sends it
    ''' hashed. Any other value skips security entirely.
    ''' </summary>
    Private Sub authenticateprotocol(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)
        Dim assertion As dalvenia.cSecurityAssertion
        Dim policy As Microsoft.Web.Services3.Design.Policy
        Dim usernametoken As Microsoft.Web.Services3.Security.Tokens.UsernameToken

        Select Case type
            Case 1
                usernametoken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendPlainText)

            ' SendHashed sends a password digest built from a nonce and timestamp, so the password
            ' itself is not transmitted in the token.
            Case 2
                usernametoken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed)

            'if the authentication type is none, then exit immediately since the protocol does not need to be authenticated'
            Case Else

                Exit Sub

        End Select

        assertion = New dalvenia.cSecurityAssertion(usernametoken)

        ' The policy is created empty and gets the single assertion added below before it is
        ' attached to the client.
        policy = New Microsoft.Web.Services3.Design.Policy(New Microsoft.Web.Services3.Design.PolicyAssertion() {})

        ' HTTP credentials are set alongside the WS-Security token, so the device can authenticate
        ' at either the HTTP or the SOAP level.
        protocol.Credentials = New NetworkCredential(username, password)

        policy.Assertions.Add(assertion)
        protocol.SetPolicy(policy)
    End Sub

    ''' <summary>
    ''' For id 12 this returns ATEASPRESET12; the same id always maps to the same device-side name.
    ''' </summary>
    Private Function getpresetnameforid(ByVal id As Integer) As String
        Return PRESETPREFIX & atscomm.cConvert.ToString(id)
    End Function

    ''' <summary>
    ''' Returns the device token for a preset name, or Nothing when the name is not in the
    ''' dictionary.
    ''' </summary>
    Private Function getpresettokenforname(ByVal name As String) As String
        presethandle.WaitOne()

        Dim devicepreset As cDevicePreset = Nothing
        Dim token As String
        ' TryGetValue runs under presethandle because the getpresets callback may be clearing and
        ' refilling the dictionary on another thread.
        If Me.presetdictionary.TryGetValue(name, devicepreset) Then
            token = devicepreset.token
        Else
            token = Nothing
        End If

        presethandle.Set()
        Return token
    End Function

    ''' <summary>
    ''' Fires immediately and then every PRESETPOLLINTERVAL milliseconds until Close stops it.
    ''' </summary>
    Private Sub presettimercallback(ByVal state As Object)
        Me.sendgetpresetscommand()
    End Sub

    ''' <summary>
    ''' Fires immediately and then every PTZPOLLINTERVAL milliseconds until the options callback or
    ''' Close stops it.
    ''' </summary>
    Private Sub ptztimercallback(ByVal state As Object)
        Me.sendgetprofilecommand()
    End Sub

    ''' <summary>
    ''' Does nothing when the completion handler set the event first. On a real timeout it cancels
    ''' the PTZ call identified by its params object.
    ''' </summary>
    Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
        If Not timedout Then Exit Sub
        Dim ptzparams As cAsyncPTZParams
        ptzparams = CType(state, cAsyncPTZParams)
        ' Media requests leave onvifptz empty, so a timed-out profile fetch is not cancelled here;
        ' exceptions from CancelAsync are ignored.
        If Not ptzparams.onvifptz Is Nothing Then
            Try
                ptzparams.onvifptz.CancelAsync(ptzparams)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Holds the device token and name for one entry in presetdictionary.
    ''' </summary>
    Private Class cDevicePreset
        Public token As String
        Public name As String
    End Class

    ''' <summary>
    ''' Carries everything one asynchronous request needs. It is passed both as the thread-pool
    ''' state and as the SOAP user state, so each completion handler gets back the same object.
    ''' </summary>
    Private Class cAsyncPTZParams
        Public onvifptz As dalvenia.PTZ
        Public onvifmedia As dalvenia.MediaBinding
        Public timeout As Integer
        ''' <summary>
        ''' Each request gets its own unsignalled event; the completion handler sets it to end the
        ''' timeout wait.
        ''' </summary>
        Public waithandle As New ManualResetEvent(False)
        Public command As String
        Public presetid As Integer
        Public presetspeed As Integer
        Public presetname As String
        Public presettoken As String
        Public pantilt As Boolean
        Public zoom As Boolean
        Public speedpan As Integer
        Public speedtilt As Integer
        Public speedzoom As Integer
    End Class

End Class
