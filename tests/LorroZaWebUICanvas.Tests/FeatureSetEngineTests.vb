Imports System.IO
Imports System.Web
Imports AutoMapper
Imports LorroZa.Web
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.Modules

''' <summary>
''' A feature set's arbiter loading its target through the engine, and the posted features saved
''' into it and committed, with the commit's error codes mapped to the features' properties.
''' </summary>
<Collection("AutoMapper")>
Public Class FeatureSetEngineTests

    Public Class NoteDTO
        Public Property Title As String
    End Class

    Public Class Note
        Public Property Title As String
    End Class

    ''' <summary>
    ''' Stands for a service: loads the stored note, and keeps what is committed unless the title
    ''' is empty (error code 7).
    ''' </summary>
    Public Class NoteArbiter
        Inherits Arbiter(Of NoteDTO, Note)

        ''' <summary>
        ''' Shared by every test that uses NoteArbiter. Start resets it, and the "AutoMapper"
        ''' collection keeps these tests from running in parallel.
        ''' </summary>
        Public Shared Stored As NoteDTO

        Public Sub New()
            TargetType = GetType(Note).FullName
        End Sub

        ''' <summary>
        ''' Returns a copy, so edits to the loaded DTO leave Stored untouched until OnCommit
        ''' replaces it.
        ''' </summary>
        Protected Overrides Function OnLoad() As NoteDTO
            Return New NoteDTO With {.Title = Stored.Title}
        End Function

        Protected Overrides Sub OnCommit(dto As NoteDTO)
            ' Either a Nothing or an empty title is refused with code 7 and leaves Stored as it
            ' was; any other title replaces Stored with the committed DTO.
            If String.IsNullOrEmpty(dto.Title) Then Errors.AddError(7, "A title is required.") Else Stored = dto
        End Sub
    End Class

    Public Class NoteTitleFeature
        Inherits Feature(Of Note)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' MapErrorCodes(7) ties the arbiter's error 7 to this property, which is how the commit
        ''' test finds the violation on "Title".
        ''' </summary>
        <StringEditor, MapErrorCodes(7)>
        Public Property Title As String

        Public Overrides Sub Load()
            Title = Target.Title
        End Sub

        Public Overrides Sub Save()
            Target.Title = Title
        End Sub
    End Class

    ''' <summary>
    ''' Runs once per process, registering the editor modules and the Note feature set with its one
    ''' group and one feature.
    ''' </summary>
    Shared Sub New()
        LorroZa.Web.UI.FeatureSets.Modules.EditorModules.RegisterDefaultModules()
        Configuration.Current.RegisterFeatureSet(Of Note)().RegisterGroup("general", "General").RegisterFeature(Of NoteTitleFeature)()
    End Sub

    ''' <summary>
    ''' Gives each test fresh mappings, a stored note titled "Minutes", and an arbiter with the
    ''' given id.
    ''' </summary>
    Private Shared Function Start(id As Integer?) As TargetContext
        Mapper.Reset()
        Mapper.CreateMap(Of NoteDTO, Note)()
        Mapper.CreateMap(Of Note, NoteDTO)()
        NoteArbiter.Stored = New NoteDTO With {.Title = "Minutes"}
        Return New TargetContext(New NoteArbiter With {.ID = id})
    End Function

    ''' <summary>
    ''' The features that the client posts back: the set activated for the context, edited.
    ''' </summary>
    Private Shared Function Post(context As TargetContext, title As String) As TargetContext
        ' Activating the registered set builds new features for the context without loading them,
        ' so the title set here is the only value they carry.
        context.FeatureSet = Configuration.Current.GetFeatureSet(GetType(Note)).Activate(context)
        context.FeatureSet.GetFeature(Of NoteTitleFeature)().Title = title
        Return context
    End Function

    <Fact>
    Public Sub LoadFillsTheFeaturesAndTheirEditorsFromTheStoredTarget()
        Dim context = FeatureSetEngine.Process(Start(1), FeatureSetEngineAction.Load, False)

        Assert.Equal("Minutes", context.FeatureSet.GetFeature(Of NoteTitleFeature)().Title)
        ' There is one editor, for Title. Its Uid is the property's name and its Feature the
        ' feature's class name, both starting lower-case.
        Dim editor = Assert.Single(context.Editors).Editor
        Assert.Equal("title", editor.Uid)
        Assert.Equal("noteTitleFeature", editor.Feature)
    End Sub

    <Fact>
    Public Sub ACommitErrorBecomesAViolationOnThePropertyThatMapsItsCode()
        ' Save runs within a current request, which is cleared again in Finally.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/hub/target/save", ""), New HttpResponse(New StringWriter()))
        Try
            ' The empty title makes OnCommit add error 7 instead of storing.
            FeatureSetEngine.Process(Post(Start(1), ""), FeatureSetEngineAction.Save, False)

            Assert.Equal("Minutes", NoteArbiter.Stored.Title)
            Dim violation = Assert.Single(RuleViolationManager.ValidationViolations)
            Assert.Equal("Title", violation.PropertyName)
            Assert.Equal("A title is required.", violation.Message)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

End Class
