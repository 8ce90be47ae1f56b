Imports AutoMapper
Imports LorroZa.Services.Security
Imports LorroZa.Services.Tags
Imports LorroZa.Web.Manage.Modules.Security
Imports LorroZa.Web.Manage.Modules.Tags
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

''' <summary>
''' The Manage area's arbiters: a group (Arbiter, integer id) and a tag (ArbiterIdOfGuid) loaded,
''' saved and created through their service clients, which reach the services registered in process.
''' </summary>
<Collection("AutoMapper")>
Public Class ArbiterTests

    ''' <summary>Keeps groups by id; a group without a name is refused with code 4.</summary>
    Public Class FakeGroupService
        Implements IGroupService

        Public Shared ReadOnly Groups As New Dictionary(Of Integer, GroupDTO)

        Public Function AddGroup(grp As GroupDTO) As ServiceResponse(Of Integer?) Implements IGroupService.AddGroup
            ' The new id is the group count plus 100, so an empty dictionary gives 100 and one
            ' holding the seeded groups 7 and 8 gives 102; any id already stored in that range
            ' would simply be overwritten.
            Dim id = Groups.Count + 100
            Groups(id) = grp
            Return New ServiceResponse(Of Integer?)(id)
        End Function

        Public Function LoadGroup(id As Integer) As ServiceResponse(Of GroupDTO) Implements IGroupService.LoadGroup
            ' Indexing an id that was never stored throws KeyNotFoundException instead of
            ' answering an error response, so a load must name a seeded or added group.
            Return New ServiceResponse(Of GroupDTO)(Groups(id))
        End Function

        Public Function SaveGroup(grp As GroupDTO) As ServiceResponse Implements IGroupService.SaveGroup
            ' The check comes before the store, so a refused group leaves the stored entry
            ' untouched; the refusal test relies on this to find "Readers" still under id 8.
            If String.IsNullOrEmpty(grp.Name) Then Return New ServiceResponse With {.Error = New ServiceError(4, "A name is required.")}
            ' ID.Value throws when the DTO carries no id, so this path serves only groups that
            ' were loaded or added first.
            Groups(grp.ID.Value) = grp
            Return New ServiceResponse
        End Function

        Public Function DeleteGroups(req As DeleteGroupsRequest) As ServiceResponse(Of TaskDTO) Implements IGroupService.DeleteGroups
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>Keeps tags by id; a new tag gets a new id.</summary>
    Public Class FakeTagService
        Implements ITagService

        ''' <summary>
        ''' Shared, like the groups, so the test can look up the tag that went through the service
        ''' client by the id it reads back from the arbiter.
        ''' </summary>
        Public Shared ReadOnly Tags As New Dictionary(Of Guid, TagDTO)

        Public Function AddTag(tag As TagDTO) As ServiceResponse(Of Guid?) Implements ITagService.AddTag
            Dim id = Guid.NewGuid
            ' The new id is written onto the DTO as well as returned, so the stored tag carries
            ' the same id it is filed under.
            tag.ID = id
            Tags(id) = tag
            Return New ServiceResponse(Of Guid?)(id)
        End Function

        Public Function LoadTag(tagID As Guid) As ServiceResponse(Of TagDTO) Implements ITagService.LoadTag
            Return New ServiceResponse(Of TagDTO)(Tags(tagID))
        End Function

        Public Function LoadTag(name As String) As ServiceResponse(Of TagDTO) Implements ITagService.LoadTag
            Throw New NotSupportedException()
        End Function

        Public Function SaveTag(tag As TagDTO) As ServiceResponse Implements ITagService.SaveTag
            ' The tag is replaced by id with no name check, so this fake never refuses a save.
            Tags(tag.ID.Value) = tag
            Return New ServiceResponse
        End Function

        Public Function DeleteTags(req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements ITagService.DeleteTags
            Throw New NotSupportedException()
        End Function

        Public Function GetReferences(tagID As Guid) As ServiceResponse(Of TagReferencesDTO) Implements ITagService.GetReferences
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' A shared constructor runs once, before the class is first used, so both fakes are registered
    ''' in the service locator before any test builds an arbiter.
    ''' </summary>
    Shared Sub New()
        ServiceLocator.RegisterService(GetType(IGroupService), GetType(FakeGroupService))
        ServiceLocator.RegisterService(GetType(ITagService), GetType(FakeTagService))
    End Sub

    ''' <summary>The maps that MappingRegistrar registers for these screen models.</summary>
    Private Shared Sub Configure()
        ' Mapper is global, and every class marked with the "AutoMapper" collection resets it;
        ' xUnit does not run tests of one collection in parallel, so one test's Reset cannot wipe
        ' another's maps mid-run.
        Mapper.Reset()
        ' ReverseMap also creates the map from each screen model back to its DTO, not only the
        ' DTO-to-screen-model one.
        Mapper.CreateMap(Of GroupDTO, GroupUIO).ReverseMap()
        Mapper.CreateMap(Of TagDTO, TagUIO).ReverseMap()
    End Sub

    <Fact>
    Public Sub GroupIsLoadedEditedAndSavedThroughItsService()
        Configure()
        ' The group is seeded straight into the shared dictionary, and the arbiter reaches it only
        ' through the registered service.
        FakeGroupService.Groups(7) = New GroupDTO With {.ID = 7, .Name = "Editors", .Description = "Edit"}

        ' The ID is set before Load because it names which group is loaded.
        Dim arbiter As New GroupArbiter With {.ID = 7}
        arbiter.Load()
        Assert.Equal("Editors", arbiter.InnerTarget.Name)

        arbiter.InnerTarget.Description = "Edit and publish"
        arbiter.Save()
        ' The stored description is checked only after Commit, after both Save and Commit have
        ' run.
        arbiter.Commit()

        ' With the fake answering a plain ServiceResponse, no error reaches the arbiter's Errors.
        Assert.False(arbiter.Errors.HasErrors)
        Assert.Equal("Edit and publish", FakeGroupService.Groups(7).Description)
    End Sub

    <Fact>
    Public Sub GroupWithoutANameIsRefusedAndTheServiceErrorKeptForTheFeatures()
        Configure()
        FakeGroupService.Groups(8) = New GroupDTO With {.ID = 8, .Name = "Readers"}

        Dim arbiter As New GroupArbiter With {.ID = 8}
        arbiter.Load()
        ' An empty name trips the fake's check, which answers code 4 and stores nothing.
        arbiter.InnerTarget.Name = ""
        arbiter.Save()
        arbiter.Commit()

        ' The refusal does not throw; the error is kept on the arbiter and looked up by the code
        ' the fake gave, 4.
        Assert.Equal("A name is required.", arbiter.Errors.GetError(4).ErrorMessage)
        Assert.Equal("Readers", FakeGroupService.Groups(8).Name)
    End Sub

    <Fact>
    Public Sub NewTagIsCreatedAndTakesTheIdTheServiceGives()
        Configure()

        ' No ID is set, so Load gives a new tag; only the fake's AddTag assigns ids, so finding
        ' the tag stored under the arbiter's id shows it was added.
        Dim arbiter As New TagArbiter
        arbiter.Load()
        arbiter.InnerTarget.Name = "Urgent"
        arbiter.Save()
        arbiter.Commit()

        ' The id is read from the screen model after Commit, which shows the id the service gave
        ' came back to the arbiter's target.
        Dim id = arbiter.InnerTarget.ID
        Assert.True(id.HasValue)
        Assert.Equal("Urgent", FakeTagService.Tags(id.Value).Name)
    End Sub

End Class
