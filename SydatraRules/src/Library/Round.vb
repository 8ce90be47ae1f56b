' Rounds a single numeric sub-term to a fixed number of fractional digits, read once from the
' node. Midpoints are settled away from zero. A null input yields Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Rounds a value to the nearest integer or specified number of fractional digits.
	''' </summary>
    Friend NotInheritable Class Round

        Inherits DecimalTerm

        Private ReadOnly Decimals As Integer

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Decimals defaults to 0. It must lie between 0 and 28, or Math.Round throws
            ' ArgumentOutOfRangeException at evaluation.
            Decimals = node.GetInteger("decimals", 0)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' 2.5 gives 3 and -2.5 gives -3. With two decimals, 1.005 gives 1.01, where the
                ' default banker's rounding would give 2 and 1.00.
                Return Math.Round(value.Value, Decimals, MidpointRounding.AwayFromZero)
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("round", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Round(node)

            End Function

        End Class

    End Class

End Namespace
