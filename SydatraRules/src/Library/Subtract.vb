' Subtracts each following numeric sub-term from the first, left to right. The constructor fixes
' how null sub-terms are handled: a null is replaced by a configured value, or skipped, or by
' default it makes the result Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class Subtract

        Inherits DecimalTerm

        Private ReadOnly NullValue As Decimal?
        Private ReadOnly SkipNulls As Boolean

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            'Setup the default value if we encounter a Null value.
            If node.HasNullValue Then
                ' When skipping is chosen, NullValue stays Nothing, so the loop skips nulls
                ' instead of substituting a value.
                If node.SkipNulls Then
                    SkipNulls = True
                Else
                    NullValue = node.GetNullValue
                End If
            End If
        End Sub

        Protected Overrides Function GetDecimalValue(ctx as Context) As Decimal?

			Dim retr As Decimal? = Nothing
			For Each term As Term In Node.IterateTerms(ctx, 0)

				Dim value As Decimal? = term.GetDecimal(ctx)
				If Not value.HasValue Then
                    If NullValue.HasValue Then
                        value = NullValue
                    ElseIf SkipNulls
                        Continue For
                    Else
                        Return Nothing
                    End If
				End If

				If retr.HasValue Then
					' The values 10, 3 and 2 give 10 - 3 - 2 = 5. With skipping, 10, null and 2
					' give 8. With a null value of 0, the same input also gives 8.
					retr -= value.Value
				Else
					' The first value that is not null is the starting point, so a single sub-term
					' of 4 gives 4, not -4.
					retr = value.Value
				End If
			Next
			' The result is Nothing when every sub-term was skipped.
			Return retr
		End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("sub", {"subtract", "diff"}, 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Subtract(node)

            End Function

        End Class

    End Class

End Namespace
