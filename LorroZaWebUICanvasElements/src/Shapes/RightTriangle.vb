' Defines the right triangle shape, which inherits Triangle's rotation and Shape's defaults, and
' the toolbox entry that creates it under Shapes.
Imports LorroZa.Web.UI.Canvas.Design
Namespace Shapes
    Public Class RightTriangle
        Inherits Triangle

        Public Sub New()
            Me.ComponentName = "Right Triangle"
            Me.ComponentScript = "PDJS.Canvas.Core.Shapes.RightTriangle"
        End Sub

    End Class

    Public Class ToolboxRightTriangle
        Inherits ToolBoxElementValidated(Of RightTriangle)
        Public Sub New()
            MyBase.New("Right Triangle", "shape_right_triangle.png", "Shapes")
        End Sub
    End Class


End Namespace
