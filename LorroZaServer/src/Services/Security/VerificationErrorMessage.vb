' Mails an email-verification error notice to a bare address, with no user involved. The
' constructor stores the address given to Send in Request.SendTo, and it is the only input to the
' tags that InitRequest builds for the subject and body.
Imports LorroZa.Core.Notifications

Namespace Services.Security

  ''' <summary>
  ''' Sends verification errors.
  ''' </summary>
  Friend NotInheritable Class VerificationErrorMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.verification.error.message"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal email As String)
      Me.Request.SendTo = email
    End Sub

    Friend Shared Sub Send(ByVal email As String)
      Call MailRequestHandler.Enqueue(New VerificationErrorMessage(email))
    End Sub

    Protected Overrides Function InitRequest() As Boolean
      Dim tags = CreateTags(Request.SendTo)
      Request.Subject = FormatSubject(tags, "Email Address Verification")
      Request.Body = GetBody(tags, MSG_ID)
      Return True
    End Function

#End Region

  End Class ' VerificationErrorMessage


End Namespace
