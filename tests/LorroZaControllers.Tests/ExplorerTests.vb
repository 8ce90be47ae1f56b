Imports System.Web.Mvc
Imports Newtonsoft.Json.Linq
Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Web.Hub.Controllers

''' <summary>
''' An entity's explorer as the Hub serves it behind its licence check: its tree and a folder's content, the entity
''' then listed first among the user's recent items, and an entity in the recycle bin answered as such. The posted
''' arguments come as the application's default binder (BinderConfig's ModelBinderV5) reads them: one JSON value.
''' </summary>
Public Class ExplorerTests
    Implements IDisposable

    ''' <summary>
    ''' Shared, so Sydatra.Client.Mapping.RegisterAll runs only once per process even though each
    ''' test gets a new instance.
    ''' </summary>
    Private Shared _mapped As Boolean
    ''' <summary>
    ''' Captured when the instance is built, before the constructor replaces the default binder, so
    ''' Dispose can put the previous binder back.
    ''' </summary>
    Private ReadOnly _binder As IModelBinder = ModelBinders.Binders.DefaultBinder

    Public Sub New()
        Server.Init()
        ' The default binder is process-wide, so each test sets it here and Dispose restores it
        ' after the test.
        ModelBinders.Binders.DefaultBinder = New LorroZa.Client.Shared.Web.Binders.ModelBinderV5
        If Not _mapped Then Sydatra.Client.Mapping.RegisterAll()
        _mapped = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restores the binder captured in _binder, so tests in other classes see the default
        ' binder again.
        ModelBinders.Binders.DefaultBinder = _binder
    End Sub

    ''' <summary>An entity of a new type whose root folder holds a canvas folder named Letters.</summary>
    Private Shared Function NewEntity(name As String) As (EntityID As Integer, Letters As Integer)
        Using CurrentUser.AsUser("admin")
            Dim customID = "test." & Guid.NewGuid().ToString("N")
            Dim rootID As Integer
            Using New DataSession
                Dim type = EntityType.Create(customID, "customer", "Customer")
                rootID = type.RootFolder.Id
                ' The entity row is inserted directly, with Status 1 and the given name as a
                ' parameter, against the type created just before.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, :name, 1)") _
                    .SetInt32("type", type.Id).SetString("name", name).ExecuteUpdate()
            End Using
            ' The folder is added through the service client, outside the DataSession above. Its
            ' new ID comes back in Data.Value.
            Dim letters = New ExplorerModelServiceClient().AddFolder(New AddFolderRequest With {.ParentID = rootID, .Name = "Letters", .IsActive = True, .FormTypeID = "canvas"})
            Using New DataSession
                ' Find looks the entity up by the random type ID and the name. Single fails unless
                ' exactly one entity matches, and the fresh type makes that one the row just
                ' inserted.
                Return (EntityBase.Find(customID, name).Single(), letters.Data.Value)
            End Using
        End Using
    End Function

    Private Shared Function Explorer(entityID As Integer) As JObject
        ' The arguments go as one JSON string in args, as ModelBinderV5 reads them: entity ID 42
        ' is posted as {"entityId":42}.
        Return JObject.Parse(Host.Invoke(New ExplorerController(), "GetExplorer", "admin", New With {.args = "{""entityId"":" & entityID & "}"}, "POST", New Server.BehindLicenceCheck))
    End Function

    <Fact>
    Public Sub AnEntitysExplorerOpensItsFolderAndShowsItsContent()
        Dim acme = NewEntity("Acme")

        Dim tree = Explorer(acme.EntityID)
        ' Opening the explorer selects the Letters folder, not the entity's root.
        Assert.Equal(acme.Letters, tree("SelectedId").ToObject(Of Integer)())
        Assert.Equal("Acme", tree("Nodes")(0)("FolderName").ToString())
        ' The root node carries the entity's name, and its only child is the Letters folder.
        Assert.Equal({"Letters"}, tree("Nodes")(0)("Nodes").Select(Function(n) n("FolderName").ToString()))

        Dim content = JObject.Parse(Host.Invoke(New ExplorerController(), "GetContent", "admin", New With {.entityId = acme.EntityID, .folderId = acme.Letters}, invoker:=New Server.BehindLicenceCheck))
        Assert.Equal("canvas", content("FormTypeId").ToString())
        Assert.Equal(JTokenType.Null, content("Error").Type)

        ' An entity sent to the recycle bin is answered as being there.
        Dim binned = NewEntity("Globex")
        Dim sent = Server.Finish(Host.Invoke(New LorroZa.Client.Shared.Web.RecycleBinController(), "Send", "admin", New With {.ids = New List(Of Integer) From {binned.EntityID}}, "POST"))
        Assert.False(sent.Status("Failed").ToObject(Of Boolean)(), sent.Polled)
        ' Once the entity is in the recycle bin, opening its explorer raises
        ' ResourceRecycleBinException instead of returning a tree.
        Assert.IsType(Of LorroZa.Client.Shared.ResourceRecycleBinException)(Record.Exception(Sub() Explorer(binned.EntityID)))
    End Sub

    <Fact>
    Public Sub AnEntityWhoseExplorerWasOpenedIsTheFirstRecentItem()
        Dim first = NewEntity("Initech")
        Dim last = NewEntity("Hooli")
        ' Initech is opened first and Hooli second, so the recent items are expected newest first:
        ' Hooli, then Initech.
        Explorer(first.EntityID)
        Explorer(last.EntityID)

        Dim recent = JArray.Parse(Host.Invoke(New ProfileController(), "GetRecentItems", "admin", invoker:=New Server.BehindLicenceCheck))
        ' Only the first two items are compared, because earlier tests may have left other recent
        ' items for admin.
        Assert.Equal({last.EntityID.ToString(), first.EntityID.ToString()}, recent.Take(2).Select(Function(i) i("Id").ToString()))
        Assert.Equal("Hooli", recent(0)("Name").ToString())
    End Sub

    ''' <summary>
    ''' The client's start: the Hub's home page sends the browser to the hub's root, whose page asks StartUp for the
    ''' signed-in user, whether an administrator, the entity types of the toolbar and the recent items.
    ''' </summary>
    <Fact>
    Public Sub TheClientStartsWithTheUserTheToolbarsTypesAndTheRecentItems()
        Dim acme = NewEntity("Umbrella")
        Explorer(acme.EntityID)
        Dim typeID As Integer
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                Dim type = EntityBase.Load(acme.EntityID).Type
                ' Marking the type as a shortcut is what should put it among StartUp's
                ' EntityTypes, checked below by its ID.
                type.IsShortcut = True
                typeID = type.Id
            End Using
        End Using

        Host.Invoke(New HomeController(), "Index", "admin", invoker:=New Server.BehindLicenceCheck)
        ' The Index action answers with a redirect, and only the end of its location is checked.
        Assert.EndsWith("/hub/home", System.Web.HttpContext.Current.Response.RedirectLocation)
        Dim start = JObject.Parse(Host.Invoke(New LorroZa.Client.Shared.Web.FrameworkController(), "StartUp", "admin"))
        Assert.Equal("admin", start("CurrentUser")("AccountName").ToString())
        Assert.True(start("CurrentUser")("IsAdmin").ToObject(Of Boolean)())
        Assert.Contains(typeID, start("EntityTypes").Select(Function(t) t("ID").ToObject(Of Integer)()))
        ' The entity opened just before is expected first among the recent entities.
        Assert.Equal(acme.EntityID.ToString(), start("RecentEntities")(0)("Id").ToString())
    End Sub

    <Fact>
    Public Sub AFolderDroppedAfterASiblingAboveItLandsRightAfterThatSibling()
        Dim rootID As Integer
        Dim folders As Integer()
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                rootID = EntityType.Create("test." & Guid.NewGuid().ToString("N"), "customer", "Customer").RootFolder.Id
            End Using
            folders = {"A", "B", "C"}.Select(Function(n) New ExplorerModelServiceClient().AddFolder(New AddFolderRequest With {.ParentID = rootID, .Name = n, .IsActive = True, .FormTypeID = "canvas"}).Data.Value).ToArray()
        End Using

        ' C is dropped after A, so the expected order is A, C, B, with B moved down one place.
        Host.Invoke(New ExplorerFolderController(), "Move", "admin", New With {.sourceId = folders(2), .destinationId = folders(0), .dropType = "after"}, invoker:=New Server.BehindLicenceCheck)
        Using New DataSession
            ' Keeping only one-letter names leaves out any other children the new type's root
            ' folder may have, so only A, B and C are compared.
            Assert.Equal({"A", "C", "B"}, LorroZa.Core.Explorer.ExplorerFolder.Load(rootID).Children.Select(Function(f) f.Name).Where(Function(n) n.Length = 1))
        End Using
    End Sub

End Class
