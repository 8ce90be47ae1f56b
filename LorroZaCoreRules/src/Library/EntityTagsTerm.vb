Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    ''' <summary>
    ''' Turns the tags of the entity resolved from the context into a single string, with the
    ''' separator read once from the node when the term is built.
    ''' </summary>
    Friend NotInheritable Class EntityTagsTerm
        Inherits StringTerm

        Private ReadOnly Separator As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The separator defaults to a comma; for example, tags A and B give "A,B".
            Me.Separator = node.GetSeparator(",")
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            ' DirectCast requires the evaluation context to be an EntityContext; any other Context
            ' type throws InvalidCastException here.
            Dim entity = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
            ' No entity gives null.
            If entity Is Nothing Then Return Nothing
            Return entity.Tags.Join(Me.Separator)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' The factory takes the same "ent-tags" arguments and "depth" registration pattern
                ' as the entity-name factory.
                MyBase.New("ent-tags", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New EntityTagsTerm(node)
            End Function

        End Class

    End Class

End Namespace
