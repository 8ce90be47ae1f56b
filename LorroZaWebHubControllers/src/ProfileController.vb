Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Services
Imports LorroZa.Web.Shared.Modules.Framework

''' <summary>
''' Returns the recent entities and recent views held in CurrentEnvironment's framework, each mapped
''' to a RecentItemCollection.
''' </summary>
Public Class ProfileController
    Inherits HubAreaController

    ''' <summary>
    ''' Without a verb attribute MVC accepts this action on any HTTP verb, as for GetRecentViews.
    ''' </summary>
    Function GetRecentItems() As ActionResult
        Return JsonNet(Mapper.Map(Of [Shared].Modules.Profiles.RecentItemCollection)(CurrentEnvironment.Instance.Framework.RecentEntities))
    End Function

    Function GetRecentViews() As ActionResult
        Return JsonNet(Mapper.Map(Of [Shared].Modules.Profiles.RecentItemCollection)(CurrentEnvironment.Instance.Framework.RecentViews))
    End Function
End Class
