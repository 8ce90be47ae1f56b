' Models a boolean tag expression as a tree that is evaluated against a TagSet. The binary and
' unary base classes hold the child nodes, and And, Or and Not combine the children's results.
' Format renders the tree as text with every compound node wrapped in parentheses, so the output
' never depends on operator precedence.
Namespace Tags

  Friend MustInherit Class BinaryNode
    Inherits ExpressionNode

    ''' <summary>
    ''' The children are fixed at construction, so a node never changes after it is built.
    ''' </summary>
    Protected ReadOnly Left As ExpressionNode
    Protected ReadOnly Right As ExpressionNode

    Protected Sub New(left As ExpressionNode, right As ExpressionNode)
      Me.Left = left
      Me.Right = right
    End Sub

  End Class

  Friend MustInherit Class UnaryNode
    Inherits ExpressionNode

    Protected ReadOnly Target As ExpressionNode

    Protected Sub New(target As ExpressionNode)
      Me.Target = target
    End Sub

  End Class

  Friend NotInheritable Class AndNode
    Inherits BinaryNode
    Friend Sub New(left As ExpressionNode, right As ExpressionNode)
      MyBase.New(left, right)
    End Sub

    Friend Overrides Function Evaluate(tags As TagSet) As Boolean
      ' AndAlso short-circuits: when the left side is False, the right side is not evaluated.
      Return (Me.Left.Evaluate(tags) AndAlso Me.Right.Evaluate(tags))
    End Function

    Friend Overrides Function Format() As String
      ' If the children format as X and Y, the result is "(X and Y)". Nesting keeps every level
      ' parenthesised, for example "((X or Y) and Z)".
      Return String.Format("({0} and {1})", Me.Left.Format, Me.Right.Format)
    End Function

  End Class

  Friend NotInheritable Class OrNode
    Inherits BinaryNode
    Friend Sub New(left As ExpressionNode, right As ExpressionNode)
      MyBase.New(left, right)
    End Sub

    Friend Overrides Function Evaluate(tags As TagSet) As Boolean
      ' OrElse skips the right side once the left side is True.
      Return (Me.Left.Evaluate(tags) OrElse Me.Right.Evaluate(tags))
    End Function

    Friend Overrides Function Format() As String
      Return String.Format("({0} or {1})", Me.Left.Format, Me.Right.Format)
    End Function

  End Class

  Friend NotInheritable Class NotNode
    Inherits UnaryNode
    Friend Sub New(target As ExpressionNode)
      MyBase.New(target)
    End Sub

    Friend Overrides Function Evaluate(tags As TagSet) As Boolean
      Return Not Me.Target.Evaluate(tags)
    End Function

    Friend Overrides Function Format() As String
      ' A Not over an And formats as "(not (X and Y))".
      Return String.Format("(not {0})", Me.Target.Format)
    End Function

  End Class

End Namespace
