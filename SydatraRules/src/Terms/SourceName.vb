' Returns the source name recorded on this term's own tree node; the term takes no sub-terms.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class SourceName
        Inherits StringTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetString(ctx As Context) As String
            ' The context plays no part, unlike script-name, so every evaluation of the same node
            ' yields the same value.
            Return Me.Node.SourceName
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("source-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New SourceName(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
