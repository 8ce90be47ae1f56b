' Scales a single numeric sub-term by a fixed ratio and keeps every step in Decimal arithmetic. A
' null input passes straight through as Nothing.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Similar to converting a Radian to a Gradian, but different.
	''' </summary>
	Friend NotInheritable Class ToDegrees

        Inherits DecimalTerm

        Private Const RATIO As Decimal = 57.295779513082320876798154814D

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim value As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not value.HasValue Then
                Return Nothing
            Else
                ' Both operands are Decimal, so no Double round trip occurs: an input of 1 gives
                ' RATIO exactly. Inputs larger than about 1.38e27 overflow Decimal and throw
                ' OverflowException.
                Return value * RATIO
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("to-deg", {"to-degrees"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New ToDegrees(node)

            End Function

        End Class

    End Class

End Namespace
