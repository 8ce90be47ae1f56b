Imports AutoMapper
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.Shared.Modules.Profiles

''' <summary>
''' The personal workspace's recent items as the Hub's ProfileController answers them: the framework's recent
''' entities and views mapped to a RecentItemCollection with the maps of LorroZaWebHubModules's MappingRegistrar.
''' </summary>
<Collection("AutoMapper")>
Public Class RecentItemsTests

    <Fact>
    Public Sub RecentItemsAreMappedItemByItem()
        Mapper.Reset()
        Mapper.AddProfile(New LorroZa.Web.Hub.Modules.MappingRegistrar)
        Dim recent As New ItemCollectionUIO From {
            New ItemUIO With {.Id = "67", .Name = "Shared customers"},
            New ItemUIO With {.Id = "65", .Name = "All customers", .Description = "Published"}}

        Dim items = Mapper.Map(Of RecentItemCollection)(recent)

        Assert.Equal({("67", "Shared customers", CStr(Nothing)), ("65", "All customers", "Published")},
                     items.Select(Function(i) (i.Id, i.Name, i.Description)))
    End Sub

End Class
