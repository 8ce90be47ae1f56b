' A Boolean term that asks ctx.Maps.IsDefined whether a map exists under the node's id. The id is
' fixed when the term is built and cannot come from a term.
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class IsMap : Inherits BooleanTerm

    Private ReadOnly ID As String

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      ID = node.GetID()
    End Sub

    Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
      Return ctx.Maps.IsDefined(Node, ID)
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("is-map", 0, 0)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New IsMap(node)
      End Function

    End Class

  End Class

End Namespace
