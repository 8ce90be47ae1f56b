' Integer term giving the Id of the resolved file's folder, or of its previous folder when the
' node asks for the old value.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports LorroZa.Core.Rules.Internals
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class FileFolderIDTerm
  Inherits IntegerTerm

  Private ReadOnly OldValue As Boolean

  Private Sub New(node As TreeNode)
    MyBase.New(node)
    OldValue = node.UseOldValue()
  End Sub

  Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
    Dim theFile As File = CType(ctx, EntityContext).GetFile(Node)
    If theFile Is Nothing Then Return Nothing
    ' The previous folder is consulted only if the folder has changed; otherwise the current
    ' folder answers for the old value too. A missing folder on either path yields Nothing through
    ' the ?. operator.
    If OldValue AndAlso theFile.HasFolderChanged Then
      Return theFile.PreviousFolder?.Id
    Else
      Return theFile.Folder?.Id
    End If
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("file-folder-id", 0, 0)
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New FileFolderIDTerm(node)
    End Function
  End Class
End Class
End Namespace
