Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Forms
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Files
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Security
Imports LorroZa.Server.Services.Entities
Imports LorroZa.Services
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Rules
Imports LorroZa.Services.Security

Namespace Services.Canvas.Forms

  ''' <summary>
  ''' MVC form handling for CRUD actions on entities.
  ''' </summary>
  Friend NotInheritable Class FormEntity

    Inherits FormBase

    ''' <summary>
    ''' Creates a new entity from request data.
    ''' </summary>
    ''' <param name="req">The request.</param>
    ''' <returns></returns>
    Friend Shared Function Create(req As CreateEntityRequest) As ServiceResponse(Of EntityResponse)

      ' res is declared outside the session so it is still in scope for the return after a
      ' rollback.
      Dim res As New EntityResponse

      '' Not sure why this is needed but it prevents a bug with saving the ACL.
      CoreTransaction.Commit()

      Using New CoreSession

        ' A RollbackException is caught and not rethrown. Whatever was written to res before the
        ' throw is still returned to the caller.
        Try
          Using New CoreTransaction

            ' Convert the view data into a valid document so we can validate the form.
            Dim doc As DocumentContent = FormBase.Convert(req.Document)
            ' The entity does not exist yet, so the create permission is checked on the entity
            ' type's ACL.
            Dim et As EntityType = FormBase.LoadEntityType(req.EntityTypeID)

            '' Ensure we can create entities of this type.
            If Not et.ACL.HasPermissions(SecurityPermission.Create) Then Throw New ServiceException(ServiceErrors.SecurityException, "You do not have permission to create '{0}' entities.", et.Name)

            ' Create a temporary entity object.
            Dim ent As EntityBase = et.CreateEntity(FormBase.GetDefaultName(et))

            ' Create a transient context.
            Dim ctx As ICanvasContext = New CanvasContext(req.Document.ID, ent, , True)

            '' Create a new form script for validation.
            Dim script As New FormScript(RuleEvent.Entity.Create)

            '' Create a new entity state to track document data changes.
            Dim state As New EntityState(ent)

            '' Submit the form.
            res.EntityID = ent.Id
            res.EntityName = ent.Name
            FormBase.SubmitForm(res, script, doc, ctx)

            ' On create, the requested ACL is applied after the form values are submitted and
            ' before the rules run. Moving it changes the state the rules work on.
            SetSecurity(ent, req.ACL, True)
            FormBase.ExecuteRules(res, script, doc, ctx)
            FormBase.ValidateName(res, ent, doc)


            '' Flush the context.  This will throw a validation error to the response if necessary.
            ctx.Flush()

            ' The form, rules or name validation may have changed the name, so it is read again
            ' after the flush.
            res.EntityName = ent.Name

            '' Add the change info.
            state.AddChanges(res)

          End Using
        Catch ex As RollbackException
        End Try

      End Using

      Return New ServiceResponse(Of EntityResponse)(res)

    End Function

    ''' <summary>
    ''' Edits an entity form.
    ''' </summary>
    ''' <param name="req">The edit request.</param>
    ''' <returns></returns>
    Friend Shared Function Edit(req As EditEntityRequest) As ServiceResponse(Of EntityResponse)

      Dim res As New EntityResponse

      '' Not sure why this is needed but it prevents a bug with saving the ACL.
      CoreTransaction.Commit()

      Using New CoreSession

        ' A RollbackException is caught and not rethrown. Whatever was written to res before the
        ' throw is still returned to the caller.
        Try
          Using New CoreTransaction

            ' Convert the view data into a valid document so we can save it.
            Dim doc As DocumentContent = FormBase.Convert(req.Document)

            ' Get the entity.
            Dim ent As EntityBase = FormBase.LoadEntity(req.EntityID)

            '' Check the entity status.  Inactive entities cannot be edited.
            FormBase.CheckStatus(ent)

            '' Ensure user can edit the entity.
            If Not ent.ACL.HasPermissions(SecurityPermission.Update) Then Throw New ServiceException(ServiceErrors.SecurityException, "You do not have permission to edit '{0}'.", ent.Name)

            ' On edit, the ACL is applied after the Update check and before the context is created
            ' and the form is submitted.
            SetSecurity(ent, req.ACL, False)

            ' Create a context, binding this entity to the form.
            Dim ctx As ICanvasContext = New CanvasContext(req.Document.ID, ent)

            ' Create a new form script for validation.
            Dim script As New FormScript(RuleEvent.Entity.Edit)

            ' Create a new entity state to track entity changes to entity data.
            Dim state As New EntityState(ent)

            res.EntityID = ent.Id
            res.EntityName = ent.Name
            FormBase.SubmitForm(res, script, doc, ctx)
            FormBase.ExecuteRules(res, script, doc, ctx)
            FormBase.ValidateName(res, ent, doc)

            '' Flush the context.  This will throw a validation error to the response if necessary.
            ctx.Flush()

            ' The form, rules or name validation may have changed the name, so it is read again
            ' after the flush.
            res.EntityName = ent.Name

            '' Add the change info.
            state.AddChanges(res)

          End Using
        Catch ex As RollbackException
        End Try

      End Using

      Return New ServiceResponse(Of EntityResponse)(res)

    End Function


    ''' <summary>
    ''' Submits an entity button form.  This does not save the entity.  It typically updates some of the value data within the form
    ''' and validates the form.
    ''' </summary>
    ''' <param name="req">The submit request.</param>
    ''' <returns></returns>
    Friend Shared Function Submit(req As SubmitFormRequest) As ServiceResponse(Of EntityResponse)

      Dim res As New EntityResponse

      '' Not sure why this is needed but it prevents a bug with saving the ACL.
      CoreTransaction.Commit()

      Using New CoreSession

        ' A RollbackException is caught and not rethrown. Whatever was written to res before the
        ' throw is still returned to the caller.
        Try
          Using New CoreTransaction

            ' Convert the view data into a valid document so we can save it.
            Dim doc As DocumentContent = FormBase.Convert(req.Document)

            '' Load the form button.
            Dim btn As FormButton = doc.GetElement(Of FormButton)(req.FormButtonID)
            ' The button is looked up in the converted request document, and its script becomes
            ' the form script.
            If btn Is Nothing Then Throw New ServiceException(ServiceErrors.ArgumentError, "Form Button not found.")

            ' Get the entity.
            Dim ent As EntityBase = FormBase.LoadEntity(req.EntityID)

            '' Check the entity status.  Inactive entities cannot be edited.
            FormBase.CheckStatus(ent)

            ' Update permission is required only when the button enforces security. Otherwise the
            ' button's script runs with only the status check.
            If btn.EnforceSecurity Then

              '' Ensure user can edit the entity.
              If Not ent.ACL.HasPermissions(SecurityPermission.Update) Then Throw New ServiceException(ServiceErrors.SecurityException, "You do not have permission to edit '{0}'.", ent.Name)

            End If

            '' Create the form context.
            Dim ctx As ICanvasContext = New CanvasContext(req.Document.ID, ent)

            '' Create the form script.
            Dim script As New FormScript(btn.Script)

            '' Create a new entity state to track entity changes to entity data.
            Dim state As New EntityState(ent)

            '' Submit.
            res.EntityID = ent.Id
            res.EntityName = ent.Name
            FormBase.SubmitForm(res, script, doc, ctx, btn.FormID)
            FormBase.ExecuteRules(res, script, doc, ctx, btn.FormID)
            FormBase.ValidateName(res, ent, doc)

            '' Flush the context.  This will throw a validation error to the response if necessary.
            ctx.Flush()

            ' The form, rules or name validation may have changed the name, so it is read again
            ' after the flush.
            res.EntityName = ent.Name
            '' Add the change info.
            state.AddChanges(res)

          End Using
        Catch ex As RollbackException
        End Try

      End Using

      Return New ServiceResponse(Of EntityResponse)(res)

    End Function


    ''' <summary>
    ''' Validates the form.
    ''' </summary>
    ''' <param name="req">The request.</param>
    ''' <returns></returns>
    Friend Shared Function Validate(req As ValidateRequest) As ServiceResponse(Of ValidateResponse)

      Dim res As New ValidateResponse

      ' Unlike the other paths, no commit runs beforehand and no RollbackException is caught here,
      ' so a rollback propagates to the caller.
      Using New CoreSession
        Using New CoreTransaction

          FormBase.ValidateForm(res, FormBase.Convert(req.Document))

        End Using
      End Using

      Return New ServiceResponse(Of ValidateResponse)(res)

    End Function

    ''' <summary>
    ''' Sets the security of the entity.
    ''' </summary>
    ''' <param name="ent"></param>
    ''' <param name="acl"></param>
    ''' <param name="create"></param>
    ''' <remarks></remarks>
    Private Shared Sub SetSecurity(ent As EntityBase,
                                   acl As ACL_DTO,
                                   create As Boolean)

      ' LoadIdentity is passed as the loader for identities named in the ACL.
      EntitySecurity.SetSecurity(ent, acl, create, AddressOf LoadIdentity)

    End Sub

    Private Shared Function LoadIdentity(id As Integer) As Identity

      Dim ident As Identity = Identity.Load(id)
      ' An identity ID that does not load fails the whole request with NotFound rather than being
      ' skipped.
      If ident Is Nothing Then Throw New ServiceException(ServiceErrors.NotFound, "Identity ID {0} not found.", id)
      Return ident

    End Function

  End Class

  ''' <summary>
  ''' MVC form handling for CRUD actions on files.
  ''' </summary>
  Friend NotInheritable Class FormFile

    Inherits FormBase

    ''' <summary>
    ''' Handles a create file request.
    ''' </summary>
    ''' <param name="req">The request.</param>
    ''' <returns></returns>
    Friend Shared Function Create(req As CreateFileRequest) As ServiceResponse(Of FileResponse)

      ' The name is validated and overwritten before any commit, session or transaction, so a bad
      ' name fails before any data work is done.
      req.FilePath = ValidateFileName(req.FilePath)

      '' Not sure why this is needed but it prevents a bug with saving the ACL.
      CoreTransaction.Commit()

      Using New CoreSession

        Dim res As New FileResponse

        ' A RollbackException is caught and not rethrown. Whatever was written to res before the
        ' throw is still returned to the caller.
        Try
          Using New CoreTransaction

            ' Convert the view data into a valid document so we can validate the form.
            Dim doc As DocumentContent = FormBase.Convert(req.Document)

            ' Get the parent entity.
            Dim ent As EntityBase = FormBase.LoadParent(req.ParentID)

            '' Check the entity status.  Inactive entities cannot be edited.
            FormBase.CheckStatus(ent)

            '' Ensure we can create files that belongs to this entity.
            If Not ent.ACL.HasPermissions(SecurityPermission.Write) Then Throw New ServiceException(ServiceErrors.SecurityException, "You do not have permission to add files to '{0}'.", ent.Name)

            '' Load the target folder.
            Dim folder As ExplorerFolder = LoadFolder(req.FolderID)

            '' Load and validate the document type.
            Dim docType As DocumentType = LoadDocType(req.DocTypeID)
            ' A default document type is allowed under any parent, and so is a type with no links.
            ' Otherwise the parent entity's type must be one of the links.
            If Not docType.IsDefault AndAlso docType.Links.Count > 0 AndAlso Not docType.Links.Contains(ent.Type) Then Throw New ServiceException(ServiceErrors.DocumentTypeNotAllowed, "The assigned Document Type is not allowed here.")

            '' Create the file.
            Dim fileEntity As File = FileRepository.Load().AddFile(req.Name, ent, folder, docType, req.FilePath)

            '' Flush the file so we can create a context for it.
            CurrentSession.Flush()

            ' Create a transient context.
            Dim ctx As ICanvasContext = New CanvasContext(req.Document.ID, fileEntity, , True)

            '' Create a new form script for validation.
            Dim script As New FormScript(RuleEvent.File.Create)

            '' Create a new entity state to track document data changes.
            Dim state As New EntityState(fileEntity)

            '' Submit the form.
            FormBase.SubmitForm(res, script, doc, ctx)
            FormBase.ExecuteRules(res, script, doc, ctx)
            FormBase.ValidateName(res, fileEntity, doc)

            '' Flush the context.  This will throw a validation error to the response if necessary.
            ctx.Flush()

            '' Assign the new file ID.
            res.FileID = fileEntity.Id

            '' Add the change info.
            state.AddChanges(res)

          End Using
        Catch ex As RollbackException
        End Try

        ' The return is inside the Using block, and the session is disposed as it exits.
        Return New ServiceResponse(Of FileResponse)(res)

      End Using

    End Function

    ''' <summary>
    ''' Edits a file's form values and, when a different DocumentTypeID is sent, its document type.
    ''' Update permission is checked on the parent entity's ACL, not on the file.
    ''' </summary>
    Friend Shared Function Edit(req As EditFileRequest) As ServiceResponse(Of FileResponse)

      Dim res As New FileResponse

      '' Not sure why this is needed but it prevents a bug with saving the ACL.
      CoreTransaction.Commit()

      Using New CoreSession

        ' A RollbackException is caught and not rethrown. Whatever was written to res before the
        ' throw is still returned to the caller.
        Try
          Using New CoreTransaction

            ' Convert the view data into a valid document so we can save it.
            Dim doc As DocumentContent = FormBase.Convert(req.Document)

            ' Load the file.
            Dim fileEntity As File = LoadFile(req.FileID)

            '' Get the parent entity.
            Dim ent As EntityBase = fileEntity.GetParent

            '' Check the entity status.  Inactive entities cannot be edited.
            FormBase.CheckStatus(ent)

            '' Ensure user can edit the file.
            If Not ent.ACL.HasPermissions(SecurityPermission.Update) Then Throw New ServiceException(ServiceErrors.SecurityException, "You do not have permission to edit '{0}'.", fileEntity.Name)

            '' Handle changing the document type.

            If req.DocumentTypeID.HasValue AndAlso fileEntity.DocType.Id <> req.DocumentTypeID.Value Then

              '' Load and validate the document type.
              Dim docType As DocumentType = LoadDocType(req.DocumentTypeID.Value)
              ' The link rule runs only when a different document type is requested. Keeping the
              ' current type skips it, even if its links no longer include the parent's type.
              If Not docType.IsDefault AndAlso docType.Links.Count > 0 AndAlso Not docType.Links.Contains(ent.Type) Then Throw New ServiceException(ServiceErrors.DocumentTypeNotAllowed, "The assigned Document Type is not allowed here.")

              '' Change the doc type.
              fileEntity.DocType = docType

            End If

            ' Create a context, binding this file to the form.
            Dim ctx As ICanvasContext = New CanvasContext(req.Document.ID, fileEntity)

            ' Create a new form script for validation.
            Dim script As New FormScript(RuleEvent.File.Edit)

            ' Create a new entity state to track entity changes to entity data.
            Dim state As New EntityState(fileEntity)

            '' Submit the form.  We treat this virtually the same as a standard form post.

            FormBase.SubmitForm(res, script, doc, ctx)
            FormBase.ExecuteRules(res, script, doc, ctx)
            FormBase.ValidateName(res, fileEntity, doc)

            '' Flush the context.  This will throw a validation error to the response if necessary.
            ctx.Flush()

            '' Assign values.
            res.FileID = fileEntity.Id
            res.FileName = fileEntity.Name

            '' Add the change info.
            state.AddChanges(res)

          End Using

        Catch ex As RollbackException
        End Try

      End Using

      Return New ServiceResponse(Of FileResponse)(res)

    End Function

    ''' <summary>
    ''' Each loader throws a typed ServiceException instead of returning Nothing, so callers need no
    ''' null check.
    ''' </summary>
    Private Shared Function LoadFile(fileID As Integer) As File

      Dim fileEntity As File = File.Load(fileID)
      If fileEntity Is Nothing Then Throw New ServiceException(ServiceErrors.ObjectNotFound, My.Resources.CANVAS_FILE_NOT_FOUND)
      Return fileEntity

    End Function

    Private Shared Function LoadFolder(folderID As Integer) As ExplorerFolder

      Dim folder As ExplorerFolder = ExplorerFolder.Load(folderID)
      If folder Is Nothing Then Throw New ServiceException(ServiceErrors.FolderNotFound, My.Resources.CANVAS_FOLDER_NOT_FOUND)
      Return folder

    End Function

    Private Shared Function LoadDocType(docTypeID As Integer) As DocumentType

      Dim docType As DocumentType = DocumentType.Load(docTypeID)
      If docType Is Nothing Then Throw New ServiceException(ServiceErrors.DocumentTypeNotFound, My.Resources.CANVAS_DOC_TYPE_NOT_FOUND)
      Return docType

    End Function

    ''' <summary>
    ''' Validates the file name. If no extension is present, an error will be thrown.
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <remarks></remarks>
    Private Shared Function ValidateFileName(filePath As String) As String

      ' Only the file-name part of the path is checked, and the 255 limit applies to that part
      ' alone, not to the directory. A path ending in a separator has no file name and fails the
      ' next check.
      Dim fileName As String = Sydatra.Core.Extensions.StringExtensions.TrimOrNull(System.IO.Path.GetFileName(filePath))

      If fileName Is Nothing Then Throw New ServiceException(ServiceErrors.InvalidFileName, "File name is required.")
      If fileName.Length > 255 Then Throw New ServiceException(ServiceErrors.InvalidFileName, "File name must not contain more than 255 characters.")

      Dim ext As String = System.IO.Path.GetExtension(fileName).Trim
      ' GetExtension returns an empty string when there is no dot or the dot is the last
      ' character, so "report" and "report." are both rejected.
      If String.IsNullOrWhiteSpace(ext) Then Throw New ServiceException(ServiceErrors.InvalidFileName, "File name extension is required.")
      ' GetExtension includes the leading dot, so the limit is 21 characters in all. For example,
      ' ".docx" is 5 characters and passes, and a dot followed by 21 letters fails.
      If ext.Length > 20 + 1 Then Throw New ServiceException(ServiceErrors.InvalidFileName, "File name extension must not contain more than 20 characters.")

      ' The name is rebuilt from its stem plus the trimmed extension. For example, "a.pdf" becomes
      ' "a" and then "a.pdf" again.
      fileName = System.IO.Path.GetFileNameWithoutExtension(fileName)
      fileName = System.IO.Path.ChangeExtension(fileName, ext)

      ' The directory part of the caller's path is kept as it was, and only the file name is
      ' replaced.
      Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(filePath), fileName)

    End Function

  End Class

End Namespace
