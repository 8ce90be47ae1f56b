Imports System.Web.Mvc
Imports Sydatra.Data

Namespace Web.Filters

    ''' <summary>
    ''' Runs each action and its result in one data session and transaction (CoreSession, CoreTransaction),
    ''' which the service calls made meanwhile join (a refused one rolls it back and begins it anew, SessionOperation);
    ''' committed when neither throws, else rolled back.
    ''' Both open at authorization, before the action's parameters are bound, since binding may read the
    ''' database. Actions and controllers marked HandleTransactionless run without.
    ''' </summary>
    Public Class HandleTransaction
        Inherits ActionFilterAttribute
        Implements IAuthorizationFilter

        Private Shared ReadOnly SessionKey As String = GetType(HandleTransaction).FullName
        Private Shared ReadOnly TransactionKey As String = SessionKey & ".Transaction"

        Public Sub OnAuthorization(filterContext As AuthorizationContext) Implements IAuthorizationFilter.OnAuthorization
            Dim action = filterContext.ActionDescriptor
            ' A child action runs inside its parent's session.
            If filterContext.IsChildAction OrElse action.IsDefined(GetType(HandleTransactionless), True) OrElse
               action.ControllerDescriptor.IsDefined(GetType(HandleTransactionless), True) Then Exit Sub

            Dim items = filterContext.HttpContext.Items
            items(SessionKey) = New CoreSession()
            items(TransactionKey) = CoreTransaction.Begin()
        End Sub

        Public Overrides Sub OnActionExecuted(filterContext As ActionExecutedContext)
            ' No result follows an unhandled error: the transaction ends here, rolled back.
            If filterContext.Exception IsNot Nothing AndAlso Not filterContext.ExceptionHandled AndAlso Not filterContext.IsChildAction Then
                EndSession(filterContext.HttpContext, False)
            End If
        End Sub

        Public Overrides Sub OnResultExecuted(filterContext As ResultExecutedContext)
            If filterContext.IsChildAction Then Exit Sub
            EndSession(filterContext.HttpContext, filterContext.Exception Is Nothing OrElse filterContext.ExceptionHandled)
        End Sub

        ''' <summary>
        ''' Called at the request's end: a session that no action or result ended (the request was refused
        ''' before its action, or its parameters failed to bind) is rolled back and closed.
        ''' </summary>
        Public Shared Sub EndRequest(context As HttpContextBase)
            EndSession(context, False)
        End Sub

        Private Shared Sub EndSession(context As HttpContextBase, complete As Boolean)
            Dim session = TryCast(context.Items(SessionKey), CoreSession)
            If session Is Nothing Then Exit Sub
            Dim began = CBool(context.Items(TransactionKey))
            context.Items.Remove(SessionKey)
            context.Items.Remove(TransactionKey)
            Try
                If began Then
                    If complete Then CoreTransaction.Commit() Else CoreTransaction.Rollback()
                End If
            Finally
                session.Dispose()
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Marks an action or controller that HandleTransaction leaves without a session and transaction.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, Inherited:=True, AllowMultiple:=False)>
    Public Class HandleTransactionless
        Inherits Attribute
    End Class

End Namespace
