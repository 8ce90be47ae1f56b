' Serves an entity's explorer tree and folder content over session operations. GetExplorer builds
' the first tree: when the client sends no expanded folder IDs, it picks a folder to open and
' expands toward it, then GetEntityNodes adds a node for the entity and possibly its ancestors.
' AddFolderNodes fills in children recursively, but only for folders whose IDs are in the
' request's Expanded set. GetExplorerNodes loads one folder's children on demand. GetContent
' resolves a displayable folder and either reports a content error or converts its form.
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Server.Services.Entity
Imports LorroZa.Services.Explorer
Imports LorroZa.Services.Personalization

Namespace Services.Explorer

  Friend NotInheritable Class ExplorerService
    Inherits ServiceHost(Of IExplorerService, ExplorerService)
    Implements IExplorerService


    <SessionOperation()>
    Friend Function GetExplorer(req As ExplorerRequest) As ServiceResponse(Of ExplorerDTO) Implements IExplorerService.GetExplorer
      Dim ereq As New EntityRequest(req.EntityID)
      Dim dto As New ExplorerDTO With {.EntityID = req.EntityID}
      Dim folder As ExplorerFolder
      Dim exfolder As ExplorerFolder

      ' A null list becomes empty. A non-empty list means the client already holds the tree state,
      ' so folder selection is skipped and FolderID and SelectedID stay unset.
      req.Expanded = If(req.Expanded, New IntegerCollection)
      If req.Expanded.Count = 0 Then

        ' Find the folder to open.
        folder = Nothing
        If String.IsNullOrWhiteSpace(req.FolderID) Then
          folder = ereq.GetDefaultFolder()
        Else
          folder = LoadFolder(ereq.Entity, req.FolderID)
          ' Asking for the type's root folder is treated like asking for no folder, so the default
          ' folder is used instead.
          If folder.Id = ereq.Entity.Type.RootFolder.Id Then
            folder = ereq.GetDefaultFolder()
          End If
        End If

        ' Folder was found.
        If folder IsNot Nothing Then
          dto.FolderID = folder.Id
          ' These IDs, together with any sent by the client, are the only folders whose children
          ' AddFolderNodes fills in.
          req.Expanded.AddRange(folder.ExpandFolder)
          exfolder = folder
          ' A tab inside a tabbed parent appears in the tree as its parent, so the parent is
          ' selected while FolderID keeps the tab itself.
          If folder.IsTab AndAlso folder.IsParentTabbed Then
            exfolder = folder.Parent
          End If
          dto.SelectedID = exfolder.Id
        End If

      End If

      ' Get the explorer nodes.
      ereq.Expanded = New HashSet(Of Integer)(req.Expanded)
      dto.Nodes = GetEntityNodes(ereq, req.IncludeTabs)

      ' Push the entity onto the recent items list.
      ereq.User.Preferences.RecentEntities.Insert(ereq.Entity.Id)

      Return New ServiceResponse(Of ExplorerDTO)(dto)
    End Function

    <SessionOperation()>
    Friend Function GetExplorerNodes(req As ExplorerNodesRequest) As ServiceResponse(Of ExplorerNodeCollection) Implements IExplorerService.GetExplorerNodes
      Dim ereq As New EntityRequest(req.EntityID)
      Dim folder As ExplorerFolder = LoadFolder(req.FolderID)
      Dim fnode As ExplorerNodeDTO

      ' A folder of another entity type, or one not accessible to the caller, is reported exactly
      ' like a missing ID.
      If folder.GetEntityTypeID() <> ereq.Entity.Type.Id OrElse Not folder.IsAccessible(ereq, True) Then
        Throw New ServiceException(ServiceException.Codes.NotFound, "Folder not found.").AddTag("ID", req.FolderID)
      End If

      ' Only the requested folder is in the Expanded set, so just its direct children are filled
      ' in. Each child carries a HasNodes flag, and its own children are not loaded. The caller
      ' receives that child list rather than the folder node.
      ereq.Expanded = New HashSet(Of Integer)({folder.Id})
      fnode = New ExplorerNodeDTO() With {.EntityID = ereq.Entity.Id, .EntityTypeID = ereq.Entity.Type.Id, .FolderID = folder.Id, .Expanded = True}
      AddFolderNodes(ereq, folder, fnode, req.IncludeTabs)

      Return New ServiceResponse(Of ExplorerNodeCollection)(fnode.Nodes)
    End Function

    <SessionOperation()>
    Friend Function GetContent(entityID As Integer, folderID As Integer) As ServiceResponse(Of ExplorerContentDTO) Implements IExplorerService.GetContent
      Dim req As New EntityRequest(entityID)
      Dim dto As New ExplorerContentDTO With {.EntityID = req.Entity.Id, .EntityName = req.Entity.Name, .EntityTypeID = req.Entity.Type.Id, .EntityTypeName = req.Entity.Type.Name}
      Dim folder As ExplorerFolder = LoadFolder(folderID)
      Dim tmpfolder As ExplorerFolder

      ' This runs before the access checks, so the requested folder is recorded even when an error
      ' is returned.
      req.User.Preferences.LastViewedExplorerFolder.SetFolder(folder)

      ' Check whether the folder content can be displayed.
      If folder.IsTabbed Then
        ' A tabbed folder is replaced by an accessible node from GetAccessibleNode. If none
        ' exists, the root folder reports NoAccessibleContent and any other folder reports
        ' NotAccessible.
        tmpfolder = folder.GetAccessibleNode(req)
        If tmpfolder IsNot Nothing Then
          folder = tmpfolder

        ElseIf folder.Id = req.Entity.Type.RootFolder.Id Then
          dto.Error = New ContentErrorDTO With {.Code = ContentError.NoAccessibleContent, .Message = $"'{req.Entity.Name}' has no accessible content."}

        Else
          dto.Error = New ContentErrorDTO With {.Code = ContentError.NotAccessible, .Message = $"The '{folder.Name}' folder is not accessible."}

        End If

      ElseIf Not folder.HasForm Then
        dto.Error = New ContentErrorDTO With {.Code = ContentError.NotSelectable, .Message = $"The '{folder.Name}' folder is not selectable."}

      ElseIf Not folder.IsAccessible(req, True) Then
        dto.Error = New ContentErrorDTO With {.Code = ContentError.NotAccessible, .Message = $"The '{folder.Name}' folder is not accessible."}

      End If

      If folder IsNot Nothing Then
        dto.FolderID = folder.Id
        dto.FolderIcon = folder.Icon
        dto.FolderName = folder.Name
        dto.FolderDescription = folder.Description
        dto.Tabs = folder.GetTabs(req)
      End If

      ' Convert the form of the selected folder.
      If Not dto.HasError AndAlso folder.HasForm Then

        ' Convert the form.
        dto.FormTypeID = folder.Form.FormType.CustomID
        ' For a disabled form type, FormTypeID is still set, but Properties is left unset and a
        ' Deprecated error is returned.
        If IsEnabled(folder.Form.FormType, req) Then
          dto.Properties = FormConverter.Convert(folder, req)
        Else
          dto.Error = New ContentErrorDTO With {.Code = ContentError.Deprecated, .Message = $"The '{folder.Name}' folder uses a deprecated form type."}
        End If

      End If

      Return New ServiceResponse(Of ExplorerContentDTO)(dto)
    End Function

