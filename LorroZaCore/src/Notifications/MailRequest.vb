' Persists a mail record keyed by a Guid. It holds addressing, subject, body, an optional user id
' and error details such as count, date, message, SMTP status and stack trace. Attachments are
' kept as an object in memory but reach storage through the protected AttachmentsXML property,
' which converts in both directions. Shared helpers run named queries to count, list, delete one
' or delete all records.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Core

Namespace Notifications

    '----------------------------------------------------------------------------
    '> MailRequest
    '----------------------------------------------------------------------------
    Public Class MailRequest

        Inherits PersistableBase(Of MailRequest, Guid)

        Public Sub New()
            ' Starts every new instance with an empty attachment set, so Attachments is not
            ' Nothing until AttachmentsXML assigns a loaded one.
            Attachments = New MailAttachments()
        End Sub

        '.. Properties
        Public Overridable Property Handler As String

        Public Overridable Property UserId As Integer?

        Public Overridable Property SendTo As String

        Public Overridable Property SendCC As String

        Public Overridable Property Subject As String

        Public Overridable Property Body As String

        Public Overridable Property ErrorCount As Integer

        Public Overridable Property ErrorDate As Date?

        Public Overridable Property ErrorMessage As String

        Public Overridable Property SmtpStatus As String

        Public Overridable Property StackTrace As String

        Public Overridable Property Attachments As MailAttachments

        '.. Attachments XML
        Protected Overridable Property AttachmentsXML As String
            Get
                Return MailAttachments.ToXML(Me.Attachments)
            End Get
            Set(value As String)
                ' Assigning the XML swaps in a fresh MailAttachments object rather than merging
                ' with the current one.
                Me.Attachments = MailAttachments.FromXML(value)
            End Set
        End Property

        '.. Helpers

        Public Shared Function Count() As Long
            Return GetQuery("MailRequest.Count").Count
        End Function

        Public Shared Sub Delete(id As Guid)
            GetQuery("MailRequest.Delete").SetGuid("id", id).Execute()
        End Sub

        Public Shared Sub DeleteAll()
            GetQuery("MailRequest.DeleteAll").Execute()
        End Sub

        '.. Queries

        Public Shared Function List() As IList(Of MailRequest)
            Return GetQuery("MailRequest.List").List(Of MailRequest)()
        End Function

    End Class

End Namespace
