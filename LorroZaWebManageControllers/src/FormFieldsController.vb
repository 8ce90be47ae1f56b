' Answers a GET with JSON holding the view-state id that QueryUtility gives for
' "FormFieldSelection".
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Models


Public Class FormFieldsController
    Inherits ManageAreaController

    <HttpGet()>
    Public Function Index() As ActionResult
        Return JsonNetResult.GetResult(New With {
                                       .viewstate = QueryUtility.GetViewStateId("FormFieldSelection")
                                       })
    End Function

End Class
