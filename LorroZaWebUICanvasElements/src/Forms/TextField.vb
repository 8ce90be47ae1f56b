' Defines a single-line text field element and its toolbox entry; implementing ITextInputField is
' what lets FormFieldFeature load and save its Placeholder.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI.Canvas.Initialization
Imports LorroZa.Services.PortfolioRecord
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Client.Shared.Canvas

Namespace Forms
	Public Class TextField
		Inherits FormField
		Implements ITextInputField

		''' <summary>
		''' The defaults give a 300 by 50 field that is not multiline, labelled "Label" by default.
		''' </summary>
		Public Sub New()
			MultiLine = False
			Height = 50
			Width = 300
			ComponentScript = "PDJS.Canvas.Core.Forms.TextField"
			ComponentName = "Text Field"
			DefaultLabel = "Label"
		End Sub

		Public Property ContextID As String
		Public Property EnforceSecurity As Boolean
		Public Property IsReadOnly As Boolean
		<MapsToAttribute>
		Public Property MultiLine As Boolean
		<MapsToAttribute>
		Public Property Placeholder As String Implements ITextInputField.Placeholder
		Public Property Value As String
	End Class

	''' <summary>
	''' Unlike the form button's entry, no canvas-type restriction is applied here.
	''' </summary>
	Public Class ToolBoxTextField
		Inherits ToolBoxElementValidated(Of TextField)

		Sub New()
			MyBase.New("Text Field", "text_field.png", "Data")
		End Sub
	End Class
End Namespace
