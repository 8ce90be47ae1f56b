' A date constant: its value is read from the tree node once, at construction, and GetDate returns
' that value whatever the context.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class DateLiteral
        Inherits DateTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Because the node is read once here, later evaluations never go back to the node.
            _Value = node.GetDateValue()
        End Sub

        Private ReadOnly _Value As Date

        Public Overrides Function GetDate(ctx As Context) As Date?
            Return _Value
        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("date", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DateLiteral(node)
            End Function

        End Class

    End Class

End Namespace
