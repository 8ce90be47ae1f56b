Imports Sydatra.Core.Security
Imports LorroZa.Services.Search

''' <summary>
''' The global search through the search service's client, on the installed database: entities and files found by a
''' word of their names with the columns that the Hub's results show, the type filters offered, and one type chosen.
''' </summary>
Public Class SearchServiceTests

    ''' <summary>
    ''' Runs before every test. The query configuration is initialised because the search runs on
    ''' the query engine.
    ''' </summary>
    Public Sub New()
        Server.Init()
        ' As ServerManager.Init does before the services run.
        LorroZa.Core.Queries.QueryConfiguration.Init()
    End Sub

    <Fact>
    Public Sub EntitiesAndFilesAreFoundByNameAndNarrowedToOneType()
        ' The token appears in both entity names and as the file type's extension, and it is the
        ' search keyword.
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsUser("admin")
            Dim typeID, parentID, fileID, folderID, fileTypeID As Integer
            Using New DataSession
                ' An explorable type whose icon "folder.png" must come back on both its filter and
                ' its result.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable]) VALUES (:id, 'Harbour', 'folder.png', 1)") _
                    .SetString("id", "harbour." & token).ExecuteUpdate()
                typeID = CurrentSession.CreateSQLQuery("SELECT [EntityTypeID] FROM [dbo].[Entity_Type] WHERE [CustomID] = :id").SetString("id", "harbour." & token).UniqueResult(Of Integer)()
                ' The built-in "sys.file" type supplies both the file entity's type and, through
                ' its RootFolderID, the folder the file row points at.
                fileTypeID = CurrentSession.CreateSQLQuery("SELECT [EntityTypeID] FROM [dbo].[Entity_Type] WHERE [CustomID] = 'sys.file'").UniqueResult(Of Integer)()
                folderID = CurrentSession.CreateSQLQuery("SELECT [RootFolderID] FROM [dbo].[Entity_Type] WHERE [CustomID] = 'sys.file'").UniqueResult(Of Integer)()
                ' Both entities are inserted with the description "Quay" and with Status 1.
                Dim add = "INSERT INTO [dbo].[Entity] ([EntityTypeID], [ParentID], [Name], [Description], [Status]) VALUES (:type, :parent, :name, 'Quay', 1)"
                ' The parent is given as a null of type Int32, so NHibernate can bind it even
                ' without a value.
                CurrentSession.CreateSQLQuery(add).SetInt32("type", typeID).SetParameter("parent", Nothing, NHibernate.NHibernateUtil.Int32).SetString("name", "North " & token).ExecuteUpdate()
                ' Selecting by name finds exactly one row, because the token is in the name.
                parentID = CurrentSession.CreateSQLQuery("SELECT [EntityID] FROM [dbo].[Entity] WHERE [Name] = :name").SetString("name", "North " & token).UniqueResult(Of Integer)()
                ' The file entity sits under "North …". The result must report it as its ParentID.
                CurrentSession.CreateSQLQuery(add).SetInt32("type", fileTypeID).SetInt32("parent", parentID).SetString("name", "north-" & token & ".txt").ExecuteUpdate()
                fileID = CurrentSession.CreateSQLQuery("SELECT [EntityID] FROM [dbo].[Entity] WHERE [Name] = :name").SetString("name", "north-" & token & ".txt").UniqueResult(Of Integer)()
                ' A file-type row keyed by the token, so the file row's Extension refers to a file
                ' type of its own.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[File_Type] ([Extension], [Name]) VALUES (:ext, 'Text')").SetString("ext", token).ExecuteUpdate()
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[File] ([EntityID], [Extension], [FolderID]) VALUES (:id, :ext, :folder)") _
                    .SetInt32("id", fileID).SetString("ext", token).SetInt32("folder", folderID).ExecuteUpdate()
            End Using

            ' The keyword matches "North <token>" and "north-<token>.txt", which gives the two
            ' results counted below.
            Dim all = New SearchServiceClient().Search(New SearchRequest With {.Keyword = token})
            Assert.False(all.HasError, all.Error?.Message)
            ' "All" first, then the file type once, then the explorable types.
            Assert.Null(all.Data.Filters(0).ID)
            Assert.Equal(fileTypeID, all.Data.Filters(1).ID)
            ' The file type appears once among the filters even though it is also in position 1.
            Assert.Single(all.Data.Filters.Where(Function(f) f.ID.GetValueOrDefault() = fileTypeID))
            Assert.True(all.Data.Filters.Any(Function(f) f.ID.GetValueOrDefault() = typeID AndAlso f.Icon = "folder.png"))
            Assert.Equal(2, all.Data.TotalResults)
            Dim entity = all.Data.Results.Single(Function(r) r.ID = parentID)
            ' The entity's name, description, type name, icon and IsFile are checked at once by
            ' comparing tuples.
            Assert.Equal(("North " & token, "Quay", "Harbour", "folder.png", False), (entity.Name, entity.Description, entity.TypeName, entity.Icon, entity.IsFile))
            Dim file = all.Data.Results.Single(Function(r) r.ID = fileID)
            ' The file reports the type name "File", its parent entity and the sys.file root
            ' folder.
            Assert.Equal(("File", True, parentID, folderID), (file.TypeName, file.IsFile, file.ParentID.Value, file.FolderID.Value))

            ' FilterID narrows the same keyword to the file type, so only the file comes back.
            Dim files = New SearchServiceClient().Search(New SearchRequest With {.Keyword = token, .FilterID = fileTypeID})
            Assert.False(files.HasError, files.Error?.Message)
            Assert.Equal({fileID}, files.Data.Results.Select(Function(r) r.ID))
        End Using
    End Sub

End Class
