' Entity-dialog feature that passes the target's canvas document to a script editor and writes it
' back on save. Its error handler looks for an error tagged "canvas-response", marks it handled,
' and adds a silent validation violation that carries the same payload.
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets

Namespace Entities
    <MacroEditor(Script:="PDJS.Shared.Entity.CanvasEditor", PrimaryValue:="document")>
    Public Class CanvasFeature
        Inherits Web.UI.FeatureSets.Feature(Of EntityDialogUIO)

        Public Property Document As Document


        Public Sub New(parent As Web.UI.FeatureSets.TargetContext)
            MyBase.New(parent)
        End Sub

        Public Overrides Sub Load()
            Me.Document = Me.Target.Document
        End Sub

        Public Overrides Sub Save()
            Me.Target.Document = Me.Document
        End Sub

        Public Overrides Sub OnError(ByVal errors As IErrorCodeCollection)
            ' Base handling runs first, before the canvas-specific error is looked for.
            MyBase.OnError(errors)

            Dim entry As IErrorCode = errors.GetErrorByTag("canvas-response")
            If entry IsNot Nothing Then
                ' Marks the error handled so it is not treated as unhandled, since it is passed on
                ' as a validation violation instead.
                entry.Handled = True

                Dim vlt As New ValidationViolation(Me, "", "Validation Errors")
                ' The "silent" tag travels with the violation, together with the original
                ' canvas-response payload.
                vlt.Tags.Add("silent", True)
                vlt.Tags.Add("canvas-response", entry.Tags("canvas-response"))
                RuleViolationManager.ValidationViolations.Add(vlt)
            End If
        End Sub

    End Class
End Namespace
