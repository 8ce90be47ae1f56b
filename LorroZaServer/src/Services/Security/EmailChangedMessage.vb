' Tells a user their email address changed, sending the notice to the old address. The constructor
' stores the old address in Request.SendTo. InitRequest reads it back from there for the
' old-address tag and takes the new address from TargetUser.Email.
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security

Namespace Services.Security

  ''' <summary>
  ''' Sends email changed notifications.
  ''' </summary>
  Friend NotInheritable Class EmailChangedMessage
    Inherits MailRequestHandler

    Private Const MSG_ID As String = "security.email.changed.message"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal usr As User, ByVal oldEmail As String)
      Me.Request.UserId = usr.Id
      Me.Request.SendTo = oldEmail
    End Sub

    Friend Shared Sub Send(ByVal usr As User, ByVal oldEmail As String)
      Call MailRequestHandler.Enqueue(New EmailChangedMessage(usr, oldEmail))
    End Sub

    Protected Overrides Function InitRequest() As Boolean
      Dim tags = CreateTags(TargetUser)
      tags.AddTag("new-email-address", TargetUser.Email)
      ' SendTo still holds the address given to Send, so nothing may overwrite it before this
      ' line.
      tags.AddTag("old-email-address", Request.SendTo)

      Request.Subject = FormatSubject(tags, "Email Address Changed")
      Request.Body = GetBody(tags, MSG_ID)

      Return True
    End Function

#End Region

  End Class ' EmailChangedMessage

End Namespace
