' Manages stored directory-sync settings and starts group and user sync tasks. Incoming settings
' DTOs first pass through Validate, which normalizes them in place and rejects bad values. Their
' fields are then copied onto a SyncSettings entity, which is connection-tested only when enabled,
' and then added or updated. Convert maps an entity back to a DTO for the client but never copies
' the password. The four sync operations each run CheckAuthMode before starting a task, so a
' failed Windows-auth check stops the request before any task is created.
Imports System.DirectoryServices
Imports Sydatra.Data
Imports Sydatra.Server
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Server.Security
Imports LorroZa.Services.Security

Namespace Services.Security

	Friend NotInheritable Class SyncService
		Inherits ServiceHost(Of ISyncService, SyncService)
		Implements ISyncService

		#Region "Settings"

		''' <summary>
		''' Builds a DTO from a fresh, unsaved SyncSettings so the client starts from the entity's
		''' defaults; nothing is stored.
		''' </summary>
		<ServiceOperation>
		Public Function NewSettings() As ServiceResponse(Of SyncSettingsDTO) Implements ISyncService.NewSettings
			Dim settings = New SyncSettings
			Dim dto = Me.Convert(settings)

			Return New ServiceResponse(Of SyncSettingsDTO)(dto)
		End Function

		<SessionOperation>
		Friend Function AddSettings(ByVal src As SyncSettingsDTO) As ServiceResponse(Of Guid?) Implements ISyncService.AddSettings
			' Validate trims and uppercases DomainName first, so the duplicate check below sees
			' the normalized value, e.g. " corp " is checked as "CORP".
			Me.Validate(src)

			If SyncSettings.Exists(src.DomainName) Then
				Throw New ServiceException(SecurityError.DomainName, "Settings with this domain name already exist.")
			End If

			Dim settings = New SyncSettings With {
				.DomainName = src.DomainName,
				.BaseDN = src.BaseDN,
				.IsEnabled = src.IsEnabled,
				.HostName = src.HostName,
				.HostPort = src.HostPort,
				.Username = src.Username,
				.Password = src.Password,
				.GroupFilter = src.GroupFilter,
				.GroupDescription = src.GroupDescription,
				.GroupMember = src.GroupMember,
				.GroupMemberAdd = src.GroupMemberAdd,
				.GroupMemberApprove = src.GroupMemberApprove,
				.UserFilter = src.UserFilter,
				.UserAccount = src.UserAccount,
				.UserDescription = src.UserDescription,
				.UserEmail = src.UserEmail,
				.UserFirstName = src.UserFirstName,
				.UserLastName = src.UserLastName,
				.UserTitle = src.UserTitle,
				.UserDepartment = src.UserDepartment,
				.UserSyncAtLogin = src.UserSyncAtLogin
			}

			' The connection test runs before Persist, so enabled settings that cannot bind are
			' never stored; disabled settings are saved without contacting the directory.
			If settings.IsEnabled Then
				Me.TestConnection(settings)
			End If

			settings.Persist()

			Return New ServiceResponse(Of Guid?)(settings.ID)
		End Function

		<SessionOperation>
		Friend Function DeleteSettings(ByVal req As DeleteSettingsRequest) As ServiceResponse Implements ISyncService.DeleteSettings
			Dim inUse = New List(Of String)
			Dim canDelete = New List(Of SyncSettings)

			For Each id In req.TargetIDs
				Dim settings = SyncSettings.Load(id)

				If settings Is Nothing Then
					Continue For
				End If

				If req.Confirmed Then
					canDelete.Add(settings)
				ElseIf Identity.Count(settings.DomainName) > 0 Then
					inUse.Add(settings.DomainName)
				Else
					canDelete.Add(settings)
				End If
			Next

			' Deletion is deferred to this point so the request either fails as a whole or deletes
			' every collected record.
			If Not req.Confirmed AndAlso inUse.Count > 0 Then
				Throw New ServiceException(SecurityError.DomainInUse, "One or more of the domains is currently in use.").AddTag("Domains", String.Join(", ", inUse))
			End If

			For Each settings As SyncSettings In canDelete
				settings.Delete()
			Next

			Return ServiceResponse.OK
		End Function

		<SessionOperation()>
		Friend Function LoadSettings(ByVal id As Guid) As ServiceResponse(Of SyncSettingsDTO) Implements ISyncService.LoadSettings
			Dim settings = SyncSettings.Load(id)

			If settings Is Nothing Then
				Throw New ServiceException(ModelError.NotFound, "Settings not found.")
			End If

			Dim dto = Me.Convert(settings)

			Return New ServiceResponse(Of SyncSettingsDTO)(dto)
		End Function

		<SessionOperation(CommitOnEntry:=True)>
		Friend Function SaveSettings(ByVal src As SyncSettingsDTO) As ServiceResponse Implements ISyncService.SaveSettings
			' src.ID must be set, because reading Value on an empty Guid? throws before the
			' lookup.
			Me.Validate(src)

			Dim id = src.ID
			Dim settings = SyncSettings.Load(id.Value)

			If settings Is Nothing Then
				Throw New ServiceException(ModelError.NotFound, "Settings not found.")
			End If

			' The uniqueness check is skipped when only the letter case differs, since
			' SyncSettings.Exists would otherwise find this same record and reject its own name.
			If String.Equals(settings.DomainName, src.DomainName, StringComparison.OrdinalIgnoreCase) = False Then
				If SyncSettings.Exists(src.DomainName) Then
					Throw New ServiceException(SecurityError.DomainName, "Settings with this domain name already exist.")
				End If
				settings.DomainName = src.DomainName
			End If

			settings.BaseDN = src.BaseDN
			settings.IsEnabled = src.IsEnabled
			settings.HostName = src.HostName
			settings.HostPort = src.HostPort
			settings.Username = src.Username

			' Convert never sends the password to the client, so a Nothing password with a
			' username means keep the stored one. Validate turns a blank password into Nothing, so
			' leaving the field empty keeps the existing password. Clearing the username also
			' clears the password.
			If src.Username Is Nothing Then
				settings.Password = Nothing
			Else
				If src.Password IsNot Nothing Then
					settings.Password = src.Password
				End If
			End If

			settings.GroupFilter = src.GroupFilter
			settings.GroupDescription = src.GroupDescription
			settings.GroupMember = src.GroupMember
			settings.GroupMemberAdd = src.GroupMemberAdd
			settings.GroupMemberApprove = src.GroupMemberApprove
			settings.UserFilter = src.UserFilter
			settings.UserAccount = src.UserAccount
			settings.UserDescription = src.UserDescription
			settings.UserEmail = src.UserEmail
			settings.UserFirstName = src.UserFirstName
			settings.UserLastName = src.UserLastName
			settings.UserTitle = src.UserTitle
			settings.UserDepartment = src.UserDepartment
			settings.UserSyncAtLogin = src.UserSyncAtLogin

			' An enabled record that fails to connect raises here, after the entity has already
			' been changed in memory.
			If settings.IsEnabled Then
				Me.TestConnection(settings)
			End If

			Return ServiceResponse.OK
		End Function

		#End Region

		#Region "Sync Tasks"

		<ServiceOperation>
		Friend Function SyncGroup(ByVal id As Integer) As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncGroup
			' Runs the Windows-auth check before the task starts; if it throws, no sync task is
			' created.
			CheckAuthMode()

			Dim task = SyncGroupTask.Run(id)
			Return New ServiceResponse(Of TaskDTO)(task)
		End Function

		<ServiceOperation>
		Friend Function SyncGroups() As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncGroups
			CheckAuthMode()

			' Calling Run with no ID covers all groups, as opposed to the single group in
			' SyncGroup.
			Dim task = SyncGroupTask.Run
			Return New ServiceResponse(Of TaskDTO)(task)
		End Function

		<ServiceOperation>
		Friend Function SyncUser(ByVal id As Integer) As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncUser
			CheckAuthMode()

			Dim task = SyncUserTask.Run(id)
			Return New ServiceResponse(Of TaskDTO)(task)
		End Function

		<ServiceOperation>
		Friend Function SyncUsers() As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncUsers
			CheckAuthMode()

			' Calling Run with no ID covers all users, as opposed to the single user in SyncUser.
			Dim task = SyncUserTask.Run
			Return New ServiceResponse(Of TaskDTO)(task)
		End Function

		#End Region

		#Region "Helper Methods"

		''' <summary>
		''' The sync operations carry ServiceOperation rather than SessionOperation, and this check
		''' runs inside a session and transaction it opens itself. The Using blocks dispose them in
		''' reverse order even when the check throws.
		''' </summary>
		Private Shared Sub CheckAuthMode()
			Using New CoreSession
				Using New CoreTransaction
					SecuritySettings.CheckWindowsAuth()
				End Using
			End Using
		End Sub

		Private Shared Function Convert(ByVal src As SyncSettings) As SyncSettingsDTO
			Dim dest = New SyncSettingsDTO

			' An empty Guid is reported to the client as no ID, which is how unsaved settings from
			' NewSettings appear.
			dest.ID = If(src.ID = Guid.Empty, New Guid?(), src.ID)
			dest.DomainName = src.DomainName
			dest.BaseDN = src.BaseDN
			dest.IsEnabled = src.IsEnabled
			dest.HostName = src.HostName
			dest.HostPort = src.HostPort
			' Password is deliberately absent from the mapping, which is why SaveSettings treats a
			' Nothing password as no change.
			dest.Username = src.Username
			dest.GroupFilter = src.GroupFilter
			dest.GroupDescription = src.GroupDescription
			dest.GroupMember = src.GroupMember
			dest.GroupMemberAdd = src.GroupMemberAdd
			dest.GroupMemberApprove = src.GroupMemberApprove
			dest.UserFilter = src.UserFilter
			dest.UserAccount = src.UserAccount
			dest.UserDescription = src.UserDescription
			dest.UserEmail = src.UserEmail
			dest.UserFirstName = src.UserFirstName
			dest.UserLastName = src.UserLastName
			dest.UserTitle = src.UserTitle
			dest.UserDepartment = src.UserDepartment
			dest.UserSyncAtLogin = src.UserSyncAtLogin

			Return dest
		End Function

		Private Shared Sub TestConnection(ByVal settings As SyncSettings)
			Try
				' In System.DirectoryServices, a DirectoryEntry binds lazily. Reading NativeObject
				' forces the bind, so bad credentials or an unreachable host surface here as a
				' COMException instead of later during a sync.
				Using parent = settings.GetBaseEntry
					Dim nativeObject = parent.NativeObject
				End Using
			Catch ex As System.Runtime.InteropServices.COMException
				Log.Error("Connection failed!", ex)

				' Known bind failures are turned into field-specific errors so the client can
				' point at the username or the host name. Any other COM error is rethrown
				' unchanged with its stack.
				Select Case ex.ErrorCode
				Case &H8007052E	'Logon failure: unknown user name or bad password.
					Throw New ServiceException(SecurityError.SyncUsername, ex.Message)
				Case &H8007054B	'The specified domain either does not exist or could not be contacted.
					Throw New ServiceException(SecurityError.SyncHostName, ex.Message)
				Case &H8007203A	'The server is not operational.
					Throw New ServiceException(SecurityError.SyncHostName, ex.Message)
				Case Else
					Throw
				End Select
			End Try
		End Sub

		''' <summary>
		''' Mutates the DTO in place, and callers rely on the normalized values afterwards. Each
		''' length limit is checked after trimming, e.g. "  corp.local  " becomes "CORP.LOCAL",
		''' which is 10 characters. Required fields throw when blank, while optional text fields are
		''' trimmed only when present. HostPort, GroupMemberAdd, GroupMemberApprove and
		''' UserSyncAtLogin are not checked here.
		''' </summary>
		Private Shared Sub Validate(ByVal src As SyncSettingsDTO)
			'DomainName
			If String.IsNullOrWhiteSpace(src.DomainName) Then
				Throw New ServiceException(SecurityError.DomainName, "Domain name is required.")
			End If

			src.DomainName = src.DomainName.Trim.ToUpper

			If src.DomainName.Length > 50 Then
				Throw New ServiceException(SecurityError.DomainName, "Domain name must be 50 characters or less.")
			End If

			'BaseDN
			If String.IsNullOrWhiteSpace(src.BaseDN) Then
				' A blank BaseDN is stored as Nothing, not as an empty string.
				src.BaseDN = Nothing
			Else
				src.BaseDN = src.BaseDN.Trim
			End If

			'HostName
			If String.IsNullOrWhiteSpace(src.HostName) Then
				Throw New ServiceException(SecurityError.SyncHostName, "Host name is required.")
			End If

			src.HostName = src.HostName.Trim

			If src.HostName.Length > 100 Then
				Throw New ServiceException(SecurityError.SyncHostName, "Host name must be 100 characters or less.")
			End If

			'Username
			If String.IsNullOrWhiteSpace(src.Username) Then
				' A blank username becomes Nothing, which SaveSettings uses to clear the stored
				' password.
				src.Username = Nothing
			Else
				src.Username = src.Username.Trim

				If src.Username.Length > 100 Then
					Throw New ServiceException(SecurityError.SyncUsername, "Username must be 100 characters or less.")
				End If
			End If

			'Password
			If String.IsNullOrWhiteSpace(src.Password) Then
				src.Password = Nothing
			Else
				' Only a non-blank password is trimmed, so leading and trailing spaces in a real
				' password are removed too.
				src.Password = src.Password.Trim
			End If

			'GroupFilter
			If String.IsNullOrWhiteSpace(src.GroupFilter) Then
				Throw New ServiceException(SecurityError.GroupFilter, "Filter is required.")
			End If

			src.GroupFilter = src.GroupFilter.Trim

			If src.GroupFilter.Length > 100 Then
				Throw New ServiceException(SecurityError.GroupFilter, "Filter must be 100 characters or less.")
			End If

			' Runs only after the required and length checks, so IsValidFilter always receives a
			' trimmed, non-empty string of at most 100 characters.
			If SyncSettings.IsValidFilter(src.GroupFilter) = False Then
				Throw New ServiceException(SecurityError.GroupFilter, "Filter must contain: {0}", "[name]")
			End If

			'GroupDescription
			If String.IsNullOrWhiteSpace(src.GroupDescription) = False Then
				src.GroupDescription = src.GroupDescription.Trim

				If src.GroupDescription.Length > 50 Then
					Throw New ServiceException(SecurityError.GroupDescription, "Property must be 50 characters or less.")
				End If
			End If

			'GroupMember
			If String.IsNullOrWhiteSpace(src.GroupMember) Then
				Throw New ServiceException(SecurityError.GroupMember, "Property is required.")
			End If

			src.GroupMember = src.GroupMember.Trim

			If src.GroupMember.Length > 50 Then
				Throw New ServiceException(SecurityError.GroupMember, "Property must be 50 characters or less.")
			End If

			'UserFilter
			If String.IsNullOrWhiteSpace(src.UserFilter) Then
				Throw New ServiceException(SecurityError.UserFilter, "Filter is required.")
			End If

			src.UserFilter = src.UserFilter.Trim

			If src.UserFilter.Length > 100 Then
				Throw New ServiceException(SecurityError.UserFilter, "Filter must be 100 characters or less.")
			End If

			' Applies the same filter rule as GroupFilter, reporting the error under the
			' UserFilter key instead.
			If SyncSettings.IsValidFilter(src.UserFilter) = False Then
				Throw New ServiceException(SecurityError.UserFilter, "Filter must contain: {0}", "[name]")
			End If

			'UserAccount
			If String.IsNullOrWhiteSpace(src.UserAccount) Then
				Throw New ServiceException(SecurityError.UserAccount, "Property is required.")
			End If

			src.UserAccount = src.UserAccount.Trim

			If src.UserAccount.Length > 50 Then
				Throw New ServiceException(SecurityError.UserAccount, "Property must be 50 characters or less.")
			End If

			'UserDescription
			If String.IsNullOrWhiteSpace(src.UserDescription) = False Then
				src.UserDescription = src.UserDescription.Trim

				If src.UserDescription.Length > 50 Then
					Throw New ServiceException(SecurityError.UserDescription, "Property must be 50 characters or less.")
				End If
			End If

			'UserEmail
			If String.IsNullOrWhiteSpace(src.UserEmail) Then
				Throw New ServiceException(SecurityError.UserEmail, "Property is required.")
			End If

			src.UserEmail = src.UserEmail.Trim

			If src.UserEmail.Length > 50 Then
				Throw New ServiceException(SecurityError.UserEmail, "Property must be 50 characters or less.")
			End If

			'UserFirstName
			If String.IsNullOrWhiteSpace(src.UserFirstName) = False Then
				src.UserFirstName = src.UserFirstName.Trim

				If src.UserFirstName.Length > 50 Then
					Throw New ServiceException(SecurityError.UserFirstName, "Property must be 50 characters or less.")
				End If
			End If

			'UserLastName
			If String.IsNullOrWhiteSpace(src.UserLastName) = False Then
				src.UserLastName = src.UserLastName.Trim

				If src.UserLastName.Length > 50 Then
					Throw New ServiceException(SecurityError.UserLastName, "Property must be 50 characters or less.")
				End If
			End If

			'UserTitle
			If String.IsNullOrWhiteSpace(src.UserTitle) = False Then
				src.UserTitle = src.UserTitle.Trim

				If src.UserTitle.Length > 50 Then
					Throw New ServiceException(SecurityError.UserTitle, "Property must be 50 characters or less.")
				End If
			End If

			'UserDepartment
			If String.IsNullOrWhiteSpace(src.UserDepartment) = False Then
				' Department is optional; when present it is trimmed before its 50-character limit
				' is checked, like the other optional fields.
				src.UserDepartment = src.UserDepartment.Trim

				If src.UserDepartment.Length > 50 Then
					Throw New ServiceException(SecurityError.UserDepartment, "Property must be 50 characters or less.")
				End If
			End If
		End Sub

		#End Region

	End Class

End Namespace
