' Stands in for the first sub-term that has a value in the current context. GetTarget scans the
' sub-terms in order and picks that sub-term each time it is asked.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class Coalesce
        Inherits TermProxy

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ' Assignment is refused with a rule error naming the keyword, so only reads reach the
            ' chosen sub-term.
            Throw New RuleException(Me.Node, My.Resources.ERR_TERM_NOT_ASSIGNABLE, Me.Keyword)
        End Sub

        Protected Overrides Function GetTarget(ctx As Context) As Term
            For Each term As Term In Me.Node.SubTerms
                If term.HasValue(ctx) Then Return term
            Next
            ' When no sub-term has a value, a new NullConstant on this node is returned, so
            ' GetTarget never hands back Nothing.
            Return New NullConstant(Me.Node)
        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("coalesce", 2, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Coalesce(node)
            End Function

        End Class

    End Class

End Namespace
