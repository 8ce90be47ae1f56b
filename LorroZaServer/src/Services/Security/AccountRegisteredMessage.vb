' Notifies the addresses listed in a system setting that an account has registered. Send queues
' the handler with the new user's Id. InitRequest takes the recipients from the setting and then
' chooses one of two templates: a plain registration notice for users already approved, or an
' approval request carrying the user's approval code and a link to approve it. Both variants get a
' link to the user-management page.
Imports LorroZa.Core
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings

Namespace Services.Security

  ''' <summary>
  ''' Sends email account approval notifications.
  ''' </summary>
  Friend NotInheritable Class AccountRegisteredMessage
    Inherits MailRequestHandler

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of AccountRegisteredMessage)()
    Private Const EMAIL_LIST As String = "security.account.approval.email.list"
    Private Const REGISTERED_MSG As String = "security.account.registered.message"
    Private Const REQUIRES_APPROVAL_MSG As String = "security.account.requires.approval.message"
    Private Const APPROVAL_PATH As String = "Shared/Account/Approval"
    Private Const MANAGE_USERS_PATH As String = "Manage/#/module/users"

#Region " Private Methods "

    Private Sub New()
    End Sub

    Private Sub New(ByVal usr As User)
      Me.Request.UserId = usr.Id
    End Sub

    Friend Shared Sub Send(ByVal usr As User)
      Call MailRequestHandler.Enqueue(New AccountRegisteredMessage(usr))
    End Sub

    Protected Overrides Function InitRequest() As Boolean

      ' EMAIL_LIST is copied as-is into SendTo. A blank or missing value is logged as a warning,
      ' and the request is abandoned by returning False.
      Request.SendTo = SystemSetting.GetStringValue(EMAIL_LIST)
      If (String.IsNullOrWhiteSpace(Request.SendTo)) Then
        Log.WarnFormat("{0} has no value.", EMAIL_LIST)
        Return False
      End If

      Dim tags = CreateTags(TargetUser)

      Dim manageUri = String.Format("{0}/{1}", Application.URL, MANAGE_USERS_PATH)
      tags.AddTag("manage-users-url", manageUri)

      If (TargetUser.IsApproved) Then

        Request.Subject = FormatSubject(tags, "New Account '[user-name]' Registered")
        Request.Body = GetBody(tags, REGISTERED_MSG)

      Else

        ' With an ApprovalCode of 'abc', the link is Application.URL followed by
        ' '/Shared/Account/Approval/abc'.
        Dim approveUri = String.Format("{0}/{1}/{2}", Application.URL, APPROVAL_PATH, TargetUser.Properties.ApprovalCode)
        tags.AddTag("account-approval-url", approveUri)
        tags.AddTag("code", TargetUser.Properties.ApprovalCode)

        Request.Subject = FormatSubject(tags, "New Account '[user-name]' Requires Approval")
        Request.Body = GetBody(tags, REQUIRES_APPROVAL_MSG)

      End If

      Return True
    End Function

#End Region

  End Class ' AccountRegisteredMessage

End Namespace
