Imports Sydatra.Core.Internals
Imports PD_Core    = LorroZa.Core
Imports PDFiles    = LorroZa.Core.Files
Imports PDRules    = LorroZa.Core.Rules
Imports PDReports  = LorroZa.Core.Reports
Imports PDDocTypes = LorroZa.Services.DocumentTypes

Namespace Services.DocumentTypes
''' <summary>
''' Server side of the document type service. Each operation loads stored objects through the
''' resource helpers below, which turn a missing record into a ServiceException with its own error
''' code. Results are mapped back to DTOs through the Convert overloads.
''' </summary>
Friend NotInheritable Class DocumentTypeService
   Inherits Sydatra.Server.Services.ServiceHost(Of PDDocTypes.IDocumentTypeService, DocumentTypeService)
   Implements PDDocTypes.IDocumentTypeService

#Region "CRUD"

#Region "Add"

#Region "Service"

   <Sydatra.Server.Services.SessionOperation>
   Friend Function AddDocumentType(src As PDDocTypes.DocumentTypeDTO) As Sydatra.Services.ServiceResponse(Of Integer?) Implements PDDocTypes.IDocumentTypeService.AddDocumentType

      ' Validate trims Name, CustomID, Category and Description on the DTO itself and throws on
      ' the first bad field, so every value read below is already trimmed.
      Validate(src)

      Dim docType = New PDFiles.DocumentType(src.Name, src.Description)
      ' A blank CustomID is skipped, so the new type gets no custom id. If SetCustomId returns
      ' False, the add stops here with the duplicate message before anything is persisted.
      If Not String.IsNullOrWhiteSpace(src.CustomID) AndAlso Not docType.SetCustomId(src.CustomID, True) Then
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidCustomID, My.Resources.DOC_TYPE_DUPLICATE_CUSTOM_ID)
      End If
      docType.Category     = src.Category
      docType.IsAssignable = src.IsAssignable

      ' The entity type links are written only after Persist, and the Id returned to the caller is
      ' read from the persisted type.
      docType.Persist()

      ' Sync entity type links
      docType.Links.Update(src.EntityTypes.[Select](Function(et) et.ID))
      Return New Sydatra.Services.ServiceResponse(Of Integer?)(docType.Id)

   End Function

#End Region

#End Region

#Region "Delete"

#Region "Service"

   <Sydatra.Server.Services.SessionOperation>
   Friend Function DeleteDocumentType(docTypeID As Integer) As Sydatra.Services.ServiceResponse Implements PDDocTypes.IDocumentTypeService.DeleteDocumentType
      ' LoadDocType throws DocumentTypeNotFound for an unknown id, so the checks below always work
      ' on a loaded type.
      Dim docType = LoadDocType(docTypeID)
      ' Deletion is refused for the default type and for any type that still has files; for
      ' example, a FileCount of 1 gives DocumentTypeInUse. Nothing is changed when either check
      ' fails.
      If docType.IsDefault Then
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.DeleteNotAllowed, "The default Document Type cannot be deleted.")
      ElseIf docType.FileCount() > 0 Then
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.DocumentTypeInUse, "The Document Type cannot be deleted because it is currently in use.")
      End If

      ' Report and script references to this type are cleared from both caches before the record
      ' itself is deleted.
      PDReports.ReportReferenceCache.Instance.ClearReferencesFromDocType(docType.Id)
      PDRules.ScriptReferenceCache.Instance.ClearReferencesFromDocType(docType.Id)

      docType.Delete()

      Return Sydatra.Services.ServiceResponse.OK
   End Function

#End Region

#End Region

#Region "Load"

#Region "Service"

   <Sydatra.Server.Services.SessionOperation>
   Friend Function LoadDefault(parentID As Integer, folderID As Integer) As Sydatra.Services.ServiceResponse(Of PDDocTypes.DocumentTypeDTO) Implements PDDocTypes.IDocumentTypeService.LoadDefault
      ' The checks run in this order: the read-only check, the entity lookup and its AddFiles
      ' permission, the folder lookup, then the repository configuration. The first one that fails
      ' throws, and the later ones do not run.
      LorroZa.Server.Security.SecurityManager.CheckReadOnly(ServiceError.NotAuthorized, Nothing)

      ' Check permissions on parent
      Dim entity = LoadEntity(parentID)
      If Not entity.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.AddFiles, Nothing) Then
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.PermissionDenied, "You do not have permissions to add files.")
      End If
      Dim folder = LoadFolder(folderID)

      ' Validate the file repository is configured
      Dim pdfError = PDFiles.FileRepository.Load().CheckConfiguration()
      If pdfError IsNot Nothing Then
         ' The repository's own error message is attached as a Reason tag, so the caller can see
         ' why the configuration check failed.
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.RepositoryNotConfigured, "The File Repository has not been configured.").AddTag("Reason", pdfError.Message)
      End If

      ' The default is chosen by fallback: the folder form's DefaultDocType, else the entity
      ' type's DefaultDocType, else the global default. For example, a folder with none set under
      ' an entity type whose default is X yields X. The DirectCast throws if the folder's form is
      ' not a FileFolderForm.
      Dim dto = Convert(If(DirectCast(folder.Form, PD_Core.Explorer.FileFolderForm).DefaultDocType, If(entity.Type.DefaultDocType, PDFiles.DocumentType.LoadDefault())))
      Return New Sydatra.Services.ServiceResponse(Of PDDocTypes.DocumentTypeDTO)(dto)

   End Function

   <Sydatra.Server.Services.SessionOperation>
   Friend Function LoadDocumentType(docTypeID As Integer) As Sydatra.Services.ServiceResponse(Of PDDocTypes.DocumentTypeDTO) Implements PDDocTypes.IDocumentTypeService.LoadDocumentType
      Dim src  = LoadDocType(docTypeID)
      Dim docTypeDTO = Convert(src)
      Return New Sydatra.Services.ServiceResponse(Of PDDocTypes.DocumentTypeDTO)(docTypeDTO)
   End Function

   ''' <summary>
   ''' Results keep the order of the requested ids, and a repeated id is converted again. A single
   ''' unknown id makes the whole call fail with DocumentTypeNotFound instead of returning a partial
   ''' list.
   ''' </summary>
   <Sydatra.Server.Services.SessionOperation>
   Public Function LoadDocumentTypes(docTypeIDs As Sydatra.Services.Collections.IntegerCollection) As Sydatra.Services.ServiceResponse(Of PDDocTypes.DocumentTypeCollection) Implements PDDocTypes.IDocumentTypeService.LoadDocumentTypes
      Dim list As New PDDocTypes.DocumentTypeCollection()
      For Each id In docTypeIDs
         Dim src    = LoadDocType(id)
         Dim dto = Convert(src)
         list.Add(dto)
      Next
      Return New Sydatra.Services.ServiceResponse(Of PDDocTypes.DocumentTypeCollection)(list)
   End Function

