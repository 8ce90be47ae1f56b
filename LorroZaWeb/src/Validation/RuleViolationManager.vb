Imports System.Linq.Expressions

''' <summary>
''' Raises rule violations (after a failed service call, or a broken rule in a model) and holds
''' the validation violations found while the current request's models are bound.
''' </summary>
Public NotInheritable Class RuleViolationManager
    Private Const ITEMS_KEY As String = "ValidationViolations"

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property ValidationViolations As List(Of ValidationViolation)
        Get
            Dim items = HttpContext.Current.Items
            If Not items.Contains(ITEMS_KEY) Then items(ITEMS_KEY) = New List(Of ValidationViolation)
            Return CType(items(ITEMS_KEY), List(Of ValidationViolation))
        End Get
    End Property

    Public Shared Sub [Throw](serviceError As ServiceError)
        Throw New RuleViolation(serviceError)
    End Sub

    Public Shared Sub [Throw](message As String, ParamArray args As Object())
        Throw New RuleViolation(If(args Is Nothing OrElse args.Length = 0, message, String.Format(message, args)))
    End Sub

    ''' <summary>Raises a violation keyed to the property that the expression reads from the model.</summary>
    Public Shared Sub [Throw](Of TModel, TProperty)(model As TModel, [property] As Expression(Of Func(Of TModel, TProperty)), message As String, ParamArray args As Object())
        Dim violation As New ValidationViolation(model, System.Web.Mvc.ExpressionHelper.GetExpressionText([property]), message)
        Throw New RuleViolation(violation.Key, If(args Is Nothing OrElse args.Length = 0, message, String.Format(message, args)))
    End Sub

End Class
