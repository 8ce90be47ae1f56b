' Divides the first numeric sub-term by each following one, left to right. The constructor fixes
' how a null sub-term is handled. It is replaced by a configured value, or skipped, or by default
' it makes the whole result Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class Divide

        Inherits DecimalTerm

        Private ReadOnly NullValue As Decimal?
        Private ReadOnly SkipNulls As Boolean

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            'Setup the default value if we encounter a Null value.
            If node.HasNullValue Then
                ' When skipping is chosen, NullValue stays Nothing, so the loop skips the null
                ' instead of substituting a value.
                If node.SkipNulls Then
                    SkipNulls = True
                else
                    NullValue = node.GetNullValue
                End If
            End If

        End Sub

        Protected Overrides Function GetDecimalValue(ctx as Context) As Decimal?

			Dim retr As Decimal? = Nothing
			' The values 100, 5 and 2 give 100 / 5 = 20 and then 20 / 2 = 10. A zero divisor makes
			' Decimal division throw DivideByZeroException.
			For Each term as Term In Node.IterateTerms(ctx, 0)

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
					retr = retr / value.Value
				Else
					' The first value that is not null, after any substitution, becomes the
					' dividend. If every value is skipped, the result stays Nothing.
					retr = value.Value
				End If

			Next
			Return retr

		End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("div", {"divide", "quotient"}, 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Divide(node)

            End Function

        End Class

    End Class

End Namespace
