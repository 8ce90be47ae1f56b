' Leaf node naming a single tag; it is true when the context's tag collection contains that name,
' and it prints as the bare name.
Namespace Expressions


  Friend NotInheritable Class TagNode
    Inherits ExpressionNode

    Private ReadOnly Tag As String


    Friend Sub New(tag As String)

      Me.Tag = tag

    End Sub


    Friend Overrides Function Evaluate(ctx As ExpressionContext) As Boolean

      ' How names are compared, including case, depends on ctx.Tags.
      Return ctx.Tags.Contains(Tag)

    End Function


    Public Overrides Function ToString() As String

      Return Tag

    End Function


  End Class


End Namespace
