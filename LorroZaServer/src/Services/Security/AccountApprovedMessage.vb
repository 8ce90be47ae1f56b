' Builds the email telling a user their account was approved, with a link to the page that resends
' the verification email. Send queues a new handler that holds only the user's Id. InitRequest
' later fills the recipient, subject and body from TargetUser, the tag set and the template named
' by MSG_ID.
Imports LorroZa.Core
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security

Namespace Services.Security

  ''' <summary>
  ''' Sends email account approved notifications.
  ''' </summary>
  Friend NotInheritable Class AccountApprovedMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.account.approved.message"
    Private Const URL_PATH As String = "Shared/Account/VerificationResend"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal usr As User)
      Me.Request.UserId = usr.Id
    End Sub

    Friend Shared Sub Send(ByVal usr As User)
      Call MailRequestHandler.Enqueue(New AccountApprovedMessage(usr))
    End Sub

    Protected Overrides Function InitRequest() As Boolean
      Dim tags = CreateTags(TargetUser)
      ' With an Application.URL of 'app', the tag value becomes
      ' 'app/Shared/Account/VerificationResend'.
      Dim resetUrl = String.Format("{0}/{1}", Application.URL, URL_PATH)
      tags.AddTag("account-verification-resend-url", resetUrl)

      Request.SendTo = TargetUser.Email
      Request.Subject = FormatSubject(tags, "Account '[user-name]' Approved")
      Request.Body = GetBody(tags, MSG_ID)

      Return True
    End Function

#End Region

  End Class ' AccountApprovedMessage

End Namespace
