' Computes the bitwise AND of an integer term's sub-terms. The nested Factory binds the "bit-and"
' keyword to this class, and GetInteger folds the sub-term values from left to right.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class BitwiseAND
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        ''' <summary>
        ''' A null first value makes the whole result null, but a null later value is skipped, so
        ''' bit-and(12, null, 10) gives 12 And 10 = 8.
        ''' </summary>
        Public Overrides Function GetInteger(ctx As Context) As Integer?

            Dim value As Integer? = Me.Node.SubTerms(0).GetInteger(ctx)
            If Not value.HasValue Then Return Nothing

            For Each term As Term In Me.Node.SubTerms.Skip(1)
                Dim nextValue As Integer? = term.GetInteger(ctx)
                If nextValue.HasValue Then value = value.Value And nextValue.Value
            Next

            Return value

        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("bit-and", 1, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New BitwiseAND(node)
            End Function

        End Class

    End Class

End Namespace
