' Returns the cosine of a single numeric sub-term as a Decimal, taking the input in radians as
' Math.Cos does. A null input yields Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the cosine of its argument.
	''' </summary>
	Friend NotInheritable Class Cosine

        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' The Decimal widens to Double for Math.Cos and CDec converts the result back, so
                ' it carries Double precision. For example, 0 gives exactly 1.
                Return CDec(Math.Cos(value.Value))
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("cos", {"cosine"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Cosine(node)

            End Function

        End Class

    End Class

End Namespace
