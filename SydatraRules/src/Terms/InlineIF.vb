' Picks one of its sub-terms on each evaluation, under the keywords "iif" and "inline-if", and
' GetTarget makes that choice.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class InlineIF
        Inherits TermProxy

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetTarget(ctx As Context) As Term

            ' With two sub-terms, the first acts as a value test: iif(a, b) gives a when a has a
            ' value and b otherwise.
            If Me.Node.SubTerms.Count < 3 Then
                Dim term As Term = Me.Node.SubTerms(0)
                If term.HasValue(ctx) Then Return term
                Return Me.Node.SubTerms(1)
            End If

            ' With three sub-terms, a null condition counts as false, so iif(null, x, y) picks y.
            Dim value As Boolean? = Me.Node.SubTerms(0).GetBoolean(ctx)
            If value.HasValue AndAlso value.Value Then Return Me.Node.SubTerms(1)
            Return Me.Node.SubTerms(2)

        End Function

        '-------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"iif", "inline-if"}, 2, 3)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New InlineIF(node)
            End Function

        End Class

    End Class

End Namespace
