' Mails a password-reset error notice to a bare email address, with no user involved. The
' constructor stores the address given to Send in Request.SendTo, and it is the only input to the
' tag set built in InitRequest.
Imports LorroZa.Core.Notifications

Namespace Services.Security

  ''' <summary>
  ''' Sends password reset errors.
  ''' </summary>
  Friend NotInheritable Class PasswordResetErrorMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.password.reset.error.message"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal email As String)
      Me.Request.SendTo = email
    End Sub

    Friend Shared Sub Send(ByVal email As String)
      Call MailRequestHandler.Enqueue(New PasswordResetErrorMessage(email))
    End Sub

    Protected Overrides Function InitRequest() As Boolean
      Dim tags = CreateTags(Request.SendTo)
      Request.Subject = FormatSubject(tags, "Password Reset")
      Request.Body = GetBody(tags, MSG_ID)
      Return True
    End Function

#End Region

  End Class


End Namespace
