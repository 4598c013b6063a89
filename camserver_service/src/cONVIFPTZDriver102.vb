' Drives an ONVIF pan/tilt/zoom camera through asynchronous WSE SOAP calls on media and PTZ
' bindings. Two timers start at construction and fire at once. One reads the profile's PTZ
' configuration and its options every two minutes until that succeeds; this fills the velocity
' spaces and move timeout, sets ptzinitialized and stops that timer. The other reloads the
' camera's presets into presetdictionary every four minutes and sets presetsinitialized. Each
' request builds a fresh binding and a cAsyncPTZParams, then queues a worker that starts the async
' call and arms a wait that cancels the call if completion has not signalled in time. Completion
' callbacks dispose the binding, signal the wait and update shared state under presethandle.
Imports dalvenia
Imports atscomm
Imports Microsoft.Web.Services3
Imports System.Web.Services.Protocols
Imports System.Net
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security.Tokens

Public Class cONVIFPTZDriver102
    Inherits camserver_service.cBasePTZDriver

    ''' <summary>
    ''' Milliseconds a move may run before it is cancelled; a move with this value is also subject
    ''' to the TIMEFILTER rate limit in sendnextptzcommand.
    ''' </summary>
    Private Const NORMALTIMEOUT As Integer = 2000
    ''' <summary>
    ''' Milliseconds allowed for stop moves and for every preset and setup request; moves with this
    ''' value are never rate limited.
    ''' </summary>
    Private Const ZEROTIMEOUT As Integer = 5000
    ''' <summary>
    ''' Minimum gap between two rate-limited moves, in the units returned by
    ''' timer.GetRelativeTimeStamp.
    ''' </summary>
    Private Const TIMEFILTER As Long = 300000
    ''' <summary>
    ''' Presets are stored on the camera under this prefix plus the numeric id, so a name maps back
    ''' to an id without a local table.
    ''' </summary>
    Private Const PRESETPREFIX As String = "ATEASPRESET"
    ''' <summary>
    ''' Milliseconds between preset list reloads; the first one runs at construction.
    ''' </summary>
    Private Const PRESETPOLLINTERVAL As Integer = 240000
    ''' <summary>
    ''' Milliseconds between profile reads while PTZ setup has not yet succeeded; the timer is
    ''' stopped once it has.
    ''' </summary>
    Private Const PTZPOLLINTERVAL As Integer = 120000
    ''' <summary>
    ''' Requested move timeout in seconds, clamped into the camera's min/max range and sent as a
    ''' duration such as PT300S.
    ''' </summary>
    Private Const PTZTIMEOUT As Integer = 300

    ''' <summary>
    ''' Media profile token named in every PTZ and media request.
    ''' </summary>
    Private profiletoken As String
    Private servicemediaaddress As String
    Private serviceptzaddress As String

    ''' <summary>
    ''' Stamp of the last move actually sent; compared with commandstamp to apply TIMEFILTER.
    ''' </summary>
    Private lastcommandstamp As Long
    Private commandstamp As Long

    ''' <summary>
    ''' Camera presets keyed by name. It is read and written only while holding presethandle,
    ''' because timer, worker and completion threads all use it.
    ''' </summary>
    Private presetdictionary As New Dictionary(Of String, cDevicePreset)
    ''' <summary>
    ''' Set to 1 with Interlocked after the first successful preset list; until then, setting a
    ''' preset is refused.
    ''' </summary>
    Private presetsinitialized As Integer

    Private ptzconfigurationtoken As String
    Private ptzdefaultcontinuouspantiltvelocityspace As String
    Private ptzdefaultcontinuouszoomvelocityspace As String
    ''' <summary>
    ''' Timeouts as duration strings from the camera, with their parsed seconds; a parse result of
    ''' -1 is treated as absent or unusable.
    ''' </summary>
    Private ptzdefaulttimeout As String
    Private ptzdefaulttimeoutseconds As Integer
    Private ptztimeoutmin As String
    Private ptztimeoutmax As String
    Private ptztimeoutminseconds As Integer
    Private ptztimeoutmaxseconds As Integer
    ''' <summary>
    ''' True only when the default, min and max timeouts all parsed; otherwise moves carry no
    ''' timeout.
    ''' </summary>
    Private ptztimeoutsupported As Boolean
    ''' <summary>
    ''' Duration passed with every ContinuousMove, or Nothing when timeouts are unsupported.
    ''' </summary>
    Private ptzrealtimeout As String
    ''' <summary>
    ''' Generic speed space URIs taken from the configuration options and used by GotoPreset;
    ''' Nothing when the camera lists none.
    ''' </summary>
    Private ptzdefaultgenericpantiltvelocityspace As String
    Private ptzdefaultgenericzoomvelocityspace As String
    ''' <summary>
    ''' Set to 1 once the configuration options are read; moves are dropped until then.
    ''' </summary>
    Private ptzinitialized As Integer

    ''' <summary>
    ''' Both events start signalled and act as locks: WaitOne takes them and Set releases them.
    ''' presethandle guards presetdictionary, and ptztimerhandle guards ptztimer against use after
    ''' Close disposes it.
    ''' </summary>
    Private presethandle As New System.Threading.AutoResetEvent(True)
    Private ptztimerhandle As New System.Threading.AutoResetEvent(True)
    Private presettimer As Threading.Timer
    Private ptztimer As Threading.Timer

    Private fullmediaaddress As String
    Private fullptzaddress As String
    Private onvifauthtype As Integer

    Public Sub New( _
          ByVal address As String, _
          ByVal port As Integer, _
          ByVal username As String, _
          ByVal password As String, _
          ByVal continuouszoom As Boolean, _
          ByVal usessl As Integer, _
          ByVal token As String, _
          ByVal dynamicmediaaddress As String, _
          ByVal dynamicptzaddress As String, _
          ByVal authtype As Integer)

        MyBase.New(address, port, username, password, continuouszoom, usessl, True)

        profiletoken = token
        servicemediaaddress = dynamicmediaaddress
        serviceptzaddress = dynamicptzaddress
        onvifauthtype = authtype

        ' The addresses must be ready before the timers start, because both first ticks fire
        ' immediately and build SOAP clients from them.
        fullmediaaddress = getfulladdress(servicemediaaddress)
        fullptzaddress = getfulladdress(serviceptzaddress)

        presettimer = New System.Threading.Timer(AddressOf presettimercallback, Nothing, 0, PRESETPOLLINTERVAL)
        ptztimer = New System.Threading.Timer(AddressOf ptztimercallback, Nothing, 0, PTZPOLLINTERVAL)
    End Sub

    Public Overrides Sub Close()
        ' The timer is stopped before Dispose so no further ticks start; a reload already queued
        ' on the pool can still finish afterwards.
        presettimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        presettimer.Dispose()

        ' ptztimer is disposed and set to Nothing under ptztimerhandle. The configuration callback
        ' takes the same handle, so it never calls Change on a disposed timer.
        ptztimerhandle.WaitOne()
        ptztimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        ptztimer.Dispose()
        ptztimer = Nothing
        ptztimerhandle.Set()
    End Sub

    Protected Overrides Sub sendnextptzcommand()

        Dim onvifptz As PTZBinding
        Dim pantiltindicator, zoomindicator As Integer
        Dim state As cAsyncPTZParams
        Dim timeout As Integer = NORMALTIMEOUT

        ' Until setup has read the velocity spaces and timeout, a move is dropped.
        If ptzinitialized = 0 Then
            Exit Sub
        End If

        state = New cAsyncPTZParams
        state.command = "ptz"

        ' Process pantilt
        If pantiltcommand.type > 0 Then
            state.pantilt = True
            state.speedpan = pantiltcommand.value1
            state.speedtilt = pantiltcommand.value2
            ' Clearing the type consumes the command before the rate limit check, so a command
            ' filtered below is not sent later.
            pantiltcommand.type = 0
            pantiltindicator = 1
            ' A pan and tilt of 0 is a stop. It gets ZEROTIMEOUT, so it skips the rate limit and
            ' has longer to finish.
            If (pantiltcommand.value1 = 0 And pantiltcommand.value2 = 0) Then timeout = ZEROTIMEOUT
        End If

        ' Process zoom
        If zoomcommand.type > 0 Then
            state.zoom = True
            state.speedzoom = zoomcommand.value1
            zoomcommand.type = 0
            ' The indicators add up to the pending type: 1 is pan/tilt only, 2 is zoom only, 3 is
            ' both.
            zoomindicator = 2
            If zoomcommand.value1 = 0 Then timeout = ZEROTIMEOUT
        End If

        commandstamp = timer.GetRelativeTimeStamp()

        ' Rate limit NORMALTIMEOUT type commands
        If timeout = NORMALTIMEOUT AndAlso commandstamp - lastcommandstamp < TIMEFILTER Then
            ' For example, a nonzero move 100 units after the last sent one is dropped, since 100
            ' < 300000; a stop at the same moment is still sent.
            Exit Sub
        End If

        onvifptz = New PTZBinding()

        setupsoapclient(1, onvifptz, onvifauthtype)

        state.onvifptz = onvifptz
        state.timeout = timeout

        ' The stamp advances only for moves actually sent, so filtered moves do not extend the
        ' window.
        lastcommandstamp = commandstamp
        pendingptzcommand.type = pantiltindicator + zoomindicator
        ' The SOAP call starts on a pool thread, so this method returns at once.
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf onvifptzcontinuousmove, state)

    End Sub

    ''' <summary>
    ''' sendnextptzcommand sends pan/tilt and zoom together in one ContinuousMove; this override and
    ''' the zoom one add nothing.
    ''' </summary>
    Protected Overrides Sub sendnextpantiltcommand()
    End Sub

    Protected Overrides Sub sendnextzoomcommand()
    End Sub

    ''' <summary>
    ''' presettype is ignored, and mode 0 lets a new preset be created without a token.
    ''' </summary>
    Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
        sendsetpresetcommand2(presetid, 0)
    End Sub

    Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)

        Dim onvifptz As PTZBinding
        Dim state As cAsyncPTZParams

        onvifptz = New PTZBinding()

        setupsoapclient(1, onvifptz, onvifauthtype)

        state = New cAsyncPTZParams()
        state.onvifptz = onvifptz
        state.timeout = ZEROTIMEOUT
        state.command = "gotopreset"
        state.presetid = presetid
        state.presetspeed = speed
        ' The id maps to a name and the name to the camera's token. An empty token means the
        ' preset is not on the camera, so nothing is sent.
        state.presetname = getpresetnameforid(presetid)
        state.presettoken = getpresettokenforname(state.presetname)

        If state.presettoken = "" Then Exit Sub

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf onvifptzgotopreset, state)

    End Sub

    Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)

        Dim onvifptz As PTZBinding
        Dim state As cAsyncPTZParams

        onvifptz = New PTZBinding
        setupsoapclient(1, onvifptz, onvifauthtype)

        state = New cAsyncPTZParams()
        state.onvifptz = onvifptz
        state.timeout = ZEROTIMEOUT
        state.command = "deletepreset"
        state.presetid = presetid
        state.presetname = getpresetnameforid(presetid)
        state.presettoken = getpresettokenforname(state.presetname)

        If state.presettoken = "" Then Exit Sub

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf onvifptzremovepreset, state)

    End Sub

    Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)
    End Sub

    Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)
    End Sub

    Private Sub sendsetpresetcommand2(ByVal presetid As Integer, ByVal mode As Integer)

        Dim onvifptz As PTZBinding
        Dim state As cAsyncPTZParams

        ' Without a first preset list the driver cannot tell whether the name already exists, so
        ' the request is dropped.
        If presetsinitialized = 0 Then Exit Sub

        onvifptz = New PTZBinding
        setupsoapclient(1, onvifptz, onvifauthtype)

        state = New cAsyncPTZParams()
        state.onvifptz = onvifptz
        state.timeout = ZEROTIMEOUT
        state.command = "setpreset"
        state.presetid = presetid
        state.presetname = getpresetnameforid(presetid)
        ' When the name is known, its token is sent and the camera overwrites that preset.
        state.presettoken = getpresettokenforname(state.presetname)

        ' In mode 0 a missing token becomes Nothing, which asks the camera to create a new preset.
        ' Mode 1 is the retry from the completion callback, and it keeps the empty string instead.
        If state.presettoken = "" And mode = 0 Then state.presettoken = Nothing

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf onvifptzsetpreset, state)

    End Sub

    Private Sub sendgetpresetscommand()

        Dim onvifptz As PTZBinding
        Dim state As cAsyncPTZParams

        onvifptz = New PTZBinding()
        setupsoapclient(1, onvifptz, onvifauthtype)

        state = New cAsyncPTZParams()
        state.onvifptz = onvifptz
        state.timeout = ZEROTIMEOUT
        state.command = "getpresets"

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf onvifptzgetpresets, state)

    End Sub

    Private Sub sendgetprofilecommand()

        Dim onvifmedia As MediaBinding
        Dim state As cAsyncPTZParams

        onvifmedia = New MediaBinding()
        ' Selector 0 points the client at the media service; PTZ requests use 1.
        setupsoapclient(0, onvifmedia, onvifauthtype)

        state = New cAsyncPTZParams()
        state.onvifmedia = onvifmedia
        state.timeout = ZEROTIMEOUT
        state.command = "getprofile"
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf onvifmediagetprofile, state)

    End Sub

    Private Sub sendgetconfigurationoptionscommand()

        Dim onvifptz As PTZBinding
        Dim state As cAsyncPTZParams

        onvifptz = New PTZBinding()
        setupsoapclient(1, onvifptz, onvifauthtype)

        state = New cAsyncPTZParams()
        state.onvifptz = onvifptz
        state.timeout = ZEROTIMEOUT
        state.command = "getconfigurationoptions"
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf onvifptzgetconfigurationoptions, state)

    End Sub

#Region " ptz "

    Private Sub onvifptzcontinuousmove(ByVal state As Object)

        Dim onvifptz As PTZBinding
        Dim param As cAsyncPTZParams
        Dim speed As PTZSpeed

        speed = New PTZSpeed()
        param = state
        onvifptz = param.onvifptz

        If param.pantilt = True Then
            speed.PanTilt = New Vector2D
            speed.PanTilt.space = ptzdefaultcontinuouspantiltvelocityspace
            ' Speeds are percentages. For example, pan 50 and tilt -25 become x 0.5 and y -0.25 in
            ' the camera's default continuous velocity space.
            speed.PanTilt.x = param.speedpan / 100.0F
            speed.PanTilt.y = param.speedtilt / 100.0F
        End If
        If param.zoom = True Then
            speed.Zoom = New Vector1D
            speed.Zoom.space = ptzdefaultcontinuouszoomvelocityspace
            speed.Zoom.x = param.speedzoom / 100.0F
        End If

        ' The handler is added per call and removed in the callback, because each binding serves
        ' exactly one request.
        AddHandler onvifptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback

        Try
            onvifptz.ContinuousMoveAsync(profiletoken, speed, ptzrealtimeout, param)
        Catch ex As Exception
            ' A failure to start goes through the same callback with no event args. The binding is
            ' still disposed and continuewithptzcommands still runs, but no wait is registered.
            onvifptzcontinuousmovecallback(onvifptz, Nothing)
            Exit Sub
        End Try

        ' The wait is registered after the call starts. If completion has already set the
        ' manual-reset event, the wait fires at once with timedout False; otherwise
        ' timeoutcallback cancels the call after param.timeout ms.
        System.Threading.ThreadPool.RegisterWaitForSingleObject(param.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf timeoutcallback), param, param.timeout, True)

    End Sub

    Private Sub onvifptzcontinuousmovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        Dim onvifptz As PTZBinding = sender
        Dim state As cAsyncPTZParams
        ' Runs on completion, on cancellation, or directly with e Nothing when the call failed to
        ' start.
        RemoveHandler onvifptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
        ' -------->
        onvifptz.Dispose()
        ' <--------
        If Not (e Is Nothing) Then
            state = e.UserState
            If Not (state Is Nothing) Then
                ' Signalling the event releases the registered wait, so the timeout no longer
                ' cancels this request.
                state.waithandle.Set()
            End If
        End If

        ' Called on success and on failure alike, after the binding has been disposed.
        continuewithptzcommands()

    End Sub

    Private Sub onvifptzsetpreset(ByVal state As Object)

        Dim onvifptz As PTZBinding
        Dim param As cAsyncPTZParams

        param = state
        onvifptz = param.onvifptz

        AddHandler onvifptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback

        Try
            ' presettoken is Nothing for a new preset, or an existing token to overwrite.
            onvifptz.SetPresetAsync(profiletoken, param.presetname, param.presettoken, param)
        Catch ex As Exception
            onvifptzsetpresetcallback(onvifptz, Nothing)
            Exit Sub
        End Try

        System.Threading.ThreadPool.RegisterWaitForSingleObject(param.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf timeoutcallback), param, param.timeout, True)

    End Sub

    Private Sub onvifptzsetpresetcallback(ByVal sender As Object, ByVal e As SetPresetCompletedEventArgs1)

        Dim onvifptz As PTZBinding = sender
        Dim state As cAsyncPTZParams
        Dim devicepreset As cDevicePreset
        Dim handlespresetaddition As Boolean = True
        Dim presettoken As String

        RemoveHandler onvifptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback
        ' -------->
        onvifptz.Dispose()
        ' <--------
        If Not (e Is Nothing) Then
            state = e.UserState
            If Not (state Is Nothing) Then
                state.waithandle.Set()
            End If
        Else
            state = Nothing
            handlespresetaddition = False
        End If

        ' This preset needs to be added to the device if it was not overwritten
        If handlespresetaddition = True Then
            ' For example, a first attempt without a token fails, so the request is sent once more
            ' in mode 1. That retry carries an empty token rather than Nothing, so its own failure
            ' does not retry again.
            If e.Cancelled = True Or Not (e.Error Is Nothing) Then handlespresetaddition = False
            If handlespresetaddition = False AndAlso state.presettoken Is Nothing Then
                sendsetpresetcommand2(state.presetid, 1)
            End If
        End If

        presettoken = ""
        If handlespresetaddition = True Then
            Try
                ' Reading the result of a failed call can throw, so this read is guarded as well.
                presettoken = e.PresetToken
            Catch ex As Exception
                handlespresetaddition = False
            End Try
        End If

        ' An empty or missing token leaves nothing to record.
        If presettoken = "" Then handlespresetaddition = False

        If handlespresetaddition = True Then
            presethandle.WaitOne()
            ' A name that is already present keeps its stored entry; only new names are added.
            If presetdictionary.ContainsKey(state.presetname) Then
                ' Unexpected because we should not have issued a set preset command
            Else
                devicepreset = New cDevicePreset()
                devicepreset.token = presettoken
                devicepreset.name = state.presetname
                presetdictionary.Add(devicepreset.name, devicepreset)
            End If
            presethandle.Set()
        End If

    End Sub

    Private Sub onvifptzgotopreset(ByVal state As Object)

        Dim onvifptz As PTZBinding
        Dim param As cAsyncPTZParams
        Dim speed As PTZSpeed

        speed = New PTZSpeed
        param = state
        onvifptz = param.onvifptz

        speed.PanTilt = New Vector2D
        speed.PanTilt.space = ptzdefaultgenericpantiltvelocityspace
        ' The same preset speed drives both pan/tilt and zoom, e.g. 40 becomes 0.4. The spaces are
        ' Nothing, and left out, if the camera listed no generic speed space.
        speed.PanTilt.x = param.presetspeed / 100.0F
        speed.PanTilt.y = 0

        speed.Zoom = New Vector1D
        speed.Zoom.space = ptzdefaultgenericzoomvelocityspace
        speed.Zoom.x = param.presetspeed / 100.0F

        AddHandler onvifptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback

        Try
            onvifptz.GotoPresetAsync(profiletoken, param.presettoken, speed, param)
        Catch ex As Exception
            onvifptzgotopresetcallback(onvifptz, Nothing)
            Exit Sub
        End Try

        System.Threading.ThreadPool.RegisterWaitForSingleObject(param.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf timeoutcallback), param, param.timeout, True)

    End Sub

    Private Sub onvifptzgotopresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        Dim onvifptz As PTZBinding = sender
        Dim state As cAsyncPTZParams

        ' This callback only cleans up; a goto changes no stored state.
        RemoveHandler onvifptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback
        ' -------->
        onvifptz.Dispose()
        ' <--------
        If Not (e Is Nothing) Then
            state = e.UserState
            If Not (state Is Nothing) Then
                state.waithandle.Set()
            End If
        End If

    End Sub

    Private Sub onvifptzremovepreset(ByVal state As Object)

        Dim onvifptz As PTZBinding
        Dim param As cAsyncPTZParams

        param = state
        onvifptz = param.onvifptz

        AddHandler onvifptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback

        Try
            onvifptz.RemovePresetAsync(profiletoken, param.presettoken, param)
        Catch ex As Exception
            onvifptzremovepresetcallback(onvifptz, Nothing)
            Exit Sub
        End Try

        System.Threading.ThreadPool.RegisterWaitForSingleObject(param.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf timeoutcallback), param, param.timeout, True)

    End Sub

    Private Sub onvifptzremovepresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        Dim onvifptz As PTZBinding = sender
        Dim state As cAsyncPTZParams
        Dim handlespresetremoval As Boolean = True

        RemoveHandler onvifptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
        ' -------->
        onvifptz.Dispose()
        ' <--------
        If Not (e Is Nothing) Then
            state = e.UserState
            If Not (state Is Nothing) Then
                state.waithandle.Set()
            End If
        Else
            state = Nothing
            handlespresetremoval = False
        End If

        ' This preset needs to be removed from the collection if it was successfully removed from the device
        If handlespresetremoval = True AndAlso (e.Cancelled = True Or Not (e.Error Is Nothing)) Then handlespresetremoval = False

        ' The entry is removed only after the camera confirms, so a failed delete keeps the name
        ' and token.
        If handlespresetremoval = True Then
            presethandle.WaitOne()
            presetdictionary.Remove(state.presetname)
            presethandle.Set()
        End If

    End Sub

#End Region

#Region " preset "

    ''' <summary>
    ''' Called from the preset timer on each tick.
    ''' </summary>
    Private Sub onvifptzgetpresets(ByVal state As Object)

        Dim onvifptz As PTZBinding
        Dim param As cAsyncPTZParams

        param = state
        onvifptz = param.onvifptz

        AddHandler onvifptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback

        Try
            onvifptz.GetPresetsAsync(profiletoken, param)
        Catch ex As Exception
            onvifptzgetpresetscallback(onvifptz, Nothing)
            Exit Sub
        End Try

        System.Threading.ThreadPool.RegisterWaitForSingleObject(param.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf timeoutcallback), param, param.timeout, True)

    End Sub

    Private Sub onvifptzgetpresetscallback(ByVal sender As Object, ByVal e As GetPresetsCompletedEventArgs)

        Dim onvifptz As PTZBinding = sender
        Dim state As cAsyncPTZParams
        Dim devicepreset As cDevicePreset
        Dim devicepresets() As PTZPreset
        Dim i As Integer
        Dim handlespresetclear As Boolean = True

        RemoveHandler onvifptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
        ' -------->
        onvifptz.Dispose()
        ' <--------
        If Not (e Is Nothing) Then
            state = e.UserState
            If Not (state Is Nothing) Then
                state.waithandle.Set()
            End If
        Else
            state = Nothing
            handlespresetclear = False
        End If

        If handlespresetclear = True AndAlso (e.Cancelled = True Or Not (e.Error Is Nothing)) Then handlespresetclear = False

        devicepresets = Nothing
        If handlespresetclear = True Then
            Try
                devicepresets = e.Result
            Catch ex As Exception
                handlespresetclear = False
            End Try
        End If

        ' A Nothing result keeps the old dictionary, while an empty array clears it.
        If devicepresets Is Nothing Then handlespresetclear = False

        If handlespresetclear = True Then
            presethandle.WaitOne()
            ' The dictionary is rebuilt from scratch on each reload, so presets deleted on the
            ' camera by other means also disappear here.
            presetdictionary.Clear()
            For i = 0 To UBound(devicepresets)
                devicepreset = New cDevicePreset()
                devicepreset.token = devicepresets(i).token
                devicepreset.name = devicepresets(i).Name
                ' A nameless preset is stored under the empty name.
                If devicepreset.name Is Nothing Then devicepreset.name = ""
                If presetdictionary.ContainsKey(devicepreset.name) Then
                    ' Already have it - only add first occurence
                Else
                    presetdictionary.Add(devicepreset.name, devicepreset)
                End If
            Next
            presethandle.Set()
            ' Only set after the rebuild, and released through Interlocked so threads calling
            ' sendsetpresetcommand2 see it.
            System.Threading.Interlocked.Exchange(presetsinitialized, 1)
        End If

    End Sub

