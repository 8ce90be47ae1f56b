' Adds the is-prime term, which tests its one integer sub-term for primality by trial division. A
' null sub-term gives null, and values of 1 or less, negatives included, are not prime.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class IsPrime
		Inherits BooleanTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("is-prime", 1, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New IsPrime(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			Dim n As Long? = Node.SubTerms(0).GetLong(ctx)
			If Not n.HasValue Then
				Return Nothing
			Else
				Select Case n.Value
					Case Is <= 1 : Return False
					Case 2, 3, 5 : Return True
					Case Else
						If n.Value Mod 2 = 0 OrElse n.Value Mod 3 = 0 OrElse n.Value Mod 5 = 0 Then
							Return False
						Else
							' Check all numbers up to the square root of n (except 1, 2, 3, 5).
							Dim r As Long = CType(Math.Floor(Math.Sqrt(n.Value)), Long)
							' i steps through multiples of 6, so i + 1 and i + 5 cover every
							' candidate divisor not divisible by 2 or 3. For example, n = 91 gives
							' r = 9 and fails at 7, while n = 97 passes.
							For i As Long = 6 To r Step 6
								If n.Value Mod (i + 1L) = 0 OrElse n.Value Mod (i + 5L) = 0 Then Return False
							Next
							Return True
						End If
				End Select
			End If
		End Function
	End Class
End Namespace
