' Mail tile in the System group; besides icon, label, description and one script, UpdateState asks
' the mail service for a request count.
Imports LorroZa.Services.Notifications

Namespace Tiles
	Public Class MailTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize()
			MyBase.Icon = "server_mail.png"
			MyBase.Label = "Mail"
			MyBase.Description = My.Resources.Resources.Module_MailQueue_Description
		End Sub

		Protected Overrides Sub RegisterScripts()
			MyBase.ModuleScripts.Add("mail-queue", "PDJS.Manage.Mail.MailModule")
		End Sub

		Public Overrides Sub UpdateState()
			Dim service As IMailService = New MailServiceClient()

			Dim response = service.GetMailRequestCount

			' Any count above zero adds a single notification, whatever the count; zero adds none.
			If response.Data > 0 Then
				MyBase.AddNotification("There are messages in the mail queue which failed delivery.")
			End If
		End Sub

		#End Region

	End Class
End Namespace
