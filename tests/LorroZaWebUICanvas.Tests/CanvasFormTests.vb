Imports System.IO
Imports System.Web.Mvc
Imports Sydatra.Client.Environment
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Core.Security
Imports LorroZa.Client.Shared.Environment
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Files
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Services.Extensions
Imports LorroZa.Web.Hub.Controllers.Canvas
Imports LorroZa.Web.Shared.Modules.Rules
Imports CoreForms = LorroZa.Core.Canvas.Forms
Imports WebForms = LorroZa.Web.UI.Canvas.Elements.Forms

''' <summary>
''' Forms as the hub's canvas controllers serve them: the document loaded with the values of what it edits goes back
''' to the browser and is posted again; the form's own error comes back for a required field left empty, and what
''' the user filled in is stored.
''' </summary>
<Collection("AutoMapper")>
Public Class CanvasFormTests

    ''' <summary>
    ''' xUnit creates a new instance for every test, so this runs before each one. Server.Init comes
    ''' first, and Configure adds the client maps only on its first call.
    ''' </summary>
    Public Sub New()
        Server.Init()
        CanvasMappingTests.Configure()
    End Sub

    ''' <summary>
    ''' An entity of a new type; its type's root folder comes back in rootID.
    ''' </summary>
    Private Shared Function NewEntity(name As String, Optional ByRef rootID As Integer = 0) As Integer
        ' The Guid in "N" format (32 hex digits, no hyphens) makes each type's custom ID unique,
        ' so repeated runs against the same database do not collide.
        Dim customID = "test." & Guid.NewGuid().ToString("N")
        Using New DataSession
            Dim type = EntityType.Create(customID, "customer", "Customer")
            ' rootID is ByRef and is set from the new type's root folder before the entity row
            ' exists.
            rootID = type.RootFolder.Id
            ' The entity row is inserted directly with Status 1. It is then found again by the
            ' type's custom ID and the name. Single throws unless there is exactly one match,
            ' which the fresh type guarantees.
            CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, :name, 1)") _
                .SetInt32("type", type.Id).SetString("name", name).ExecuteUpdate()
            Return EntityBase.Find(customID, name).Single()
        End Using
    End Function

    ''' <summary>
    ''' Each element gets a new ID. The elements reach the document only through SetContent, and
    ''' persisting is left to the caller.
    ''' </summary>
    Private Shared Sub SetElements(doc As CanvasDocument, ParamArray elements As LorroZa.Core.Canvas.Element())
        Dim content = doc.Content
        For Each element In elements
            element.ID = Guid.NewGuid()
            content.Elements.Add(element)
        Next
        doc.SetContent(content)
    End Sub

    ''' <summary>
    ''' The controller actions answer with a JsonNetResult, and the payload is its Data. Any other
    ''' result type fails the DirectCast with InvalidCastException.
    ''' </summary>
    Private Shared Function Answer(result As ActionResult) As Object
        Return DirectCast(result, JsonNetResult).Data
    End Function

    <Fact>
    Public Sub AnEntityFormAnswersItsRequiredFieldThenSubmitsTheFilledValues()
        Using CurrentUser.AsUser("admin")
            Dim entityID = NewEntity("Acme")
            Dim button As New CoreForms.FormButton
            Dim documentID As Guid
            Using New DataSession
                Dim doc As New CanvasDocument(CanvasType.Form)
                ' The button is kept so that its ID can name the submitting button at Save.
                SetElements(doc, New CoreForms.EntityNameField, New CoreForms.EntityDescriptionField With {.IsRequired = True}, button)
                doc.Persist()
                documentID = doc.Id
            End Using

            ' Loading with the entity's ID fills the fields with that entity's values, which is
            ' why the name reads "Acme".
            Dim form = DirectCast(Answer(New DocumentController().Load(entityID, documentID)), Document)
            Dim name = form.Elements.OfType(Of WebForms.EntityNameField)().Single()
            Dim description = form.Elements.OfType(Of WebForms.EntityDescriptionField)().Single()
            Assert.Equal("Acme", name.Value)

            ' The Validate answer is read late-bound. The name already has a value, so only the
            ' required, empty description is reported, keyed by its ComponentID.
            Dim empty = Answer(New FormController().Validate(form))
            Assert.True(empty.hasValidationErrors)
            Assert.Equal({Guid.Parse(description.ComponentID)}, DirectCast(empty.validationErrors, IDictionary(Of Guid, String)).Keys)

            name.Value = "Acme Ltd"
            description.Value = "Key account"
            Assert.False(Answer(New FormController().Validate(form)).hasValidationErrors)
            Dim saved = DirectCast(Answer(New FormController().Save(form, entityID, button.ID)), EntityResponseUIO)
            Assert.False(saved.HasValidationErrors)

            ' A new session reads back what Save stored, rather than the form's own values.
            Using New DataSession
                Dim stored = EntityBase.Load(entityID)
                Assert.Equal("Acme Ltd", stored.Name)
                Assert.Equal("Key account", stored.Description)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A new entity type's create form submits before any form of it is designed: the entity is created under the default name.
    ''' </summary>
    <Fact>
    Public Sub AnEntityIsCreatedThroughItsNewTypesUndesignedForm()
        Using CurrentUser.AsUser("admin")
            ' added.Data is nullable: it is passed as-is to FormInfoRequest and unwrapped with
            ' .Value at CreateEntity.
            Dim added = New LorroZa.Services.EntityTypes.EntityTypeServiceClient().AddEntityType(New LorroZa.Services.EntityTypes.EntityTypeDTO With {
                .CustomID = "test." & Guid.NewGuid().ToString("N"), .Name = "Supplier", .Icon = "customer", .IsRoot = True})
            Dim forms As New LorroZa.Services.Canvas.Forms.FormServiceClient()
            Dim info = forms.GetFormInfo(New LorroZa.Services.Canvas.Forms.FormInfoRequest With {.EntityTypeID = added.Data})
            ' The service's error message, if any, becomes the assertion's message. The ?. keeps a
            ' null Error from throwing.
            Assert.False(info.HasError, info.Error?.Message)

            ' The document and ACL from GetFormInfo are posted back unchanged, so no field gives a
            ' name. The expected name is "New " followed by the type's name, "Supplier".
            Dim created = forms.CreateEntity(New LorroZa.Services.Canvas.Forms.CreateEntityRequest With {
                .EntityTypeID = added.Data.Value, .Document = info.Data.Document, .ACL = info.Data.Security.ACL})
            Assert.False(created.HasError, created.Error?.Message)

            Using New DataSession
                Assert.Equal("New Supplier", EntityBase.Load(created.Data.EntityID).Name)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AListDataRowIsAddedOnceItsRequiredFieldIsFilledAndEdited()
        Using CurrentUser.AsUser("admin")
            Dim rootID As Integer
            Dim entityID = NewEntity("Acme", rootID)
            ' The database name takes the first 8 hex characters of a Guid to stay unique between
            ' runs. IsListData makes the extension hold rows.
            Dim ext = New ExtensionServiceClient().AddExtension(New ExtensionDTO With {.Name = "Orders", .DatabaseName = "Orders_" & Guid.NewGuid().ToString("N").Substring(0, 8), .IsListData = True})
            Dim item = New ColumnServiceClient().AddColumn(New ColumnDTO With {.ExtensionID = ext.Data, .TypeID = "string", .Name = "Item", .Properties = New ColumnProperties})
            Dim quantity = New ColumnServiceClient().AddColumn(New ColumnDTO With {.ExtensionID = ext.Data, .TypeID = "int32", .Name = "Quantity", .Properties = New ColumnProperties})
            ' The list-data folder sits under the entity type's root folder, with form type
            ' "list.data" bound to the extension.
            Dim folder = New ExplorerModelServiceClient().AddFolder(New AddFolderRequest With {.ParentID = rootID, .Name = "Orders", .IsActive = True, .FormTypeID = "list.data", .ExtensionID = ext.Data})
            Assert.False(folder.HasError, folder.Error?.Message)
            Dim documentID As Guid
            Using New DataSession
                Dim doc = DirectCast(ExplorerFolder.Load(folder.Data.Value).Form, ListDataForm).Document
                ' Item is required and Quantity is not. The document comes from the folder's form,
                ' cast to ListDataForm.
                SetElements(doc, New CoreForms.StringField With {.ColumnID = item.Data.Value, .IsRequired = True}, New CoreForms.Int32Field With {.ColumnID = quantity.Data.Value})
                documentID = doc.Id
            End Using

            Dim form = DirectCast(Answer(New DocumentController().Load(entityID, documentID)), Document)
            Dim itemField = form.Elements.OfType(Of WebForms.StringField)().Single()
            ' Quantity is set to 12 while Item is left empty, so the first Create must be refused.
            form.Elements.OfType(Of WebForms.Int32Field)().Single().Value = 12
            Dim rows As New ListItemController()

            ' The refusal comes back as a response, not an exception. Its only error key is the
            ' Item field's ComponentID.
            Dim refused = DirectCast(Answer(rows.Create(form, entityID, folder.Data.Value, ext.Data.Value)), ListDataResponseUIO)
            Assert.Equal({Guid.Parse(itemField.ComponentID)}, refused.ValidationErrors.Keys)

            itemField.Value = "Widgets"
            ' The same form, posted again with Item filled, adds the row and returns its RowID for
            ' the Edit call.
            Dim added = DirectCast(Answer(rows.Create(form, entityID, folder.Data.Value, ext.Data.Value)), ListDataResponseUIO)
            Assert.False(added.HasValidationErrors)
            itemField.Value = "Gadgets"
            ' Edit receives a list of row IDs; here it holds only the row just added, which is
            ' renamed to "Gadgets".
            rows.Edit(form, entityID, folder.Data.Value, ext.Data.Value, New List(Of Integer) From {added.RowID})

            Using New DataSession
                Dim target = Extension.Load(ext.Data.Value)
                ' Exactly one row exists for the entity. The refused Create stored nothing, and
                ' Edit changed the row in place.
                Assert.Equal({added.RowID}, ExtensionDAO.ListRowIDs(target, entityID))
                Dim row As New ExtensionDAO(target, entityID, added.RowID)
                Assert.Equal("Gadgets", row.GetObject(item.Data.Value))
                ' GetObject returns Object, so the stored quantity is converted with CInt before
                ' comparing with 12.
                Assert.Equal(12, CInt(row.GetObject(quantity.Data.Value)))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A row refused for leaving its list fields empty stores nothing of the form, not even its entity's field.
    ''' </summary>
    <Fact>
    Public Sub ARefusedListDataRowKeepsNoChangeOfItsEntity()
        Using CurrentUser.AsUser("admin")
            Dim rootID As Integer
            Dim entityID = NewEntity("Acme", rootID)
            Dim ext = New ExtensionServiceClient().AddExtension(New ExtensionDTO With {.Name = "Orders", .DatabaseName = "Orders_" & Guid.NewGuid().ToString("N").Substring(0, 8), .IsListData = True})
            Dim item = New ColumnServiceClient().AddColumn(New ColumnDTO With {.ExtensionID = ext.Data, .TypeID = "string", .Name = "Item", .Properties = New ColumnProperties})
            Dim folder = New ExplorerModelServiceClient().AddFolder(New AddFolderRequest With {.ParentID = rootID, .Name = "Orders", .IsActive = True, .FormTypeID = "list.data", .ExtensionID = ext.Data})
            Dim documentID As Guid
            Using New DataSession
                Dim doc = DirectCast(ExplorerFolder.Load(folder.Data.Value).Form, ListDataForm).Document
                ' The Item column is not marked required here, but every list field is left empty
                ' while only the entity's description gets a value.
                SetElements(doc, New CoreForms.StringField With {.ColumnID = item.Data.Value}, New CoreForms.EntityDescriptionField)
                documentID = doc.Id
            End Using

            Dim form = DirectCast(Answer(New DocumentController().Load(entityID, documentID)), Document)
            form.Elements.OfType(Of WebForms.EntityDescriptionField)().Single().Value = "Key account"
            ' Unlike the refusal answered above, this Create throws RuleViolation.
            Assert.Throws(Of LorroZa.Web.RuleViolation)(Sub() Call New ListItemController().Create(form, entityID, folder.Data.Value, ext.Data.Value))

            Using New DataSession
                ' The description set on the form was not stored, though it belongs to the entity,
                ' not to the row.
                Assert.Null(EntityBase.Load(entityID).Description)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The application's working folder, from the installation's setting, with its uploads folder under it, as the
    ''' application binds them at its start.
    ''' </summary>
    Private Shared Sub InitUploads()
        ' The working and uploads directories are bound and the client environment is initialized
        ' with them. The test calls this before it reads UploadsDirectory.
        Dim package As New BindingPackage
        package.Globals.AddBinding(New WorkingDirectoryBinder)
        package.Globals.AddBinding(New UploadsDirectoryBinder)
        ClientEnvironment.Initialize(Function() New Hashtable, package)
    End Sub

    <Fact>
    Public Sub AnUploadedFileIsStoredWithItsFormAndItsFormEdited()
        Using CurrentUser.AsUser("admin")
            InitUploads()
            Dim rootID As Integer
            Dim entityID = NewEntity("Acme", rootID)
            Dim docType As Integer
            Dim documentID As Guid
            Using New DataSession
                ' The default document type's canvas gets a name field and a required description
                ' field.
                Dim type = DocumentType.InitDefault()
                SetElements(type.Canvas, New CoreForms.EntityNameField, New CoreForms.EntityDescriptionField With {.IsRequired = True})
                docType = type.Id
                documentID = type.Canvas.Id
                ' The file repository's root folder must exist before a file is stored there.
                ' CreateDirectory does nothing if it already exists.
                Directory.CreateDirectory(FileRepository.Load().RootPath)
            End Using
            ' As the upload handler keeps an upload: under its id in the uploads folder.
            Dim upload = Guid.NewGuid().ToString("N") & ".txt"
            Dim uploads = LorroZa.Client.Shared.ClientEnvironment.UploadsDirectory
            Directory.CreateDirectory(uploads)
            IO.File.WriteAllText(Path.Combine(uploads, upload), "minutes")
            Dim files As New FileController()

            ' Opening the document for a new file also answers a validateResponse. Because the
            ' form starts empty, it already lists the required description.
            Dim opened = Answer(files.GetCanvasDocument(documentID.ToString()))
            Dim form = DirectCast(opened.document, Document)
            Dim description = form.Elements.OfType(Of WebForms.EntityDescriptionField)().Single()
            Assert.Contains(Guid.Parse(description.ComponentID), DirectCast(opened.validateResponse, ValidateResponseUIO).ValidationErrors.Keys)

            form.Elements.OfType(Of WebForms.EntityNameField)().Single().Value = "minutes.txt"
            description.Value = "Meeting"
            ' Create receives the form, the parent entity, the root folder, the document type, the
            ' file's name and the upload's file name. The description is filled, so no errors come
            ' back.
            Dim created = DirectCast(Answer(files.Create(form, entityID, rootID, docType, "minutes.txt", upload)), FileResponseUIO)
            Assert.False(created.HasValidationErrors)

            ' Reopening with the FileID loads the stored file's values. Only the description is
            ' then changed before Edit.
            form = DirectCast(Answer(files.GetCanvasDocument(documentID.ToString(), created.FileID)).document, Document)
            form.Elements.OfType(Of WebForms.EntityDescriptionField)().Single().Value = "Minutes of the meeting"
            files.Edit(form, created.FileID, Nothing)

            Using New DataSession
                Dim stored = EntityBase.Load(created.FileID)
                Assert.Equal("minutes.txt", stored.Name)
                Assert.Equal("Minutes of the meeting", stored.Description)
                ' The stored file keeps the new description and has the entity it was created
                ' under as its parent.
                Assert.Equal(entityID, stored.GetParentID())
            End Using
        End Using
    End Sub

End Class
