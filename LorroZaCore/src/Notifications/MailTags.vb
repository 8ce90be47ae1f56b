Imports Sydatra.Core.Mail

Namespace Notifications

    ''' <summary>
    ''' The tags that a mail's subject and body may hold, such as [app-name] or [user-name], with
    ''' their values; a tag with no value stays in the text as it is.
    ''' </summary>
    Public NotInheritable Class MailTags

        Private ReadOnly Processor As New TagProcessor()

        ''' <summary>
        ''' Tags of the application: [app-name] and [app-url].
        ''' </summary>
        Public Shared Function CreateTags() As MailTags
            Dim tags As New MailTags()
            tags.AddTag("app-name", Application.Name)
            tags.AddTag("app-url", Application.URL)
            Return tags
        End Function

        Public Sub AddTag(tag As String, value As String)
            Processor.AddTag(tag, value)
        End Sub

        Public Function ReplaceTags(text As String) As String
            Return Processor.ReplaceTags(text)
        End Function

    End Class

End Namespace
