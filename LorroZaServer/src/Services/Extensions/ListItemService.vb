' Adds, edits, lists, reorders and deletes the items of selection lists, turning stored items into
' data transfer objects and back. Every write first checks the incoming data (required fields,
' lengths, custom ID pattern), then checks the value against the data type of the owning list and,
' for dates, rewrites it into a standard form. Writes run inside a session and a transaction.
' After a change they clear the table and palette caches of every extension that uses the list, so
' that later reads pick up the new items.
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Extensions.Cache
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Extensions
Imports PD = LorroZa.Core
Imports SYS = System

Namespace Services.Extensions
Friend NotInheritable Class ListItemService
    Inherits ServiceHost(Of ISelectionListItemService, ListItemService)
    Implements ISelectionListItemService


#Region " Service Operations "


    ''' <summary>
    ''' Adds a <see cref="ISelectionListItem">selection list item</see> to the database.
    ''' </summary>
    ''' <param name="src">The selection list item data transfer object.</param>
    <ServiceOperation()>
    Friend Function AddListItem(src As SelectionListItemDTO) As ServiceResponse(Of Integer?) _
    Implements ISelectionListItemService.AddListItem

        ' Runs before any session or transaction opens, so bad input fails without touching the
        ' database; it also trims src.Value in place, so later steps see the trimmed text.
        Validate(src)
        CoreTransaction.Commit()
        Using session As New CoreSession()
            Dim newItem As SelectionListItem
            Dim listUpdated As Boolean = False

            ' - create new item in selection list
            Using transaction As New CoreTransaction()
            Try
                ' Throws ListNotFound when the list ID matches no list, before any item is
                ' created.
                Dim selectionList As SelectionList = GetList(src.ListID)

                ' src.Value is passed ByRef, so for a date list the stored value is the normalized
                ' short date rather than the text the caller sent.
                Validate(selectionList, src.Value)
                newItem = New SelectionListItem(src.Label, src.Value, src.Icon)
                newItem.IsDisabled = src.IsDisabled
                ' The return value decides whether the extension views are rebuilt below; when it
                ' is False, views are left alone but caches are still cleared.
                listUpdated = selectionList.Items.Add(newItem)

                ' The custom ID uniqueness check runs after the item was added, so a duplicate
                ' throws into the Catch below and the rollback discards the added item too.
                If newItem.SetCustomId(src.CustomID, True) = False Then
                    Throw New ServiceException(ISelectionListItemService.Error.DuplicateCustomID, My.Resources.LIST_ITEM_CUSTOM_ID_NOT_UNIQUE, src.CustomID)
                End If

                ' - update MultiSelectListColumns of selection list
                If listUpdated = True Then
                    ' - if list updated update view
                    For Each extID In MultiSelectListColumn.GetExtensionIDs(src.ListID)
                        ' Each extension with a multi-select column bound to this list gets its
                        ' view rebuilt so the new item appears there.
                        PD.Extensions.ExtensionSQL.UpdateView(extID)
                    Next
                End If

                ' Runs inside the same transaction, so a failure while clearing caches also rolls
                ' back the new item.
                ClearCaches(src.ListID)
            Catch
                ' A refused save stores nothing: under Mono the transaction's Dispose would commit it.
                CoreTransaction.Rollback()
                Throw
            End Try
            End Using

            ' - return new item id
            Return New ServiceResponse(Of Integer?)(newItem.Id)
        End Using


    End Function


    ''' <summary>
    ''' Deletes the specified list of <see cref="ISelectionListItem">selection list items</see>.
    ''' </summary>
    ''' <param name="req">The items to delete.</param>
    <ServiceOperation()>
    Friend Function DeleteListItems(req As DeleteItemsRequest) As ServiceResponse _
    Implements ISelectionListItemService.DeleteListItems

        ' A set, so each list touched by the deletion has its caches cleared only once, even when
        ' many of its items are deleted.
        Dim listIDs As New HashSet(Of Integer)
        Dim items As List(Of SelectionListItem)
        Dim itemsInUse As List(Of SelectionListItem)

        CoreTransaction.Commit()
        Using session As New CoreSession()

            ' - get selection list items
            Using transaction As New CoreTransaction()
                items = New List(Of SelectionListItem)
                itemsInUse = New List(Of SelectionListItem)

                ' - separate the items in use
                For Each itemID In req.ItemIDs
                    ' IDs that load nothing are skipped silently, so unknown or already-deleted
                    ' IDs do not fail the request.
                    Dim item As SelectionListItem = SelectionListItem.Load(itemID)

                    If item IsNot Nothing Then
                        items.Add(item)
                        listIDs.Add(item.SelectionList.Id)

                        If item.InUse() = True Then
                            itemsInUse.Add(item)
                        End If
                    End If
                Next

                ' Nothing is deleted until every item has been checked, so a missing confirmation
                ' leaves all requested items in place.
                If itemsInUse.Any Then
                    ' - confirmation id -- defend against equal list of items being modified between confirmation prompts
                    Dim sep As String = "|"
                    ' The confirmation is a hash of the in-use IDs, sorted and joined with "|".
                    ' For example, in-use items 7 and 3 give the hash of "3|7". A confirmation for
                    ' one set of items therefore fails if the set changes before the request is
                    ' sent again.
                    Dim confirmation As Integer = String.Join(sep, itemsInUse.OrderBy(Function(item) item.Id).Select(Function(item) item.Id)).GetHashCode

                    ' - verify confirmation id has been included in the request. 
                    If req.Confirmation Is Nothing OrElse req.Confirmation <> confirmation Then
                        Dim names As New StringCollection(itemsInUse.Select(Function(item) item.Label))
                        ' The exception carries the expected confirmation value and the labels of
                        ' the in-use items, so the caller can show them and send the request again
                        ' with that confirmation.
                        Throw New ServiceException(ISelectionListItemService.Error.ItemInUse, My.Resources.LIST_ITEM_IN_USE).AddTag("confirmation", confirmation).AddTag("names", names)
                    End If
                End If

                ' - delete items
                For Each item In items
                    item.Delete()
                Next

            End Using

            ' - clear table extension caches
            Using transaction As New CoreTransaction()
                ' Uses the list IDs gathered during loading, because the deleted items can no
                ' longer be asked for their list.
                For Each listID In listIDs
                    ClearCaches(listID)
                Next
            End Using

        End Using

        Return ServiceResponse.OK

    End Function


    ''' <summary>
    ''' Gets the <see cref="ISelectionListItem">selection list items</see> for the specified list.
    ''' </summary>
    ''' <param name="listID">The selection list ID.</param>
    <SessionOperation()>
    Friend Function GetListItems(listID As Integer) As ServiceResponse(Of LorroZa.Services.Extensions.SelectionListItemCollection) _
    Implements ISelectionListItemService.GetListItems

        ' Throws ListNotFound for an unknown ID. Items are returned in the order the list holds
        ' them.
        Dim list As SelectionList = GetList(listID)
        Dim items As New LorroZa.Services.Extensions.SelectionListItemCollection

        For Each item In list.Items
            items.Add(Convert(item))
        Next

        Return New ServiceResponse(Of LorroZa.Services.Extensions.SelectionListItemCollection)(items)

    End Function


    ''' <summary>
    ''' Moves the specified <see cref="ISelectionListItem">selection list items</see>
    ''' to the specified target ID.
    ''' </summary>
    ''' <param name="req">The items to move.</param>  
    <SessionOperation(CommitOnEntry:=True)>
    Friend Function MoveListItems(req As MoveItemsRequest) As ServiceResponse _
    Implements ISelectionListItemService.MoveListItems

        ' The whole reorder is delegated to the list's item collection. The session attribute
        ' commits on entry, and an unknown list throws ListNotFound.
        GetList(req.ListID).Items.Move(req.TargetID, req.ItemIDs)
        Return ServiceResponse.OK

    End Function


    ''' <summary>
    ''' Loads the specified <see cref="ISelectionListItem">selection list item</see>.
    ''' </summary>
    ''' <param name="itemID">The selection list item ID.</param>
    <SessionOperation()>
    Friend Function LoadListItem(itemID As Integer) As ServiceResponse(Of SelectionListItemDTO) _
    Implements ISelectionListItemService.LoadListItem

        ' Throws ItemNotFound when the ID matches no item.
        Dim dto As SelectionListItemDTO = Convert(GetListItem(itemID))
        Return New ServiceResponse(Of SelectionListItemDTO)(dto)

    End Function


    ''' <summary>
    ''' Saves the specified <see cref="ISelectionListItem">selection list item</see>
    ''' into the database.
    ''' </summary>
    ''' <param name="src">The selection list item data transfer object.</param>
    <ServiceOperation()>
    Friend Function SaveListItem(src As SelectionListItemDTO) As ServiceResponse _
        Implements ISelectionListItemService.SaveListItem

        ' Trims src.Value before the comparison below, so a value that differs only in surrounding
        ' whitespace does not count as a change.
        Validate(src)
        CoreTransaction.Commit()
        Using session As New CoreSession()
            Dim listItem As SelectionListItem
            Dim listUpdated As Boolean = False

            Using transaction As New CoreTransaction()

                ' - get the list item complete.
                listItem = GetListItem(src.ID.Value)
                Validate(listItem.SelectionList, src.Value)
                If listItem.SetCustomId(src.CustomID, True) = False Then
                    Throw New ServiceException(ISelectionListItemService.Error.DuplicateCustomID, My.Resources.LIST_ITEM_CUSTOM_ID_NOT_UNIQUE, src.CustomID)
                End If

                ' - update the list item
                If String.Equals(listItem.Label, src.Label) = False Then
                    listItem.Label = src.Label
                    listUpdated = True
                End If
                If String.Equals(listItem.Icon, src.Icon) = False Then
                    listItem.Icon = src.Icon
                    listUpdated = True
                End If
                If String.Equals(listItem.Value, src.Value) = False Then
                    listItem.Value = src.Value
                    listUpdated = True
                End If
                If listItem.IsDisabled <> src.IsDisabled Then
                    listItem.IsDisabled = src.IsDisabled
                    listUpdated = True
                End If

            End Using

            ' The edit transaction has already been disposed here; caches are cleared in a
            ' separate transaction only when something changed.
            If listUpdated = True Then
                ' - update the data source if the values have changed.
                Using transaction As New CoreTransaction()
                    ClearCaches(src.ListID)
                End Using
            End If

        End Using

        Return ServiceResponse.OK

    End Function


