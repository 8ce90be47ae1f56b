' A boolean term that is True when the first operand differs from every other operand. It is False
' as soon as one comparison gives 0, and Nothing when the first operand has no value. The factory
' accepts "neq" or "not-equal" with two or more operands.
Imports Sydatra.Rules.Internals

Namespace Terms

  Friend NotInheritable Class NEQ : Inherits BooleanTerm

    Private ReadOnly IgnoreCase As Boolean = False

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      Me.IgnoreCase = node.IgnoreCase()
    End Sub

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
      Dim left = Me.Node.SubTerms(0)
      If Not left.HasValue(ctx) Then Return Nothing
      For Each right In Me.Node.SubTerms.Skip(1)
        Dim compared = left.CompareTo(ctx, right, Me.IgnoreCase)
        ' Comparison uses the first operand's CompareTo. A Nothing result makes the test false, so
        ' a right operand without a value never forces False. For example, with 1, 2 and 1, the
        ' third operand gives 0 and the result is False.
        If compared = 0 Then Return False
      Next
      Return True
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New(New String() {"neq", "not-equal"}, min:=2, max:=Integer.MaxValue)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New NEQ(node)
      End Function

    End Class

  End Class

End Namespace
