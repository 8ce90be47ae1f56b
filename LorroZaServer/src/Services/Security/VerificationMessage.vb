' Sends an email-address verification link to a user's unverified address. Send queues the handler
' with the user's Id. InitRequest skips users already verified, sets a verification code on the
' user's properties, and builds the link and code tags from it.
Imports LorroZa.Core
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security

Namespace Services.Security

  ''' <summary>
  ''' Sends verification notifications.
  ''' </summary>
  Friend NotInheritable Class VerificationMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.verification.message"
    Private Const URL_PATH As String = "Shared/Account/Verification"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal usr As User)
      Me.Request.UserId = usr.Id
    End Sub

    Friend Shared Sub Send(ByVal usr As User)
      Call MailRequestHandler.Enqueue(New VerificationMessage(usr))
    End Sub

    Protected Overrides Function InitRequest() As Boolean

      If (TargetUser.IsVerified) Then
        Return False
      End If

      ' The code must be set before VerificationCode is read for the link and the code tag below.
      TargetUser.Properties.SetVerificationCode()
      Dim tags = CreateTags(TargetUser)

      Dim resetUrl = String.Format("{0}/{1}/{2}", Application.URL, URL_PATH, TargetUser.Properties.VerificationCode)
      tags.AddTag("account-verification-url", resetUrl)
      tags.AddTag("code", TargetUser.Properties.VerificationCode)

      ' The pending UnverifiedEmail, not the current Email, receives the code.
      Request.SendTo = TargetUser.Properties.UnverifiedEmail
      Request.Subject = FormatSubject(tags, "Email Address Verification")
      Request.Body = GetBody(tags, MSG_ID)

      Return True
    End Function

#End Region

  End Class ' VerificationMessage

End Namespace
