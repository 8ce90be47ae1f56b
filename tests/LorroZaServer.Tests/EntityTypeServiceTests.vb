Imports Sydatra.Core.Security
Imports LorroZa.Services.EntityTypes

''' <summary>
''' Entity types added and deleted through the entity type service's client, as the Manage area's entity types do.
''' </summary>
Public Class EntityTypeServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' Table and column names can't be bound as parameters, so they are formatted into the SQL text
    ''' and only the value is bound. COUNT_BIG returns bigint, hence Long.
    ''' </summary>
    Private Shared Function Count(table As String, column As String, id As Object) As Long
        Using New DataSession
            Return CurrentSession.CreateSQLQuery(String.Format("SELECT COUNT_BIG(*) FROM [dbo].[{0}] WHERE [{1}] = :id", table, column)) _
                .SetParameter("id", id).UniqueResult(Of Long)()
        End Using
    End Function

    <Fact>
    Public Sub ADeletedEntityTypeGoesWithItsCanvasesAndRootFolder()
        Using CurrentUser.AsUser("admin")
            Dim client As New EntityTypeServiceClient()
            ' A GUID in the custom ID keeps each run's type distinct in the shared database.
            Dim added = client.AddEntityType(New EntityTypeDTO With {.CustomID = "order." & Guid.NewGuid().ToString("N"), .Name = "Order", .Icon = "cart"})
            Assert.False(added.HasError, added.Error?.Message)
            Dim canvases As Guid(), rootID As Integer
            Using New DataSession
                Dim type = LorroZa.Core.EntityType.Load(added.Data.Value)
                ' The root folder's ID is taken now, because the type can no longer be loaded once
                ' it has been deleted.
                rootID = type.RootFolder.Id
            End Using
            ' A canvas folder under the root, whose form's document goes too.
            Dim folder = New LorroZa.Services.Explorer.Model.ExplorerModelServiceClient().AddFolder(
                New LorroZa.Services.Explorer.Model.AddFolderRequest With {.ParentID = rootID, .Name = "Lines", .IsActive = True, .FormTypeID = "canvas"})
            ' A folder with the "canvas" form under the root adds a third canvas document, owned
            ' by the folder's form rather than by the type.
            Assert.False(folder.HasError, folder.Error?.Message)
            Using New DataSession
                Dim type = LorroZa.Core.EntityType.Load(added.Data.Value)
                Dim form = DirectCast(LorroZa.Core.Explorer.ExplorerFolder.Load(folder.Data.Value).Form, LorroZa.Core.Explorer.CanvasForm)
                ' The three document IDs are the type's create canvas, its properties canvas and
                ' the folder form's document. They are collected before the delete so their rows
                ' can be counted afterwards.
                canvases = {type.CreateCanvas.Id, type.PropertiesCanvas.Id, form.Document.Id}
            End Using

            Dim deleted = client.DeleteEntityType(added.Data.Value)

            Assert.False(deleted.HasError, deleted.Error?.Message)
            Assert.Equal(0, Count("Entity_Type", "EntityTypeID", added.Data.Value))
            ' Summing the counts over the three IDs gives zero only if every one of their
            ' Canvas_Document rows is gone.
            Assert.Equal(0, canvases.Sum(Function(id) Count("Canvas_Document", "DocumentID", id)))
            Assert.Equal(0, Count("Explorer_Folder", "FolderID", rootID))
        End Using
    End Sub

    <Fact>
    Public Sub ABuiltInTypeAndATypeWithEntitiesAreNotDeleted()
        Using CurrentUser.AsUser("admin")
            Dim client As New EntityTypeServiceClient()
            Dim fileTypeID, customerID As Integer
            Using New DataSession
                ' The built-in type is found by its custom ID 'sys.file' straight from the table.
                fileTypeID = CurrentSession.CreateSQLQuery("SELECT [EntityTypeID] FROM [dbo].[Entity_Type] WHERE [CustomID] = 'sys.file'").UniqueResult(Of Integer)()
                customerID = LorroZa.Core.EntityType.Create("customer." & Guid.NewGuid().ToString("N"), "customer", "Customer").Id
                ' The entity is inserted with raw SQL, so the customer type has an entity without
                ' going through any service.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, 'Acme', 1)") _
                    .SetInt32("type", customerID).ExecuteUpdate()
            End Using

            ' Both the built-in type and the type with an entity are refused with the same error
            ' code, 8. A row count still at 1 shows nothing was removed.
            For Each id In {fileTypeID, customerID}
                Dim refused = client.DeleteEntityType(id)
                Assert.True(refused.HasError)
                Assert.Equal(8, refused.Error.Code)
                Assert.Equal(1, Count("Entity_Type", "EntityTypeID", id))
            Next
        End Using
    End Sub

End Class
