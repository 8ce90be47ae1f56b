Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class MapCount : Inherits IntegerTerm

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      ' An id subterm takes precedence over the fixed id attribute and is evaluated on each count.
      IDTerm = node.GetTerm("id", False)
      ' Only one of ID and IDTerm is set here: ID is read from the node only when there is no id
      ' subterm, otherwise it stays Nothing.
      If IDTerm Is Nothing Then ID = node.GetID()
    End Sub

    Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
      ' Both the fixed ID and the IDTerm go to the map lookup; when an id subterm exists, ID is
      ' Nothing.
      Dim map As Map = ctx.Maps.GetMap(Node, ID, IDTerm)
      ' The count is read at evaluation time, so it reflects the entries present when this term
      ' runs, not when it was built.
      Return map.Count
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("map-count", 0, 1)
        Me.RegisterStringTerm("id")
        Me.OnlyLocalTerms = True
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New MapCount(node)
      End Function

    End Class

  End Class

End Namespace
