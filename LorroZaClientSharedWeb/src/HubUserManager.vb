Imports System
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports System.Collections.Generic

''' <summary>
''' Process-wide registry holding one HubUsers per hub. The key is the hub type's lower-cased
''' name, plus "_" and the lower-cased name when a name is given.
''' </summary>
Public Class HubUserManager

	Private _lock As New Object
	Private _hubs As New Dictionary(Of String, Object)

	Private Shared _current As HubUserManager = Nothing

	Private Sub New()

	End Sub

	Public Shared ReadOnly Property Current() As HubUserManager
		Get
			Return EnsureCurrent()
		End Get
	End Property

	''' <summary>
	''' Registers the hub on first request, so every call for the same T and name returns the
	''' same HubUsers. That way the hub's adds and removes are seen by the timer. Returns
	''' Nothing only when no context or id exists.
	''' </summary>
	Public Function GetUsers(Of T As HubBase)(Optional name As String = Nothing) As HubUsers
		SyncLock _lock
			Dim users As HubUsers = Nothing

			Dim id As String = GetHubId(Of T)(name)

			EnsureHubIsRegistered(Of T)(name)
			If (id IsNot Nothing AndAlso _hubs.ContainsKey(id)) Then
				users = CType(_hubs(id), HubUsers)
			End If

			Return users
		End SyncLock

	End Function

	Private Shared Function EnsureCurrent() As HubUserManager
		SyncLock GetType(HubUserManager)
			If _current Is Nothing Then
				_current = New HubUserManager()
			End If
			Return _current
		End SyncLock
	End Function


	Private Sub EnsureHubIsRegistered(Of T As HubBase)(Optional name As String = Nothing)

		Dim context = GetHubContext(Of T)(name)
		Dim hubId = GetHubId(Of T)(name)

		If context IsNot Nothing AndAlso hubId IsNot Nothing Then
			If Not _hubs.ContainsKey(hubId) Then
				_hubs.Add(hubId, New HubUsers())
			End If
		End If

	End Sub

	Private Function GetHubId(Of T As HubBase)(Optional name As String = Nothing) As Object

		Dim id As String = Nothing
		Dim context = GetHubContext(Of T)(name)

		If context IsNot Nothing Then
			If Not String.IsNullOrEmpty(name) Then
				' The id comes from the hub type T, not from the context object's runtime type,
				' and ignores case.
				id = String.Format("{0}_{1}", GetType(T).Name.ToLower(), name.ToLower())
			Else
				id = GetType(T).Name.ToLower()
			End If

		End If

		Return id

	End Function

	Private Function GetHubContext(Of T As HubBase)(name As String) As IHubContext
		' Only Nothing selects the unnamed overload. An empty name reaches the named overload,
		' but GetHubId treats it as unnamed.
		If name Is Nothing Then
			Return GlobalHost.ConnectionManager.GetHubContext(Of T)()
		Else
			Return GlobalHost.ConnectionManager.GetHubContext(Of T)(name)
		End If
	End Function

End Class
