Imports System.Web.Mvc

Namespace Binders
    ''' <summary>
    ''' Runs a bound model's own rules (IRuleValidator) and adds the violations found to the model state.
    ''' </summary>
    Public NotInheritable Class RuleValidation
        Private Sub New()
        End Sub

        Public Shared Sub Execute(model As Object, bindingContext As ModelBindingContext)
            Dim validator = TryCast(model, IRuleValidator)

            If validator IsNot Nothing Then
                validator.Validate()

                For Each violation As ValidationViolation In RuleViolationManager.ValidationViolations
                    violation.AddToModelState(bindingContext.ModelState)
                Next
            End If
        End Sub
    End Class
End Namespace
