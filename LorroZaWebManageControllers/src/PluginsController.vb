Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Client
Imports LorroZa.Models
Imports LorroZa.Web.Resources

Public Class PluginsController
    Inherits ManageAreaController

    <HttpGet()> _
    Function Index() As ActionResult

        ' Only the view-state identifier for "Plugins" is returned; the client loads the data
        ' through other calls.
        Return JsonNetResult.GetResult(New With {
            .viewStateId = "Plugins".GetViewStateId
        })

    End Function

End Class
