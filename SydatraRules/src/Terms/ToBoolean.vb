' Evaluates its single sub-term as a Boolean and returns that result unchanged.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class ToBoolean
        Inherits BooleanTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            ' Any conversion is done by the sub-term's own GetBoolean, and a NULL from it passes
            ' straight through.
            Return Me.Node.SubTerms(0).GetBoolean(ctx)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Both keywords build this term, with exactly one sub-term.
                MyBase.New(New String() {"cbool", "to-bool"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ToBoolean(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
