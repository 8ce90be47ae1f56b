' Returns the square root of a single numeric sub-term, computed in Double and converted back to
' Decimal. A null input yields Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Calculates the base of the pow(x,2).
	''' </summary>
    Friend NotInheritable Class SquareRoot

        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' An input of 2.25 gives 1.5. A negative input gives NaN, which CDec rejects with
                ' an OverflowException.
                Return CDec(Math.Sqrt(value.Value))
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("sqrt", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New SquareRoot(node)

            End Function

        End Class

    End Class

End Namespace
