' Drops the fractional part of a single numeric sub-term and keeps the result as a Decimal. A null
' input yields Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Calculates the integral part of a specified number.
	''' </summary>
    Friend NotInheritable Class Truncate

        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' Math.Truncate drops the fraction toward zero, so 2.7 gives 2 and -2.7 gives -2,
                ' where Floor would give -3.
                Return Math.Truncate(value.Value)
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("trunc", {"truncate"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Truncate(node)

            End Function

        End Class

    End Class

End Namespace
