' Loads user accounts: column 0 holds the user name, and each other column's header marks it as a
' user property or as a group membership column. Validation must run before import on the same
' instance, because it reads the authentication mode into IsLocalAuth and fills ColumnTypes and
' GroupMap from the headers. Import runs ROWS_PER_TX rows per DataSession. Each row finds or
' creates the user, copies the property cells, and collects group columns whose cell asks to add
' or remove membership. New users are persisted and cached before being added to groups; existing
' users get both additions and removals.
Imports System.Collections.Generic

Imports Sydatra.Data
Imports Sydatra.Data.Criteria
Imports Sydatra.Core.Security

Imports LorroZa.Core.Security
Imports LorroZa.Services.Security

Imports Aspose.Cells

Namespace Loaders

   Friend NotInheritable Class UserLoader
      Inherits DataLoader

#Region "Fields and Types"

      ''' <summary>
      ''' Role of a worksheet column as decided from its header; Ignore marks columns whose header
      ''' is blank, duplicated or names no known group.
      ''' </summary>
      Private Enum ColumnType
         Ignore
         Description
         EMail
         FirstName
         LastName
         Title
         Department
         [Group]
      End Enum

      Private Enum Column
         Name = 0
         Optional1 = 1
      End Enum

#End Region 'Fields and Types

#Region "Properties"

      ''' <summary>
      ''' Set in OnValidate from the system authentication mode; when True, new users get a
      ''' generated password.
      ''' </summary>
      Private IsLocalAuth As Boolean

      ''' <summary>
      ''' Maps a group column's index to its header text, which is the group name; only columns
      ''' typed Group have an entry.
      ''' </summary>
      Private ReadOnly GroupMap As New Dictionary(Of Integer, String)
      Private ReadOnly ColumnTypes As New Dictionary(Of Integer, ColumnType)

#End Region 'Properties

#Region "Constructors"

      Friend Sub New(task As DataLoaderTask, worksheet As Worksheet)
         MyBase.New(task, worksheet)
      End Sub

#End Region 'Constructors

