' Builds what a client needs to open a form, either for an existing entity or for creating a new
' entity of a given type. GetInfo picks the path from the request's IDs, and each path checks
' permissions before loading a canvas document. LoadDocument runs canvas dynamics and loads actual
' values through LoadContent, then converts the result to a DTO. Existing entities also get
' properties, process state, ancestors and tags, while files use their document type's canvas and
' their parent's ACL. Creation forms also check the proposed parent and, when a parent is
' required, that the form offers an editable parent field.
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Forms
Imports LorroZa.Core.Files
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Security
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Server.Services.Entities
Imports LorroZa.Server.Security
Imports LorroZa.Core.EntityLinks

Namespace Services.Canvas.Forms
Friend NotInheritable Class FormInfo
    Inherits FormBase

    ''' <summary>
    ''' EntityID wins when both IDs are set, ParentID is read only on the entity-type path, and a
    ''' request with neither ID is rejected.
    ''' </summary>
    Friend Shared Function GetInfo(req As FormInfoRequest) As FormInfoDTO
        If req.EntityID.HasValue Then
            Return GetEntityInfo(req.EntityID.Value)
        ElseIf req.EntityTypeID.HasValue Then
            Return GetEntityTypeInfo(req.EntityTypeID.Value, req.ParentID)
        Else
            Throw New ServiceException(ErrorCodes.MissingRequiredParameter, "Entity ID or Entity Type ID must be specified.")
        End If
    End Function

    Private Shared Function GetEntityInfo(entID As Integer) As FormInfoDTO
        Dim ent = LoadEntity(entID)
        Dim parent = ent.GetParent()
        Dim fileEnt = TryCast(ent, File)
        Dim hasFile = (fileEnt IsNot Nothing)
        ' A file is checked against its parent's ACL instead of its own and is drawn with its
        ' document type's canvas instead of the entity type's properties canvas.
        Dim acl = If(hasFile, parent.ACL, ent.ACL)
        If acl.HasPermissions(CorePermissions.Read) = False Then Throw New ServiceException(ErrorCodes.PermissionDenied, "You do not have read permissions.")

        Dim info As New FormInfoDTO
        If hasFile = True Then
            info.Document = LoadDocument(fileEnt.DocType.Canvas, ent)
        Else
            info.Document = LoadDocument(ent.Type.PropertiesCanvas, ent)
        End If
        info.EntityID = ent.Id
        info.EntityName = ent.Name
        info.EntityTypeID = ent.Type.Id
        info.EntityTypeName = ent.Type.Name
        info.Properties("ID") = ent.Id
        info.Properties("CreatedBy") = ent.CreatedBy
        info.Properties("CreatedDate") = ent.CreatedDate.Value
        ' The list starts at the immediate parent and climbs to the root, nearest first, so an
        ' entity with no parent gets an empty list.
        info.Properties("Ancestors") = GetAncestors(parent)

        If ent.Process IsNot Nothing Then
            Dim eProc = ent.Process
            info.Properties("Process") = eProc.Process.Name
            info.Properties("ProcessKey") = eProc.Key.Name
            ' Key and Stage are cast to ProcessNode to reach Icon, and DirectCast throws
            ' InvalidCastException if either is another type, whereas Status exposes Icon
            ' directly.
            info.Properties("ProcessKeyIcon") = DirectCast(eProc.Key, ProcessNode).Icon
            info.Properties("ProcessStage") = eProc.Stage.Name
            info.Properties("ProcessStageIcon") = DirectCast(eProc.Stage, ProcessNode).Icon
            info.Properties("ProcessStatus") = eProc.Status.Name
            info.Properties("ProcessStatusIcon") = eProc.Status.Icon
        End If

        ' Only non-file entities get security details; files instead replace EntityName with their
        ' file name and add formatted size, type name and MIME type.
        If hasFile = False Then
            info.Security = EntitySecurity.GetSecurity(ent)
        Else
            info.EntityName = fileEnt.FileName
            info.Properties("FileSize") = fileEnt.FileSize.FormatBytes()
            info.Properties("FileType") = fileEnt.FileType.Name
            info.Properties("MimeType") = fileEnt.FileType.MimeType
        End If

        info.Tags.AddRange(ent.Tags.Sorted)

        Return info
    End Function

    Private Shared Function GetEntityTypeInfo(entTypeID As Integer, parentID As Integer?) As FormInfoDTO
        Dim curUser = User.GetCurrentUser()
        ' The read-only check runs first, before the entity type or parent is loaded.
        SecurityManager.CheckReadOnly(LogCode.CanvasOpened, curUser)

        Dim entType = LoadEntityType(entTypeID)
        ' A non-explorable type is reported as not found rather than forbidden, with the requested
        ' ID attached as a tag.
        If entType.IsExplorable = False Then Throw New ServiceException(ErrorCodes.EntityTypeNotFound,
            My.Resources.CANVAS_ENTITY_TYPE_NOT_FOUND).AddTag("ID", entTypeID)
        If entType.ACL.HasPermissions(CorePermissions.CreateEntity, curUser) = False Then Throw New ServiceException(
            ErrorCodes.PermissionDenied, "You do not have permission to create '{0}' entities.", entType.Name)

        Dim info As New FormInfoDTO
        info.EntityTypeID = entType.Id
        info.EntityTypeName = entType.Name

        ' No parent is accepted here; a given parent must have a type that links to entType and
        ' must grant CreateChild.
        Dim parent As EntityBase = LoadParent(parentID)
        If parent IsNot Nothing Then
            If parent.Type.Links.Contains(entType) = False Then Throw New ServiceException(
                ErrorCodes.InvalidOperation, "The selected parent is not valid for this entity.")
            If parent.ACL.HasPermissions(CorePermissions.CreateChild, Nothing) = False Then Throw New ServiceException(
                ErrorCodes.PermissionDenied, "You do not have permission to add children to the '{0}' {1}.", parent.Name, parent.Type.Name)
        End If

        ' Root types never need a parent field, while a non-root type with no parent types cannot
        ' be created at all, so it fails before any canvas is loaded.
        Dim isParReq = True
        If entType.IsRoot = True Then
            isParReq = False
        ElseIf entType.GetParentTypes.Count = 0 Then
            Throw New ServiceException(
            ErrorCodes.ProcessNodeRequired, "The Entity Type does not have any parent relationships defined.")
        End If

        info.Document = LoadDocument(entType.CreateCanvas, entType, parent, isParReq)
        info.Security = EntitySecurity.GetSecurity(entType, parent)

        Return info
    End Function

    ''' <summary>
    ''' Walks GetParent until it returns Nothing and records ID, name and type icon and name at each
    ''' level.
    ''' </summary>
    Private Shared Function GetAncestors(parent As EntityBase) As List(Of AncestorDTO)
        Dim ancestors As New List(Of AncestorDTO)

        Do While parent IsNot Nothing
            Dim dto = New AncestorDTO With {.ID = parent.Id, .Name = parent.Name, .TypeIcon = parent.Type.Icon, .TypeName = parent.Type.Name}
            ancestors.Add(dto)

            parent = parent.GetParent()
        Loop

        Return ancestors
    End Function

    Private Shared Function LoadDocument(doc As CanvasDocument, ent As EntityBase) As DocumentDTO
        Dim ctx As ICanvasContext = New CanvasContext(doc.Id, ent)
        Return CanvasConverter.Convert(LoadContent(doc, ctx))
    End Function

    ''' <summary>
    ''' The parent rule is checked on content that already has dynamics and actual values applied,
    ''' so it judges the form as it will be sent.
    ''' </summary>
    Private Shared Function LoadDocument(doc As CanvasDocument, entType As EntityType, parent As EntityBase, isParentRequired As Boolean) As DocumentDTO
        Dim ctx As ICanvasContext = New CanvasContext(doc.Id, entType, parent)
        Dim content = LoadContent(doc, ctx)

        If isParentRequired = True Then
            ' At least one EntityParentField must exist and at least one must be editable, so a
            ' form whose only parent fields are read-only gets the second error.
            If content.HasElements(Of EntityParentField) = False Then
                Throw New ServiceException(ErrorCodes.CanvasParentRequired, "The form must contain a Parent field.")
            ElseIf content.HasElements(Of EntityParentField)(Function(e) e.IsReadOnly = False) = False Then
                Throw New ServiceException(ErrorCodes.CanvasParentRequired, "The form must contain an editable Parent field.")
            End If
        End If

        Return CanvasConverter.Convert(content)
    End Function

    ''' <summary>
    ''' Dynamics change the state first and LoadActual then fills values for the context, so both
    ''' overloads convert content that has gone through both steps.
    ''' </summary>
    Private Shared Function LoadContent(doc As CanvasDocument, ctx As ICanvasContext) As DocumentContent
        Dim state As New CanvasState(doc)

        Try
            CanvasDynamics.Apply(ctx, state, Nothing)
        Catch ex As ServiceException
            ' Generic extension failure codes are swapped for their form-load counterparts so
            ' callers can tell the failure came from opening a form; other codes pass through
            ' unchanged, and the bare Throw keeps the original stack trace.
            Select Case ex.Code
                Case ErrorCodes.ExecuteExtensionFailure
                    ex.Code = ErrorCodes.FormLoadExtensionFailure
                Case ErrorCodes.ExtensionLinkTargetInvalid
                    ex.Code = ErrorCodes.FormLoadExtensionLinkTargetInvalid
                Case ErrorCodes.ExtensionLinkNotFound
                    ex.Code = ErrorCodes.FormLoadExtensionLinkNotFound
            End Select
            Throw
        End Try

        state.Content.LoadActual(ctx)

        Return state.Content
    End Function

End Class
End Namespace
