' A decimal constant that is read from the tree node at construction or supplied directly by the
' Friend constructor. GetDecimal ignores the context and returns the stored value.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class DecimalLiteral
        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            _Value = node.GetDecimalValue()
        End Sub

        Private ReadOnly _Value As Decimal

        ''' <summary>
        ''' Lets other code build a literal from a computed value while keeping the node, without
        ''' parsing the node's own value.
        ''' </summary>
        Friend Sub New(node As TreeNode, value As Decimal)
            MyBase.New(node)
            _Value = value
        End Sub

        Public Overrides Function GetDecimal(ctx As Context) As Decimal?
            Return _Value
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("decimal", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecimalLiteral(node)
            End Function

        End Class

    End Class

End Namespace
