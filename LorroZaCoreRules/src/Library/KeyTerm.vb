' String term returning the CustomId of the process key on the entity that the EntityContext
' resolves for this node, or of the process's previous key when the node asks for the old value.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Rules.Internals
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class KeyTerm
  Inherits StringTerm

  Private ReadOnly OldValue As Boolean

  Private Sub New(node As TreeNode)
    MyBase.New(node)
    OldValue = node.UseOldValue()
  End Sub

  Protected Overrides Function GetStringValue(ctx As Context) As String
    Dim entity As EntityBase = CType(ctx, EntityContext).GetEntity(Node)
    ' Any missing link, whether entity, process or key, yields Nothing.
    If entity Is Nothing Then Return Nothing
    Dim process As LorroZa.Core.EntityProcess = entity.Process
    If process Is Nothing Then Return Nothing
    Dim key As ProcessKey
    ' PreviousKey is used whenever the old value is requested, with no check that the key has
    ' changed.
    If OldValue Then
      key = process.PreviousKey
    Else
      key = process.Key
    End If
    If key Is Nothing Then Return Nothing
    Return key.CustomId
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("proc-key", 0, 1)
      RegisterStringTerm("depth")
      OnlyLocalTerms = True
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New KeyTerm(node)
    End Function
  End Class
End Class
End Namespace
