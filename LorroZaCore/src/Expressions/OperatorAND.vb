' Binary node that is true only when both sides are true. It short-circuits, so the right side is
' never evaluated when the left is false. Its nested Factory supplies the keyword "and".
Namespace Expressions


  Friend NotInheritable Class OperatorAND
    Inherits BinaryOperator


    Friend Sub New(left As ExpressionNode, right As ExpressionNode)

      MyBase.New(left, right)

    End Sub


    Friend Overrides Function Evaluate(ctx As ExpressionContext) As Boolean

      Return Left.Evaluate(ctx) AndAlso Right.Evaluate(ctx)

    End Function


    Public Overrides Function ToString() As String

      ' Parentheses make the nesting explicit; a and (b or c) prints as (a and (b or c)).
      Return $"({Left} and {Right})"

    End Function


    Friend NotInheritable Class Factory
      Inherits BinaryOperatorFactory

      Friend Sub New()

        MyBase.New("and")

      End Sub


      Friend Overrides Function Create(left As ExpressionNode, right As ExpressionNode) As BinaryOperator

        Return New OperatorAND(left, right)

      End Function

    End Class


  End Class


End Namespace
