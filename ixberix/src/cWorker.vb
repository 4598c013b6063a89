''' <summary>
'''Simple single thread worker class to execute async requests
''' </summary>
Friend Class cWorker
    ''' <summary>
    ''' Whatever the job returns is handed back unchanged by DoWork.
    ''' </summary>
    Delegate Function WorkDelegate(ByVal data As Object) As Object



    Private internalthread As Threading.Thread
    ''' <summary>
    ''' Starts signaled so the first caller enters at once, and admits one caller at a time to the
    ''' active fields.
    ''' </summary>
    Private safehandle As New Threading.AutoResetEvent(True)
    Private workhandle As New Threading.AutoResetEvent(False)
    Private completehandle As New Threading.AutoResetEvent(False)
    Private activemethod As WorkDelegate
    Private activedata As Object
    Private activeresult As Object


    Public Sub New()
        internalthread = New Threading.Thread(AddressOf internalthreadwork)
        internalthread.SetApartmentState(Threading.ApartmentState.MTA)
        internalthread.Start()

    End Sub

    ''' <summary>
    ''' Runs method(data) on the worker thread and blocks until its result is ready.
    ''' </summary>
    Public Function DoWork(ByVal method As WorkDelegate, ByVal data As Object) As Object
        safehandle.WaitOne()
        activemethod = method
        activedata = data
        workhandle.Set()
        completehandle.WaitOne()

        Dim retVal As Object
        retVal = activeresult
        ' Released only after activeresult is read, so the next caller cannot overwrite it first.
        safehandle.Set()

        Return retVal
    End Function

    Public Sub Close()
        safehandle.WaitOne()
        ' Nothing is the stop signal for the worker loop, and Join then waits for that loop to
        ' exit.
        activemethod = Nothing
        workhandle.Set()
        internalthread.Join()
        safehandle.Set()
    End Sub

    Private Sub internalthreadwork()
        Do
            workhandle.WaitOne()

            If activemethod Is Nothing Then Exit Do
            activeresult = activemethod(activedata)

            completehandle.Set()
        Loop

    End Sub

End Class
