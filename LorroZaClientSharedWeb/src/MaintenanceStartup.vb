' Startup hook that maps the SignalR endpoints into the OWIN pipeline.
Imports Sydatra.Client.Web
Imports Owin

Public Class MaintenanceStartup
	Implements IApplicationStartUp
	Public Sub Configure(app As IAppBuilder) Implements IApplicationStartUp.Configure
		app.MapSignalR()
	End Sub
End Class
