' Tracks live hub connections as a map from connection id to the caller's identity name, with a
' lock on that map around every access. Hubs add and remove entries, and readers get a copied
' list.
Imports System.Collections.Generic
Imports System.Linq
Imports Microsoft.AspNet.SignalR.Hubs

Public Class HubUsers

	Private ReadOnly _clients As New Dictionary(Of String, String)()

	Public ReadOnly Property Users() As IReadOnlyList(Of HubUser)
		Get
			SyncLock _clients
				Return _clients.[Select](Function(item) New HubUser(item.Key, item.Value)).ToList()
			End SyncLock
		End Get
	End Property

	Public Sub Add(context As HubCallerContext)
		SyncLock _clients
			_clients(context.ConnectionId) = context.User.Identity.Name
		End SyncLock
	End Sub

	Public Sub Remove(context As HubCallerContext)
		SyncLock _clients
			_clients.Remove(context.ConnectionId)
		End SyncLock
	End Sub

End Class
