' Adds the atanh term, also named artanh and area-hyperbolic-tangent, which computes ln((1 + x) /
' (1 − x)) / 2 from its one decimal sub-term and gives null when that sub-term is null.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class AreaHyperbolicTangent
		Inherits DecimalTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("atanh", New String() {"artanh", "area-hyperbolic-tangent"}, 1, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New AreaHyperbolicTangent(node)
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
				' The ratio is divided in Decimal, so x = 1 throws divide-by-zero. For example, x
				' = 0.5 gives ln(3) / 2 ≈ 0.549, and |x| > 1 gives a NaN log that CDec rejects.
				Return CDec(Math.Log(CDbl((Decimal.One + n.Value) / (Decimal.One - n.Value)))) / 2
			End If
		End Function
	End Class
End Namespace
