' String term giving the CustomID of the resolved file's folder, or of its previous folder when
' the old value is requested and the folder has changed.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports LorroZa.Core.Rules.Internals
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class FileFolderTerm
  Inherits StringTerm

  Private ReadOnly OldValue As Boolean

  Private Sub New(node As TreeNode)
    MyBase.New(node)
    OldValue = node.UseOldValue()
  End Sub

  Protected Overrides Function GetStringValue(ctx As Context) As String
    Dim theFile As File = CType(ctx, EntityContext).GetFile(Node)
    If theFile Is Nothing Then Return Nothing
    ' The old-value path returns PreviousFolder's CustomID as stored, or Nothing if there is no
    ' previous folder.
    If OldValue AndAlso theFile.HasFolderChanged Then
      Return theFile.PreviousFolder?.CustomID
    End If
    ' On the current path, a missing folder and a blank or whitespace CustomID both yield Nothing.
    If theFile.Folder Is Nothing Then Return Nothing
    If String.IsNullOrWhiteSpace(theFile.Folder.CustomID) Then Return Nothing
    Return theFile.Folder.CustomID
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("file-folder", 0, 0)
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New FileFolderTerm(node)
    End Function
  End Class
End Class
End Namespace
