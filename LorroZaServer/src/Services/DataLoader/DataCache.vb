' Keeps per-run lookup tables that map the names and custom IDs of entities, extensions, columns,
' pick lists, list items, groups and users to database IDs, along with tags and $-variables, so
' loaders can check and resolve references without repeated queries. Each category follows one
' pattern. Add* records a known object with its Id. Name-only Add* overloads record a name with Id
' 0, so Is* checks pass before the object exists. Load* and Get* load by a non-zero cached Id,
' otherwise query by custom ID or name and cache the Id they find. The maps compare keys
' case-insensitively.
Imports Sydatra.Core.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags

Namespace Services.DataLoader

Friend NotInheritable Class DataCache
   Inherits Object

   ' Loaded Entities
   Private ReadOnly EntityLoaders As New Dictionary(Of String, EntityLoader)(StringComparer.OrdinalIgnoreCase)
   ''' <summary>
   ''' Counts how many times each entity name was registered through AddEntity, so a name seen twice
   ''' reads as 2 from GetEntityCountByName.
   ''' </summary>
   Private ReadOnly EntityNames As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
   ''' <summary>
   ''' Type recorded for each entity name; the first registration wins, and GetEntityLoader uses it
   ''' when a reference carries no type.
   ''' </summary>
   Private ReadOnly EntityTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
   ' Extensions
   Private ReadOnly ExtensionMap As New IDMap
   ''' <summary>
   ''' Table names registered through AddTableName, held apart from extension custom IDs and checked
   ''' only by IsTableName.
   ''' </summary>
   Private ReadOnly TableNames As New NameSet
   ' Columns
   Private ReadOnly ColumnMap As New IDMapMap
   ''' <summary>
   ''' Column names grouped per extension custom ID, checked by IsColumnName.
   ''' </summary>
   Private ReadOnly ColumnNames As New NameSetMap
   ' Pick Lists
   Private ReadOnly ListMap As New IDMap
   Private ReadOnly ListItemMap As New IDMapMap
   ''' <summary>
   ''' Per pick list Id, a lazily built map from item custom ID to item Id, filled by
   ''' GetListItemMap.
   ''' </summary>
   Private ReadOnly ListItemMaps As New Dictionary(Of Integer, Dictionary(Of String, Integer))
   ' Tags
   Private Tags As TagSet
   ' Users
   Private ReadOnly GroupMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
   Private ReadOnly UserMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
   ' Variables
   Private ReadOnly Variables As New PropertyExpander("\$([A-Za-z][A-Za-z0-9]*)", False)

#Region " Entity Methods "

   ''' <summary>
   ''' Starts the count from 0 when the name is absent, so the first call stores 1 and a second
   ''' stores 2; the type is kept from the first call only.
   ''' </summary>
   Friend Sub AddEntity(name As String, type As String)
      Dim c As Integer = 0
      EntityNames.TryGetValue(name, c)
      EntityNames(name) = c + 1
      If Not EntityTypes.ContainsKey(name) Then
         EntityTypes(name) = type
      End If
   End Sub

   Friend Function GetEntityCountByName(name As String) As Integer
      Dim c As Integer = 0
      EntityNames.TryGetValue(name, c)
      Return c
   End Function

   Private Function GetEntityType(name As String) As String
      Dim t As String = Nothing
      EntityTypes.TryGetValue(name, t)
      Return t
   End Function

   ''' <summary>
   ''' A reference with an Id is loaded directly as a persisted entity; otherwise its name is
   ''' resolved through the loader registered for its type.
   ''' </summary>
   Friend Function GetEntityByRef([ref] As EntRef) As EntityBase

      If [ref].Id.HasValue Then
         Return PersistableBase(Of EntityBase, Integer).Load([ref].Id.Value)
      End If

      Dim loader = GetEntityLoader([ref])
      Return loader.GetEntity([ref].Name)

   End Function

#End Region

#Region " EntityLoader Methods "

   ''' <summary>
   ''' The first loader registered for a target name is kept; later ones with the same TargetName
   ''' are ignored.
   ''' </summary>
   Friend Sub AddEntityLoader(loader As EntityLoader)
      If Not EntityLoaders.ContainsKey(loader.TargetName) Then
         EntityLoaders(loader.TargetName) = loader
      End If
   End Sub

   ''' <summary>
   ''' Fills in a missing Type on the reference from the type AddEntity recorded for its name, then
   ''' looks up the loader by that type; the result is Nothing when no loader matches.
   ''' </summary>
   Friend Function GetEntityLoader([ref] As EntRef) As EntityLoader

      If [ref].Type Is Nothing Then
         [ref].Type = GetEntityType([ref].Name)
      End If

      Return GetEntityLoaderByType([ref].Type)

   End Function

   Friend Function GetEntityLoaderByType(type As String) As EntityLoader

      Dim x As EntityLoader = Nothing
      EntityLoaders.TryGetValue(type, x)
      Return x

   End Function

#End Region

#Region " Extension Methods "

   Friend Sub AddExtension(ext As Extension)
      ExtensionMap(ext.CustomId) = ext.Id
   End Sub

   ''' <summary>
   ''' Registers a custom ID with Id 0, so IsExtension succeeds while LoadExtension still falls back
   ''' to a query by custom ID.
   ''' </summary>
   Friend Sub AddExtension(extCID As String)
      ExtensionMap(extCID) = 0
   End Sub

   Friend Sub AddTableName(name As String)
      TableNames.Add(name)
   End Sub

   Friend Function IsExtension(extCID As String) As Boolean
      Return ExtensionMap.ContainsKey(extCID)
   End Function

   Friend Function IsTableName(name As String) As Boolean
      Return TableNames.Contains(name)
   End Function

   ''' <summary>
   ''' A cached non-zero Id loads by Id. A missing or zero entry loads by custom ID and, on success,
   ''' replaces the entry with the real Id so the next call takes the Id path. Returns Nothing when
   ''' the custom-ID query finds nothing.
   ''' </summary>
   Friend Function LoadExtension(extCID As String) As Extension

      Dim e As Extension = Nothing

      Dim id = ExtensionMap.GetID(extCID)
      If id.HasValue Then
         e = PersistableBase(Of Extension, Integer).Load(id.Value)

      Else
         e = ElementWithCustomId(Of Extension, Integer).Load(extCID)
         If e IsNot Nothing Then
            AddExtension(e)
         End If
      End If

      Return e

   End Function

