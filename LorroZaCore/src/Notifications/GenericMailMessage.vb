' Fills the inherited Request from its own properties and formats the subject and body with mail
' tags. It then either queues the message or sends it at once.
Imports System.Net.Mail

Imports Sydatra.Data

Namespace Notifications

Public NotInheritable Class GenericMailMessage
	Inherits MailRequestHandler

	#Region " Properties "

	Public Property SendTo As String
	Public Property SendCC As String
	Public Property Subject As String
	Public Property Body As String
	Public ReadOnly Property Attachments As MailAttachments

	#End Region

	#Region " Constructors "

	Public Sub New()

		Me.Attachments = New MailAttachments

	End Sub

	#End Region

	#Region " Public Methods "

	''' <summary>
	''' Uses the caller's tags and leaves Request.Attachments as they already were.
	''' </summary>
	Public Sub Send(ByVal tags As MailTags)

		Request.SendTo = Me.SendTo
		Request.SendCC = Me.SendCC
		Request.Subject = Me.FormatSubject(tags, Me.Subject)
		Request.Body = Me.FormatBody(tags, Me.Body)

		Me.Enqueue()

	End Sub

	Public Sub Send()

		Dim lTags As MailTags = Me.CreateTags()

		Request.SendTo = Me.SendTo
		Request.SendCC = Me.SendCC
		Request.Subject = Me.FormatSubject(lTags, Me.Subject)
		Request.Body = Me.FormatBody(lTags, Me.Body)

		' The list is cleared first so attachments from an earlier send on the same Request are
		' not repeated.
		Request.Attachments.Clear()
		Request.Attachments.AddRange(Me.Attachments)

		Me.Enqueue()

	End Sub

	''' <summary>
	''' Sends immediately instead of queuing, and never touches SendCC or Attachments, so Request
	''' keeps their earlier values.
	''' </summary>
	Public Sub SendTest()

		Dim lTags As MailTags = Me.CreateTags()

		Request.SendTo = Me.SendTo
		Request.Subject = Me.FormatSubject(lTags, Me.Subject)
		Request.Body = Me.FormatBody(lTags, Me.Body)

		Me.ImmediateSend()

	End Sub

	#End Region

End Class

End Namespace
