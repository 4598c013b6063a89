''' <summary>
''' Checks that a device answers: every 10 s it opens a TCP connection to the device's web port
''' (usessl when not 0, the HTTPS port; else the port in the address; else 80). The result goes
''' to the metadata callback as the sentence {code, "1", "1" answers / "0" silent} when it first
''' comes after Start and whenever it changes.
''' </summary>
Public Class cIPPing

    Private Const PERIOD As Integer = 10000
    Private Const CONNECTWAIT As Integer = 3000

    Private host As String
    Private port As Integer
    Private deviceid As Short
    Private code As String
    Private callback As MetaDataCallback
    Private timer As Timer
    Private lastresult As Integer = -1
    Private busy As Integer

    Public Sub New(ByVal address As String, ByVal usessl As Integer, ByVal deviceid As Short)
        Me.deviceid = deviceid
        Dim addressport As Integer = cCommon.GetNetworkPort(address, host)
        port = If(usessl <> 0, usessl, If(addressport > 0, addressport, 80))
        timer = New Timer(AddressOf tick, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

    Public Sub ProvideMetaData(ByVal code As String, ByVal callback As MetaDataCallback)
        Me.code = code
        Me.callback = callback
    End Sub

    Public Sub Start()
        lastresult = -1
        timer.Change(0, PERIOD)
    End Sub

    Public Sub [Stop]()
        timer.Change(Timeout.Infinite, Timeout.Infinite)
    End Sub

    Public Sub Close()
        timer.Dispose()
    End Sub

    Private Sub tick(ByVal state As Object)
        ' A check still waiting for its answer lets the next tick pass.
        If Interlocked.Exchange(busy, 1) = 1 Then Return
        Dim result As Integer = 0
        Try
            Using client As New TcpClient
                If client.ConnectAsync(host, port).Wait(CONNECTWAIT) AndAlso client.Connected Then result = 1
            End Using
        Catch ex As Exception
        End Try
        Try
            If result <> lastresult Then
                lastresult = result
                Dim target As MetaDataCallback = callback
                If target IsNot Nothing Then target(-1, deviceid, atscomm.mStrings.AJoin(0, code, "1", CStr(result)))
            End If
        Catch ex As Exception
            Trace.WriteLine("cIPPing: metadata handler failed: " & ex.Message)
        Finally
            busy = 0
        End Try
    End Sub

End Class