#End Region
#Region " Private Members "


    ''' <summary>
    ''' Clears cached data for one list in two places: the table cache of every extension that
    ''' refers to the list, and the palette cache of every search group that uses it. It opens its
    ''' own transaction so that it can run from callers with or without one.
    ''' </summary>
    Private Shared Sub ClearCaches(listID As Integer)

        Using New CoreTransaction

            ' - table cache
            Dim extIDs As IEnumerable(Of Integer) = SelectionList.ListExtIDs(listID)
            For Each extID As Integer In extIDs
                TableCache.Instance.Clear(extID)
            Next

            ' - palette cache
            Dim searchGroups As IEnumerable(Of SearchGroup) = SearchGroup.ListByListID(listID)
            PaletteCache.Instance.Clear(searchGroups)

        End Using

    End Sub

    ''' <summary>
    ''' Copies every item field into a new transfer object, including the list ID and whether the
    ''' item is currently in use.
    ''' </summary>
    Private Shared Function Convert(src As SelectionListItem) As SelectionListItemDTO

        Return New SelectionListItemDTO With
            {.ID = src.Id,
             .ListID = src.SelectionList.Id,
             .CustomID = src.CustomId,
             .Icon = src.Icon,
             .Label = src.Label,
             .Value = src.Value,
             .InUse = src.InUse(),
             .IsDisabled = src.IsDisabled}

    End Function

    ''' <summary>
    ''' Turns a missing item into an ItemNotFound service error, so callers never receive Nothing.
    ''' </summary>
    Private Shared Function GetListItem(itemID As Integer) As SelectionListItem

        Dim listItem As SelectionListItem = SelectionListItem.Load(itemID)

        If listItem Is Nothing Then
            Throw New ServiceException(ISelectionListItemService.Error.ItemNotFound, My.Resources.LIST_ITEM_NOT_FOUND)
        End If

        Return listItem

    End Function


    ''' <summary>
    ''' Turns a missing list into a ListNotFound service error, so callers never receive Nothing.
    ''' </summary>
    Private Shared Function GetList(listID As Integer) As SelectionList

        Dim list As SelectionList = SelectionList.Load(listID)

        If list Is Nothing Then
            Throw New ServiceException(ISelectionListItemService.Error.ListNotFound, My.Resources.LIST_NOT_FOUND)
        End If

        Return list

    End Function 

#Region " Validation "

    ''' <summary>
    ''' Checks the transfer object on its own, without the database. The custom ID and icon are
    ''' optional but limited to 50 characters, and the custom ID must also match its pattern. The
    ''' label is required and limited to 100 characters. The value is required and is trimmed in
    ''' place, so "  12 " becomes "12".
    ''' </summary>
    Private Shared Sub Validate(item As SelectionListItemDTO)

        If String.IsNullOrWhiteSpace(item.CustomID) = False Then
            If item.CustomID.Length > 50 Then
                Throw New ServiceException(ISelectionListItemService.Error.InvalidCustomID, "Custom ID must be 50 characters or less.")
            End If
            If Pattern.CustomID.IsMatch(item.CustomID) = False Then
                Throw New ServiceException(ISelectionListItemService.Error.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))
            End If
        End If

        If String.IsNullOrWhiteSpace(item.Icon) = False AndAlso item.Icon.Length > 50 Then
            Throw New ServiceException(ISelectionListItemService.Error.InvalidIcon, "Icon must be 50 characters or less.")
        End If

        If String.IsNullOrWhiteSpace(item.Label) Then
            Throw New ServiceException(ISelectionListItemService.Error.LabelRequired, "Label is required.")
        End If
        If item.Label.Length > 100 Then
            Throw New ServiceException(ISelectionListItemService.Error.InvalidLabel, "Name must be 100 characters or less.")
        End If

        If String.IsNullOrWhiteSpace(item.Value) Then
            Throw New ServiceException(ISelectionListItemService.Error.ValueRequired, "Value is required.")
        End If
        item.Value = item.Value.Trim()

    End Sub

    ''' <summary>
    ''' Validates the value of a <paramref name="list">selection list</paramref>.
    ''' </summary>
    Private Shared Sub Validate(list As SelectionList, ByRef value As String)

        Select Case list.DataType
            Case SelectionListDataType.Date
                ValidateDate(value)
            Case SelectionListDataType.Decimal
                ValidateDecimal(list, value)
            Case SelectionListDataType.Int32
                ValidateInt32(value)
            Case SelectionListDataType.Int64
                ValidateInt64(value)
            Case SelectionListDataType.String
                ValidateString(value)
            Case Else
                ' no data type
        End Select

    End Sub

    ''' <summary>
    ''' Accepts any text that DateTime can parse and that lies within the SQL datetime range, then
    ''' rewrites it as a short date in the current culture, so equal dates written in different
    ''' forms are stored the same way.
    ''' </summary>
    Private Shared Sub ValidateDate(ByRef value As String)

        Dim date0 As Date
        If SYS.DateTime.TryParse(value, date0) = False OrElse date0 < SqlTypes.SqlDateTime.MinValue.Value OrElse date0 > SqlTypes.SqlDateTime.MaxValue.Value Then
            Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value must be a valid date between {0} and {1}.", SqlTypes.SqlDateTime.MinValue.Value.ToString("d"), SqlTypes.SqlDateTime.MaxValue.Value.ToString("d"))
        End If
        value = date0.ToString("d")

    End Sub

    ''' <summary>
    ''' Checks in two stages. First, Decimal parsing and a fixed range. Then SqlDecimal precision
    ''' against the list's DataSize and scale against its DataScale. For example, "123.45" has
    ''' precision 5 and scale 2, so it fails when DataSize is 4 or DataScale is 1.
    ''' </summary>
    Private Shared Sub ValidateDecimal(list As SelectionList, value As String)

        Dim decimal0 As Decimal
        If SYS.Decimal.TryParse(value, decimal0) = False OrElse decimal0 < -9007199254740991D OrElse decimal0 > 9007199254740991D Then
            Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value must be a valid decimal between {0:N0} to {1:N0}.", -9007199254740991L, 9007199254740991L)
        End If

        Try

            ' datasize and datascale of the column 
            Dim dValue As SqlTypes.SqlDecimal = SqlTypes.SqlDecimal.Parse(value)
            If dValue.Precision > list.DataSize Then
                Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value cannot contain more than {0} digits.", list.DataSize)
            End If
            If dValue.Scale > list.DataScale Then
                Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value cannot contain more than {0} decimal places.", list.DataScale)
            End If

        Catch ex As ServiceException
            Throw
        Catch ex As SYS.Exception
            Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value must be a valid decimal between {0:N0} to {1:N0}.", -9007199254740991L, 9007199254740991L)
        End Try

    End Sub

    ''' <summary>
    ''' Accepts the full Int32 range. Text that fails to parse, including numbers beyond that range,
    ''' gives the range error.
    ''' </summary>
    Private Shared Sub ValidateInt32(value As String)

        Dim int0 As Integer
        If SYS.Int32.TryParse(value, int0) = False Then
            Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value must be a valid integer between {0:N0} to {1:N0}.", SYS.Int32.MinValue, SYS.Int32.MaxValue)
        End If

    End Sub

    ''' <summary>
    ''' Text must parse as Int64 and also lie within the fixed bounds below, which are narrower than
    ''' the full Int64 range.
    ''' </summary>
    Private Shared Sub ValidateInt64(value As String)

        Dim int0 As Long
        If SYS.Int64.TryParse(value, int0) = False OrElse int0 < -9007199254740991L OrElse int0 > 9007199254740991L Then
            Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value must be a valid integer between {0:N0} to {1:N0}.", -9007199254740991L, 9007199254740991L)
        End If

    End Sub

    ''' <summary>
    ''' Only the length is checked, 1 to 250 characters. Because the value was already trimmed and
    ''' required to hold non-whitespace text, the lower bound is already met here.
    ''' </summary>
    Private Shared Sub ValidateString(value As String)

        If value.Length < 1 OrElse value.Length > 250 Then
            Throw New ServiceException(ISelectionListItemService.Error.InvalidValue, "Value must be a string between 1 and 250 characters.")
        End If

    End Sub

#End Region

#End Region

End Class
End Namespace
