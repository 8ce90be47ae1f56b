' Registers the hub area's two routes. Both default to Home/Index with an optional id. Each route
' looks up controllers only in the namespaces it lists: the first in the Canvas sub-namespace of
' this class's namespace, the second in this class's own namespace.
Imports System.Web.Mvc

Public Class HubAreaRegistration
    Inherits AreaRegistration

    Public Overrides ReadOnly Property AreaName() As String
        Get
            Return "Hub"
        End Get
    End Property

    Public Overrides Sub RegisterArea(ByVal context As AreaRegistrationContext)
        ' Register special routes here....this is important to preserve order.
        context.MapRoute(
            "Hub/Canvas",
            "Hub/Canvas/{controller}/{action}/{id}",
        New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional},
                {$"{Me.GetType.Namespace}.Canvas"}
        )

        ' This route must come after the Canvas route; otherwise "Hub/Canvas/..." would match here
        ' and treat "Canvas" as the controller name.
        context.MapRoute(
           "Hub",
            "Hub/{controller}/{action}/{id}",
            New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional},
            {
                Me.GetType.Namespace
            }
       )


    End Sub
End Class
