Imports System.Threading
Imports atstiming
Imports Xunit

Public Class AtsTimingTests

    <Fact>
    Public Sub AlarmFiresEachPeriodUntilRemoved()
        Dim timer As New cTimer()
        Dim fired As New List(Of Integer)
        Dim signal As New AutoResetEvent(False)
        AddHandler timer.Alarm, Sub(id As Integer)
                                    SyncLock fired
                                        fired.Add(id)
                                    End SyncLock
                                    signal.Set()
                                End Sub
        ' The alarm first fires about 200 ms from now; the two waits expect it to fire at least
        ' twice before removal.
        timer.InstallAlarm(7, Date.Now.AddMilliseconds(200), 1)
        Assert.True(signal.WaitOne(5000))
        Assert.True(signal.WaitOne(5000))
        timer.RemoveAlarm(7)
        Dim count As Integer = fired.Count
        Thread.Sleep(1500)
        ' No further firing may arrive in the 1.5 seconds after RemoveAlarm.
        Assert.Equal(count, fired.Count)
        Assert.All(fired, Sub(id) Assert.Equal(7, id))
    End Sub

    <Fact>
    Public Sub TimeStampsAreMonotonicAndAbsoluteIsUtcFileTime()
        Dim timer As New cTimer()
        Dim first As Long = timer.GetRelativeTimeStamp()
        Thread.Sleep(50)
        Dim elapsed As Long = timer.GetRelativeTimeStamp() - first
        ' In 100-nanosecond units, as the bounds assume, 50 ms is about 500000; the range allows
        ' 40 ms to 2 s.
        Assert.InRange(elapsed, 400000L, 20000000L)
        ' The absolute stamp must lie within one second of the current UTC file time.
        Assert.InRange(timer.GetAbsoluteTimeStamp() - Date.UtcNow.ToFileTimeUtc(), -10000000L, 10000000L)
    End Sub

End Class