#End Region

#Region " setup "

    ''' <summary>
    ''' Runs on each PTZ timer tick until setup succeeds.
    ''' </summary>
    Private Sub onvifmediagetprofile(ByVal state As Object)

        Dim onvifmedia As MediaBinding
        Dim param As cAsyncPTZParams

        param = state
        onvifmedia = param.onvifmedia

        AddHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback

        Try
            onvifmedia.GetProfileAsync(profiletoken, param)
        Catch ex As Exception
            onvifmediagetprofilecallback(onvifmedia, Nothing)
            Exit Sub
        End Try

        System.Threading.ThreadPool.RegisterWaitForSingleObject(param.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf timeoutcallback), param, param.timeout, True)

    End Sub

    Private Sub onvifmediagetprofilecallback(ByVal sender As Object, ByVal e As GetProfileCompletedEventArgs)

        Dim onvifmedia As MediaBinding = sender
        Dim state As cAsyncPTZParams
        Dim deviceprofile As Profile
        Dim handlesresponse As Boolean = True

        RemoveHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
        ' -------->
        onvifmedia.Dispose()
        ' <--------
        If Not (e Is Nothing) Then
            state = e.UserState
            If Not (state Is Nothing) Then
                state.waithandle.Set()
            End If
        Else
            state = Nothing
            handlesresponse = False
        End If

        If handlesresponse = True AndAlso (e.Cancelled = True Or Not (e.Error Is Nothing)) Then handlesresponse = False

        deviceprofile = Nothing
        If handlesresponse = True Then
            Try
                deviceprofile = e.Result
            Catch ex As Exception
                handlesresponse = False
            End Try
        End If

        If deviceprofile Is Nothing Then handlesresponse = False
        If handlesresponse = False Then Exit Sub

        ' A profile without PTZ leaves ptzinitialized at 0 and the timer running, so the profile
        ' is read again on the next tick.
        If deviceprofile.PTZConfiguration Is Nothing Then Exit Sub

        ptzconfigurationtoken = deviceprofile.PTZConfiguration.token
        ptzdefaultcontinuouspantiltvelocityspace = deviceprofile.PTZConfiguration.DefaultContinuousPanTiltVelocitySpace
        ptzdefaultcontinuouszoomvelocityspace = deviceprofile.PTZConfiguration.DefaultContinuousZoomVelocitySpace
        ptzdefaulttimeout = deviceprofile.PTZConfiguration.DefaultPTZTimeout
        ptzdefaulttimeoutseconds = parseiso8601duration(ptzdefaulttimeout)
        ' A parse result of -1 marks the default timeout as unusable and turns timeout support
        ' off.
        ptztimeoutsupported = (ptzdefaulttimeoutseconds > -1)

        ' Options are requested only now, because the request names the configuration token read
        ' above.
        sendgetconfigurationoptionscommand()

    End Sub

    Private Sub onvifptzgetconfigurationoptions(ByVal state As Object)

        Dim onvifptz As PTZBinding
        Dim param As cAsyncPTZParams

        param = state
        onvifptz = param.onvifptz

        AddHandler onvifptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback

        Try
            onvifptz.GetConfigurationOptionsAsync(ptzconfigurationtoken, param)
        Catch ex As Exception
            onvifptzgetconfigurationoptionscallback(onvifptz, Nothing)
            Exit Sub
        End Try

        System.Threading.ThreadPool.RegisterWaitForSingleObject(param.waithandle, New System.Threading.WaitOrTimerCallback(AddressOf timeoutcallback), param, param.timeout, True)

    End Sub

    Private Sub onvifptzgetconfigurationoptionscallback(ByVal sender As Object, ByVal e As GetConfigurationOptionsCompletedEventArgs)

        Dim onvifptz As PTZBinding = sender
        Dim state As cAsyncPTZParams
        Dim configurationoptions As PTZConfigurationOptions
        Dim handlesresponse As Boolean = True
        Dim i As Integer
        Dim checkspace As String

        RemoveHandler onvifptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
        ' -------->
        onvifptz.Dispose()
        ' <--------
        If Not (e Is Nothing) Then
            state = e.UserState
            If Not (state Is Nothing) Then
                state.waithandle.Set()
            End If
        Else
            state = Nothing
            handlesresponse = False
        End If

        If handlesresponse = True AndAlso (e.Cancelled = True Or Not (e.Error Is Nothing)) Then handlesresponse = False

        configurationoptions = Nothing
        If handlesresponse = True Then
            Try
                configurationoptions = e.Result
            Catch ex As Exception
                handlesresponse = False
            End Try
        End If

        If configurationoptions Is Nothing Then handlesresponse = False
        If handlesresponse = False Then Exit Sub

        If Not (configurationoptions.PTZTimeout Is Nothing) Then
            ptztimeoutmin = configurationoptions.PTZTimeout.Min
            ptztimeoutmax = configurationoptions.PTZTimeout.Max
            ptztimeoutminseconds = parseiso8601duration(ptztimeoutmin)
            ptztimeoutmaxseconds = parseiso8601duration(ptztimeoutmax)
        Else
            ptztimeoutminseconds = -1
            ptztimeoutmaxseconds = -1
        End If

        ' Timeouts are used only when the default, min and max values all parsed.
        If ptztimeoutsupported = True AndAlso (ptztimeoutminseconds = -1 Or ptztimeoutmaxseconds = -1) Then
            ptztimeoutsupported = False
        End If

        ' Missing limits widen to 0 and Int32.MaxValue, so the clamp below is never narrowed by
        ' them.
        If ptztimeoutminseconds = -1 Then ptztimeoutminseconds = 0
        If ptztimeoutmaxseconds = -1 Then ptztimeoutmaxseconds = Int32.MaxValue

        ptzdefaultgenericpantiltvelocityspace = Nothing
        ptzdefaultgenericzoomvelocityspace = Nothing

        If Not (configurationoptions.Spaces Is Nothing) Then
            If Not (configurationoptions.Spaces.PanTiltSpeedSpace Is Nothing) Then
                For i = 0 To UBound(configurationoptions.Spaces.PanTiltSpeedSpace)
                    checkspace = configurationoptions.Spaces.PanTiltSpeedSpace(i).URI
                    ' Trailing slashes are trimmed and case is ignored, so a URI ending in
                    ' GenericSpeedSpace/ still matches; the first match wins.
                    If checkspace.TrimEnd(New Char() {"/"c}).EndsWith("/genericspeedspace", StringComparison.OrdinalIgnoreCase) = True Then
                        ptzdefaultgenericpantiltvelocityspace = configurationoptions.Spaces.PanTiltSpeedSpace(i).URI
                        Exit For
                    End If
                Next
            End If
            If Not (configurationoptions.Spaces.ZoomSpeedSpace Is Nothing) Then
                For i = 0 To UBound(configurationoptions.Spaces.ZoomSpeedSpace)
                    checkspace = configurationoptions.Spaces.ZoomSpeedSpace(i).URI
                    If checkspace.TrimEnd(New Char() {"/"c}).EndsWith("/zoomgenericspeedspace", StringComparison.OrdinalIgnoreCase) = True Then
                        ptzdefaultgenericzoomvelocityspace = configurationoptions.Spaces.ZoomSpeedSpace(i).URI
                        Exit For
                    End If
                Next
            End If
        End If

        ' The PTZ timer stops only now that setup is complete. ptztimer is Nothing after Close,
        ' which is checked under the same handle.
        ptztimerhandle.WaitOne()
        If Not (ptztimer Is Nothing) Then
            ptztimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        End If
        ptztimerhandle.Set()

        ' For example, a camera range of 1 to 60 seconds yields PT60S, and a range of 0 to 600
        ' yields PT300S.
        If ptztimeoutsupported = True Then
            If PTZTIMEOUT < ptztimeoutminseconds Then
                ptzrealtimeout = "PT" + cConvert.ToString(ptztimeoutminseconds) + "S"
            ElseIf PTZTIMEOUT > ptztimeoutmaxseconds Then
                ptzrealtimeout = "PT" + cConvert.ToString(ptztimeoutmaxseconds) + "S"
            Else
                ptzrealtimeout = "PT" + cConvert.ToString(PTZTIMEOUT) + "S"
            End If
        Else
            ' With Nothing here, ContinuousMove is sent with no timeout of its own.
            ptzrealtimeout = Nothing
        End If

        ' Set last, after every field above is written, so sendnextptzcommand does not act on
        ' partial setup.
        System.Threading.Interlocked.Exchange(ptzinitialized, 1)

    End Sub

#End Region

#Region " helper functions "

    Private Sub setupsoapclient(ByVal address As Integer, ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal authtype As Integer)

        ' Selector 0 picks the media endpoint and 1 the PTZ endpoint; other values leave Url
        ' unchanged.
        Select Case address
            Case 0
                protocol.Url = fullmediaaddress
            Case 1
                protocol.Url = fullptzaddress
        End Select

        protocol.PreAuthenticate = True
        ' Nothing disables proxy use, so requests go straight to the camera.
        protocol.Proxy = Nothing
        ' This 10000 ms client timeout is separate from the cancel timeouts armed per request.
        protocol.Timeout = 10000

        ' Both username and password must be non-empty; otherwise no credentials or security
        ' policy are attached.
        If username <> "" And password <> "" Then
            authenticateprotocol(protocol, username, password, authtype)
        End If

    End Sub

    Private Sub authenticateprotocol(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol _
                                        , ByVal username As String _
                                        , ByVal password As String _
                                        , ByVal type As Integer)

        Dim assertion As cSecurityAssertion
        Dim securitypolicy As Policy
        Dim token As UsernameToken

        Select Case type
            Case 1
                ' Type 1 puts the password in clear text inside the token and type 2 sends it
                ' hashed. Any other type attaches nothing, not even HTTP credentials.
                token = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2
                token = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select

        assertion = New cSecurityAssertion(token)
        securitypolicy = New Policy()
        ' HTTP credentials are set alongside the WS-Security policy, so both layers carry the same
        ' user.
        protocol.Credentials = New NetworkCredential(username, password)
        securitypolicy.Assertions.Add(assertion)
        protocol.SetPolicy(securitypolicy)

    End Sub

    Private Function getpresetnameforid(ByVal id As Integer) As String
        ' For example, id 7 gives ATEASPRESET7.
        Return PRESETPREFIX + cConvert.ToString(id)
    End Function

    Private Function getpresettokenforname(ByVal name As String) As String
        Dim devicepreset As cDevicePreset = Nothing
        Dim token As String

        ' The lookup holds presethandle because completion callbacks edit or rebuild the
        ' dictionary on other threads. An empty result means not found, and callers treat it as
        ' absent on the camera.
        presethandle.WaitOne()
        If presetdictionary.TryGetValue(name, devicepreset) Then
            token = devicepreset.token
        Else
            token = ""
        End If
        presethandle.Set()

        Return token
    End Function

#End Region

#Region " timers "

    Private Sub presettimercallback(ByVal state As Object)
        sendgetpresetscommand()
    End Sub

    Private Sub ptztimercallback(ByVal state As Object)
        sendgetprofilecommand()
    End Sub

#End Region

#Region " async call aborting "

    Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

        Dim param As cAsyncPTZParams

        ' timedout False means the request completed and signalled its event first, so nothing is
        ' cancelled.
        If timedout = False Then Exit Sub

        param = state
        ' Only PTZ bindings are cancelled; the profile request carries only a media binding, so it
        ' is not cancelled here.
        If Not (param.onvifptz Is Nothing) Then
            Try
                ' CancelAsync is keyed by the same params object that was passed as user state
                ' when the call started. An exception here, for example for a call that has
                ' already finished, is ignored.
                param.onvifptz.CancelAsync(param)
            Catch ex As Exception
                ' Can stop here
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Maps a preset name to the camera's token.
    ''' </summary>
    Private Class cDevicePreset
        Public token As String
        Public name As String

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Per-request state, passed both as the async user state and to the timeout wait. There is one
    ''' instance per request, and its waithandle is only ever set.
    ''' </summary>
    Private Class cAsyncPTZParams
        Public onvifptz As PTZBinding
        Public onvifmedia As MediaBinding
        ''' <summary>
        ''' Milliseconds before the request is cancelled.
        ''' </summary>
        Public timeout As Integer
        Public waithandle As New System.Threading.ManualResetEvent(False)

        Public command As String
        Public presetid As Integer
        Public presetspeed As Integer
        Public presetname As String
        Public presettoken As String

        Public pantilt As Boolean
        Public zoom As Boolean
        ''' <summary>
        ''' Speeds are percentages, divided by 100 when the move is built.
        ''' </summary>
        Public speedpan As Integer
        Public speedtilt As Integer
        Public speedzoom As Integer

        Public Sub New()
        End Sub
    End Class

End Class
