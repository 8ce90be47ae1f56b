' Turns a CommonException into a response once the base class has stored the ExceptionContext for
' the shared request helpers. Ajax calls that do not accept HTML get a JSON message carrying the
' exception's own status code and an optional redirect header. Every other request gets a message
' screen chosen by request kind. Other exception types, and contexts already marked handled, pass
' through untouched.
Imports System.Web
Imports System.Web.Mvc
Imports LorroZa.Web
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web

Namespace Filters
Public Class HandleCommonException
    Inherits HandleExceptionBase

    Public Overrides Sub OnException(ByVal exceptionContext As System.Web.Mvc.ExceptionContext)
        MyBase.OnException(exceptionContext)

        Dim commonEx As CommonException = TryCast(exceptionContext.Exception, CommonException)

        If commonEx IsNot Nothing Then
            If Not exceptionContext.ExceptionHandled Then
                ' ForceMessageScreen overrides the JSON path, so even an Ajax call then receives a
                ' message screen.
                If Not commonEx.ForceMessageScreen AndAlso Not AcceptsHtml AndAlso IsAjaxRequest Then
                    Me.Context.Result = GetAjaxResult(commonEx)
                Else
                    Me.Context.Result = GetMessageScreenResult(commonEx, commonEx.ForceMessageScreen)
                End If

                exceptionContext.ExceptionHandled = True
            End If
        End If
    End Sub

    Private Function GetAjaxResult(ByVal ex As CommonException) As ActionResult
        Dim data As New List(Of Object)
        Dim result As Sydatra.Client.Web.Serialization.JsonNetResult

        data.Add(New With {.message = ex.MessageData.Message})

        Response.StatusCode = ex.StatusCode

        If ex.Redirects Then
            Response.AddHeader("Http-Redirect", GetRedirectUrl(ex))
        End If

        result = New Sydatra.Client.Web.Serialization.JsonNetResult With {.Data = data}

        Return result
    End Function

    Private Function GetMessageScreenResult(ByVal ex As CommonException, ByVal ForceMessageScreen As Boolean) As ActionResult
        Dim result As ActionResult = Nothing

        Select Case True
            ' When forced, both the iframe and Ajax branches are skipped and the full view result
            ' is used.
            Case IsIframeRequest And Not ForceMessageScreen
                result = New MessageScreenIFrameResult(ex.MessageData)

            Case IsAjaxRequest And Not ForceMessageScreen
                result = New MessageScreenHtmlResult(ex.MessageData)

            Case Else
                result = New MessageScreenViewResult(ex.MessageData)

        End Select

        Return result
    End Function

    Private Function GetRedirectUrl(ByVal ex As CommonException) As String
        ' Example: RedirectUrl "/account" and message ID "abc" give "/account/abc".
        Return String.Format("{0}/{1}", ex.RedirectUrl, ex.MessageData.ID)
    End Function

End Class
End Namespace
