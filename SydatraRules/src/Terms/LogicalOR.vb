' A boolean term that returns True on the first operand that evaluates to True. It returns False
' otherwise, and it never returns Nothing. The factory registers it under "or" with one or more
' operands.
Imports Sydatra.Rules.Internals

Namespace Terms

  Friend NotInheritable Class LogicalOR : Inherits BooleanTerm

    Private Sub New(node As TreeNode)
      MyBase.New(node)
    End Sub

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
      For Each operand In Me.Node.SubTerms
        Dim value = operand.GetBoolean(ctx)
        ' A Nothing operand counts as not true. Operands after the first True are never evaluated.
        If value IsNot Nothing AndAlso value.Value = True Then _
         Return True
      Next
      ' Reached when no operand was True, including when every operand was Nothing.
      Return False
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("or", min:=1, max:=Integer.MaxValue)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New LogicalOR(node)
      End Function

    End Class

  End Class

End Namespace
