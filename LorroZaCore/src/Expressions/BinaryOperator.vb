' Base types for expression nodes with two operands, plus factories keyed by keyword that build
' them. BinaryOperatorMap registers one factory per keyword, so a caller can look up a keyword and
' pass the already-built left and right nodes to Create.
Namespace Expressions

    Friend MustInherit Class BinaryOperator
        Inherits ExpressionNode

        Protected Sub New(left As ExpressionNode, right As ExpressionNode)
            Me.Left = left
            Me.Right = right
        End Sub

        Protected ReadOnly Left As ExpressionNode
        Protected ReadOnly Right As ExpressionNode

    End Class

#Region "Factory"

    Friend MustInherit Class BinaryOperatorFactory

        Protected Sub New(keyword As String)
            _Keyword = keyword
        End Sub

        Friend ReadOnly Property Keyword As String

        Friend MustOverride Function Create(left As ExpressionNode, right As ExpressionNode) As BinaryOperator

    End Class

    Friend NotInheritable Class BinaryOperatorMap
        Inherits Dictionary(Of String, BinaryOperatorFactory)

        Friend Sub New()
            ' Keys compare ignoring case, so "and", "AND" and "And" all resolve to the same
            ' factory.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
            Add(New OperatorAND.Factory())
            Add(New OperatorOR.Factory())
        End Sub

        ''' <summary>
        ''' Each factory is keyed by its own Keyword, and Dictionary.Add throws on a repeated key,
        ''' so no two factories can share a keyword.
        ''' </summary>
        Private Overloads Sub Add(factory As BinaryOperatorFactory)
            MyBase.Add(factory.Keyword, factory)
        End Sub

    End Class

#End Region

End Namespace
