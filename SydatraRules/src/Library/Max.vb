' Returns the largest numeric sub-term. Null handling is fixed at construction: a null is replaced
' by a configured value, or skipped, or by default it makes the result Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the highest number in the arguments.
	''' </summary>
	Friend NotInheritable Class Max

        Inherits DecimalTerm

        Private ReadOnly NullValue As Decimal?
        Private ReadOnly SkipNulls As Boolean

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' When skipping is chosen, NullValue is left as Nothing, so the loop below skips nulls
            ' rather than substituting a value.
            If node.HasNullValue Then
                If node.SkipNulls Then
                    SkipNulls = True
                else
                    NullValue = node.GetNullValue
                End If
            End If

        End Sub

        Protected Overrides Function GetDecimalValue(ctx as Context) As Decimal?

            Dim retr As Decimal? = Nothing
            For Each term As Term In Node.IterateTerms(ctx, 0)

				Dim value As Decimal? = term.GetDecimal(ctx)
				' With no null setting, a single null sub-term makes the result Nothing, even when
				' the other sub-terms have values.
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
                    ' The values 3, 9 and 7 leave 9. With skipping, 3, null and 7 give 7. With a
                    ' null value of 10, the same input gives 10.
                    retr = Math.Max(retr.Value, value.Value)
                Else
                    retr = value.Value
                End If
            Next
			Return retr

		End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("max", 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node as TreeNode) As Term

                Return New Max(node)

            End Function

        End Class

    End Class

End Namespace
