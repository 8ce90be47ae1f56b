Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Client
Imports LorroZa.Web.Manage.Modules.Tiles

<RequiresPrivilege("Management")> _
Public Class OverviewController
    Inherits ManageAreaController

    <HttpGet()> _
    Function Index() As ActionResult
        ' The active tiles are returned grouped exactly as ModuleTileManager groups them, with no
        ' wrapping object.
        Return JsonNetResult.GetResult(ModuleTileManager.GetGroupedActiveTiles)
    End Function

End Class
