' Exception filter for UnauthorizedException, shaped like HandleCommonException but without a
' forced message screen. Ajax callers that do not accept HTML get a JSON array holding the message
' with a fixed status 400. They also get an Http-Redirect header when the exception redirects.
' Every other request gets a message screen chosen by iframe, Ajax or full page.
Imports System.Web
Imports System.Web.Mvc
Imports LorroZa.Web
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web

Namespace Filters
Public Class HandleUnauthorizedException
    Inherits HandleExceptionBase

    Public Overrides Sub OnException(ByVal exceptionContext As System.Web.Mvc.ExceptionContext)
        MyBase.OnException(exceptionContext)

        Dim unauthorizedEx As UnauthorizedException = TryCast(exceptionContext.Exception, UnauthorizedException)

        ' Both the type check and the handled flag must pass; otherwise another filter's result is
        ' left in place.
        If unauthorizedEx IsNot Nothing AndAlso Not exceptionContext.ExceptionHandled Then
            If Not AcceptsHtml AndAlso IsAjaxRequest Then
                Me.Context.Result = GetAjaxResult(unauthorizedEx)
            Else
                Me.Context.Result = GetMessageScreenResult(unauthorizedEx)
            End If

            exceptionContext.ExceptionHandled = True
        End If
    End Sub

    Private Function GetAjaxResult(ByVal ex As UnauthorizedException) As ActionResult
        Dim data As New List(Of Object)
        Dim result As Sydatra.Client.Web.Serialization.JsonNetResult

        data.Add(New With {.message = ex.MessageData.Message})

        Response.StatusCode = System.Net.HttpStatusCode.BadRequest

        If ex.Redirects Then
            Response.AddHeader("Http-Redirect", GetRedirectUrl(ex))
        End If

        result = New Sydatra.Client.Web.Serialization.JsonNetResult With {.Data = data}

        Return result
    End Function

    Private Function GetMessageScreenResult(ByVal ex As UnauthorizedException) As ActionResult
        Dim result As ActionResult = Nothing

        Select Case True
            Case IsIframeRequest
                result = New MessageScreenIFrameResult(ex.MessageData)

            Case IsAjaxRequest
                result = New MessageScreenHtmlResult(ex.MessageData)

            Case Else
                result = New MessageScreenViewResult(ex.MessageData)

        End Select

        Return result
    End Function

    Private Function GetRedirectUrl(ByVal ex As UnauthorizedException) As String
        ' RedirectUrl, a slash, then the message ID; for example "/login" and "42" give
        ' "/login/42".
        Return String.Format("{0}/{1}", ex.RedirectUrl, ex.MessageData.ID)
    End Function

End Class
End Namespace