#Region "Methods"

      Protected Overrides Sub OnImport()
         Dim sw As Stopwatch = Stopwatch.StartNew()

         For i As Integer = 1 To MaxDataRow Step ROWS_PER_TX
            Dim nextRow As Integer = Math.Min(MaxDataRow, i + ROWS_PER_TX - 1)
            Using New DataSession
               ImportRows(i, nextRow, sw)
            End Using
         Next

         Task.LogInfo("Processed {0} users.", MaxDataRow)
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i As Integer = row1 To row2
            ImportRow(i)

            If sw.ElapsedMilliseconds >= 1000 Then
               Task.LogInfo("Processed {0} users ...", i)

               sw.Restart()
            End If
         Next
      End Sub

      Private Sub ImportRow(row As Integer)
         Dim name As String = GetString(row, Column.Name, True)
         If name Is Nothing Then
            Return
         End If

         ' flag marks the user as new, so that persisting and cache registration happen only after
         ' all property cells have been copied.
         Dim flag As Boolean = False

         Dim usr As User = Task.Cache.GetUser(name)
         If usr Is Nothing Then
            ' This User is new. 
            usr = New User(name, Nothing)
            usr.IsApproved = True
            usr.IsVerified = True
            If Task.IsUnlimited Then usr.LicenseType = UserLicenseType.Registered

            If IsLocalAuth Then
               ' Under local-account authentication each new user receives a code from
               ' Crypto.GenerateCode as its password.
               usr.Properties.SetPassword(Sydatra.Core.Security.Crypto.GenerateCode(32))
            End If

            flag = True
         End If

         ' Group membership changes will be stored in these two collections
         Dim pos As New List(Of Integer)
         Dim neg As New List(Of Integer)

         For col As Integer = 1 To MaxDataColumn
            Dim ct As ColumnType = ColumnType.Ignore

            ' After ValidateHeaders, ColumnTypes holds every column, so Ignore columns are simply
            ' those that match no branch below.
            If Not ColumnTypes.TryGetValue(col, ct) Then
               Continue For
            End If

            Select Case ct
               Case ColumnType.Description
                  usr.Description = GetString(row, col, True)
               Case ColumnType.EMail
                  usr.Email = GetString(row, col, True)
               Case ColumnType.FirstName
                  usr.FirstName = GetString(row, col, True)
               Case ColumnType.LastName
                  usr.LastName = GetString(row, col, True)
               Case ColumnType.Title
                  usr.Title = GetString(row, col, True)
               Case ColumnType.Department
                  usr.Department = GetString(row, col, True)
               Case ColumnType.Group
                  Dim val As String = GetString(row, col, True)
                  If val Is Nothing Then
                     Continue For
                  End If

                  ' Cell text is compared in lower case against ACTION_ADD and ACTION_REMOVE; any
                  ' other value leaves membership unchanged.
                  Select Case val.ToLower()
                     Case ACTION_ADD
                        pos.Add(col)
                     Case ACTION_REMOVE
                        neg.Add(col)
                  End Select
            End Select
         Next

         ' A new user is persisted and cached before group additions; removal columns are applied
         ' only to users that already existed.
         If flag Then
            DirectCast(usr, Sydatra.Data.Entities.PersistableBase(Of Identity, Integer)).Persist()
            Task.Cache.AddUser(usr)

            AddGroups(usr, pos)
         Else
            AddGroups(usr, pos)
            RemoveGroups(usr, neg)
         End If
      End Sub

      Private Sub AddGroups(usr As User, cols As IEnumerable(Of Integer))
         For Each col As Integer In cols
            ' Every column in cols was typed Group during header validation, which also wrote its
            ' GroupMap entry, so this lookup finds a name.
            Dim grpName As String = GroupMap(col)
            Dim grp As Group = Task.Cache.GetGroup(grpName)
            grp.Members.Add(usr)
            ' UserCache is invalidated for this user after every membership change.
            UserCache.Invalidate(usr.Id)
         Next
      End Sub

      Private Sub RemoveGroups(usr As User, cols As IEnumerable(Of Integer))
         For Each col As Integer In cols
            Dim grpName As String = GroupMap(col)
            Dim grp As Group = Task.Cache.GetGroup(grpName)
            DirectCast(grp.Members, Sydatra.Data.Collections.MapCollection(Of GroupMember, Group, User)).Remove(usr)
            UserCache.Invalidate(usr.Id)
         Next
      End Sub

      Protected Overrides Sub OnValidate()
         Using New DataSession
            IsLocalAuth = (GetAuthMode() = AuthenticationMode.LocalAccounts)

            ValidateHeaders()
            ValidateData()
         End Using
      End Sub

      Private Function GetAuthMode() As AuthenticationMode
         Return Core.Settings.SystemSetting.GetAuthMode
      End Function

      Private Sub ValidateHeaders()
         For col As Integer = 1 To MaxDataColumn
            ' Every column starts as Ignore, so a blank header, a duplicate property header or an
            ' unknown group leaves the column ignored at import.
            ColumnTypes(col) = ColumnType.Ignore

            Dim header As String = GetHeader(col)
            If header Is Nothing Then
               Continue For
            End If

            ' Property headers match in any letter case. Any other header is taken as a group name
            ' and checked with Task.Cache.IsGroup, with errors reported against row 0, the header
            ' row.
            Select Case header.ToLower()
               Case "description"
                  ValidateHeader(col, ColumnType.Description, "Description")
               Case "email"
                  ValidateHeader(col, ColumnType.EMail, "EMail")
               Case "first name"
                  ValidateHeader(col, ColumnType.FirstName, "First Name")
               Case "last name"
                  ValidateHeader(col, ColumnType.LastName, "Last Name")
               Case "title"
                  ValidateHeader(col, ColumnType.Title, "Title")
               Case "department"
                  ValidateHeader(col, ColumnType.Department, "Department")
               Case Else
                  If Task.Cache.IsGroup(header) Then
                     GroupMap(col) = header
                     ColumnTypes(col) = ColumnType.Group
                  Else
                     AddError(0, col, "Group not found!")
                  End If
            End Select
         Next
      End Sub

      Private Sub ValidateHeader(col As Integer, colType As ColumnType, header As String)
         ' Each column was set to Ignore before this call, so the Values check finds only property
         ' types already claimed by earlier columns. The first EMail column wins, and later ones
         ' are reported and stay ignored.
         If ColumnTypes.Values.Contains(colType) Then
            AddError(0, col, "Only one '{0}' column is allowed!", header)
         Else
            ColumnTypes(col) = colType
         End If
      End Sub

      Private Sub ValidateData()
         For row As Integer = 1 To MaxDataRow
            Dim name As String = GetString(row, Column.Name, "Name", 255, False)
            If name Is Nothing Then
               Continue For
            End If

            Dim ct As ColumnType = ColumnType.Ignore

            For col As Integer = 1 To MaxDataColumn
               If Not ColumnTypes.TryGetValue(col, ct) Then
                  Continue For
               Else
                  Select Case ct
                     Case ColumnType.Description
                        GetString(row, col, "Description", 1000, False)
                     Case ColumnType.EMail
                        GetString(row, col, "EMail", 50, False)
                     Case ColumnType.FirstName
                        GetString(row, col, "First Name", 50, False)
                     Case ColumnType.LastName
                        GetString(row, col, "Last Name", 50, False)
                     Case ColumnType.Title
                        GetString(row, col, "Title", 50, False)
                     Case ColumnType.Department
                        GetString(row, col, "Department", 50, False)
                     Case ColumnType.Group
                        Dim act As String = GetAction(row, col, ACTION_ADD, ACTION_IGNORE, ACTION_REMOVE)
                        If act IsNot Nothing Then
                           AddError(row, col, "Unrecognized action!")
                        End If
                  End Select
               End If
            Next

            ' Every row with a name is registered in the cache, even when some of its cells
            ' reported errors.
            Task.Cache.AddUserName(name)
         Next
      End Sub

#End Region 'Methods

   End Class

End Namespace
