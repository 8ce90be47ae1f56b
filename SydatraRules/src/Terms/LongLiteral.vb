' A long integer constant under the keyword "long": it is read from the node once at construction,
' and GetLong returns it for any context.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class LongLiteral
        Inherits LongTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            _Value = node.GetLongValue()
        End Sub

        Private ReadOnly _Value As Long

        Public Overrides Function GetLong(ctx As Context) As Long?
            ' Never null, because the stored Long is widened to Long? on return.
            Return _Value
        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("long", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New LongLiteral(node)
            End Function

        End Class

    End Class

End Namespace
