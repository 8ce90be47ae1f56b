' Builds the model for viewing one entity inside one explorer folder. The constructor first checks
' that the user has access to the entity and that the folder is accessible. It then fills in the
' folder model, description, view URL and sibling tabs, and records the folder as the user's last
' viewed one. The Allow properties ask SecurityHelper for a permission on EntityId each time they
' are read. ExplorerContent(Of T) adds the folder's form cast to T, and ExplorerContentException
' is the error raised when the folder is not accessible.
Namespace Explorer

Public Class ExplorerContent

    Public Property EntityId As Integer
    Public Property FolderId As Integer

    Protected Property TargetEntity As Core.EntityBase
    Protected Property TargetFolder As Core.Explorer.ExplorerFolder


    Protected Sub New()
    End Sub

    Sub New(entity As Core.EntityBase, folder As Core.Explorer.ExplorerFolder)
        Me.EntityId = entity.Id
        Me.FolderId = folder.Id
        Me.TargetEntity = entity
        Me.TargetFolder = folder

        ' Validation runs before anything is built, so a denied entity or folder is never saved as
        ' the last viewed folder.
        Validate()
        Me.Folder = New ExplorerFolderModel(folder)

        ' When the folder's description is blank or whitespace it falls back to the entity name,
        ' so an entity named "Plan" gives "Viewing: Plan".
        If String.IsNullOrWhiteSpace(folder.Description) Then
            Me.Description = $"Viewing: {entity.Name}"
        Else
            Me.Description = folder.Description
        End If

        ' The view URL is taken from the type of the folder's form.
        Me.ViewURL = TargetFolder.Form.FormType.ViewURL

        PopulateTabs()

        ' This saves the folder to the current user's preferences as a side effect of building the
        ' content.
        Core.Security.User.GetCurrentUser.Preferences.LastViewedExplorerFolder.SetFolder(TargetFolder)
    End Sub

    Property Folder As ExplorerFolderModel
    Property Tabs As New List(Of ExplorerTreeNode)
    Property ViewURL As String
    Property Description As String

    ''' <summary>
    ''' This check uses IsAuthorizedAndAccessible, while the other Allow properties use
    ''' IsAuthorized.
    ''' </summary>
    Protected ReadOnly Property AllowReplaceFiles As Boolean
        Get
            Return Models.Security.SecurityHelper.IsAuthorizedAndAccessible(EntityID, Services.Security.Permissions.Entity.ReplaceFiles, True)
        End Get
    End Property

    Protected ReadOnly Property AllowAddFiles As Boolean
        Get
            Return Models.Security.SecurityHelper.IsAuthorized(EntityID, Services.Security.Permissions.Entity.AddFiles, True)
        End Get
    End Property

    Protected ReadOnly Property AllowEdit As Boolean
        Get
            Return Models.Security.SecurityHelper.IsAuthorized(EntityId, Services.Security.Permissions.Entity.Write, True)
        End Get
    End Property


    Protected ReadOnly Property AllowDeleteListItem As Boolean
        Get
            Return Models.Security.SecurityHelper.IsAuthorized(EntityId, Services.Security.Permissions.Entity.Delete, True)
        End Get
    End Property

    Protected ReadOnly Property AllowDeleteFile As Boolean
        Get
            Return Models.Security.SecurityHelper.IsAuthorized(EntityID, Services.Security.Permissions.Entity.DeleteFiles, True)
        End Get
    End Property

    Protected ReadOnly Property AllowAddChildren As Boolean
        Get
            Return Models.Security.SecurityHelper.IsAuthorized(EntityId, Services.Security.Permissions.Entity.AddChildren, True)
        End Get
    End Property

    Public Overridable Function GetClientInitData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)
    End Function

    Private Sub PopulateTabs()
        ' Tabs are only built when this folder is a tab whose parent displays as tabbed. Otherwise
        ' Tabs keeps its empty initial list.
        If TargetFolder.IsTab AndAlso TargetFolder.Parent IsNot Nothing AndAlso ExplorerHelper.IsFolderTabbed(TargetFolder.Parent) = True Then
            Dim items = ExplorerHelper.GetChildFolders(ExplorerHelper.DisplayType.Tab, TargetFolder.Parent, TargetEntity)
            ' Sibling tab folders that have no Form are dropped, and each remaining folder becomes
            ' a tree node for the target entity.
            Tabs = (From item In items
                    Where item.Form IsNot Nothing).Select(Function(item) New ExplorerTreeNode(TargetEntity, item)).ToList
        End If
    End Sub

    Private Sub Validate()
        ' The access permission is checked before the folder, so missing entity access gives an
        ' unauthorized error rather than the content-unavailable one.
        If TargetEntity.ACL.HasPermissions(Services.Security.Permissions.Entity.Access, Nothing) = False Then
            Throw New Client.Shared.ResourceUnauthorizedException
        End If

        If ExplorerHelper.IsAccessible(TargetFolder, TargetEntity) = False Then
            Throw New ExplorerContentException
        End If
    End Sub

End Class

Public Class ExplorerContent(Of T As {Core.Explorer.Form})
    Inherits ExplorerContent

#Region "Properties"

    Public Property Form As T
#End Region

    ''' <summary>
    ''' The folder's form, typed for the content class that the form type picks.
    ''' </summary>
    Sub New(entity As Core.EntityBase, folder As Core.Explorer.ExplorerFolder)
        ' The base constructor runs first, including its validation, so Form is only set for
        ' content that passed the checks.
        MyBase.New(entity, folder)
        ' CType throws if the folder's form is not a T.
        Me.Form = CType(folder.Form, T)
    End Sub

End Class


Public Class ExplorerContentException
    Inherits Client.Shared.CommonException

    Sub New()
        MyBase.New("HINT.PNG", "Content Unavailable", "Content Unavailable",
                   "The content you are trying to access is not currently available.")

        ' The exception disables redirects, forces the message screen to show, and reports HTTP
        ' 200 rather than an error status.
        Me.Redirects = False
        Me.ForceMessageScreen = True
        Me.StatusCode = Net.HttpStatusCode.OK
    End Sub

End Class

End Namespace