#End Region

#End Region

#Region "Save"

#Region "Service"

   <Sydatra.Server.Services.SessionOperation>
   Friend Function SaveDocumentType(src As PDDocTypes.DocumentTypeDTO) As Sydatra.Services.ServiceResponse Implements PDDocTypes.IDocumentTypeService.SaveDocumentType
      Validate(src)

      ' The DTO must carry an ID here, because reading Value on an empty nullable throws
      ' InvalidOperationException.
      Dim id = src.ID
      Dim docType = LoadDocType(id.Value)
      ' This follows the same rule as the add: a blank CustomID leaves the current one unchanged,
      ' and a rejected one stops the save.
      If Not String.IsNullOrWhiteSpace(src.CustomID) AndAlso Not docType.SetCustomId(src.CustomID, True) Then
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidCustomID, My.Resources.DOC_TYPE_DUPLICATE_CUSTOM_ID)
      End If
      docType.Category    = src.Category
      docType.Name        = src.Name
      docType.Description = src.Description

      ' Once a type is the default, save leaves its IsDefault, IsAssignable and links untouched.
      ' Only its custom id, category, name and description change.
      If docType.IsDefault Then
         ' Many of the properties cannot be changed for the default Document Type.
      ElseIf src.IsDefault Then
         ' Promoting a type first clears the flag on the current default, so the flag moves
         ' instead of being shared. The new default is then forced to be assignable and its links
         ' are cleared, ignoring src.IsAssignable and src.EntityTypes.
         PDFiles.DocumentType.LoadDefault().IsDefault = False
         docType.IsDefault     = True
         docType.IsAssignable  = True
         docType.Links.Clear()
      Else
         ' A non-default type takes IsAssignable from the DTO, and Links.Update receives the full
         ' list of entity type ids the DTO carries.
         docType.IsDefault     = False
         docType.IsAssignable  = src.IsAssignable
         ' Sync entity type links
         docType.Links.Update(src.EntityTypes.[Select](Function(et) et.ID))
      End If

      Return Sydatra.Services.ServiceResponse.OK
   End Function

