' Multiplies the numeric sub-terms together from left to right. The constructor reads once how
' null sub-terms are handled: a null is replaced by a configured value, or skipped, or by default
' it makes the product Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class Multiply

        Inherits DecimalTerm

        Private ReadOnly NullValue As Decimal?
        Private ReadOnly SkipNulls As Boolean

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            'Setup the default value if we encounter a Null value.
            If node.HasNullValue Then
                ' When skipping is chosen, NullValue stays Nothing, so nulls are dropped rather
                ' than substituted.
                If node.SkipNulls Then
                    SkipNulls = True
                Else
                    NullValue = node.GetNullValue
                End If
            End If
        End Sub

		Protected Overrides Function GetDecimalValue(ctx as Context) As Decimal?

			Dim retr As Decimal? = Nothing
			For Each term as Term In Node.IterateTerms(ctx, 0)
				Dim value As Decimal? = term.GetDecimal(ctx)
                ' Without any null setting, one null sub-term makes the whole product Nothing.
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
                    ' The values 2, 3 and 4 give 24. With skipping, 2, null and 4 give 8. With a
                    ' null value of 1, the same input also gives 8, and with a null value of 0 it
                    ' gives 0. A product beyond Decimal's range throws OverflowException.
                    retr *= value.Value
                Else
                    retr = value.Value
                End If
            Next
			' The result is Nothing when every sub-term was skipped.
			Return retr
		End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("mult", {"multiply", "product"}, 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Multiply(node)

            End Function

        End Class

    End Class

End Namespace
