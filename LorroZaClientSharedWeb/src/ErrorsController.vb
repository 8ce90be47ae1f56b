Imports System.Web.Mvc

''' <summary>
''' Shows an error page for the status code that the Shared area's Error route carries, with its
''' message when one is given.
''' </summary>
<AllowAnonymous>
Public Class ErrorsController
    Inherits SharedAreaController

    Public Function Index(code As Integer, Optional message As String = Nothing) As ActionResult
        Response.StatusCode = code
        Response.TrySkipIisCustomErrors = True
        Return View("~/Areas/Shared/Views/Shared/Message.vbhtml", New MessageData(Nothing, Nothing, code.ToString(), message))
    End Function

End Class
