' Canvas feature of the file properties dialog. Load copies the target's document into Document
' and sets an "Edit | " title from the entity type name, Save writes Document back, and OnError
' turns a tagged canvas error into a silent validation violation.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.Shared.Modules.Rules

Namespace Files

    <MacroEditor(Script:="PDJS.Shared.Entity.CanvasEditor", PrimaryValue:="document")>
    Public Class FilePropertiesCanvasFeature
        Inherits Feature(Of FilePropertiesDialogUIO)

        Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Public Property Document As Document

        Public Overrides Sub Load()
            Me.Document = Me.Target.Document
            Me.Output.DialogTitle = String.Format("Edit | {0}", Me.Target.EntityTypeName)
        End Sub

        Public Overrides Sub Save()
			Me.Target.Document = Document
        End Sub

		Public Overrides Sub OnError(errors As IErrorCodeCollection)
			MyBase.OnError(errors)

			' Marking the error handled keeps it from surfacing directly; the response travels on
			' in the violation's tags instead.
			Dim e = errors.GetErrorByTag("canvas-response")
			If e IsNot Nothing Then
				e.Handled = True
				Dim v As New ValidationViolation(Me, "", "ValidationErrors")
				v.Tags.Add("silent", True)
				v.Tags.Add("canvas-response", e.Tags("canvas-response"))
				RuleViolationManager.ValidationViolations.Add(v)
			End If

		End Sub

	End Class

End Namespace
