' Always allowed to run, this module activates on load each modifier listed in the editor details,
' giving each one the feature, editor and details. It needs args that were built with details.
Namespace Modules
Public Class ModifierModule
	Inherits EditorModule

	Public Sub New()
	End Sub

	Public Overrides Sub OnLoad(args As EditorModuleEventArgs)

		For Each modifier As Editors.Modifiers.EditorModifier In args.EditorDetails.Modifiers
			Dim modifierEvArgs As New Editors.Modifiers.EditorModifierEventArgs(modifier, args.Feature, args.Editor, args.EditorDetails)
			modifier.Activate(modifierEvArgs)
		Next

	End Sub

	Public Overrides Function AllowModuleExecution(args As EditorModuleEventArgs) As Boolean
		Return True
	End Function

End Class
End Namespace
