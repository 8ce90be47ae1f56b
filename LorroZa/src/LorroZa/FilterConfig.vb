' Adds five filters to the global collection so they apply to every MVC action: four handlers from
' the shared web library and the HandleTransaction filter, whose EndRequest hook Global.asax also
' calls.
Imports System.Web.Mvc
Namespace LorroZa
	''' <summary>
	''' Summary description for FilterConfig.
	''' </summary>
	Public Module FilterConfig
		Public Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
			filters.Add(New LorroZa.Client.Shared.Web.Filters.HandleException)
			filters.Add(New LorroZa.Client.Shared.Web.Filters.HandleCommonException)
			filters.Add(New LorroZa.Client.Shared.Web.Filters.HandleUnauthorizedException)
			filters.Add(New LorroZa.Client.Shared.Web.Filters.HandleRuleViolation)
			filters.Add(New Sydatra.Client.Web.Filters.HandleTransaction)
		End Sub
	End Module
End Namespace
