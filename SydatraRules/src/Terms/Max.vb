' Returns the largest decimal value among one or more sub-terms. The constructor fixes the null
' policy from the node. In GetDecimal each null operand is replaced by the configured value,
' skipped, or makes the whole result null. Unlike the arithmetic terms, this one wraps no
' exceptions.
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class Max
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
			
			Dim Result As Decimal? = Nothing
			
			For Each SubTerm As Term In Node.SubTerms
				
				Dim Value As Decimal? = SubTerm.GetDecimal(ctx)
				
				If Value Is Nothing Then
					If Me.NullValue IsNot Nothing Then
						Value = Me.NullValue.Value
					ElseIf Me.SkipNulls Then
						Continue For
					Else
						Return Nothing
					End If
				End If
				
				' The first usable operand seeds Result; with skipping, null, 4, 7 gives 7, and if
				' every operand is skipped the result is null.
				If Result Is Nothing Then
					Result = Value.Value
				Else
					Result = Math.Max(Result.Value, Value.Value)
				End If
				
			Next
			
			Return Result
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New("max", 1, Int32.MaxValue)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Max(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
