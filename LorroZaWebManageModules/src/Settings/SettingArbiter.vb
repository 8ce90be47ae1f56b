' Loads one setting by ID through the setting service and copies it into a UI object whose
' concrete type comes from TargetType. Commit stores its string value back. Load failures are
' raised as rule violations, while save failures are only added to Errors. Cached settings trigger
' a client environment refresh after saving.
Imports Sydatra.Client
Imports Sydatra.Client.Serialization
Imports LorroZa.Client.Shared
Imports LorroZa.Services.Settings
Imports LorroZa.Web.UI.FeatureSets

Namespace Settings
  Public Class SettingArbiter
    Inherits Arbiter

    Private _settingService As ISettingService = New SettingServiceClient()

    Public Property ID As String = Nothing

    Public Overrides Sub Load()
      MyBase.Load()

      Dim dto As SettingDTO = Nothing
      Dim uio = CreateSettingUIOInstance()

      dto = GetSetting()
      uio.Description = dto.Description
      uio.Id = dto.Id
      uio.IsCached = dto.IsCached
      uio.IsRestricted = dto.IsRestricted
      uio.Name = dto.Name
      uio.StringValue = dto.StringValue
      uio.UiSettings = dto.UiSettings

      InnerTarget = uio
    End Sub

    Public Overrides Sub Commit()
      MyBase.Commit()

      Dim uio = TryCast(InnerTarget, SettingUIO)

      ' Only Id and StringValue are sent, so other fields changed on the UI object are not stored.
      Call SaveSetting(uio.Id, uio.StringValue)
      If uio.IsCached Then Call Sydatra.Client.Environment.ClientEnvironment.Refresh()
    End Sub

    Private Function GetSetting() As SettingDTO
      Dim dto As SettingDTO = Nothing
      Dim response = _settingService.LoadSetting(ID)

      If response.HasError Then
        RuleViolationManager.Throw(response.Error)
      Else
        dto = response.Data
      End If

      Return dto
    End Function

    Private Sub SaveSetting(id As String, value As String)
      Dim response = _settingService.SetString(id, value)

      If response.HasError Then
        Errors.AddError(response.Error)
      End If
    End Sub

    Private Function CreateSettingUIOInstance() As SettingUIO
      ' Looks up TargetType by name in the client environment's assemblies and builds it with its
      ' parameterless constructor; the type must derive from SettingUIO.
      Return CType(Activator.CreateInstance(Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetType(TargetType, False)), SettingUIO)
    End Function
  End Class
End Namespace
