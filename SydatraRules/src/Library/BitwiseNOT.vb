' Evaluates the bit-not term, which inverts every bit of its single sub-term's integer value, or
' has no value when the sub-term has none.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class BitwiseNOT
    Inherits IntegerTerm

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
      Dim value As Integer? = Me.Node.SubTerms(0).GetInteger(ctx)

      If (Not value.HasValue) Then
        Return Nothing
      End If

      ' Two's complement inversion gives -(x + 1), so 5 becomes -6.
      Return Not value.Value
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("bit-not", 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New BitwiseNOT(node)
      End Function
    End Class
  End Class
End Namespace
