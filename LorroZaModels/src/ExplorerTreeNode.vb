' Client-facing tree node for either an entity, anchored at its type's root folder, or one folder
' of that entity. Both constructors fill the display fields and set IsNavigable through
' ExplorerHelper.IsSelectable. Both end with SetChildrenInfo, which records whether accessible
' tabs or plain folders lie below.
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Explorer

Public Class ExplorerTreeNode


#Region "Constructors"

    ''' <summary>
    ''' ID is the root folder id, so entity nodes and folder nodes share one id space that
    ''' expandPath is matched against; Role tells the two kinds apart.
    ''' </summary>
    Public Sub New(entity As EntityBase)

        Me.ID = entity.Type.RootFolder.Id
        Me.Name = entity.Name
        Me.Icon = GetIcon(entity)
        Me.Role = "entity"
        Me.EntityId = entity.Id
        Me.IsNavigable = ExplorerHelper.IsSelectable(entity.Type.RootFolder, entity)

        SetChildrenInfo(entity, entity.Type.RootFolder)

    End Sub

    Public Sub New(entity As EntityBase, folder As ExplorerFolder)

        Me.ID = folder.Id
        Me.Name = folder.Name
        Me.Icon = folder.Icon
        Me.IsHidden = folder.IsHidden
        Me.Role = "folder"
        Me.EntityId = entity.Id
        ' Files are supported only when the form class name matches FileFolderForm, and only then
        ' is the file count queried; otherwise FileCount stays 0.
        Me.SupportsFiles = folder.Form IsNot Nothing AndAlso folder.Form.FormClass.Equals(GetType(FileFolderForm).Name)
        Me.FileCount = If(Me.SupportsFiles, folder.FileCount(entity.Id), 0)
        Me.IsNavigable = ExplorerHelper.IsSelectable(folder, entity)

        SetChildrenInfo(entity, folder)

    End Sub


#End Region

#Region "Properties"

    Public Property EntityId As Integer

    Public Property ID As Integer

    Public Property Name As String

    Public Property Icon As String

    Public Property Role As String

    Public Property Status As EntityStatus

    Public Property IsHidden As Boolean

    Public Property HasChildren As Boolean

    Public Property HasFolders As Boolean

    Public Property HasTabs As Boolean

    Public Property Items As New List(Of ExplorerTreeNode)

    Public Property SupportsFiles As Boolean

    Public Property FileCount As Int64

    Public Property IsNavigable As Boolean

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Children are counted after the access filter, so a folder whose children are all
    ''' inaccessible reports HasChildren as False.
    ''' </summary>
    Private Sub SetChildrenInfo(entity As EntityBase, folder As ExplorerFolder)

        Dim children As List(Of ExplorerFolder) = ExplorerHelper.GetChildFolders(ExplorerHelper.DisplayType.Any, folder, entity)

        Me.HasChildren = children.Count > 0
        Me.HasFolders = (From item As ExplorerFolder In children Where Not item.IsTab).Count > 0
        Me.HasTabs = (From item As ExplorerFolder In children Where item.IsTab).Count > 0

    End Sub

    Private Function GetIcon(entity As EntityBase) As String

        Dim icon As String = String.Empty

        ' Select Case True runs the first case that is true: the process node's icon wins, then
        ' the entity's own icon, then the type's icon.
        Select Case True
            Case entity.Process IsNot Nothing : icon = CType(entity.Process.Key, ProcessNode).Icon
            Case entity.Icon IsNot Nothing : icon = entity.Icon
            Case Else : icon = entity.Type.Icon
        End Select

        Return icon

    End Function

#End Region

End Class
