' Edits an entity type's access control list inside a dialog. Populate builds an AclModel from the
' target, and GetClientInitData sends its permissions and entries to the client. Save turns the
' edited entries back into an ACL of identities and applies it to the target.
Imports Sydatra
Imports Sydatra.Core.Internals
Imports LorroZa.Models.Common
Imports LorroZa.Models.Security
Imports LorroZa.Web.Utilities
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Canvas

Namespace EntityTypes
    Public Class FeatureAcl
        Inherits Feature(Of EntityType)

        Public Property ACL As AclModel

        Public Overrides Sub Populate()
            ACL = New AclModel(Target)
        End Sub

        Public Overrides Sub Save()
            ' Each entry's id is loaded as an Identity, so the whole list is applied in one Update
            ' call.
            Dim identityAces As New ACL()
            For Each ace In ACL.Aces
                identityAces.Add(Identity.Load(ace.id), ace.allow, ace.deny)
            Next ace
            Target.ACL.Update(identityAces)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' Do not show for built-in entity types.
            Return MvcView.IsDialog AndAlso Not Target.IsBuiltIn
        End Function

        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From
                    {
                {"permissionData", ACL.GetPermissions()},
                {"aceData", ACL.Aces}
            }
        End Function

    End Class
End Namespace
