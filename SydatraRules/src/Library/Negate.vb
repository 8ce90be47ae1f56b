' Flips the sign of a single numeric sub-term in Decimal arithmetic. A null input yields Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Converts a positive sign to a negative or vice versa.
	''' </summary>
	Friend NotInheritable Class Negate

        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' Multiplying by -1D flips the sign, so 5 gives -5 and -0.5 gives 0.5.
                Return value.Value * -1D
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("negate", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Negate(node)

            End Function

        End Class

    End Class

End Namespace
