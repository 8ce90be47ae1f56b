' Base controller for the Shared area: it requires an authenticated user, opens session state
' read-only, and roots views and routes at the Shared area.
Imports LorroZa.Web

<System.Web.Mvc.Authorize>
<System.Web.Mvc.SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
Public Class SharedAreaController
	Inherits ControllerBase

	Public Overrides ReadOnly Property ViewNamePrefix() As String
		Get
			Return "~/Areas/Shared/"
		End Get
	End Property

	Public Overrides ReadOnly Property RouteRoot() As String
		Get
			Return "~/Shared"
		End Get
	End Property

End Class
