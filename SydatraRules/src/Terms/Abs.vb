' Computes the absolute value of a single decimal sub-term. The nested factory registers the
' keyword with exactly one sub-term and builds instances through the private constructor.
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class Abs
		Inherits DecimalTerm
		
#Region " Constructors ( Node ) "
		
		Private Sub New(ByVal Node As TreeNode)
			MyBase.New(Node)
		End Sub
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New("abs", 1, 1)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Abs(Node)
				
			End Function
			
		End Class
		
#End Region
		
#Region " Methods "
		
		Public Overrides Function GetDecimal(ctx As Context) As Decimal?
			
			Dim number As Decimal? = Me.Node.SubTerms.Item(0).GetDecimal(ctx)
			
			' A null operand stays null, while -2.5 yields 2.5.
			If number Is Nothing Then
				Return Nothing
			Else
				Return Math.Abs(number.Value)
			End If
			
		End Function
		
#End Region
		
	End Class

End Namespace
