' Computes the remainder of dividing the first numeric sub-term by the second, using Decimal Mod.
' Evaluation stops at the first null operand and returns Nothing, so the second sub-term is
' evaluated only when the first has a value.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns the remainder from a division or split.
	''' </summary>
    Friend NotInheritable Class Modulo

        Inherits DecimalTerm

        Friend Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            Dim first As Decimal? = Node.SubTerms(0).GetDecimal(ctx)
            If Not first.HasValue Then
                Return Nothing
            Else
                Dim second As Decimal? = Node.SubTerms(1).GetDecimal(ctx)
                If Not second.HasValue Then
                    Return Nothing
                Else
                    ' The remainder takes the sign of the dividend: 7 Mod 3 gives 1, -7 Mod 3
                    ' gives -1, and 7.5 Mod 2 gives 1.5. A zero divisor throws
                    ' DivideByZeroException.
                    Return first.Value Mod second.Value
                End If
            End If

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("mod", {"modulo"}, 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New Modulo(node)

            End Function

        End Class

    End Class

End Namespace
