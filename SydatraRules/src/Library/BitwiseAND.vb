' Evaluates the bit-and term by combining the integer values of its sub-terms with bitwise And.
' The nested Factory registers the keyword for one or more arguments and builds the term from a
' parse node.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class BitwiseAND
    Inherits IntegerTerm

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
      Dim value As Integer? = Me.Node.SubTerms(0).GetInteger(ctx)

      If (Not value.HasValue) Then
        Return Nothing
      End If

      ' A missing first value makes the result missing. Later sub-terms without a value are
      ' skipped, so bit-and(12, null, 10) gives 8.
      For Each subTerm As Term In Me.Node.SubTerms.Skip(1)
        Dim nextvalue As Integer? = subTerm.GetInteger(ctx)

        If (nextvalue.HasValue) Then
          value = (value.Value And nextvalue.Value)
        End If
      Next

      Return value
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("bit-and", 1, Integer.MaxValue)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New BitwiseAND(node)
      End Function
    End Class
  End Class
End Namespace
