' A Boolean term whose value is whatever ctx.Maps.HasDefined returns for this node. It stores no
' state of its own beyond the node.
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class HasDefinedMap : Inherits BooleanTerm

    Private Sub New(node As TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
      Return ctx.Maps.HasDefined(Node)
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("has-defined-map", 0, 0)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New HasDefinedMap(node)
      End Function

    End Class

  End Class

End Namespace
