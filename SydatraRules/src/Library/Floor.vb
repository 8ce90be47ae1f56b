' Rounds a single numeric sub-term down to the next whole number and keeps the result as a
' Decimal. A null input passes straight through as Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the largest whole number less than or equal to the specified number.
	''' </summary>
    Friend NotInheritable Class Floor

        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' Math.Floor moves toward negative infinity, so 2.9 gives 2 and -2.1 gives -3.
                Return Math.Floor(value.Value)
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("floor", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Floor(node)

            End Function

        End Class

    End Class

End Namespace
