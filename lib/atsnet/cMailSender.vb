''' <summary>
''' Sends queued mail one at a time through each mail's SMTP server (host or host:port, port 25
''' when none). With withattachment the attachment path is a folder of pictures (or one file):
''' every file goes along, and the folder is removed once the mail is gone.
''' </summary>
Public Class cMailSender

    Private Class cMail
        Public addressto As String
        Public subject As String
        Public body As String
        Public server As String
        Public addressfrom As String
        Public username As String
        Public password As String
        Public attachmentpath As String
        Public withattachment As Boolean
    End Class

    ''' <summary>
    ''' The queue is also the lock and the signal. QueueEmail and Close pulse it, and sendloop waits
    ''' on it, so all access to the queue and to closed happens under this lock.
    ''' </summary>
    Private queue As New Queue(Of cMail)
    Private worker As Thread
    Private closed As Boolean

    Public Sub New()
        ' One background worker sends the mails in queue order, one after another. Being a
        ' background thread, it does not keep the process alive.
        worker = New Thread(AddressOf sendloop)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub QueueEmail(ByVal addressto As String, ByVal subject As String, ByVal body As String, ByVal server As String, ByVal addressfrom As String, ByVal username As String, ByVal password As String, ByVal attachmentpath As String, ByVal withattachment As Boolean)
        Dim mail As New cMail With {.addressto = addressto, .subject = subject, .body = body, .server = server, .addressfrom = addressfrom,
            .username = username, .password = password, .attachmentpath = attachmentpath, .withattachment = withattachment}
        SyncLock queue
            queue.Enqueue(mail)
            Monitor.PulseAll(queue)
        End SyncLock
    End Sub

    ''' <summary>Mail not yet sent is dropped.</summary>
    Public Sub Close()
        SyncLock queue
            closed = True
            queue.Clear()
            Monitor.PulseAll(queue)
        End SyncLock
    End Sub

    Private Sub sendloop()
        Do
            Dim mail As cMail
            SyncLock queue
                ' The condition is checked again after each wake-up, so a pulse with nothing
                ' queued and not closed just waits again.
                While queue.Count = 0 AndAlso Not closed
                    Monitor.Wait(queue)
                End While
                ' Once Close has run, the worker leaves here even if mail was queued. A mail
                ' already past this point is still sent.
                If closed Then Return
                mail = queue.Dequeue()
            End SyncLock
            Try
                send(mail)
            Catch ex As Exception
                ' A failure only ends this mail. The loop goes on to the next one, and the
                ' attachment folder below is removed whether or not the send worked.
                Trace.WriteLine("cMailSender: mail to " & mail.addressto & " failed: " & ex.Message)
            End Try
            If mail.withattachment AndAlso IO.Directory.Exists(mail.attachmentpath) Then
                Try
                    IO.Directory.Delete(mail.attachmentpath, True)
                Catch ex As Exception
                End Try
            End If
        Loop
    End Sub

    Private Sub send(ByVal mail As cMail)
        Dim host As String = ""
        Dim port As Integer = cCommon.GetNetworkPort(mail.server, host)
        ' Disposing the message also disposes its attachments, which releases their files before
        ' sendloop deletes the folder.
        Using message As New Mail.MailMessage, client As New Mail.SmtpClient(host, If(port > 0, port, 25))
            message.From = New Mail.MailAddress(mail.addressfrom)
            ' The collection takes a comma-separated list, so "a;b" becomes "a,b" and gives two
            ' recipients.
            message.To.Add(mail.addressto.Replace(";"c, ","c))
            message.Subject = mail.subject
            message.Body = mail.body
            ' A body whose first non-blank character is "<" is sent as HTML.
            message.IsBodyHtml = mail.body.TrimStart().StartsWith("<")
            If mail.withattachment AndAlso Not String.IsNullOrEmpty(mail.attachmentpath) Then
                If IO.Directory.Exists(mail.attachmentpath) Then
                    Dim files As String() = IO.Directory.GetFiles(mail.attachmentpath)
                    Array.Sort(files)
                    For Each file As String In files
                        message.Attachments.Add(New Mail.Attachment(file))
                    Next
                ElseIf IO.File.Exists(mail.attachmentpath) Then
                    message.Attachments.Add(New Mail.Attachment(mail.attachmentpath))
                End If
            End If
            ' No username means no credentials are set on the client.
            If Not String.IsNullOrEmpty(mail.username) Then client.Credentials = New NetworkCredential(mail.username, mail.password)
            client.Send(message)
        End Using
    End Sub

End Class