#End Region

#End Region

#End Region

#Region "Helper Methods"

   ''' <summary>
   ''' The scalar fields are copied, then one EntityTypeDTO is added for each link in link order.
   ''' src.Canvas must not be Nothing, because its Id is read.
   ''' </summary>
   Friend Shared Function Convert(src As PDFiles.DocumentType) As PDDocTypes.DocumentTypeDTO
      Dim dto As New PDDocTypes.DocumentTypeDTO() With {
         .ID = src.Id,
         .CanvasID = src.Canvas.Id,
         .CustomID = src.CustomId,
         .Category = src.Category,
         .Name = src.Name,
         .Description = src.Description,
         .IsAssignable = src.IsAssignable,
         .IsDefault = src.IsDefault
      }

      For Each etLink In src.Links
         dto.EntityTypes.Add(Convert(etLink.EntityType))
      Next
      Return dto
   End Function

   ''' <summary>
   ''' Only Id, Icon and Name are carried over to the entity type DTO.
   ''' </summary>
   Private Shared Function Convert(src As PD_Core.EntityType) As PDDocTypes.EntityTypeDTO
      Return New PDDocTypes.EntityTypeDTO() With {
         .ID = src.Id,
         .Icon = src.Icon,
         .Name = src.Name
      }
   End Function

#Region "Resource Helpers"

   ''' <summary>
   ''' This is the single lookup used by every document type operation. The not-found error carries
   ''' the requested id as an ID tag.
   ''' </summary>
   Private Shared Function LoadDocType(docTypeID As Integer) As PDFiles.DocumentType
      Dim src = PDFiles.DocumentType.Load(docTypeID)
      If src Is Nothing Then Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.DocumentTypeNotFound, "Document Type not found.").AddTag("ID", docTypeID)
      Return src
   End Function

   ''' <summary>
   ''' Unlike LoadDocType, the entity and folder not-found errors carry no ID tag.
   ''' </summary>
   Private Shared Function LoadEntity(entID As Integer) As PD_Core.EntityBase
      Dim ent = PD_Core.EntityBase.Load(entID)
      If ent Is Nothing Then Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.EntityNotFound, "Entity not found.")
      Return ent
   End Function

   Private Shared Function LoadFolder(folderID As Integer) As PD_Core.Explorer.ExplorerFolder
      Dim item = PD_Core.Explorer.ExplorerFolder.Load(folderID)
      If item Is Nothing Then Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.FolderNotFound, "Folder not found.")
      Return item
   End Function

#End Region

#Region "Validation"

   ''' <summary>
   ''' After trimming, Name must be 1 to 50 characters, CustomID and Category at most 50, and
   ''' Description at most 1000. For example, "  Invoice  " becomes "Invoice" (7 characters) and
   ''' passes. Optional fields that are empty or whitespace only are left unchanged and unchecked.
   ''' </summary>
   Private Shared Sub Validate(docType As PDDocTypes.DocumentTypeDTO)
      If String.IsNullOrWhiteSpace(docType.Name) Then
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidName, My.Resources.DOC_TYPE_NAME_REQUIRED)
      End If
      docType.Name = docType.Name.Trim()
      If docType.Name.Length > 50 Then
         Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidName, My.Resources.DOC_TYPE_NAME_LENGTH)
      End If
      If Not String.IsNullOrWhiteSpace(docType.CustomID) Then
         docType.CustomID = docType.CustomID.Trim()
         If docType.CustomID.Length > 50 Then
            Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidCustomID, My.Resources.DOC_TYPE_CUSTOM_ID_LENGTH)
         End If
         ' The pattern check runs after the length check, so a custom id that is both too long and
         ' malformed reports the length error.
         If Not Pattern.CustomID.IsMatch(docType.CustomID) Then
            Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))
         End If
      End If
      If Not String.IsNullOrWhiteSpace(docType.Category) Then
         docType.Category = docType.Category.Trim()
         If docType.Category.Length > 50 Then
            Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidCategory, My.Resources.DOC_TYPE_CATEGORY_LENGTH)
         End If
      End If
      If Not String.IsNullOrWhiteSpace(docType.Description) Then
         docType.Description = docType.Description.Trim()
         If docType.Description.Length > 1000 Then
            Throw New Sydatra.Server.Services.ServiceException(PDDocTypes.IDocumentTypeService.Error.InvalidDescription, My.Resources.DOC_TYPE_DESC_LENGTH)
         End If
      End If
   End Sub

#End Region

#End Region

End Class
End Namespace
