' Scales a single numeric sub-term by a fixed ratio and keeps every step in Decimal arithmetic. A
' null input passes straight through as Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Similar to converting a Gradian to a Radian, but different.
	''' </summary>
	Friend NotInheritable Class ToRadians

        Inherits DecimalTerm

        Private Const RATIO As Decimal = 0.0174532925199432957692369077D

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' Because the ratio is below 1, the product cannot overflow. Very small inputs
                ' lose digits to Decimal's limit of 28 decimal places, and an input of 1 gives
                ' RATIO exactly.
                Return value * RATIO
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("to-rad", {"to-radians"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New ToRadians(node)

            End Function

        End Class

    End Class

End Namespace
