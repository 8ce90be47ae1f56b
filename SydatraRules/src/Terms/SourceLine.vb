' Returns the source line recorded on this term's own tree node; the term takes no sub-terms.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class SourceLine
        Inherits IntegerTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetInteger(ctx As Context) As Integer?
            ' The context plays no part, so every evaluation of the same node yields the same
            ' value.
            Return Me.Node.SourceLine
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("source-line", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New SourceLine(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