#Region " Helper Methods "

    ''' <summary>
    ''' Builds the node for the entity itself. It uses the root folder's ID but the entity's name
    ''' and icon, and it is expanded only if the root folder ID is in the Expanded set.
    ''' </summary>
    Private Shared Function Convert(req As EntityRequest) As ExplorerNodeDTO
      Dim rfolder As ExplorerFolder = req.Entity.Type.RootFolder

      Return New ExplorerNodeDTO With {
        .EntityID = req.Entity.Id,
        .EntityTypeID = req.Entity.Type.Id,
        .FolderID = rfolder.Id,
        .FolderIcon = req.Entity.GetIcon,
        .FolderName = req.Entity.Name,
        .Expanded = req.Expanded.Contains(rfolder.Id),
        .IsMoveable = req.Entity.Type.HasParentTypes,
        .IsSelectable = rfolder.IsSelectable(req),
        .Role = "entity"
      }
    End Function

    ''' <summary>
    ''' Marks a node as a tab only when its parent is tabbed. File folders also get a file count for
    ''' the current entity.
    ''' </summary>
    Private Shared Function Convert(req As EntityRequest, src As ExplorerFolder) As ExplorerNodeDTO
      Dim fnode As New ExplorerNodeDTO With {
        .EntityID = req.Entity.Id,
        .EntityTypeID = req.Entity.Type.Id,
        .FolderID = src.Id,
        .FolderIcon = src.Icon,
        .FolderName = src.Name,
        .Expanded = req.Expanded.Contains(src.Id),
        .IsHidden = src.IsHidden,
        .IsSelectable = src.IsSelectable(req),
        .IsTab = src.IsTab AndAlso src.IsParentTabbed,
        .Role = "folder"
      }

      If src.IsFileFolder Then
        fnode.IsFileFolder = True
        fnode.FileCount = src.FileCount(req.Entity.Id)
      End If

      Return fnode
    End Function

    ''' <summary>
    ''' Reassigns req.Entity to each ancestor so that Convert and AddFolderNodes build that
    ''' ancestor's nodes. For example, for entity C with parent B and root A, the nodes come out as
    ''' C, B, A, and FromBase reverses them to A, B, C.
    ''' </summary>
    Private Shared Function GetEntityNodes(req As EntityRequest, tabs As Boolean) As ExplorerNodeCollection
      Dim tmp As New ExplorerNodeCollection
      Dim fnode As ExplorerNodeDTO
      Dim child As EntityBase
      Dim parent As EntityBase
      Dim cent As EntityBase

      Dim adm As AncestorDisplayMode = req.User.Preferences.ExplorerAncestorDisplayMode
      cent = req.Entity

      ' Add a node for the selected entity and each of its ancestors.
      child = req.Entity
      Do While child IsNot Nothing
        req.Entity = child

        fnode = Convert(req)
        AddFolderNodes(req, req.Entity.Type.RootFolder, fnode, tabs)
        tmp.Add(fnode)

        ' Stop if we're just fetching the tabs or the current entity.
        If tabs OrElse adm = AncestorDisplayMode.Current Then
          Exit Do
        End If

        ' Get parent.
        parent = child.GetParent

        child = parent
      Loop
      ' Restores the requested entity, because GetExplorer then records ereq.Entity in the recent
      ' items list.
      req.Entity = cent

      ' Reverse the order of the nodes for base ordering.
      If adm = AncestorDisplayMode.FromBase Then tmp.Reverse()

      Return tmp
    End Function

    Private Shared Sub AddFolderNodes(req As EntityRequest, parent As ExplorerFolder, pnode As ExplorerNodeDTO, tabs As Boolean)
      ' With tabs, GetAccessibleChildren is used. Otherwise GetAccessibleFolders is used. Both are
      ' called with False.
      Dim folders = If(tabs, parent.GetAccessibleChildren(req, False), parent.GetAccessibleFolders(req, False))

      ' Do we need to load our child nodes?
      If Not pnode.Expanded Then
        pnode.HasNodes = folders.Any()
        Exit Sub
      End If

      ' Expand each of our sub-folders.
      For Each folder In folders
        Dim fnode = Convert(req, folder)

        AddFolderNodes(req, folder, fnode, tabs)
        pnode.Nodes.Add(fnode)
      Next

      ' For an expanded node, HasNodes reflects the children actually added, so a folder with no
      ' accessible children reports False.
      pnode.HasNodes = pnode.Nodes.Count > 0
    End Sub

    ''' <summary>
    ''' Only the "custom" and "html.template" form types are gated by system flags. Every other type
    ''' is enabled.
    ''' </summary>
    Private Shared Function IsEnabled(type As FormType, req As EntityRequest) As Boolean
      Select Case type.CustomID
        Case "custom" : Return req.SystemFlags.CustomForm
        Case "html.template" : Return req.SystemFlags.HtmlTemplateForm

        Case Else : Return True

      End Select
    End Function

    Private Shared Function LoadFolder(folderID As Integer) As ExplorerFolder
      Dim folder As ExplorerFolder = ExplorerFolder.Load(folderID)

      ' A missing folder becomes a NotFound service error instead of a null result.
      If folder Is Nothing Then Throw New ServiceException(ServiceException.Codes.NotFound, "Folder not found.").AddTag("ID", folderID)

      Return folder
    End Function
    Private Shared Function LoadFolder(ent As EntityBase, folderID As String) As ExplorerFolder
      Dim folder As ExplorerFolder
      Dim tmpID As Integer

      ' A numeric string such as "42" loads folder 42 by ID. Any other string is looked up by the
      ' entity type's CustomId together with that key.
      If Integer.TryParse(folderID, tmpID) Then
        folder = ExplorerFolder.Load(tmpID)

      Else
        folder = ExplorerFolder.Load(ent.Type.CustomId, folderID)

      End If

      If folder Is Nothing Then Throw New ServiceException(ServiceException.Codes.NotFound, "Folder not found.").AddTag("ID", folderID)

      Return folder
    End Function

#End Region

  End Class

End Namespace
