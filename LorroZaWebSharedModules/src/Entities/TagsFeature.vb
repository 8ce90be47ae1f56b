' Entity-dialog feature that exposes the target's tags to a script editor. It loads only for
' existing entities and only for users in an administrator role.
Imports LorroZa.Client.Shared
Imports LorroZa.Web.UI.FeatureSets

Namespace Entities
    <MacroEditor(Script:="PDJS.Shared.Entity.TagsEditor")>
    Public Class TagsFeature
        Inherits Web.UI.FeatureSets.Feature(Of EntityDialogUIO)

        Public Property Tags As List(Of String)

        Public Sub New(context As Web.UI.FeatureSets.TargetContext)
            MyBase.New(context)
        End Sub

        Public Overrides Sub Load()
            ' The list is shared by reference with the target, and no Save override is defined in
            ' this class.
            Me.Tags = Me.Target.Tags
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Not MyBase.IsCreateRequired AndAlso HasRights()
        End Function

        Private Function HasRights() As Boolean
            ' Role names are matched exactly by Contains against "Administrators" or "System
            ' Administrators".
            Return ClientEnvironment.User.Roles.Contains("Administrators") OrElse ClientEnvironment.User.Roles.Contains("System Administrators")
        End Function
    End Class
End Namespace
