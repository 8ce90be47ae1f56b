' Adds the acosh term, also named arcosh and area-hyperbolic-cosine, which computes ln(x + sqrt(x²
' − 1)) from its one decimal sub-term and gives null when that sub-term is null.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class AreaHyperbolicCosine
		Inherits DecimalTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("acosh", New String() {"arcosh", "area-hyperbolic-cosine"}, 1, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New AreaHyperbolicCosine(node)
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
				' For example, x = 2 gives ln(2 + 1.732) ≈ 1.317. Below 1 the square root is NaN,
				' and CDec rejects NaN with an exception.
				Return CDec(Math.Log(CDbl(n.Value) + Math.Sqrt(CDbl((n.Value * n.Value) - Decimal.One))))
			End If
		End Function
	End Class
End Namespace
