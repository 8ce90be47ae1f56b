Imports System.Transactions
Imports System.Web.Mvc

Namespace Web.Filters

    ''' <summary>
    ''' Runs each action and its result in one transaction (an ambient TransactionScope, which the
    ''' service calls made meanwhile join), completed when neither throws. Actions and controllers
    ''' marked HandleTransactionless run without.
    ''' </summary>
    Public Class HandleTransaction
        Inherits ActionFilterAttribute

        Private Shared ReadOnly ScopeKey As String = GetType(HandleTransaction).FullName

        Public Overrides Sub OnActionExecuting(filterContext As ActionExecutingContext)
            Dim action = filterContext.ActionDescriptor
            If action.IsDefined(GetType(HandleTransactionless), True) OrElse
               action.ControllerDescriptor.IsDefined(GetType(HandleTransactionless), True) Then Exit Sub

            filterContext.HttpContext.Items(ScopeKey) = New TransactionScope(TransactionScopeOption.Required, TransactionScopeAsyncFlowOption.Enabled)
        End Sub

        Public Overrides Sub OnActionExecuted(filterContext As ActionExecutedContext)
            ' No result follows an unhandled error: the transaction ends here, rolled back.
            If filterContext.Exception IsNot Nothing AndAlso Not filterContext.ExceptionHandled Then EndScope(filterContext.HttpContext, False)
        End Sub

        Public Overrides Sub OnResultExecuted(filterContext As ResultExecutedContext)
            EndScope(filterContext.HttpContext, filterContext.Exception Is Nothing OrElse filterContext.ExceptionHandled)
        End Sub

        Private Shared Sub EndScope(context As HttpContextBase, complete As Boolean)
            Dim scope = TryCast(context.Items(ScopeKey), TransactionScope)
            If scope Is Nothing Then Exit Sub
            context.Items.Remove(ScopeKey)
            If complete Then scope.Complete()
            scope.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Marks an action or controller that HandleTransaction leaves without a transaction.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, Inherited:=True, AllowMultiple:=False)>
    Public Class HandleTransactionless
        Inherits Attribute
    End Class

End Namespace
