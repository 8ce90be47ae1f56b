Option Explicit On
Option Strict On

Imports LorroZa.Models
Imports Sydatra.Client.Web.Serialization

Public Class BuiltInViewsController
    Inherits ManageAreaController

    Public Function Index() As System.Web.Mvc.ActionResult

        ' Returns JSON holding only the view-state id that QueryUtility looks up under the key
        ' "BuiltInViews".
        Dim result As Object = New With {.viewStateId = QueryUtility.GetViewStateId( _
            "BuiltInViews")}

        Return JsonNetResult.GetResult(result)

    End Function

End Class
