' Loads user accounts from a worksheet. The fixed columns hold profile fields, and the remaining
' columns, headed by group names, hold per-user membership actions. _Validate must run first: it
' reads the authentication mode and license state into fields and fills GroupMap from the headers,
' and _Import relies on all of these. _Import then creates or updates each user in committed
' chunks of ten rows and applies add or remove actions to the mapped groups.
Imports Aspose.Cells
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Diagnostics
Imports Sydatra
Imports Sydatra.Core
Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Server.Licensing
Imports LorroZa.Server.Services.Security
Imports LorroZa.Services.Security


Namespace Services.DataLoader
	Friend NotInheritable Class UserLoader
		Inherits DataLoaderBase

		Private Enum Column
			Name
			Description
			FirstName
			LastName
			EMail
			Title
			Department
			Group1
		End Enum

		''' <summary>
		''' Set in _Validate. When True, each new user gets a password from Crypto.GenerateCode(32).
		''' </summary>
		Private IsLocalAuth As Boolean

		Private IsUnlimited As Boolean
		''' <summary>
		''' Maps a group column index to the group name in that column's header. It is filled by
		''' ValidateHeaders and stays empty until _Validate runs.
		''' </summary>
		Private ReadOnly GroupMap As Dictionary(Of Integer, String)


		Friend Sub New(task As DataLoaderTask, worksheet As Worksheet)
			MyBase.New(task, worksheet)

			GroupMap = New Dictionary(Of Integer, String)
		End Sub

		Protected Overrides Sub _Import()
			Const MaxRows As Integer = 10
			Dim sw = Stopwatch.StartNew()

			Dim startRow = 1
			Do While startRow <= MaxDataRow
				Dim endRow = Math.Min(MaxDataRow, startRow + MaxRows - 1)
				Using New CoreSession()
					Using New CoreTransaction()
						ImportRows(startRow, endRow, sw)
					End Using
				End Using
				startRow += MaxRows
			Loop
			Task.LogInfo("Processed {0} users.", MaxDataRow)
		End Sub

		Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
			For row As Integer = row1 To row2
				ImportRow(row)
				If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
					Task.LogInfo("Processed {0} users ...", row)
					sw.Restart()
				End If
			Next row
		End Sub

		Private Sub ImportRow(row As Integer)
			Dim name As String = GetString(row, CInt(Column.Name), True)
			Dim description As String = GetString(row, CInt(Column.Description), True)
			Dim firstName As String = GetString(row, CInt(Column.FirstName), True)
			Dim lastName As String = GetString(row, CInt(Column.LastName), True)
			Dim email As String = GetString(row, CInt(Column.EMail), True)
			Dim title As String = GetString(row, CInt(Column.Title), True)
			Dim department As String = GetString(row, CInt(Column.Department), True)

			Dim groupsToAdd As New List(Of Integer)
			Dim groupsToRemove As New List(Of Integer)
			For Each col As Integer In GroupMap.Keys
				Dim action As String = GetString(row, col, True)
				If action IsNot Nothing Then
					' The action text is lowercased before it is matched against ACTION_ADD or
					' ACTION_REMOVE. Any other value leaves that group untouched.
					Select Case action.ToLower
						Case ACTION_ADD
							groupsToAdd.Add(col)
						Case ACTION_REMOVE
							groupsToRemove.Add(col)
					End Select
				End If
			Next col
			Dim usr As User = Task.Cache.GetUser(name)
			' A new user is persisted and cached before any group additions. Only additions are
			' applied to a new user; removal actions are applied to existing users only.
			If usr Is Nothing Then
				usr = New User(name, description)
				usr.FirstName = firstName
				usr.LastName = lastName
				usr.Email = email
				usr.Title = title
				usr.Department = department
				usr.IsApproved = True
				usr.IsVerified = True
				If IsUnlimited Then
					usr.LicenseType = UserLicenseType.Unlimited
				End If
				If IsLocalAuth Then
					usr.Properties.SetPassword(Crypto.GenerateCode(32))
				End If
				usr.Persist()
				Task.Cache.AddUser(usr)

				AddGroups(usr, groupsToAdd)
			Else
				' An existing user has every profile field overwritten from the row, even with
				' Nothing when a cell yields it.
				usr.Description = description
				usr.FirstName = firstName
				usr.LastName = lastName
				usr.Email = email
				usr.Title = title
				usr.Department = department

				AddGroups(usr, groupsToAdd)
				RemoveGroups(usr, groupsToRemove)
			End If
		End Sub

		Private Sub AddGroups(usr As User, cols As IEnumerable(Of Integer))
			For Each col As Integer In cols
				' Each column index here came from GroupMap's keys, so the lookup finds a name.
				' The group object is then taken from the task cache by that name.
				Dim name As String = GroupMap(col)
				Dim gr As Group = Task.Cache.GetGroup(name)
				gr.Members.Add(usr)
			Next col
		End Sub

		Private Sub RemoveGroups(usr As User, cols As IEnumerable(Of Integer))
			For Each col As Integer In cols
				Dim name As String = GroupMap(col)
				Dim gr As Group = Task.Cache.GetGroup(name)
				gr.Members.Remove(usr)
			Next col
		End Sub

		Protected Overrides Sub _Validate()
			Using session As New CoreSession(),
					transaction As New CoreTransaction()

				IsLocalAuth = SecuritySettings.IsLocalAuth

				IsUnlimited = MaxUserValidator.HasUnlimitedUsers(UserLicenseType.Unlimited)
				ValidateHeaders()
				ValidateData()
			End Using
		End Sub

		Private Sub ValidateHeaders()
			' Group columns start at Group1 (index 7) and run to the last data column. Blank
			' header cells are skipped, and unknown names are reported at row 0.
			For col As Integer = Column.Group1 To MaxDataColumn
				Dim name As String = GetHeader(col)
				If name IsNot Nothing Then
					If Task.Cache.IsGroup(name) Then
						GroupMap(col) = name
					Else
						AddError(0, col, "Group not found!")
					End If
				End If
			Next col
		End Sub

		Private Sub ValidateData()
			For row As Integer = 1 To MaxDataRow
				Dim name As String = GetString(row, CInt(Column.Name), NameOf(Column.Name), 255, True)
				GetString(row, CInt(Column.Description), NameOf(Column.Description), 1000, False)
				GetString(row, CInt(Column.FirstName), "First Name", 50, False)
				GetString(row, CInt(Column.LastName), "Last Name", 50, False)
				GetString(row, CInt(Column.EMail), "E-mail", 50, False)
				GetString(row, CInt(Column.Title), NameOf(Column.Title), 50, False)
				GetString(row, CInt(Column.Department), NameOf(Column.Department), 50, False)
				Task.Cache.AddUserName(name)

				' ValidateHeaders fills GroupMap before this loop runs. GetAction is given the
				' three accepted actions, and any non-Nothing result is reported as unrecognized.
				For Each col As Integer In GroupMap.Keys
					Dim action As String = GetAction(row, col, ACTION_ADD, ACTION_IGNORE, ACTION_REMOVE)
					If action IsNot Nothing Then
						AddError(row, col, "Unrecognized action!")
					End If
				Next col
			Next row
		End Sub
	End Class
End Namespace
