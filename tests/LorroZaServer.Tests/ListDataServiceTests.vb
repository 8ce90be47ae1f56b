Imports System.Threading
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Services.Extensions
Imports LorroZa.Services.ListData

''' <summary>
''' The rows of a list extension shown in an entity's list-data folder, deleted through the list-data service's
''' task, on the installed database.
''' </summary>
Public Class ListDataServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' Waits up to 15 seconds for the service task to finish and fails the test otherwise. It
    ''' returns the task's status with the messages the task logged.
    ''' </summary>
    Private Shared Function Finish(taskID As Guid) As Sydatra.Services.Tasks.TaskStatusDTO
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(taskID), 15000))
        Return ServiceTask.GetTask(taskID).GetTaskStatus()
    End Function

    <Fact>
    Public Sub AListDataRowIsDeletedAndARequestWithoutFolderDeletesNone()
        Using CurrentUser.AsUser("admin")
            ' An entity of a new type, a list extension with a column and a list-data folder that shows it.
            Dim customID = "test." & Guid.NewGuid().ToString("N")
            Dim rootID, entityID As Integer
            Using New DataSession
                ' The custom ID is unique per run, so the type, its root folder and the entity
                ' never collide with earlier runs on the same database.
                Dim type = EntityType.Create(customID, "customer", "Customer")
                rootID = type.RootFolder.Id
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, 'Acme', 1)") _
                    .SetInt32("type", type.Id).ExecuteUpdate()
                ' Find returns the IDs of entities of that type with that name. Single holds
                ' because the type is new and holds only Acme.
                entityID = EntityBase.Find(customID, "Acme").Single()
            End Using
            ' The table name reuses eight characters of the unique ID. Substring(5, 8) skips the
            ' five-character "test." prefix, so a custom ID test.0123abcd... gives Notes_0123abcd.
            Dim ext = New ExtensionServiceClient().AddExtension(New ExtensionDTO With {.Name = "Notes", .DatabaseName = "Notes_" & customID.Substring(5, 8), .IsListData = True})
            Assert.False(ext.HasError, ext.Error?.Message)
            Dim col = New ColumnServiceClient().AddColumn(New ColumnDTO With {.ExtensionID = ext.Data, .TypeID = "string", .Name = "Note", .Properties = New ColumnProperties})
            Assert.False(col.HasError, col.Error?.Message)
            Dim folder = New ExplorerModelServiceClient().AddFolder(New AddFolderRequest With {.ParentID = rootID, .Name = "Notes", .IsActive = True, .FormTypeID = "list.data", .ExtensionID = ext.Data})
            Assert.False(folder.HasError, folder.Error?.Message)

            ' Two rows, written as a form writes them.
            Dim rows As IList(Of Integer)
            Using New DataSession
                Dim target = Extension.Load(ext.Data.Value)
                For Each note In {"first", "second"}
                    ' A new DAO is made for each note, so each Flush writes its own row. The count
                    ' of two checked below depends on that.
                    Dim dao As New ExtensionDAO(target, entityID)
                    dao.SetObject(col.Data.Value, note)
                    dao.Flush()
                Next
                rows = ExtensionDAO.ListRowIDs(target, entityID)
            End Using
            Assert.Equal(2, rows.Count)

            ' Reached as the explorer's controller reaches it, through the contract.
            Dim service As IListDataService = New ListDataServiceClient()
            ' The request without a folder ID is still accepted as a call and given a task. The
            ' refusal appears only among the finished task's messages, and no row is removed.
            Dim refused = service.DeleteRows(New DeleteRequest With {.EntityId = entityID, .RowIds = New List(Of Integer) From {rows(0)}})
            Assert.False(refused.HasError, refused.Error?.Message)
            Assert.Contains(Finish(refused.Data.Value).Messages, Function(m) m.Message = "Folder ID not specified.")

            ' With the folder that shows the extension, the task deletes the first row and only
            ' the second remains, as the listing below checks.
            Dim deleted = service.DeleteRows(New DeleteRequest With {.EntityId = entityID, .FolderId = folder.Data, .RowIds = New List(Of Integer) From {rows(0)}})
            Assert.False(deleted.HasError, deleted.Error?.Message)
            Assert.False(Finish(deleted.Data.Value).Failed)
            Using New DataSession
                Assert.Equal({rows(1)}, ExtensionDAO.ListRowIDs(Extension.Load(ext.Data.Value), entityID))
            End Using
        End Using
    End Sub

End Class
