Imports Sydatra.Core.Mail

Namespace Notifications

    ''' <summary>
    ''' Sends stored mail requests in the background. A request that is sent is deleted; one that
    ''' fails stays stored with its error, for the mail queue's retry.
    ''' </summary>
    Public NotInheritable Class MailQueue

        Private Sub New()
        End Sub

        Public Shared Sub Enqueue(req As MailRequest)
            TaskManager.QueueTask(AddressOf SendTask, req)
        End Sub

        ''' <summary>
        ''' Sends the request with the mail server settings; a failure is thrown.
        ''' </summary>
        Friend Shared Sub Send(req As MailRequest)
            Dim client As New MailClient(MailServerSettings.Load()) With {
                .SendTo = req.SendTo, .SendCC = req.SendCC, .Subject = req.Subject, .Body = req.Body}
            client.Attachments.AddRange(req.Attachments.Select(Function(a) a.ToAttachment()))
            client.Send()
        End Sub

        Private Shared Sub SendTask(state As Object)
            Dim req = DirectCast(state, MailRequest)
            Using New DataSession()
                Try
                    Send(req)
                    MailRequest.Delete(req.Id)
                Catch ex As Exception
                    Dim stored = MailRequest.Load(req.Id)
                    If stored Is Nothing Then Throw
                    stored.ErrorCount += 1
                    stored.ErrorDate = Date.Now
                    stored.ErrorMessage = ex.Message
                    stored.StackTrace = ex.StackTrace
                    stored.SmtpStatus = TryCast(ex, Net.Mail.SmtpException)?.StatusCode.ToString()
                End Try
            End Using
        End Sub

    End Class

End Namespace
