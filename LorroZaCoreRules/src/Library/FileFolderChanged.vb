' Boolean term reporting HasFolderChanged for the file that the EntityContext resolves for this
' node.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class FileFolderChanged
  Inherits BooleanTerm

  Private Sub New(node As TreeNode)
    MyBase.New(node)
  End Sub

  Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
    Dim theFile As File = CType(ctx, EntityContext).GetFile(Node)
    ' Returns Nothing rather than False when no file resolves, so callers can tell an absent file
    ' from an unchanged folder.
    If theFile Is Nothing Then Return Nothing
    Return theFile.HasFolderChanged
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("file-folder-changed", 0, 0)
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New FileFolderChanged(node)
    End Function
  End Class
End Class
End Namespace
