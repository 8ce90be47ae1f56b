Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Core.Security
Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.Manage.Controllers.Canvas
Imports LorroZa.Web.UI.Canvas.Design
Imports WebForms = LorroZa.Web.UI.Canvas.Elements.Forms
Imports WebCommon = LorroZa.Web.UI.Canvas.Elements.Common

''' <summary>
''' A canvas document designed through the UI service, as the designer's controller and the folder's form
''' feature call it: the user's saved draft is dropped by a revert, and the fields that the designer places become the
''' document by a commit.
''' </summary>
<Collection("AutoMapper")>
Public Class CanvasDesignTests

    Public Sub New()
        Server.Init()
        CanvasMappingTests.Configure()
    End Sub

    Private Shared Function NewDocument() As Guid
        Using New DataSession
            Dim doc As New CanvasDocument(CanvasType.Form)
            doc.Persist()
            Return doc.Id
        End Using
    End Function

    Private Shared Sub SaveDraft(id As Guid, width As String)
        Dim doc = CanvasUIService.LoadDocument(id)
        doc.Width = width
        Assert.False(CanvasUIService.SaveDocument(doc).HasSaveErrors)
    End Sub

    Private Shared Function StoredWidth(id As Guid) As String
        Using New DataSession
            Dim width As String = Nothing
            CanvasDocument.Load(id).Content.Attributes.TryGetValue("Width", width)
            Return width
        End Using
    End Function

    <Fact>
    Public Sub ARevertedDraftLeavesTheDocumentAsCommitted()
        Using CurrentUser.AsUser("admin")
            Dim id = NewDocument()
            SaveDraft(id, "640px")
            Assert.Equal("640px", CanvasUIService.LoadDocument(id).Width)

            CanvasUIService.RevertDocument(id)

            Assert.Null(CanvasUIService.LoadDocument(id).Width)
            Assert.Null(StoredWidth(id))
        End Using
    End Sub

    ''' <summary>
    ''' An image button from the toolbox is saved with the draft; the server keeps it as the one element that it holds
    ''' for images, so it loads back as an image with its tooltip.
    ''' </summary>
    <Fact>
    Public Sub AnImageButtonFromTheToolboxIsSavedWithTheDraft()
        Using CurrentUser.AsUser("admin")
            Dim id = NewDocument()
            Dim button = New WebCommon.ToolboxImageButton().Instance
            button.ComponentID = Guid.NewGuid().ToString()
            button.Tooltip = "Open"
            Dim draft = CanvasUIService.LoadDocument(id)
            draft.Elements.Add(button)
            Assert.False(CanvasUIService.SaveDocument(draft).HasSaveErrors)

            Dim loaded = DirectCast(CanvasUIService.LoadDocument(id).Elements.Single(), WebCommon.Image)
            Assert.Equal(button.ComponentID, loaded.ComponentID)
            Assert.Equal("Open", loaded.Tooltip)
        End Using
    End Sub

    Private Shared Function Answer(result As ActionResult) As Object
        Return DirectCast(result, JsonNetResult).Data
    End Function

    ''' <summary>
    ''' The designer as its controller serves it: the entity's name and description fields taken from the toolbox's form
    ''' fields and its form button, set up by the server, the description made required and validated, all placed on the
    ''' loaded draft of a folder's form and saved with it; the commit stores them in the document.
    ''' </summary>
    <Fact>
    Public Sub FieldsPlacedFromTheToolboxAreCommittedWithTheDocument()
        Using CurrentUser.AsUser("admin")
            Dim id = NewDocument()
            Dim designer As New CanvasController()
            Dim toolbox = DirectCast(Answer(designer.LoadToolBox()), List(Of ToolBoxItem))
            Dim fields = DirectCast(toolbox.OfType(Of WebForms.FormFieldAction)().Single().Parameters("FieldMap"), Dictionary(Of String, Element))

            Dim button = toolbox.OfType(Of WebForms.ToolBoxFormButton)().Single().Instance
            Dim placed = DirectCast(Answer(designer.InitDesignElements(New List(Of Element) From {fields("name"), fields("description"), button})), List(Of Element))
            Assert.Equal("Entity Description", DirectCast(placed(1), WebForms.EntityDescriptionField).DefaultLabel)
            ' The client names the elements that it places.
            For Each element In placed
                element.ComponentID = Guid.NewGuid().ToString()
            Next
            DirectCast(placed(1), WebForms.EntityDescriptionField).IsRequired = True
            placed(1) = DirectCast(Answer(designer.ValidateElement(placed(1))), Element)

            Dim draft = DirectCast(Answer(designer.LoadDocument(id)), Document)
            draft.Elements.AddRange(placed)
            Assert.False(DirectCast(Answer(designer.SaveDocument(draft)), SaveResponse).HasSaveErrors)
            designer.CommitDocument(id)

            Using New DataSession
                Dim stored = CanvasDocument.Load(id).Content.Elements
                Assert.Equal(placed.Select(Function(e) Guid.Parse(e.ComponentID)), stored.Select(Function(e) e.ID))
                Assert.True(stored.OfType(Of LorroZa.Core.Canvas.Forms.EntityDescriptionField)().Single().IsRequired)
            End Using
        End Using
    End Sub

End Class
