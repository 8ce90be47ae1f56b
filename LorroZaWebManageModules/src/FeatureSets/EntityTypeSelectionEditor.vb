Imports Sydatra.Client.Extensions

Namespace FeatureSets
	Public Class EntityTypeSelectionEditor
		Inherits UI.FeatureSets.MicroEditor

#Region " Constructors "

		''' <summary>
		''' Both names go through CamelCase before they are stored. The getters return the converted
		''' form, not the argument as passed.
		''' </summary>
		Sub New(ByVal textProperty As String, ByVal iconProperty As String)
			Me.TextProperty = textProperty.CamelCase()
			Me.IconProperty = iconProperty.CamelCase()
			Script = "PDJS.Shared.Features.Editors.EntityTypeSelectionEditor"
		End Sub

#End Region

#Region " Properties "

		''' <summary>
		'''   The name of the property that holds the item's icon.
		''' </summary>
		Public Property IconProperty As String

		''' <summary>
		'''   The name of the property that holds the item's name.
		''' </summary>
		Public Property TextProperty As String

#End Region

	End Class
End Namespace
