Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Processes
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Processes
Imports LorroZa.Web.Hub.Controllers.Canvas
Imports CoreProcess = LorroZa.Core.Canvas.Process
Imports WebProcess = LorroZa.Web.UI.Canvas.Elements.Process

''' <summary>
''' An entity's process on its canvas as the hub's document controller serves it: the decisions it lists and the
''' decision buttons it enables.
''' </summary>
<Collection("AutoMapper")>
Public Class CanvasProcessTests

    ''' <summary>
    ''' Server.Init installs the database and starts the services only the first time, because its
    ''' Done flag makes later calls return at once; each test instance still runs both calls, and
    ''' Configure always runs after the server is up.
    ''' </summary>
    Public Sub New()
        Server.Init()
        CanvasMappingTests.Configure()
    End Sub

    ''' <summary>
    ''' Unwraps a service response and fails the test with the error's message when HasError is set,
    ''' so each later step can use the plain data without checking it.
    ''' </summary>
    Private Shared Function Ok(Of T)(resp As Sydatra.Services.ServiceResponse(Of T)) As T
        Assert.False(resp.HasError, resp.Error?.Message)
        Return resp.Data
    End Function

    ''' <summary>
    ''' Everything is set up under the administrator. The test then loads one document for the
    ''' administrator and again for a newly added user, so the only difference between the two views
    ''' is who is asking.
    ''' </summary>
    <Fact>
    Public Sub AnAdminOnlyDecisionWhoseExpressionHoldsIsNeitherListedNorEnabledForAUserWhoIsNoAdministrator()
        ' Eight hex characters from a new GUID go into every name and custom ID below, so nothing
        ' this test creates clashes with rows already in the shared database.
        Dim unique = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim entityID As Integer, documentID As Guid
        Using CurrentUser.AsUser("admin")
            Dim tag = "tag" & unique
            Assert.False(New LorroZa.Services.Tags.TagServiceClient().AddTag(New LorroZa.Services.Tags.TagDTO With {.Name = tag}).HasError)
            ' The expression's text is the tag's name, and the entity below carries that tag,
            ' which is what makes the expression hold for it.
            Dim expressionID = Ok(New LorroZa.Services.Expressions.ExpressionServiceClient().AddExpression(New LorroZa.Services.Expressions.ExpressionDTO With {.Name = "expr" & unique, .Text = tag}))
            Dim typeID As Integer
            ' The entity type and entity are created inside their own data session; only their ids
            ' leave it, for the service calls that follow.
            Using New DataSession
                Dim type = EntityType.Create("test." & unique, "deal", "Deal")
                typeID = type.Id
                Dim ent = type.CreateEntity("Big deal")
                ent.Tags.Add(tag)
                entityID = ent.Id
            End Using

            Dim procs = New ProcessServiceClient()
            ' Each Add returns the new node's id, which becomes the next node's ParentID, building
            ' process → key → stage "Open" → decision "Win".
            Dim procID = Ok(procs.AddProcess(New ProcessDTO With {.EntityTypeID = typeID, .Name = "Sales"})).Value
            Dim keyID = Ok(procs.AddProcessNode(New ProcessTreeNodeDTO With {.Type = "key", .ParentID = procID, .Name = "Pipeline", .Icon = "key.png"})).Value
            Dim openID = Ok(procs.AddProcessNode(New ProcessTreeNodeDTO With {.Type = "stage", .ParentID = keyID, .Name = "Open", .Icon = "stage.png"})).Value
            Dim winID = Ok(procs.AddProcessNode(New ProcessTreeNodeDTO With {.Type = "decision", .ParentID = openID, .Name = "Win", .Icon = "decision.png"})).Value
            Dim statusID = Ok(New ProcessStatusServiceClient().AddStatus(New ProcessStatusDTO With {.ProcessID = procID, .Name = "Active", .Icon = "go.png"})).Value
            ' The decision is saved on the decision node's id. Its CustomID is what the
            ' DecisionButton below refers to, and the tag lists are given empty.
            Dim saved = New ProcessDecisionServiceClient().SaveDecision(New ProcessDecisionDTO With {
                .ID = winID, .Name = "Win", .CustomID = "win." & unique, .IsAdminOnly = True, .ExpressionID = expressionID,
                .TagsAdded = New Sydatra.Services.Collections.StringCollection, .TagsRemoved = New Sydatra.Services.Collections.StringCollection})
            Assert.False(saved.HasError, saved.Error?.Message)

            ' The entity is put at stage "Open", the stage that holds "Win", so the decision
            ' applies to it.
            Using New DataSession
                EntityBase.Load(entityID).AssignProcess(ProcessStage.Load(openID), ProcessStatus.Load(statusID))
                Dim doc As New CanvasDocument(CanvasType.Explorer)
                Dim content = doc.Content
                content.Elements.Add(New CoreProcess.ProcessDecisions With {.ID = Guid.NewGuid()})
                content.Elements.Add(New CoreProcess.DecisionButton With {.ID = Guid.NewGuid(), .Decision = "win." & unique})
                ' Edits to Content are written back with SetContent before Persist stores the
                ' document.
                doc.SetContent(content)
                doc.Persist()
                documentID = doc.Id
            End Using

            Dim user = "user" & unique
            ' The new user is given no administrator rights, which is exactly what the admin-only
            ' flag tests.
            Assert.False(New LorroZa.Services.Security.UserServiceClient().AddUser(New LorroZa.Services.Security.UserDTO With {.Name = user, .Email = user & "@example.test"}).HasError)

            ' The administrator is offered the decision.
            Dim shown = DirectCast(DirectCast(New DocumentController().Load(entityID, documentID), JsonNetResult).Data, Document)
            ' The administrator's list has exactly one decision, "Win", and the button is enabled.
            Assert.Equal("Win", Assert.Single(shown.Elements.OfType(Of WebProcess.ProcessDecisions)().Single().Decisions).Name)
            Assert.True(shown.Elements.OfType(Of WebProcess.DecisionButton)().Single().Enabled)

            Using CurrentUser.AsUser(user)
                Dim form = DirectCast(DirectCast(New DocumentController().Load(entityID, documentID), JsonNetResult).Data, Document)
                Dim list = form.Elements.OfType(Of WebProcess.ProcessDecisions)().Single()
                ' The current stage is still shown, so an empty list means the decision was
                ' filtered out, not that no stage was found.
                Assert.Equal("Open", list.CurrentStage.Name)
                Assert.Empty(list.Decisions)
                Assert.False(form.Elements.OfType(Of WebProcess.DecisionButton)().Single().Enabled)
            End Using
        End Using
    End Sub

End Class
