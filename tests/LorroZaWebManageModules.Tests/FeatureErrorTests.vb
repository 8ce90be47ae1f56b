Imports System.IO
Imports System.Web
Imports AutoMapper
Imports LorroZa.Services.Rules
Imports LorroZa.Web
Imports LorroZa.Web.Manage.Modules.Rules
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Modules
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks

''' <summary>
''' A Manage feature saved through the engine: the code of the error that its service answers is
''' shown on the field that maps it.
''' </summary>
<Collection("AutoMapper")>
Public Class FeatureErrorTests

    ''' <summary>Keeps tags by id; a name that another tag holds is refused with code 1, as the server does.</summary>
    Public Class FakeRuleScriptTagService
        Implements IRuleScriptTagService

        ''' <summary>
        ''' Shared, so the tags seeded by the test are the ones that the instance reached through
        ''' the service locator reads and writes.
        ''' </summary>
        Public Shared ReadOnly Tags As New Dictionary(Of Guid, RuleScriptTagDTO)

        Public Function LoadTag(tagID As Guid) As ServiceResponse(Of RuleScriptTagDTO) Implements IRuleScriptTagService.LoadTag
            Dim tag = Tags(tagID)
            ' A new DTO is answered instead of the stored one, so edits on the loaded side cannot
            ' change the stored entry; it changes only when SaveTag stores.
            Return New ServiceResponse(Of RuleScriptTagDTO)(New RuleScriptTagDTO With {.ID = tag.ID, .Name = tag.Name, .Color = tag.Color})
        End Function

        Public Function SaveTag(tag As RuleScriptTagDTO) As ServiceResponse Implements IRuleScriptTagService.SaveTag
            ' Any other tag with the same name refuses the save: renaming "Later" to "Urgent"
            ' finds the "Urgent" entry under a different id and answers the contract's InvalidName
            ' code.
            If Tags.Values.Any(Function(t) t.ID <> tag.ID AndAlso t.Name = tag.Name) Then Return New ServiceResponse With {.Error = New ServiceError(IRuleScriptTagService.Error.InvalidName, "Name must be unique.")}
            ' This is reached only for a unique name, so a refused tag keeps its stored name.
            Tags(tag.ID.Value) = tag
            Return New ServiceResponse
        End Function

        Public Function AddTag(tag As RuleScriptTagDTO) As ServiceResponse(Of Guid?) Implements IRuleScriptTagService.AddTag
            Throw New NotSupportedException()
        End Function

        Public Function DeleteTags(tagIDs As GuidCollection) As ServiceResponse(Of TaskDTO) Implements IRuleScriptTagService.DeleteTags
            Throw New NotSupportedException()
        End Function

        Public Function GetTags() As ServiceResponse(Of RuleScriptTagListDTO) Implements IRuleScriptTagService.GetTags
            Throw New NotSupportedException()
        End Function

        Public Function GetScriptTags(scriptIDs As GuidCollection) As ServiceResponse(Of RuleScriptTagListDTO) Implements IRuleScriptTagService.GetScriptTags
            Throw New NotSupportedException()
        End Function

        Public Function AddScriptTags(scriptID As Guid, tags As StringCollection) As ServiceResponse Implements IRuleScriptTagService.AddScriptTags
            Throw New NotSupportedException()
        End Function

        Public Function RemoveScriptTags(scriptID As Guid, tags As StringCollection) As ServiceResponse Implements IRuleScriptTagService.RemoveScriptTags
            Throw New NotSupportedException()
        End Function

        Public Function UpdateScriptTags(req As UpdateScriptTagsRequest) As ServiceResponse(Of TaskDTO) Implements IRuleScriptTagService.UpdateScriptTags
            Throw New NotSupportedException()
        End Function

        Public Function ValidateExpression(text As String) As ServiceResponse Implements IRuleScriptTagService.ValidateExpression
            Throw New NotSupportedException()
        End Function
    End Class

    Shared Sub New()
        ' Registered once in the shared constructor, before any test activates a feature set.
        ServiceLocator.RegisterService(GetType(IRuleScriptTagService), GetType(FakeRuleScriptTagService))
        EditorModules.RegisterDefaultModules()
        ' The rule script tag's set as FeatureSetsRegistrar registers it.
        Configuration.Current.RegisterFeatureSet(GetType(RuleScriptTagUIO)).RegisterGroup("general", "General").RegisterFeature(GetType(RuleScriptTagGeneralFeature))
    End Sub

    <Fact>
    Public Sub ATagNameThatTheServiceRefusesIsShownOnTheNameField()
        ' Reset and mapped in the test itself, since other classes in the collection reset the
        ' global Mapper.
        Mapper.Reset()
        Mapper.CreateMap(Of RuleScriptTagDTO, RuleScriptTagUIO).ReverseMap()
        ' Two tags are seeded so that the rename has another tag's name to clash with.
        Dim urgent = Guid.NewGuid, later = Guid.NewGuid
        FakeRuleScriptTagService.Tags(urgent) = New RuleScriptTagDTO With {.ID = urgent, .Name = "Urgent", .Color = "#ff0000"}
        FakeRuleScriptTagService.Tags(later) = New RuleScriptTagDTO With {.ID = later, .Name = "Later", .Color = "#00ff00"}

        ' An HttpContext is put in place for the engine's run, built from a request to the save
        ' URL and a response writing to a StringWriter; the Finally block clears it again.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/manage/target/save", ""), New HttpResponse(New StringWriter()))
        Try
            ' The arbiter is keyed to the "Later" tag, and its TargetType names the screen model
            ' whose registered feature set is fetched next.
            Dim context As New TargetContext(New RuleScriptTagArbiter With {.ID = later, .TargetType = GetType(RuleScriptTagUIO).FullName})
            ' Activate builds the set for this context, and the features it holds are the ones
            ' edited below and saved by the engine.
            context.FeatureSet = Configuration.Current.GetFeatureSet(GetType(RuleScriptTagUIO)).Activate(context)
            With context.FeatureSet.GetFeature(Of RuleScriptTagGeneralFeature)()
                ' The name is changed to the one the "Urgent" tag already holds, so the fake
                ' refuses with InvalidName.
                .Name = "Urgent"
                .Color = "#00ff00"
            End With
            ' The engine runs the save through the arbiter and the service; the service's refusal
            ' becomes a validation violation.
            FeatureSetEngine.Process(context, FeatureSetEngineAction.Save, False)

            ' The stored tag is unchanged because the fake returns before storing a clashing name.
            Assert.Equal("Later", FakeRuleScriptTagService.Tags(later).Name)
            ' Exactly one violation is expected, and it sits on the Name property with the
            ' service's message, so the error code was tied to the field.
            Dim violation = Assert.Single(RuleViolationManager.ValidationViolations)
            Assert.Equal("Name", violation.PropertyName)
            Assert.Equal("Name must be unique.", violation.Message)
        Finally
            ' Cleared so that later tests do not find this request's context.
            HttpContext.Current = Nothing
        End Try
    End Sub

End Class
