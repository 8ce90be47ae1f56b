' Creates, edits, deletes, moves and lists the explorer folders of an entity type, and lists the
' form types a folder may use. Folder operations load folders through LoadFolderX, which turns a
' missing folder into a FolderNotFound ServiceException. Incoming requests first pass through the
' Validate overloads, which trim and length-check text fields in place before any folder is
' touched. Convert builds folder DTOs, while LoadModelTree builds a nested node tree by having
' AddNodes recurse from the entity type's root folder. Deleting a folder clears report, script and
' expression reference caches for its ID, and saving clears only the expression cache.
Imports System.Reflection
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Explorer.Model
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Server
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Reports
Imports LorroZa.Core.Rules

Namespace Services.Explorer.Model

  Friend NotInheritable Class ExplorerModelService : Inherits ServiceHost(Of IExplorerModelService, ExplorerModelService) : Implements IExplorerModelService

    ''' <summary>
    ''' Registers every FormDTO subtype found in the service assemblies listed by AssemblyLoader
    ''' with FormDTO.AddKnownType.
    ''' </summary>
    Protected Overrides Sub InitService()
      For Each assm As Assembly In AssemblyLoader.List(Of ServiceAssemblyAttribute)()
        For Each t As Type In assm.GetTypes(Of FormDTO)()
          FormDTO.AddKnownType(t)
        Next t
      Next assm
    End Sub

    <SessionOperation>
    Friend Overloads Function AddFolder(src As AddFolderRequest) As ServiceResponse(Of Integer?) Implements IExplorerModelService.AddFolder
      ' Validate rewrites src's fields with their trimmed values, so the checks and assignments
      ' below see normalized text.
      Validate(src)

      Dim parent As ExplorerFolder = LoadFolderX(src.ParentID)
      ' A tab folder cannot take child folders, so this is checked before any other work.
      If parent.IsTab Then
        Throw New ServiceException(IExplorerModelService.Error.ParentIsTab, "Cannot add child folder because parent folder is a tab.")
      End If

      If parent.Exists(src.CustomID) Then
        Throw New ServiceException(IExplorerModelService.Error.InvalidCustomID, "The specified Custom ID is already in use.")
      End If

      Dim folder As New ExplorerFolder(src.Name, src.Description)
      folder.CustomID = src.CustomID
      folder.IsActive = src.IsActive
      folder.IsHidden = src.IsHidden
      folder.IsTab = src.IsTab

      ' A folder with no form type is a plain folder. If(...) substitutes the default icon only
      ' when Icon is Nothing, so a blank icon that ValidateIcon left unchanged is kept as is.
      If String.IsNullOrWhiteSpace(src.FormTypeID) Then
        folder.Icon = If(src.Icon, "FOLDER.PNG")
      Else
        folder.Form = FormConverter.CreateForm(src.FormTypeID)
        folder.Icon = If(src.Icon, folder.Form.FormType.Icon)

        ' A list data form needs an extension that exists and is a list extension. All three
        ' failures share the InvalidExtension code and differ only in their message.
        If TypeOf folder.Form Is ListDataForm Then
          If Not src.ExtensionID.HasValue Then
            Throw New ServiceException(IExplorerModelService.Error.InvalidExtension, "List Data Extension required.")
          Else
            Dim ext As Extension = Extension.Load(src.ExtensionID.Value)

            If ext Is Nothing Then
              Throw New ServiceException(IExplorerModelService.Error.InvalidExtension, "List Data Extension not found.")
            ElseIf Not ext.IsList Then
              Throw New ServiceException(IExplorerModelService.Error.InvalidExtension, "Property Data Extension not allowed.")
            Else
              DirectCast(folder.Form, ListDataForm).SetExtension(ext)
            End If
          End If
        End If
      End If

      parent.Children.Add(folder)
      folder.Persist()

      ' The returned Id is read after Persist has run.
      Return New ServiceResponse(Of Integer?)(folder.Id)
    End Function

    <SessionOperation>
    Friend Overloads Function DeleteFolder(folderID As Integer) As ServiceResponse Implements IExplorerModelService.DeleteFolder
      Dim folder As ExplorerFolder = LoadFolderX(folderID)

      ' Deletion is refused while the folder holds files. Because the caches are cleared only
      ' after this check, a refused delete leaves them untouched.
      If folder.FileCount() > 0 Then
        Throw New ServiceException(IExplorerModelService.Error.FolderInUse, "The folder cannot be deleted because it contains one or more files.")
      End If

      ' Cached references to the folder are cleared before the folder itself is deleted.
      ReportReferenceCache.Instance.ClearReferencesFromFolder(folder.Id)
      ScriptReferenceCache.Instance.ClearReferencesFromFolder(folder.Id)
      ExpressionReferenceCache.Instance.ClearReferencesFromFolder(folder.Id)

      folder.Delete()

      Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Overloads Function LoadFolder(folderID As Integer) As ServiceResponse(Of ExplorerFolderDTO) Implements IExplorerModelService.LoadFolder
      ' The form flag is True here, so the single-folder load also carries the converted form,
      ' unlike GetFolders.
      Dim dto As ExplorerFolderDTO = Convert(LoadFolderX(folderID), True)
      Return New ServiceResponse(Of ExplorerFolderDTO)(dto)
    End Function

    <SessionOperation(CommitOnEntry:=True)>
    Friend Overloads Function SaveFolder(src As ExplorerFolderDTO) As ServiceResponse Implements IExplorerModelService.SaveFolder
      Validate(src)

      Dim folderID As Integer? = src.ID
      ' src.ID must be set. Calling .Value on a null Integer? throws InvalidOperationException
      ' rather than a ServiceException.
      Dim folder As ExplorerFolder = LoadFolderX(folderID.Value)

      ' SetCustomID returns False when the custom ID is already in use, and that is reported as
      ' InvalidCustomID.
      If Not folder.SetCustomID(src.CustomID, True) Then
        Throw New ServiceException(IExplorerModelService.Error.InvalidCustomID, "The specified Custom ID is already in use.")
      End If

      ' Unlike AddFolder, no default icon is applied here, so a Nothing icon is stored as Nothing.
      folder.Icon = src.Icon
      folder.Name = src.Name
      folder.Description = src.Description
      folder.IsActive = src.IsActive
      folder.IsHidden = src.IsHidden
      folder.IsTab = src.IsTab

      ' A null ExpressionID removes the folder's expression. An unknown ID throws
      ' ExpressionNotFound through LoadExpression.
      Dim exprID As Guid? = src.ExpressionID
      If exprID.HasValue Then
        folder.Expression = LoadExpression(exprID.Value)
      Else
        folder.Expression = Nothing
      End If

      ' The form is updated only when both the stored folder and the DTO have one, so SaveFolder
      ' never adds or removes a form.
      If folder.Form IsNot Nothing AndAlso src.Form IsNot Nothing Then
        FormConverter.UpdateForm(folder, src.Form)
      End If

      ExpressionReferenceCache.Instance.ClearReferencesFromFolder(folder.Id)

      Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Overloads Function LoadModelTree(entTypeID As Integer) As ServiceResponse(Of ExplorerModelNodeDTO) Implements IExplorerModelService.LoadModelTree
      Dim entType As EntityType = EntityType.Load(entTypeID)

      If entType Is Nothing Then
        Throw New ServiceException(IExplorerModelService.Error.EntityTypeNotFound, "Entity Type not found: {0}", entTypeID)
      End If

      ' The root node stands for the entity type itself but takes the root folder's Id. It is
      ' always marked active and typed "entity-type", while the nodes below it are typed "folder".
      Dim rootNode As New ExplorerModelNodeDTO With {
        .ID = entType.RootFolder.Id,
        .EntityTypeID = entType.Id,
        .EntityTypeName = entType.Name,
        .Icon = entType.Icon,
        .Name = entType.Name,
        .IsActive = True,
        .Type = "entity-type"
      }

      ' AddNodes fills in the whole folder hierarchy beneath the root, depth first.
      AddNodes(rootNode, entType.RootFolder)

      Return New ServiceResponse(Of ExplorerModelNodeDTO)(rootNode)
    End Function

    <SessionOperation>
    Friend Overloads Function MoveFolder(req As MoveRequest) As ServiceResponse Implements IExplorerModelService.MoveFolder
      Dim src As ExplorerFolder = LoadFolderX(req.SourceID)
      Dim target As ExplorerFolder = LoadFolderX(req.TargetID)

      ' INTO_FOLDER makes the target the new parent with no sequence. Any other drop type places
      ' src beside the target under the target's parent. For example, if the target's Sequence is
      ' 3, a drop after it moves src to sequence 4, and any other value uses 3.
      If req.DropType = DropType.INTO_FOLDER Then
        src.MoveTo(target, Nothing)
      Else
        Dim seq As Integer = target.Sequence
        If req.DropType = DropType.AFTER_FOLDER Then seq += 1
        src.MoveTo(target.Parent, seq)
      End If

      Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Overloads Function GetFolders(parentID As Integer) As ServiceResponse(Of LorroZa.Services.Explorer.Model.ExplorerFolderCollection) Implements IExplorerModelService.GetFolders
      ' Only the direct children are returned, converted without their forms.
      Dim folders As New LorroZa.Services.Explorer.Model.ExplorerFolderCollection
      Dim parent As ExplorerFolder = LoadFolderX(parentID)

      For Each folder As ExplorerFolder In parent.Children
        folders.Add(Convert(folder, form:=False))
      Next folder

      Return New ServiceResponse(Of LorroZa.Services.Explorer.Model.ExplorerFolderCollection)(folders)
    End Function

    <SessionOperation>
    Friend Overloads Function GetFormTypes() As ServiceResponse(Of FormTypeCollection) Implements IExplorerModelService.GetFormTypes
      Dim forms As New FormTypeCollection
      ' The system flags are loaded once and used to filter every form type in the loop.
      Dim flags As SystemFlags = SystemFlags.Load()

      For Each ft As FormType In FormType.List()
        If IsEnabled(ft, flags) Then forms.Add(FormConverter.Convert(ft))
      Next ft

      Return New ServiceResponse(Of FormTypeCollection)(forms)
    End Function

    ''' <summary>
    ''' ParentID is Nothing for a folder without a parent. The expression fields stay unset when no
    ''' expression is attached. The form argument decides whether FormConverter builds the form DTO.
    ''' </summary>
    Private Shared Function Convert(src As ExplorerFolder, form As Boolean) As ExplorerFolderDTO
      Dim dto As New ExplorerFolderDTO
      dto.ID = src.Id
      dto.CustomID = src.CustomID
      dto.ParentID = src.Parent?.Id
      dto.Icon = src.Icon
      dto.Name = src.Name
      dto.Description = src.Description
      dto.HasChildren = src.HasChildren()
      dto.IsActive = src.IsActive
      dto.IsHidden = src.IsHidden
      dto.IsTab = src.IsTab

      With dto
        If src.Expression IsNot Nothing Then
          .ExpressionID = src.Expression.Id
          .ExpressionName = src.Expression.Name
        End If

        If form Then .Form = FormConverter.Convert(src)
      End With

      Return dto
    End Function

    ''' <summary>
    ''' Each child folder becomes a node under parentNode, and the method then recurses into that
    ''' child. The node tree therefore mirrors the folder nesting at every depth.
    ''' </summary>
    Private Shared Sub AddNodes(parentNode As ExplorerModelNodeDTO, parentFolder As ExplorerFolder)
      For Each fld As ExplorerFolder In parentFolder.Children
        Dim node As New ExplorerModelNodeDTO With {
          .ID = fld.Id,
          .ParentID = parentFolder.Id,
          .EntityTypeID = fld.EntityType.Id,
          .EntityTypeName = fld.EntityType.Name,
          .Icon = fld.Icon,
          .Name = fld.Name,
          .IsActive = fld.IsActive,
          .IsHidden = fld.IsHidden,
          .IsTab = fld.IsTab,
          .Type = "folder"
        }

        ' FormTypeID is filled only for folders that have a form, using the form type's CustomID.
        If fld.HasForm Then node.FormTypeID = fld.Form.FormType.CustomID

        parentNode.Nodes.Add(node)

        AddNodes(node, fld)
      Next fld
    End Sub

    ''' <summary>
    ''' Only the "custom" and "html.template" form types are gated by system flags. Every other form
    ''' type is always enabled.
    ''' </summary>
    Private Shared Function IsEnabled(type As FormType, flags As SystemFlags) As Boolean
      Select Case type.CustomID
        Case "custom" : Return flags.CustomForm
        Case "html.template" : Return flags.HtmlTemplateForm
        Case Else : Return True
      End Select
    End Function

    ''' <summary>
    ''' Turns a missing folder into a FolderNotFound ServiceException, so callers never receive
    ''' Nothing.
    ''' </summary>
    Private Shared Function LoadFolderX(folderID As Integer) As ExplorerFolder
      Dim folder As ExplorerFolder = ExplorerFolder.Load(folderID)

      If folder Is Nothing Then
        Throw New ServiceException(IExplorerModelService.Error.FolderNotFound, "Folder not found.")
      End If

      Return folder
    End Function

    ''' <summary>
    ''' Turns a missing expression into an ExpressionNotFound ServiceException.
    ''' </summary>
    Private Shared Function LoadExpression(id As Guid) As NamedExpression
      Dim ne As NamedExpression = NamedExpression.Load(id)

      If ne Is Nothing Then
        Throw New ServiceException(IExplorerModelService.Error.ExpressionNotFound, "Expression not found.")
      End If

      Return ne
    End Function

    ''' <summary>
    ''' Both Validate overloads write the normalized values back onto the caller's object. They
    ''' throw on the first field that fails.
    ''' </summary>
    Private Shared Sub Validate(req As AddFolderRequest)
      req.CustomID = ValidateCustomID(req.CustomID)
      req.Name = ValidateName(req.Name)
      req.Description = ValidateDescription(req.Description)
      req.Icon = ValidateIcon(req.Icon)
    End Sub

    Private Shared Sub Validate(folder As ExplorerFolderDTO)
      folder.CustomID = ValidateCustomID(folder.CustomID)
      folder.Name = ValidateName(folder.Name)
      folder.Description = ValidateDescription(folder.Description)
      folder.Icon = ValidateIcon(folder.Icon)
    End Sub

    ''' <summary>
    ''' A null or whitespace-only custom ID is returned unchanged, not trimmed to empty. Any other
    ''' value is trimmed, limited to 50 characters, and must match Pattern.CustomID. For example, "
    ''' abc  " becomes "abc".
    ''' </summary>
    Private Shared Function ValidateCustomID(customID As String) As String
      If Not String.IsNullOrWhiteSpace(customID) Then
        customID = customID.Trim()

        If customID.Length > 50 Then
          Throw New ServiceException(IExplorerModelService.Error.InvalidCustomID, "Custom ID must be 50 characters or less.")
        End If

        If Not Pattern.CustomID.IsMatch(customID) Then
          Throw New ServiceException(IExplorerModelService.Error.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))
        End If
      End If

      Return customID
    End Function

    ''' <summary>
    ''' The name is the only required field. The 50-character limit applies after trimming, so 52
    ''' characters including two outer spaces still pass.
    ''' </summary>
    Private Shared Function ValidateName(name As String) As String
      If String.IsNullOrWhiteSpace(name) Then
        Throw New ServiceException(IExplorerModelService.Error.InvalidName, "Name is required.")
      End If

      name = name.Trim()
      If name.Length > 50 Then
        Throw New ServiceException(IExplorerModelService.Error.InvalidName, "Name must be 50 characters or less.")
      End If

      Return name
    End Function

    ''' <summary>
    ''' The description is optional, and whitespace-only input is returned untrimmed. Otherwise it
    ''' is trimmed and limited to 1000 characters.
    ''' </summary>
    Private Shared Function ValidateDescription(desc As String) As String
      If Not String.IsNullOrWhiteSpace(desc) Then
        desc = desc.Trim()

        If desc.Length > 1000 Then
          Throw New ServiceException(IExplorerModelService.Error.InvalidDescription, "Description must be 1000 characters or less.")
        End If
      End If

      Return desc
    End Function

    ''' <summary>
    ''' The icon is optional, and whitespace-only input is returned untrimmed. Otherwise it is
    ''' trimmed and limited to 50 characters.
    ''' </summary>
    Private Shared Function ValidateIcon(icon As String) As String
      If Not String.IsNullOrWhiteSpace(icon) Then
        icon = icon.Trim()

        If icon.Length > 50 Then
          Throw New ServiceException(IExplorerModelService.Error.InvalidIcon, "Icon must be 50 characters or less.")
        End If
      End If

      Return icon
    End Function

  End Class

End Namespace
