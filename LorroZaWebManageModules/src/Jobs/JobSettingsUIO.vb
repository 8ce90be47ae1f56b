' Loads and saves the job-wide run-as identity and the error and success message texts through the
' job settings service client. It flattens the service's message objects into plain strings for
' editing. Generate reuses Load and IsCreateRequired returns False, so there is no separate
' creation path.
Imports LorroZa.Services.Jobs
Imports LorroZa.Services.Notifications
Imports LorroZa.Web.UI.FeatureSets
Imports Sydatra.Services

Namespace Jobs

Public Class JobSettingsArbiter
    Inherits Arbiter(Of JobSettingsUIO, JobSettingsUIO)

    Protected Overrides Function OnGenerate() As JobSettingsUIO
        Return OnLoad()
    End Function

    Protected Overrides Function OnLoad() As JobSettingsUIO
        Dim result As ServiceResponse(Of JobSettingsDTO) = New JobSettingsServiceClient().LoadSettings()
        ' A load failure is raised through RuleViolationManager, whereas a save failure in
        ' OnCommit is only added to Errors.
        If result.HasError Then RuleViolationManager.Throw(result.Error)

        Return New JobSettingsUIO() With {
           .RunAs = result.Data.RunAs,
           .ErrorMessage = result.Data.ErrorMessage.Value,
           .SuccessMessage = result.Data.SuccessMessage.Value
        }
    End Function

    ''' <summary>
    ''' Builds the service object from InnerTarget rather than from the dto argument.
    ''' </summary>
    Protected Overrides Sub OnCommit(dto As JobSettingsUIO)
        Dim value As JobSettingsDTO = New JobSettingsDTO() With {
         .RunAs = InnerTarget.RunAs,
         .ErrorMessage = New MailMessageDTO() With {
            .Value = InnerTarget.ErrorMessage
         },
         .SuccessMessage = New MailMessageDTO() With {
            .Value = InnerTarget.SuccessMessage
         }
      }
        Dim result As ServiceResponse = New JobSettingsServiceClient().SaveSettings(value)
        If result.HasError Then Errors.AddError(result.Error)
    End Sub

    Public Overrides Function IsCreateRequired() As Boolean
        Return False
    End Function

End Class

Public Class JobSettingsUIO

    Property RunAs() As String
    ''' <summary>
    ''' AllowHtml lets MVC model binding accept markup in the message texts without request
    ''' validation rejecting it.
    ''' </summary>
    <System.Web.Mvc.AllowHtml()>
    Property ErrorMessage() As String
    <System.Web.Mvc.AllowHtml()>
    Property SuccessMessage() As String

End Class


End Namespace
