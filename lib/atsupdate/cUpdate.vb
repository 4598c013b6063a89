''' <summary>
''' Downloads an update package over HTTP in the background. Downloaded is raised once the file is
''' written (result 0) or the download failed (result -1); a cancelled download raises nothing.
''' </summary>
Public Class cUpdate

    Public Event Downloaded(ByVal result As Integer)

    Private client As WebClient

    Public Sub DownloadUpdate(ByVal url As String, ByVal file As String)
        DownloadCancel()
        client = New WebClient()
        AddHandler client.DownloadFileCompleted, AddressOf completedhandler
        client.DownloadFileAsync(New Uri(url), file, file)
    End Sub

    Public Sub DownloadCancel()
        If client Is Nothing Then Exit Sub
        client.CancelAsync()
        client = Nothing
    End Sub

    Private Sub completedhandler(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        CType(sender, WebClient).Dispose()
        If e.Cancelled Then Exit Sub
        If e.Error IsNot Nothing Then
            ' A partly written file is not left behind for the installer.
            Try
                IO.File.Delete(CStr(e.UserState))
            Catch ex As Exception
            End Try
            RaiseEvent Downloaded(-1)
        Else
            RaiseEvent Downloaded(0)
        End If
    End Sub

End Class
