' Returns the "Insights" view state ID as JSON for the management area client, without calling any
' service.
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Logging
Imports LorroZa.Models

Public Class InsightsController
    Inherits ManageAreaController

    '******************************************************************************
    'Functions
    '******************************************************************************
    <HttpGet()> _
    Public Function Index() As ActionResult
        Return JsonNetResult.GetResult(New With {Key .viewStateId = QueryUtility.GetViewStateId("Insights")})
    End Function

End Class
