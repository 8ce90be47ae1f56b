' Divides the first sub-term's decimal value by each later one in turn, so 100, 5, 2 gives 10.
' Null operands follow the node's policy, chosen once in the constructor: replace them with a
' fixed value, skip them, or return null for the whole quotient.
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class Divide
		Inherits DecimalTerm
		
		Private ReadOnly NullValue As Decimal?
		Private ReadOnly SkipNulls As Boolean
		
		Friend Sub New(ByVal Node As TreeNode)
			MyBase.New(Node)
			
			If Node.HasNullValue Then
				If Node.SkipNulls Then
					Me.SkipNulls = True
				Else
					Me.NullValue = Node.GetNullValue
				End If
			End If
			
		End Sub
		
		Public Overrides Function GetDecimal(ctx As Context) As Decimal?
			
			Try
				
				Dim Total As Decimal? = Nothing
				
				For Each SubTerm As Term In Node.SubTerms
					
					Dim value As Decimal? = SubTerm.GetDecimal(ctx)
					
					If value Is Nothing Then
						If Me.NullValue IsNot Nothing Then
							value = Me.NullValue.Value
						ElseIf Me.SkipNulls Then
							Continue For
						Else
							Return Nothing
						End If
					End If
					
					' If the first operand is skipped, the next non-null operand becomes the
					' dividend.
					If Total Is Nothing Then
						Total = value.Value
					Else
						' Division by zero or decimal overflow raises a non-rule exception, which
						' the catch below wraps in a RuleException tagged with this node.
						Total /= value.Value
					End If
					
				Next
				
				Return Total
				
			Catch ex As RuleException
				Throw
			Catch ex As Exception
				Throw New RuleException(Node, ex, ex.Message)
			End Try
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New({"div", "divide", "quotient"}, 1, Int32.MaxValue)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Divide(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
