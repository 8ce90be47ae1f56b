' Form field base with a read-only flag, plus the feature that edits it. Load copies IsReadOnly
' from the target field, the Boolean editor changes it, and Save writes it back. RegisterDynamics
' adds the DTO's IsReadOnly to the server registrations made by the base.
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports Sydatra.Client.Canvas

Namespace Forms
    Public MustInherit Class BuiltInField
        Inherits FormField

        ''' <summary>
        ''' Inherited by every built-in field subclass and edited through BuiltInFieldFeature.
        ''' </summary>
        Public Property IsReadOnly As Boolean

    End Class

    <ResourceAssignment(GetType(CanvasRx), "BuiltInField")>
    Public Class BuiltInFieldFeature
        Inherits ComponentFeatureBase(Of BuiltInField, BuiltInFieldDTO)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <Order(3)> <BooleanEditor()> Public Property IsReadOnly() As Boolean

        Public Overrides Sub Load()
            IsReadOnly = Target.IsReadOnly
        End Sub

        Public Overrides Sub Save()
            Target.IsReadOnly = IsReadOnly
        End Sub

        Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of BuiltInField, BuiltInFieldDTO))
            MyBase.RegisterDynamics(e)

            e.RegisterServer(Function(o) o.IsReadOnly)
        End Sub

    End Class

End Namespace
