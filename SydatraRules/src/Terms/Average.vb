Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class Average
		Inherits DecimalTerm
		
		''' <summary>
		''' Holds the substitute value used for a missing operand; it is set only when the node
		''' supplies a value and does not ask to skip.
		''' </summary>
		Private ReadOnly NullValue As Decimal?
		Private ReadOnly SkipNulls As Boolean
		
		''' <summary>
		''' At most one missing-operand policy is kept: skip or substitute. If the node has neither,
		''' both fields keep their defaults, and any missing operand makes the whole average
		''' Nothing.
		''' </summary>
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
				Dim Samples As Integer = 0
				
				For Each SubTerm As Term In Node.SubTerms
					
					Dim value As Decimal? = SubTerm.GetDecimal(ctx)
					
					If value Is Nothing Then
						If Me.NullValue IsNot Nothing Then
							value = Me.NullValue.Value
						ElseIf Me.SkipNulls Then
							Continue For
						Else
							' Without a policy, one missing operand ends the loop early, so 2,
							' missing, 4 gives Nothing.
							Return Nothing
						End If
					End If
					
					If Total Is Nothing Then
						Total = value.Value
					Else
						Total += value.Value
					End If
					
					' Substituted defaults count as samples; skipped operands do not. Example: 2,
					' missing, 4 with skipping gives 6 / 2 = 3.
					Samples += 1
					
				Next
				
				' When every operand is skipped, Samples is 0, and returning here avoids dividing
				' by zero.
				If Total Is Nothing Then Return Nothing
				
				' This is decimal division, so the operands 1 and 2 give 1.5, not a rounded
				' integer.
				Return Total.Value / Samples
				
			Catch ex As RuleException
				' Rule errors from operands pass through unchanged. Any other failure, such as a
				' decimal overflow while summing, is wrapped with this node.
				Throw
			Catch ex As Exception
				Throw New RuleException(Node, ex, ex.Message)
			End Try
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New({"avg", "average"}, 1, Int32.MaxValue)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Average(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
