Imports Sydatra.Core.Security
Imports Sydatra.Services.Collections
Imports LorroZa.Core
Imports LorroZa.Core.Files
Imports LorroZa.Core.Personalization
Imports LorroZa.Services.Explorer
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Services.Files
Imports LorroZa.Services.Personalization

''' <summary>
''' The explorer and its designer, files in folders, the working sets and the favourite lists, through the services'
''' clients on the installed database.
''' </summary>
Public Class ExplorerServicesTests

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so Server.Init runs before every test.
    ''' </summary>
    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' An entity type made as the Manage designer makes it (with its root folder and tabbed form), and one entity of it.
    ''' </summary>
    Private Shared Function AddCustomer() As (RootID As Integer, EntityID As Integer)
        Dim customID = "test." & Guid.NewGuid().ToString("N")
        Using New DataSession
            ' The type is created inside the session, and its RootFolder is read before the
            ' session closes.
            Dim type = EntityType.Create(customID, "customer", "Customer")
            CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, 'Acme', 1)") _
                .SetInt32("type", type.Id).ExecuteUpdate()
            ' Find returns entity IDs, and Single() checks that exactly one "Acme" belongs to this
            ' fresh type.
            Return (type.RootFolder.Id, EntityBase.Find(customID, "Acme").Single())
        End Using
    End Function

    ''' <summary>
    ''' The helper adds an active folder with the canvas form unless another form type is given. The
    ''' assert fails the test at the point where a folder could not be added.
    ''' </summary>
    Private Shared Function AddFolder(parentID As Integer, name As String, Optional formType As String = "canvas") As Integer
        Dim resp = New ExplorerModelServiceClient().AddFolder(New AddFolderRequest With {.ParentID = parentID, .Name = name, .IsActive = True, .FormTypeID = formType})
        Assert.False(resp.HasError, resp.Error?.Message)
        Return resp.Data.Value
    End Function

    ''' <summary>
    ''' Names come back in the order the service returns them, which the reorder test relies on.
    ''' </summary>
    Private Shared Function FolderNames(parentID As Integer) As String()
        Return New ExplorerModelServiceClient().GetFolders(parentID).Data.Select(Function(f) f.Name).ToArray()
    End Function

    <Fact>
    Public Sub AFolderAddedUnderTheRootIsOpenedByTheExplorerWithItsCanvas()
        Using CurrentUser.AsUser("admin")
            Dim customer = AddCustomer()
            Dim letters = AddFolder(customer.RootID, "Letters")

            Dim explorer = New ExplorerServiceClient().GetExplorer(New ExplorerRequest With {.EntityID = customer.EntityID})
            Assert.False(explorer.HasError, explorer.Error?.Message)
            ' The explorer is expected to open at the only folder under the root, the "Letters"
            ' folder just added.
            Assert.Equal(letters, explorer.Data.FolderID)
            ' The single top node is the root. Its children are the folders added under it.
            Assert.Equal({"Letters"}, explorer.Data.Nodes.Single().Nodes.Select(Function(n) n.FolderName))

            Dim content = New ExplorerServiceClient().GetContent(customer.EntityID, letters)
            Assert.False(content.HasError, content.Error?.Message)
            Assert.Equal("canvas", content.Data.FormTypeID)
            ' A canvas form's content carries a "CanvasID" property, which the client needs to
            ' show the canvas.
            Assert.NotNull(content.Data.Properties("CanvasID"))
            Using New DataSession
                ' Opening the explorer also puts the entity at the head of the current user's
                ' recent entities. This is read back in a session after the service calls.
                Assert.Equal(customer.EntityID, LorroZa.Core.Security.User.GetCurrentUser().Preferences.RecentEntities.First())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FoldersAreReorderedAndDeletedAndNoneMovesIntoItsOwnChild()
        Using CurrentUser.AsUser("admin")
            Dim root = AddCustomer().RootID
            Dim letters = AddFolder(root, "Letters")
            Dim invoices = AddFolder(root, "Invoices")
            Dim paid = AddFolder(letters, "Paid")
            Dim client As New ExplorerModelServiceClient()

            ' Dropping Invoices before Letters reverses the order in which the two folders were
            ' added.
            Assert.False(client.MoveFolder(New MoveRequest With {.SourceID = invoices, .TargetID = letters, .DropType = DropType.Before}).HasError)
            Assert.Equal({"Invoices", "Letters"}, FolderNames(root))

            ' Moving Letters into its own child Paid is refused, and Paid stays Letters' only
            ' child.
            Assert.True(client.MoveFolder(New MoveRequest With {.SourceID = letters, .TargetID = paid, .DropType = DropType.INTO_FOLDER}).HasError)
            Assert.Equal({"Paid"}, FolderNames(letters))

            Assert.False(client.DeleteFolder(letters).HasError)
            ' With Letters deleted, only Invoices is left under the root.
            Assert.Equal({"Invoices"}, FolderNames(root))
        End Using
    End Sub

    <Fact>
    Public Sub AFileStoredInAFolderIsReadBackAndKeepsTheFolderFromBeingDeleted()
        Using CurrentUser.AsUser("admin")
            Dim customer = AddCustomer()
            ' This folder uses the "file.folder" form, not a canvas, so it can hold files.
            Dim letters = AddFolder(customer.RootID, "Letters", "file.folder")
            Dim source = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
            ' "Dear Acme" is nine ASCII characters. WriteAllText's default UTF-8 writes no
            ' byte-order mark, so the file is nine bytes, the Size checked below.
            IO.File.WriteAllText(source, "Dear Acme")
            Dim fileID As Integer
            Using New DataSession
                Dim repository = FileRepository.Load()
                ' CreateDirectory does nothing if the path already exists. It makes sure the
                ' repository root is there before AddFile stores the file.
                IO.Directory.CreateDirectory(repository.RootPath)
                ' The file is tied to the entity, the file folder and the default document type,
                ' with the temp file as its source.
                fileID = repository.AddFile("Welcome", EntityBase.Load(customer.EntityID), LorroZa.Core.Explorer.ExplorerFolder.Load(letters), DocumentType.InitDefault(), source).Id
            End Using

            Dim info = New FileServiceClient().GetFileInfo(New FileInfoRequest With {.FileIDs = New IntegerCollection From {fileID}})
            Assert.False(info.HasError, info.Error?.Message)
            Assert.Equal("Welcome", info.Data.Single().Name)
            Assert.Equal(".txt", info.Data.Single().Extension)
            Assert.Equal(9L, info.Data.Single().Size)

            ' The single node under the root is the Letters file folder, which is expected to
            ' report the one file.
            Dim node = New ExplorerServiceClient().GetExplorer(New ExplorerRequest With {.EntityID = customer.EntityID}).Data.Nodes.Single().Nodes.Single()
            Assert.True(node.IsFileFolder)
            Assert.Equal(1L, node.FileCount)

            ' A folder that holds a file can't be deleted. The service answers with error code 8.
            Dim refused = New ExplorerModelServiceClient().DeleteFolder(letters)
            Assert.True(refused.HasError)
            Assert.Equal(8, refused.Error.Code)
        End Using
    End Sub

    <Fact>
    Public Sub RecentItemsComeBackNewestFirstWithoutRepeats()
        Using CurrentUser.AsUser("admin")
            Dim client As New WorkingSetServiceClient()
            ' GUID routes keep this run's items apart from recent items left by other runs.
            Dim first = "/manage/" & Guid.NewGuid().ToString("N")
            Dim second = "/manage/" & Guid.NewGuid().ToString("N")
            Assert.False(client.AddRecentItem(New WorkingSetItemDTO With {.Name = "First", .Route = first}).HasError)
            Assert.False(client.AddRecentItem(New WorkingSetItemDTO With {.Name = "Second", .Route = second}).HasError)
            ' The third call repeats the first route with a padded name. The expected result is
            ' that the existing item moves to the front, not that a duplicate is added.
            Assert.False(client.AddRecentItem(New WorkingSetItemDTO With {.Name = " First ", .Route = first}).HasError)

            Dim routes = client.LoadRecentItems().Data.Select(Function(i) i.Route).ToList()
            ' Only the first two routes are checked, because older items from earlier runs may
            ' follow them.
            Assert.Equal({first, second}, routes.Take(2))
            ' The repeated route is listed once.
            Assert.Single(routes.Where(Function(r) r = first))
        End Using
    End Sub

    <Fact>
    Public Sub AFavoriteListKeepsItsItemsUntilTheirEntityIsGone()
        Using CurrentUser.AsUser("admin")
            ' Each AddCustomer call creates its own type, so the two entities are unrelated.
            Dim keptID = AddCustomer().EntityID
            Dim goneID = AddCustomer().EntityID
            Using New DataSession
                Dim list As New FavoriteList("Key accounts " & Guid.NewGuid().ToString("N"))
                ' The list is persisted before items are added to it.
                list.Persist()
                list.Items.Add(keptID)
                list.Items.Add(goneID)
            End Using
            Using New DataSession
                ' The entity is deleted with raw SQL, bypassing the services, so the favourite
                ' item pointing at it is left behind.
                CurrentSession.CreateSQLQuery("DELETE FROM [dbo].[Entity] WHERE [EntityID] = :id").SetInt32("id", goneID).ExecuteUpdate()
            End Using
            Using New DataSession
                ' Each step runs in its own session, so Clean works on the state left once the
                ' deletion's session has closed.
                FavoriteList.Clean(Nothing)
            End Using
            Using New DataSession
                ' Items from every favourite list are flattened together, so the check does not
                ' depend on which list holds them.
                Dim items = FavoriteList.List(Nothing).SelectMany(Function(l) l.Items).Select(Function(i) i.EntityId).ToList()
                Assert.Contains(keptID, items)
                Assert.DoesNotContain(goneID, items)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NodesAreRefusedForAnInactiveFolderAndForAFolderOfAnotherEntityType()
        Using CurrentUser.AsUser("admin")
            Dim customer = AddCustomer()
            Dim other = AddCustomer()
            ' This folder is added as inactive. Its child added below shows that nodes are refused
            ' even when they exist.
            Dim archive = New ExplorerModelServiceClient().AddFolder(New AddFolderRequest With {.ParentID = customer.RootID, .Name = "Archive", .IsActive = False, .FormTypeID = "canvas"})
            Assert.False(archive.HasError, archive.Error?.Message)
            AddFolder(archive.Data.Value, "Old letters")
            AddFolder(other.RootID, "Letters")
            Dim client As New ExplorerServiceClient()

            ' Nodes under an inactive folder are refused.
            Assert.True(client.GetExplorerNodes(New ExplorerNodesRequest With {.EntityID = customer.EntityID, .FolderID = archive.Data.Value}).HasError)
            ' The other type's root folder is refused for the first customer, because the folder
            ' belongs to a different entity type.
            Assert.True(client.GetExplorerNodes(New ExplorerNodesRequest With {.EntityID = customer.EntityID, .FolderID = other.RootID}).HasError)
            ' The same folder asked for with its own entity succeeds and returns its one child.
            Dim own = client.GetExplorerNodes(New ExplorerNodesRequest With {.EntityID = other.EntityID, .FolderID = other.RootID})
            Assert.False(own.HasError, own.Error?.Message)
            Assert.Equal({"Letters"}, own.Data.Select(Function(n) n.FolderName))
        End Using
    End Sub

End Class
