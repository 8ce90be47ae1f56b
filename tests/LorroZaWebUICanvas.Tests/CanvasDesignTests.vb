Imports Sydatra.Core.Security
Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Canvas

''' <summary>
''' A canvas document designed through the UI service, as the designer's controller and the folder's form
''' feature call it: the user's saved draft is dropped by a revert and becomes the document by a commit.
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
        ' The design session, which the mapping leaves to the caller.
        doc.SessionId = Guid.NewGuid()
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

    <Fact>
    Public Sub ACommittedDraftBecomesTheDocument()
        Using CurrentUser.AsUser("admin")
            Dim id = NewDocument()
            SaveDraft(id, "640px")
            Assert.Null(StoredWidth(id))

            CanvasUIService.CommitDocument(id)

            Assert.Equal("640px", StoredWidth(id))
        End Using
    End Sub

End Class
