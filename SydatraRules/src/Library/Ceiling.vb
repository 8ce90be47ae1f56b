' Rounds a single numeric sub-term up to the next whole number and keeps the result as a Decimal.
' A null input passes straight through as Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the smallest integer greater than or equal to the specified number.
	''' </summary>
	Friend NotInheritable Class Ceiling

        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' Math.Ceiling moves toward positive infinity, so 2.1 gives 3 and -2.1 gives -2.
                Return Math.Ceiling(value.Value)
            End If

        End Function

        ''' <summary>
        ''' The constructor is private, so this nested factory is the only way to build a Ceiling.
        ''' </summary>
        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ceil", {"ceiling"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Ceiling(node)

            End Function

        End Class

    End Class

End Namespace
