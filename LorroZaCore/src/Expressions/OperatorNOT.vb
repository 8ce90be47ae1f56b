' Unary node that inverts its single target and prints as (not target). Its nested Factory
' supplies the keyword "not", which UnaryOperatorMap registers.
Namespace Expressions


  Friend NotInheritable Class OperatorNOT
    Inherits UnaryOperator


    Friend Sub New(target As ExpressionNode)

      MyBase.New(target)

    End Sub

    Friend Overrides Function Evaluate(ctx As ExpressionContext) As Boolean

      ' The target is always evaluated, since negation needs its value.
      Return Not Target.Evaluate(ctx)

    End Function


    Public Overrides Function ToString() As String

      Return $"(not {Target})"

    End Function

    Friend NotInheritable Class Factory
      Inherits UnaryOperatorFactory

      Friend Sub New()

        MyBase.New("not")

      End Sub

      Friend Overrides Function Create(target As ExpressionNode) As UnaryOperator

        Return New OperatorNOT(target)

      End Function

    End Class


  End Class


End Namespace
