' A boolean term that is True only when every operand has a value, and False at the first operand
' that has none. The factory accepts "not-null" or "has-value" with one or more operands.
Imports Sydatra.Rules.Internals

Namespace Terms

  Friend NotInheritable Class NotNull : Inherits BooleanTerm

    Private Sub New(node As TreeNode)
      MyBase.New(node)
    End Sub

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
      For Each operand In Me.Node.SubTerms
        ' Operands after the first one without a value are not checked.
        If Not operand.HasValue(ctx) Then Return False
      Next
      Return True
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New(New String() {"not-null", "has-value"}, min:=1, max:=Integer.MaxValue)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New NotNull(node)
      End Function

    End Class

  End Class

End Namespace
