' Base for the exception filters. OnException stores the current ExceptionContext in the
' per-request HttpContext items, and every helper property reads the request and response back
' through it. Subclasses must call MyBase.OnException before using any helper; otherwise Context
' is Nothing and Request, Response and the request-kind checks fail.
Imports System.Web
Imports System.Web.Mvc

Namespace Filters
Public Class HandleExceptionBase
    Inherits ActionFilterAttribute
    Implements IExceptionFilter

    Private Const EXCEPTION_CONTEXT As String = "EXCEPTION_CONTEXT"

    ''' <summary>
    ''' Kept in HttpContext.Current.Items rather than a field, so each request sees its own context
    ''' even when one filter instance serves many requests.
    ''' </summary>
    Protected Property Context As ExceptionContext
        Get
            Return TryCast(HttpContext.Current.Items(EXCEPTION_CONTEXT), ExceptionContext)
        End Get
        Set(value As ExceptionContext)
            HttpContext.Current.Items(EXCEPTION_CONTEXT) = value
        End Set
    End Property

    Protected ReadOnly Property Request As HttpRequestBase
        Get
            Return Context.RequestContext.HttpContext.Request
        End Get
    End Property

    Protected ReadOnly Property Response As HttpResponseBase
        Get
            Return Context.RequestContext.HttpContext.Response
        End Get
    End Property

    Protected ReadOnly Property IsAjaxRequest As Boolean
        Get
            Return Request.IsAjaxRequest
        End Get
    End Property

    Protected ReadOnly Property IsIframeRequest As Boolean
        Get
            ' An iframe request is marked only by the iframe-request query-string key being
            ' present; its value is ignored.
            Return Request.QueryString("iframe-request") IsNot Nothing
        End Get
    End Property

    Protected ReadOnly Property AcceptsHtml As Boolean
        Get
            ' Null AcceptTypes counts as not accepting HTML.
            Return Request.AcceptTypes IsNot Nothing AndAlso Request.AcceptTypes.Contains("text/html")
        End Get
    End Property

    Sub New()
        MyBase.New()
    End Sub

    Public Overridable Overloads Sub OnException(ByVal filterContext As System.Web.Mvc.ExceptionContext) Implements System.Web.Mvc.IExceptionFilter.OnException
        Context = filterContext
    End Sub

    Protected Sub Log(ByVal ex As Exception)
        Sydatra.Client.Web.ErrorLogger.Log(Of HandleExceptionBase)(ex)
    End Sub

End Class
End Namespace
