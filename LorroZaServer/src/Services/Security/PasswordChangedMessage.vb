' Mails a user a notice that their password changed. Send queues a handler carrying only the
' user's Id. InitRequest addresses the message to TargetUser.Email and fills the subject and body
' from the user's tags and the MSG_ID template, always returning True.
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security

Namespace Services.Security

  ''' <summary>
  ''' Sends password changed notifications.
  ''' </summary>
  Friend NotInheritable Class PasswordChangedMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.password.changed.message"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal usr As User)
      Me.Request.UserId = usr.Id
    End Sub

    Friend Shared Sub Send(ByVal usr As User)
      Call MailRequestHandler.Enqueue(New PasswordChangedMessage(usr))
    End Sub

    Protected Overrides Function InitRequest() As Boolean
      Dim tags = CreateTags(TargetUser)

      Request.SendTo = TargetUser.Email
      Request.Subject = FormatSubject(tags, "Password Changed")
      Request.Body = GetBody(tags, MSG_ID)

      Return True
    End Function

#End Region

  End Class ' PasswordChangedMessage

End Namespace
