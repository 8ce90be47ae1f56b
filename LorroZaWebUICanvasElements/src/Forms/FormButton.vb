' Defines a form button element and its toolbox entry; the constructor seeds size, label, enabled
' and security defaults, and each instance gets its own FormScript and ButtonStyles.
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.Canvas.Elements.Common

Namespace Forms
	Public Class FormButton
		Inherits FormElement
		Implements IButtonStyles

		Public Sub New()
			Width = 100
			Height = 30
			ComponentName = "Form Button"
			Label = "Submit"
			Enabled = True
			EnforceSecurity = True
			ComponentScript = "PDJS.Canvas.Core.Forms.FormButton"
		End Sub

		<MapsToAttribute>
		Public Property Enabled As Boolean
		Public Property EnforceSecurity As Boolean
		<MapsToAttribute>
		Public Property Image As String
		Public Property Script As New FormScript
		Public Property Styles As New ButtonStyles Implements IButtonStyles.Styles
	End Class

	''' <summary>
	''' This toolbox entry is offered only on Process and Form canvases, as the attribute lists.
	''' </summary>
	<RestrictToCanvasTypes(CanvasType.Process, CanvasType.Form)>
	Public Class ToolBoxFormButton
		Inherits ToolBoxElementValidated(Of FormButton)

		Sub New()
			MyBase.New("Form Button", "button_ok.png", "Data")
		End Sub
	End Class
End Namespace
