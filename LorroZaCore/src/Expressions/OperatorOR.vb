' Binary node that is true when either side is true. It short-circuits, so the right side is
' skipped once the left is true. Its nested Factory supplies the keyword "or".
Namespace Expressions


  Friend NotInheritable Class OperatorOR
    Inherits BinaryOperator

    Friend Sub New(left As ExpressionNode, right As ExpressionNode)

      MyBase.New(left, right)

    End Sub


    Friend Overrides Function Evaluate(ctx As ExpressionContext) As Boolean

      Return Left.Evaluate(ctx) OrElse Right.Evaluate(ctx)

    End Function


    Public Overrides Function ToString() As String

      ' Printed with its own parentheses, so a or b prints as (a or b) wherever it is nested.
      Return $"({Left} or {Right})"

    End Function


    Friend NotInheritable Class Factory
      Inherits BinaryOperatorFactory

      Friend Sub New()

        MyBase.New("or")

      End Sub


      Friend Overrides Function Create(left As ExpressionNode, right As ExpressionNode) As BinaryOperator

        Return New OperatorOR(left, right)

      End Function

    End Class


  End Class


End Namespace
