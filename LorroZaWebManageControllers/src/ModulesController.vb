Imports System.Web.Mvc

Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Client
Imports LorroZa.Web.Manage.Modules.Tiles
Imports LorroZa.Client.Web.Serialization
Imports LorroZa.Services.Settings
Imports LorroZa.Services.Repositories
Imports Sydatra.Services.Contracts
Imports LorroZa.Services.Data

<RequiresPrivilege("Management")> _
Public Class ModulesController
    Inherits ManageAreaController

    <HttpGet()> _
    Function Load() As ActionResult

        ' Returns the script dictionaries for module tiles and for plugins together, so the client
        ' can load both in one request.
        Return JsonNetResult.GetResult(New With {
            .modules = Manage.Modules.Tiles.ModuleTileManager.GetScriptDictionary,
            .plugins = ModulePluginManager.GetScriptDictionary
        })

    End Function

End Class
