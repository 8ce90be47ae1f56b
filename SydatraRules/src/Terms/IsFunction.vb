' Reports whether a function with the node's identifier is defined in the context, without calling
' it.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class IsFunction
        Inherits BooleanTerm

        Private ReadOnly ID As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The identifier is read once from the node at construction, not from a sub-term, so
            ' the term takes no sub-terms.
            Me.ID = node.GetID()
        End Sub

#Region "Term Members"

        ''' <summary>
        ''' See <see cref="Term.GetBoolean"/> for more information about rule comparisons and <see langword="NULL"/>.
        ''' </summary>
        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            ' The lookup runs on each evaluation, so the answer reflects the functions defined in
            ' the context passed in.
            Return (ctx.Functions.IsDefined(Me.Node, Me.ID))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-func", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsFunction(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
