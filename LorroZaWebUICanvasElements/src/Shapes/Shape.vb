' Base class for filled canvas shapes, giving each a background colour and a border colour, style
' and width.
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Namespace Shapes
	Public Class Shape
		Inherits Element

		''' <summary>
		''' Each new shape is 150 by 150 with a one-unit solid border.
		''' </summary>
		Public Sub New()
			Me.Height = 150
			Me.Width = 150
			Me.BorderStyle = "solid"
			Me.BorderWidth = 1
			Me.IsCreatable = False
		End Sub

		<MapsToAttribute>
		Public Property BackgroundColor As String

		<MapsToAttribute>
		Public Property BorderColor As String

		<MapsToAttribute>
		Public Property BorderStyle As String

		<MapsToAttribute>
		Public Property BorderWidth As Integer

	End Class
End Namespace
