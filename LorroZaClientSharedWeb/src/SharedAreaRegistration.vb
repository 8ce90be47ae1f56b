' Registers the Shared area's routes, with the error route first so it is tried before the generic
' Shared pattern.
Imports System.Web.Mvc
Imports System.Web.Routing

Public Class SharedAreaRegistration
	Inherits System.Web.Mvc.AreaRegistration

	Public Overrides ReadOnly Property AreaName() As String
		Get
			Return "Shared"
		End Get
	End Property

	Public Overrides Sub RegisterArea(context As AreaRegistrationContext)
		' The code segment has no default, so "Error/404" matches with an empty message but
		' "Error" alone does not.
		context.MapRoute("Error",
		   "Error/{code}/{message}",
		   New With {.controller = "Errors", .action = "Index", .message = UrlParameter.Optional}).DataTokens("area") = Me.AreaName

		context.MapRoute("Shared",
						 "Shared/{controller}/{action}/{id}",
						 New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional})

	End Sub

End Class
