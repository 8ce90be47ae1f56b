' Returns the hyperbolic sine of a single numeric sub-term, computed in Double and converted back
' to Decimal. A null input yields Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the hyperbolic sine of its argument.
	''' </summary>
	Friend NotInheritable Class HyperbolicSine

		Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' An input of 0 gives 0. An input of 70 gives about 1.3e30, which is beyond
                ' Decimal's range, so CDec throws OverflowException.
                Return CDec(Math.Sinh(value.Value))
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("sinh", {"hyperbolic-sine"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New HyperbolicSine(node)

            End Function

        End Class

    End Class

End Namespace
