' Multiplies the decimal values of one or more sub-terms, left to right, under three keywords. The
' constructor reads the node's null policy once. GetDecimal applies it per operand: substitute a
' fixed value, skip the operand, or return null for the whole product.
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class Multiply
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
					
					' Seeding from the first usable operand avoids starting at 1, so a product
					' whose operands are all skipped is null; with a null value of 1, the operands
					' 3, null, 4 give 12.
					If Total Is Nothing Then
						Total = value.Value
					Else
						Total *= value.Value
					End If
					
				Next
				
				Return Total
				
			Catch ex As RuleException
				' Rule errors from sub-terms pass through as they are; other failures, such as
				' decimal overflow, are wrapped with this node.
				Throw
			Catch ex As Exception
				Throw New RuleException(Node, ex, ex.Message)
			End Try
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New({"mult", "multiply", "product"}, 1, Int32.MaxValue)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Multiply(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
