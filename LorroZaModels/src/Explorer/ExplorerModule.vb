' Builds the explorer page for one entity. The constructor loads the entity first, because
' resolving a custom folder ID and building the tree both use its type. Populate decides which
' folder path to expand: the requested folder, then the user's default folder, then the type's
' root folder. It then loads the nodes to preload for that path and adds the entity to the recent
' list. GetClientInitData hands the entity ID, preload nodes and expand path to the client.
Namespace Explorer

Public Class ExplorerModule
    Inherits Framework.FrameworkPage
    

#Region "Properties"

    Public Property Entity As Entity.EntityModel
    Private Property Target As Core.EntityBase

    ''' <summary>
    ''' The current user is fetched again on every read, and it supplies both preferences and the
    ''' recent-entities list.
    ''' </summary>
    Private ReadOnly Property CurrentUser As Core.Security.User
        Get
            Return Core.Security.User.GetCurrentUser
        End Get
    End Property

    Private ReadOnly Property AncestorMode As Services.Personalization.AncestorDisplayMode
        Get
            Return Me.CurrentUser.Preferences.ExplorerAncestorDisplayMode
        End Get
    End Property

    ''' <summary>
    ''' Both lists start empty and are replaced in Populate.
    ''' </summary>
    Private Property PreloadNodes As New List(Of ExplorerTreeNode)
    Private Property ExpandPath As New List(Of Integer)

#End Region

#Region "Methods"

    Sub New(entID As Integer, Optional folderID As String = Nothing)
        Me.Target = Core.EntityBase.Load(entID)
        Security.SecurityHelper.IsAuthorizedAndAccessible(entID, Services.Security.Permissions.Entity.Access, False)

        ' The folder ID has to be converted after Target is loaded, because a custom ID is looked
        ' up within the target's type.
        Populate(Me.ConvertFolderID(folderID))

        Me.Validate()

        ' The page title is the entity's name.
        Web.Shared.Modules.Framework.CurrentPage.Instance.Title = Me.Entity.Name

    End Sub

    Function GetClientInitData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"entityId", Me.Entity.ID},
            {"preloadNodes", PreloadNodes},
            {"expandPath", ExpandPath}
        }
    End Function

#End Region

#Region "Private Methods"

    Private Function ConvertFolderID(folderID As String) As Integer?
        Dim result As Integer?
        Dim value = 0
        ' Text such as "42" is used directly as folder ID 42. Nothing or non-numeric text is
        ' looked up as a custom ID within the target type, and the result is Nothing when no
        ' folder matches.
        If Integer.TryParse(folderID, value) = True Then
            'this is a folder's ID
            result = value
        Else
            'this is a folder's custom ID
            Dim folder = Core.Explorer.ExplorerFolder.Load(Me.Target.Type.CustomId, folderID)
            If folder Is Nothing Then
                result = Nothing
            Else
                result = folder.Id
            End If
        End If

        Return result

    End Function

    Private Sub Populate(folderId As Integer?)
        Me.Entity = New Entity.EntityModel(Target)

        'expand tree to folder user is viewing
        If folderId.HasValue = True Then
            ' A folder named in the request takes precedence over any default folder.
            Me.ExpandPath = ExplorerHelper.GetExpandPath(ExplorerHelper.DisplayType.Folder, folderId.Value)
        Else
            Dim defaultFolder = Me.GetDefaultFolder
            If defaultFolder IsNot Nothing Then
                Me.ExpandPath = ExplorerHelper.GetExpandPath(ExplorerHelper.DisplayType.Folder, defaultFolder.Id)
            End If
        End If

        'if no path given, expand tree to the top (type's root folder)
        If Me.ExpandPath.Count = 0 Then
            ' This also covers a requested or default folder whose expand path comes back empty.
            Me.ExpandPath.Add(Me.Target.Type.RootFolder.Id)
        End If

        'get nodes to preload on client
        Me.PreloadNodes = ExplorerHelper.GetNodesToPreload(ExplorerHelper.DisplayType.Folder, Me.Entity.ID, Me.AncestorMode, Me.ExpandPath)

        'add entity to recent list
        Me.CurrentUser.Preferences.RecentEntities.Insert(Me.Entity.ID)

    End Sub

    Private Sub Validate()
        If Me.Target.ACL.HasPermissions(Services.Security.Permissions.Entity.Access, Nothing) = False Then
            Throw New Client.Shared.ResourceUnauthorizedException
        End If
    End Sub

    Private Function GetDefaultFolder() As Core.Explorer.ExplorerFolder
        'get user preference of default folder
        Dim result As Core.Explorer.ExplorerFolder = Nothing
        ' The last viewed folder is only considered when the user's preference asks for it.
        If Me.CurrentUser.Preferences.OpenLastViewedExplorerFolder = True Then
            result = ExplorerHelper.GetLastAccessedFolder(Me.Target.Type)
        End If

        'if no default preference OR default is not accessible, get the first accessible folder in this folder's hierarchy
        If result Is Nothing OrElse ExplorerHelper.IsAccessible(result, Me.Target) = False Then
            result = ExplorerHelper.GetFirstAccessibleFolder(ExplorerHelper.DisplayType.Any, Me.Target.Type.RootFolder, Me.Target)
        End If

        ' The result can still be Nothing if no folder is accessible, in which case Populate
        ' expands to the type's root folder.
        Return result

    End Function

#End Region

End Class

End Namespace
