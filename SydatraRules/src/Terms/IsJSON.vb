Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Determine if an JSON token has been defined.
''' </summary>
Friend NotInheritable Class IsJSON : Inherits BooleanTerm

    ''' <summary>
    ''' <c>{'is-json', [id]}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="IsJSON"/> expression processor.
        ''' </summary>
        Friend Sub New()
            ' The id comes from the node at construction, so no sub-terms are allowed.
            MyBase.New("is-json", 0, 0)
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New IsJSON(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.ID = node.GetID
    End Sub

    Private ReadOnly ID As String

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
        ' The answer depends only on what the context holds under this id when the term is
        ' evaluated.
        Return ctx.JTokens.IsDefined(Me.Node, Me.ID)
    End Function

End Class
End Namespace
