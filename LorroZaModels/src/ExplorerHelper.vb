' Shared helpers that decide which explorer folders can be reached for an entity, and that build
' the node tree a client shows. IsAccessible walks a folder and all its ancestors, combining the
' active flag, the hidden flag with an admin override, the entity process's hidden folders and the
' folder's expression. GetChildFolders, IsSelectable and GetFirstAccessibleFolder build on that
' check. GetExpandPath and GetNodesToPreload produce the root-to-target id path and the tree that
' is partly expanded along it.
Imports System.Configuration
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Security
Imports LorroZa.Services.Extensions.LorroZaExtensions
Imports LorroZa.Services.Extensions
Imports LorroZa.Services.Personalization

Public Class ExplorerHelper

#Region "Types"

    Public Enum DisplayType

        Any

        Tab

        Folder

    End Enum

#End Region

#Region "Public Methods"

    Public Shared Function IsFolderTabbed(folder As ExplorerFolder) As Boolean

        Return folder.IsTabbed

    End Function

    ''' <summary>
    ''' Keeps only direct children, in parent.Children order, that match the display type and pass
    ''' the full ancestor access check.
    ''' </summary>
    Public Shared Function GetChildFolders(type As DisplayType, parent As ExplorerFolder, entity As EntityBase) As List(Of ExplorerFolder)

        Dim items As New List(Of ExplorerFolder)

        For Each child As ExplorerFolder In parent.Children

            If IsNodeTypeMatch(type, child) AndAlso IsAccessible(child, entity) Then

                items.Add(child)

            End If

        Next

        Return items

    End Function

    ''' <summary>
    ''' Search order is the folder itself if it is a root that is accessible and selectable, then
    ''' its first accessible tab child, then its first accessible non-tab child, then a depth-first
    ''' search of each child in turn. Tabs and folders are matched on accessibility alone here.
    ''' Returns Nothing when nothing below is accessible.
    ''' </summary>
    Public Shared Function GetFirstAccessibleFolder(type As DisplayType, folder As ExplorerFolder, entity As EntityBase) As ExplorerFolder

        Dim firstAccessibleFolder As ExplorerFolder = Nothing

        'See if the top folder is also the first
        If folder.Parent Is Nothing AndAlso IsAccessible(folder, entity) AndAlso IsSelectable(folder, entity) Then

            firstAccessibleFolder = folder

        End If

        'See if there's an accessible selectable tab
        If firstAccessibleFolder Is Nothing Then

            firstAccessibleFolder =
                (From item As ExplorerFolder In folder.Children
                 Where item.IsTab AndAlso IsAccessible(item, entity)
                ).FirstOrDefault()

        End If

        'See if there's an accessible folder - it does not need to be selectable
        If firstAccessibleFolder Is Nothing Then

            firstAccessibleFolder =
                (From item As ExplorerFolder In folder.Children
                 Where Not item.IsTab AndAlso IsAccessible(item, entity)
                ).FirstOrDefault()

        End If

        'Find the first one by recursing to below level
        If firstAccessibleFolder Is Nothing Then

            For Each childFolder As ExplorerFolder In folder.Children

                firstAccessibleFolder = GetFirstAccessibleFolder(type, childFolder, entity)

                If firstAccessibleFolder IsNot Nothing Then

                    Exit For

                End If

            Next

        End If

        Return firstAccessibleFolder

    End Function

    ''' <summary>
    ''' A folder is reachable only if it and every ancestor up to the root pass all four checks, and
    ''' the loop stops at the first failure. A Nothing folder gives False.
    ''' </summary>
    Public Shared Function IsAccessible(folder As ExplorerFolder, entity As EntityBase) As Boolean

        Dim accessible As Boolean = True

        If folder Is Nothing Then

            accessible = False

        Else

            While Not folder Is Nothing AndAlso accessible

                accessible = folder.IsActive _
                                AndAlso (Not folder.IsHidden OrElse HasAministrativeRole()) _
                                AndAlso IsAccessibleWithProcess(folder, entity) _
                                AndAlso IsAccessibleWithExpression(folder, entity)

                folder = folder.Parent

            End While

        End If

        Return accessible

    End Function

    ''' <summary>
    ''' Find the last accessed folder, or default to the root folder.
    ''' </summary>
    ''' <returns>The explorer folder or nothing is a page/list was last accessed.</returns>
    ''' <remarks>Do this check overall, and not for lists specifically.  If the last accessed was an expanded folder, that will only display if the last 
    ''' accessed also was a list.</remarks>
    Public Shared Function GetLastAccessedFolder(type As EntityType) As ExplorerFolder

        Return User.GetCurrentUser().Preferences.LastViewedExplorerFolder.GetFolder(type)

    End Function

    ''' <summary>
    ''' Climbs parents from the target, then reverses so the root comes first. For target 7 under 3
    ''' under root 1, it collects 7, 3, 1 and returns 1, 3, 7. If the target loads as Nothing, the
    ''' list is empty.
    ''' </summary>
    Public Shared Function GetExpandPath(type As DisplayType, targetFolderId As Integer) As List(Of Integer)

        Dim folder As ExplorerFolder = ExplorerFolder.Load(targetFolderId)
        Dim path As New List(Of Integer)

        While Not folder Is Nothing

            path.Add(folder.Id)

            folder = folder.Parent

        End While

        path.Reverse()

        Return path

    End Function

    ''' <summary>
    ''' Builds one top-level node per entity, each keyed on its type's root folder id, and expands
    ''' that node's branches only if the root id is on expandPath. With Current, only the given
    ''' entity gets a node. Any other mode climbs GetParent until Nothing, and All then reverses the
    ''' list so the top ancestor comes first.
    ''' </summary>
    Public Shared Function GetNodesToPreload(type As DisplayType, entityId As Integer, mode As AncestorDisplayMode, expandPath As List(Of Integer)) As List(Of ExplorerTreeNode)

        Dim entity As GenericEntity = GenericEntity.Load(entityId)
        Dim node As ExplorerTreeNode = Nothing
        Dim nodes As New List(Of ExplorerTreeNode)

        While Not entity Is Nothing

            node = New ExplorerTreeNode(entity)

            'Only check if expand the root folder
            If expandPath.Contains(entity.Type.RootFolder.Id) Then

                GetNodesToPreload(type, entity, mode, expandPath, node)

            End If

            nodes.Add(node)

            If mode = AncestorDisplayMode.Current Then

                entity = Nothing

            Else

                entity = entity.GetParent()

            End If

        End While

        If mode = AncestorDisplayMode.All Then

            nodes.Reverse()

        End If

        Return nodes

    End Function

    ''' <summary>
    ''' A plain folder is selectable when it has a form. A tabbed folder is selectable instead when
    ''' at least one tab child is accessible, whatever its own form.
    ''' </summary>
    Public Shared Function IsSelectable(folder As ExplorerFolder, entity As EntityBase) As Boolean

        Dim selectable As Boolean = folder.Form IsNot Nothing

        'Check Configuration
        If IsFolderTabbed(folder) Then

            'Navigate to First Subtab - Check Child Permissions and Filter Expression
            selectable = GetChildFolders(ExplorerHelper.DisplayType.Tab, folder, entity).Count > 0

        End If

        Return selectable

    End Function

#End Region

#Region "Private Methods"

    Private Shared Function HasAministrativeRole() As Boolean

        Return User.GetCurrentUser().IsAdmin(Nothing)

    End Function

    ''' <summary>
    ''' Any matches every folder, Folder matches only non-tabs, and Tab matches only tabs.
    ''' </summary>
    Private Shared Function IsNodeTypeMatch(type As DisplayType, folder As ExplorerFolder) As Boolean

        Return (type = DisplayType.Any) _
                OrElse (type = DisplayType.Folder AndAlso Not folder.IsTab) _
                OrElse (type = DisplayType.Tab AndAlso folder.IsTab)

    End Function

    ''' <summary>
    ''' A folder with no expression is never restricted by this check.
    ''' </summary>
    Private Shared Function IsAccessibleWithExpression(folder As ExplorerFolder, entity As EntityBase) As Boolean

        Dim accessible As Boolean

        If folder.Expression Is Nothing Then

            accessible = True

        Else

            accessible = folder.Expression.Evaluate(entity)

        End If

        Return accessible

    End Function

    ''' <summary>
    ''' Without an entity or a process, no folder is hidden by this check; otherwise the folder must
    ''' not be in the process key's HiddenFolders.
    ''' </summary>
    Private Shared Function IsAccessibleWithProcess(folder As ExplorerFolder, entity As EntityBase) As Boolean

        Return entity Is Nothing OrElse entity.Process Is Nothing OrElse Not entity.Process.Key.HiddenFolders.Contains(folder)

    End Function

    ''' <summary>
    ''' Adds a node's accessible child folders as items only when the node's id is on expandPath,
    ''' and recurses so that each child on the path is expanded too. With path 1, 3, 7, folders 1, 3
    ''' and 7 list their children, while children off the path stay collapsed.
    ''' </summary>
    Private Shared Sub GetNodesToPreload(type As DisplayType, entity As GenericEntity, mode As AncestorDisplayMode, expandPath As List(Of Integer), node As ExplorerTreeNode)

        Dim folder As ExplorerFolder = ExplorerFolder.Load(node.ID)
        Dim children As New List(Of ExplorerTreeNode)

        If expandPath.Contains(node.ID) AndAlso expandPath.IndexOf(node.ID) < expandPath.Count Then

            children = (From child As ExplorerFolder In GetChildFolders(type, folder, entity) Select New ExplorerTreeNode(entity, child)).ToList()

            For Each child As ExplorerTreeNode In children

                node.Items.Add(child)

                'Recursive Simply to Find Expanded Nodes
                GetNodesToPreload(type, entity, mode, expandPath, child)

            Next

        End If

    End Sub

#End Region

End Class
