Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core

Namespace Services.Settings
   ''' <summary>
   ''' Exposes system settings to session callers by reading and writing them through
   ''' Core.Settings.SystemSetting, and lets the application request URL be set. Every setter loads
   ''' the setting, passes it through CheckRestricted, and then assigns its text form to
   ''' StringValue.
   ''' </summary>
   Friend NotInheritable Class SettingService
      Inherits ServiceHost(Of LorroZa.Services.Settings.ISettingService, SettingService)
      Implements LorroZa.Services.Settings.ISettingService

      <SessionOperation()>
      Friend Function LoadSetting(id As String) As ServiceResponse(Of LorroZa.Services.Settings.SettingDTO) Implements LorroZa.Services.Settings.ISettingService.LoadSetting
         ' A Nothing result means no setting has this id, so the error is tagged with the
         ' requested ID to show the caller which lookup failed.
         Dim src = Core.Settings.SystemSetting.Load(id, True)
         If src Is Nothing Then
            Throw New ServiceException(LorroZa.Services.Settings.ISettingService.Error.SettingNotFound, My.Resources.Resources.SETTING_NOT_FOUND).AddTag("ID", id)
         End If
         ' Copies each exposed field into a DTO, so the response never carries the SystemSetting
         ' object itself.
         Dim result As New LorroZa.Services.Settings.SettingDTO With {
            .Id = src.Id,
            .Category = src.Category,
            .Name = src.Name,
            .Description = src.Description,
            .DataType = src.DataType,
            .StringValue = src.StringValue,
            .IsCached = src.IsCached,
            .IsRestricted = src.IsRestricted,
            .UiSettings = src.UiSettings
         }
         Return New ServiceResponse(Of LorroZa.Services.Settings.SettingDTO)(result)
      End Function

      <SessionOperation()>
      Friend Function GetBoolean(id As String) As ServiceResponse(Of Boolean) Implements LorroZa.Services.Settings.ISettingService.GetBoolean
         ' Unlike LoadSetting, this does no Nothing check here, so how an unknown id or a
         ' non-Boolean value is handled is left to GetBooleanValue.
         Dim result As Boolean = Core.Settings.SystemSetting.GetBooleanValue(id)
         Return New ServiceResponse(Of Boolean)(result)
      End Function

      <SessionOperation()>
      Friend Function GetInteger(id As String) As ServiceResponse(Of Integer) Implements LorroZa.Services.Settings.ISettingService.GetInteger
         Dim result As Integer = Core.Settings.SystemSetting.GetIntegerValue(id)
         Return New ServiceResponse(Of Integer)(result)
      End Function

      <SessionOperation()>
      Friend Function GetString(id As String) As ServiceResponse(Of String) Implements LorroZa.Services.Settings.ISettingService.GetString
         Dim result As String = Core.Settings.SystemSetting.GetStringValue(id)
         Return New ServiceResponse(Of String)(result)
      End Function

      <SessionOperation()>
      Friend Function SetBoolean(id As String, value As Boolean) As ServiceResponse Implements LorroZa.Services.Settings.ISettingService.SetBoolean
         Dim src = Core.Settings.SystemSetting.Load(id, True)
         ' Must run before the assignment below, because a Nothing setting would otherwise fail on
         ' the property access instead of raising SettingNotFound.
         CheckRestricted(src)
         ' Booleans are stored as text through CStr, so True is written as "True".
         src.StringValue = CStr(value)
         Return ServiceResponse.OK
      End Function

      <SessionOperation()>
      Friend Function SetInteger(id As String, value As Integer) As ServiceResponse Implements LorroZa.Services.Settings.ISettingService.SetInteger
         Dim src = Core.Settings.SystemSetting.Load(id, True)
         CheckRestricted(src)
         ' CStr turns the Integer into its decimal text, so 42 is written as "42".
         src.StringValue = CStr(value)
         Return ServiceResponse.OK
      End Function

      <SessionOperation()>
      Friend Function SetString(id As String, value As String) As ServiceResponse Implements LorroZa.Services.Settings.ISettingService.SetString
         Dim src = Core.Settings.SystemSetting.Load(id, True)
         CheckRestricted(src)
         ' The string is assigned as given, with no conversion.
         src.StringValue = value
         Return ServiceResponse.OK
      End Function

      ''' <summary>
      ''' Marked ServiceOperation rather than SessionOperation, unlike every other operation here,
      ''' and it overwrites the application-wide Core.Application.RequestURL with whatever it
      ''' receives.
      ''' </summary>
      <ServiceOperation()>
      Friend Function SetRequestURL(url As String) As ServiceResponse Implements LorroZa.Services.Settings.ISettingService.SetRequestURL
         Core.Application.RequestURL = url
         Return ServiceResponse.OK
      End Function

      ''' <summary>
      ''' A setting that is missing raises SettingNotFound, with no ID tag. A restricted setting
      ''' raises SettingIsRestricted unless the current user is a system administrator. AndAlso
      ''' skips the current-user lookup entirely for unrestricted settings, so any session may
      ''' change those.
      ''' </summary>
      Private Shared Sub CheckRestricted(src As Core.Settings.SystemSetting)
         If src Is Nothing Then
            Throw New ServiceException(LorroZa.Services.Settings.ISettingService.Error.SettingNotFound, My.Resources.Resources.SETTING_NOT_FOUND)
         End If
         If src.IsRestricted AndAlso Not Core.Security.User.GetCurrentUser().IsSysAdmin(Nothing) Then
            Throw New ServiceException(LorroZa.Services.Settings.ISettingService.Error.SettingIsRestricted, "Only system administrators may change this setting.")
         End If
      End Sub
   End Class
End Namespace
