' Gives triangles the plain ShapeFeature editors, adding nothing for rotation.
Imports LorroZa.Web.UI.FeatureSets
Namespace Shapes
    Public Class TriangleFeature
        Inherits ShapeFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub
    End Class
End Namespace
