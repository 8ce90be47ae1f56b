' Moves mail server settings between the mail service and an editable MailServerUIO. Load fetches
' the stored settings and copies each field into a new MailServerUIO, which it keeps as
' InnerTarget. Commit fetches the stored settings again, overwrites their fields from InnerTarget
' and saves them back. Both paths go through GetSettings and SaveSettings, which pass any service
' error to RuleViolationManager.Throw. Commit needs a MailServerUIO to be in InnerTarget first, as
' Load places it.
Imports Sydatra.Services
Imports LorroZa.Services.Notifications
Imports LorroZa.Web.UI.FeatureSets

Namespace Mail
Public Class MailServerArbiter
    Inherits Arbiter

    Private _mailService As IMailService = New MailServiceClient()
    Public Property ID As String = Nothing

    Public Sub New()
        ' TargetType holds the short type name of the settings DTO, which is
        ' "MailServerSettingsDTO".
        TargetType = GetType(MailServerSettingsDTO).Name
    End Sub

    Public Overrides Sub Load()
        MyBase.Load()
        Dim settings As MailServerSettingsDTO = Nothing
        Dim uio As New MailServerUIO
        settings = GetSettings()
        uio.From = settings.From
        uio.Password = settings.Password
        uio.Port = settings.Port
        uio.ReplyTo = settings.ReplyTo
        uio.Server = settings.Server
        uio.Timeout = settings.Timeout
        uio.MaxRecipients = settings.MaxRecipients
        uio.Username = settings.Username
        uio.UseSSL = settings.UseSSL
        InnerTarget = uio
    End Sub

    Public Overrides Sub Commit()
        MyBase.Commit()
        ' Commit reloads from the service rather than reusing a DTO from Load. Any DTO field not
        ' copied below is saved with its currently stored value.
        Dim dto As MailServerSettingsDTO = GetSettings()
        Dim uio As MailServerUIO = TryCast(InnerTarget, MailServerUIO)
        ' If the reload fails, GetSettings reports the error and nothing is saved.
        If dto IsNot Nothing Then
            dto.From = uio.From
            dto.Password = uio.Password
            dto.Port = uio.Port
            dto.ReplyTo = uio.ReplyTo
            dto.Server = uio.Server
            dto.Timeout = uio.Timeout
            dto.MaxRecipients = uio.MaxRecipients
            dto.Username = uio.Username
            dto.UseSSL = uio.UseSSL
            SaveSettings(dto)
        End If
    End Sub

    Private Function GetSettings() As MailServerSettingsDTO
        Dim dto As MailServerSettingsDTO = Nothing
        Dim response As ServiceResponse(Of MailServerSettingsDTO) = _mailService.LoadSettings()
        ' A failed load is passed to RuleViolationManager rather than returned to the caller.
        If response.HasError Then RuleViolationManager.Throw(response.Error) Else dto = response.Data
        Return dto
    End Function

    Private Sub SaveSettings(dto As MailServerSettingsDTO)
        Dim response As ServiceResponse = _mailService.SaveSettings(dto)
        If response.HasError Then RuleViolationManager.Throw(response.Error)
    End Sub

End Class
End Namespace
