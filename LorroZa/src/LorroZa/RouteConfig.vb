Imports System.Web.Mvc
Imports System.Web.Routing

Namespace LorroZa
	''' <summary>
	''' The site's own routes, added after the areas' and the plugins'.
	''' </summary>
	Public Module RouteConfig
		Public Sub RegisterRoutes(ByVal routes As RouteCollection)
			routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

			' A path without an area's prefix reaches the Hub's controllers; the Hub's home page
			' redirects such a path to its address under the Hub's root.
			With routes.MapRoute("Default",
								 "{controller}/{action}/{id}",
								 New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional},
								 {"LorroZa.Web.Hub.Controllers"})
				.DataTokens("area") = "Hub"
				.DataTokens("UseNamespaceFallback") = False
			End With
		End Sub
	End Module
End Namespace
