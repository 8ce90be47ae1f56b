' Lets the user view and edit an entity's access-control entries. Load copies the entries, entity
' ID, edit and cascade rights, permissions and the current user's display name from the target's
' security; Save writes back only the entries. MeetsLoadConditions decides whether the feature
' loads at all.
Imports LorroZa.Client.Shared
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Entities
''' <summary>
''' Represents the security feature that is linked to the canvas editor on the ArtifactSheet property tab.
''' </summary>
<MacroEditor(PrimaryValue:="aces", Script:="LorroZa.Web.UI.FeatureSets.Editors.Macro.AclEditor")>
Public Class PropertiesSecurityFeature
    Inherits Feature(Of PropertiesDialogUIO)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)

    End Sub

#Region " Properties "
    Private _Permissions As PermissionCollectionUIO

    Public Property Permissions() As PermissionCollectionUIO
        Get
            Return _Permissions
        End Get
        Set(ByVal value As PermissionCollectionUIO)
            _Permissions = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so an entity with no ID is stored as Nothing rather than failing.
    ''' </summary>
    Private _SecurableId As Integer?

    Public Property SecurableId As Integer?
        Get
            Return _SecurableId
        End Get
        Set(value As Integer?)
            _SecurableId = value
        End Set
    End Property

    Private _Aces As AceCollectionUIO

    Public Property Aces() As AceCollectionUIO
        Get
            Return _Aces
        End Get
        Set(value As AceCollectionUIO)
            _Aces = value
        End Set
    End Property

    Private _Enabled As Boolean

    Public Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    Private _IsAdvancedAllowed As Boolean

    Public Property IsAdvancedAllowed As Boolean
        Get
            Return _IsAdvancedAllowed
        End Get
        Set(value As Boolean)
            _IsAdvancedAllowed = value
        End Set
    End Property

    Private _UserDisplayName As String

    Public Property UserDisplayName() As String
        Get
            Return _UserDisplayName
        End Get
        Set(ByVal value As String)
            _UserDisplayName = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>Initializes the feature.</summary>
    Public Overrides Sub Load()
        Me.Aces = Target.Security.ACL.Aces
        Me.SecurableId = Target.EntityID
        ' Enabled mirrors edit rights. A view-only user still loads the feature but gets false
        ' here.
        Me.Enabled = Target.Security.IsEditable
        ' CType throws InvalidCastException if the current user object is not an Identity.
        Me.UserDisplayName = CType(ClientEnvironment.User, Identity).DisplayName
        Me.Permissions = Target.Security.Permissions
        Me.IsAdvancedAllowed = Target.Security.IsCascadeAllowed
    End Sub
    Public Overrides Sub Save()
        ' Only the entries are written back. Permissions, Enabled, IsAdvancedAllowed and the other
        ' loaded values are snapshots that Save ignores.
        Target.Security.ACL.Aces = Aces
    End Sub
    Public Overrides Function MeetsLoadConditions() As Boolean
        ' OrElse means either right is enough. For example, a user who can edit but not view still
        ' passes this check.
        Return Target.Security.IsViewable OrElse Target.Security.IsEditable
    End Function
#End Region

End Class
End Namespace
