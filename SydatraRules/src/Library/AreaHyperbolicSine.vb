' Adds the asinh term, also named arsinh and area-hyperbolic-sine, which computes ln(x + sqrt(x² +
' 1)) from its one decimal sub-term and gives null when that sub-term is null.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class AreaHyperbolicSine
		Inherits DecimalTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("asinh", New String() {"arsinh", "area-hyperbolic-sine"}, 1, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New AreaHyperbolicSine(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?
			Dim n As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
			If Not n.HasValue Then
				Return Nothing
			Else
				' The square is taken in Decimal before the Double math. For example, x = 1 gives
				' ln(1 + 1.414) ≈ 0.881, and x = 0 gives 0.
				Return CDec(Math.Log(CDbl(n.Value) + Math.Sqrt(CDbl((n.Value * n.Value) + Decimal.One))))
			End If
		End Function
	End Class
End Namespace
