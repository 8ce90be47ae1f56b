Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class Ceiling
		Inherits DecimalTerm
		
		''' <summary>
		''' The constructor is private, so instances come only from the nested Factory, which can
		''' still reach it.
		''' </summary>
		Private Sub New(ByVal Node As TreeNode)
			MyBase.New(Node)
		End Sub
		
		''' <summary>
		''' Rounds toward positive infinity: 2.1 gives 3 and -2.1 gives -2. A missing operand gives
		''' Nothing.
		''' </summary>
		Public Overrides Function GetDecimal(ctx As Context) As Decimal?
			
			' Only the first sub-term is evaluated, and any exception it throws propagates without
			' being wrapped in a RuleException.
			Dim number As Decimal? = Me.Node.SubTerms.Item(0).GetDecimal(ctx)
			
			If number Is Nothing Then
				Return Nothing
			Else
				Return Math.Ceiling(number.Value)
			End If
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				' The term is registered under both ceil and ceiling; Create only ever uses
				' operand Item(0).
				MyBase.New({"ceil", "ceiling"}, 1, 1)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Ceiling(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
