' Read-only string term exposing the Extension of the file that the EntityContext resolves for
' this node.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class FileExtensionTerm
  Inherits StringTerm

  Private Sub New(node As TreeNode)
    MyBase.New(node)
  End Sub

  Protected Overrides Function GetStringValue(ctx As Context) As String
    Dim theFile As File = CType(ctx, EntityContext).GetFile(Node)
    ' A missing file yields Nothing rather than an error, and the extension is returned as stored.
    If theFile Is Nothing Then Return Nothing
    Return theFile.Extension
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("file-ext", 0, 0)
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New FileExtensionTerm(node)
    End Function
  End Class
End Class
End Namespace
