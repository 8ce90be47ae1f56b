' Base for factories that wrap a parsed operand in a unary node, registered under the keyword
' given to the constructor.
Namespace Expressions


  Friend MustInherit Class UnaryOperatorFactory

    Friend ReadOnly Property Keyword As String


    Protected Sub New(keyword As String)

      Me.Keyword = keyword

    End Sub

    Friend MustOverride Function Create(target As ExpressionNode) As UnaryOperator

  End Class


End Namespace
