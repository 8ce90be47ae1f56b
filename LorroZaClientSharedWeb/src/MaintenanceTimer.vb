' Periodic task, kept as one lazily created instance, that pushes maintenance notices to clients
' of the maintenance hub. Each tick picks one phase from the settings: a countdown warning while
' maintenance is scheduled but off, exit and start notices while it is on, and one end notice
' after it turns off. Recipients come from the hub's connection registry and, apart from the
' warning, are split by whether the settings grant each user access.
Imports System
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports Sydatra.Client.Tasks
Imports Humanizer
Imports Humanizer.Localisation

Public Class MaintenanceTimer
	Inherits TaskTimer

	Private _isMaintenanceOn As Boolean = False

	Private _clients As IHubConnectionContext(Of Object) = Nothing
	''' <summary>
	''' Built on first use of Current, so the SignalR host must be configured by then.
	''' </summary>
	Private Shared _current As New Lazy(Of MaintenanceTimer)(Function()
																 Return New MaintenanceTimer(GlobalHost.ConnectionManager.GetHubContext(Of MaintenanceHub).Clients)
															 End Function)

	Private Sub New(clients As IHubConnectionContext(Of Object))
		_clients = clients
	End Sub

	Public ReadOnly Property Clients() As IHubConnectionContext(Of Object)
		Get
			Return _clients
		End Get
	End Property

	Public Shared ReadOnly Property Current() As MaintenanceTimer
		Get
			Return _current.Value
		End Get
	End Property

	Private ReadOnly Property Settings() As MaintenanceSettings
		Get
			Return MaintenanceSettings.Current
		End Get
	End Property

	''' <summary>
	''' The two-minute urgent window takes precedence and sets 10, active maintenance sets 5, and
	''' every other state sets 30.
	''' </summary>
	Protected Overrides Sub CheckExecutionInterval()
		If IsWithinUrgentWarningThreshold() Then
			SetExecutionInterval(10)
		ElseIf Settings.IsOn Then
			SetExecutionInterval(5)
		Else
			SetExecutionInterval(30)
		End If


	End Sub

	Protected Overrides Sub Execute()
		If ShouldBroadcast() Then
			BroadcastMaintenanceModeWarning()
		ElseIf Settings.IsOn Then
			BroadcastApplicationExit()
			BroadcastMaintenanceStart()
		ElseIf Not Settings.IsOn AndAlso _isMaintenanceOn Then
			BroadcastMaintenanceEnded()
		End If

	End Sub

	Public Sub BroadcastMaintenanceModeWarning()
		Dim users = GetAllUsers()
		Clients.Users(users).broadcastMaintenanceModeWarning(New With {.maintenanceId = Settings.IsScheduledToStartOn.ToString(), .timeUntil = GetTimeUntilText()})
	End Sub

	Public Sub BroadcastApplicationExit()
		Dim users = GetUsersByMaintenanceAccess(False)
		Clients.Users(users).broadcastApplicationExit()
	End Sub

	Public Sub BroadcastMaintenanceStart()
		Dim users = GetUsersByMaintenanceAccess(True)
		_isMaintenanceOn = True
		Clients.Users(users).broadcastMaintenanceStart()
	End Sub

	Public Sub BroadcastMaintenanceEnded()
		Dim users = GetUsersByMaintenanceAccess(True)
		_isMaintenanceOn = False
		Clients.Users(users).broadcastMaintenanceEnded()
	End Sub

	Private Function ShouldBroadcast() As Boolean
		Return Not Settings.IsOn AndAlso Settings.IsScheduled
	End Function

	Private Function IsWithinMandatoryWarningThreshold() As Boolean
		' 5 * 60 * 1000 = 300,000, which is five minutes in milliseconds.
		Return Settings.IsWithinThreshold(5 * 60 * 1000)
	End Function

	Private Function IsWithinUrgentWarningThreshold() As Boolean
		Return IsWithinMandatoryWarningThreshold() AndAlso Settings.IsWithinThreshold(2 * 60 * 1000)
	End Function

	Private Function TimeUntilMaintenanceStarts() As TimeSpan?
		Dim triggerDate = Settings.IsScheduledToStartOn
		Dim now = DateAndTime.Now.ToUniversalTime()

		If triggerDate.HasValue Then
			Return (triggerDate.Value - now)
		Else
			Return Nothing
		End If

	End Function

	Public Function GetTimeUntilText() As String
		Dim ret As String = Nothing
		Dim result = TimeUntilMaintenanceStarts()
		If result.HasValue Then
			' With maxUnit Hour and minUnit Second, a span of 1 hour 2 minutes 3 seconds renders
			' as "1 hour, 2 minutes, 3 seconds"; empty units are skipped and two days show as 48
			' hours.
			ret = TimeSpan.FromMilliseconds(result.Value.TotalMilliseconds).Humanize(4, False, , TimeUnit.Hour, TimeUnit.Second, ", ")
		End If

		Return ret
	End Function

	Private Function GetUsers() As IReadOnlyList(Of HubUser)
		Dim connectedUsers As HubUsers = HubUserManager.Current.GetUsers(Of MaintenanceHub)()
		Return connectedUsers.Users
	End Function

	Private Function GetAllUsers() As List(Of String)
		Dim users As New List(Of String)()

		For Each user In GetUsers()
			users.Add(user.UserName)
		Next

		Return users
	End Function

	Private Function GetUsersByMaintenanceAccess(Optional allowedAccess As Boolean = True) As List(Of String)

		Dim users As New List(Of String)()

		For Each user In GetUsers()
			Dim isAllowed As Boolean = Settings.IsUserAllowedAccess(user.UserName)
			' AndAlso binds tighter than OrElse, so a user is kept when their access matches the
			' requested flag; with allowedAccess False, only users denied access are returned.
			If allowedAccess AndAlso isAllowed OrElse Not allowedAccess AndAlso Not isAllowed Then
				users.Add(user.UserName)
			End If
		Next
		Return users

	End Function

End Class
