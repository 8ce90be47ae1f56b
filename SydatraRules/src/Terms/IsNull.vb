' A boolean term that is True as soon as any operand has no value, and False when every operand
' has one. The factory registers it under "is-null" with one or more operands.
Imports Sydatra.Rules.Internals

Namespace Terms

  Friend NotInheritable Class IsNull : Inherits BooleanTerm

    Private Sub New(node As TreeNode)
      MyBase.New(node)
    End Sub

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
      For Each operand In Me.Node.SubTerms
        ' Scanning stops at the first operand without a value, so later operands are not checked.
        If Not operand.HasValue(ctx) Then Return True
      Next
      Return False
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("is-null", min:=1, max:=Integer.MaxValue)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New IsNull(node)
      End Function

    End Class

  End Class

End Namespace
