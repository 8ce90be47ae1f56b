' Edits directory sync settings through an ActiveDirectoryUIO. Load reads the settings from the
' sync service and copies them into a new UIO held as InnerTarget. Commit reads the stored
' settings again, overwrites them from that UIO and saves them back. Both directions map the same
' eighteen fields, pairing the DTO's SyncUserAtLogin with the UIO's UserSyncAtLogin. Errors from
' either the read or the save are raised through RuleViolationManager, and Commit relies on Load
' having set InnerTarget to an ActiveDirectoryUIO.
Imports LorroZa.Web.UI.FeatureSets

Namespace Security
        
  Public Class ActiveDirectoryArbiter
    Inherits Arbiter

    Private _syncService As Services.Security.ISyncService = New Services.Security.SyncServiceClient

#Region " Constructors "

    Public Sub New()
      ' The target type is identified by the UIO class name, which ties this arbiter to
      ' ActiveDirectoryUIO objects.
      TargetType = GetType(ActiveDirectoryUIO).Name
    End Sub

#End Region

#Region " Public Methods "

    Public Overrides Sub Load()
      MyBase.Load()

      Dim dto As Services.Security.SyncSettingsDTO = Nothing
      Dim uio As New ActiveDirectoryUIO

      ' Settings come fresh from the service on every Load; nothing is kept in this class between
      ' calls.
      dto = GetSettings()

      ' populate uio
      uio.BaseDN = dto.BaseDN
      uio.ApproveNewGroupMembers = dto.ApproveNewGroupMembers
      uio.DomainName = dto.DomainName
      uio.GroupDescriptionProperty = dto.GroupDescriptionProperty
      uio.GroupFilter = dto.GroupFilter
      uio.GroupMemberProperty = dto.GroupMemberProperty
      uio.HostName = dto.HostName
      uio.HostPort = dto.HostPort
      uio.IgnoreNewGroupMembers = dto.IgnoreNewGroupMembers
      uio.Password = dto.Password
      uio.UserAccountNameProperty = dto.UserAccountNameProperty
      uio.UserDescriptionProperty = dto.UserDescriptionProperty
      uio.UserEmailProperty = dto.UserEmailProperty
      uio.UserFilter = dto.UserFilter
      uio.UserFirstNameProperty = dto.UserFirstNameProperty
      uio.UserLastNameProperty = dto.UserLastNameProperty
      uio.Username = dto.Username
      uio.UserSyncAtLogin = dto.SyncUserAtLogin

      InnerTarget = uio
    End Sub

    Public Overrides Sub Commit()
      MyBase.Commit()

      ' The stored settings are read again rather than a new DTO being built, so any DTO members
      ' not copied below keep their stored values when saved.
      Dim dto As Services.Security.SyncSettingsDTO = GetSettings()
      Dim uio As ActiveDirectoryUIO = TryCast(InnerTarget, ActiveDirectoryUIO)

      ' If the service returns no settings, nothing is saved.
      If dto IsNot Nothing Then
        ' populate dto
        dto.BaseDN = uio.BaseDN
        dto.ApproveNewGroupMembers = uio.ApproveNewGroupMembers
        dto.DomainName = uio.DomainName
        dto.GroupDescriptionProperty = uio.GroupDescriptionProperty
        dto.GroupFilter = uio.GroupFilter
        dto.GroupMemberProperty = uio.GroupMemberProperty
        dto.HostName = uio.HostName
        dto.HostPort = uio.HostPort
        dto.IgnoreNewGroupMembers = uio.IgnoreNewGroupMembers
        dto.Password = uio.Password
        dto.UserAccountNameProperty = uio.UserAccountNameProperty
        dto.UserDescriptionProperty = uio.UserDescriptionProperty
        dto.UserEmailProperty = uio.UserEmailProperty
        dto.UserFilter = uio.UserFilter
        dto.UserFirstNameProperty = uio.UserFirstNameProperty
        dto.UserLastNameProperty = uio.UserLastNameProperty
        dto.Username = uio.Username
        dto.SyncUserAtLogin = uio.UserSyncAtLogin

        ' save dto
        SaveSettings(dto)
      End If
    End Sub

#End Region

#Region " Private Methods "

    Private Function GetSettings() As Services.Security.SyncSettingsDTO
      Dim dto As Services.Security.SyncSettingsDTO = Nothing

      ' A service error is raised as a rule violation, not returned to the caller.
      Dim resp As Sydatra.Services.ServiceResponse(Of Services.Security.SyncSettingsDTO) = _syncService.LoadSettings

      If Not resp.HasError Then
        dto = resp.Data
      Else
        RuleViolationManager.Throw(resp.Error)
      End If

      Return dto
    End Function

    Private Sub SaveSettings(ByVal dto As Services.Security.SyncSettingsDTO)
      ' The save result is checked the same way as the load, turning a service error into a rule
      ' violation.
      Dim resp As Sydatra.Services.ServiceResponse =
        _syncService.SaveSettings(dto)

      If resp.HasError Then
        RuleViolationManager.Throw(resp.Error)
      End If
    End Sub

#End Region

#Region " Properties "

    Public Property ID As String = Nothing

#End Region

  End Class

End Namespace
