' Exposes the hub to clients as "maintenance" and keeps the shared connection registry current:
' connecting and reconnecting record the connection, disconnecting drops it, and the base handling
' runs afterward.
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports System.Threading.Tasks

<HubName("maintenance")>
Public Class MaintenanceHub

	Inherits Hub

	Public Overrides Function OnConnected() As Task
		Dim users = HubUserManager.Current.GetUsers(Of MaintenanceHub)()
		users.Add(Me.Context)
		Return MyBase.OnConnected()
	End Function

	Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
		Dim users = HubUserManager.Current.GetUsers(Of MaintenanceHub)()
		users.Remove(Me.Context)
		Return MyBase.OnDisconnected(stopCalled)
	End Function

	Public Overrides Function OnReconnected() As Task
		Dim users = HubUserManager.Current.GetUsers(Of MaintenanceHub)()
		' Add writes by connection id, so re-adding on reconnect overwrites the existing entry
		' instead of duplicating it.
		users.Add(Me.Context)
		Return MyBase.OnReconnected()
	End Function

End Class
