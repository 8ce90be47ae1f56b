' Reports the context's error flag as a Boolean term. It takes no sub-terms, so the result depends
' only on the context state at evaluation time.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class HasErrors
        Inherits BooleanTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            ' Read afresh from the context on every call, not captured when the term is
            ' constructed.
            Return (ctx.HasErrors)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("has-errors", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New HasErrors(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
