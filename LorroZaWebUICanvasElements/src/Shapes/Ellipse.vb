' Defines the ellipse canvas shape, which keeps Shape's size and border defaults and names its own
' client script. It also defines the toolbox entry that creates the shape and a feature that
' reuses ShapeFeature's editors unchanged.
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets
Namespace Shapes
    Public Class Ellipse
        Inherits Shape

        Public Sub New()
            Me.ComponentName = "Ellipse"
            Me.ComponentScript = "PDJS.Canvas.Core.Shapes.Ellipse"
        End Sub

    End Class

    Public Class ToolboxCircle
        Inherits ToolBoxElementValidated(Of Ellipse)
        Public Sub New()
            MyBase.New("Ellipse", "shape_circle.png", "Shapes")
        End Sub
    End Class

    Public Class EllipseFeature
        Inherits ShapeFeature
        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub
    End Class

End Namespace
