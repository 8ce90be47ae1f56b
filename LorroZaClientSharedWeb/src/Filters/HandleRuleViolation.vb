' Exception filter for RuleViolation. Ajax callers that do not accept HTML receive the violation's
' ToJson output in a JSON array with status 400. All other callers receive an "Application
' Warning" message screen with status 200. The exception is marked handled only when it was a
' RuleViolation not already handled.
Imports System.Web.Mvc
Imports LorroZa.Web

Namespace Filters
Public Class HandleRuleViolation
    Inherits HandleExceptionBase

    Public Overrides Sub OnException(ByVal exceptionContext As System.Web.Mvc.ExceptionContext)
        MyBase.OnException(exceptionContext)

        Dim violation As RuleViolation = TryCast(exceptionContext.Exception, RuleViolation)

        If Not exceptionContext.ExceptionHandled AndAlso violation IsNot Nothing Then
            If IsAjaxRequest AndAlso Not AcceptsHtml Then
                ' return the violation as json
                Context.HttpContext.Response.StatusCode = System.Net.HttpStatusCode.BadRequest
                Context.Result = GetJsonResult(violation)
            Else
                Context.HttpContext.Response.StatusCode = System.Net.HttpStatusCode.OK
                Context.Result = GetMessageScreenResult(violation)
            End If

            exceptionContext.ExceptionHandled = True
        End If

    End Sub

    Public Function GetJsonResult(ByVal exception As LorroZa.Web.RuleViolation) As ActionResult
        Dim result As JsonResult = New JsonResult()
        Dim data As New List(Of Object)

        data.Add(exception.ToJson)
        result.Data = data
        ' AllowGet is required because MVC's JsonResult refuses GET requests by default, and
        ' violations can come from GET actions.
        result.JsonRequestBehavior = JsonRequestBehavior.AllowGet

        Return result
    End Function

    Public Function GetMessageScreenResult(ByVal ex As LorroZa.Web.RuleViolation) As ActionResult
        Dim result As ActionResult = Nothing
        Dim msg As New MessageData("SIGN_WARNING.PNG", String.Empty, "Application Warning", ex.Message)

        Select Case True
            Case IsIframeRequest
                result = New MessageScreenIFrameResult(msg)
            ' Reached only by Ajax calls that accept HTML, which get an HTML fragment rather than
            ' a full view.
            Case IsAjaxRequest
                result = New MessageScreenHtmlResult(msg)
            Case Else
                result = New MessageScreenViewResult(msg)
        End Select

        Return result
    End Function

End Class
End Namespace
