' A MicroEditor that sets its Script name on construction and carries an integer Order.
Imports LorroZa.Web.UI.FeatureSets

Namespace Entities

    Public Class AncestorsEditor
		Inherits MicroEditor

		Public Sub New()
			Me.Script = "PDJS.Shared.Entity.AncestorsEditor"
		End Sub

		Public Property Order As Integer

	End Class

End Namespace
