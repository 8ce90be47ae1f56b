' Returns the smallest numeric sub-term. It reads the node's null setting once in the constructor
' and applies it to every sub-term during evaluation: a null is replaced by a configured value, or
' skipped, or by default it ends evaluation with Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the lowest number in the arguments.
	''' </summary>
    Friend NotInheritable Class Min

        Inherits DecimalTerm

        Private ReadOnly NullValue As Decimal?
        Private ReadOnly SkipNulls As Boolean

        Friend Sub New(node As TreeNode)
            MyBase.New(node)

            ' Skipping takes precedence over a configured value, because NullValue is only read
            ' when skipping is off.
            If node.HasNullValue Then
                If node.SkipNulls Then
                    SkipNulls = True
                Else
                    NullValue = node.GetNullValue
                End If
            End If

        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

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
                    ' The values 5, 2 and 8 leave 2. With skipping, 5, null and 8 give 5. With a
                    ' null value of 0, the same input gives 0.
                    retr = Math.Min(retr.Value, value.Value)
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
                MyBase.New("min", 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Min(node)

            End Function

        End Class

    End Class

End Namespace
