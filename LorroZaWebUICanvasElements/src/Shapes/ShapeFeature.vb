' Edits the fill and border properties that every Shape carries. Ellipse and triangle features
' inherit it without change. Load copies the four values from the target shape into editor
' properties, and Save writes them back in the same order.
Imports LorroZa.Web.UI.Canvas.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Namespace Shapes

	<ResourceResolvers.ResourceAssignment(GetType(CanvasRx), "Shape")>
	Public Class ShapeFeature
		Inherits Feature(Of Shape)

		Public Sub New(context As TargetContext)
			MyBase.New(context)

		End Sub

		<Order(1)>
		<ColorEditor(DefaultId:="veldemex-theme-canvas-shape-back-color")>
		Public Property BackgroundColor As String

		<Order(2)>
		<ColorEditor(DefaultId:="veldemex-theme-canvas-shape-border-color")>
		Public Property BorderColor As String

        <Order(3)>
        <Editors.BorderStyleEditor>
        Public Property BorderStyle As String


        ''' <summary>
        ''' The width editor's range of 1 to 50 starts at Shape's default width of 1.
        ''' </summary>
        <Order(4)>
        <BorderWidthEditor(1, 50)>
        Public Property BorderWidth As Integer


		''' <summary>
		''' BorderColor and BackgroundColor have no default in Shape, so they load as Nothing until
		''' set. The colour editors then show their DefaultId theme values.
		''' </summary>
		Public Overrides Sub Load()
			Me.BackgroundColor = Me.Target.BackgroundColor
			Me.BorderColor = Me.Target.BorderColor
			Me.BorderStyle = Me.Target.BorderStyle
			Me.BorderWidth = Me.Target.BorderWidth
		End Sub

		Public Overrides Sub Save()
			Me.Target.BackgroundColor = Me.BackgroundColor
			Me.Target.BorderColor = Me.BorderColor
			Me.Target.BorderStyle = Me.BorderStyle
			Me.Target.BorderWidth = Me.BorderWidth
		End Sub
	End Class

End Namespace
