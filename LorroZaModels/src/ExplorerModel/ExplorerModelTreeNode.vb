' Builds a client-side tree node from either an entity type or an explorer folder, copying display
' fields and tagging Role as "entitytype" or "folder". Children are not loaded here; HasChildren
' is set from ExplorerModelHelper.GetChildCount, and Items is left unset by both constructors.
Imports LorroZa.Core
Imports LorroZa.Core.Explorer

Namespace ExplorerModel

  Public Class ExplorerModelTreeNode

    Public Sub New(type As EntityType)
      ' The node's ID is the type's root folder id, while the type's own id goes into
      ' EntityTypeId, so both kinds of node share folder ids.
      Me.ID = type.RootFolder.Id
      Me.Name = type.Name
      Me.Icon = type.Icon
      Me.HasChildren = ExplorerModelHelper.GetChildCount(type.RootFolder) > 0
      Me.Role = "entitytype"
      Me.EntityTypeId = type.Id
      Me.IsTab = type.RootFolder.IsTab
    End Sub

    Public Sub New(folder As ExplorerFolder)
      Me.ID = folder.Id
      Me.Name = folder.Name
      Me.Icon = folder.Icon
      Me.IsHidden = folder.IsHidden
      Me.HasChildren = ExplorerModelHelper.GetChildCount(folder) > 0
      Me.Role = "folder"
      Me.EntityTypeId = folder.EntityType.Id
      Me.IsTab = folder.IsTab
      ' A folder with no parent keeps ParentId at its default of 0.
      If folder.Parent IsNot Nothing Then
        Me.ParentId = folder.Parent.Id
      End If
    End Sub

    Public Property EntityTypeId As Integer

    Public Property ID As Integer

    Public Property ParentId As Integer

    Public Property Name As String

    Public Property Icon As String

    Public Property Role As String

    Public Property Status As EntityStatus

    Public Property IsHidden As Boolean

    Public Property IsTab As Boolean

    Public Property HasChildren As Boolean

    Public Property Items As List(Of ExplorerModelTreeNode)

  End Class

End Namespace
