' Computes the logical AND of one or more boolean sub-terms under the keyword "and", stopping at
' the first sub-term that is not true.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class LogicalAND
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetBoolean(ctx As Context) As Boolean?

            For Each term As Term In Me.Node.SubTerms
                Dim value As Boolean? = term.GetBoolean(ctx)
                ' Null counts as false, so the result is never null: and(true, null, x) returns
                ' False without evaluating x, and and(true, true) returns True.
                If Not value.HasValue OrElse Not value.Value Then Return False
            Next

            Return True

        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("and", 1, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New LogicalAND(node)
            End Function

        End Class

    End Class

End Namespace
