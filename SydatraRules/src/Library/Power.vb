' Raises the first sub-term to the power of the second using Math.Pow in Double, then converts the
' result back to Decimal. A null base returns Nothing before the exponent is evaluated.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Raises the base to the exponent.
	''' </summary>
    Friend NotInheritable Class Power

        Inherits DecimalTerm

        Friend Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim base As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not base.HasValue Then
                Return Nothing
            Else
                Dim exponent As Decimal? = Node.SubTerms(1).GetDecimal(ctx)
                If Not exponent.HasValue Then
                    Return Nothing
                Else
                    ' Base 2 and exponent 10 give 1024. A result beyond Decimal's range, or NaN
                    ' such as (-8) ^ 0.5, makes CDec throw OverflowException.
                    Return CDec(Math.Pow(base.Value, exponent.Value))
                End If
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("pow", {"power"}, 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Power(node)

            End Function

        End Class

    End Class

End Namespace
