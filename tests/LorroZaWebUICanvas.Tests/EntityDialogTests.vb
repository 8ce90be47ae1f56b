Imports System.IO
Imports System.Web
Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.Shared.Modules.Entities
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Modules
Imports CoreForms = LorroZa.Core.Canvas.Forms
Imports WebForms = LorroZa.Web.UI.Canvas.Elements.Forms

''' <summary>
''' The entity dialog that the Hub's Target controller serves (EntityDialogArbiter, with the feature set of the part's
''' registrar) creating an entity on the server's form service: refused while the required name is empty, with
''' nothing stored, then stored once it is given.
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
    ''' The create dialog loaded as Target/Edit loads it, its name field given the value, and saved as Target/Save
    ''' saves it, within a request.
    ''' </summary>
    Private Shared Function Create(typeID As Integer, name As String) As EntityDialogArbiter
        Dim arbiter As New EntityDialogArbiter()
        arbiter.Properties("entityTypeId") = typeID
        Dim context = FeatureSetEngine.Process(New TargetContext(arbiter), FeatureSetEngineAction.Load, False)
        context.FeatureSet.GetFeatureList().OfType(Of CanvasFeature)().Single().Document.Elements.OfType(Of WebForms.EntityNameField)().Single().Value = name
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/hub/target/save", ""), New HttpResponse(New StringWriter()))
        FeatureSetEngine.Process(context, FeatureSetEngineAction.Save, True)
        Return arbiter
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
                Assert.True(refused.Errors.HasErrors)
                Dim answer = DirectCast(LorroZa.Web.RuleViolationManager.ValidationViolations.Single().Tags("canvas-response"), EntityResponse)
                Assert.Equal({nameField.ID}, answer.ValidationErrors.Keys)
                Assert.Empty(Names(typeID))

                Assert.False(Create(typeID, "Acme").Errors.HasErrors)
                Assert.Equal({"Acme"}, Names(typeID))
            Finally
                HttpContext.Current = Nothing
            End Try
        End Using
    End Sub

End Class
