' Edits a rectangle's border radius as a free-form string. It inherits Feature(Of Rectangle)
' rather than ShapeFeature, so this class itself declares no background or border editors.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Shapes

    <ResourceResolvers.ResourceAssignment(GetType(CanvasRx), "Rectangle")>
    Public Class RectangleFeature
        Inherits Feature(Of Rectangle)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <HtmlUnits>
        <StringEditor>
        Public Property BorderRadius As String


        ''' <summary>
        ''' The base Load runs first, then BorderRadius is copied; Save keeps the same order when
        ''' writing back.
        ''' </summary>
        Public Overrides Sub Load()
            MyBase.Load()
            Me.BorderRadius = Me.Target.BorderRadius
        End Sub

        Public Overrides Sub Save()
            MyBase.Save()
            Me.Target.BorderRadius = Me.BorderRadius
        End Sub
    End Class

End Namespace
