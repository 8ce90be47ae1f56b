Imports AutoMapper
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Security
Imports LorroZa.Web.Shared.Modules.Entities
Imports LorroZa.Web.Shared.Modules.Rules
Imports Sydatra.Services

''' <summary>
''' The entity dialog's arbiter: an entity's form loaded, edited and saved through the form service
''' registered in process, with the maps of the part's MappingRegistrar.
''' </summary>
<Collection("AutoMapper")>
Public Class EntityDialogArbiterTests

    ''' <summary>
    ''' Serves entity 7 ("North Campus"). An edit whose ACL both allows and denies a bit to one
    ''' identity is answered with a validation error; any other edit renames the entity.
    ''' </summary>
    Public Class FakeFormService
        Implements IFormService

        ''' <summary>
        ''' Shared so the test can inspect the request the arbiter sent. Each EditEntity call
        ''' overwrites it, and it is not cleared between tests.
        ''' </summary>
        Public Shared LastEdit As EditEntityRequest

        ''' <summary>
        ''' Only entity 7 exists; any other ID answers with error 12. Entity 7's ACL has a single
        ''' entry: identity 3, "Editors", with allowed bits 1 and no denied bits.
        ''' </summary>
        Public Function GetFormInfo(req As FormInfoRequest) As ServiceResponse(Of FormInfoDTO) Implements IFormService.GetFormInfo
            If req.EntityID <> 7 Then Return New ServiceResponse(Of FormInfoDTO) With {.Error = New ServiceError(12, "Entity not found.")}
            Dim acl As New ACL_DTO With {.Type = ACL_Type.Entity, .ACEs = New ACE_Collection From {
                New ACE_DTO With {.IdentityID = 3, .IdentityName = "Editors", .Allowed = 1}}}
            Return New ServiceResponse(Of FormInfoDTO)(New FormInfoDTO With {
                .EntityID = 7, .EntityName = "North Campus", .EntityTypeID = 2, .EntityTypeName = "Site",
                .Security = New LorroZa.Services.Entities.SecurityDTO With {.IsEditable = True, .ACL = acl}})
        End Function

        ''' <summary>
        ''' The refusal rule is a bitwise test per entry. Allowed 1 and Denied 1 give 1 And 1 = 1,
        ''' which is not 0, so the edit is refused. Allowed 3 and Denied 0 give 0, so the entity is
        ''' renamed. A refused edit keys its error by a fresh Guid and leaves EntityName unset.
        ''' </summary>
        Public Function EditEntity(req As EditEntityRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.EditEntity
            ' Recorded before the check, so even a refused edit can be inspected.
            LastEdit = req
            Dim response As New EntityResponse With {.EntityID = req.EntityID}
            If req.ACL.ACEs.Any(Function(ace) (ace.Allowed And ace.Denied) <> 0) Then
                response.ValidationErrors.Add(Guid.NewGuid, "An identity may not be both allowed and denied a permission.")
            Else
                response.EntityName = "North Campus (renamed)"
            End If
            Return New ServiceResponse(Of EntityResponse)(response)
        End Function

        Public Function CreateEntity(req As CreateEntityRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.CreateEntity
            Throw New NotSupportedException()
        End Function

        Public Function CreateFile(req As CreateFileRequest) As ServiceResponse(Of FileResponse) Implements IFormService.CreateFile
            Throw New NotSupportedException()
        End Function

        Public Function CreateListData(req As CreateListDataRequest) As ServiceResponse(Of ListDataResponse) Implements IFormService.CreateListData
            Throw New NotSupportedException()
        End Function

        Public Function DeleteListData(req As DeleteListDataRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IFormService.DeleteListData
            Throw New NotSupportedException()
        End Function

        Public Function EditFile(req As EditFileRequest) As ServiceResponse(Of FileResponse) Implements IFormService.EditFile
            Throw New NotSupportedException()
        End Function

        Public Function EditListData(req As EditListDataRequest) As ServiceResponse(Of ListDataResponse) Implements IFormService.EditListData
            Throw New NotSupportedException()
        End Function

        Public Function QueryEntities(viewID As Integer, text As String) As ServiceResponse(Of EntityResults) Implements IFormService.QueryEntities
            Throw New NotSupportedException()
        End Function

        Public Function QueryParents(childTypeID As Integer, text As String) As ServiceResponse(Of EntityResults) Implements IFormService.QueryParents
            Throw New NotSupportedException()
        End Function

        Public Function QueryUsers(viewID As Integer, text As String) As ServiceResponse(Of UserResults) Implements IFormService.QueryUsers
            Throw New NotSupportedException()
        End Function

        Public Function SubmitForm(req As SubmitFormRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.SubmitForm
            Throw New NotSupportedException()
        End Function

        Public Function ValidateForm(req As ValidateRequest) As ServiceResponse(Of ValidateResponse) Implements IFormService.ValidateForm
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Runs once for the class, before the first test, so every arbiter resolves the form service
    ''' to this class.
    ''' </summary>
    Shared Sub New()
        ServiceLocator.RegisterService(GetType(IFormService), GetType(FakeFormService))
    End Sub

    ''' <summary>
    ''' AutoMapper's static configuration is reset and rebuilt with MappingRegistrar's maps on every
    ''' call. Tests sharing the "AutoMapper" collection are not run in parallel by xUnit, so this
    ''' reset cannot disturb another test's maps.
    ''' </summary>
    Private Shared Function LoadEntity7() As EntityDialogArbiter
        Mapper.Reset()
        Mapper.AddProfile(New MappingRegistrar)
        Dim arbiter As New EntityDialogArbiter
        arbiter.Properties("entityId") = CType(7, Integer?)
        ' Load fetches entity 7's form info from FakeFormService through the locator, so the ID,
        ' name and single ACL entry asserted below come from that fake.
        arbiter.Load()
        Return arbiter
    End Function

    <Fact>
    Public Sub EntityIsLoadedAndItsAclSavedThroughTheFormService()
        Dim arbiter = LoadEntity7()
        Assert.Equal(7, arbiter.ID)
        Assert.Equal("North Campus", arbiter.InnerTarget.EntityName)
        Dim ace = arbiter.InnerTarget.Security.ACL.Aces.Single()
        Assert.Equal("Editors", ace.Name)

        ' Allow 3 sets bits 1 and 2. With nothing denied, 3 And 0 = 0, so the fake accepts the
        ' edit and renames the entity.
        ace.Allow = 3
        ' Save then Commit sends the edit. The rename appears both in InnerTarget and in the
        ' "scriptResponse" output, which shows the service's response flowing back into the
        ' arbiter.
        arbiter.Save()
        arbiter.Commit()

        Assert.False(arbiter.Errors.HasErrors)
        Assert.Equal(7, FakeFormService.LastEdit.EntityID)
        Assert.Equal(3, FakeFormService.LastEdit.ACL.ACEs.Single().IdentityID)
        Assert.Equal(3, FakeFormService.LastEdit.ACL.ACEs.Single().Allowed)
        Assert.Equal("North Campus (renamed)", arbiter.InnerTarget.EntityName)
        Assert.Equal("North Campus (renamed)", DirectCast(arbiter.Output("scriptResponse"), EntityResponseUIO).EntityName)
    End Sub

    <Fact>
    Public Sub RefusedValueIsKeptAsACanvasErrorAndTheNameStays()
        Dim arbiter = LoadEntity7()
        Dim ace = arbiter.InnerTarget.Security.ACL.Aces.Single()
        ' The entry is already allowed 1, and now it is also denied 1. Since 1 And 1 = 1, the fake
        ' answers with a validation error.
        ace.Deny = 1
        arbiter.Save()
        arbiter.Commit()

        ' The refusal is kept under key -1 as "Canvas Errors", tagged "canvas-response".
        ' InnerTarget keeps the loaded name because no rename came back.
        Dim err = arbiter.Errors.GetError(-1)
        Assert.Equal("Canvas Errors", err.ErrorMessage)
        Assert.True(err.Tags.ContainsKey("canvas-response"))
        Assert.Equal("North Campus", arbiter.InnerTarget.EntityName)
    End Sub

End Class
