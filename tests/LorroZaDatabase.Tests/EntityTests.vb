Imports Sydatra.Core.Security
Imports LorroZa.Core

''' <summary>
''' Entities as the explorer and the rules make and read them: created under a parent with their first event,
''' their tags kept one a row for the queries and renamed or removed with the tag; the file repository that the
''' install seeds.
''' </summary>
Public Class EntityTests

    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub AnEntityIsCreatedUnderItsParentWithItsTagsAndHistory()
        Using CurrentUser.AsSystem()
            Dim parentID As Integer, childID As Integer
            Using New DataSession
                ' The entity type as the designer would have made it (its forms and views are not needed here).
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable]) VALUES ('test.customer', 'Customer', 'customer', 1)").ExecuteUpdate()
                Dim type = EntityType.Load("test.customer")
                Dim parent = type.CreateEntity("Acme")
                Dim child = type.CreateEntity("Acme Europe")
                child.Tags.Add("Key Account")
                child.SetParent(parent)
                parentID = parent.Id
                childID = child.Id
            End Using

            Using New DataSession
                Dim child = EntityBase.Load(childID)
                Assert.IsType(Of GenericEntity)(child)
                Assert.Equal("Acme Europe", child.Name)
                Assert.Equal(parentID, child.GetParentID())
                Assert.Equal(1, child.GetParent().GetChildCount())
                Assert.Equal({childID}, EntityBase.Load(parentID).GetDescendantIDs())
                Assert.Equal({childID}, EntityBase.Find("test.customer", "Acme Europe"))
                Assert.True(EntityBase.Exists(parentID))
                Assert.True(EntityTags.IsUsed("key account"))
            End Using

            Using New DataSession
                EntityTags.Rename("KEY ACCOUNT", "Major Account")
            End Using
            Using New DataSession
                Assert.Contains("Major Account", EntityBase.Load(childID).Tags)
                Assert.False(EntityTags.IsUsed("Key Account"))
                EntityTags.Remove("major account")
            End Using
            Using New DataSession
                Assert.Empty(EntityBase.Load(childID).Tags)
                Assert.False(EntityTags.IsUsed("Major Account"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TheSeededRepositoryHandsOutAContainer()
        Using CurrentUser.AsSystem()
            Using New DataSession
                Dim repo = Files.FileRepository.Load()
                Assert.Equal("/tmp/lorroza/files", repo.RootPath)
                Dim container = repo.GetContainer()
                Assert.Same(container, repo.GetContainer())
            End Using
        End Using
    End Sub

End Class
