Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Newtonsoft.Json.Linq
Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Web.Hub.Controllers
Imports LorroZa.Web.Shared.Modules.Entities
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Modules
Imports LorroZa.Web.UI.FeatureSets.Mvc
Imports CoreForms = LorroZa.Core.Canvas.Forms
Imports WebForms = LorroZa.Web.UI.Canvas.Elements.Forms

''' <summary>
''' The entity dialog that the Hub's Target controller serves (EntityDialogArbiter, with the feature set of the part's
''' registrar) creating an entity on the server's form service: refused while the required name is empty, with
''' nothing stored and the field's error answered, then stored once it is given.
''' </summary>
<Collection("AutoMapper")>
Public Class EntityDialogTests

    Private Shared _registered As Boolean

    Public Sub New()
        Server.Init()
        CanvasMappingTests.Configure()
        ' As ServerManager.Init does before the services run: the permission sets.
        GetType(LorroZa.Server.ServerManager).Assembly.GetType("LorroZa.Server.Security.SecurityManager") _
            .GetMethod("Init", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, Nothing)
        ' Mono reads a memory cache's settings through the web configuration once a request is current: the form
        ' scripts' cache is opened before the dialog's request is set.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(LorroZa.Core.Rules.RuleSetCache).TypeHandle)
        If Not _registered Then Call New LorroZa.Web.Shared.Modules.FeatureSetsRegistrar().Register()
        _registered = True
    End Sub

    ''' <summary>
    ''' The create dialog loaded as Target/Edit loads it, its name field given the value, and saved by Target/Save's
    ''' filter as MVC runs it before the action, on the bound context, within a request: its answer (a refusal's) with
    ''' the status.
    ''' </summary>
    Private Shared Function Create(typeID As Integer, name As String) As (Arbiter As EntityDialogArbiter, Status As Integer, Answer As String)
        Dim arbiter As New EntityDialogArbiter()
        arbiter.Properties("entityTypeId") = typeID
        Dim context = FeatureSetEngine.Process(New TargetContext(arbiter), FeatureSetEngineAction.Load, False)
        context.FeatureSet.GetFeatureList().OfType(Of CanvasFeature)().Single().Document.Elements.OfType(Of WebForms.EntityNameField)().Single().Value = name
        Dim written As New StringWriter()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/hub/target/save", ""), New HttpResponse(written))
        Dim controller As New ControllerContext(New HttpContextWrapper(HttpContext.Current), New RouteData, New TargetController)
        Dim save As New ReflectedActionDescriptor(GetType(TargetController).GetMethod("Save"), "Save", New ReflectedControllerDescriptor(GetType(TargetController)))
        Dim executing As New ActionExecutingContext(controller, save, New Dictionary(Of String, Object) From {{"context", context}})
        save.GetCustomAttributes(GetType(ProcessFeatureSet), True).Cast(Of ProcessFeatureSet)().Single().OnActionExecuting(executing)
        executing.Result?.ExecuteResult(controller)
        Return (arbiter, HttpContext.Current.Response.StatusCode, written.ToString())
    End Function

    Private Shared Function Names(typeID As Integer) As String()
        Using New DataSession
            Return CurrentSession.CreateSQLQuery("SELECT [Name] FROM [dbo].[Entity] WHERE [EntityTypeID] = :type").SetInt32("type", typeID).List(Of String)().ToArray()
        End Using
    End Function

    <Fact>
    Public Sub AnEntityIsCreatedThroughItsDialogOnlyOnceItsRequiredNameIsGiven()
        Using CurrentUser.AsUser("admin")
            Dim typeID As Integer
            Dim nameField As New CoreForms.EntityNameField With {.ID = Guid.NewGuid()}
            Using New DataSession
                Dim type = EntityType.Create("test." & Guid.NewGuid().ToString("N"), "customer", "Customer")
                type.IsRoot = True
                Dim content = type.CreateCanvas.Content
                content.Elements.Add(nameField)
                type.CreateCanvas.SetContent(content)
                typeID = type.Id
            End Using
            Try
                Dim refused = Create(typeID, "")
                Assert.True(refused.Arbiter.Errors.HasErrors)
                Assert.Equal(400, refused.Status)
                ' The dialog shows the form's errors on their fields from the refusal's canvas-response.
                Dim answer = JArray.Parse(refused.Answer).Single()("tags")("canvas-response")("ValidationErrors")
                Assert.Equal({nameField.ID.ToString()}, DirectCast(answer, JObject).Properties().Select(Function(p) p.Name))
                Assert.Empty(Names(typeID))

                Assert.False(Create(typeID, "Acme").Arbiter.Errors.HasErrors)
                Assert.Equal({"Acme"}, Names(typeID))
            Finally
                HttpContext.Current = Nothing
            End Try
        End Using
    End Sub

End Class
