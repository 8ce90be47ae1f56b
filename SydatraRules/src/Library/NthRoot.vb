' Computes a root by raising the second sub-term, the base, to the reciprocal of the first, the
' degree. A null degree returns Nothing before the base is evaluated.
Imports Sydatra.Rules.Internals

Namespace Library

    ''' <summary>
    ''' Calculates the nth root of the base.
    ''' </summary>
    Friend NotInheritable Class NthRoot

        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim degree As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not degree.HasValue Then
                Return Nothing
            Else
                Dim base As Decimal? = Node.SubTerms(1).GetDecimal(ctx)
                If Not base.HasValue Then
                    Return Nothing
                Else
                    ' The reciprocal is taken in Decimal, so degree 0 throws
                    ' DivideByZeroException. The power is computed in Double: degree 2 and base 16
                    ' give 16 ^ 0.5 = 4. Base -4 gives NaN, which CDec rejects with an
                    ' OverflowException.
                    Return CDec(Math.Pow(base.Value, (Decimal.One / degree.Value)))
                End If
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("root", 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New NthRoot(node)

            End Function

        End Class

    End Class

End Namespace
