Imports System.Threading

''' <summary>
''' A gate that many holders may pass at once. TryEnter never blocks: it counts an entry and
''' succeeds while the gate is open (nested entries of one thread are counted alike). ReleaseWait
''' closes the gate and waits until every entry has been left; Reset opens it again.
''' </summary>
Public Class cSharedMutex
    Private ReadOnly lockobject As New Object
    Private count As Integer
    Private closed As Boolean

    Public Function TryEnter() As Boolean
        SyncLock lockobject
            If closed Then Return False
            count += 1
            Return True
        End SyncLock
    End Function

    Public Sub Leave()
        SyncLock lockobject
            If count > 0 Then count -= 1
            If count = 0 Then Monitor.PulseAll(lockobject)
        End SyncLock
    End Sub

    Public Sub ReleaseWait()
        SyncLock lockobject
            closed = True
            While count > 0
                Monitor.Wait(lockobject)
            End While
        End SyncLock
    End Sub

    Public Sub Reset()
        SyncLock lockobject
            closed = False
        End SyncLock
    End Sub
End Class
