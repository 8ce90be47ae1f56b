' Sums the decimal values of one or more sub-terms, left to right, under two keywords. The
' constructor reads the node's null policy once. GetDecimal then applies it to each operand: it
' substitutes a fixed value, skips the operand, or makes the whole sum null.
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class Add
		Inherits DecimalTerm
		
		Private ReadOnly NullValue As Decimal?
		Private ReadOnly SkipNulls As Boolean
		
		Friend Sub New(ByVal Node As TreeNode)
			MyBase.New(Node)
			
			' With no null setting, NullValue stays Nothing and SkipNulls stays False, so any null
			' operand makes the sum null.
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
					
					' Total starts as Nothing, so the result is null rather than zero when every
					' operand is skipped; with skipping, 2, null, 3 gives 5.
					If Total Is Nothing Then
						Total = value.Value
					Else
						Total += value.Value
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
				MyBase.New({"add", "sum"}, 1, Int32.MaxValue)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Add(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
