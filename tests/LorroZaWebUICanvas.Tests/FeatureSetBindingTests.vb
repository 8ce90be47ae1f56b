Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports AutoMapper
Imports Newtonsoft.Json.Linq
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Modules
Imports LorroZa.Web.UI.FeatureSets.Mvc
Imports Sydatra.Client.Serialization
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Web.UI.Canvas.Tests.FeatureSetEngineTests

''' <summary>
''' A feature set's round trip through the browser: the JSON of a target's editor, posted back to a
''' Save action with one value changed, bound by the feature set binders (as BinderConfig registers
''' them) and saved by ProcessFeatureSet into the arbiter's target.
''' </summary>
<Collection("AutoMapper")>
Public Class FeatureSetBindingTests

    ''' <summary>
    ''' Stands in for the Hub's Target controller. The attribute runs the engine's Save on the bound
    ''' context before the body, and the body only answers the processed context as a TargetResult
    ''' written by JsonNetResult.
    ''' </summary>
    Public Class NoteController
        Inherits System.Web.Mvc.Controller

        <ProcessFeatureSet(action:=FeatureSetEngineAction.Save, validate:=False)>
        Function Save(context As TargetContext) As ActionResult
            Return JsonNetResult.GetResult(New TargetResult(ProcessFeatureSet.GetProcessedContext(Me)))
        End Function
    End Class

    ''' <summary>
    ''' A JSON post as the browser sends it, answered into Written.
    ''' </summary>
    Private Class JsonPost
        Inherits HttpContextBase

        ''' <summary>
        ''' Holds the posted body for the request that the controller and value provider read.
        ''' </summary>
        Private ReadOnly _request As PostedRequest
        Private ReadOnly _response As New WrittenResponse

        Public Sub New(body As String)
            _request = New PostedRequest(body)
        End Sub

        Public ReadOnly Property Written As String
            Get
                Return _response.Written.ToString
            End Get
        End Property

        ''' <summary>
        ''' Items is borrowed from HttpContext.Current, so a current HttpContext must be set before
        ''' the action is invoked.
        ''' </summary>
        Public Overrides ReadOnly Property Items As IDictionary
            Get
                Return HttpContext.Current.Items
            End Get
        End Property

        Public Overrides ReadOnly Property Request As HttpRequestBase
            Get
                Return _request
            End Get
        End Property

        Public Overrides ReadOnly Property Response As HttpResponseBase
            Get
                Return _response
            End Get
        End Property

        Public Overrides Property User As System.Security.Principal.IPrincipal

        Private Class PostedRequest
            Inherits HttpRequestBase

            Private ReadOnly _body As Stream

            ''' <summary>
            ''' The body is encoded as UTF-8 into a memory stream. JsonValueProviderFactory reads it
            ''' through InputStream only because ContentType says application/json.
            ''' </summary>
            Public Sub New(body As String)
                _body = New MemoryStream(Text.Encoding.UTF8.GetBytes(body))
            End Sub

            Public Overrides Property ContentType As String = "application/json"

            Public Overrides ReadOnly Property InputStream As Stream
                Get
                    Return _body
                End Get
            End Property
        End Class

        Private Class WrittenResponse
            Inherits HttpResponseBase

            Public ReadOnly Written As New Text.StringBuilder

            Public Overrides Property ContentType As String

            ''' <summary>
            ''' Write appends rather than replaces, so Written holds everything the result wrote.
            ''' </summary>
            Public Overrides Sub Write(s As String)
                Written.Append(s)
            End Sub
        End Class
    End Class

    <Fact>
    Public Sub TheEditorsJsonPostedBackWithAChangedValueIsBoundAndSavedIntoTheTarget()
        ' Runs FeatureSetEngineTests' shared constructor, which registers the editor modules and
        ' Note's feature set; without it, this test would find Note unregistered whenever it runs
        ' first.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(FeatureSetEngineTests).TypeHandle)
        ' AutoMapper's configuration is global, so it is reset and both directions mapped again.
        ' Stored is reset to "Minutes" so the change to "Agenda" is visible.
        Mapper.Reset()
        Mapper.CreateMap(Of NoteDTO, Note)()
        Mapper.CreateMap(Of Note, NoteDTO)()
        NoteArbiter.Stored = New NoteDTO With {.Title = "Minutes"}
        ' These registrations are global to MVC and stay in place for later tests in the process.
        ModelBinders.Binders.DefaultBinder = New LorroZa.Web.Binders.ModelBinderBase
        ModelBinders.Binders(GetType(IArbiter)) = New ArbiterBinder
        ModelBinders.Binders(GetType(ArbiterAttribute)) = New ArbiterAttributeBinder
        ModelBinders.Binders(GetType(IFeatureSet)) = New IFeatureSetBinder
        ModelBinders.Binders(GetType(IFeatureGroup)) = New IFeatureGroupBinder
        ModelBinders.Binders(GetType(IFeature)) = New FeatureBinder
        Try
            ' What Target/Edit answers: the editor of the loaded target, as JsonNetResult writes it.
            Dim loaded = FeatureSetEngine.Process(New TargetContext(New NoteArbiter With {.ID = 1}), FeatureSetEngineAction.Load, False)
            ' Encoding the editor and taking its Context gives exactly what the browser posts
            ' back. Groups[0].Features[0] is the single "general" group's NoteTitleFeature.
            Dim context = JObject.Parse(JsonNet.Encode(New TargetEditor(loaded)))("Context")
            context("FeatureSet")("Groups")(0)("Features")(0)("Title") = "Agenda"

            ' The key "context" matches the name of Save's parameter, which is how the binder
            ' finds the value.
            Dim post As New JsonPost(New JObject(New JProperty("context", context)).ToString)
            Dim controller As New NoteController With {.ValidateRequest = False}
            controller.ControllerContext = New ControllerContext(post, New RouteData, controller)
            ' The value provider is built from the JSON post before HttpContext.Current is set.
            controller.ValueProvider = New JsonValueProviderFactory().GetValueProvider(controller.ControllerContext)
            ' Mono reads the settings of JavaScriptSerializer and of MVC's metadata cache through the web
            ' configuration once a request is current: both are opened before it is set.
            ModelMetadataProviders.Current.GetMetadataForType(Nothing, GetType(TargetContext))
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/hub/target/save", ""), New HttpResponse(New StringWriter()))

            ' InvokeAction returns True only when the action was found and run.
            Assert.True(New ControllerActionInvoker().InvokeAction(controller.ControllerContext, "Save"))

            ' Both the stored note and the JSON answer's Target carry the changed title, so the
            ' binding reached the arbiter's commit.
            Assert.Equal("Agenda", NoteArbiter.Stored.Title)
            Assert.Equal("Agenda", JObject.Parse(post.Written)("Target")("Title").ToString)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

End Class
