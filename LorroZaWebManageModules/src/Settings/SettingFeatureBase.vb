' Shared base for setting features. Load sets the label and read-only state from the target, and
' Editor decodes the UI settings JSON into the editor type on first use.
Imports Sydatra.Client
Imports Sydatra.Client.Serialization
Imports LorroZa.Client.Shared
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings
  Public Class SettingFeatureBase(Of T As SettingUIO, E As ISettingEditor)
    Inherits Feature(Of T)

    Private _editor As E = Nothing

    Public Sub New(context As TargetContext)
      MyBase.New(context)
    End Sub

    Public Property IsReadOnly As Boolean

    Public Property Label As String

    Public ReadOnly Property Editor As E
      Get
        EnsureEditor()

        Return _editor
      End Get
    End Property

    Public Overrides Sub Load()
      ' A restricted setting is read-only unless the current user has the "System Administrators"
      ' role.
      IsReadOnly = Target.IsRestricted AndAlso Not LorroZa.Client.Shared.ClientEnvironment.User.Roles.Contains("System Administrators")
      Label = Target.Name
    End Sub

    Private Sub EnsureEditor()
      ' When UiSettings is blank the editor stays Nothing, and decoding is tried again on each
      ' later access.
      If _editor Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Target.UiSettings) Then
        _editor = JsonNet.Decode(Of E)(Target.UiSettings)
      End If
    End Sub

  End Class
End Namespace
