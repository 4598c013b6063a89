' Runs a camera tour: a list of preset actions for one device, stepped through in order or at
' random by a one-shot timer, each step raising Action on a pool thread. Open must run before the
' other methods, because it creates the timer. tourhandle serialises Open, Close, Pause, Resume
' and the timer callback. A plain Pause restarts the tour after tourresumetime seconds, while
' forever pauses are counted and each needs a matching Resume.
Imports System.Threading

Public Class cTour

    Public tourid As Integer
    Public tourdeviceid As Short
    Public tourresumetime As Integer
    Public tourrandom As Integer
    Private actionlist As New Generic.List(Of sAction)
    ''' <summary>
    ''' -1 means no step taken yet, so sequential mode starts at 0.
    ''' </summary>
    Private actionindex As Integer = -1
    Private tourtimer As Threading.Timer
    ''' <summary>
    ''' Number of unmatched Pause(True) calls; while it is above zero, plain pauses are ignored and
    ''' the tour stays stopped.
    ''' </summary>
    Private foreverbreakcounter As Integer
    Public Event Action(ByVal deviceid As Short, ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)

    Private Structure sAction
        Public presetid As Integer
        Public presettype As Integer
        Public speed As Integer
        Public delay As Integer
    End Structure

    ''' <summary>
    ''' Created signalled; used as a lock, so each WaitOne is paired with a Set on every exit.
    ''' </summary>
    Private tourhandle As New AutoResetEvent(True)

    'Open. Public
    Public Sub Open(ByVal id As Integer, ByVal deviceid As Short, ByVal resumetime As Integer, ByVal random As Integer, _
                                       ByVal touractionrows() As atscommon.cServerDataSet.TOURACTIONSRow, _
                                       ByVal paused As Boolean)
        Dim i As Integer
        Dim action As sAction

        tourhandle.WaitOne()
        tourid = id
        tourdeviceid = deviceid
        tourresumetime = resumetime
        tourrandom = random
        ' The list is passed as the timer state, so timercallback hands it to nextaction.
        tourtimer = New Threading.Timer(AddressOf timercallback, actionlist, Threading.Timeout.Infinite, _
                                             Threading.Timeout.Infinite)
        If UBound(touractionrows) = -1 Then
            tourhandle.Set()
            Exit Sub
        End If

        'add actions
        For i = 0 To UBound(touractionrows)
            action.presetid = touractionrows(i).presetid
            action.presettype = touractionrows(i).presettype
            action.speed = touractionrows(i).speed
            action.delay = touractionrows(i).delay
            actionlist.Add(action)
        Next

        'get first action
        If Not paused Then nextaction(actionlist)

        ' When paused, the timer stays stopped until Resume.
        tourhandle.Set()

    End Sub

    'Close. Public
    Public Sub Close()

        tourhandle.WaitOne()
        tourid = Nothing
        tourdeviceid = Nothing
        tourresumetime = Nothing
        ' Reset so a later Open starts sequential tours from the first action.
        actionindex = -1
        actionlist.Clear()
        tourtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        tourtimer.Dispose()
        tourhandle.Set()

    End Sub

    'Pause. Public
    Public Sub Pause(Optional ByVal forever As Boolean = False)

        tourhandle.WaitOne()

        'tour has no actions
        If actionlist.Count = 0 Then
            tourhandle.Set()
            Exit Sub
        End If

        ' A timed pause must not schedule a restart while a forever pause is active.
        If foreverbreakcounter > 0 And Not forever Then
            tourhandle.Set()
            Exit Sub
        End If

        If forever Then
            tourtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            foreverbreakcounter += 1
        Else
            ' One-shot restart after the resume delay in seconds; a later plain Pause pushes it
            ' back again.
            tourtimer.Change(tourresumetime * 1000, Threading.Timeout.Infinite) 'in milliseconds
        End If

        tourhandle.Set()

    End Sub

    'Resume. Public
    Public Sub [Resume]()

        tourhandle.WaitOne()


        ' For example, after Pause(True) twice, one Resume leaves the counter at 1 and the tour
        ' stopped; a second Resume restarts it.
        If foreverbreakcounter > 0 Then foreverbreakcounter -= 1

        If foreverbreakcounter > 0 Then
            tourhandle.Set()
            Exit Sub
        End If

        'tour has no actions
        If actionlist.Count = 0 Then
            tourhandle.Set()
            Exit Sub
        End If

        'resume tour
        tourtimer.Change(2000, Threading.Timeout.Infinite)

        tourhandle.Set()

    End Sub

    'nextaction. private
    Private Sub nextaction(ByVal state As Object)
        Dim action As sAction
        Dim list As Generic.List(Of sAction) = DirectCast(state, Generic.List(Of sAction))

        ' An empty list leaves the timer stopped, so the tour never advances.
        If list.Count = 0 Then Exit Sub

        'get next item
        If tourrandom = 0 Then
            actionindex += 1
            If actionindex > list.Count - 1 Then actionindex = 0
        Else
            Randomize()
            ' Rnd is below 1, so the index is 0 to Count-1: with 4 actions, Rnd 0.9 gives 3. The
            ' same action may repeat.
            actionindex = Int(list.Count * Rnd())
        End If
        ' The event is raised on a pool thread, so handlers run without tourhandle held. Each
        ' action's delay, in seconds, is the wait before the next action.
        action = list(actionindex)

        'run action
        ThreadPool.QueueUserWorkItem(AddressOf nextactioninpool, action)

        'set next timer
        tourtimer.Change(action.delay * 1000, Threading.Timeout.Infinite) 'in milliseconds

    End Sub

    'nextactioninpool. Private
    Private Sub nextactioninpool(ByVal state As Object)
        Dim action As sAction

        action = DirectCast(state, sAction)
        RaiseEvent Action(tourdeviceid, action.presetid, action.presettype, action.speed)

    End Sub


    'timercallback. private
    Private Sub timercallback(ByVal state As Object)

        ' Runs under tourhandle so a step cannot overlap Close, Pause or Resume.
        tourhandle.WaitOne()
        nextaction(state)
        tourhandle.Set()
    End Sub

End Class
