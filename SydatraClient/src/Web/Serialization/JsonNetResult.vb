Imports System.Web.Mvc
Imports Sydatra.Client.Serialization

Namespace Web.Serialization

    ''' <summary>
    ''' An MVC JSON result whose Data is written with Newtonsoft.Json (JsonNet) rather than the
    ''' JavaScriptSerializer of JsonResult; GET requests are answered as well.
    ''' </summary>
    Public Class JsonNetResult
        Inherits JsonResult

        Public Sub New()
            JsonRequestBehavior = JsonRequestBehavior.AllowGet
        End Sub

        Public Shared Function GetResult(data As Object) As JsonNetResult
            Return New JsonNetResult With {.Data = data}
        End Function

        Public Overrides Sub ExecuteResult(context As ControllerContext)
            If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))

            Dim response = context.HttpContext.Response
            response.ContentType = If(String.IsNullOrEmpty(ContentType), "application/json", ContentType)
            If ContentEncoding IsNot Nothing Then response.ContentEncoding = ContentEncoding
            If Data IsNot Nothing Then response.Write(JsonNet.Encode(Data))
        End Sub

    End Class

End Namespace
