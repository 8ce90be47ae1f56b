' A string term whose value is whatever ctx.Maps.GetDefined returns for this node. It stores no
' state of its own beyond the node.
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class GetDefinedMap : Inherits StringTerm

    Private Sub New(node As TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetStringValue(ctx As Context) As String
      Return ctx.Maps.GetDefined(Node)
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("get-defined-map", 0, 0)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New GetDefinedMap(node)
      End Function

    End Class

  End Class

End Namespace
