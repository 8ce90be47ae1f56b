Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Services.Extensions

''' <summary>
''' Data extensions, their columns, selection lists and search groups through the clients of LorroZaServices, on the
''' installed database: each extension gets its own table and view (ExtensionSQL, UpdateExtensionView).
''' </summary>
Public Class ExtensionServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' The prefix plus eight hex characters of a GUID gives table names and custom IDs that don't
    ''' collide with those of earlier runs.
    ''' </summary>
    Private Shared Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function AddExtension(tableName As String, Optional isList As Boolean = False) As Integer
        Dim added = New ExtensionServiceClient().AddExtension(New ExtensionDTO With {.Name = "Customer data", .DatabaseName = tableName, .IsListData = isList})
        Assert.False(added.HasError, added.Error?.Message)
        Return added.Data.Value
    End Function

    Private Shared Function AddColumn(extID As Integer, typeID As String, name As String) As Integer
        ' The column name is used as both the display name and the database name, so the view's
        ' column has the same name as the column.
        Dim added = New ColumnServiceClient().AddColumn(New ColumnDTO With {.ExtensionID = extID, .TypeID = typeID, .Name = name, .DatabaseName = name, .Properties = New ColumnProperties})
        Assert.False(added.HasError, added.Error?.Message)
        Return added.Data.Value
    End Function

    ''' <summary>The rows of an extension's view, [ext].[name$], where a column is null (it must exist).</summary>
    Private Shared Function ViewRows(tableName As String, columnName As String) As Long
        Using New DataSession
            ' The query fails if the view or the column is missing, so a call also checks that
            ' both exist.
            Return CurrentSession.CreateSQLQuery(String.Format("SELECT COUNT_BIG(*) FROM [ext].[{0}$] WHERE [{1}] IS NULL", tableName, columnName), False).Count()
        End Using
    End Function

    <Fact>
    Public Sub AColumnAddedToAnExtensionIsInItsViewAndATakenTableNameIsRefused()
        Using CurrentUser.AsUser("admin")
            Dim table = Unique("Customers_")
            Dim extID = AddExtension(table)
            Dim colID = AddColumn(extID, "string", "Code")

            ' A new extension has no rows, so the count is zero. What matters is that the query
            ' runs, which proves Code is a column of the view.
            Assert.Equal(0L, ViewRows(table, "Code"))
            Dim loaded = New ColumnServiceClient().LoadColumn(colID)
            Assert.False(loaded.HasError, loaded.Error?.Message)
            Assert.Equal("string", loaded.Data.TypeID)
            ' The extension has one column, so its statistics have a single entry, named Code.
            Assert.Equal("Code", New ExtensionServiceClient().GetExtensionStatistics(extID).Data.Single().Name)

            ' A second extension with the same database table name is refused with error code 2.
            Dim again = New ExtensionServiceClient().AddExtension(New ExtensionDTO With {.Name = "Other", .DatabaseName = table})
            Assert.True(again.HasError)
            Assert.Equal(2, again.Error.Code)
        End Using
    End Sub

    <Fact>
    Public Sub AnExtensionWithAColumnIsDeletedWithItsTable()
        Using CurrentUser.AsUser("admin")
            Dim table = Unique("Orders_")
            Dim extID = AddExtension(table)
            AddColumn(extID, "int32", "Amount")

            ' Deleting the extension is expected to take its table and view with it.
            Dim deleted = New ExtensionServiceClient().DeleteExtension(extID, False)
            Assert.False(deleted.HasError, deleted.Error?.Message)
            ' Loading the deleted extension now fails with error code 4.
            Assert.Equal(4, New ExtensionServiceClient().LoadExtension(extID).Error.Code)
            ' The view is gone, so the same query that worked before now throws.
            Assert.ThrowsAny(Of Exception)(Function() ViewRows(table, "Amount"))
        End Using
    End Sub

    <Fact>
    Public Sub ASelectionListsItemsAreSavedMovedAndReadBackAndAnUnknownListIsRefused()
        Using CurrentUser.AsUser("admin")
            Dim lists = New SelectionListServiceClient()
            Dim added = lists.AddList(New SelectionListDTO With {.Name = "Colours", .CustomID = Unique("colours"), .DataType = ListDataType.String})
            Assert.False(added.HasError, added.Error?.Message)
            Dim listID = added.Data.Value

            Dim items = New SelectionListItemServiceClient()
            Dim ids As New List(Of Integer)
            ' Each item's value is its label in lower case, giving Red, Green and Blue in that
            ' order.
            For Each label In {"Red", "Green", "Blue"}
                Dim item = items.AddListItem(New SelectionListItemDTO With {.ListID = listID, .Label = label, .Value = label.ToLower()})
                Assert.False(item.HasError, item.Error?.Message)
                ids.Add(item.Data.Value)
            Next
            ' Blue is moved onto Red. Red, Green, Blue becomes Blue, Red, Green, and deleting
            ' Green below leaves Blue, Red, the order asserted.
            Dim move As New MoveItemsRequest With {.ListID = listID, .TargetID = ids(0)}
            move.ItemIDs.Add(ids(2))
            Dim moved = items.MoveListItems(move)
            Assert.False(moved.HasError, moved.Error?.Message)
            Dim remove As New DeleteItemsRequest
            remove.ItemIDs.Add(ids(1))
            Dim removed = items.DeleteListItems(remove)
            Assert.False(removed.HasError, removed.Error?.Message)

            Dim read = items.GetListItems(listID)
            Assert.False(read.HasError, read.Error?.Message)
            Assert.Equal({"Blue", "Red"}, read.Data.Select(Function(i) i.Label))
            ' The moved item keeps its own value, "blue".
            Assert.Equal("blue", read.Data(0).Value)

            ' No list has ID -1, so loading it is refused.
            Assert.True(lists.LoadList(-1).HasError)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingAnUnknownSelectionListIsRefusedAsNotFound()
        Using CurrentUser.AsUser("admin")
            Dim deleted = New SelectionListServiceClient().DeleteList(-1)

            Assert.True(deleted.HasError)
            ' The code is checked against the service's ListNotFound error value, not a literal
            ' number.
            Assert.Equal(CInt(ISelectionListService.Error.ListNotFound), deleted.Error.Code)
        End Using
    End Sub

    <Fact>
    Public Sub ASearchGroupsColumnsAreListedForTheColumnUntilTheGroupGoesAndAGroupWithoutTargetIsRefused()
        Using CurrentUser.AsUser("admin")
            Dim colID = AddColumn(AddExtension(Unique("Contacts_")), "string", "Email")
            Dim groups = New SearchGroupServiceClient()
            Dim typeID As Integer
            Using New DataSession
                ' The built-in file type is the group's target entity type.
                typeID = LorroZa.Core.EntityType.Load("sys.file").Id
            End Using
            Dim added = groups.AddGroup(New SearchGroupDTO With {.Name = "Contacts", .EntTypeID = typeID})
            Assert.False(added.HasError, added.Error?.Message)
            Dim req As New AddGroupItemsRequest With {.GroupID = added.Data.Value}
            req.ColumnIDs.Add(colID)
            Dim items = groups.AddGroupItems(req)
            Assert.False(items.HasError, items.Error?.Message)
            ' One column added gives one new item ID.
            Assert.Equal(1, items.Data.ItemIDs.Count)
            ' Adding the same column again returns an empty ItemIDs list rather than a second
            ' item.
            Assert.Empty(groups.AddGroupItems(req).Data.ItemIDs)

            Dim refs = New ColumnServiceClient().GetSearchGroups(colID)
            Assert.False(refs.HasError, refs.Error?.Message)
            Assert.Equal("Contacts", refs.Data.Single().Name)

            Dim deleted = groups.DeleteGroup(added.Data.Value)
            Assert.False(deleted.HasError, deleted.Error?.Message)
            ' Once the group is deleted, the column no longer lists any group.
            Assert.Empty(New ColumnServiceClient().GetSearchGroups(colID).Data)

            ' A group with no target entity type is refused.
            Assert.True(groups.AddGroup(New SearchGroupDTO With {.Name = "Nowhere"}).HasError)
        End Using
    End Sub
    <Fact>
    Public Sub AnEntityAboutToBeDeletedLosesItsExtensionRows()
        Using CurrentUser.AsUser("admin")
            Dim extID = AddExtension(Unique("Profiles_"))
            Dim colID = AddColumn(extID, "string", "Motto")
            Dim customID = "test." & Guid.NewGuid().ToString("N")
            Dim entityID As Integer
            Using New DataSession
                Dim type = EntityType.Create(customID, "customer", "Customer")
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, 'Acme', 1)") _
                    .SetInt32("type", type.Id).ExecuteUpdate()
                entityID = EntityBase.Find(customID, "Acme").Single()
                ' The DAO writes the column's value for this entity. Flush stores it before the
                ' session closes, so there is a row for the purge to remove.
                Dim dao As New ExtensionDAO(Extension.Load(extID), entityID)
                dao.SetObject(colID, "Always ahead")
                dao.Flush()
            End Using

            ' As the server's event manager does before an entity is deleted (EntityBase.PreDelete).
            Using New DataSession
                ' PurgeData is called directly, in a session of its own, on the freshly loaded
                ' entity.
                ExtensionDAO.PurgeData(EntityBase.Load(entityID))
            End Using
            Using New DataSession
                ' No extension rows remain for the entity once the purge has run.
                Assert.Empty(ExtensionDAO.ListRowIDs(Extension.Load(extID), entityID))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ADateListItemIsStoredAsTheDateItNames()
        Using CurrentUser.AsUser("admin")
            Dim added = New SelectionListServiceClient().AddList(New SelectionListDTO With {.Name = "Deadlines", .CustomID = Unique("deadlines"), .DataType = ListDataType.Date})
            Assert.False(added.HasError, added.Error?.Message)
            ' The item's value is given as year-month-day text.
            Dim item = New SelectionListItemServiceClient().AddListItem(New SelectionListItemDTO With {.ListID = added.Data.Value, .Label = "New year", .Value = "2024-01-05"})
            Assert.False(item.HasError, item.Error?.Message)

            ' The read-back is compared with the same date formatted by the current culture's
            ' short date pattern "d". It only matches if the item was stored as a date, not as the
            ' text that was sent.
            Assert.Equal(New Date(2024, 1, 5).ToString("d"), New SelectionListItemServiceClient().LoadListItem(item.Data.Value).Data.Value)
        End Using
    End Sub

End Class
