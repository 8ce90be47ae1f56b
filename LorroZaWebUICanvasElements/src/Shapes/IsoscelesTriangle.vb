' Defines the isosceles triangle shape, which inherits Triangle's rotation and Shape's defaults,
' and the toolbox entry that creates it under Shapes.
Imports LorroZa.Web.UI.Canvas.Design
Namespace Shapes
	Public Class IsoscelesTriangle
		Inherits Triangle

		Public Sub New()
			Me.ComponentName = "Isosceles Triangle"
			Me.ComponentScript = "PDJS.Canvas.Core.Shapes.IsoscelesTriangle"
		End Sub
	End Class

	Public Class ToolboxIsoscelesTriangle
		Inherits ToolBoxElementValidated(Of IsoscelesTriangle)
		Public Sub New()
			MyBase.New("Isosceles Triangle", "shape_triangle.png", "Shapes")
		End Sub
	End Class

End Namespace
