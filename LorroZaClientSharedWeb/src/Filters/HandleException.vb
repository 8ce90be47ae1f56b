' Fallback exception filter that logs any unhandled exception other than a RuleViolation. It
' replaces the exception with an "Application Warning" message screen built from the exception
' message.
Imports System
Imports System.Web
Imports System.Web.Mvc
Imports LorroZa.Core.Exceptions
Imports LorroZa.Web

Namespace Filters
Public Class HandleException
    Inherits HandleExceptionBase

    Public Overrides Sub OnException(ByVal exceptionContext As ExceptionContext)
        MyBase.OnException(exceptionContext)

        Dim ex As Exception = exceptionContext.Exception

        ' RuleViolation is skipped so that HandleRuleViolation can answer it instead of it being
        ' logged here.
        If Not TypeOf ex Is RuleViolation Then

            If Not exceptionContext.ExceptionHandled AndAlso ex IsNot Nothing Then
                ' default handling 
                Log(ex)
                Me.Context.Result = GetMessageScreenResult(ex)
                exceptionContext.ExceptionHandled = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets status 500 on the response and wraps the exception message in a JSON object.
    ''' </summary>
    Public Function GetJsonResult(ByVal exception As Exception) As ActionResult
        Dim data As Object = New With {.message = exception.Message}
        Dim result As JsonResult

        Response.StatusCode = System.Net.HttpStatusCode.InternalServerError

        result = New Sydatra.Client.Web.Serialization.JsonNetResult With {.Data = data}

        Return result
    End Function

    Public Function GetMessageScreenResult(ByVal ex As Exception) As ActionResult
        Dim result As ActionResult = Nothing
        Dim msg As New MessageData("SIGN_WARNING.PNG", String.Empty, "Application Warning", ex.Message)

        Select Case True
            Case IsIframeRequest
                result = New MessageScreenIFrameResult(msg)
            ' Ajax requests get a bare 400 with the message in an error-message header instead of
            ' an HTML body.
            Case IsAjaxRequest
                result = New HttpStatusCodeResult(System.Net.HttpStatusCode.BadRequest)
                Response.AddHeader("error-message", ex.Message)
            Case Else
                result = New MessageScreenViewResult(msg)
        End Select

        Return result
    End Function

End Class
End Namespace
