' A boolean term that negates its single operand and passes Nothing through unchanged. The factory
' registers it under "not" with exactly one operand, so SubTerms(0) is its only operand.
Imports Sydatra.Rules.Internals

Namespace Terms

  Friend NotInheritable Class LogicalNOT : Inherits BooleanTerm

    Private Sub New(node As TreeNode)
      MyBase.New(node)
    End Sub

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
      Dim operand = Me.Node.SubTerms(0).GetBoolean(ctx)
      ' An unknown operand stays unknown rather than becoming True or False.
      If operand Is Nothing Then Return Nothing
      Return Not operand.Value
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("not", min:=1, max:=1)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New LogicalNOT(node)
      End Function

    End Class

  End Class

End Namespace
