Imports LorroZa.Services

Namespace Security

#Region "Arbiter"

    ''' <summary>
    ''' Manages directory sync settings, which are keyed by a Guid rather than the integer ID used
    ''' for users.
    ''' </summary>
    Public Class SyncSettingsArbiter
        Inherits Web.UI.FeatureSets.ArbiterIdOfGuid(Of Services.Security.SyncSettingsDTO, SyncSettingsUIO)

        Private _syncService As Services.Security.ISyncService

        Public Sub New()
            _syncService = New Services.Security.SyncServiceClient()
            ' GetType(...).Name gives the bare class name, "SyncSettingsUIO", with no namespace
            ' prefix.
            TargetType = GetType(SyncSettingsUIO).Name
        End Sub

        ''' <summary>
        ''' Asks the service for a new settings record; a failure here goes to
        ''' RuleViolationManager.Throw instead of being collected in Errors.
        ''' </summary>
        Protected Overrides Function OnGenerate() As Services.Security.SyncSettingsDTO
            Dim response = _syncService.NewSettings()
            If response.HasError Then
                Web.RuleViolationManager.Throw(response.Error)
            End If
            Return response.Data
        End Function

        ''' <summary>
        ''' As with users, a load error yields Nothing and is not added to Errors.
        ''' </summary>
        Protected Overrides Function OnLoad() As Services.Security.SyncSettingsDTO
            Dim dto As Services.Security.SyncSettingsDTO = Nothing
            ' This reads ID.Value, so ID must hold a value before a load.
            Dim response = _syncService.LoadSettings(ID.Value)
            If Not response.HasError Then
                dto = response.Data
            End If
            Return dto
        End Function

        ''' <summary>
        ''' Unlike user creation, nothing from the add response is copied back onto Target.
        ''' </summary>
        Protected Overrides Sub OnCreate(ByVal dto As Services.Security.SyncSettingsDTO)
            Dim response = _syncService.AddSettings(dto)
            If response.HasError Then
                Errors.AddError(response.Error)
            End If
        End Sub

        ''' <summary>
        ''' Save errors are collected in Errors rather than thrown, so callers must check Errors
        ''' after a commit.
        ''' </summary>
        Protected Overrides Sub OnCommit(ByVal dto As Services.Security.SyncSettingsDTO)
            Dim response = _syncService.SaveSettings(dto)
            If response.HasError Then
                Errors.AddError(response.Error)
            End If
        End Sub

    End Class

#End Region

#Region "UIO"

    ''' <summary>
    ''' Form data for one domain's sync settings; ID is a Guid? to match the Guid-keyed arbiter.
    ''' </summary>
    Public Class SyncSettingsUIO

#Region "Properties"

        ''' <summary>Gets/sets the domain settings ID</summary>
        Public Property ID As Guid?

        ''' <summary>Gets/sets the domain name for the settings</summary>
        Public Property DomainName As String

        ''' <summary>Gets/sets the base distinguished name for the settings</summary>
        Public Property BaseDN As String

        ''' <summary>Gets/sets flag as to whether or not the settings are enabled for this domain</summary>
        Public Property IsEnabled As Boolean

        ''' <summary>Gets/sets the hostname for the settings's service connection</summary>
        Public Property HostName As String

        ''' <summary>Gets/sets the host connection port for the settings's service</summary>
        Public Property HostPort As Integer?

        ''' <summary>Gets/sets the connection username for the settings's service</summary>
        Public Property Username As String

        ''' <summary>Gets/sets the connection password for the settings's service</summary>
        Public Property Password As String

        ''' <summary>Gets/sets the group filter to use to find groups within the domain</summary>
        Public Property GroupFilter As String

        ''' <summary>Gets/sets the group description expression</summary>
        Public Property GroupDescription As String

        ''' <summary>Gets/sets the group distinguishing field used to dirive membership</summary>
        Public Property GroupMember As String

        ''' <summary>Gets/sets the adding a user to a matching group defines membership</summary>
        Public Property GroupMemberAdd As Boolean

        ''' <summary>Gets/sets the require admin's approval before defining membership</summary>
        Public Property GroupMemberApprove As Boolean

        ''' <summary>Gets/sets the user filter to use to find users within the domain</summary>
        Public Property UserFilter As String

        ''' <summary>Gets/sets the user account expression</summary>
        Public Property UserAccount As String

        ''' <summary>Gets/sets the user description expression</summary>
        Public Property UserDescription As String

        ''' <summary>Gets/sets the user email address expression</summary>
        Public Property UserEmail As String

        ''' <summary>Gets/sets the user first name expression</summary>
        Public Property UserFirstName As String

        ''' <summary>Gets/sets the user last name expression</summary>
        Public Property UserLastName As String

        ''' <summary>Gets/sets the user title expression</summary>
        Public Property UserTitle As String

        ''' <summary>Gets/sets the user department expression</summary>
        Public Property UserDepartment As String

        ''' <summary>Gets/sets the user sync-at-login flag</summary>
        Public Property UserSyncAtLogin As Boolean

#End Region

    End Class

#End Region

End Namespace
