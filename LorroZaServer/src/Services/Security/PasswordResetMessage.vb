' Issues a password-reset email with a link that carries a reset code. Send queues the handler
' with the user's Id. InitRequest sets the code on the user's properties, builds the link and code
' tags from it, and addresses the mail to TargetUser.Email.
Imports LorroZa.Core
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security

Namespace Services.Security

  ''' <summary>
  ''' Sends password reset notifications.
  ''' </summary>
  Friend NotInheritable Class PasswordResetMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.password.reset.message"
    Private Const URL_PATH As String = "Shared/Account/PasswordReset"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal usr As User)
      Me.Request.UserId = usr.Id
    End Sub

    Friend Shared Sub Send(ByVal usr As User)
      Call MailRequestHandler.Enqueue(New PasswordResetMessage(usr))
    End Sub

    Protected Overrides Function InitRequest() As Boolean
      ' The code must be set before PasswordResetCode is read for the link and the code tag below.
      TargetUser.Properties.SetPasswordResetCode()
      Dim tags = CreateTags(TargetUser)

      Dim resetUrl = String.Format("{0}/{1}/{2}", Application.URL, URL_PATH, TargetUser.Properties.PasswordResetCode)
      tags.AddTag("password-reset-url", resetUrl)
      tags.AddTag("code", TargetUser.Properties.PasswordResetCode)

      Request.SendTo = TargetUser.Email
      Request.Subject = FormatSubject(tags, "Password Reset Request")
      Request.Body = GetBody(tags, MSG_ID)

      Return True
    End Function

#End Region

  End Class ' PasswordResetMessage

End Namespace