#End Region

#Region " ExtensionColumn Methods "

   Friend Sub AddColumn(col As ExtensionColumn)
      ColumnMap.Add(col.Extension.CustomId, col.CustomId, col.Id)
   End Sub

   Friend Sub AddColumn(extCID As String, colCID As String)
      ColumnMap.Add(extCID, colCID, 0)
   End Sub

   Friend Sub AddColumnName(extCID As String, name As String)
      ColumnNames.Add(extCID, name)
   End Sub

   Friend Function IsColumn(extCID As String, colCID As String) As Boolean
      Return ColumnMap.Contains(extCID, colCID)
   End Function

   Friend Function IsColumnName(extCID As String, name As String) As Boolean
      Return ColumnNames.Contains(extCID, name)
   End Function

   ''' <summary>
   ''' Same two-step lookup as LoadExtension, with the Id found under the extension custom ID first
   ''' and then the column custom ID.
   ''' </summary>
   Friend Function LoadColumn(extCID As String, colCID As String) As ExtensionColumn

      Dim col As ExtensionColumn = Nothing

      Dim id = ColumnMap.GetID(extCID, colCID)
      If id.HasValue Then
         col = PersistableBase(Of ExtensionColumn, Integer).Load(id.Value)

      Else
         col = ExtensionColumn.Load(extCID, colCID)
         If col IsNot Nothing Then
            AddColumn(col)
         End If
      End If

      Return col

   End Function

#End Region

#Region " SelectionList Methods "

   Friend Sub AddList(list As SelectionList)
      ListMap(list.CustomId) = list.Id
   End Sub

   Friend Sub AddList(listCID As String)
      ListMap(listCID) = 0
   End Sub

   Friend Function IsList(listCID As String) As Boolean
      Return ListMap.ContainsKey(listCID)
   End Function

   ''' <summary>
   ''' Follows the LoadExtension pattern for pick lists, so a list registered by custom ID only is
   ''' queried once and then loaded by Id.
   ''' </summary>
   Friend Function LoadList(listCID As String) As SelectionList

      Dim list As SelectionList = Nothing

      Dim id = ListMap.GetID(listCID)
      If id.HasValue Then
         list = PersistableBase(Of SelectionList, Integer).Load(id.Value)

      Else
         list = ElementWithCustomId(Of SelectionList, Integer).Load(listCID)
         If list IsNot Nothing Then
            AddList(list)
         End If
      End If

      Return list

   End Function

#End Region

