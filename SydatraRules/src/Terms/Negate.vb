Imports Sydatra.Rules.Internals

Namespace Terms
	
	''' <summary>
	''' Flips the sign of its single operand: 3.5 gives -3.5 and -2 gives 2.
	''' </summary>
	Friend NotInheritable Class Negate
		Inherits DecimalTerm
		
		Private Sub New(ByVal Node As TreeNode)
			MyBase.New(Node)
		End Sub
		
		Public Overrides Function GetDecimal(ctx As Context) As Decimal?
			
			' Only the first sub-term is evaluated, and any exception it throws propagates without
			' being wrapped.
			Dim number As Decimal? = Me.Node.SubTerms.Item(0).GetDecimal(ctx)
			
			If number Is Nothing Then
				Return Nothing
			Else
				' Multiplying by -1 flips the sign; a missing operand stays Nothing instead of
				' becoming zero.
				Return number.Value * -1D
			End If
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				' The term is registered under both neg and negate.
				MyBase.New({"neg", "negate"}, 1, 1)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Negate(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
