Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Forms
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms

''' <summary>
''' An entity's form as the hub's document and form controllers reach it: the canvas service loads it with
''' the entity's values, and the form service saves what the user filled in when the form's button submits it.
''' </summary>
<Collection("AutoMapper")>
Public Class CanvasFormTests

    Public Sub New()
        Server.Init()
    End Sub

    Private Shared Function NewEntity(name As String) As Integer
        Dim customID = "test." & Guid.NewGuid().ToString("N")
        Using New DataSession
            CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable], [IsRoot]) VALUES (:id, 'Customer', 'customer', 1, 1)") _
                .SetString("id", customID).ExecuteUpdate()
            CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) SELECT [EntityTypeID], :name, 1 FROM [dbo].[Entity_Type] WHERE [CustomID] = :id") _
                .SetString("name", name).SetString("id", customID).ExecuteUpdate()
            Return EntityBase.Find(customID, name).Single()
        End Using
    End Function

    Private Shared Function NewForm(button As Guid) As Guid
        Using New DataSession
            Dim doc As New CanvasDocument(CanvasType.Form)
            Dim content = doc.Content
            content.Elements.Add(New EntityNameField With {.ID = Guid.NewGuid()})
            content.Elements.Add(New FormButton With {.ID = button})
            doc.SetContent(content)
            doc.Persist()
            Return doc.Id
        End Using
    End Function

    <Fact>
    Public Sub AnEntityFormOpensWithTheEntitysNameAndSubmitsTheNewOne()
        Using CurrentUser.AsUser("admin")
            Dim entityID = NewEntity("Acme")
            Dim button = Guid.NewGuid()
            Dim documentID = NewForm(button)

            Dim loaded = New CanvasServiceClient().LoadActualDocument(New DocumentRequest With {.DocumentID = documentID, .EntityID = entityID})
            Assert.False(loaded.HasError, loaded.Error?.Message)
            Dim name = loaded.Data.Elements.OfType(Of EntityNameFieldDTO)().Single()
            Assert.Equal("Acme", name.Value)

            name.Value = "Acme Ltd"
            Dim submitted = New FormServiceClient().SubmitForm(New SubmitFormRequest With {.Document = loaded.Data, .EntityID = entityID, .FormButtonID = button})
            Assert.False(submitted.HasError, submitted.Error?.Message)
            Assert.False(submitted.Data.HasValidationErrors)

            Using New DataSession
                Assert.Equal("Acme Ltd", EntityBase.Load(entityID).Name)
            End Using
        End Using
    End Sub

End Class
