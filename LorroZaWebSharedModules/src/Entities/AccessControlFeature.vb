' Entity-dialog feature that exposes the target's access-control entries and permissions to a
' script editor. It writes the entries back on save. Load copies the shared security data, then
' picks the securable id and the advanced flag depending on whether the entity is being created.
' The feature loads only when security is editable, and in the edit case it must also be viewable.
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Web.UI.FeatureSets

Namespace Entities
    <MacroEditor(Script:="PDJS.Shared.Entity.AccessControlEditor", PrimaryValue:="aces")>
    Public Class AccessControlFeature
        Inherits Web.UI.FeatureSets.Feature(Of EntityDialogUIO)

        Public Property Permissions As PermissionCollectionUIO
        Public Property SecurableId As Integer?
        Public Property Aces As AceCollectionUIO
        Public Property Enabled As Boolean
        Public Property IsAdvancedAllowed As Boolean
        Public Property IsCreate As Boolean

        Public Sub New(parent As Web.UI.FeatureSets.TargetContext)
            MyBase.New(parent)
        End Sub

        Public Overrides Sub Load()
            ' Aces is shared by reference with the target's ACL, and Save assigns it back.
            Me.Aces = Me.Target.Security.ACL.Aces
            Me.Permissions = Me.Target.Security.Permissions
            Me.Enabled = Me.Target.Security.IsEditable
            ' IsCreate records the same check that chooses the branch below.
            Me.IsCreate = MyBase.IsCreateRequired()

            If MyBase.IsCreateRequired() Then
                LoadForCreate()
            Else
                LoadForEdit()
            End If
        End Sub

        Public Overrides Sub Save()
            Me.Target.Security.ACL.Aces = Me.Aces
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return MeetsLoadConditionsForCreate() OrElse MeetsLoadConditionsForEdit()
        End Function

        ''' <summary>
        ''' A new entity has no id yet, so the ACL's own SecurableID is used and advanced mode stays
        ''' off.
        ''' </summary>
        Private Sub LoadForCreate()
            Me.SecurableId = Me.Target.Security.ACL.SecurableID
            Me.IsAdvancedAllowed = False
        End Sub

        Private Sub LoadForEdit()
            ' An existing entity is secured by its own id, and advanced mode follows
            ' IsCascadeAllowed.
            Me.SecurableId = Me.Target.EntityId
            Me.IsAdvancedAllowed = Me.Target.Security.IsCascadeAllowed
        End Sub

        Private Function MeetsLoadConditionsForCreate() As Boolean
            Return MyBase.IsCreateRequired() AndAlso Me.Target.Security.IsEditable
        End Function

        Private Function MeetsLoadConditionsForEdit() As Boolean
            ' Editing requires both IsEditable and IsViewable, while creating requires only
            ' IsEditable.
            Return Not MyBase.IsCreateRequired AndAlso Me.Target.Security.IsEditable AndAlso Me.Target.Security.IsViewable
        End Function

    End Class
End Namespace
