' Defines the rectangle shape, which adds a border radius to Shape's properties, and the toolbox
' entry that creates it under the Rectangle label.
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Shapes

	Public Class Rectangle
		Inherits Shape

		Public Sub New()
			Me.ComponentName = "Rectangle"
			Me.ComponentScript = "PDJS.Canvas.Core.Shapes.Rectangle"
		End Sub

		<MapsToAttribute>
		Public Property BorderRadius As String


	End Class

	Public Class ToolboxSquare
		Inherits ToolBoxElementValidated(Of Rectangle)
		Public Sub New()
			MyBase.New("Rectangle", "shape_square.png", "Shapes")
		End Sub
	End Class
End Namespace