#Region " SelectionListItem Methods "

   Friend Sub AddListItem(item As SelectionListItem)
      ListItemMap.Add(item.SelectionList.CustomId, item.CustomId, item.Id)
   End Sub

   Friend Sub AddListItem(listCID As String, itemCID As String)
      ListItemMap.Add(listCID, itemCID, 0)
   End Sub

   Friend Function IsListItem(listCID As String, itemCID As String) As Boolean
      If ListItemMap.Contains(listCID, itemCID) Then
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' Follows the LoadColumn pattern, scoped to the list's custom ID.
   ''' </summary>
   Friend Function LoadListItem(listCID As String, itemCID As String) As SelectionListItem

      Dim item As SelectionListItem = Nothing

      Dim id = ListItemMap.GetID(listCID, itemCID)
      If id.HasValue Then
         item = PersistableBase(Of SelectionListItem, Integer).Load(id.Value)

      Else
         item = SelectionListItem.Load(listCID, itemCID)
         If item IsNot Nothing Then
            AddListItem(item)
         End If
      End If

      Return item

   End Function

   ''' <summary>
   ''' Built once per list Id from lst.Items and reused afterwards, so items added to the list after
   ''' the first call are missing from the map. Items with blank custom IDs are skipped, and of two
   ''' IDs that differ only by case the later item wins.
   ''' </summary>
   Friend Function GetListItemMap(lst As SelectionList) As Dictionary(Of String, Integer)

      Dim map As Dictionary(Of String, Integer) = Nothing

      If Not ListItemMaps.TryGetValue(lst.Id, map) Then
         map = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
         For Each item In lst.Items
            If Not String.IsNullOrWhiteSpace(item.CustomId) Then
               map(item.CustomId) = item.Id
            End If
         Next
         ListItemMaps(lst.Id) = map
      End If

      Return map

   End Function

#End Region

#Region " Tag Methods "

   Friend Sub AddTag(name As String)
      InitTags()
      Tags.Add(name)
   End Sub

   Friend Function GetTags() As TagSet
      InitTags()
      Return Tags
   End Function

   ''' <summary>
   ''' Loads the tag set from TagCache on first use, so AddTag and GetTags need no separate setup
   ''' call.
   ''' </summary>
   Private Sub InitTags()
      If Tags Is Nothing Then
         Tags = TagCache.GetTags()
      End If
   End Sub

#End Region

#Region " Group Methods "

   Friend Sub AddGroup(grp As Group)
      GroupMap(grp.Name) = grp.Id
   End Sub

   Friend Sub AddGroupName(name As String)
      GroupMap(name) = 0
   End Sub

   ''' <summary>
   ''' Mirrors LoadExtension but is keyed by group name: a missing entry or one with Id 0 from
   ''' AddGroupName triggers LoadByName, and a found group's Id is cached.
   ''' </summary>
   Friend Function GetGroup(name As String) As Group

      Dim g As Group = Nothing

      Dim id As Integer = 0
      If GroupMap.TryGetValue(name, id) AndAlso id <> 0 Then
         g = Group.Load(id)
      Else
         g = Group.LoadByName(name)
         If g IsNot Nothing Then
            GroupMap(name) = g.Id
         End If
      End If

      Return g

   End Function

   ''' <summary>
   ''' Any cached entry counts, including a name-only one with Id 0; otherwise the database lookup
   ''' decides, and GetGroup caches a hit.
   ''' </summary>
   Friend Function IsGroup(name As String) As Boolean

      If GroupMap.ContainsKey(name) Then
         Return True
      End If

      Return GetGroup(name) IsNot Nothing

   End Function

#End Region

