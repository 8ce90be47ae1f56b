' Builds the email for a newly created account: it sets a generated password on the user and mails
' that password to them. Send queues the handler with the user's Id. InitRequest does the work and
' stops early for users not flagged as needing a password change.
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security

Namespace Services.Security

  ''' <summary>
  ''' Sends email account created notifications.
  ''' </summary>
  Friend NotInheritable Class AccountCreatedMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.account.created.message"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal usr As User)
      Me.Request.UserId = usr.Id
    End Sub

    Friend Shared Sub Send(ByVal usr As User)
      Call MailRequestHandler.Enqueue(New AccountCreatedMessage(usr))
    End Sub

    Protected Overrides Function InitRequest() As Boolean

      ' Returning False here leaves the request with no recipient, subject or body, and no
      ' password is generated or set.
      If (Not TargetUser.IsPasswordChangeRequired) Then
        Return False
      End If

      '
      ' set and mail password immediately
      '
      Dim pwd As String = PasswordPolicy.GeneratePassword()
      TargetUser.Properties.SetPassword(pwd)

      Dim tags = CreateTags(TargetUser)
      tags.AddTag("password", pwd)

      Request.SendTo = TargetUser.Email
      Request.Subject = FormatSubject(tags, "New Account '[user-name]' Created")
      Request.Body = GetBody(tags, MSG_ID)

      Return True
    End Function

#End Region

  End Class ' AccountCreatedMessage

End Namespace
