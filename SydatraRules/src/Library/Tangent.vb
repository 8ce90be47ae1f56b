' Returns the tangent of a single numeric sub-term as a Decimal, taking the input in radians as
' Math.Tan does. A null input yields Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the tangent of its argument.
	''' </summary>
	Friend NotInheritable Class Tangent

		Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' Math.Tan works on a Double and CDec converts the result back. For example, 0
                ' gives 0, and inputs near odd multiples of half pi give very large values.
                Return CDec(Math.Tan(value.Value))
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("tan", {"tangent"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Tangent(node)

            End Function

        End Class

    End Class

End Namespace