#Region " User Methods "

   Friend Sub AddUser(usr As User)
      UserMap(usr.Name) = usr.Id
   End Sub

   Friend Sub AddUserName(name As String)
      UserMap(name) = 0
   End Sub

   Friend Function GetUser(name As String) As User

      Dim u As User = Nothing

      Dim id As Integer = 0
      If UserMap.TryGetValue(name, id) AndAlso id <> 0 Then
         u = User.Load(id)
      Else
         u = User.LoadByName(name)
         If u IsNot Nothing Then
            UserMap(name) = u.Id
         End If
      End If

      Return u

   End Function

   ''' <summary>
   ''' Returns a cached non-zero Id without loading; otherwise loads the user by name through
   ''' GetUser, which caches the Id for the next call.
   ''' </summary>
   Friend Function GetUserID(name As String) As Integer

      Dim id As Integer = 0
      If UserMap.TryGetValue(name, id) AndAlso id <> 0 Then
         Return id
      End If

      Return GetUser(name).Id

   End Function

   ''' <summary>
   ''' Same rule as IsGroup: any cached entry, even with Id 0, counts without a query.
   ''' </summary>
   Friend Function IsUser(name As String) As Boolean

      If UserMap.ContainsKey(name) Then
         Return True
      End If

      Return GetUser(name) IsNot Nothing

   End Function

#End Region

#Region " Variable Methods "

   ''' <summary>
   ''' The first definition of a name is kept; redefining returns False and leaves the value
   ''' unchanged, so callers can report duplicates.
   ''' </summary>
   Friend Function AddVariable(name As String, value As String) As Boolean

      If Variables.IsDefined(name) Then
         Return False
      End If

      Variables.Define(name, value)

      Return True

   End Function

   ''' <summary>
   ''' On a circular or undefined reference, the error is attached through the loader to the cell at
   ''' row and col, and the text is returned unexpanded so processing continues.
   ''' </summary>
   Friend Function ReplaceVariables(text As String, loader As DataLoaderBase, row As Integer, col As Integer) As String
      Try
         Return Variables.Expand(text)
      Catch ex As PropertyExpander.CircularReference
         loader.AddError(row, col, "Circular variable reference: {0}", ex.Name)
      Catch ex As PropertyExpander.UndefinedProperty
         loader.AddError(row, col, "Undefined variable reference: {0}", ex.Name)
      End Try
      Return text
   End Function

#End Region

#Region " IDMap Class "

   ''' <summary>
   ''' Case-insensitive map from custom ID to Id, where 0 marks a name known without an Id.
   ''' </summary>
   Private NotInheritable Class IDMap
      Inherits Dictionary(Of String, Integer)

      Friend Sub New()
         MyBase.New(StringComparer.OrdinalIgnoreCase)
      End Sub

      ''' <summary>
      ''' Returns Nothing both for an absent key and for a key stored with Id 0, which sends the
      ''' Load* methods to their custom-ID query.
      ''' </summary>
      Friend Function GetID(customID As String) As Integer?
         Dim id As Integer = 0
         If TryGetValue(customID, id) AndAlso id <> 0 Then
            Return id
         End If
         Return Nothing
      End Function

   End Class

#End Region

#Region " IDMapMap Class "

   ''' <summary>
   ''' Two-level map from parent custom ID to IDMap, for children whose custom IDs are unique only
   ''' within their parent.
   ''' </summary>
   Private NotInheritable Class IDMapMap
      Inherits Dictionary(Of String, IDMap)

      Friend Sub New()
         MyBase.New(StringComparer.OrdinalIgnoreCase)
      End Sub

      Friend Overloads Sub Add(parentID As String, customID As String, id As Integer)
         GetIDMap(parentID)(customID) = id
      End Sub

      Friend Function Contains(parentID As String, customID As String) As Boolean
         Return GetIDMap(parentID).ContainsKey(customID)
      End Function

      Friend Function GetID(parentID As String, customID As String) As Integer?
         Return GetIDMap(parentID).GetID(customID)
      End Function

      ''' <summary>
      ''' Creates and stores an empty inner map for an unknown parent, so even Contains and GetID
      ''' add an entry for each parent they are asked about.
      ''' </summary>
      Private Function GetIDMap(parentID As String) As IDMap
         Dim map As IDMap = Nothing
         If Not TryGetValue(parentID, map) Then
            map = New IDMap
            ' MyBase.Add targets the dictionary's own two-argument Add rather than the
            ' three-argument overload above.
            MyBase.Add(parentID, map)
         End If
         Return map
      End Function

   End Class

#End Region

#Region " NameSet Class "

   Private NotInheritable Class NameSet
      Inherits HashSet(Of String)

      Friend Sub New()
         MyBase.New(StringComparer.OrdinalIgnoreCase)
      End Sub

   End Class

#End Region

#Region " NameSetMap Class "

   ''' <summary>
   ''' Per-parent sets of names, using the same create-on-lookup rule as IDMapMap.
   ''' </summary>
   Private NotInheritable Class NameSetMap
      Inherits Dictionary(Of String, NameSet)

      Friend Sub New()
         MyBase.New(StringComparer.OrdinalIgnoreCase)
      End Sub

      Friend Overloads Sub Add(parentID As String, name As String)
         GetNameSet(parentID).Add(name)
      End Sub

      Friend Function Contains(parentID As String, name As String) As Boolean
         Return GetNameSet(parentID).Contains(name)
      End Function

      ''' <summary>
      ''' Like GetIDMap, adds an empty set for an unknown parent even when only called from
      ''' Contains.
      ''' </summary>
      Private Function GetNameSet(parentID As String) As NameSet
         Dim [set] As NameSet = Nothing
         If Not TryGetValue(parentID, [set]) Then
            [set] = New NameSet
            MyBase.Add(parentID, [set])
         End If
         Return [set]
      End Function

   End Class

#End Region

End Class

End Namespace
