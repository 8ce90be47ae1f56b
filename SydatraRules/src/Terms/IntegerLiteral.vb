' An integer constant under the keyword "int": the node's value is read once in the constructor,
' and GetInteger returns it for any context.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class IntegerLiteral
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            _Value = node.GetIntegerValue()
        End Sub

        Private ReadOnly _Value As Integer

        Public Overrides Function GetInteger(ctx As Context) As Integer?
            ' The result is never null, because the stored Integer is widened to Integer? on
            ' return.
            Return _Value
        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("int", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IntegerLiteral(node)
            End Function

        End Class

    End Class

End Namespace
