' Declares the Mail Queue tile with its own mail-queue script. On each state update it asks the
' mail service how many mail requests are queued and flags the tile when there are any.
Imports LorroZa.Services.Notifications

Namespace Tiles

    Public Class MailQueueTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "server_mail.png"

            Label = "Mail Queue"

            Description = My.Resources.Module_MailQueue_Description
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add("mail-queue", "PD.Manage.Modules.MailQueue", Nothing)
        End Sub

        Public Overrides Sub UpdateState()
            Dim service As IMailService = New MailServiceClient()

            Dim count = service.GetMailRequestCount().Data

            ' A count of zero leaves Attributes untouched, so a "notify" entry set earlier is not
            ' cleared here.
            If count > 0 Then
                Attributes("notify") = "There are messages in the mail queue which failed delivery."
            End If
        End Sub

    End Class

End Namespace
