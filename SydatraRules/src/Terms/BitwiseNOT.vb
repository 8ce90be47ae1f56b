' Computes the one's complement of a single integer sub-term, and the nested Factory binds the
' "bit-not" keyword to this class.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class BitwiseNOT
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetInteger(ctx As Context) As Integer?
            Dim value As Integer? = Me.Node.SubTerms(0).GetInteger(ctx)
            If Not value.HasValue Then Return Nothing
            ' VB's Not on an Integer flips every bit, so 0 becomes -1 and 5 becomes -6, while a
            ' null input has already returned null above.
            Return Not value.Value
        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("bit-not", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New BitwiseNOT(node)
            End Function

        End Class

    End Class

End Namespace
