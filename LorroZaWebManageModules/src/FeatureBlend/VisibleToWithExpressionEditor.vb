' Configures an expression editor variant that also carries a visibility setting. The
' three-argument constructor sets the id, name and visibility properties.
Imports System.ComponentModel.DataAnnotations

Namespace FeatureBlend
	Public Class VisibleToWithExpressionEditor
		Inherits Modules.FeatureSets.ExpressionEditor

		 Private _VisibilityProperty As Integer

		Public Sub New()
			' The base constructor runs first and may assign its own Script, so this assignment
			' must come after it to replace it.
			Script = "PDJS.Shared.Features.Editors.VisiblilityWithExpressionEditor"
		End Sub

		Public Sub New(ByVal idProperty As String, ByVal nameProperty As String, ByVal visibilityProperty As Integer)
			Me.New()
			Me.IdProperty = idProperty
			Me.NameProperty = nameProperty
			Me.VisibilityProperty = visibilityProperty
		End Sub

        Public Property VisibilityProperty() As Integer
            Get
				Return _VisibilityProperty
            End Get
            Set(value As Integer)
				 _VisibilityProperty = value
            End Set
        End Property
	End Class
End Namespace
