' Class-only attribute whose constructor takes any number of canvas types but stores none of them.
Imports System.ComponentModel.Design
Imports System.Resources

Namespace Design

	<AttributeUsage(AttributeTargets.Class)> _
	Public Class ToolBoxItemCompatability
		Inherits Attribute
		Public Sub New(ByVal ParamArray compatibleWith As LorroZa.Services.Canvas.CanvasType())
		End Sub
	End Class

End Namespace
