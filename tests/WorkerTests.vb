Imports ixberix
Imports Xunit

Public Class WorkerTests

    <Fact>
    Public Sub DoWorkRunsOnTheWorkerThreadAndCloseEndsIt()
        Dim worker As New cWorker()
        Dim callerthread As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim workthread As Integer = 0
        ' DoWork passes 21 to the delegate and returns its result to the caller, so 21 * 2 gives
        ' 42.
        Dim result As Object = worker.DoWork(Function(data As Object)
                                                 workthread = Threading.Thread.CurrentThread.ManagedThreadId
                                                 Return CInt(data) * 2
                                             End Function, 21)
        Assert.Equal(42, CInt(result))
        ' Different thread ids show the delegate ran off the calling thread.
        Assert.NotEqual(callerthread, workthread)
        ' A second call checks that the worker still accepts work after the first call.
        Dim second As Object = worker.DoWork(Function(data As Object) CStr(data) & "!", "b")
        Assert.Equal("b!", CStr(second))
        ' Close runs on its own thread so that Join's 5000 ms timeout fails the test instead of
        ' hanging if Close never returns.
        Dim closer As New Threading.Thread(AddressOf worker.Close)
        closer.Start()
        Assert.True(closer.Join(5000))
    End Sub

End Class
