' Loads and saves a job notification template through the settings service. The "notificationId"
' property chooses the template: "success" or "error" maps to a setting key and also to a dialog
' title. OnGenerate and OnLoad both read the stored text, while OnCreate and OnCommit both write
' it back, so creating a template and editing one behave the same way. Service errors are raised
' through RuleViolationManager.
Imports System.Web.Mvc
Imports LorroZa.Services
Imports LorroZa.Services.Settings

Namespace Jobs
    ''' <summary>
    ''' Arbiter that handles loading/saving notification templates to the settings service.
    ''' </summary>
    Public Class JobNotificationArbiter
        Inherits Web.UI.FeatureSets.Arbiter(Of JobNotificationUIO, JobNotificationUIO)

        ''' <summary>
        ''' These are the notificationId values recognized by both GetNotificationId and
        ''' SetDialogTitle, which keeps the setting key and the title in step.
        ''' </summary>
        Private Const SUCCESS_MESSAGE As String = "success",
                      ERROR_MESSAGE As String = "error"

#Region " Members "

        ''' <summary>
        ''' Each arbiter instance creates its own settings service client.
        ''' </summary>
        Private ReadOnly _settingsService As ISettingService = New SettingServiceClient()

#End Region

#Region " Properties "

        Private ReadOnly Property NotificationId As String
            Get
                Return Properties.GetValue(Of String)("notificationId")
            End Get
        End Property

#End Region

        Protected Overrides Function OnGenerate() As JobNotificationUIO
            Return OnLoad()
        End Function

        Protected Overrides Function OnLoad() As JobNotificationUIO
            Dim data = New JobNotificationUIO

            data.Text = GetValue(GetNotificationId)

            SetDialogTitle()

            Return data
        End Function

        Protected Overrides Sub OnCommit(dto As JobNotificationUIO)
            SetValue(GetNotificationId, dto.Text)
        End Sub

        Protected Overrides Sub OnCreate(dto As JobNotificationUIO)
            OnCommit(dto)
        End Sub

#Region " Private Methods "

        Private Function GetValue(ByVal id As String) As String
            Dim rs = _settingsService.GetString(id)

            ' A failed read throws before any data is returned, so OnLoad never builds a result
            ' from a response that has an error.
            If rs.HasError Then RuleViolationManager.Throw(rs.Error)

            Return rs.Data
        End Function

        Private Sub SetValue(ByVal id As String, ByVal value As String)
            Dim rs = _settingsService.SetString(id, value)

            If rs.HasError Then RuleViolationManager.Throw(rs.Error)
        End Sub

        Private Sub SetDialogTitle()
            ' Any other notificationId leaves the dialog title unchanged.
            Select Case NotificationId
                Case SUCCESS_MESSAGE
                    Output.DialogTitle = "Notification Template | Success"

                Case ERROR_MESSAGE
                    Output.DialogTitle = "Notification Template | Error"
            End Select
        End Sub

        ''' <summary>
        ''' Any notificationId other than the two constants leaves the key as Nothing, and that
        ''' Nothing is passed on unchanged to the settings service.
        ''' </summary>
        Private Function GetNotificationId() As String
            Dim settingId As String = Nothing

            Select Case NotificationId
                Case SUCCESS_MESSAGE
                    settingId = "jobs.notification.success.message"
                Case ERROR_MESSAGE
                    settingId = "jobs.notification.error.message"
            End Select

            Return settingId
        End Function

#End Region

    End Class

    Public Class JobNotificationUIO

        <AllowHtml()>
        Public Property Text As String

    End Class
End Namespace
