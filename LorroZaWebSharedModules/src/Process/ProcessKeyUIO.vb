' Extends ProcessNodeUIO with an entity type and hidden folders; HiddenFolderIds starts empty
' rather than Nothing.
Namespace Process

  Public NotInheritable Class ProcessKeyUIO

    Inherits ProcessNodeUIO

    Public Property EntityTypeId As Integer

    Public Property HiddenFolderIds As List(Of Integer) = New List(Of Integer)()

    Public Property HiddenFoldersEnabled As Boolean

  End Class

End Namespace
