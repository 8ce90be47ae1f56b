Imports Sydatra.Rules.Internals

Namespace Terms
	
	''' <summary>
	''' Folds its operands with decimal Mod, using the same missing-operand policies as Average:
	''' substitute, skip, or give Nothing.
	''' </summary>
	Friend NotInheritable Class Modulo
		Inherits DecimalTerm
		
		Private ReadOnly NullValue As Decimal?
		Private ReadOnly SkipNulls As Boolean
		
		''' <summary>
		''' Only one policy is kept. With neither, a missing operand yields Nothing.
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
				
				For Each SubTerm As Term In Node.SubTerms
					
					Dim value As Decimal? = SubTerm.GetDecimal(ctx)
					
					' A missing divisor replaced by a substitute of 0 makes the Mod below fail,
					' and that failure surfaces as a RuleException.
					If value Is Nothing Then
						If Me.NullValue IsNot Nothing Then
							value = Me.NullValue.Value
						ElseIf Me.SkipNulls Then
							Continue For
						Else
							Return Nothing
						End If
					End If
					
					' The first usable operand seeds the dividend. If the first operand is
					' skipped, the next one takes that role, so missing, 17, 5 with skipping gives
					' 2.
					If Total Is Nothing Then
						Total = value.Value
					Else
						' Applied from left to right: 17, 5, 2 gives (17 mod 5) mod 2 = 0. Decimal
						' Mod keeps the dividend's sign, so -7 mod 3 is -1. A zero divisor throws
						' and is wrapped below.
						Total = Total.Value Mod value.Value
					End If
					
				Next
				
				' The result is Nothing if every operand was skipped, and a lone operand is
				' returned unchanged.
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
				MyBase.New({"mod", "modulo"}, 1, Int32.MaxValue)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New Modulo(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
