' Long term exposing the FileSize of the file that the EntityContext resolves for this node.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class FileSizeTerm
  Inherits LongTerm

  Private Sub New(node As TreeNode)
    MyBase.New(node)
  End Sub

  Protected Overrides Function GetLongValue(ctx As Context) As Long?
    Dim theFile As File = CType(ctx, EntityContext).GetFile(Node)
    ' Nothing is returned when no file resolves, so an absent file is not reported as size zero.
    If theFile Is Nothing Then Return Nothing
    Return theFile.FileSize
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("file-size", 0, 0)
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New FileSizeTerm(node)
    End Function
  End Class
End Class
End Namespace
