' Loads and saves the current user's preferences through a personalization service client, pairing
' PreferencesDTO data with the PreferencesUIO view. Generating reuses the load path and creating
' reuses the commit path, so only two service calls exist. Load errors go to
' RuleViolationManager.Throw, while save errors are collected in Errors.
Imports LorroZa.Services.Personalization
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Client.Shared


Namespace Personalization

  Public Class PreferencesArbiter
    Inherits LorroZa.Web.UI.FeatureSets.Arbiter(Of PreferencesDTO, PreferencesUIO)

#Region "Properties"

    ''' <summary>
    ''' Created once per arbiter instance and shared by both load and save.
    ''' </summary>
    Private _personalizationService As IPersonalizationService = New PersonalizationServiceClient()
#End Region

    Protected Overrides Function OnGenerate() As Services.Personalization.PreferencesDTO
      Return Me.OnLoad
    End Function

#Region "Methods"

    Protected Overrides Function OnLoad() As PreferencesDTO
      Dim dto As PreferencesDTO = Nothing
      Dim response As Sydatra.Services.ServiceResponse(Of PreferencesDTO) = _
        Me._personalizationService.LoadPreferences(ClientEnvironment.User.ID)
      If response.HasError = True Then
        RuleViolationManager.Throw(response.Error)
      Else
        dto = response.Data
      End If
      Return dto
    End Function

    Protected Overrides Sub OnCreate(dto As PreferencesDTO)
      OnCommit(dto)
    End Sub

    Protected Overrides Sub OnCommit(ByVal dto As PreferencesDTO)
      Dim response As Sydatra.Services.ServiceResponse = _
        Me._personalizationService.SavePreferences(dto)
      If response.HasError = True Then
        ' The error is recorded rather than raised, so a caller must check Errors after a commit.
        Me.Errors.AddError(response.Error)
      End If
    End Sub



#End Region

  End Class
End Namespace
