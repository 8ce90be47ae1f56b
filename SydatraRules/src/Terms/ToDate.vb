' Evaluates its single sub-term as a date and returns that result unchanged.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class ToDate
        Inherits DateTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetDate(ctx As Context) As Date?
            ' Any conversion is done by the sub-term's own GetDate, and a NULL from it passes
            ' straight through.
            Return Me.Node.SubTerms(0).GetDate(ctx)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Both keywords build this term, with exactly one sub-term.
                MyBase.New(New String() {"cdate", "to-date"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ToDate(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
