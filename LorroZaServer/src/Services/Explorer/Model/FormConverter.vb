' Converts Explorer folder forms between core domain objects and service DTOs, and applies DTO
' edits back onto the domain form. Convert picks a branch from the form's FormClass string, casts
' to the concrete form, and fills the matching DTO. For view-based forms it also fills view state
' IDs for the current user through GetViewStateID and GetProvider. UpdateForm picks a branch from
' the DTO's exact runtime type, copies the editable fields onto the folder's existing form, then
' commits view state through a CommitView overload. Lookups that find nothing throw a
' ServiceException carrying an IExplorerModelService error code.
Imports Sydatra.Server

Namespace Services.Explorer.Model

  ''' <summary>
  ''' Helper class used for converting from Document Service DTOs to Core Domain Objects.    
  ''' </summary>
  ''' <remarks></remarks>
  Friend NotInheritable Class FormConverter

    ''' <summary>
    ''' Convert from Core Domain Object to Document Service DTO.  Inverse of FormService.SetForm
    ''' </summary>
    ''' <param name="folder">ExplorerFolder domain object from which you want to build DTO.</param>
    ''' <returns>Document Service DTO based on the given Core Domain Object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function Convert(ByVal folder As Core.Explorer.ExplorerFolder) As LorroZa.Services.Explorer.Model.FormDTO
      ' The folder's form may be absent, and then the caller receives Nothing instead of a DTO.
      Dim form As Core.Explorer.Form = folder.Form
      If (form Is Nothing) Then
        Return Nothing
      End If

      ' The branch is chosen by the FormClass string, not by the runtime type, so the CType in
      ' each branch throws InvalidCastException if the string and the object's actual class
      ' disagree.
      Select Case form.FormClass

        Case "CanvasForm"

          Dim canvasForm As Core.Explorer.CanvasForm = CType(form, Core.Explorer.CanvasForm)
          Dim retval As New LorroZa.Services.Explorer.Model.CanvasFormDTO
          retval.ID = canvasForm.Id
          ' Resolves to the FormType overload below, which copies the form type into a flat
          ' FormTypeDTO.
          retval.Type = Convert(canvasForm.FormType)
          retval.CanvasID = canvasForm.Document.Id
          Return retval

        Case "ContentListForm"

          Dim contentListForm As Core.Explorer.ContentListForm = CType(form, Core.Explorer.ContentListForm)
          ' The current user is read once per conversion, because view state IDs are keyed by view
          ' and user together.
          Dim user As Core.Security.User = Core.Security.User.GetCurrentUser
          Dim retval As New LorroZa.Services.Explorer.Model.ContentListFormDTO
          retval.ID = contentListForm.Id
          retval.Type = Convert(contentListForm.FormType)
          retval.AllowCreateEntity = contentListForm.AllowCreateEntity
          retval.DoubleClickMode = contentListForm.DoubleClickMode
          retval.PromptAfterCreate = contentListForm.PromptAfterCreate
          retval.ViewID = contentListForm.View.Id
          ' The ID comes from an editor-mode provider built for this view and user, so it matches
          ' the ID that UpdateForm later commits for the same pair.
          retval.ViewStateID = GetViewStateID(contentListForm.View.Id, user.Id)
          Return retval

        Case "CustomForm"

          Dim customForm As Core.Explorer.CustomForm = CType(form, Core.Explorer.CustomForm)
          Dim retval As New LorroZa.Services.Explorer.Model.CustomFormDTO
          retval.ID = customForm.Id
          retval.Type = Convert(customForm.FormType)
          retval.IsNavigationHidden = customForm.IsNavigationHidden
          retval.URL = customForm.URL
          Return retval

        Case "FileExplorerForm"

          Dim fileExpForm As Core.Explorer.FileExplorerForm = CType(form, Core.Explorer.FileExplorerForm)
          Dim user As Core.Security.User = Core.Security.User.GetCurrentUser
          ' The built-in view is loaded and its own Id is used, so the DTO carries the ID of the
          ' view that was actually found.
          Dim builtInViewID As Integer = Core.Queries.View.Load(fileExpForm.BuiltInViewID).Id
          Dim retval As New LorroZa.Services.Explorer.Model.FileExplorerFormDTO
          retval.ID = fileExpForm.Id
          retval.Type = Convert(fileExpForm.FormType)
          retval.BuiltInViewID = builtInViewID
          ' Both the built-in and the regular view state IDs are filled whatever UseBuiltInView
          ' says; on update, CommitView uses UseBuiltInView to choose which one to commit.
          retval.BuiltInViewStateID = GetViewStateID(builtInViewID, user.Id)
          retval.ExplorerMode = fileExpForm.ExplorerMode
          retval.UseBuiltInView = fileExpForm.UseBuiltInView
          retval.ViewID = fileExpForm.View.Id
          retval.ViewStateID = GetViewStateID(fileExpForm.View.Id, user.Id)
          Return retval

        Case "FileFolderForm"

          Dim fileFolderForm As Core.Explorer.FileFolderForm = CType(form, Core.Explorer.FileFolderForm)
          Dim user As Core.Security.User = Core.Security.User.GetCurrentUser
          Dim builtInViewID As Integer = Core.Queries.View.Load(fileFolderForm.BuiltInViewID).Id
          Dim retval As New LorroZa.Services.Explorer.Model.FileFolderFormDTO
          retval.ID = fileFolderForm.Id
          retval.Type = Convert(fileFolderForm.FormType)
          retval.AllowUploads = fileFolderForm.AllowUploads
          retval.BuiltInViewID = builtInViewID
          retval.BuiltInViewStateID = GetViewStateID(builtInViewID, user.Id)
          retval.UseBuiltInView = fileFolderForm.UseBuiltInView
          retval.ViewID = fileFolderForm.View.Id
          retval.ViewStateID = GetViewStateID(fileFolderForm.View.Id, user.Id)
          'add default document type
          If (fileFolderForm.DefaultDocType IsNot Nothing) Then
            retval.DefaultDocTypeID = fileFolderForm.DefaultDocType.Id
            retval.DefaultDocTypeName = fileFolderForm.DefaultDocType.Name
          End If
          ' The fallback name is always filled. It comes from the folder's entity type if that
          ' type has a default document type, and otherwise from the global default, which is
          ' loaded here.
          Dim fallbackDT As Core.Files.DocumentType = folder.EntityType.DefaultDocType
          If (fallbackDT Is Nothing) Then
            fallbackDT = Core.Files.DocumentType.LoadDefault
          End If
          retval.FallbackDocTypeName = fallbackDT.Name
          Return retval

        Case "HtmlTemplateForm"

          Dim htmlForm As Core.Explorer.HtmlTemplateForm = CType(form, Core.Explorer.HtmlTemplateForm)
          Dim retval As New LorroZa.Services.Explorer.Model.HtmlTemplateFormDTO
          retval.ID = htmlForm.Id
          retval.Type = Convert(htmlForm.FormType)
          ' With no resource, both ResourceID and ResourcePath become Nothing through the
          ' null-conditional operator, and the path segments are joined with "/".
          retval.ResourceID = htmlForm.Resource?.Id
          retval.ResourcePath = htmlForm.Resource?.GetPath("/")
          Return retval

        Case "ListDataForm"

          Dim listDataForm As Core.Explorer.ListDataForm = CType(form, Core.Explorer.ListDataForm)
          Dim user As Core.Security.User = Core.Security.User.GetCurrentUser
          Dim retval As New LorroZa.Services.Explorer.Model.ListDataFormDTO
          retval.ID = listDataForm.Id
          retval.Type = Convert(listDataForm.FormType)
          retval.CanvasID = listDataForm.Document.Id
          ' The extension is optional, so ExtensionID and ExtensionName are Nothing when none is
          ' set.
          retval.ExtensionID = listDataForm.Extension?.Id
          retval.ExtensionName = listDataForm.Extension?.Name
          retval.AllowCreate = listDataForm.IsCreateAllowed
          retval.AllowDelete = listDataForm.IsDeleteAllowed
          retval.AllowEdit = listDataForm.IsUpdateAllowed
          retval.ViewID = listDataForm.View.Id
          retval.ViewStateID = GetViewStateID(listDataForm.View.Id, user.Id)
          Return retval

        Case "TabbedForm"

          Dim tabbedForm As Core.Explorer.TabbedForm = CType(form, Core.Explorer.TabbedForm)
          Dim retval As New LorroZa.Services.Explorer.Model.TabbedFormDTO
          retval.ID = tabbedForm.Id
          retval.Type = Convert(tabbedForm.FormType)
          Return retval

        Case Else

      End Select
      ' An unrecognised FormClass falls through to here, and the caller gets Nothing just as it
      ' does for a folder with no form.
      Return Nothing
    End Function

    ''' <summary>
    ''' Helper method that can be called by other methods to convert from IFormType Entity to DataTransferObject
    ''' </summary>
    ''' <param name="src">Core domain object for a FormType</param>
    ''' <returns>DataTransferObject for FormType</returns>
    ''' <remarks></remarks>
    Friend Shared Function Convert(src As Core.Explorer.FormType) As LorroZa.Services.Explorer.Model.FormTypeDTO
      Return New LorroZa.Services.Explorer.Model.FormTypeDTO() With {
          .ID = src.Id,
          .CustomID = src.CustomID,
          .Icon = src.Icon,
          .Name = src.Name,
          .Description = src.Description}
    End Function

    ''' <summary>
    ''' Create a new Form object and persist it to the database.
    ''' </summary>
    ''' <param name="customID">Type of Form to be created.  A FormType will be loaded based on this parameter.</param>
    ''' <returns>Form object</returns>
    ''' <remarks></remarks>
    Friend Shared Function CreateForm(ByVal customID As String) As Core.Explorer.Form
      ' LoadFormType throws FormTypeNotFound for an unknown custom ID, so type is never Nothing
      ' here. The form type builds the form, and the form is persisted before return but is not
      ' attached to any folder.
      Dim type = LoadFormType(customID)
      Dim retVal As Core.Explorer.Form = type.CreateForm
      retVal.Persist()
      Return retVal
    End Function

    ''' <summary>
    ''' Update an existing Folder with the given Form DTO
    ''' </summary>
    ''' <param name="folder">Folder object that needs to be updated.</param>
    ''' <param name="srcForm">Form DTO that contains the updated data for the Folder.  </param>
    ''' <remarks></remarks>
    Friend Shared Sub UpdateForm(ByVal folder As Core.Explorer.ExplorerFolder, ByVal srcForm As LorroZa.Services.Explorer.Model.FormDTO)

      Dim dstForm As Core.Explorer.Form = folder.Form
      ' DTOs are matched by exact type, so a DTO subclass matches no branch. CanvasFormDTO and
      ' TabbedFormDTO have no branch either, so for those the call changes nothing.
      Dim srcType As Type = srcForm.GetType()

      If (srcType = GetType(LorroZa.Services.Explorer.Model.ContentListFormDTO)) Then
        ' Throws InvalidCastException if the folder's existing form is not the kind this DTO
        ' describes.
        Dim dm As Core.Explorer.ContentListForm = CType(dstForm, Core.Explorer.ContentListForm)
        Dim dto As LorroZa.Services.Explorer.Model.ContentListFormDTO = CType(srcForm, LorroZa.Services.Explorer.Model.ContentListFormDTO)
        dm.AllowCreateEntity = dto.AllowCreateEntity
        dm.DoubleClickMode = dto.DoubleClickMode
        dm.PromptAfterCreate = dto.PromptAfterCreate
        ' Commits the view state named by the ViewStateID that Convert handed out. The overload
        ' used is fixed at compile time from the static types of dm and dto.
        CommitView(dm, dto)
      ElseIf (srcType = GetType(LorroZa.Services.Explorer.Model.CustomFormDTO)) Then
        Dim dm As Core.Explorer.CustomForm = CType(dstForm, Core.Explorer.CustomForm)
        Dim dto As LorroZa.Services.Explorer.Model.CustomFormDTO = CType(srcForm, LorroZa.Services.Explorer.Model.CustomFormDTO)
        dm.IsNavigationHidden = dto.IsNavigationHidden
        dm.URL = dto.URL
      ElseIf (srcType = GetType(LorroZa.Services.Explorer.Model.FileExplorerFormDTO)) Then
        Dim dm As Core.Explorer.FileExplorerForm = CType(dstForm, Core.Explorer.FileExplorerForm)
        Dim dto As LorroZa.Services.Explorer.Model.FileExplorerFormDTO = CType(srcForm, LorroZa.Services.Explorer.Model.FileExplorerFormDTO)
        dm.ExplorerMode = dto.ExplorerMode
        dm.UseBuiltInView = dto.UseBuiltInView
        ' UseBuiltInView must be set before this call, because CommitView reads it from dm to
        ' decide which view state to commit.
        CommitView(dm, dto)
      ElseIf (srcType = GetType(LorroZa.Services.Explorer.Model.FileFolderFormDTO)) Then
        Dim dm As Core.Explorer.FileFolderForm = CType(dstForm, Core.Explorer.FileFolderForm)
        Dim dto As LorroZa.Services.Explorer.Model.FileFolderFormDTO = CType(srcForm, LorroZa.Services.Explorer.Model.FileFolderFormDTO)
        dm.AllowUploads = dto.AllowUploads
        dm.UseBuiltInView = dto.UseBuiltInView
        ' A Nothing DefaultDocTypeID clears the folder form's default document type, and no
        ' validation runs in that case.
        If (dto.DefaultDocTypeID Is Nothing) Then
          dm.DefaultDocType = Nothing
        Else
          ' LoadDocumentType throws DocTypeNotFound for an unknown ID before any validation runs.
          dm.DefaultDocType = LoadDocumentType(CInt(dto.DefaultDocTypeID))
          'strict enforcement of Formfolder concent: 
          'Judge user on dt output instead of dm: null dt (server default), loaded default, specific dt: no tag matching
          'Only check for non-default entity dt
          If Not dm.DefaultDocType.IsDefault Then
            If dm.DefaultDocType.Links.Count > 0 Then 'Formfolder only an exception is non-default dt w/o eT concept
              If Not (dm.DefaultDocType.Links.Contains(folder.EntityType)) Then
                Throw New Sydatra.Server.Services.ServiceException(LorroZa.Services.Explorer.Model.IExplorerModelService.Error.DocTypeNotAllowed, "The selected Document Type is not allowed on this Entity Type.")
              End If
            End If
          End If
        End If
        ' This runs only after the document type check has passed, so a rejected document type
        ' leaves the view state uncommitted.
        CommitView(dm, dto)
      ElseIf (srcType = GetType(LorroZa.Services.Explorer.Model.HtmlTemplateFormDTO)) Then
        Dim dm As Core.Explorer.HtmlTemplateForm = CType(dstForm, Core.Explorer.HtmlTemplateForm)
        Dim dto As LorroZa.Services.Explorer.Model.HtmlTemplateFormDTO = CType(srcForm, LorroZa.Services.Explorer.Model.HtmlTemplateFormDTO)
        ' ResourceID is nullable, and no value clears the resource. A given ID is loaded through
        ' Resource.Load.
        If dto.ResourceID.HasValue Then
          dm.Resource = Core.Resources.Resource.Load(dto.ResourceID.Value)
        Else
          dm.Resource = Nothing
        End If
      ElseIf (srcType = GetType(LorroZa.Services.Explorer.Model.ListDataFormDTO)) Then
        Dim dm As Core.Explorer.ListDataForm = CType(dstForm, Core.Explorer.ListDataForm)
        Dim dto As LorroZa.Services.Explorer.Model.ListDataFormDTO = CType(srcForm, LorroZa.Services.Explorer.Model.ListDataFormDTO)
        dm.IsCreateAllowed = dto.AllowCreate
        dm.IsDeleteAllowed = dto.AllowDelete
        dm.IsUpdateAllowed = dto.AllowEdit
        CommitView(dm, dto)
      End If
    End Sub

    ''' <summary>
    ''' Load Form Type based on the given custom ID.
    ''' </summary>
    ''' <param name="customID">CustomID for the Form Type being loaded.</param>
    ''' <returns>FormType Domain object that matches the CustomID.</returns>
    ''' <remarks>Throws Service Exception if the FormType is not found.</remarks>
    Friend Shared Function LoadFormType(ByVal customID As String) As Core.Explorer.FormType
      ' Looks up the form type by its custom string ID instead of its numeric Id.
      Dim ft As Core.Explorer.FormType = Core.Explorer.FormType.Load(customID)
      If (ft Is Nothing) Then
        Throw New Sydatra.Server.Services.ServiceException(LorroZa.Services.Explorer.Model.IExplorerModelService.Error.FormTypeNotFound, "Form Type not found.")
      End If
      Return ft
    End Function

    ''' <summary>
    ''' Commits the state of the form's single view that matches the view state ID from the DTO.
    ''' </summary>
    Private Shared Sub CommitView(ByVal dst As Core.Explorer.ViewForm, ByVal src As LorroZa.Services.Explorer.Model.ViewFormDTO)
      GetViewState(dst.View, src.ViewStateID).Commit()
    End Sub

    Private Shared Sub CommitView(ByVal dst As Core.Explorer.ViewFormBuiltInOptional, ByVal src As LorroZa.Services.Explorer.Model.BuiltinViewFormDTO)
      ' This follows the UseBuiltInView value just copied from the DTO in UpdateForm, so the
      ' committed state belongs to whichever view the client chose.
      If (dst.UseBuiltInView) Then
        ' The built-in view is loaded again from its ID on each call, in the same way Convert
        ' loads it.
        GetViewState(Core.Queries.View.Load(dst.BuiltInViewID), src.BuiltInViewStateID).Commit()
      Else
        GetViewState(dst.View, src.ViewStateID).Commit()
      End If
    End Sub

    Private Shared Function GetViewState(ByVal view As Core.Queries.View, ByVal viewStateID As String) As Core.Queries.ViewState
      ' Hands viewStateID through unchanged together with the flag True, and the callers commit
      ' whatever state is returned.
      Return view.GetState(viewStateID, True)
    End Function

    Private Shared Function GetViewStateID(ByVal viewID As Integer, ByVal userID As Integer) As String
      ' A fresh provider is built on each call, so no state is shared between conversions.
      Dim provider As Core.Queries.IViewStateIdProvider = GetProvider(viewID, userID)
      Return provider.GetId
    End Function

    Private Shared Function GetProvider(ByVal viewID As Integer, ByVal userID As Integer) As Core.Queries.IViewStateIdProvider
      Dim retval As New Core.Queries.ViewStateIDProvider
      ' IDs are always produced in editor mode, which keeps the IDs given out by Convert
      ' consistent with the ones CommitView receives back.
      retval.IsEditor = True
      retval.UserID = userID
      retval.ViewID = viewID
      Return retval
    End Function

    Private Shared Function LoadDocumentType(ByVal id As Integer) As Core.Files.DocumentType
      Dim dt As Core.Files.DocumentType = Core.Files.DocumentType.Load(id)
      ' Turns a missing document type into a ServiceException instead of letting a null reach the
      ' tag check in UpdateForm.
      If (dt Is Nothing) Then
        Throw New Sydatra.Server.Services.ServiceException(LorroZa.Services.Explorer.Model.IExplorerModelService.Error.DocTypeNotFound, "Document Type not found.")
      End If
      Return dt
    End Function

  End Class

End Namespace
