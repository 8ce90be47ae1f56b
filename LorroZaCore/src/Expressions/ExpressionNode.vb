' Root of the expression tree, where each concrete node reduces itself to a Boolean for a given
' context.
Namespace Expressions


  Friend MustInherit Class ExpressionNode

    Friend MustOverride Function Evaluate(ctx As ExpressionContext) As Boolean

  End Class


End Namespace
