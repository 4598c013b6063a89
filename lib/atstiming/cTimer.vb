''' <summary>
''' The program's clock: time stamps, the schedule's day and quarter, and alarms. One timer thread
''' raises Alarm when an installed alarm is due and Quarter when a quarter of an hour begins; the
''' events are raised one at a time.
''' </summary>
Public Class cTimer

    Private Const TICKMS As Integer = 250

    Private Class cAlarm
        Public nextdate As Date
        Public period As Integer
    End Class

    Public Event Alarm(ByVal id As Integer)
    Public Event Quarter(ByVal day As Integer, ByVal quarter As Integer)

    Private alarms As New Dictionary(Of Integer, cAlarm)
    Private ticker As Thread
    Private lastquarter As Integer

    Public Sub New()
        lastquarter = GetDayIndex() * 96 + GetQuarterIndex()
        ' A thread of its own, so that a busy thread pool cannot hold the alarms back.
        ticker = New Thread(AddressOf tickloop)
        ticker.IsBackground = True
        ticker.Start()
    End Sub

    ''' <summary>A monotonic time stamp in 100 ns units.</summary>
    Public Function GetRelativeTimeStamp() As Long
        Dim ticks As Long = Stopwatch.GetTimestamp()
        Dim frequency As Long = Stopwatch.Frequency
        Return (ticks \ frequency) * 10000000L + (ticks Mod frequency) * 10000000L \ frequency
    End Function

    ''' <summary>The current time as a UTC file time.</summary>
    Public Function GetAbsoluteTimeStamp() As Long
        Return Date.UtcNow.ToFileTimeUtc()
    End Function

    ''' <summary>The local day of the week, 0 = Sunday to 6 = Saturday.</summary>
    Public Function GetDayIndex() As Integer
        Return CInt(Date.Now.DayOfWeek)
    End Function

    ''' <summary>The local quarter of the day, 0 (00:00-00:14) to 95 (23:45-23:59).</summary>
    Public Function GetQuarterIndex() As Integer
        Dim now As Date = Date.Now
        Return now.Hour * 4 + now.Minute \ 15
    End Function

    ''' <summary>
    ''' Installs or reprograms alarm id: it is raised at start (local time) and then every period
    ''' seconds. A start already past is followed to its next due time; with no period (0 or less)
    ''' such an alarm never fires.
    ''' </summary>
    Public Sub InstallAlarm(ByVal id As Integer, ByVal start As Date, ByVal period As Integer)
        Dim a As New cAlarm
        a.nextdate = If(start.Kind = DateTimeKind.Utc, start.ToLocalTime(), start)
        a.period = period
        SyncLock alarms
            alarms.Remove(id)
            If advance(a, Date.Now) Then alarms.Add(id, a)
        End SyncLock
    End Sub

    Public Sub RemoveAlarm(ByVal id As Integer)
        SyncLock alarms
            alarms.Remove(id)
        End SyncLock
    End Sub

    Private Sub tickloop()
        Do
            Thread.Sleep(TICKMS)
            tick()
        Loop
    End Sub

    Private Sub tick()
        Dim now As Date = Date.Now
        Dim due As New List(Of Integer)
        SyncLock alarms
            Dim gone As New List(Of Integer)
            For Each entry As KeyValuePair(Of Integer, cAlarm) In alarms
                If entry.Value.nextdate > now Then Continue For
                due.Add(entry.Key)
                If Not advance(entry.Value, now) Then gone.Add(entry.Key)
            Next
            For Each id As Integer In gone
                alarms.Remove(id)
            Next
        End SyncLock

        For Each id As Integer In due
            RaiseEvent Alarm(id)
        Next

        Dim day As Integer = CInt(now.DayOfWeek)
        Dim quarter As Integer = now.Hour * 4 + now.Minute \ 15
        If day * 96 + quarter <> lastquarter Then
            lastquarter = day * 96 + quarter
            RaiseEvent Quarter(day, quarter)
        End If
    End Sub

    ''' <summary>
    ''' Moves an alarm that is due to its first time after now, so that missed periods fire once.
    ''' Returns False when it has no such time (no period).
    ''' </summary>
    Private Shared Function advance(ByVal a As cAlarm, ByVal now As Date) As Boolean
        If a.nextdate > now Then Return True
        If a.period <= 0 Then Return False
        Dim missed As Long = CLng(Math.Floor((now - a.nextdate).TotalSeconds / a.period)) + 1
        a.nextdate = a.nextdate.AddSeconds(missed * a.period)
        Return True
    End Function

End Class
