Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings

Namespace Notifications

    ''' <summary>
    ''' Base of the program's mails. A handler fills its Request, before it is queued or in
    ''' InitRequest; the request is then stored and handed to the MailQueue, which sends it.
    ''' </summary>
    Public MustInherit Class MailRequestHandler

        Private _targetUser As User

        Protected ReadOnly Property Request As New MailRequest()

        ''' <summary>
        ''' The user that Request.UserId names, loaded on first use.
        ''' </summary>
        Protected ReadOnly Property TargetUser As User
            Get
                If _targetUser Is Nothing AndAlso Request.UserId.HasValue Then _targetUser = User.Load(Request.UserId.Value)
                Return _targetUser
            End Get
        End Property

        Protected Sub New()
            Request.Handler = Me.GetType().Name
        End Sub

        ''' <summary>
        ''' Completes the request before it is sent; False sends nothing.
        ''' </summary>
        Protected Overridable Function InitRequest() As Boolean
            Return True
        End Function

        Protected Shared Sub Enqueue(handler As MailRequestHandler)
            handler.Enqueue()
        End Sub

        ''' <summary>
        ''' Stores the request and queues it for sending. The caller's work is committed first (and a
        ''' new transaction begun), so the send task finds the request's row to delete or mark failed.
        ''' </summary>
        Protected Sub Enqueue()
            If Not InitRequest() Then Return
            CurrentSession.Persist(Request)
            CoreTransaction.Commit()
            CoreTransaction.Begin()
            MailQueue.Enqueue(Request)
        End Sub

        ''' <summary>
        ''' Sends the request at once, without storing it; a failure is thrown to the caller.
        ''' </summary>
        Protected Sub ImmediateSend()
            If InitRequest() Then MailQueue.Send(Request)
        End Sub

        Protected Function CreateTags() As MailTags
            Return MailTags.CreateTags()
        End Function

        ''' <summary>
        ''' The application's tags and the address's [email].
        ''' </summary>
        Protected Function CreateTags(email As String) As MailTags
            Dim tags = MailTags.CreateTags()
            tags.AddTag("email", email)
            Return tags
        End Function

        ''' <summary>
        ''' The application's tags and the user's [user-name], [first-name], [last-name],
        ''' [display-name] and [email].
        ''' </summary>
        Protected Function CreateTags(usr As User) As MailTags
            Dim tags = CreateTags(usr.Email)
            tags.AddTag("user-name", usr.Name)
            tags.AddTag("first-name", usr.FirstName)
            tags.AddTag("last-name", usr.LastName)
            tags.AddTag("display-name", usr.DisplayName)
            Return tags
        End Function

        Protected Function FormatSubject(tags As MailTags, subject As String) As String
            Return tags.ReplaceTags(subject)
        End Function

        Protected Function FormatBody(tags As MailTags, body As String) As String
            Return tags.ReplaceTags(body)
        End Function

        ''' <summary>
        ''' The body kept in the system setting of the given id (security.password.reset.message...),
        ''' its tags replaced.
        ''' </summary>
        Protected Function GetBody(tags As MailTags, id As String) As String
            Return FormatBody(tags, SystemSetting.GetStringValue(id))
        End Function

    End Class

End Namespace
