' Base for nodes that apply an operator to one child node, which subclasses read through Target.
Namespace Expressions


  Friend MustInherit Class UnaryOperator
    Inherits ExpressionNode

    Protected ReadOnly Target As ExpressionNode


    Protected Sub New(target As ExpressionNode)

      Me.Target = target

    End Sub

  End Class


End Namespace
