Namespace Explorer

    ''' <summary>
    ''' One folder-tree node. Nodes holds children of the same type, so the tree can nest to any
    ''' depth. Nodes starts as an empty collection rather than Nothing.
    ''' </summary>
    Public Class ExplorerNodeUIO
        ''' <summary>
        ''' Entity id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EntityId As Integer

        ''' <summary>
        ''' Entity type id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EntityTypeId As Integer

        ''' <summary>
        ''' Is node expanded
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Expanded As Boolean

        ''' <summary>
        ''' Folder id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FolderId As Integer

        ''' <summary>
        ''' Folder icon
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FolderIcon As String

        ''' <summary>
        ''' Folder's folder name
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FolderName As String

        ''' <summary>
        ''' Number of files in this folder
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FileCount As Long

        ''' <summary>
        ''' Are child nodes available
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property HasNodes As Boolean

        ''' <summary>
        ''' Is this a file folder
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsFileFolder As Boolean

        ''' <summary>
        ''' Is this node hidden
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsHidden As Boolean

        ''' <summary>
        ''' Is this node moveable
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsMoveable As Boolean

        ''' <summary>
        ''' Is this node selectable
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsSelectable As Boolean

        ''' <summary>
        ''' Is this a tab node
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsTab As Boolean

        ''' <summary>
        ''' User role for this folder
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Role As String

        ''' <summary>
        ''' Child nodes of this node
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Nodes As New ExplorerNodeCollectionUIO
    End Class

    ''' <summary>
    ''' Adds no members, so it behaves exactly as List(Of ExplorerNodeUIO).
    ''' </summary>
    Public NotInheritable Class ExplorerNodeCollectionUIO
        Inherits List(Of ExplorerNodeUIO)
    End Class

    ''' <summary>
    ''' Starts with empty Properties and Tabs, so callers can add without a null check. Error stays
    ''' Nothing unless set.
    ''' </summary>
    Public NotInheritable Class ExplorerContentUIO
        ''' <summary>
        ''' The entity id of this record
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EntityId As Integer

        ''' <summary>
        ''' Friendly name for the document
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EntityName As String

        ''' <summary>
        ''' The entity type of this record
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EntityTypeId As Integer

        ''' <summary>
        ''' The folder id of the entity
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FolderId As Integer

        ''' <summary>
        ''' Folder icon
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FolderIcon As String

        ''' <summary>
        ''' Folder's folder name
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FolderName As String

        ''' <summary>
        ''' The form template that best represents this data object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FormTypeId As String

        ''' <summary>
        ''' Case-sensitive string keys by default, so "Name" and "name" are separate entries. Add
        ''' throws on a duplicate key; the indexer overwrites.
        ''' </summary>
        Public Property Properties As New PropertyCollectionUIO

        ''' <summary>
        ''' Folder tabs for specified folder
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Tabs As New ExplorerTabCollectionUIO

        ''' <summary>
        ''' Error encountered when building content view
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property [Error] As ContentErrorUIO
    End Class

    ''' <summary>
    ''' Adds no members to Dictionary(Of String, Object), so values are untyped and need casting
    ''' when read.
    ''' </summary>
    Public NotInheritable Class PropertyCollectionUIO
        Inherits Dictionary(Of String, Object)
    End Class

    ''' <summary>
    ''' One folder tab in a content view. Unset ids read as zero and unset flags as False.
    ''' </summary>
    Public NotInheritable Class ExplorerTabUIO
        Public Property EntityId As Integer

        Public Property FolderId As Integer

        Public Property FolderIcon As String

        Public Property FolderName As String

        ''' <summary>
        ''' Long, the same type as the node's FileCount, so copying between them needs no narrowing.
        ''' </summary>
        Public Property FileCount As Long

        Public Property IsHidden As Boolean

        ''' <summary>
        ''' Nothing here stops more than one tab in a collection being marked selected.
        ''' </summary>
        Public Property Selected As Boolean
    End Class

    ''' <summary>
    ''' Adds no members, so tabs keep the order in which they were added.
    ''' </summary>
    Public NotInheritable Class ExplorerTabCollectionUIO
        Inherits List(Of ExplorerTabUIO)
    End Class

    ''' <summary>
    ''' Top-level explorer state sent to the browser. Nodes starts empty, and unset integer ids read
    ''' as zero.
    ''' </summary>
    Public NotInheritable Class ExplorerUIO
        ''' <summary>
        ''' Entity id of containing entity
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EntityId As Integer

        ''' <summary>
        ''' Folder id of containing entity
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FolderId As Integer

        ''' <summary>
        ''' Current selected entity id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SelectedId As Integer

        ''' <summary>
        ''' Explorer node collection
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Nodes As New ExplorerNodeCollectionUIO
    End Class

End Namespace
