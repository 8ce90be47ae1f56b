Imports Sydatra.Core.Security
Imports LorroZa.Core.DataLoader
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Queries
Imports LorroZa.Services.Views

''' <summary>
''' The built-in views and the query engine's data through the services' clients: a Manage list's view state from the
''' view service, run as the web layer runs it (ViewState.CreateQuery, Query.Execute); the entity template's columns
''' for an entity type ([dbo].[QueryDataModel]) and its anchor paths ([dbo].[QueryAnchor]) from the query service.
''' </summary>
Public Class QueryViewTests

    ''' <summary>A type "Project" whose entities may sit under a "Client", named apart from other tests' types.</summary>
    Private Shared ReadOnly Token As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Holds the ID of the "Project" type that the constructor inserts. It is Shared because xUnit
    ''' builds a new instance for each test. It stays zero until the first constructor has inserted
    ''' the types, and that zero is what tells later constructors whether to seed.
    ''' </summary>
    Private Shared ProjectTypeID As Integer
    ''' <summary>
    ''' Serialises the one-time seeding, so that instances built at the same time cannot both insert
    ''' the two types.
    ''' </summary>
    Private Shared ReadOnly Lock As New Object

    ''' <summary>
    ''' Runs before every test. Server.Init and QueryConfiguration.Init run each time, but the
    ''' inserts and the cache drop inside the lock run only for the first instance, because
    ''' ProjectTypeID is shared.
    ''' </summary>
    Public Sub New()
        Server.Init()
        ' As ServerManager.Init does before the services run.
        QueryConfiguration.Init()
        ' The anchor paths stay cached for a minute: those that another test's palette read before these types existed
        ' are dropped once the types are in, as their expiry would drop them.
        SyncLock Lock
            ' The check sits inside the lock. A second instance that waited there sees the ID the
            ' first one set and returns without inserting the types again.
            If ProjectTypeID <> 0 Then Return
            Using New DataSession
                ' One statement for both types, with the Token in CustomID and Name. For a Token
                ' of "3f9a01bc" the rows are "client.3f9a01bc"/"Client 3f9a01bc" and
                ' "project.3f9a01bc"/"Project 3f9a01bc".
                Dim add = "INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable]) VALUES (:id, :name, 'folder', 1)"
                CurrentSession.CreateSQLQuery(add).SetString("id", "client." & Token).SetString("name", "Client " & Token).ExecuteUpdate()
                CurrentSession.CreateSQLQuery(add).SetString("id", "project." & Token).SetString("name", "Project " & Token).ExecuteUpdate()
                ' The parent and child IDs come from a cross join of Entity_Type filtered on the
                ' two CustomIDs. This writes the Client-over-Project link in one statement without
                ' reading the IDs first.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type_Link] ([ParentTypeID], [ChildTypeID]) " &
                    "SELECT p.[EntityTypeID], c.[EntityTypeID] FROM [dbo].[Entity_Type] AS p, [dbo].[Entity_Type] AS c WHERE p.[CustomID] = :p AND c.[CustomID] = :c") _
                    .SetString("p", "client." & Token).SetString("c", "project." & Token).ExecuteUpdate()
                ' Reading the Project type's ID makes ProjectTypeID nonzero, which closes the
                ' guard for every later instance.
                ProjectTypeID = CurrentSession.CreateSQLQuery("SELECT [EntityTypeID] FROM [dbo].[Entity_Type] WHERE [CustomID] = :id") _
                    .SetString("id", "project." & Token).UniqueResult(Of Integer)()
            End Using
            ' The anchor-path cache is reached through reflection: the non-public nested type
            ' Cache of AnchorSearch, then its static non-public Instance property. If any of these
            ' members is not found, GetNestedType, GetProperty or GetMethod returns Nothing and
            ' the constructor throws.
            Dim cache = GetType(AnchorSearch).GetNestedType("Cache", Reflection.BindingFlags.NonPublic)
            Dim anchors = CType(cache.GetProperty("Instance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Sydatra.Core.Internals.CacheManager)
            ' Calls the non-public RemoveObject with the key for AnchorSearch. This drops the
            ' cached anchor paths so that FindAnchorPaths and FindColumns see the new types.
            GetType(Sydatra.Core.Internals.CacheManager).GetMethod("RemoveObject", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(anchors, {anchors.GetKey(Of AnchorSearch)()})
        End SyncLock
    End Sub

    <Fact>
    Public Sub TheDataLoaderJobsViewListsAStoredJob()
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                ' The workbook name carries the Token, so the assertion below can pick this job
                ' out among rows that other runs left behind.
                Dim job As New DataLoaderJob(Guid.NewGuid(), "orders-" & Token & ".xlsx", True)
                job.Persist()
            End Using

            ' Asks the view service for the view-state ID of the built-in Data Loader Jobs view,
            ' the same way a client gets it before running a list.
            Dim resp = New ViewServiceClient().GetViewStateID(Views.Builtin.DATA_LOADER_JOBS)
            Assert.False(resp.HasError, resp.Error?.Message)

            Using New DataSession
                ' The provider wraps the service's answer. Its ViewID picks the view to load, and
                ' the same provider is passed to GetState.
                Dim map As New ViewStateIDProvider(resp.Data)
                Dim result = View.Load(map.ViewID.Value).GetState(map).CreateQuery().Execute(0, 0)
                ' The key column first, then the design's: the workbook's name.
                Assert.Contains(result.Rows, Function(r) ("orders-" & Token & ".xlsx").Equals(r(1)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ANewEntityTypesListViewShowsItsOwnEntities()
        Using CurrentUser.AsUser("admin")
            ' The entity type is added through the service, not by SQL, so it gets its view from
            ' the built-in "EntityManager". added.Data.Value is the new type's ID.
            Dim added = New LorroZa.Services.EntityTypes.EntityTypeServiceClient().AddEntityType(
                New LorroZa.Services.EntityTypes.EntityTypeDTO With {.CustomID = "ledger." & Token, .Name = "Ledger", .Icon = "book"})
            Assert.False(added.HasError, added.Error?.Message)

            Using New DataSession
                ' One entity of the new type and one of the Project type. The second row must not
                ' show up, which proves the view is limited to its own type.
                Dim insert = "INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, :name, 1)"
                CurrentSession.CreateSQLQuery(insert).SetInt32("type", added.Data.Value).SetString("name", "Ledger " & Token).ExecuteUpdate()
                CurrentSession.CreateSQLQuery(insert).SetInt32("type", ProjectTypeID).SetString("name", "Not a ledger " & Token).ExecuteUpdate()
            End Using

            Using New DataSession
                ' The view that the type got from the built-in "EntityManager", anchored on the type.
                Dim view = LorroZa.Core.EntityType.Load(added.Data.Value).View
                ' The view's state comes from the view-state ID that ViewCache holds for the
                ' view's ID.
                Dim result = view.GetState(ViewCache.GetViewStateID(view.Id), False).CreateQuery().Execute(0, 0)
                ' Column 2 holds the entity name. Equal against a one-item array fails if any
                ' other row, such as the Project entity, comes back.
                Assert.Equal({"Ledger " & Token}, result.Rows.Select(Function(r) CStr(r(2))))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AListDataFoldersViewListsAnEntitysRowsWithTheExtensionsColumns()
        Using CurrentUser.AsUser("admin")
            ' The IDs are declared outside the session so they can be used after it closes.
            Dim rootID, entityID As Integer
            Using New DataSession
                ' Create gives a fresh type whose root folder becomes the parent of the list-data
                ' folder below.
                Dim type = LorroZa.Core.EntityType.Create("notes." & Token, "note", "Noted")
                rootID = type.RootFolder.Id
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, 'Acme', 1)").SetInt32("type", type.Id).ExecuteUpdate()
                ' Single expects exactly one "Acme" of this type. The type was only just created,
                ' so the inserted row is the only one.
                entityID = LorroZa.Core.EntityBase.Find("notes." & Token, "Acme").Single()
            End Using
            ' IsListData makes the extension one whose columns the list-data folder and its view
            ' can show. Its DatabaseName carries the Token so it stays apart from other runs.
            Dim ext = New LorroZa.Services.Extensions.ExtensionServiceClient().AddExtension(New LorroZa.Services.Extensions.ExtensionDTO With {.Name = "Notes", .DatabaseName = "Notes_" & Token, .IsListData = True})
            Dim col = New LorroZa.Services.Extensions.ColumnServiceClient().AddColumn(New LorroZa.Services.Extensions.ColumnDTO With {.ExtensionID = ext.Data, .TypeID = "string", .Name = "Note", .Properties = New LorroZa.Services.Extensions.ColumnProperties})
            ' The folder uses the form type "list.data" and is bound to the extension, so its Form
            ' below is a ViewForm. DirectCast would throw otherwise.
            Dim folder = New LorroZa.Services.Explorer.Model.ExplorerModelServiceClient().AddFolder(New LorroZa.Services.Explorer.Model.AddFolderRequest With {.ParentID = rootID, .Name = "Notes", .IsActive = True, .FormTypeID = "list.data", .ExtensionID = ext.Data})
            Assert.False(folder.HasError, folder.Error?.Message)

            Using New DataSession
                ' The data-access object is bound to the extension and to one entity. SetObject
                ' stores "first" in the Note column for that entity, and Flush writes it before
                ' the session ends.
                Dim dao As New LorroZa.Core.Extensions.ExtensionDAO(LorroZa.Core.Extensions.Extension.Load(ext.Data.Value), entityID)
                dao.SetObject(col.Data.Value, "first")
                dao.Flush()
            End Using

            Using New DataSession
                Dim view = DirectCast(LorroZa.Core.Explorer.ExplorerFolder.Load(folder.Data.Value).Form, LorroZa.Core.Explorer.ViewForm).View
                Dim state = view.GetState(ViewCache.GetViewStateID(view.Id), False)
                Dim q = state.CreateQuery()
                ' The extension's column, from [dbo].[QueryListData], beside the design's entity name.
                q.Columns.Add(state.LoadPalette().VisibleColumns.Single(Function(c) c.Name = "Note"))
                ' The context filter limits the rows to the one entity, so exactly one row comes
                ' back. Its name is in column 2 and the added Note column in column 3, giving
                ' "Acme|first".
                q.AddContextFilter("EntityOnly", "entityId", entityID)
                Assert.Equal({"Acme|first"}, q.Execute(0, 0).Rows.Select(Function(r) r(2).ToString() & "|" & r(3).ToString()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TheEntityTemplateAnchoredOnATypeOffersItsColumnsAndItsParentsAsAncestor()
        Using CurrentUser.AsUser("admin")
            Dim client As New QueryServiceClient()
            ' The entity template's ID is read from the service rather than assumed, and it
            ' becomes the TemplateId of the request.
            Dim template = client.GetEntityTemplateID()
            Assert.False(template.HasError, template.Error?.Message)
            Dim anchor As New AnchorDTO()
            ' The anchor is one group that holds only the Project type, by ID.
            anchor.EntityTypes.Groups.Add(New EntityTypeGroupDTO With {.Types = New List(Of EntityTypeDTO) From {New EntityTypeDTO With {.Id = ProjectTypeID}}})

            ' Depth is left Nothing, every category is asked for, references are off and there is
            ' no ordering.
            Dim resp = client.FindColumns(New FindColumnsRequest With {.TemplateId = template.Data, .Anchor = anchor, .Depth = Nothing,
                .Category = FindColumnsRequest.ColumnCategory.All, .References = False, .Orders = New List(Of FindColumnsRequest.Order)})

            Assert.False(resp.HasError, resp.Error?.Message)
            Dim ids = resp.Data.Columns.Select(Function(c) c.Id).ToList()
            ' The d0_ prefix marks columns of the anchored type itself, while d1_ marks columns of
            ' the ancestor one level above it.
            Assert.Contains("d0_general_TypeName", ids)
            ' The Client above a Project makes the anchor one ancestor deep.
            Assert.Contains("d1_general_TypeName", ids)
        End Using
    End Sub

    <Fact>
    Public Sub TheAnchorPathsOfATypeRunFromItToItsParent()
        Using CurrentUser.AsUser("admin")
            ' The keywords are the Project type's full name with the Token, so only this run's
            ' type and its path through Client match.
            Dim resp = New QueryServiceClient().FindAnchorPaths(New FindAnchorPathsRequest With {.Keywords = "Project " & Token,
                .Orders = New List(Of FindAnchorPathsRequest.Order)})

            Assert.False(resp.HasError, resp.Error?.Message)
            ' Ordering by length makes the check independent of the service's order: the bare
            ' "Project …" is shorter than "Client … > Project …".
            Assert.Equal({"Project " & Token, "Client " & Token & " > Project " & Token},
                         resp.Data.Paths.Select(Function(p) p.Path).OrderBy(Function(p) p.Length))
        End Using
    End Sub

    <Fact>
    Public Sub AListTemplateThatNoViewIsMadeOfAnswersTemplateNotFound()
        Using CurrentUser.AsUser("admin")
            Dim id As Integer
            Using New DataSession
                ' "DataLoaderJobs" is loaded by name to get a real template ID. It is a list
                ' template that has a template row but no view made of it.
                id = QueryTemplate.Load("DataLoaderJobs").Id
            End Using

            ' An empty anchor is enough, since the request is refused on the template before any
            ' anchor matters.
            Dim resp = New QueryServiceClient().FindColumns(New FindColumnsRequest With {.TemplateId = id, .Anchor = New AnchorDTO()})

            Assert.True(resp.HasError)
            ' SvcErr.QueryTemplateNotFound
            Assert.Equal(5, resp.Error.Code)
        End Using
    End Sub

End Class
