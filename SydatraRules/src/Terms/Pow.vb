' Folds the sub-terms' decimals left to right with exponentiation in Double arithmetic, then
' returns the result as a decimal. The nested factory maps the names "pow" and "power" to this
' term.
Imports Sydatra.Rules.Internals


Namespace Terms

	Friend NotInheritable Class Pow
		Inherits DecimalTerm

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub

		Public Overrides Function GetDecimal(ByVal ctx As Context) As Decimal?
			Dim result As Double = Convert.ToDouble(Me.Node.SubTerms(0).GetDecimal(ctx))
			' Each later sub-term raises the running result, so pow(2,3,2) gives (2^3)^2 = 64, not
			' 2^9.
			For i As Integer = 1 To Me.Node.SubTerms.Count - 1
				result = Math.Pow(result, Convert.ToDouble(Me.Node.SubTerms(i).GetDecimal(ctx)))
			Next

			' The Double is implicitly converted back to Decimal here.
			Return result
		End Function

		Public Overrides Function HasValue(ByVal ctx As Context) As Boolean
			Return ctx.HasValue(Me.Node.SubTerms)
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New(New String() {"pow", "power"}, 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New Pow(node)
			End Function
		End Class
	End Class

End Namespace
