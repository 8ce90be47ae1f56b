' Reads and writes the Description of the file that the EntityContext resolves for this node. The
' context is cast with CType, so any other context type throws.
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class FileDescTerm
  Inherits StringTerm

  Private Sub New(node As TreeNode)
    MyBase.New(node)
  End Sub

  ''' <summary>
  ''' Assignment is ignored when no file resolves. A blank or whitespace value clears the
  ''' description to Nothing, and any other value is stored untrimmed.
  ''' </summary>
  Public Overrides Sub AssignTo(ctx As Context, that As Term)
    Dim theFile As File = CType(ctx, EntityContext).GetFile(Node)
    If theFile Is Nothing Then Return
    Dim desc As String = that.GetString(ctx)
    If Not String.IsNullOrWhiteSpace(desc) Then
      theFile.Description = desc
    Else
      theFile.Description = Nothing
    End If
  End Sub

  Protected Overrides Function GetStringValue(ctx As Context) As String
    Dim theFile As File = CType(ctx, EntityContext).GetFile(Node)
    ' Reading yields Nothing when no file resolves for the node.
    If theFile Is Nothing Then Return Nothing
    Return theFile.Description
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("file-desc", 0, 0)
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New FileDescTerm(node)
    End Function
  End Class
End Class
End Namespace
