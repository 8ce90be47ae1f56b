Imports System.Linq
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Entities


Friend NotInheritable Class DataCache
	
	''' <summary>
	''' Maps entity name to loader for that entity
	''' </summary>
	Private ReadOnly EntityLoaders As New Dictionary(Of String, Loaders.EntityLoader)(StringComparer.OrdinalIgnoreCase)
	
	''' <summary>
	''' Counts how many times each entity name has been added through AddEntity; a name never added
	''' counts as 0.
	''' </summary>
	Private ReadOnly EntityNames As New Dictionary(Of String, Int32)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Type recorded for each entity name; the first AddEntity call for a name fixes it, and later
	''' types are ignored.
	''' </summary>
	Private ReadOnly EntityTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
	
	''' <summary>
	''' Extension custom ID to database ID, with 0 for an extension known only by custom ID.
	''' </summary>
	Private ReadOnly ExtensionMap As New IDMap
	''' <summary>
	''' Table names and per-extension column names, both compared without regard to case.
	''' </summary>
	Private ReadOnly TableNames As New NameSet
	''' <summary>
	''' Extension custom ID, then column custom ID, to column ID; the ID is 0 while the column's ID
	''' is not yet known.
	''' </summary>
	Private ReadOnly ColumnMap As New IDMapMap
	Private ReadOnly ColumnNames As New NameSetMap
	
	Private ReadOnly ListMap As New IDMap
	Private ReadOnly ListItemMap As New IDMapMap
	''' <summary>
	''' Per list Id, the item custom ID to item Id maps built by GetListItemMap.
	''' </summary>
	Private ReadOnly ListItemMaps As New Dictionary(Of Int32, Dictionary(Of String, Int32))

	''' <summary>
	''' Filled lazily from TagCache on the first AddTag or GetTags call.
	''' </summary>
	Private Tags As TagSet
	
	Private ReadOnly GroupMap As New Dictionary(Of String, Int32)(StringComparer.OrdinalIgnoreCase)
	Private ReadOnly UserMap As New Dictionary(Of String, Int32)(StringComparer.OrdinalIgnoreCase)
	
	''' <summary>
	''' Holds the variables from AddVariable; the pattern matches references written as a dollar
	''' sign followed by a letter and then letters or digits, such as $Region2.
	''' </summary>
	Private ReadOnly Variables As New PropertyExpander("\$([A-Za-z][A-Za-z0-9]*)", False)
	
	Public Sub New()
	End Sub
	
	Friend Sub AddEntity(name As String, type As String)
		' Example: adding the same name three times leaves its count at 3, whatever types were
		' passed.
		Dim value As Int32 = 0
		EntityNames.TryGetValue(name, value)
		EntityNames.Item(name) = value + 1
		If Not EntityTypes.ContainsKey(name) Then EntityTypes.Item(name) = type
	End Sub
	
	Friend Function GetEntityCountByName(name As String) As Int32
		Dim value As Int32 = 0
		EntityNames.TryGetValue(name, value)
		Return value
	End Function
	
	Private Function GetEntityType(name As String) As String
		Dim value As String = Nothing
		EntityTypes.TryGetValue(name, value)
		Return value
	End Function
	
	Friend Function GetEntityByRef(ref As Loaders.EntRef) As EntityBase
		' A reference with an explicit Id bypasses the loaders; otherwise the loader for the
		' reference's type looks the entity up by name.
		If ref.Id.HasValue Then Return Core.EntityBase.Load(ref.Id.Value)
		Return GetEntityLoader(ref).GetEntity(ref.Name)
	End Function
	
	Friend Sub AddEntityLoader(loader As Loaders.EntityLoader)
		' The first loader registered for a target name is kept; later loaders with the same name
		' are ignored.
		If Not EntityLoaders.ContainsKey(loader.TargetName) Then EntityLoaders(loader.TargetName) = loader
	End Sub
	
	Friend Function GetEntityLoader(ref As Loaders.EntRef) As Loaders.EntityLoader
		' When the reference carries no type, the type first recorded for its name by AddEntity is
		' assigned to it and used.
		If ref.Type Is Nothing Then ref.Type = GetEntityType(ref.Name)
		Return GetEntityLoaderByType(ref.Type)
	End Function
	
	Friend Function GetEntityLoaderByType(type As String) As Loaders.EntityLoader
		Dim value As Loaders.EntityLoader = Nothing
		EntityLoaders.TryGetValue(type, value)
		Return value
	End Function
	
	Friend Sub AddExtension(ext As Extension)
		ExtensionMap(ext.CustomId) = ext.Id
	End Sub
	
	Friend Sub AddExtension(extCID As String)
		' Marks a custom ID as known before it exists in the database; the 0 makes IsExtension
		' true while LoadExtension still queries by custom ID.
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
	
	Friend Function LoadExtension(extCID As String) As Extension
		Dim result As Extension = Nothing
		' GetID yields Nothing both for an unseen custom ID and for a 0 placeholder, so either
		' case falls through to the lookup by custom ID, and a hit replaces the placeholder with
		' the real Id.
		Dim extID = ExtensionMap.GetID(extCID)
		If extID.HasValue Then
			result = Extension.Load(extID.Value)
		Else
			result = ElementWithCustomId(Of Extension, Int32).Load(extCID)
			If result IsNot Nothing Then AddExtension(result)
		End If
		Return result
	End Function
	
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

	Friend Function LoadColumn(extCID As String, colCID As String) As ExtensionColumn
		Dim result As ExtensionColumn = Nothing
		' Same two-step lookup as LoadExtension, keyed by extension and column custom IDs; a found
		' column is recorded under its own extension's custom ID.
		Dim colID = ColumnMap.GetID(extCID, colCID)
		If colID.HasValue Then
			result = ExtensionColumn.Load(colID.Value)
		Else
			result = ExtensionColumn.Load(extCID, colCID)
			If result IsNot Nothing Then AddColumn(result)
		End If
		Return result
	End Function
	
	Friend Sub AddList(list As SelectionList)
		ListMap(list.CustomId) = list.Id
	End Sub
	
	Friend Sub AddList(listCID As String)
		ListMap(listCID) = 0
	End Sub
	
	Friend Function IsList(listCID As String) As Boolean
		Return ListMap.ContainsKey(listCID)
	End Function
	
	Friend Function LoadList(listCID As String) As SelectionList
		Dim result As SelectionList = Nothing
		' Same lookup order as LoadExtension: the cached Id if nonzero, otherwise a query by
		' custom ID that caches its result.
		Dim listID = ListMap.GetID(listCID)
		If listID.HasValue Then
			result = SelectionList.Load(listID.Value)
		Else
			result = ElementWithCustomId(Of SelectionList, Int32).Load(listCID)
			If result IsNot Nothing Then AddList(result)
		End If
		Return result
	End Function
	
	Friend Sub AddListItem(item As SelectionListItem)
		ListItemMap.Add(item.SelectionList.CustomId, item.CustomId, item.Id)
	End Sub
	
	Friend Sub AddListItem(listCID As String, itemCID As String)
		ListItemMap.Add(listCID, itemCID, 0)
	End Sub
	
	Friend Function IsListItem(listCID As String, itemCID As String) As Boolean
		Return If(ListItemMap.Contains(listCID, itemCID), True, False)
	End Function
	
	Friend Function LoadListItem(listCID As String, itemCID As String) As SelectionListItem
		Dim result As SelectionListItem = Nothing
		' A found item is recorded under its own list's custom ID.
		Dim itemID = ListItemMap.GetID(listCID, itemCID)
		If itemID.HasValue Then
			result = SelectionListItem.Load(itemID.Value)
		Else
			result = SelectionListItem.Load(listCID, itemCID)
			If result IsNot Nothing Then AddListItem(result)
		End If
		Return result
	End Function
	
	Friend Function GetListItemMap(lst As SelectionList) As Dictionary(Of String, Int32)
		Dim result As Dictionary(Of String, Int32) = Nothing
		' Built once per list Id and then reused, so items added to the list afterwards are not in
		' the returned map.
		If Not ListItemMaps.TryGetValue(lst.Id, result) Then
			result = New Dictionary(Of String, Int32)(StringComparer.OrdinalIgnoreCase)
			For Each itm In lst.Items
				' Items with blank custom IDs are left out; if two items share a custom ID,
				' ignoring case, the later one in Items wins.
				If Not String.IsNullOrWhiteSpace(itm.CustomId) Then result(itm.CustomId) = itm.Id
			Next
			ListItemMaps(lst.Id) = result
		End If
		Return result
	End Function
	
	Friend Sub AddTag(name As String)
		InitTags()
		Tags.Add(name)
	End Sub
	
	Friend Function GetTags() As TagSet
		InitTags()
		Return Tags
	End Function
	
	Private Sub InitTags()
		If Tags Is Nothing Then Tags = TagCache.GetTags()
	End Sub
	
	Friend Sub AddGroup(grp As Group)
		GroupMap(grp.Name) = grp.Id
	End Sub
	
	Friend Sub AddGroupName(name As String)
		GroupMap(name) = 0
	End Sub
	
	Friend Function GetGroup(name As String) As Group
		Dim result As Group = Nothing
		Dim groupID As Int32 = 0
		' A 0 entry only means the name was declared, so it still triggers a lookup by name, and a
		' found group's Id replaces it.
		If GroupMap.TryGetValue(name, groupID) AndAlso groupID <> 0 Then
			result = Group.Load(groupID)
		Else
			result = Group.LoadByName(name)
			If result IsNot Nothing Then GroupMap(name) = result.Id
		End If
		Return result
	End Function
	
	Friend Function IsGroup(name As String) As Boolean
		' Any entry, including a 0 placeholder, counts as a group; only unknown names cost a
		' database lookup.
		Return If(GroupMap.ContainsKey(name), True, GetGroup(name) IsNot Nothing)
	End Function
	
	Friend Sub AddUser(usr As User)
		UserMap(usr.Name) = usr.Id
	End Sub
	
	Friend Sub AddUserName(name As String)
		UserMap(name) = 0
	End Sub
	
	Friend Function GetUser(name As String) As User
		Dim result As User = Nothing
		Dim userID As Int32 = 0
		If UserMap.TryGetValue(name, userID) AndAlso userID <> 0 Then
			result = User.Load(userID)
		Else
			result = User.LoadByName(name)
			If result IsNot Nothing Then UserMap(name) = result.Id
		End If
		Return result
	End Function
	
	Friend Function GetUserID(name As String) As Int32
		Dim userID As Int32 = 0
		' Returns a cached nonzero ID directly; otherwise GetUser looks the user up by name and
		' caches its Id.
		If UserMap.TryGetValue(name, userID) AndAlso userID <> 0 Then Return userID
		Return GetUser(name).Id
	End Function
	
	Friend Function IsUser(name As String) As Boolean
		' As with IsGroup, a declared name counts without a lookup.
		Return If(UserMap.ContainsKey(name), True, GetUser(name) IsNot Nothing)
	End Function
	
	Friend Function AddVariable(name As String, value As String) As Boolean
		' The first definition of a name is kept; a repeated definition returns False and leaves
		' the value unchanged.
		If Variables.IsDefined(name) Then Return False
		Variables.Define(name, value)
		Return True
	End Function
	
	Friend Function ReplaceVariables(text As String, loader As DataLoader, row As Int32, col As Int32) As String
		Try
			Return Variables.Expand(text)
		Catch ex As PropertyExpander.CircularReference
			loader.AddError(row, col, "Circular variable reference: {0}", ex.Name)
		Catch ex As PropertyExpander.UndefinedProperty
			loader.AddError(row, col, "Undefined variable reference: {0}", ex.Name)
		End Try
		Return text
	End Function
	
	''' <summary>
	''' Case-insensitive map from custom ID to database ID, in which 0 marks an entry known only by
	''' custom ID.
	''' </summary>
	Private NotInheritable Class IDMap
		Inherits Dictionary(Of String, Int32)
		
		Friend Sub New()
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub
		
		Friend Function GetID(customID As String) As Int32?
			Dim value As Int32 = 0
			' Example: an entry of 0 and a missing key both return Nothing, while an entry of 17
			' returns 17.
			If TryGetValue(customID, value) AndAlso value <> 0 Then Return value
			Return Nothing
		End Function
	End Class
	
	''' <summary>
	''' Two-level map keyed by a parent custom ID and then a child custom ID, both case-insensitive.
	''' </summary>
	Private NotInheritable Class IDMapMap
		Inherits Dictionary(Of String, IDMap)
		
		Friend Sub New()
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub
		
		Friend Overloads Sub Add(parentID As String, customID As String, id As Int32)
			GetIDMap(parentID).Item(customID) = id
		End Sub
		
		Friend Function Contains(parentID As String, customID As String) As Boolean
			Return GetIDMap(parentID).ContainsKey(customID)
		End Function
		
		Friend Function GetID(parentID As String, customID As String) As Int32?
			Return GetIDMap(parentID).GetID(customID)
		End Function
		
		Private Function GetIDMap(parentID As String) As IDMap
			Dim result As IDMap = Nothing
			' Creates an empty inner map on first use, so Contains and GetID also add an entry for
			' an unseen parent.
			If Not TryGetValue(parentID, result) Then
				result = New IDMap
				MyBase.Add(parentID, result)
			End If
			Return result
		End Function
	End Class
	
	Private NotInheritable Class NameSet
		Inherits HashSet(Of String)
		
		Friend Sub New()
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub
	End Class
	
	''' <summary>
	''' Per-parent case-insensitive name sets, with the inner sets created on demand as in IDMapMap.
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
		
		Private Function GetNameSet(parentID As String) As NameSet
			Dim result As NameSet = Nothing
			If Not TryGetValue(parentID, result) Then
				result = New NameSet
				MyBase.Add(parentID, result)
			End If
			Return result
		End Function
	End Class
End Class
