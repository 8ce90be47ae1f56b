' Resolves "ext" data tags into values about extension columns, their selection-list items and the
' extension rows stored for an entity. GetData picks the branch: with no entity on the path it
' returns column definition info; otherwise it splits the path value into a Target of extension,
' column and item ids and returns either row metadata (no column given) or the cell value,
' converted according to the column's class. Each branch reads further path keys through HasNext
' and GetNextKey, so how much of the path is used depends on the branch taken. For entity columns
' it swaps the path's entity and hands the rest of the path to EntityHandler.
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports Sydatra.Data.Entities
Imports System.Text

Namespace Handlers

	''' <summary>
	''' Gets information about Extension Objects
	''' </summary>
	''' <remarks>
	''' Syntax:
	''' [ext(columnID).?] For column information
	''' [ext(extensionID:columnID).?] For column information
	''' [ext(extensionID:columnID:itemID).?] For column information
	'''	[ext.?] For data values
	''' </remarks>
	Partial Friend NotInheritable Class ExtensionHandler
		Inherits DataTagHandler(Of ExtensionHandler)

#Region " Target Exensions "

		''' <summary>
		''' The Target Extension(s) and Column
		''' </summary>
		Private NotInheritable Class Target
			''' <summary>
			''' The three ids parsed from the path value; each is trimmed and stored as Nothing when
			''' empty or absent, so later code can test them against Nothing.
			''' </summary>
			Friend ExtID As String
			Friend ColID As String
			Friend ItemID As String

			Friend Sub New(ByVal path As DataTagPath)
				' A blank value is rejected before splitting, so strIDs below always has at least
				' one element.
				If String.IsNullOrWhiteSpace(path.Value) = True Then
					Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Extension ID must be specified!")
				End If

				' Splits on ':' into up to three parts, e.g. "5:12:3" gives ExtID "5", ColID "12",
				' ItemID "3"; "5" alone leaves ColID and ItemID Nothing; " :12" gives ExtID
				' Nothing; any part beyond the third is ignored.
				Dim strIDs() As String = path.Value.Split(CType(":", Char))

				'Extension ID
				ExtID = strIDs(0).Trim()
				If ExtID.Length = 0 Then
					ExtID = Nothing
				End If

				If strIDs.Length > 1 Then
					'Column ID
					ColID = strIDs(1).Trim()
					If ColID.Length = 0 Then
						ColID = Nothing
					End If

					If strIDs.Length > 2 Then
						'ListItem ID
						ItemID = strIDs(2).Trim()
						If ItemID.Length = 0 Then
							ItemID = Nothing
						End If
					End If
				End If
			End Sub
		End Class

#End Region

#Region " Properties "

		''' <summary>
		''' The single key this handler answers to; GetData also reuses it when it rewrites a "$"
		''' key.
		''' </summary>
		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return New String() {"ext"}
			End Get
		End Property

#End Region

#Region " Get Data "

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
			' Column definition info reads no cell data, so it is the only branch that works
			' without an entity.
			If path.Entity Is Nothing Then
				'No Entity specified, get Column Info
				Return GetColumnInfo(path)
			End If
			' Rewrites the path so the Target built next parses the following URL segment as the
			' extension ids.
			If path.Key = "$" Then
				'Inline ID that would have become the Entity
				path.Key = Keys.First()
				path.Value = path.URL.GetNext()
			End If

			'ext.xxx - no column specified, get metadat for the ext-data
			Dim target As New Target(path)
			' An extension id with no column selects the extension row itself; with a column, the
			' cell value is returned.
			If target.ColID Is Nothing Then
				Return GetExtensionMetaData(path, target)
			End If

			Return GetColumnData(path, target)
		End Function

#Region " Column Info "

		Private Function GetColumnInfo(ByVal path As DataTagPath) As Object
			Dim target As New Target(path)
			' GetColumn throws unless both extension and column ids are present, so column info
			' needs at least "ext:col".
			Dim col As ExtensionColumn = GetColumn(path, target)
			' A third id switches to info about that list item; GetListItem throws if the column
			' is not a list column.
			If String.IsNullOrWhiteSpace(target.ItemID) = False Then
				Dim item As SelectionListItem = GetListItem(path, col, target.ItemID)
				Return GetListItemInfo(path, item)
			End If

			' With no further key, the column's name is the default output.
			If path.HasNext() = False Then
				Return col.Name
			End If

			Select Case path.GetNextKey()
				Case "id"
					Return col.Id
				Case "customid", "cid"
					Return col.CustomId
				Case "name"
					Return col.Name
				Case "description", "desc"
					Return col.Description
				Case "icon"
					Return col.ColumnType.Icon
				Case "tooltip", "tip"
					Return col.Tooltip
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

#End Region

#Region " Column Data "

		Private Function GetColumnData(ByVal path As DataTagPath, ByVal target As Target) As Object
			Dim col As ExtensionColumn = GetColumn(path, target)
			' The cell is read for the current entity id and row id, then dispatched by the exact
			' ColumnClass string; any class not listed throws NotSupportedException.
			Dim cellData As Object = path.Session.GetObject(col, path.Entity.Id, path.RowID)

			Select Case col.ColumnClass
				Case "DateTimeColumn"
					Return GetDateTime(path, col, cellData)

				Case "DecimalColumn"
					Return GetDecimal(path, col, cellData)

				Case "Int32Column"
					Return GetInt32(path, col, cellData)

				Case "Int64Column"
					Return GetInt64(path, col, cellData)

				Case "StringColumn"
					Return CStr(cellData)

				Case "BooleanColumn"
					Return GetBoolean(path, col, cellData)

				Case "SingleSelectListColumn"
					Return GetSSLData(path, cellData, col, target.ItemID)

				Case "MultiSelectListColumn"
					Return GetMSLData(path, cellData, col, target.ItemID)

				Case "EntityColumn"
					Return GetEntityData(path, cellData)

				Case "UserColumn"
					Return GetUserData(path, cellData)

				Case Else
					Throw New NotSupportedException(String.Format("Unsupported Column Type: {0}", col.ColumnClass))

			End Select
		End Function

		''' <summary>
		''' A missing cell gives Nothing. With a format on the URL, an explicit pattern is applied
		''' through ToString; a format with no pattern falls back to the column's own FormatValue;
		''' with no format, the typed value is returned unchanged. GetDecimal, GetInt32 and GetInt64
		''' follow the same shape.
		''' </summary>
		Private Function GetDateTime(ByVal path As DataTagPath, ByVal col As ExtensionColumn, ByVal obj As Object) As Object
			If obj Is Nothing Then
				Return Nothing

			End If
			Dim datOutput As Date = DirectCast(obj, Date)
			If path.URL.HasFormat() = True Then
				Dim strPattern As String = path.URL.Format()
				If strPattern IsNot Nothing Then
					Return datOutput.ToString(strPattern)
				End If
				' The column is cast to Formattable here, so a column class that does not
				' implement it raises InvalidCastException.
				Return DirectCast(col, Formattable).FormatValue(datOutput)
			End If
			Return datOutput
		End Function

		Private Function GetDecimal(ByVal path As DataTagPath, ByVal col As ExtensionColumn, ByVal obj As Object) As Object
			If obj Is Nothing Then
				Return Nothing

			End If
			Dim decOutput As Decimal = DirectCast(obj, Decimal)
			If path.URL.HasFormat() = True Then
				Dim strPattern As String = path.URL.Format()
				If strPattern IsNot Nothing Then
					Return decOutput.ToString(strPattern)
				End If
				Return DirectCast(col, Formattable).FormatValue(decOutput)
			End If
			Return decOutput
		End Function

		Private Function GetInt32(ByVal path As DataTagPath, ByVal col As ExtensionColumn, ByVal obj As Object) As Object
			If obj Is Nothing Then
				Return Nothing

			End If
			Dim intOutput As Integer = DirectCast(obj, Integer)
			If path.URL.HasFormat() = True Then
				Dim strPattern As String = path.URL.Format()
				If strPattern IsNot Nothing Then
					Return intOutput.ToString(strPattern)
				End If
				Return DirectCast(col, Formattable).FormatValue(intOutput)
			End If
			Return intOutput
		End Function

		Private Function GetInt64(ByVal path As DataTagPath, ByVal col As ExtensionColumn, ByVal obj As Object) As Object
			If obj Is Nothing Then
				Return Nothing

			End If
			Dim longOutput As Long = DirectCast(obj, Long)
			If path.URL.HasFormat() = True Then
				Dim strPattern As String = path.URL.Format()
				If strPattern IsNot Nothing Then
					Return longOutput.ToString(strPattern)
				End If
				Return DirectCast(col, Formattable).FormatValue(longOutput)
			End If
			Return longOutput
		End Function

		Private Function GetBoolean(ByVal path As DataTagPath, ByVal col As ExtensionColumn, ByVal obj As Object) As Object
			If obj Is Nothing Then
				' A missing cell is rendered as false rather than Nothing.
				Return FormatBoolean(path, False, "Yes,No")
			End If
			Dim booOutput As Boolean = DirectCast(obj, Boolean)
			If path.HasNext() = False Then
				'Single Value: show icon, unless false & an else is specified
				Return FormatBoolean(path, booOutput, "Yes,No")
			End If

			Dim boolCol As BooleanColumn = DirectCast(col, BooleanColumn)
			' "icon" and "label" return the column's icon or label only when the value is true;
			' when it is false they leave the Select and fall through to the "else" parameter
			' below.
			Select Case path.GetNextKey()
				Case "icon"
					If booOutput = True Then
						Return boolCol.Icon()
					End If

				Case "label"
					If booOutput = True Then
						Return boolCol.Label()
					End If

				Case "value"
					Return FormatBoolean(path, booOutput, "Yes,No")

				Case Else
					Throw UnknownKey(path)

			End Select
			' Reached only for a false value with "icon" or "label"; it returns whatever the URL's
			' "else" parameter holds.
			Return path.URL.Parameter("else")
		End Function

		''' <summary>
		''' Has two modes. With an item id, it answers whether that item is the selected one; e.g. a
		''' cell holding 7 and an item whose Id is 7 gives true. Without an item id, it reports info
		''' about the selected item.
		''' </summary>
		Private Function GetSSLData(ByVal path As DataTagPath, ByVal obj As Object, ByVal col As ExtensionColumn, ByVal itemID As String) As Object
			Dim intValue As Integer? = Nothing

			If obj IsNot Nothing Then
				intValue = CInt(obj)
			End If
			Dim item As SelectionListItem = Nothing

			If String.IsNullOrWhiteSpace(itemID) = False Then
				'Single List Item - Is the selected item this one?
				item = GetListItem(path, col, itemID)
				If intValue Is Nothing Then
					Return FormatBoolean(path, False, "Yes,No")
				End If
				Return FormatBoolean(path, intValue.Value = item.Id, "Yes,No")
			End If

			If intValue IsNot Nothing Then
				'Output Selection's information
				item = SelectionListItem.Load(intValue.Value)
			End If
			' When the cell is empty, item stays Nothing, so GetListItemInfo returns Nothing for
			' every key except "any", which yields false.
			Return GetListItemInfo(path, item)
		End Function

		Private Function GetMSLData(ByVal path As DataTagPath, ByVal obj As Object, ByVal col As ExtensionColumn, ByVal itemID As String) As Object
			' The cell holds the ids of the selected items, or Nothing when none is selected.
			Dim selected As IList(Of Integer) = DirectCast(obj, IList(Of Integer))

			If String.IsNullOrWhiteSpace(itemID) = False Then
				'Single List Item - Is this item one of the selected?
				Dim item As SelectionListItem = GetListItem(path, col, itemID)
				Return FormatBoolean(path, selected IsNot Nothing AndAlso selected.Contains(item.Id), "Yes,No")
			End If

			' An empty selection becomes an empty list, so the output is "" for the list keys and
			' false for "any".
			Return GetMSLItems(path, If(selected, New List(Of Integer)))
		End Function

		Private Function GetMSLItems(ByVal path As DataTagPath, ByVal selected As IList(Of Integer)) As Object
			' Defaults to joining labels when no key follows.
			Dim strInfo As String = "labels"
			If path.HasNext() = True Then
				strInfo = path.GetNextKey()
			End If

			If strInfo = "any" Then
				If selected Is Nothing Then
					Return FormatBoolean(path, False, "Yes,No")
				End If
				Return FormatBoolean(path, selected.Count > 0, "Yes,No")
			End If

			Dim strOutput As New StringBuilder
			' Items are joined with the "sep" parameter (default ",") plus a space, e.g. labels
			' "Red" and "Blue" give "Red, Blue".
			Dim strSeparator As String = path.URL.Parameter("sep", ",")

			For Each intID As Integer In selected
				Dim item As SelectionListItem = SelectionListItem.Load(intID)
				' Ids that no longer load are skipped; because the separator check uses the
				' builder length, skipping adds no stray separator.
				If item Is Nothing Then
					Continue For

				End If
				If strOutput.Length > 0 Then
					strOutput.Append(strSeparator).Append(" ")
				End If

				' The key is checked inside the loop, so an unknown key throws only once at least
				' one item loads; with no items it returns "".
				Select Case strInfo
					Case "customids", "cids"
						strOutput.Append(item.CustomId)

					Case "labels"
						strOutput.Append(item.Label)

					Case "values"
						strOutput.Append(GetListItemValue(path, item))

					Case Else
						Throw UnknownKey(path)

				End Select
			Next

			Return strOutput.ToString()
		End Function

		Private Function GetListItem(ByVal path As DataTagPath, ByVal col As ExtensionColumn, ByVal itemID As String) As SelectionListItem
			' TryCast turns a non-list column into a DataTagException instead of an
			' InvalidCastException.
			Dim listCol As ListColumn = TryCast(col, ListColumn)
			If listCol Is Nothing Then
				Throw New DataTagException(DataTagError.InvalidObjectID, path.URL, "'{0}' must be a List Column!", path.Value)
			End If

			' The lookup is scoped to the column's selection list; a missing item throws rather
			' than returning Nothing.
			Dim item As SelectionListItem = SelectionListItem.Load(listCol.SelectionList.Id, itemID)
			If item Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "List Item '{0}' not found!", itemID)
			End If
			Return item
		End Function

		Private Function GetListItemInfo(ByVal path As DataTagPath, ByVal item As SelectionListItem) As Object
			Dim strInfo As String = "label"
			If path.HasNext() = True Then
				strInfo = path.GetNextKey()
			End If
			' "any" is handled before the null check so it can report whether a selection exists;
			' other keys return Nothing for a missing item.
			If String.Equals(strInfo, "any") Then
				Return FormatBoolean(path, item IsNot Nothing, "Yes,No")
			End If
			If item Is Nothing Then
				Return Nothing

			End If

			Select Case strInfo
				Case "id"
					Return item.Id

				Case "customid", "cid"
					Return item.CustomId

				Case "icon"
					Return item.Icon

				Case "label"
					Return item.Label

				Case "value"
					Return GetListItemValue(path, item)

				Case Else
					Throw UnknownKey(path)

			End Select
		End Function

		''' <summary>
		''' Returns the SelectionListItem's value, formatted specified number formats in the URL
		''' </summary>
		Private Function GetListItemValue(ByVal path As DataTagPath, ByVal item As SelectionListItem) As Object
			' Converts the item's stored value by the list's data type and applies the URL pattern
			' when a format is present; there is no column-level fallback here as there is for
			' cell values.
			Select Case item.SelectionList.DataType
				Case SelectionListDataType.[Date]
					If path.URL.HasFormat() = True Then
						Dim strPattern As String = path.URL.Format()
						Return CDate(item.Value).ToString(strPattern)
					End If
					Return CDate(item.Value)

				Case SelectionListDataType.[Decimal]
					If path.URL.HasFormat() = True Then
						Dim strPattern As String = path.URL.Format()
						Return CDec(item.Value).ToString(strPattern)
					End If
					Return CDec(item.Value)

				Case SelectionListDataType.Int32
					If path.URL.HasFormat() = True Then
						Dim strPattern As String = path.URL.Format()
						Return CInt(item.Value).ToString(strPattern)
					End If
					Return CInt(item.Value)

				Case SelectionListDataType.Int64
					If path.URL.HasFormat() = True Then
						Dim strPattern As String = path.URL.Format()
						Return CLng(item.Value).ToString(strPattern)
					End If
					Return CLng(item.Value)

				Case Else
					Return item.Value

			End Select

		End Function

		Private Function GetEntityData(ByVal path As DataTagPath, ByVal obj As Object) As Object
			If obj Is Nothing Then
				Return Nothing

			End If
			' The cell holds the entity id; it is first loaded with depth 0.
			Dim intID As Integer = CInt(obj)

			'Load the Entity
			Dim ent As EntityBase = path.Session.GetCachedEntity(intID, 0)
			If ent Is Nothing Then
				Return Nothing

			End If

			'Change the Root Path's Entity from the Extension to the Entity
			If path.HasNext() = True Then
				'Check for ~ or $ to change root entity
				Select Case path.PeekNextKey
					' A leading "ent", "~" or "$" key is consumed, and the path moves on to it;
					' its custom id, or else a positive depth, reloads the entity. Either reload
					' returns Nothing when nothing is found.
					Case "ent", "~", "$"
						path = path.GetNext()
						If path.CustomID IsNot Nothing Then
							ent = path.Session.GetCachedEntity(intID, path.CustomID)
							If ent Is Nothing Then
								Return Nothing

							End If
						ElseIf path.Depth > 0 Then
							ent = path.Session.GetCachedEntity(intID, path.Depth)
							If ent Is Nothing Then
								Return Nothing

							End If
						End If
				End Select
			End If
			'Set the new Entity & return the EntityData for the new Entity
			path.Entity = ent
			' The rest of the path is resolved by the shared EntityHandler instance against the
			' newly set entity.
			Return DataTagHandler(Of EntityHandler).Instance.GetData(path)
		End Function

		Private Overloads Function GetUserData(ByVal path As DataTagPath, ByVal obj As Object) As Object
			If obj Is Nothing Then
				Return Nothing

			End If
			' The cell holds a user id; the loaded user goes to the GetUserData overload that
			' takes a User.
			Dim usr As User = User.Load(CInt(obj))
			Return GetUserData(path, usr)
		End Function

#End Region

#Region " Get Objects "

		''' <summary>
		''' Gets the Column specified by the Target
		''' </summary>
		''' <param name="path">The DataTagPath</param>
		''' <param name="target">The Target</param>
		Private Function GetColumn(ByVal path As DataTagPath, ByVal target As Target) As ExtensionColumn
			' ExtID is already Nothing when empty (see Target), but ColID is checked for
			' whitespace as well.
			If target.ExtID Is Nothing Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Extension ID must be specified!")
			End If
			If String.IsNullOrWhiteSpace(target.ColID) = True Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Extension Column ID must be specified!")
			End If

			' Columns are resolved through the session cache by extension and column id; a miss
			' throws with both ids in the message.
			Dim col As ExtensionColumn = path.Session.GetCachedColumn(target.ExtID, target.ColID)
			If col Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Extension Column '{0}:{1}' not found!", target.ExtID, target.ColID)
			End If
			Return col
		End Function

		''' <summary>
		''' Gets the Extension specified by the Target
		''' </summary>
		''' <param name="path">The DataTagPath</param>
		''' <param name="target">The Target</param>
		Private Function GetExtension(ByVal path As DataTagPath, ByVal target As Target) As Extension
			If target.ExtID Is Nothing Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Extension ID must be specified!")
			End If
			' Looked up through the session cache; a miss throws instead of returning Nothing.
			Dim ext As Extension = path.Session.GetCachedExtension(target.ExtID)
			If ext Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Extension '{0}' not found!", target.ExtID)
			End If
			Return ext
		End Function

#End Region

#Region " Ext Meta Data "

		Private Function GetExtensionMetaData(ByVal path As DataTagPath, ByVal target As Target) As Object
			Dim ext As Extension = GetExtension(path, target)
			' Loads the extension row for the current entity and row id; with no further key the
			' row id is returned, the same as "id".
			Dim metaObj As ExtensionDAO = path.Session.GetDAO(ext, path.Entity.Id, path.RowID)
			If path.HasNext() = False Then
				Return metaObj.RowID
			End If

			Select Case path.GetNextKey()
				Case "id"
					Return metaObj.RowID

				' Date keys are formatted through FormatDate and user keys go to GetUserData, so
				' the URL's format and the user sub-keys apply to them.
				Case "created.date", "crdate", "crd"
					Return FormatDate(path, metaObj.CreatedDate)

				Case "created.user", "cruser", "cru"
					Return GetUserData(path, metaObj.CreatedBy)

				Case "changed.date", "chdate", "chd"
					Return FormatDate(path, metaObj.ChangedDate)

				Case "changed.user", "chuser", "chu"
					Return GetUserData(path, metaObj.ChangedBy)

				Case Else
					Throw UnknownKey(path)

			End Select
		End Function

#End Region

#End Region

	End Class

End Namespace
