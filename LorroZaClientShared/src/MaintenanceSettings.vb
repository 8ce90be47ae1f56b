' Keeps one shared copy of the maintenance schedule, message and per-user access flags fetched
' from the maintenance service. Current lazily builds the instance, whose constructor calls
' Refresh; Refresh fetches a DTO and Populate replaces the start time, message and user table in
' one locked step. The schedule properties compare the stored start time with the current UTC
' time. Members share one lock object, and because SyncLock lets the same thread re-enter it, the
' nested locked calls do not deadlock.
Imports Sydatra.Services
Imports LorroZa.Services.Settings
Imports LorroZa.Web

Public Class MaintenanceSettings
#Region "singleton Implementation"
    Private Shared _current As MaintenanceSettings = Nothing
    Private Shared ReadOnly _lock As New Object
#End Region
    Private _isScheduledToStartOn As Date? = Nothing
    Private _message As String = Nothing
    ''' <summary>
    ''' Keyed by user name with OrdinalIgnoreCase, so "Admin" and "admin" share one entry.
    ''' </summary>
    Private ReadOnly _userSettings As New Dictionary(Of String, MaintenanceUserSettings)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Private so instances only come from EnsureCurrent; building one immediately calls the
    ''' service through Refresh.
    ''' </summary>
    Private Sub New()
        Call Refresh()
    End Sub
#Region "Public Properties"
    Public ReadOnly Property IsOn As Boolean
        Get
            SyncLock _lock
                ' The start time is compared with UTC now, so StartAt must already be UTC; a start
                ' time exactly equal to now counts as on, not as scheduled.
                Return IsScheduledToStartOn.HasValue AndAlso IsScheduledToStartOn.Value <= Now.ToUniversalTime
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property IsScheduled As Boolean
        Get
            SyncLock _lock
                Return IsScheduledToStartOn.HasValue AndAlso IsScheduledToStartOn.Value > Now.ToUniversalTime
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property IsScheduledToStartOn As Date?
        Get
            SyncLock _lock
                Return _isScheduledToStartOn
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' True only while maintenance is still pending and starts before now plus the given window.
    ''' Example: with the start 5 minutes away, 600000 ms (10 minutes) gives True and 60000 ms (1
    ''' minute) gives False.
    ''' </summary>
    Public ReadOnly Property IsWithinThreshold(milliseconds As Double) As Boolean
        Get
            SyncLock _lock
                Return Not IsOn AndAlso IsScheduledToStartOn.HasValue AndAlso Now.ToUniversalTime.AddMilliseconds(milliseconds) > IsScheduledToStartOn.Value
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property
#End Region
#Region "Singleton access to current instance"
    ''' <summary>
    ''' Gets the current instance.
    ''' </summary>
    ''' <value>The current.</value>
    Public Shared ReadOnly Property Current As MaintenanceSettings
        Get
            Return EnsureCurrent()
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Creates or updates the entry and then sets both flags, so flags from an earlier call are
    ''' overwritten, not combined.
    ''' </summary>
    Public Sub AddUser(userId As Integer, userName As String, displayName As String, isMaintenanceUser As Boolean, isAdmin As Boolean)
        SyncLock _lock
            With AddUser(userId, userName, displayName)
                .IsAdministrator = isAdmin
                .IsMaintenanceUser = isMaintenanceUser
            End With
        End SyncLock
    End Sub
    ''' <summary>
    ''' The list is new, but its items are the same Identity objects held in the table, so later
    ''' AddUser updates to ID or DisplayName show through them.
    ''' </summary>
    Public Function GetMaintenanceUsers(Optional nonAdminsOnly As Boolean = False) As List(Of Identity)
        SyncLock _lock
            If nonAdminsOnly Then
                Return (From i In _userSettings Where (i.Value.IsMaintenanceUser AndAlso Not i.Value.IsAdministrator) Select i.Value.Identity).ToList
            End If
            Return (From i In _userSettings Where (i.Value.IsMaintenanceUser) Select i.Value.Identity).ToList
        End SyncLock
    End Function
    Public Function IsMaintenanceUser(ByVal userName As String) As Boolean
        SyncLock _lock
            Dim settings As MaintenanceUserSettings = Nothing
            ' Unknown names give False; a Nothing name makes TryGetValue throw
            ' ArgumentNullException.
            If Not _userSettings.TryGetValue(userName, settings) Then Return False
            Return settings.IsMaintenanceUser
        End SyncLock
    End Function
    Public Function IsUserAllowedAccess(ByVal userName As String) As Boolean
        SyncLock _lock
            Dim settings As MaintenanceUserSettings = Nothing
            If Not _userSettings.TryGetValue(userName, settings) Then Return False
            Return settings.IsAllowedAccess
        End SyncLock
    End Function
    ''' <summary>
    ''' The service call runs outside the lock, so readers keep seeing the old values until Populate
    ''' swaps in the new ones.
    ''' </summary>
    Public Sub Refresh()
        Dim service As IMaintenanceService = New MaintenanceServiceClient
        Dim response As ServiceResponse(Of MaintenaceSettingsDTO) = service.GetSettings()
        If response.HasError Then RuleViolationManager.Throw(response.Error)
        Call Populate(response.Data)
    End Sub
#Region "Private Methods"
    ''' <summary>
    ''' Ensures an instance of <see cref="MaintenanceSettings"/> is available via the class' <see cref="MaintenanceSettings.Current"/> property.
    ''' </summary>
    ''' <returns>The current instance.</returns>
    Private Shared Function EnsureCurrent() As MaintenanceSettings
        SyncLock _lock
            ' Checked inside the lock so concurrent first callers build only one instance; the
            ' constructor's own locked calls re-enter the lock on the same thread.
            If _current Is Nothing Then _current = New MaintenanceSettings
            Return _current
        End SyncLock
    End Function
    ''' <summary>
    ''' Creates and returns a <see cref="MaintenanceUserSettings"/> with specified details or, 
    ''' if a <see cref="MaintenanceUserSettings"/> already exists for the given username, returns that instance instead.
    ''' </summary>
    ''' <param name="userId"></param>
    ''' <param name="userName"></param>
    ''' <param name="displayName"></param>
    ''' <returns></returns>
    Private Function AddUser(userId As Integer, userName As String, displayName As String) As MaintenanceUserSettings
        Dim settings As MaintenanceUserSettings = Nothing
        SyncLock _lock
            ' For an existing entry only ID and DisplayName change; the stored Name keeps the
            ' spelling it was first added with.
            If Not _userSettings.TryGetValue(userName, settings) Then
                settings = New MaintenanceUserSettings(userId, userName, displayName)
                _userSettings(userName) = settings
            Else
                settings.Identity.ID = userId
                settings.Identity.DisplayName = displayName
            End If
        End SyncLock
        Return settings
    End Function
    ''' <summary>
    ''' Copies the details from <paramref name="data"/> into this <see cref="MaintenanceSettings"/> instance.
    ''' </summary>
    Private Sub Populate(ByVal data As MaintenaceSettingsDTO)
        SyncLock _lock
            _isScheduledToStartOn = data.StartAt
            ' Falls back to DefaultMessage only when Message is Nothing; an empty Message is kept
            ' as is.
            _message = If(data.Message, data.DefaultMessage)
            ' Clearing first drops users absent from the new data, so the table mirrors the latest
            ' response.
            _userSettings.Clear()
            For Each user In data.Users
                ' Each user gets exactly one flag: administrators are marked admin and everyone
                ' else maintenance user, so every listed user ends up allowed access.
                Call AddUser(user.ID, user.Name, user.DisplayName, Not user.IsAdministrator, user.IsAdministrator)
            Next
        End SyncLock
    End Sub
#End Region
End Class
Public Class MaintenanceUserSettings
    Private ReadOnly _identity As Identity
    Public Sub New(userId As Integer, userName As String, displayName As String)
        _identity = New Identity(userId, userName, displayName)
    End Sub
    Public ReadOnly Property Identity As Identity
        Get
            Return _identity
        End Get
    End Property
    Public Property IsAdministrator As Boolean
    Public Property IsMaintenanceUser As Boolean
    Public ReadOnly Property IsAllowedAccess As Boolean
        Get
            Return IsAdministrator OrElse IsMaintenanceUser
        End Get
    End Property
End Class
